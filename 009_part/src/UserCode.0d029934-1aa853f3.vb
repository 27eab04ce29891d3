' Event handlers for a Foxtable ERP client, each reaching shared tables, data tables and forms by
' name. They filter grids for expiring labor contracts, deletion requests, broken rows and the
' current month's checks. They set up the A-card form's controls from permissions, sync two
' authorization trees into the comma-separated user lists in 授权_授权table1, and process an
' employee's departure. Several handlers depend on another table's current row, or on a temporary
' data table that is already loaded, before they run. Option Compare Text makes the code's string
' comparisons with = ignore case.
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode


    Public Sub Click_0d029934(ByVal e As Foxtable.ControlEventArgs)
        Dim sqlCmd As New SQLCommand
        sqlCmd.ConnectionName = "华泰内控系统-ERP"
        ' Selects contracts not yet marked expired whose end time is at most five days after
        ' server time, so already-overdue ones match too. The date is concatenated into #
        ' delimiters.
        sqlCmd.CommandText = "SELECT * From {劳动合同} where 劳动合同_到期 = false And [劳动合同_结束时间] <= #" & DateAdd("d", 5, Functions.Execute("服务器时间")) & "#"
        Dim DT As DataTable = sqlCmd.ExecuteReader
        Dim s As String = "'',"   ' An empty item keeps the list valid when no contract matches.
        For Each dr As DataRow In DT.DataRows
            ' Each job number is quoted and followed by a comma. For matches A1 and B2 the list
            ' becomes "'','A1','B2',", and Trim(",") then drops the trailing comma before it goes
            ' into the IN clause.
            s = s & "'" & dr("劳动合同_工号") & "',"
        Next
        ' Only rows whose 职位状态 is 正式 remain visible among the matched job numbers.
        Tables("人事档案_人事档案Table1").Filter = "职位状态 = '正式' and 工号 in (" & s.Trim(",") & ")"
    End Sub

    Public Sub Click_0d06e6f0(ByVal e As Foxtable.ControlEventArgs) 'A卡与审查 - 删除审查
        ' Shows only the rows where the salesperson asked for deletion.
        Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[业务员申请] = '申请删除'"
    End Sub

    Public Sub AfterLoad_0d150b67(ByVal e As Foxtable.FormEventArgs) 'A卡录入Load
        '加载无条件样表
        Tables("A卡录入_Table1").Fill("SELECT * From {意向客户历史回访情况}", "华泰内控系统-ERP", False)
        Tables("A卡录入_Table1").AllowEdit = True
        ' Both flags come from the shouquan function. 查询 gates the entry controls and 审查 gates the
        ' review buttons.
        Dim 查询 As Boolean = Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡录入")
        Dim 审查 As Boolean = Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡审核")
        '删除表格,防止生成两个列表
        If Relations.Contains("意向客户_历史回访") Then
            Relations.Delete("意向客户_历史回访")
        End If
        '绑定表格
        If Tables("A卡录入与审查_A卡录入与审查Table2").Focused Then
            ' button7 needs entry permission and a current row whose request reads 批准删除.
            e.Form.Controls("button7").enabled = 查询 And Tables("A卡录入与审查_A卡录入与审查Table2").Current("业务员申请") = "批准删除"
            e.Form.Controls("button3").enabled = 查询
            e.Form.Controls("button01").enabled = 查询
            e.Form.Controls("button10").enabled = 查询
            e.Form.Controls("button8").enabled = 查询
            e.Form.Controls("label8").enabled = 查询
            e.Form.Controls("combobox1").enabled = 查询
            e.Form.Controls("button2").enabled = False
            ' Binding to Table2's current row makes these controls edit that row directly.
            e.Form.Controls("Dropbox3").BindingField = "A卡录入与审查_A卡录入与审查Table2.客户来源"
            e.Form.Controls("textbox3").BindingField = "A卡录入与审查_A卡录入与审查Table2.客户名称"
            e.Form.Controls("textbox2").BindingField = "A卡录入与审查_A卡录入与审查Table2.联系号码"
            e.Form.Controls("Dropbox4").BindingField = "A卡录入与审查_A卡录入与审查Table2.联系地址"
            e.Form.Controls("combobox2").BindingField = "A卡录入与审查_A卡录入与审查Table2.欲购车型"
            e.Form.Controls("combobox1").BindingField = "A卡录入与审查_A卡录入与审查Table2.意向级别"
            e.Form.Controls("textbox1").BindingField = "A卡录入与审查_A卡录入与审查Table2.业务员申请"
            e.Form.Controls("textbox02").BindingField = "A卡录入与审查_A卡录入与审查Table2.区域区分"
            e.Form.Controls("textbox5").BindingField = "A卡录入与审查_A卡录入与审查Table2.销售顾问"
            e.Form.Controls("datetimepicker1").BindingField = "A卡录入与审查_A卡录入与审查Table2.建档日期"
            e.Form.Controls("datetimepicker2").BindingField = "A卡录入与审查_A卡录入与审查Table2.最后联系日期"
            e.Form.Controls("dropbox1").BindingField = "A卡录入与审查_A卡录入与审查Table2.最后一次回访情况"
            e.Form.Controls("datetimepicker3").BindingField = "A卡录入与审查_A卡录入与审查Table2.下次回访日期"
            e.Form.Controls("dropbox2").BindingField = "A卡录入与审查_A卡录入与审查Table2.备注"
            ' With no request value, both review buttons stay disabled even for reviewers.
            If Tables("A卡录入与审查_A卡录入与审查Table2").Current.IsNull("业务员申请") Then
                e.Form.Controls("button11").enabled = False
                e.Form.Controls("button02").enabled = False
            Else
                e.Form.Controls("button11").enabled = 审查
                e.Form.Controls("button02").enabled = 审查
            End If
            Dim 是否锁定 As Boolean
            ' Pipe-separated control names that are disabled while the current row's customer data
            ' is locked.
            Dim ControlsList As String = "label11|TextBox2|DropBox3|label3|textbox3|label5|label4|DropBox4|label7|combobox2"
            是否锁定 = Tables("A卡录入与审查_A卡录入与审查Table2").Current("客户资料锁定")
            For Each a As String In ControlsList.Split("|")
                e.Form.Controls(a).enabled = Not 是否锁定
            Next
            ' Reviewers get the follow-up date and remark controls read-only.
            If 审查 = True Then
                e.Form.Controls("DateTimePicker2").readonly = BooleanEnum.True
                e.Form.Controls("DropBox1").alloweditvalue = False
                e.Form.Controls("DateTimePicker3").readonly = BooleanEnum.True
                e.Form.Controls("DropBox2").alloweditvalue = False
            End If
            ' Narrows the history grid to the current card's 编号. With an empty Table2 it keeps
            ' every loaded row.
            If Tables("A卡录入与审查_A卡录入与审查Table2").Count > 0 Then
                Tables("A卡录入_Table1").filter = "编号 = '" & Tables("A卡录入与审查_A卡录入与审查table2").current("编号") & "'"
            End If
            Tables("A卡录入_Table1").Cols("编号").Visible = False
            Tables("A卡录入_Table1").Cols("最后一次回访情况").ComboList = "..."
            Tables("A卡录入_Table1").Cols("备注").ComboList = "..."
            ' Contact date and intent level stay read-only in the history grid.
            Tables("A卡录入_Table1").Cols("最后联系日期").AllowEdit = False
            Tables("A卡录入_Table1").Cols("意向级别").AllowEdit = False
        End If
    End Sub

    Public Sub AfterCheckNode_110e8560(ByVal e As Foxtable.TreeViewEventArgs) '授权TreeView2 - 树节点复选后
        Dim tree1 = CType(GlobalProperties.Forms("ERP界面").Controls("授权TreeView1"), Foxtable.WinForm.TreeView)
        Dim tree2 = CType(GlobalProperties.Forms("ERP界面").Controls("授权TreeView2"), Foxtable.WinForm.TreeView)
        ' Setting a descendant's Checked later raises this event again, and the level test skips
        ' those nested events, whose nodes sit below the selected one.
        If tree2.Focused = True AndAlso e.Node.Level = tree2.SelectedNode.Level Then
            Dim condition As String
            Dim drs As List(Of DataRow)
            Dim list1 As New List(Of Foxtable.WinForm.TreeNode)
            Dim list2 As New List(Of Foxtable.WinForm.TreeNode)
            ' A leaf contributes itself; a node with children contributes all its descendants but
            ' not itself. The same holds for tree2.
            If tree1.SelectedNode.Nodes.Count = 0 Then
                list1.Add(tree1.SelectedNode)
            Else
                list1.AddRange(tree1.SelectedNode.AllNodes)
            End If
            If tree2.SelectedNode.Nodes.Count = 0 Then
                list2.Add(tree2.SelectedNode)
            Else
                list2.AddRange(tree2.SelectedNode.AllNodes)
            End If
            For Each Node1 As Foxtable.WinForm.TreeNode In list1
                For Each Node2 As Foxtable.WinForm.TreeNode In list2
                    ' Matches authorization rows where the tree2 node text equals the process,
                    ' module or navigation-group column.
                    drs = DataTables("授权_授权table1").Select("[流程] = '" & Node2.Text & "' Or [功能模块] = '" & Node2.Text & "' Or [导航分组] = '" & Node2.Text & "'")
                    For Each dr As DataRow In drs
                        Dim user As New List(Of String)
                        ' Example: 用户 "u1,u2" becomes u1,u2,u3 when u3 is checked, or u1 when u2
                        ' is unchecked. An empty field splits into one blank item, and the Trim on
                        ' write removes the leading comma it leaves.
                        user.AddRange(dr("用户").trim(",").split(","))
                        condition = Node1.Text.Trim("←")
                        If tree2.SelectedNode.Checked = True Then
                            ' The target state comes from tree2's selected node, not from e.Node.
                            If Not user.Contains(condition) Then user.Add(condition)
                        Else
                            If user.Contains(condition) Then user.Remove(condition)
                        End If
                        ' Descendant nodes are made to mirror the selected node's check state.
                        If Node2.Checked <> tree2.SelectedNode.Checked Then
                            Node2.Checked = tree2.SelectedNode.Checked
                        End If
                        dr("用户") = String.Join(",", user.ToArray).Trim(",")
                        ' Changes stay in the data table; this only enables the save button.
                        GlobalProperties.Forms("ERP界面").Controls("授权保存").Enabled = True
                    Next
                Next
            Next
        End If
    End Sub

    Public Sub Click_11e766b0(ByVal e As Foxtable.ControlEventArgs) 'A卡录入与审查 - 业务员破损行
        ' Filters to rows whose intent level is X.
        Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[意向级别] = 'X'"
    End Sub

    Public Sub Click_12b3053a(ByVal e As Foxtable.ControlEventArgs) '人事档案列表人员离退 - 业务处理
        '人事档案_人事档案Table1
        If Tables("离退记录").Current.IsNull("离退日期") = False Then
            ' Marks the employee as left, copies the departure date, turns off attendance, then
            ' saves both rows.
            GlobalProperties.Tables("人事档案_人事档案Table1").current("职位状态") = "离职"
            GlobalProperties.Tables("人事档案_人事档案Table1").current("离职时间") = GlobalProperties.Tables("离退记录").current("离退日期")
            GlobalProperties.Tables("人事档案_人事档案Table1").current("开启考勤") = False
            GlobalProperties.Tables("离退记录").current.save
            GlobalProperties.Tables("人事档案_人事档案Table1").current.save
            ' When 合 is 1, every unexpired row loaded in 合同信息 is ended at server time and flagged
            ' expired, then 合 is cleared.
            If GlobalProperties.Tables("人事档案_人事档案Table1").current("合") = 1 Then
                For Each dr As DataRow In DataTables("合同信息").DataRows
                    If dr("劳动合同_到期") = False Then
                        dr("劳动合同_结束时间") = Functions.Execute("服务器时间")
                        dr("劳动合同_到期") = True
                    End If
                Next
                '清除Trace
                GlobalProperties.Tables("人事档案_人事档案Table1").current("合") = Nothing
                GlobalProperties.Tables("人事档案_人事档案Table1").current.save
                '保存结果
                GlobalProperties.DataTables("合同信息").save
                ' Saving happens before the temporary data table is removed, so the contract edits
                ' persist.
                GlobalProperties.DataTables.Delete("合同信息")
            End If
            ' 离退记录 is removed only after its row was saved above.
            GlobalProperties.DataTables.Delete("离退记录")
            e.Form.Close()
        Else
            MessageBox.Show("请填入【离退日期】")
        End If
    End Sub

    Public Sub Click_12b649c9(ByVal e As Foxtable.ControlEventArgs) 'A卡录入与审查 - 重点客户
        Dim t As Foxtable.Table = Tables("A卡录入与审查_A卡录入与审查table2")
        ' Jumps to the first row only when the current row has no pending edits; otherwise the
        ' user is warned.
        If t.Current.DataRow.RowState = DataRowState.Unchanged Then
            t.Position = 0
        Else
            MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
        End If
        t = Nothing
    End Sub

    Public Sub Click_1497a0c5(ByVal e As Foxtable.ControlEventArgs) '授权TreeView2 - 添加权限
        Dim x As Integer
        Dim tree = CType(e.Form.Controls("TreeView2"), Foxtable.WinForm.TreeView)
        Dim nodeup As Foxtable.WinForm.TreeNode = tree.SelectedNode
        tree.Select()
        ' A level-1 node is a permission, so its parent group receives the new entry.
        If nodeup.Level = 1 Then
            nodeup = nodeup.ParentNode
        End If
        ' Finds the first unused name: with 权限1 and 权限2 present, x reaches 3 and 权限3 is added.
        Do While True
            x += 1
            Dim s As String = "权限" & x
            If nodeup.Nodes.Contains(s) = False Then
                Dim newnode As Foxtable.WinForm.TreeNode = nodeup.Nodes.Add(s)
                ' The new row records the group node's Name and the permission text.
                Dim dr As DataRow = DataTables("授权_授权table1").AddNew(1)
                dr("分组") = nodeup.Name
                dr("权限") = s
                GlobalProperties.Forms("ERP界面").Controls("授权保存").Enabled = True
                tree.SelectedNode = newnode
                ' Starts label editing so the user can rename the new permission at once.
                tree.BeginEdit()
                Exit Do
            End If
        Loop
    End Sub

    Public Sub Click_14ef7ed8(ByVal e As Foxtable.ControlEventArgs) '绩效考核录入 - 筛选
        ' Builds the first and last day of the server's month. The filter uses exclusive bounds
        ' one day outside: for a 30-day month, it keeps rows after day 0 (the previous month's
        ' last day) and before day 31.
        Dim FirstDate As New DateTime(Functions.Execute("服务器时间").Year, Functions.Execute("服务器时间").month, 1)
        Dim LastDate As New DateTime(Functions.Execute("服务器时间").Year, Functions.Execute("服务器时间").month, DateTime.DaysInMonth(Functions.Execute("服务器时间").Year, Functions.Execute("服务器时间").Month))
        Tables("绩效录入与审查_绩效录入与审查table1").Filter = "[检查日期] > #" & FirstDate.AddDays(-1) & "# And [检查日期] < #" & LastDate.AddDays(1) & "#"
    End Sub

    Public Sub TextChanged_1520ee0f(ByVal e As Foxtable.ControlEventArgs) '绩效考核录入 - 老员工绩效改变当月绩效
        ' Any change to this text enables Button07.
        Forms("绩效考核录入").Controls("Button07").Enabled = True
    End Sub

    Public Sub Enter_15512c1e(ByVal e As Foxtable.ControlEventArgs) '次月绩效 - 进入
        ' Rebuilds the combo list from the 序号 column each time the control is entered.
        e.Sender.ComboList = GlobalProperties.DataTables("考核项目定义_考核项目定义table1").GetComboListString("序号", "", "")
    End Sub

    Public Sub Click_155f8b3f(ByVal e As Foxtable.ControlEventArgs) 'A卡录入与审查 - 退出
        ' Required fields; the first null one is named in the message and stops the exit.
        Dim ControlsList As String = "客户来源|客户名称|联系号码|欲购车型|意向级别|建档日期|最后联系日期|最后一次回访情况"
        For Each a As String In ControlsList.Split("|")
            If Tables("A卡录入与审查_A卡录入与审查table2").Current.IsNull(a) Then
                MessageBox.Show("【" & a & "】未填写,无法退出!")
                Exit Sub
            End If
        Next
        Dim t As Foxtable.Table = Tables("A卡录入与审查_A卡录入与审查table2")
        ' An unchanged row closes at once. Otherwise Yes rejects the row's edits before closing,
        ' and No keeps the form open.
        If t.Current.DataRow.RowState = DataRowState.Unchanged Then
            e.Form.Close()
        Else
            Dim result As DialogResult = MessageBox.Show("没有保存,是否放弃保存?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If result = System.Windows.Forms.DialogResult.No Then Exit Sub
            t.Current.Reject()
            e.Form.close()
            t = Nothing
        End If
    End Sub

    Public Sub TextChanged_191d47b4(ByVal e As Foxtable.ControlEventArgs) '更改用户
        ' Any text change enables Button2.
        e.Form.Controls("Button2").Enabled = True
    End Sub

    Public Sub Click_19a535ed(ByVal e As Foxtable.ControlEventArgs) '系统事件 -保开
        ' Acts only when a list item is selected. The 更改用户 form title then carries that item's
        ' text.
        If e.Form.Controls("ListBox1").SelectedIndex >= 0 Then
            GlobalProperties.Forms("更改用户").Text = "更改用户-" & e.Form.Controls("ListBox1").Text
            GlobalProperties.Forms("更改用户").Open(Integer.MaxValue, Integer.MaxValue)
            e.Form.Controls("ListBox1").Select()
        End If
    End Sub

    Public Sub MouseDown_1aa853f3(ByVal e As Foxtable.ControlMouseEventArgs) '考勤管理
        ' Only a left click focuses the attendance table and shows the 视图管理 menu at the click
        ' position on the sender.
        If e.Button = MouseButtons.Left Then
            GlobalProperties.Tables("考勤管理_考勤管理Table1").Focus()
            GlobalProperties.ContextMenus.Items("视图管理").Show(e.Sender, e.X, e.Y)
        End If
    End Sub

End Module
