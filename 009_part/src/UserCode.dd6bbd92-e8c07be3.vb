' Event handlers for Foxtable forms: they unlock buttons after edits, add or move between records
' only when the current row has no pending edits, filter tables from tree nodes, switch which
' table or panel is visible, and rename a saved filter. Handlers share state only through global
' tables, forms and Vars. The rename handler must run its steps in order: build a temporary 保存设置
' table, fill it, rename rows, save, rebuild the list and tree from it, then delete it. Option
' Compare Text makes the = and <> string comparisons in this module ignore case.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    Public Sub TextChanged_dd6bbd92(ByVal e As Foxtable.ControlEventArgs) '文本改变后发生

        ' Each text change enables Button2; nothing in this module disables it again.
        e.Form.Controls("Button2").Enabled = True
    End Sub

    Public Sub Click_deb912b6(ByVal e As Foxtable.ControlEventArgs) '单击时发生
        Dim sa, s As String '定义字符串
        Dim t As Table
        t = GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1")
        ' A new record is added only when there is no current row or it has no pending edits, so
        ' unsaved changes are never left behind. The entry controls are then enabled for input.
        If t.Current Is Nothing OrElse t.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
            t.AddNew()
            ' Splitting on "|" yields six control names, each of which must exist on the form, and
            ' every one is enabled after the new row is added.
            sa = "DateTimePicker1|ComboBox02|ComboBox11|TextBox8|ComboBox7|ComboBox01"
            For Each s In sa.Split("|"c)
                e.Form.Controls(s).enabled = True '赋默认值
            Next
        Else
            MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
        End If
        t = Nothing '释放对象
    End Sub

    Public Sub Enter_df257cb3(ByVal e As Foxtable.ControlEventArgs) '鼠标光标进入时发生

        ' The drop-down list is rebuilt each time the control is entered, from the 责任人 column with
        ' empty filter and sort arguments, so it reflects the table's current values.
        e.Sender.ComboList = GlobalProperties.Datatables("绩效录入与审查_绩效录入与审查table1").GetComboListString("责任人", "", "")
    End Sub

    Public Sub Click_e001e84d(ByVal e As Foxtable.ControlEventArgs) '单击时发生

        Dim t As Table
        t = GlobalProperties.Tables("车辆出入库_车辆出入库table1")
        ' Current is read directly here, so the table must have a current row when the button is
        ' clicked.
        If t.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
            ' The last row's index is Count - 1; with 10 rows, Position becomes 9.
            t.Position = t.Rows.Count - 1
        Else
            MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
        End If
        t = Nothing '释放对象
    End Sub

    Public Sub Click_e0eac9de(ByVal e As Foxtable.ControlEventArgs) '单击时发生

        Dim t As Table
        t = GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2")
        If t.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
            ' Position 0 is the first row and -1 means no row; both count as the top, and the
            ' message shows the actual position. From position 3, the table moves to 2.
            If t.Position <= 0 Then
                MessageBox.Show("已经移动到最顶部! " & t.Position)
            Else
                t.Position -= 1
            End If
        Else
            MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
        End If
        t = Nothing '释放对象
    End Sub

    Public Sub NodeMouseDoubleClick_e23ffceb(ByVal e As Foxtable.TreeViewEventArgs) '双击节点时发生

        Dim s As String
        s = e.Node.FullPath
        Dim strArr() As String = s.Split("\"c) '四级节点
        Select Case e.Node.Level
            Case 0 '单击的是根节点
                If e.Node.Text = "今年调动" Then
                    Dim startOfYear, endOfYear As Date
                    ' The year comes from the 服务器时间 function, not the local clock; for year Y the
                    ' range runs from January 1 to December 31, because DaysInMonth(Y, 12) is 31.
                    startOfYear = New Date(Year(Functions.Execute("服务器时间")), 1, 1)
                    endOfYear = New Date(Year(Functions.Execute("服务器时间")), 12, DateTime.DaysInMonth(Year(Functions.Execute("服务器时间")), 12))
                    Tables("人事调动_人事调动Table1").Filter = "[调动日期] >= #" & startOfYear & "# And [调动日期] <= #" & endOfYear & "#" '过滤今年的数据
                ElseIf e.Node.Text = "加载全部" Then
                    ' Clearing LoadFilter before Load(True) reloads every row from the source, not
                    ' just filtering the rows already loaded.
                    DataTables("人事调动_人事调动Table1").LoadFilter = ""
                    DataTables("人事调动_人事调动Table1").Load(True)
                End If
            Case 1 '单击的是二级节点
                ' The parent node's text is used as the column name and the node's own text as the
                ' value: parent 部门 with child X gives [部门] = 'X'.
                Tables("人事调动_人事调动Table1").Filter = "[" & e.Node.ParentNode.Text & "] = '" & e.Node.Text & "'"

        End Select

    End Sub

    Public Sub CheckedChanged_e2d94f2a(ByVal e As Foxtable.ControlEventArgs) '状态改变后发生


        ' The handler acts only on checking, giving radio-button behaviour: the other two boxes
        ' are cleared and only Table3 is shown. Unchecking changes nothing.
        If e.Sender.checked = True Then

            e.Form.Controls("CheckBox1").checked = False

            e.Form.Controls("CheckBox2").checked = False

            e.Form.Controls("Table3").visible = True

            e.Form.Controls("Table1").visible = False

            e.Form.Controls("Table2").visible = False
        End If

    End Sub

    Public Sub Click_e3b89eed(ByVal e As Foxtable.ControlEventArgs) '单击时发生


        Dim t As Table
        t = GlobalProperties.Tables("车辆出入库_车辆出入库table1")
        If t.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
            t.Position = 0
        Else
            MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
        End If
        t = Nothing '释放对象

    End Sub

    Public Sub Click_e5e6e35b(ByVal e As Foxtable.ControlEventArgs) '单击时发生


        ' The bm config value names the table whose saved filters are renamed; it limits both the
        ' Fill and the list and tree filters.
        Dim strTableName As String = ProjectConfig.GetConfigValue("bm", "")
        Dim strScreenName As String '保存筛选标志的变量（一个筛选即一个保存设置）
        Dim rows As List(Of DataRow)
        Dim dtBuilder As DataTableBuilder

        Dim r As DataRow


        ' When the input dialog is cancelled, InputValue returns False and nothing is changed.
        If Not GlobalProperties.InputValue(strScreenName, "筛选重命名", "重命名为:") Then '输入新的筛选名称

        Else
            Dim lb As WinForm.ListBox = e.Form.Controls("ListBox1")
            If lb.Items.Contains(strScreenName) Then
                MessageBox.Show("同名筛选已存在,请重新命名!")
                Return
            End If

            ' The temporary table is created on each run and deleted at the end, so it exists only
            ' during this handler.
            dtBuilder = New DataTableBuilder("保存设置")
            dtBuilder.Build(False)

            ' Rows are limited to the logged-in user's 工号 and this table name; single quotes are
            ' doubled so the literals stay valid.
            DataTables("保存设置").Fill("Select * From {保存设置} where 工号 = '" & Replace(CStr(Functions.Execute("登录用户人事信息")("工号")), "'", "''") & "' And 表名 = '" & Replace(strTableName, "'", "''") & "'", "华泰内控系统-ERP", False)

            ' One saved filter can span several rows, so every row whose 保存设置 matches the selected
            ' item is renamed.
            rows = DataTables("保存设置").Select("[保存设置] = '" & Replace(CStr(lb.SelectedValue), "'", "''") & "'")

            For Each r In rows
                r.item("保存设置") = strScreenName
            Next
            DataTables("保存设置").Save()

            ' The list and tree are rebuilt from the temporary table before it is deleted; after
            ' deletion they would have no source.
            e.Form.Controls("listbox1").combolist = GlobalProperties.Datatables("保存设置").GetComboListString("保存设置", "工号 = '" & Functions.Execute("登录用户人事信息")("工号") & "' And 表名 = '" & strTableName & "'", "")
            GlobalProperties.Forms("高级筛选").Controls("TreeView1").BuildTree(DataTables("保存设置"), "保存设置", "工号 = '" & Functions.Execute("登录用户人事信息")("工号") & "' And 表名 = '" & strTableName & "'")

            lb.selecteditem = strScreenName

            If DataTables.Contains("保存设置") Then
                DataTables.Delete("保存设置")
            End If
        End If
    End Sub

    Public Sub CheckedChanged_e62cdcf8(ByVal e As Foxtable.ControlEventArgs) '状态改变后发生

        ' Panel2 is toggled only when 人事档案 has a current row (Position >= 0). The arrow text
        ' follows Checked in every case.
        If GlobalProperties.Tables("人事档案_人事档案Table1").Position >= 0 Then
            GlobalProperties.Forms("ERP界面").Controls("人事档案SplitContainer5").Panel2Collapsed = Not GlobalProperties.Forms("ERP界面").Controls("人事档案SplitContainer5").Panel2Collapsed
        End If

        If e.Sender.Checked = False Then
            e.Sender.text = "▶"
        Else
            e.Sender.text = "◀"
        End If
    End Sub

    Public Sub TextChanged_e63f3f66(ByVal e As Foxtable.ControlEventArgs) '文本改变后发生
        GlobalProperties.Forms("绩效考核录入").Controls("Button07").Enabled = True

    End Sub

    Public Sub Click_e71efb69(ByVal e As Foxtable.ControlEventArgs) '单击时发生

        e.Form.Close()

    End Sub

    Public Sub ModalButtonClick_e73ff0ce(ByVal e As Foxtable.ControlEventArgs) '单击弹出按钮时发生


        ' Vars pass the title and content to the 详细内容 form that opens next.
        Vars.Var("xxnrbt") = "备注"
        Vars.Var("xxnr") = e.Sender.value
        ' The editable form opens only when the user has the 绩效录入 permission and the current row's
        ' 审核状态 is False; otherwise the read-only form opens.
        If Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效录入") = True And Tables("绩效录入与审查_绩效录入与审查table1").Current.Item("审核状态") = False Then
            GlobalProperties.Forms("详细内容").Open()
        Else
            GlobalProperties.Forms("详细内容readonly").Open()
        End If
    End Sub

    Public Sub TextChanged_e73ff0ce(ByVal e As Foxtable.ControlEventArgs) '文本改变后发生

        GlobalProperties.Forms("绩效考核录入").Controls("Button07").Enabled = True

    End Sub

    Public Sub AfterExpandNode_e87b3ebd(ByVal e As Foxtable.TreeViewEventArgs) '展开节点后发生

        Dim no As WinForm.TreeNode

        ' Expanding a root node collapses every other root, so only one branch stays open.
        If e.Node.Level = 0 Then '展开的是第一级
            For Each no In e.Sender.Nodes

                If no.Name <> e.Node.Name Then
                    no.CollapseAll()
                End If
            Next
            Return
        End If

        ' At deeper levels, only the siblings under the same parent are collapsed.
        For Each no In e.Node.ParentNode.Nodes '展开的是二级及二级以下的节点

            If no.Name <> e.Node.Name Then
                no.CollapseAll()
            End If

        Next

    End Sub

    Public Sub NodeMouseDoubleClick_e87b3ebd(ByVal e As Foxtable.TreeViewEventArgs) '双击节点时发生

        Dim s As String
        s = e.Node.FullPath
        Dim strArr() As String = s.Split("\"c) '四级节点

        ' Path segments map to columns by depth: path A\B\C at level 2 filters 部门 A, 岗位 B and 责任人
        ' C. Deeper levels leave the filter unchanged.
        Select Case e.Node.Level
            Case 0 '单击的是根节点

                If e.Node.Text = "全部显示" Then
                    GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Filter = ""
                Else
                    GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Filter = "[部门] = '" & strArr(0) & "'"
                End If
            Case 1 '单击的是二级节点

                GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Filter = "[部门] = '" & strArr(0) & "' And " & "[岗位] = '" & strArr(1) & "'"

            Case 2 '单击三级节点

                GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Filter = "[部门] = '" & strArr(0) & "' And " & "[岗位] = '" & strArr(1) & "' And " & "[责任人] = '" & strArr(2) & "'"

        End Select

    End Sub

    Public Sub TextChanged_e8c07be3(ByVal e As Foxtable.ControlEventArgs) '文本改变后发生

        ' This does the same as the other Button2 handler: any text change enables Button2.
        e.Form.Controls("Button2").Enabled = True
    End Sub
End Module
