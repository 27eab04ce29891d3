' Event handlers for several Foxtable forms. Each is tied to one control or form event, and they
' act through the global Tables, DataTables, Forms and Connections collections rather than calling
' each other. Many of them work on the shared table A卡录入与审查_A卡录入与审查table2: a review button
' rewrites the 业务员申请 value of its current row, tree-view handlers set its Filter, and other
' buttons clear that filter, undo the current row or assign 销售顾问 in bulk. Other handlers save a
' grid's rows under a name the user types, filter staff whose contracts end within 30 days, and
' copy customer rows from a second database into local sync tables. Because of Option Compare
' Text, the = and <> string comparisons written in this code ignore case.
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties
Imports System.Windows.Forms

Partial Public Module UserCode

    ''' <summary>
    ''' Maps the current row's 业务员申请 value to the 驳回 text for the same kind of request, both from
    ''' the pending 申请 states and from the 批准 states. The two 批准 outcome states also restore 意向级别,
    ''' and 批准修改 and 批准删除 also set 客户资料锁定 to True. Any other value matches no branch, and the row is
    ''' only saved.
    ''' </summary>
    Public Sub Click_a6d39c4f(ByVal e As Foxtable.ControlEventArgs)
        If Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "申请战败" Then
            Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "驳回 战败申请"
        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "申请战胜" Then
            Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "驳回 战胜申请"
        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "申请修改" Then
            Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "驳回 修改申请"
        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "申请删除" Then
            Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "驳回 删除申请"
        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "批准战败" Then
            ' 意向级别 is taken from the global Vars entry YXJB, so whatever is stored there at click
            ' time becomes the row's level.
            Tables("A卡录入与审查_A卡录入与审查table2").Current("意向级别") = Vars("YXJB")
            Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "驳回 战败申请"
        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "批准战胜" Then
            Tables("A卡录入与审查_A卡录入与审查table2").Current("意向级别") = Vars("YXJB")
            Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "驳回 战胜申请"
        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "批准修改" Then
            Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "驳回 修改申请"
            Tables("A卡录入与审查_A卡录入与审查table2").Current("客户资料锁定") = True
        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "批准删除" Then
            Tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "驳回 删除申请"
            Tables("A卡录入与审查_A卡录入与审查table2").Current("客户资料锁定") = True
        End If
        ' Saves after whichever branch ran, so the change is written at once rather than waiting
        ' for a table-wide save.
        Tables("A卡录入与审查_A卡录入与审查table2").Current.Save()
    End Sub
    ''' <summary>
    ''' Typing in this text box enables Button2 on the sender's form; nothing in this handler
    ''' disables it again.
    ''' </summary>
    Public Sub TextChanged_a7c0bd2d(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("Button2").Enabled = True
    End Sub

    Public Sub TextChanged_ad185226(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("Button1").Enabled = True
    End Sub

    ''' <summary>
    ''' Reaches Button07 by form name through Forms("绩效考核录入") instead of through e.Form.
    ''' </summary>
    Public Sub TextChanged_a806a780(ByVal e As Foxtable.ControlEventArgs)
        Forms("绩效考核录入").Controls("Button07").Enabled = True
    End Sub
    ''' <summary>
    ''' Builds the tree from the DataTable returned by the project function 参数设定表, with 客户来源_渠道类型
    ''' values as top nodes and 客户来源_细分类型 values as their children.
    ''' </summary>
    Public Sub AfterLoad_a7cded17(ByVal e As Foxtable.FormEventArgs)
        Dim t1 As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        t1.BuildTree(Functions.Execute("参数设定表"), "客户来源_渠道类型|客户来源_细分类型")
    End Sub
    ''' <summary>
    ''' Copies the rows of the form's Table1 grid into 保存设置, tags them with a name the user types,
    ''' and adds a tree node with that name. Cancelling the input box does nothing, and a name that
    ''' already exists as a node key is refused with a message.
    ''' </summary>
    Public Sub Click_aa6be833(ByVal e As Foxtable.ControlEventArgs)
        ' The config value bm is used as the 表名 condition when the user's saved rows are loaded.
        Dim code As String = ProjectConfig.GetConfigValue("bm", "")
        Dim name As String
        If GlobalProperties.InputValue(name, "保存设置", "请输入要保存设置的名字:") = True Then
            Dim t1 As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
            If t1.Nodes.Contains(name) Then
                MessageBox.Show("同名筛选已存在,请重新命名!")
            Else
                Dim node As Foxtable.WinForm.TreeNode = t1.Nodes.Add(name, name)
                Dim builder As New DataTableBuilder("保存设置")
                builder.Build(False)
                ' Single quotes in 工号 and 表名 are doubled so they stay inside the SQL literals; for
                ' example a value a'b becomes 'a''b'. Appending "" turns a missing 工号 into an
                ' empty string before Replace runs.
                DataTables("保存设置").Fill("Select * From {保存设置} where 工号 = '" & Replace(Functions.Execute("登录用户人事信息")("工号") & "", "'", "''") & "' And 表名 = '" & Replace(code, "'", "''") & "'", "华泰内控系统-ERP", False)
                Dim t2 As Table = Tables(e.Form.Name & "_Table1")
                ' Walks the grid backwards by index. Each grid row adds one 保存设置 row, and each
                ' grid column is copied into the field of the same name, so 保存设置 needs a column
                ' for every grid column.
                For i As Integer = t2.Rows.Count - 2 To 0 Step -1
                    Dim r2 As Row = t2.Rows(i)
                    Dim r1 As DataRow = DataTables("保存设置").AddNew                    ' 获取新行
                    For Each c1 As Col In t2.Cols
                        r1("保存设置") = name
                        r1(c1.Name) = r2(c1.Name)
                    Next
                Next
                t2 = Nothing
                DataTables("保存设置").Save()
                ' Drops the temporary table after saving, so the next click builds and fills it
                ' again.
                If DataTables.Contains("保存设置") Then DataTables.Delete("保存设置")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only a level-2 node writes the three 调动后 fields, taking them from its path parts. For
    ''' example, a FullPath of A\B\C gives 区域 A, 部门 B and 岗位 C. Rows(0) is read before the level is
    ''' checked, so 人事调动录入_Table1 must already hold a row. The form closes whichever node was
    ''' clicked.
    ''' </summary>
    Public Sub NodeMouseClick_aaa81dcc(ByVal e As Foxtable.TreeViewEventArgs)
        Dim path As String, parts As String()
        path = e.Node.FullPath
        parts = path.Split("\")
        Dim r As Row = Tables("人事调动录入_Table1").Rows(0)
        Select Case e.Node.Level
            Case 2
                r("调动后区域") = parts(0)
                r("调动后部门") = parts(1)
                r("调动后岗位") = parts(2)
        End Select
        e.Form.Close()
    End Sub
    Public Sub Click_ab6b1245(ByVal e As Foxtable.ControlEventArgs)
        '合同到期员工设置
        Dim command As New SQLCommand
        command.ConnectionName = "华泰内控系统-ERP"
        ' The cutoff is the 服务器时间 value plus 30 days, written between # marks as a date literal.
        ' Only contracts not yet marked 到期 that end at or before the cutoff are returned.
        command.CommandText = "SELECT * From {劳动合同} where 劳动合同_到期 = false And [劳动合同_结束时间] <= #" & DateAdd("d", 30, Functions.Execute("服务器时间")) & "#"
        Dim t As DataTable = command.ExecuteReader
        Dim list As String = "'',"   ' An empty item keeps the list valid when no contract matches.
        For Each r1 As DataRow In t.DataRows
            ' Each 工号 is quoted and followed by a comma. For two matches A1 and B2 the list
            ' becomes '','A1','B2', and Trim removes the trailing comma before it is placed inside
            ' IN (...).
            list = list & "'" & r1("劳动合同_工号") & "',"
        Next
        Tables("人事档案_人事档案Table1").Filter = "职位状态 = '正式' and 工号 in (" & list.Trim(",") & ")"
    End Sub

    ''' <summary>
    ''' Keeps one branch open. Expanding a top-level node collapses every other top-level node, and
    ''' expanding a deeper node collapses its siblings under the same parent. Nodes are compared by
    ''' Name, so a sibling with the same Name as the expanded node stays open.
    ''' </summary>
    Public Sub AfterExpandNode_ac7826d7(ByVal e As Foxtable.TreeViewEventArgs)
        Dim Node1 As Foxtable.WinForm.TreeNode
        If e.Node.Level = 0 Then
            For Each Node1 In e.Sender.Nodes
                If Node1.Name <> e.Node.Name Then
                    Node1.CollapseAll()
                End If
            Next
        Else
            For Each Node1 In e.Node.ParentNode.Nodes
                If Node1.Name <> e.Node.Name Then
                    Node1.CollapseAll()
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Sets the filter of the review table from the level and text of the double-clicked node. A
    ''' node that matches no branch leaves the current filter as it is.
    ''' </summary>
    Public Sub NodeMouseDoubleClick_ac7826d7(ByVal e As Foxtable.TreeViewEventArgs)
        Dim path As String
        Dim parts As String()
        path = e.Node.FullPath
        parts = path.Split("\")
        Select Case e.Node.Level

            Case 0
                ' Exact texts are tested first, then substring tests in a fixed order. A top node
                ' whose text merely contains a keyword such as 销售顾问 therefore gets the Is Not Null
                ' filter on that column, and the first keyword found wins.
                If e.Node.Text = "加载全部客户" Then
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = ""
                ElseIf e.Node.Text = "今日新增客户" Then
                    ' The date filters test a date column for equality with the value returned by
                    ' 服务器时间.
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[建档日期] = #" & Functions.Execute("服务器时间") & "#"
                ElseIf e.Node.Text = "今日需回访客户" Then
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[下次回访日期] = #" & Functions.Execute("服务器时间") & "#"

                ElseIf e.Node.Text.IndexOf("申请状态") >= 0 Then
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "业务员申请 Is Not Null"
                ElseIf e.Node.Text.IndexOf("销售顾问") >= 0 Then
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "销售顾问 Is Not Null"
                ElseIf e.Node.Text.IndexOf("客户来源") >= 0 Then
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "客户来源 Is Not Null"
                ElseIf e.Node.Text.IndexOf("欲购车型") >= 0 Then
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "欲购车型 Is Not Null"
                ElseIf e.Node.Text.IndexOf("意向级别") >= 0 Then
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "意向级别 Is Not Null"
                End If


            Case 1
                ' At level 1 the parent's text picks the column. Most columns use like 'text*' as
                ' a prefix match, while 销售顾问 and the ordinary 意向级别 nodes use equality.
                If e.Node.ParentNode.Text = "销售顾问" Then
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[销售顾问] = '" & e.Node.Text & "'"
                ElseIf e.Node.ParentNode.Text = "申请状态" Then
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[业务员申请] like '" & e.Node.Text & "*'"
                ElseIf e.Node.ParentNode.Text = "客户来源" Then
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[客户来源] like '" & e.Node.Text & "*'"

                ElseIf e.Node.ParentNode.Text = "欲购车型" Then
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[欲购车型] like '" & e.Node.Text & "*'"
                ElseIf e.Node.ParentNode.Text = "意向级别" Then
                    ' The 有效客户 node matches every 意向级别 except O and X.
                    If e.Node.Text <> "有效客户" Then
                        Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[意向级别] = '" & e.Node.Text & "'"
                    Else
                        Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[意向级别] <> 'O' And [意向级别] <> 'X'"
                    End If
                ElseIf e.Node.ParentNode.Text = "区域区分" Then
                    ' This pattern has no wildcard, so like behaves as a whole-value match here.
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[区域区分] like '" & e.Node.Text & "'"
                End If


            ' Under 报纸 and 户外广告, the pattern '*text' matches 客户来源 values that end with the node
            ' text, the reverse of the level-1 prefix match. Under the four model parents, 欲购车型
            ' must start with the node text.
            Case 2
                If e.Node.ParentNode.Text = "报纸" Then
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[客户来源] like '*" & e.Node.Text & "'"
                ElseIf e.Node.ParentNode.Text = "户外广告" Then
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[客户来源] like '*" & e.Node.Text & "'"


                ElseIf e.Node.ParentNode.Text = "瑞风" Then
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[欲购车型] like '" & e.Node.Text & "*'"

                ElseIf e.Node.ParentNode.Text = "瑞鹰" Then
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[欲购车型] like '" & e.Node.Text & "*'"

                ElseIf e.Node.ParentNode.Text = "和悦" Then
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[欲购车型] like '" & e.Node.Text & "*'"

                ElseIf e.Node.ParentNode.Text = "同悦" Then
                    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[欲购车型] like '" & e.Node.Text & "*'"

                End If

        End Select
    End Sub

    ''' <summary>
    ''' Assigns the combobox1 value as 销售顾问 to each row from TopRow to BottomRow inclusive, saving
    ''' each row as soon as it is changed.
    ''' </summary>
    Public Sub Click_ae22855f(ByVal e As Foxtable.ControlEventArgs)
        '批量设置客户销售顾问按钮
        Dim t1 As Table = Tables("A卡录入与审查_A卡录入与审查table2")
        For i As Integer = t1.TopRow To t1.BottomRow
            t1.Rows(i)("销售顾问") = e.Form.Controls("combobox1").value
            t1.Rows(i).Save()
        Next
    End Sub


    ''' <summary>
    ''' Clears the filter of the table named by the config value bm, the same value used as 表名 when
    ''' settings are saved.
    ''' </summary>
    Public Sub Click_aeb73d5e(ByVal e As Foxtable.ControlEventArgs)
        Dim code As String = ProjectConfig.GetConfigValue("bm", "")
        Tables(code).Filter = ""
    End Sub

    Public Sub Click_aeef5e1f(ByVal e As Foxtable.ControlEventArgs)
        Tables("A卡录入与审查_A卡录入与审查table2").Filter = ""
    End Sub

    ''' <summary>
    ''' An Unchanged current row closes the form at once. Otherwise the user must confirm: No keeps
    ''' the form open, and Yes rejects the row's pending edits and then closes.
    ''' </summary>
    Public Sub Click_af169ba6(ByVal e As Foxtable.ControlEventArgs)
        Dim t1 As Table = Tables("人事档案_人事档案table1")
        If t1.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
            e.Form.Close()
        Else
            Dim res As DialogResult = MessageBox.Show("没有保存,是否放弃保存?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If res = Windows.Forms.DialogResult.No Then Exit Sub
            t1.Current.Reject()
            e.Form.Close()
            t1 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs only if TryConnect succeeds. It registers the 西区 connection, first deleting any entry
    ''' with the same name so the new string is used. Then it compares remote 销售意向客户进度管制 rows with
    ''' local rows by 联系号码.
    ''' </summary>
    Public Sub Click_b1f44572(ByVal e As Foxtable.ControlEventArgs)
        Dim cs As String
        ' The password is kept in the project's settings, not in the code.
        cs = "Provider=SQLOLEDB.1;Password=" & ProjectConfig.GetConfigValue("西区数据库密码") & ";Persist Security Info=True;User ID=sa;Initial Catalog=ERP数据库_西区;Data Source=db-west.example,1433"
        If Connections.TryConnect(cs) Then           '测试能否连接数据源
            If Not Connections.Contains("华泰内控系统-ERP(西区)") Then
                Connections.Add("华泰内控系统-ERP(西区)", cs)
            Else
                Connections.Delete("华泰内控系统-ERP(西区)")
                Connections.Add("华泰内控系统-ERP(西区)", cs)
            End If

            Dim cmd As New SQLCommand
            cmd.ConnectionName = "华泰内控系统-ERP(西区)"
            cmd.CommandText = "SELECT * From {销售意向客户进度管制}"
            Dim t As DataTable = cmd.ExecuteReader
            Dim cmd2 As New SQLCommand
            cmd2.ConnectionName = "华泰内控系统-ERP"
            cmd2.CommandText = "SELECT * From {销售意向客户进度管制}"
            Dim t3 As DataTable = cmd2.ExecuteReader
            For Each r1 As DataRow In t.DataRows
                ' A number missing locally copies the remote row into 数据同步table1 over the remote
                ' columns. A number found locally with a different 区域区分 is a conflict and goes to
                ' 数据同步table3 over the local columns. A number found with the same 区域区分 is skipped.
                If t3.Find("联系号码 = '" & r1("联系号码") & "'") Is Nothing Then              '从数据源查找DataRow,
                    Dim r2 As DataRow = DataTables("数据同步_数据同步table1").AddNew(1)                    ' 获取新行                

                    For Each c1 As DataCol In t.DataCols
                        r2(c1.Name) = r1(c1.Name)
                    Next
                ElseIf t3.Find("联系号码 = '" & r1("联系号码") & "' and 区域区分 <> '" & r1("区域区分") & "'") IsNot Nothing Then
                    Dim r2 As DataRow = DataTables("数据同步_数据同步table3").AddNew(1)                    ' 获取新行
                    For Each c1 As DataCol In t3.DataCols
                        r2(c1.Name) = r1(c1.Name)
                    Next
                    ' The label and button are refreshed for each conflict, so they show the
                    ' running count.
                    e.Form.Controls("数据同步label1").text = Tables("数据同步_数据同步table3").Count() & "条"
                    e.Form.Controls("数据同步button3").visible = True

                End If
            Next
            ' One message after the loop gives the final count of conflicts.
            If Tables("数据同步_数据同步table3").Count() > 0 Then
                MsgBox("共有" & Tables("数据同步_数据同步table3").Count() & "条冲突数据 未被合并!")
            End If
            ' Reuses the 西区 command for the history table, then appends five named columns to
            ' 数据同步table2 through a Filler. ExcludeExistValue and Distinct keep repeated values
            ' out, while Null values are still copied.
            cmd.CommandText = "SELECT * From {意向客户历史回访情况}"
            Dim t21 As DataTable = cmd.ExecuteReader
            Dim f As New Filler
            f.SourceTable = t21
            f.SourceCols = "编号,意向级别,最后联系日期,最后一次回访情况,备注"
            f.DataTable = DataTables("数据同步_数据同步table2")
            f.DataCols = "编号,意向级别,最后联系日期,最后一次回访情况,备注"
            f.ExcludeExistValue = True
            f.ExcludeNullValue = False
            f.Distinct = True
            f.Append = True
            f.Fill()
            ' Only table1 and table2 are offered for saving; the conflict rows collected in table3
            ' are not saved here.
            If DataTables("数据同步_数据同步table1").HasChanges Or DataTables("数据同步_数据同步table2").HasChanges Then
                Dim res As DialogResult = MessageBox.Show("同步完成,是否保存同步的数据至本地?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If res = Windows.Forms.DialogResult.Yes Then
                    DataTables("数据同步_数据同步table1").Save()
                    DataTables("数据同步_数据同步table2").Save()
                End If
            Else
                MessageBox.Show("无数据可同步!")
            End If
        Else
            MessageBox.Show("数据源无法连通!")
        End If
        ' The button disables itself in every case, including a failed connection, so it cannot be
        ' clicked again on this form.
        e.Sender.enabled = False
    End Sub

    ''' <summary>
    ''' Undoes edits on the current row of the review table with Reject. An Unchanged row only gets
    ''' a message. If the table has no rows after the reject, the form closes.
    ''' </summary>
    Public Sub Click_b2344f93(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table = Tables("A卡录入与审查_A卡录入与审查table2")
        If t.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
            MessageBox.Show("该记录未曾修改,无法撤销!:) ")
        Else
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Reject()
            MessageBox.Show("已经撤销修改!:) ")
            If Tables("A卡录入与审查_A卡录入与审查table2").Rows.Count = 0 Then
                e.Form.Close()
            End If
        End If
        t = Nothing
    End Sub


End Module
