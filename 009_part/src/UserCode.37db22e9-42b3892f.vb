' Event handlers for several Foxtable forms. Form loads fill a text box, a tree view and a list
' box. Tree events collapse sibling nodes and filter the vehicle table. Button clicks filter, save
' or update rows of the A-card, performance and personnel tables. The handlers share state through
' the global Vars collection and the named Tables: AfterLoad_37db22e9 reads Vars entries that must
' already hold values, and Click_3ff70231 writes Vars("YXJB"). Option Compare Text makes every
' string comparison in this module case-insensitive.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    Public Sub AfterLoad_37db22e9(ByVal e As Foxtable.FormEventArgs)
        ' The form title comes from Vars("xxnrbt"), and the text box content depends on which
        ' table is current when the form opens.
        e.Form.Text = Vars("xxnrbt")
        If CurrentTable.Name = "考勤管理_考勤管理Table3" Then
            ' The remark is copied only when the table has exactly one row; with zero or several
            ' rows the text box keeps its default.
            If Tables("考勤管理_考勤管理Table3").Rows.Count = 1 Then
                e.Form.Controls("textbox1").value = Tables("考勤管理_考勤管理Table3").Current("情况备注")
            End If
        ElseIf CurrentTable.Name = "绩效录入与审查_绩效录入与审查Table1" Then
            e.Form.Controls("textbox1").value = Vars("xxnr")
        ElseIf CurrentTable.Name = "A卡录入与审查_A卡录入与审查Table2" Then
            e.Form.Controls("textbox1").value = Vars("xxnr")
        End If
    End Sub

    '左侧树节点绑定
    Public Sub AfterLoad_385fb164(ByVal e As Foxtable.FormEventArgs)
        Dim tv As Foxtable.WinForm.TreeView = CType(e.Form.Controls("TreeView1"), Foxtable.WinForm.TreeView)
        Dim sql As New SQLCommand
        sql.ConnectionName = "华泰内控系统-ERP"
        sql.CommandText = "SELECT DISTINCT 省市,县市,区域 From {编码}"
        ' DISTINCT keeps one row per 省市/县市/区域 combination, so each path appears once in the tree.
        Dim dt As Foxtable.DataTable = sql.ExecuteReader()
        '绑定树节点
        tv.BuildTree(dt, "省市|县市|区域")
        ' This preselection is hard-coded: the tree needs at least 15 top-level nodes and at least
        ' 69 children under the fifteenth, otherwise the indexing throws.
        tv.SelectedNode = tv.Nodes(14).Nodes(68)
    End Sub

    Public Sub Click_39e2049a(ByVal e As Foxtable.ControlEventArgs)

        ' Only rows whose 意向级别 is A stay visible until the filter is changed again.
        Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[意向级别] = 'A'"

    End Sub

    '树节点折叠功能
    Public Sub AfterExpandNode_3b4fc589(ByVal e As Foxtable.TreeViewEventArgs)
        ' Level 0 nodes have no parent, so their siblings are taken from the tree's own root
        ' collection instead of from ParentNode.
        If e.Node.Level = 0 Then
            For Each anode As Foxtable.WinForm.TreeNode In e.Sender.Nodes
                '除可点击节点外,其他节点折叠
                If anode.Name <> e.Node.Name Then
                    anode.CollapseAll()
                End If
            Next
            ' Exiting here keeps the root case from reaching e.Node.ParentNode, which a root node
            ' does not have.
            Exit Sub
        End If

        ' For deeper nodes, every sibling under the same parent is collapsed. The comparison is by
        ' Name, so a sibling that shares the expanded node's name stays open.
        For Each anode As Foxtable.WinForm.TreeNode In e.Node.ParentNode.Nodes
            '除可点击节点外,其他节点折叠
            If anode.Name <> e.Node.Name Then
                anode.CollapseAll()
            End If
        Next
    End Sub

    '增加双击树节点
    Public Sub NodeMouseDoubleClick_3b4fc589(ByVal e As Foxtable.TreeViewEventArgs)

        Dim FPath As String = e.Node.FullPath
        Dim Pathlist() As String = FPath.Split("\"c)

        ' Double-clicking a root node shows rows with any of a1 to a12 filled if it is the defect
        ' root; any other root clears the filter.
        If e.Node.Level = 0 Then
            If e.Node.Text = "缺陷项目" Then
                Tables("车辆出入库_车辆出入库table1").Filter = "[a1] is not null Or [a2] is not null Or [a3] is not null Or [a4] is not null Or [a5] is not null Or [a6] is not null Or [a7] is not null Or [a8] is not null Or [a9] is not null Or [a10] is not null Or [a11] is not null Or [a12] is not null"
            Else
                Tables("车辆出入库_车辆出入库table1").Filter = ""
            End If
        ElseIf e.Node.Level = 1 Then
            ' Under the model parent, a child's text selects a prefix LIKE match, so a child with
            ' text X shows rows whose 车辆型号 begins with X. Texts that match no branch leave the
            ' filter unchanged.
            If e.Node.ParentNode.Text = "车辆型号" Then
                If e.Node.Text = "瑞风" Then
                    Tables("车辆出入库_车辆出入库table1").Filter = "[车辆型号] like '瑞风*'"
                ElseIf e.Node.Text = "瑞鹰" Then
                    Tables("车辆出入库_车辆出入库table1").Filter = "[车辆型号] like '瑞鹰*'"
                ElseIf e.Node.Text = "和悦" Then
                    Tables("车辆出入库_车辆出入库table1").Filter = "[车辆型号] like '和悦*'"
                ElseIf e.Node.Text = "同悦" Then
                    Tables("车辆出入库_车辆出入库table1").Filter = "[车辆型号] like '同悦*'"
                ElseIf e.Node.Text = "宾悦" Then
                    Tables("车辆出入库_车辆出入库table1").Filter = "[车辆型号] like '宾悦*'"
                ElseIf e.Node.Text = "悦悦" Then
                    Tables("车辆出入库_车辆出入库table1").Filter = "[车辆型号] like '悦悦*'"
                End If
            ElseIf e.Node.ParentNode.Text = "库存时间" Then
                If e.Node.Text = "1个月以内" Then
                    ' The 库存时间 thresholds overlap. A row holding 2.5 matches 1个月以上 and 2个月以上 but
                    ' not 3个月以上. Only 1个月以内 (< 1) excludes the other ranges.
                    Tables("车辆出入库_车辆出入库table1").Filter = "[库存时间] < 1"
                ElseIf e.Node.Text = "1个月以上" Then
                    Tables("车辆出入库_车辆出入库table1").Filter = "[库存时间] >= 1"
                ElseIf e.Node.Text = "2个月以上" Then
                    Tables("车辆出入库_车辆出入库table1").Filter = "[库存时间] >= 2"
                ElseIf e.Node.Text = "3个月以上" Then
                    Tables("车辆出入库_车辆出入库table1").Filter = "[库存时间] >= 3"
                ElseIf e.Node.Text = "4个月以上" Then
                    Tables("车辆出入库_车辆出入库table1").Filter = "[库存时间] >= 4"
                ElseIf e.Node.Text = "5个月以上" Then
                    Tables("车辆出入库_车辆出入库table1").Filter = "[库存时间] >= 5"
                ElseIf e.Node.Text = "6个月以上" Then
                    Tables("车辆出入库_车辆出入库table1").Filter = "[库存时间] >= 6"
                End If
            ElseIf e.Node.ParentNode.Text = "缺陷项目" Then
                If e.Node.Text = "①外来有害物质" Then
                    ' Only this defect child sets a filter: the vehicles whose a1 holds a 1. Other
                    ' children under the defect node leave the current filter unchanged.
                    Tables("车辆出入库_车辆出入库table1").Filter = "[a1] Like '*1*'"
                End If
            End If
        ElseIf e.Node.Level = 2 Then
            If e.Node.ParentNode.Text = "瑞风" Then
                ' At the third level, the node text must end the 车辆型号 value under the first two
                ' model parents ('*text'). Under the other four parents it must begin the value
                ' ('text*').
                Tables("车辆出入库_车辆出入库table1").Filter = "[车辆型号] like '*" + e.Node.Text + "'"
            ElseIf e.Node.ParentNode.Text = "瑞鹰" Then
                Tables("车辆出入库_车辆出入库table1").Filter = "[车辆型号] like '*" + e.Node.Text + "'"
            ElseIf e.Node.ParentNode.Text = "和悦" Then
                Tables("车辆出入库_车辆出入库table1").Filter = "[车辆型号] like '" + e.Node.Text + "*'"
            ElseIf e.Node.ParentNode.Text = "同悦" Then
                Tables("车辆出入库_车辆出入库table1").Filter = "[车辆型号] like '" + e.Node.Text + "*'"
            ElseIf e.Node.ParentNode.Text = "宾悦" Then
                Tables("车辆出入库_车辆出入库table1").Filter = "[车辆型号] like '" + e.Node.Text + "*'"
            ElseIf e.Node.ParentNode.Text = "悦悦" Then
                Tables("车辆出入库_车辆出入库table1").Filter = "[车辆型号] like '" + e.Node.Text + "*'"
            End If
        End If
    End Sub


    Public Sub Click_3b82d9b0(ByVal e As Foxtable.ControlEventArgs)
        Dim tree As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        ' The tree receives focus before BeginEdit, so the edit starts on the control the user is
        ' looking at.
        tree.Select()
        '进入编辑状态
        tree.BeginEdit()
    End Sub

    '列表框
    Public Sub AfterLoad_3cf373cb(ByVal e As Foxtable.FormEventArgs)
        Dim list As Foxtable.WinForm.ListBox = e.Form.Controls("ListBox1")
        Dim sql As New SQLCommand
        sql.ConnectionName = "华泰内控系统-ERP"
        sql.CommandText = "SELECT DISTINCT 姓名 From {人事档案}"
        Dim dt As Foxtable.DataTable = sql.ExecuteReader()
        For Each dr As Foxtable.DataRow In dt.DataRows
            ' One item is added per distinct 姓名. Index 0 is selected only when the list is
            ' non-empty, which avoids an out-of-range selection on an empty result.
            list.Items.Add(dr("姓名"))
        Next
        If list.Items.Count > 0 Then
            list.SelectedIndex = 0
        End If
    End Sub

    Public Sub Click_3d33cc7a(ByVal e As Foxtable.ControlEventArgs)
        Forms("考核详细规定").Open()
    End Sub

    Public Sub Click_3da1024c(ByVal e As Foxtable.ControlEventArgs)
        ' The current personnel row is saved first, then the four entry tables. The button then
        ' disables itself, so a second click is blocked until something re-enables it.
        Tables("人事档案_人事档案Table1").Current.save
        DataTables("人事档案录入_Table1").save
        DataTables("人事档案录入_Table4").save
        DataTables("人事档案录入_Table5").save
        DataTables("人事档案录入_Table6").save
        e.Sender.enabled = false
    End Sub

    Public Sub Click_3ff70231(ByVal e As Foxtable.ControlEventArgs)
        ' Each branch maps the row's current 业务员申请 value to an approved value. For win and lose
        ' requests, the previous 意向级别 is stored in Vars("YXJB") before it is overwritten with O or
        ' X. A value that matches no branch changes nothing, but the row is still saved.
        If tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "申请战败" Then
            Vars("YXJB") = tables("A卡录入与审查_A卡录入与审查table2").Current("意向级别")
            tables("A卡录入与审查_A卡录入与审查table2").Current("意向级别") = "X"
            tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "批准战败"
        ElseIf tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "申请战胜" Then
            Vars("YXJB") = tables("A卡录入与审查_A卡录入与审查table2").Current("意向级别")
            tables("A卡录入与审查_A卡录入与审查table2").Current("意向级别") = "O"
            tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "批准战胜"
        ElseIf tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "申请修改" Then
            tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "批准修改"
            ' Approving an edit request unlocks the record by setting 客户资料锁定 to False.
            tables("A卡录入与审查_A卡录入与审查table2").Current("客户资料锁定") = False
        ElseIf tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "申请删除" Then
            tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "批准删除"
        ElseIf tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "驳回 战胜申请" Then
            Vars("YXJB") = tables("A卡录入与审查_A卡录入与审查table2").Current("意向级别")
            tables("A卡录入与审查_A卡录入与审查table2").Current("意向级别") = "O"
            tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "批准战胜"
        ElseIf tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "驳回 战败申请" Then
            Vars("YXJB") = tables("A卡录入与审查_A卡录入与审查table2").Current("意向级别")
            tables("A卡录入与审查_A卡录入与审查table2").Current("意向级别") = "X"
            tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "批准战败"
        ElseIf tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "驳回 修改申请" Then
            tables("A卡录入与审查_A卡录入与审查table2").Current("客户资料锁定") = False
            tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "批准修改"
        ElseIf tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "驳回 删除申请" Then
            tables("A卡录入与审查_A卡录入与审查table2").Current("客户资料锁定") = False
            tables("A卡录入与审查_A卡录入与审查table2").Current("业务员申请") = "批准删除"
        End If

        tables("A卡录入与审查_A卡录入与审查table2").Current.save
    End Sub

    Public Sub Click_416c7ea7(ByVal e As Foxtable.ControlEventArgs)
        ' The filter matches unapproved rows whose 检查日期 equals the value returned by
        ' Functions.Execute("服务器时间"), wrapped in # as a date literal.
        Tables("绩效录入与审查_绩效录入与审查table1").Filter = "审核状态 = false and [检查日期] = #" & Functions.Execute("服务器时间") & "#"
    End Sub

    Public Sub Enter_42b3892f(ByVal e As Foxtable.ControlEventArgs)
        ' The combo list is rebuilt from 岗位 values on every Enter, so newly defined positions
        ' appear without reopening the form.
        e.Sender.ComboList = Datatables("考核项目定义_考核项目定义table1").GetComboListString("岗位","","")
    End Sub
End Module
