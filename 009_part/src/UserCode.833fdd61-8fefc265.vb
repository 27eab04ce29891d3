' Event handlers for several Foxtable forms, each tied by its hex suffix to one control or form
' event. Most of them read the current row of a named table, set a table filter, re-enable a
' button when text changes, or load lookup rows from a named connection through SQLCommand and
' then search them in memory. Handlers with the same suffix work on the same control. For example,
' the tree view's Enter handler strips the arrow mark that its Leave handler appends. Vars.Var
' carries values from a handler into the forms it opens. Option Compare Text makes string
' comparisons here, such as node text against 流程, ignore case.
Option Compare Text

Imports Foxtable

Partial Public Module UserCode

#Region "AfterLoad(载入后)事件"
    Public Sub AfterLoad_833fdd61(ByVal e As Foxtable.FormEventArgs)
        Dim treeview1 As Foxtable.WinForm.TreeView
        treeview1 = e.Form.Controls("TreeView1")
        ' BuildTree takes the table returned by the function and nests it by the pipe-separated
        ' columns in order: 区域 at the top, then 部门, then 岗位.
        treeview1.BuildTree(Functions.Execute("区域部门岗位"), "区域|部门|岗位")
    End Sub
#End Region

#Region "Click(单击)事件"
    Public Sub Click_851493f9(ByVal e As Foxtable.ControlEventArgs)
        ' The Contains check means closing works whether or not the global 视图 table was ever
        ' created.
        If GlobalProperties.DataTables.Contains("视图") Then
            GlobalProperties.DataTables.Delete("视图")
        End If
        e.Form.Close()
    End Sub
#End Region

#Region "Click(单击)事件"
    Public Sub Click_85467d64(ByVal e As Foxtable.ControlEventArgs)
        ' The trailing * in Like keeps only rows whose 业务员申请 value starts with 申请.
        Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[业务员申请] like '申请*'"
    End Sub
#End Region

#Region "AfterLoad(载入后)事件"
    Public Sub AfterLoad_8589f49d(ByVal e As Foxtable.FormEventArgs)
        ' This needs a current row in the source table, because every lookup below reads it.
        e.Form.Controls("textbox1").value = Tables("绩效录入与审查_绩效录入与审查table1").Current.Item("考核序号") & vbCrLf & Tables("绩效录入与审查_绩效录入与审查table1").Current.Item("考核内容")
        Dim sqlcommand1 As New SQLCommand
        sqlcommand1.ConnectionName = "华泰内控系统-ERP"
        sqlcommand1.CommandText = "SELECT 岗位,考核内容,详细规定 From {考核项目}"
        Dim datatable1 As Foxtable.DataTable = sqlcommand1.ExecuteReader
        ' The whole rule table is loaded, then searched in memory. Single quotes in 考核内容 are
        ' doubled so the Find expression stays valid. A rule matches the row's own 岗位 or the
        ' catch-all 全部门, and Find returns only one matching row.
        Dim DataRow1 As Foxtable.DataRow = datatable1.Find("考核内容 = '" & Replace(Tables("绩效录入与审查_绩效录入与审查table1").Current.Item("考核内容"), "'", "''") & "' and (岗位 = '" & Tables("绩效录入与审查_绩效录入与审查table1").Current.Item("岗位") & "' Or 岗位 = '全部门')")
        If Not DataRow1 Is Nothing Then
            ' If no rule matches, textbox2 keeps whatever it showed before.
            e.Form.Controls("textbox2").value = DataRow1.Item("详细规定")
        End If
    End Sub
#End Region

#Region "Click(单击)事件"
    Public Sub Click_85ad1083(ByVal e As Foxtable.ControlEventArgs)
        Dim dia As New SaveFileDialog
        dia.Filter = "Excel文件|*.xls"
        If dia.ShowDialog = DialogResult.OK Then
            ' Cancelling the dialog writes nothing. Otherwise the table is saved to the chosen
            ' file in a sheet named 现场检查.
            Tables("绩效录入与审查_绩效录入与审查table1").SaveExcel(dia.FileName, "现场检查", Nothing)
        End If
    End Sub
#End Region

#Region "TextChanged(文本改变)事件"
    Public Sub TextChanged_86ab7b04(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("Button2").Enabled = True
    End Sub
#End Region

#Region "Click(单击)事件"
    Public Sub Click_890bdc2e(ByVal e As Foxtable.ControlEventArgs)
        Tables("人事档案录入_Table4").AddNew
        ' Copying 工号 from the current personnel record links the new work-history row to that
        ' person. A current personnel row must exist.
        Tables("人事档案录入_Table4").Current("工作经历_编号") = Tables("人事档案_人事档案Table1").Current.Item("工号")
        Forms("人事档案录入").Controls("button8").enabled = True
    End Sub
#End Region

#Region "Click(单击)事件"
    Public Sub Click_89d2a8b2(ByVal e As Foxtable.ControlEventArgs)
        Dim StartDate As Date '本周一日期
        Dim EndDate As Date   '本周日日期
        ' DayOfWeek counts Sunday as 0. On a Wednesday (wk=3), the start is today-2 (Monday) and
        ' the end is today+4 (Sunday). On a Sunday (wk=0), the start is today-6 and the end is
        ' today.
        Dim wk As Integer = Functions.Execute("服务器时间").DayOfWeek()
        '计算周一日期
        StartDate = IIf(wk = 0, Functions.Execute("服务器时间").Adddays(wk - 6), Functions.Execute("服务器时间").Adddays(1 - wk))
        '计算周日日期
        EndDate = IIf(wk = 0, Functions.Execute("服务器时间").Adddays(wk), Functions.Execute("服务器时间").Adddays(7 - wk))
        ' The strict comparisons use bounds pushed one day outward, so dates on both Monday and
        ' Sunday pass the filter.
        Tables("绩效录入与审查_绩效录入与审查table1").Filter = "[检查日期] > #" & StartDate.AddDays(-1) & "# And [检查日期] < #" & EndDate.AddDays(1) & "#"
    End Sub
#End Region

#Region "ModalButtonClick(模式按钮点击)事件"
    Public Sub ModalButtonClick_8a1d197d(ByVal e As Foxtable.ControlEventArgs)
        ' The title and text go through Vars to whichever detail form opens next. When shouquan
        ' returns True for 销售管理/A卡管理/A卡审核, the read-only variant opens instead.
        Vars.Var("xxnrbt") = "备注"
        Vars.Var("xxnr") = e.Sender.value
        If Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡审核") Then
            Forms("详细内容readonly").Open()
        Else
            Forms("详细内容").Open()
        End If
    End Sub
#End Region

#Region "TextChanged(文本改变)事件"
    Public Sub TextChanged_8a1d197d(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("Button2").Enabled = True
    End Sub
#End Region

#Region "SelectedIndexChanged(选择项改变)事件"
    Public Sub SelectedIndexChanged_8a5fa390(ByVal e As Foxtable.ControlEventArgs)
        ' Redraw is paused while many column settings change, and resumed once all are applied.
        Tables("考勤管理_考勤管理Table1").StopRedraw()
        Dim sqlcommand1 As New SQLCommand
        Dim datatable1 As Foxtable.DataTable
        Dim datarow1 As Foxtable.DataRow
        Dim Col1 As Col
        sqlcommand1.ConnectionName = "华泰内控系统-ERP"
        ' This finds the saved view for the logged-in user's 工号, this table, and the chosen view
        ' name. Quotes are doubled in both values.
        sqlcommand1.CommandText = "Select * From {视图} WHERE 工号 = '" & Replace(Functions.Execute("登录用户人事信息")("工号") & "", "'", "''") & "' and 表名 = '考勤管理_考勤管理Table1' And 视图名 = '" & Replace(e.Sender.value & "", "'", "''") & "'"
        datatable1 = sqlcommand1.ExecuteReader
        ' This expects at least one matching saved view, because row 0 is read without a check.
        datarow1 = datatable1.DataRows(0)
        ' The stored 视图属性 string sets column visibility and widths. Any column left at width 0 is
        ' then hidden explicitly.
        Tables("考勤管理_考勤管理Table1").SetColVisibleWidth(datarow1("视图属性"))
        For Each Col1 In Tables("考勤管理_考勤管理Table1").Cols
            If Col1.Width = 0 Then
                Col1.Visible = False
            End If
        Next
        Tables("考勤管理_考勤管理Table1").ResumeRedraw()
    End Sub
#End Region

#Region "Enter(进入)事件"
    Public Sub Enter_8a5fa390(ByVal e As Foxtable.ControlEventArgs)
        Dim sqlcommand1 As New SQLCommand
        Dim datatable1 As Foxtable.DataTable
        sqlcommand1.ConnectionName = "华泰内控系统-ERP"
        ' Each time the combo is entered, its list is rebuilt from the view names this user saved
        ' for this table. SelectedIndexChanged_8a5fa390 later looks up one of these names.
        sqlcommand1.CommandText = "Select * From {视图} WHERE 工号 = '" & Replace(Functions.Execute("登录用户人事信息")("工号") & "", "'", "''") & "' and 表名 = '考勤管理_考勤管理Table1'"
        datatable1 = sqlcommand1.ExecuteReader
        e.Sender.Combolist = datatable1.GetComboListString("视图名")
    End Sub
#End Region

#Region "Click(单击)事件"
    Public Sub Click_8b1f4565(ByVal e As Foxtable.ControlEventArgs)
        ' Load(False) reloads the rows. The filter is saved first and applied again afterward, so
        ' the user's current filter survives the refresh.
        Vars.Var("Filter") = Tables("绩效录入与审查_绩效录入与审查table1").Filter
        DataTables("绩效录入与审查_绩效录入与审查table1").Load(False)
        Tables("绩效录入与审查_绩效录入与审查table1").Filter = Vars.Var("Filter")
    End Sub
#End Region

#Region "MouseEnter(鼠标进入)事件"
    Public Sub MouseEnter_8b1f4565(ByVal e As Foxtable.ControlEventArgs)
        e.Sender.ToolTip = ("刷新")
    End Sub
#End Region

#Region "AfterSelectNode(选择节点后)事件"
    Public Sub AfterSelectNode_8bcfef5a(ByVal e As Foxtable.TreeViewEventArgs)
        ' This shows the processes granted to the node selected in TreeView1. It first clears
        ' every check, then checks each node whose text equals a row's 流程 value, but only when
        ' that row's 用户 list contains the selected node's text. The node's parent is checked as
        ' well.
        Dim treeview1 As Foxtable.WinForm.TreeView = Forms("ERP界面").Controls("授权TreeView1")
        Dim treeview2 As Foxtable.WinForm.TreeView = Forms("ERP界面").Controls("授权TreeView2")
        Dim node1 As Foxtable.WinForm.TreeNode
        Dim node2 As Foxtable.WinForm.TreeNode
        node1 = treeview1.SelectedNode
        treeview2.ExpandAll()
        For Each node2 In treeview2.AllNodes
            node2.Checked = False
        Next
        For Each node2 In treeview2.AllNodes
            For Each DataRow1 As Foxtable.DataRow In DataTables("授权_授权table1").DataRows
                Dim lst As New List(Of String)
                ' Splitting on commas makes the match exact per entry, so "ab" in the list does
                ' not match a node named "a".
                lst.AddRange(DataRow1("用户").Split(","))
                If node2.Text = DataRow1("流程") And lst.Contains(node1.Text) Then
                    node2.Checked = True
                    ' Matching nodes must have a parent, so they are expected below the top level.
                    node2.ParentNode.Checked = True
                End If
            Next
        Next
    End Sub
#End Region

#Region "AfterExpandNode(展开节点后)事件"
    Public Sub AfterExpandNode_8bcfef5a(ByVal e As Foxtable.TreeViewEventArgs)
        ' Accordion behaviour. Expanding a top-level node collapses the other top-level nodes, and
        ' expanding a deeper node collapses its siblings under the same parent. Nodes are compared
        ' by Name.
        If e.Node.Level = 0 Then
            Dim nod As Foxtable.WinForm.TreeNode
            For Each nod In e.Sender.Nodes
                If nod.Name <> e.Node.Name Then
                    nod.CollapseAll()
                End If
            Next
        Else
            Dim node As Foxtable.WinForm.TreeNode
            For Each node In e.Node.ParentNode.Nodes
                If node.Name <> e.Node.Name Then
                    node.CollapseAll()
                End If
            Next
        End If
    End Sub
#End Region

#Region "Enter(进入)事件"
    Public Sub Enter_8bcfef5a(ByVal e As Foxtable.ControlEventArgs)
        Dim treeview1 As Foxtable.WinForm.TreeView = e.Sender
        Dim node1 As Foxtable.WinForm.TreeNode = treeview1.SelectedNode
        If Not node1 Is Nothing Then
            ' Trim removes every leading and trailing arrow, so the mark never piles up over
            ' repeated Leave and Enter cycles.
            node1.Text = node1.Text.Trim("←"c)
        End If
    End Sub
#End Region

#Region "Leave(离开)事件"
    Public Sub Leave_8bcfef5a(ByVal e As Foxtable.ControlEventArgs)
        Dim treeview1 As Foxtable.WinForm.TreeView = e.Sender
        Dim node1 As Foxtable.WinForm.TreeNode = treeview1.SelectedNode
        If Not node1 Is Nothing Then
            node1.Text = node1.Text & "←"
        End If
    End Sub
#End Region

#Region "Click(单击)事件"
    Public Sub Click_8c5cb16c(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table = Tables("人事档案_人事档案Table1")
        ' Only a row with pending changes can be undone.
        If t.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
            MessageBox.Show("该记录未曾修改,无法撤销!:) ")
        Else
            Tables("人事档案_人事档案Table1").Current.Reject()
            MessageBox.Show("已经撤销修改!:) ")
            ' If undoing leaves the table with no rows, the form closes.
            If Tables("人事档案_人事档案Table1").Count = 0 Then
                e.Form.Close()
            End If
        End If
        t = Nothing
    End Sub
#End Region

#Region "TextChanged(文本改变)事件"
    Public Sub TextChanged_8c872b15(ByVal e As Foxtable.ControlEventArgs)
        Forms("绩效考核录入").Controls("Button07").Enabled = True
    End Sub
#End Region

#Region "Click(单击)事件"
    Public Sub Click_8cdb2ba4(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table = Tables("人事档案_人事档案Table1")
        If t.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
            ' The view jumps to the first record only when the current one has no unsaved edits,
            ' so edits are never left behind without warning.
            t.Position = 0
        Else
            MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
        End If
        t = Nothing
    End Sub
#End Region

#Region "Click(单击)事件"
    Public Sub Click_8cfa8047(ByVal e As Foxtable.ControlEventArgs)
        ' All unsaved edits in the authorization table are discarded before the form closes.
        DataTables("授权_授权table1").RejectChanges()
        e.Form.Close()
    End Sub
#End Region

#Region "TextChanged(文本改变)事件"
    Public Sub TextChanged_8e7701e4(ByVal e As Foxtable.ControlEventArgs)
        Forms("绩效考核录入").Controls("Button07").Enabled = True
    End Sub
#End Region

#Region "离职时间不可大于当前时间"
    Public Sub ValueChanged_8ea34aae(ByVal e As Foxtable.ControlEventArgs)
        ' The date is checked against the server-time function. A later date is rejected and the
        ' field is cleared.
        If e.Sender.value > Functions.Execute("服务器时间") Then
            MessageBox.Show("【离职时间】不可大于【今天】,请重输【离职时间】!")
            e.Sender.value = Nothing
        End If
    End Sub
#End Region

#Region "AfterLoad(载入后)事件"
    Public Sub AfterLoad_8f09d779(ByVal e As Foxtable.FormEventArgs)
        Dim S As String
        Dim ss As String
        e.Form.Controls("TextBox3").BindingField = "车辆出入库_车辆出入库Table1.底盘号"
        e.Form.Controls("combobox2").BindingField = "车辆出入库_车辆出入库Table1.车辆型号"
        e.Form.Controls("TextBox3").BindingField = "车辆出入库_车辆出入库Table1.底盘号"
        e.Form.Controls("checkedcombobox1").BindingField = "车辆出入库_车辆出入库Table1.缺陷项目简要"
        e.Form.Controls("datetimepicker3").BindingField = "车辆出入库_车辆出入库Table1.入库时间"
        e.Form.Controls("datetimepicker4").BindingField = "车辆出入库_车辆出入库Table1.出库时间"
        e.Form.Controls("textbox4").BindingField = "车辆出入库_车辆出入库Table1.库存时间"

        ' Once the current record's 出库时间 is filled in, its key fields can no longer be edited.
        If Tables("车辆出入库_车辆出入库Table1").Current IsNot Nothing AndAlso Not Tables("车辆出入库_车辆出入库Table1").Current.IsNull("出库时间") Then
            ' Only these controls are locked. textbox4 stays editable.
            S = "textbox3|combobox2|datetimepicker3|datetimepicker4" & "|" & "checkedcombobox1"
            For Each ss In S.Split("|"c)
                e.Form.Controls(ss).Enabled = False
            Next
        End If

        ' The inspection rows are filtered to the current vehicle by its _Identify value. This
        ' happens only when the 库存车录入 form is open and vehicle rows exist.
        If Forms("库存车录入").Opened = True And Tables("车辆出入库_车辆出入库Table1").Count > 0 Then
            Tables("库存车录入_table1").Filter = "编号 = " & Tables("车辆出入库_车辆出入库Table1").Current("_Identify")
        End If

        ' Button2 starts disabled, and TextChanged handlers such as TextChanged_8fefc265 enable it
        ' after an edit.
        e.Form.Controls("Button2").Enabled = False

        Tables("库存车录入_table1").Cols("缺陷项目简要").ComboList = "..."
        Tables("库存车录入_table1").Cols("缺陷项目").ComboList = "..."
        ' Inspection date and inspection sequence number cannot be typed into in the grid.
        Tables("库存车录入_table1").Cols("检查日期").AllowEdit = False
        Tables("库存车录入_table1").Cols("第几次检查").AllowEdit = False

    End Sub
#End Region

#Region "TextChanged(文本改变)事件"
    Public Sub TextChanged_8fefc265(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("Button2").Enabled = True
    End Sub
#End Region

End Module
