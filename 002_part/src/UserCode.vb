' Event handlers for a performance-assessment grid and its 绩效考核录入 entry form. Direct grid edits
' are blocked. Changing the responsible person or an assessment item pulls related values from the
' staff and assessment-item tables on the ERP connection. Moving between rows switches the form's
' buttons and inputs according to the row's approval state and permission checks. New rows are
' stamped with server time, a double-click opens the form, and a photo attachment is filed under a
' department, position and date subfolder once those fields are present.
Option Compare Text

Imports System.Windows.Forms

Public Module UserCode
    Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
        ' Cancelling every edit keeps cells from being edited directly in the grid.
        e.Cancel = True
    End Sub
    Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)


        Dim comm As New Foxtable.SQLCommand

        Dim item As Foxtable.DataRow
        Dim itemTable As Foxtable.DataTable
        Select Case e.DataCol.Name
            ' The full staff list is read, and the first row matching the name supplies the
            ' department and position; if no row matches, both values stay as they were.
            Case "责任人"
                comm.ConnectionName = "华泰内控系统-ERP"
                comm.CommandText = "SELECT 姓名,部门,岗位 From {人事档案}"
                Dim staffTable As Foxtable.DataTable = comm.ExecuteReader
                Dim staff As Foxtable.DataRow = staffTable.Find("姓名 = '" & e.DataRow("责任人") & "'")
                If staff IsNot Nothing Then
                    e.DataRow("部门") = staff("部门")
                    e.DataRow("岗位") = staff("岗位")
                End If
        End Select


        ' The item table is re-read on every column change, whichever column fired the event.
        Dim comm1 As New Foxtable.SQLCommand
        comm1.ConnectionName = "华泰内控系统-ERP"

        comm1.CommandText = "SELECT 考核内容,序号,岗位,分值,连带责任 From {考核项目}"
        itemTable = comm1.ExecuteReader
        '查找指定字段值对应的行

        Select Case e.DataCol.Name
            Case "考核内容"
                ' Doubling quotes keeps content containing an apostrophe a valid filter literal;
                ' items for the row's own position or for 全部门 both match, and the first match
                ' found is used.
                item = itemTable.Find("考核内容 = '" & Replace(e.DataRow("考核内容"), "'", "''") & "' and (岗位 = '" & e.DataRow("岗位") & "' Or 岗位 = '全部门')")
                If item IsNot Nothing Then
                    e.DataRow("考核序号") = item("序号")
                    ' The reward or penalty is the score plus the joint-liability value, so 分值 "5"
                    ' and 连带责任 "2" give 7; Val turns blank or non-numeric text into 0.
                    e.DataRow("奖罚") = Val(item("分值")) + Val(item("连带责任"))
                End If
                ' If either key is still empty, the amount is cleared so no stale value remains.
                If e.DataRow("考核序号") = Nothing Or e.DataRow("考核内容") = Nothing Then
                    e.DataRow("奖罚") = Nothing
                End If
            Case "考核序号"
                ' This is the same lookup keyed by item number, filling in the content instead of
                ' the number.
                item = itemTable.Find("序号 = '" & e.DataRow("考核序号") & "' and (岗位 = '" & e.DataRow("岗位") & "' Or 岗位 = '全部门')")
                If item IsNot Nothing Then
                    e.DataRow("考核内容") = item("考核内容")
                    e.DataRow("奖罚") = Val(item("分值")) + Val(item("连带责任"))
                End If
                If e.DataRow("考核序号") = Nothing Or e.DataRow("考核内容") = Nothing Then
                    e.DataRow("奖罚") = Nothing
                End If
            Case "责任人"
                ' Only clearing the name clears the derived fields; an unmatched non-empty name
                ' leaves them untouched.
                If e.DataRow("责任人") = Nothing Then
                    e.DataRow("部门") = Nothing
                    e.DataRow("岗位") = Nothing
                End If
            Case "相关照片"
                ' Setting a photo enables button07, and CurrentChanged disables it again on every
                ' row move.
                Foxtable.GlobalProperties.Forms("绩效考核录入").Controls("button07").Enabled = True

        End Select
    End Sub

    Sub DataRowAdding(ByVal e As Foxtable.DataRowEventArgs)
        e.DataRow("录入时间") = Foxtable.GlobalProperties.Functions.Execute("服务器精确时间")
    End Sub

    Sub CurrentChanged(ByVal e As Foxtable.TableEventArgs)
        ' Without a current row there is nothing to configure.
        If e.Table.Current Is Nothing Then Return
        If Foxtable.GlobalProperties.Forms("绩效考核录入").Opened = True Then
            ' Button10 needs an unapproved row plus 绩效审核 permission, and button11 needs an
            ' approved row plus 绩效定义 permission; the approval state is read from the named table's
            ' current row, not from e.Table.
            Foxtable.GlobalProperties.Forms("绩效考核录入").Controls("button10").enabled = Not Foxtable.GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Current.Item("审核状态") And Foxtable.GlobalProperties.Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效审核")
            Foxtable.GlobalProperties.Forms("绩效考核录入").Controls("button11").enabled = Foxtable.GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Current.Item("审核状态") And Foxtable.GlobalProperties.Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效定义")
            Foxtable.GlobalProperties.Forms("绩效考核录入").Controls("button04").enabled = Foxtable.GlobalProperties.Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效录入")
            Foxtable.GlobalProperties.Forms("绩效考核录入").Controls("button05").enabled = Foxtable.GlobalProperties.Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效录入")
            Foxtable.GlobalProperties.Forms("绩效考核录入").Controls("button09").enabled = Foxtable.GlobalProperties.Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效录入")
            Foxtable.GlobalProperties.Forms("绩效考核录入").Controls("button07").Enabled = False
            Foxtable.GlobalProperties.Forms("绩效考核录入").Controls("PictureBox6").Visible = Foxtable.GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Current.Item("审核状态")
        End If

        If Foxtable.GlobalProperties.Forms("绩效考核录入").Opened = True Then
            ' These controls are disabled while the row is approved and enabled otherwise.
            Dim inputs As String = "DateTimePicker1|ComboBox02|ComboBox11|ComboBox10|TextBox8|TextBox5|ComboBox7|ComboBox9|ComboBox01"
            Dim approved As Boolean = CBool(Foxtable.GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Current.Item("审核状态"))

            For Each input As String In inputs.Split("|")
                Foxtable.GlobalProperties.Forms("绩效考核录入").Controls(input).Enabled = Not approved
            Next

            If approved Then
                ' The drop boxes stay enabled, but editing their values is switched off while the
                ' row is approved.
                Foxtable.GlobalProperties.Forms("绩效考核录入").Controls("DropBox3").AllowEditValue = False
                Foxtable.GlobalProperties.Forms("绩效考核录入").Controls("DropBox4").AllowEditValue = False
                Foxtable.GlobalProperties.Forms("绩效考核录入").Controls("DropBox5").AllowEditValue = False
            Else
                Foxtable.GlobalProperties.Forms("绩效考核录入").Controls("DropBox3").AllowEditValue = True
                Foxtable.GlobalProperties.Forms("绩效考核录入").Controls("DropBox4").AllowEditValue = True
                Foxtable.GlobalProperties.Forms("绩效考核录入").Controls("DropBox5").AllowEditValue = True
            End If
        End If

    End Sub

    Sub PositionChanged(ByVal e As Foxtable.TableEventArgs)
        '在状态栏中提示当前行
        Foxtable.RibbonMenu.StatusBar.Message1 = "第" & e.Table.Position + 1 & "行,共" & e.Table.Rows.Count & "行"
    End Sub

    Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs)
        Foxtable.GlobalProperties.Forms("绩效考核录入").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    Sub BeforeAttachFile(ByVal e As Foxtable.BeforeAttachFileEvents)

        Select Case e.DataCol.Name
            Case "相关照片"
                Dim fields As String = "部门|岗位|检查日期"
                Dim row As Foxtable.Row = Foxtable.GlobalProperties.Tables("绩效录入与审查_绩效录入与审查Table1").Current
                ' Each missing field raises its own message, and the loop keeps going after
                ' cancelling.
                For Each field As String In fields.Split("|")
                    If row.IsNull(field) Then
                        MessageBox.Show("【" & field & "】未填写", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        e.Cancel = True
                    End If
                Next
                ' The folder path is built from the row's values, for example 财务\会计\ followed by
                ' the date's text, and it is set even when the attachment was cancelled.
                e.SubFolder = row.Item("部门") & "\" & row.Item("岗位") & "\" & row.Item("检查日期")
        End Select
    End Sub
End Module
