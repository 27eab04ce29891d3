' Event handlers for Foxtable form tables. They block direct cell editing, reject contact numbers
' already held in the database, and set the next follow-up date from the intent level. They also
' keep controls, buttons and child-table filters in step with the current row of the A-card table.
' Buttons are gated by permission checks run through Functions.Execute("shouquan", ...). Option
' Compare Text makes every string comparison here case-insensitive, so a level entered as "h" is
' treated like "H".
Option Compare Text
Imports System.Windows.Forms
Imports Foxtable

Public Module UserCode
    '窗体表的自定义事件

    '窗体表单元格按下时的事件
    Public Sub PrepareEdit(ByVal e As RowColEventArgs)
        ' Cancelling here stops every cell from entering edit mode, so values change only through
        ' code or forms.
        e.Cancel = True

    End Sub

    Public Sub DataColChanged(ByVal e As DataColEventArgs)
        ' 这个事件是在列中的数据发生改变之后发生。
        If e.DataCol.Name = "联系号码" Then
            If e.DataRow.IsNull("联系号码") = False Then
                Dim cmd As New SQLCommand
                cmd.ConnectionName = "华泰内控系统-ERP"
                ' Single quotes in the number are doubled so the value stays one SQL string
                ' literal.
                cmd.CommandText = "Select DISTINCT Count(联系号码) From {销售意向客户进度管制} WHERE 联系号码 = '" & CStr(e.DataRow.Item("联系号码")).Replace("'", "''") & "'"
                If cmd.ExecuteScalar > 0 Then
                    MessageBox.Show("该手机号码已经存在")
                    ' Clearing the value raises this event again, but the IsNull check then skips
                    ' the lookup.
                    e.DataRow.Item("联系号码") = Nothing
                End If
            End If
        End If
        ' The interval counts from the creation date until a last contact date exists, then from
        ' that date. For example, level B, created on the 1st with no last contact, gives a next
        ' visit on the 16th. Levels other than H, A, B or C leave the next visit date as it was.
        Select Case e.DataCol.Name
            Case "意向级别", "建档日期", "最后联系日期"
                With e.DataRow
                    If .IsNull("最后联系日期") Then
                        If .Item("意向级别") = "H" Then .Item("下次回访日期") = .Item("建档日期").adddays(3)
                        If .Item("意向级别") = "A" Then .Item("下次回访日期") = .Item("建档日期").adddays(7)
                        If .Item("意向级别") = "B" Then .Item("下次回访日期") = .Item("建档日期").adddays(15)
                        If .Item("意向级别") = "C" Then .Item("下次回访日期") = .Item("建档日期").adddays(30)
                    Else
                        If .Item("意向级别") = "H" Then .Item("下次回访日期") = .Item("最后联系日期").adddays(3)
                        If .Item("意向级别") = "A" Then .Item("下次回访日期") = .Item("最后联系日期").adddays(7)
                        If .Item("意向级别") = "B" Then .Item("下次回访日期") = .Item("最后联系日期").adddays(15)
                        If .Item("意向级别") = "C" Then .Item("下次回访日期") = .Item("最后联系日期").adddays(30)
                    End If
                End With
        End Select
    End Sub

    '窗体表的Current和Position改变事件
    Public Sub CurrentChanged(ByVal e As TableEventArgs)
        Dim lock As Boolean
        Dim s As String
        'ERP界面按钮状态
        If (Tables("A卡录入与审查_A卡录入与审查table2").Focused = True) Then
            If e.Table.Current Is Nothing Then Exit Sub
            If Forms("ERP界面").Controls("ERP界面tabcontrol3").Selectedpage.name = "A卡录入与审查" Then
                ' Button17 is enabled only when the user has entry permission and the current
                ' row's request is "批准删除".
                Forms("ERP界面").Controls("A卡录入与审查Button17").enabled = Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡录入") And Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "批准删除"
            End If
        End If
        ' The entry form is checked first, so the review-form branch runs only while the entry
        ' form is closed.
        If Forms("A卡录入").Opened = True Then
            If Tables("A卡录入与审查_A卡录入与审查table2").Current IsNot Nothing Then
                s = "label11|TextBox2|DropBox3|label3|textbox3|label5|label4|DropBox4|label7|combobox2|button7"
                ' A true lock flag disables every listed control, including button7.
                lock = CBool(Tables("A卡录入与审查_A卡录入与审查table2").Current("客户资料锁定"))
                For Each name As String In s.Split("|"c)
                    Forms("A卡录入").Controls(name).Enabled = Not lock
                Next
                '各个按钮状态
                If Tables("A卡录入与审查_A卡录入与审查table2").Current.IsNull("业务员申请") = True Then
                    ' With no request pending, both review buttons are off and button7 keeps the
                    ' state set by the lock loop.
                    Forms("A卡录入").Controls("button11").enabled = False
                    Forms("A卡录入").Controls("button02").enabled = False
                Else
                    Forms("A卡录入").Controls("button11").enabled = Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡审核")
                    Forms("A卡录入").Controls("button02").enabled = Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡审核")
                    Forms("A卡录入").Controls("button7").enabled = (Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡录入") And Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "批准删除")
                End If
            End If
            Dim dt As Table = Tables("A卡录入_Table1")
            Dim dt2child As Table = Tables("A卡录入与审查_A卡录入与审查table1")

            With Tables("A卡录入与审查_A卡录入与审查table2")
                If .Current Is Nothing Then
                    ' The filter "False" matches no rows, so both child tables show nothing when
                    ' no row is selected.
                    dt.Filter = "False"

                    dt2child.Filter = "False"

                Else
                    ' Both child tables show only rows sharing the current row's 编号.
                    dt.Filter = "编号 = '" & .Current("编号") & "'"

                    dt2child.Filter = "编号 = '" & .Current("编号") & "'"

                End If
            End With

        ElseIf Forms("A卡录入与审查").Opened = True Then
            Dim dt2child As Table = Tables("A卡录入与审查_A卡录入与审查table1")
            With Tables("A卡录入与审查_A卡录入与审查table2")
                If .Current Is Nothing Then
                    dt2child.Filter = "False"

                Else

                    dt2child.Filter = "编号 = '" & .Current("编号") & "'"

                End If
            End With
        End If

    End Sub

    '这事件是状态栏信息
    Public Sub PositionChanged(ByVal e As TableEventArgs)
        ' Position is zero-based, so the first of 12 rows shows "第1行,共12行".
        RibbonMenu.StatusBar.Message1 = "第" & (e.Table.Position + 1) & "行,共" & e.Table.Rows.Count & "行"

    End Sub

    '单元格画制事件
    Public Sub DrawCell(ByVal e As DrawCellEventArgs)
        ' Other request values keep the default style, and each named style must exist for the
        ' grid to apply it.
        If e.Row("业务员申请") = "申请修改" Then
            e.Style = "申请修改"
        ElseIf e.Row("业务员申请") = "申请删除" Then
            e.Style = "申请删除"
        ElseIf e.Row("业务员申请") = "申请战胜" Then
            e.Style = "申请战胜"
        ElseIf e.Row("业务员申请") = "申请战败" Then
            e.Style = "申请战败"
        End If


    End Sub
    Public Sub DoubleClick(ByVal e As RowColEventArgs)
        ' Either review or entry permission is enough to open the entry form.
        If Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡审核") Or Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡录入") Then
            Forms("A卡录入").Open()
        End If
    End Sub

    Public Sub BeforeShowContextMenu(ByVal e As BeforeShowContextMenuEventArgs)
        ' Clicking a cell or an empty area shows the "cell" menu, while other hit types keep the
        ' default menu.
        If e.HitType = HitTypeEnum.Cell Then
            e.ContextMenu = ContextMenus.Items("cell")
        ElseIf e.HitType = HitTypeEnum.None Then
            e.ContextMenu = ContextMenus.Items("cell")
        End If
    End Sub

End Module
