' Event handlers for Foxtable forms, each tied to one control or form by the suffix in its name,
' that read and change rows of shared tables reached through GlobalProperties. Handlers pass state
' through GlobalProperties.Vars: "Filter" holds a table filter across a reload, and
' "xxnrbt"/"xxnr" carry a heading and text into a detail form before it opens. Several handlers
' build filter strings from tree node paths or from the "服务器时间" function. Delete handlers ask for
' confirmation first and save right after deleting. Option Compare Text makes string comparisons
' in this module, such as the tree node name checks, ignore case.
Option Compare Text
Imports Foxtable
Imports Foxtable.Lib

Partial Public Module UserCode

#Region "意向客户进度管制"

#Region "提交上级审核"
    ''' <summary>
    ''' Reopens the current performance record. It unlocks the input controls, resets the review
    ''' status and clears the review time and final reviewer. It then refreshes the counter labels
    ''' on the "ERP界面" form, disables the sending button and saves the row.
    ''' </summary>
    Public Sub Click_6052abbd(ByVal e As Foxtable.ControlEventArgs)
        Dim controlName As String
        For Each controlName In "DateTimePicker1|DateTimePicker2|DateTimePicker3|ComboBox02|ComboBox11|ComboBox10|TextBox8|TextBox5|ComboBox7|ComboBox9|ComboBox01".Split("|")
            e.Form.Controls(controlName).enabled = True
        Next '先将控件解锁
        e.Form.Controls("DropBox3").AllowEditValue = True
        e.Form.Controls("DropBox4").AllowEditValue = True
        e.Form.Controls("DropBox5").AllowEditValue = True
        GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Current("审核状态") = 0 '审核状态未设置

        '上级审核不需要加锁管负责
        e.Form.Controls("PictureBox6").visible = False '解锁后，将加锁图案隐藏
        GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Current("审核时间") = Nothing
        GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Current("最终审核者") = Nothing
        '刷新数字
        Dim Label40 As Foxtable.WinForm.Label = GlobalProperties.Forms("ERP界面").Controls("绩效录入与审查Label40")
        Dim Label41 As Foxtable.WinForm.Label = GlobalProperties.Forms("ERP界面").Controls("绩效录入与审查Label41")
        Dim LabelA As Foxtable.WinForm.Label = GlobalProperties.Forms("ERP界面").Controls("绩效录入与审查LabelA")
        Dim Label50 As Foxtable.WinForm.Label = GlobalProperties.Forms("ERP界面").Controls("绩效录入与审查Label50")
        Dim Label51 As Foxtable.WinForm.Label = GlobalProperties.Forms("ERP界面").Controls("绩效录入与审查Label51")
        ' DayOfWeek is 0 for Sunday, so weeks run Monday to Sunday. For Wednesday (wk=3),
        ' weekstart is today-2 and weekend is today+4. For Sunday (wk=0), weekstart is today-6 and
        ' weekend is today.
        Dim wk As Integer = GlobalProperties.Functions.Execute("服务器时间").DayOfWeek
        Dim weekstart As Date = IIf(wk = 0, GlobalProperties.Functions.Execute("服务器时间").Adddays(wk - 6), GlobalProperties.Functions.Execute("服务器时间").Adddays(1 - wk))
        Dim weekend As Date = IIf(wk = 0, GlobalProperties.Functions.Execute("服务器时间").Adddays(wk), GlobalProperties.Functions.Execute("服务器时间").Adddays(7 - wk))
        ' The month range runs from day 1 to DaysInMonth of the server month, so in a 30-day month
        ' monthend falls on day 30.
        Dim monthstart As Date = New Date(GlobalProperties.Functions.Execute("服务器时间").Year, GlobalProperties.Functions.Execute("服务器时间").month, 1)
        Dim monthend As Date = New Date(GlobalProperties.Functions.Execute("服务器时间").Year, GlobalProperties.Functions.Execute("服务器时间").month, DateTime.DaysInMonth(GlobalProperties.Functions.Execute("服务器时间").Year, GlobalProperties.Functions.Execute("服务器时间").Month))
        ' Label40 counts pending rows (status 0) entered at or after the server time, and Label41
        ' counts those entered before it. The date goes into the filter as a #...# literal.
        Label40.Text = GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Compute("count(审核状态)", "审核状态 = 0 and [录入时间] >= #" & GlobalProperties.Functions.Execute("服务器时间") & "#") '日inf
        Label41.Text = GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Compute("count(审核状态)", "审核状态 = 0 and [录入时间] < #" & GlobalProperties.Functions.Execute("服务器时间") & "#") '历史inf
        LabelA.Text = GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Compute("count(审核状态)", "[审核时间] = #" & GlobalProperties.Functions.Execute("服务器时间") & "#") '日累计
        ' The comparisons are strict, so each bound is widened by one day. For a date-only 审核时间,
        ' this keeps weekstart and weekend inside the range. The month count below uses the same
        ' pattern.
        Label50.Text = GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Compute("count(审核状态)", "[审核时间] > #" & weekstart.AddDays(-1) & "# And [审核时间] < #" & weekend.AddDays(1) & "#") '周累计
        Label51.Text = GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Compute("count(审核状态)", "[审核时间] > #" & monthstart.AddDays(-1) & "# And [审核时间] < #" & monthend.AddDays(1) & "#") '月累计
        e.Sender.Enabled = False
        ' The status was just set to 0, so the And gives False and button10 stays disabled
        ' whatever the permission check returns.
        e.Form.Controls("button10").enabled = GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Current("审核状态") And GlobalProperties.Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效审核")
        GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Current.Save()
    End Sub
#End Region

#End Region

#Region "人事档案"

#Region "全部显示刷新"
    ''' <summary>
    ''' Reacts only to the left button. It focuses the 人事档案 table before showing the "视图管理" menu at
    ''' the click point, which is relative to the sender.
    ''' </summary>
    Public Sub MouseDown_63eb2a2c(ByVal e As Foxtable.ControlMouseEventArgs)
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            GlobalProperties.Tables("人事档案_人事档案Table1").Focus()
            GlobalProperties.ContextMenus("视图管理").Show(e.Sender, e.X, e.Y)
        End If
    End Sub

#End Region
#End Region

#Region "考核项目定义"
    ''' <summary>
    ''' Accordion behaviour: expanding a root node collapses all other root nodes, and expanding a
    ''' deeper node collapses its siblings under the same parent. Nodes are matched by Name, so a
    ''' sibling with the same name stays open.
    ''' </summary>
    Public Sub AfterExpandNode_64a8f65d(ByVal e As Foxtable.TreeViewEventArgs)
        If e.Node.Level = 0 Then
            For Each n As Foxtable.WinForm.TreeNode In e.Sender.Nodes
                If n.Name <> e.Node.Name Then n.CollapseAll()
            Next
        Else
            For Each n As Foxtable.WinForm.TreeNode In e.Node.ParentNode.Nodes
                If n.Name <> e.Node.Name Then n.CollapseAll()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Splitting FullPath on "\" gives one segment per level, so nodeArray(k) is the text of the
    ''' ancestor at level k. For example, a level-2 node "A\B\C" filters on 考核分类='A', 部门='B' and
    ''' 岗位='C'. A double-click deeper than level 3 leaves the filter unchanged.
    ''' </summary>
    Public Sub NodeMouseDoubleClick_64a8f65d(ByVal e As Foxtable.TreeViewEventArgs)

        Dim FullPath = e.Node.FullPath
        Dim nodeArray() As String
        nodeArray = FullPath.Split("\")
        Select Case e.Node.Level
            Case 0
                If e.Node.Text = "全部显示" Then
                    GlobalProperties.Tables("考核项目定义_考核项目定义table1").Filter = ""
                Else
                    GlobalProperties.Tables("考核项目定义_考核项目定义table1").Filter = "[考核分类] = '" & nodeArray(0) & "'"
                End If
            Case 1
                GlobalProperties.Tables("考核项目定义_考核项目定义table1").Filter = "[考核分类] = '" & nodeArray(0) & "' And [部门] = '" & nodeArray(1) & "'"
            Case 2
                GlobalProperties.Tables("考核项目定义_考核项目定义table1").Filter = "[考核分类] = '" & nodeArray(0) & "' And [部门] = '" & nodeArray(1) & _
                    "' And [岗位] = '" & nodeArray(2) & "'"
            Case 3 '有分类层次后需要加入岗位分类
                GlobalProperties.Tables("考核项目定义_考核项目定义table1").Filter = "[考核分类] = '" & nodeArray(0) & "' And [部门] = '" & nodeArray(1) & _
                    "' And [岗位] = '" & nodeArray(2) & "' And [大类] = '" & nodeArray(3) & "'"
        End Select
    End Sub

    ''' <summary>
    ''' The filter is captured before Load and put back afterwards, so the reloaded data stays
    ''' narrowed to what the user was viewing.
    ''' </summary>
    Public Sub Click_66f0fdee(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Vars("Filter") = GlobalProperties.Tables("考核项目定义_考核项目定义table1").Filter
        GlobalProperties.DataTables("考核项目定义_考核项目定义table1").Load()
        GlobalProperties.Tables("考核项目定义_考核项目定义table1").Filter = GlobalProperties.Vars("Filter")

    End Sub
    Public Sub MouseEnter_66f0fdee(ByVal e As Foxtable.ControlEventArgs)
        e.Sender.ToolTip = "刷新"
    End Sub

#End Region

#Region "销售跟踪问题"
    ''' <summary>
    ''' Resets the query-condition table of whichever form raised the event, found as form name +
    ''' "_Table1". It blanks five columns and then removes every row. Finally it adds one fresh row
    ''' with comparison "=", the logged-in user's 工号 and the current table's name.
    ''' </summary>
    Public Sub Click_67089c9d(ByVal e As Foxtable.ControlEventArgs)
        '清空查询表，如果是第一次加载
        GlobalProperties.DataTables(e.Form.Name & "_Table1").ReplaceFor("查询项目", "", "")
        GlobalProperties.DataTables(e.Form.Name & "_Table1").ReplaceFor("查询内容", "", "")
        GlobalProperties.DataTables(e.Form.Name & "_Table1").ReplaceFor("比较", "", "")
        GlobalProperties.DataTables(e.Form.Name & "_Table1").ReplaceFor("逻辑", "", "")
        GlobalProperties.DataTables(e.Form.Name & "_Table1").ReplaceFor("公式", "", "")

        GlobalProperties.DataTables(e.Form.Name & "_Table1").DataRows.Clear()
        GlobalProperties.Tables(e.Form.Name & "_Table1").AddNew
        GlobalProperties.Tables(e.Form.Name & "_Table1").Rows(0)("比较") = "="
        GlobalProperties.Tables(e.Form.Name & "_Table1").Rows(0)("工号") = GlobalProperties.Functions.Execute("登录用户人事信息")("工号")
        GlobalProperties.Tables(e.Form.Name & "_Table1").Rows(0)("表名") = GlobalProperties.CurrentTable.Name

    End Sub
#End Region

#Region "绩效人员未审核"
    ''' <summary>
    ''' The heading and the sender's value go into Vars before a form opens, so that form can read
    ''' them. Users who pass the A卡审核 permission check get the read-only variant.
    ''' </summary>
    Public Sub ModalButtonClick_679833f0(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Vars("xxnrbt") = "最后一次回访情况"
        GlobalProperties.Vars("xxnr") = e.Sender.value

        If GlobalProperties.Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡审核") Then
            GlobalProperties.Forms("详细内容readonly").Open()
        Else

            GlobalProperties.Forms("详细内容").Open()
        End If
    End Sub
    ''' <summary>
    ''' Any edit to the text enables Button2.
    ''' </summary>
    Public Sub TextChanged_679833f0(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("Button2").Enabled = True
    End Sub


#End Region

#Region "数据同步"
    ''' <summary>
    ''' Table1 is cleared on every double-click, but only root nodes load anything. Double-clicking
    ''' any other level leaves the table empty.
    ''' </summary>
    Public Sub NodeMouseDoubleClick_6958880e(ByVal e As Foxtable.TreeViewEventArgs)
        Dim BM As String = ProjectConfig.GetConfigValue("bm", "")
        GlobalProperties.DataTables(e.Form.Name & "_Table1").DataRows.Clear()
        Dim FullPath = e.Node.FullPath
        Dim nodeArray() As String
        nodeArray = FullPath.Split("\")
        Select Case e.Node.Level
            Case 0
                Dim cmdtemplate As New Foxtable.SQLCommand
                cmdtemplate.ConnectionName = "华泰内控系统-ERP"
                ' Single quotes are doubled in each value to keep the SQL string literals intact.
                ' The & "" turns a null 工号 into an empty string before Replace.
                cmdtemplate.CommandText = "SELECT * From {保存设置} Where [保存设置] = '" & Replace(nodeArray(0), "'", "''") & "' And 工号 = '" & _
                    Replace(GlobalProperties.Functions.Execute("登录用户人事信息")("工号") & "", "'", "''") & "' And 表名 = '" & Replace(BM, "'", "''") & "'"
                Dim Templatetable As Foxtable.DataTable = cmdtemplate.ExecuteReader
                If Templatetable.DataRows.Count > 0 Then
                    With Templatetable
                        Dim r As Integer
                        ' Each saved row is copied into a new Table1 row, except the 保存设置 column.
                        ' The loop runs from last to first, so the rows are added in reverse of
                        ' the query's order.
                        For r = Templatetable.DataRows.Count - 1 To 0 Step -1
                            Dim dr As Foxtable.DataRow = Templatetable.DataRows(r)
                            Dim newRow As Foxtable.Row = GlobalProperties.Tables(e.Form.Name & "_Table1").AddNew()
                            Dim c As Foxtable.DataCol
                            For Each c In Templatetable.DataCols
                                If c.Name <> "保存设置" Then
                                    newRow(c.Name) = dr(c.Name)
                                End If
                            Next
                        Next
                    End With
                End If

        End Select
    End Sub
#End Region

    ''' <summary>
    ''' After a Yes, deletes every table1 row matching table1's current filter and saves. It then
    ''' deletes the current table2 row and saves that table too.
    ''' </summary>
    Public Sub Click_6ab3568e(ByVal e As Foxtable.ControlEventArgs)
        Dim result As DialogResult = MessageBox.Show("确认是否真的要删除?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result = Windows.Forms.DialogResult.Yes Then
            GlobalProperties.DataTables("A卡录入与审查_A卡录入与审查table1").DeleteFor(GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table1").Filter)
            GlobalProperties.DataTables("A卡录入与审查_A卡录入与审查table1").Save()
            GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Current.Delete()
            GlobalProperties.DataTables("A卡录入与审查_A卡录入与审查table2").Save()
        End If
    End Sub

    ''' <summary>
    ''' After deleting the current contract, if the table shows no contracts, it clears 合 on the
    ''' current personnel row, disables this button and button3, and saves that row. The contract
    ''' table is saved on every Yes.
    ''' </summary>
    Public Sub Click_6b977aef(ByVal e As Foxtable.ControlEventArgs)
        Dim result As DialogResult = MessageBox.Show("确认是否真的要删除?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result = Windows.Forms.DialogResult.Yes Then
            GlobalProperties.Tables("劳动合同_Table1").Current.Delete()
            If GlobalProperties.Tables("劳动合同_Table1").Count = 0 Then '判断是否还有合同
                GlobalProperties.Tables("人事档案_人事档案Table1").Current("合") = Nothing
                e.Sender.enabled = False '将控件关闭
                e.Form.Controls("button3").enabled = False
                GlobalProperties.Tables("人事档案_人事档案Table1").Current.Save()
            End If
            GlobalProperties.DataTables("劳动合同_Table1").Save()
        End If
    End Sub

    ''' <summary>
    ''' Same filter-preserving reload as the assessment-item refresh, applied to the contract table.
    ''' </summary>
    Public Sub Click_6c435400(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Vars("Filter") = GlobalProperties.Tables("合同管理_合同管理Table1").Filter
        GlobalProperties.DataTables("合同管理_合同管理Table1").Load()
        GlobalProperties.Tables("合同管理_合同管理Table1").Filter = GlobalProperties.Vars("Filter")
    End Sub

    ''' <summary>
    ''' Shows follow-ups whose next visit date is before the server time, leaving out intent levels
    ''' O and X.
    ''' </summary>
    Public Sub Click_6c702f2d(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[下次回访日期] < #" & GlobalProperties.Functions.Execute("服务器时间") & "# and 意向级别 <> 'O' and 意向级别 <> 'X'"
    End Sub

    ''' <summary>
    ''' Adds an education row and links it to the current personnel record by copying its 工号 into
    ''' 教育经历_编号. It then enables button8 on the 人事档案录入 form.
    ''' </summary>
    Public Sub Click_6ebe2fe0(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Tables("人事档案录入_Table5").AddNew()
        GlobalProperties.Tables("人事档案录入_Table5").Current("教育经历_编号") = GlobalProperties.Tables("人事档案_人事档案Table1").Current("工号")
        GlobalProperties.Forms("人事档案录入").Controls("button8").enabled = True
    End Sub


    ''' <summary>
    ''' Exports the conflict table to an .xls file with a sheet named "冲突数据". Cancelling the dialog
    ''' exports nothing.
    ''' </summary>
    Public Sub Click_6edb3728(ByVal e As Foxtable.ControlEventArgs)
        Dim d As New SaveFileDialog
        d.Filter = "Excel文件|*.xls"
        If d.ShowDialog = Windows.Forms.DialogResult.OK Then
            GlobalProperties.Tables("数据同步_数据同步table3").SaveExcel(d.FileName, "冲突数据")
        End If
    End Sub

    Public Sub Click_6f5f18c9(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[业务员申请] = '申请修改'"
    End Sub

    Public Sub Click_6fa7c872(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("考核详细规定").Open()
    End Sub

    ''' <summary>
    ''' Fills three tables from the same connection: progress rows whose _Identify is null, history
    ''' rows whose 编号 starts with XQ, and all conflict rows. Only the first two are made editable.
    ''' </summary>
    Public Sub AfterLoad_707539e3(ByVal e As Foxtable.FormEventArgs)
        GlobalProperties.Tables("数据同步_数据同步Table1").Fill("select * from {销售意向客户进度管制} Where [_Identify] Is Null", "华泰内控系统-ERP")
        GlobalProperties.Tables("数据同步_数据同步Table1").AllowEdit = True
        GlobalProperties.Tables("数据同步_数据同步Table2").Fill("select * from {意向客户历史回访情况} Where [编号] Like 'XQ%'", "华泰内控系统-ERP")
        GlobalProperties.Tables("数据同步_数据同步Table2").AllowEdit = True
        GlobalProperties.Tables("数据同步_数据同步Table3").Fill("SELECT * From {数据冲突}", "华泰内控系统-ERP")
    End Sub

    ''' <summary>
    ''' Blanking 业务员申请 makes the current row fall outside the "申请修改" filter set by Click_6f5f18c9.
    ''' The change is not saved here.
    ''' </summary>
    Public Sub Click_71b6f83a(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = ""
    End Sub
End Module
