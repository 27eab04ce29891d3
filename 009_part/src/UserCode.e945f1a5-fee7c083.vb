' Event handlers for a Foxtable HR and customer follow-up interface. A tree double-click narrows
' the personnel table by node text, and buttons filter the customer, contract and leave tables,
' save edits, copy transfer values into personnel rows, and add uniquely numbered groups to a
' permission tree. The handlers keep no variables of their own; they work through project tables
' and controls looked up by name, chiefly 人事档案_人事档案Table1, whose filter and current row several
' handlers change. Several TextChanged handlers enable a button, and several click handlers
' disable their own button after saving. Option Compare Text makes the string comparisons here
' case-insensitive.
Option Compare Text
Imports Foxtable
Imports Foxtable.Commands
Imports Foxtable.Drawing
Imports Foxtable.Web
Imports Foxtable.WinForm
Imports System.Text.RegularExpressions
Imports Foxtable.Lib '引用
Imports _08914721.Public '引用Public模块下的函数

Partial Public Module UserCode

    '人事档案查询
    Public Sub NodeMouseDoubleClick_e945f1a5(e As Foxtable.TreeViewEventArgs)
        ' Level 0 nodes are special queries; level 1 nodes are either fixed status, year or tenure
        ' queries, or values under a category node, which are handled after the If chain.
        Select Case e.Node.Level
            Case 0
                If e.Node.Text = "超期合同" Then
                    ' The query runs on the named connection and returns a separate DataTable;
                    ' only its 劳动合同_工号 values are used.
                    Dim cmd As New SQLCommand()
                    cmd.ConnectionName = "华泰内控系统-ERP" '设置要连接的数据库连接名称,如果不设置，则默认使用项目内置的连接
                    cmd.CommandText = "SELECT * From {劳动合同} where 劳动合同_到期 = false" '设置要执行的SQL语句
                    Dim dt As Foxtable.DataTable
                    '调用ExecuteReader方法获取DataTable
                    dt = cmd.ExecuteReader()
                    Dim list As String = "'',"   ' An empty item keeps the list valid when no contract matches.
                    For Each row As Foxtable.DataRow In dt.DataRows
                        ' 将每个值用单引号包围，然后用逗号分隔
                        list &= "'" & row("劳动合同_工号") & "',"
                    Next

                    ' Trim drops the trailing comma the loop leaves; with matches A and B the list
                    ' becomes '','A','B', and the filter keeps 正式 staff whose 工号 is neither.
                    Tables("人事档案_人事档案Table1").Filter = "职位状态 = '正式' and 工号 not in (" & list.Trim(","c) & ") "
                ElseIf e.Node.Text = "完善信息" Then
                    Tables("人事档案_人事档案Table1").Filter = "职位状态 <> '离职' and 空白单元格> 8"
                End If
            Case 1
                If e.Node.Text = "全部员工" Then
                    ' LoadFilter changes which rows Load fetches from the data source, unlike
                    ' Filter; an empty LoadFilter loads all rows, and each branch calls Load so
                    ' the change takes effect.
                    Tables("人事档案_人事档案Table1").DataTable.LoadFilter = ""
                    Tables("人事档案_人事档案Table1").DataTable.Load()
                ElseIf e.Node.Text = "在职员工" Then
                    Tables("人事档案_人事档案Table1").DataTable.LoadFilter = "[职位状态] <> '离职'"
                    Tables("人事档案_人事档案Table1").DataTable.Load()
                ElseIf e.Node.Text = "正式员工" Then
                    Tables("人事档案_人事档案Table1").DataTable.LoadFilter = "[职位状态] = '正式'"
                    Tables("人事档案_人事档案Table1").DataTable.Load()
                ElseIf e.Node.Text = "试用员工" Then
                    Tables("人事档案_人事档案Table1").DataTable.LoadFilter = "[职位状态] = '试用'"
                    Tables("人事档案_人事档案Table1").DataTable.Load()
                ElseIf e.Node.Text = "离职员工" Then
                    Tables("人事档案_人事档案Table1").DataTable.LoadFilter = "[职位状态] = '离职'"
                    Tables("人事档案_人事档案Table1").DataTable.Load()
                ElseIf e.Node.Text = "今年入职" Then
                    ' The year comes from the 服务器时间 function, and December always has 31 days, so
                    ' the range is 1 January to 31 December of that year.
                    Dim startOfYear As New Date(Year(Functions.Execute("服务器时间")), 1, 1)
                    Dim endOfYear As New Date(Year(Functions.Execute("服务器时间")), 12, DateTime.DaysInMonth(Year(Functions.Execute("服务器时间")), 12))
                    ' The dates are turned into text with Date's default conversion between #
                    ' marks; both ends are inclusive.
                    Tables("人事档案_人事档案Table1").Filter = "[入职时间] >= #" & startOfYear & "# And [入职时间] <= #" & endOfYear & "#"

                ElseIf e.Node.Text = "今年离职" Then
                    Dim startOfYear As New Date(Year(Functions.Execute("服务器时间")), 1, 1)
                    Dim endOfYear As New Date(Year(Functions.Execute("服务器时间")), 12, DateTime.DaysInMonth(Year(Functions.Execute("服务器时间")), 12))
                    Tables("人事档案_人事档案Table1").Filter = "[离职时间] >= #" & startOfYear & "# And [离职时间] <= #" & endOfYear & "#"

                    '设置筛选
                ElseIf e.Node.Text = "回聘" Then
                    '人事档案筛选 获取离退记录工号 筛选条件工号包含最终筛选结果
                    Dim dtb As New DataTableBuilder("离退")
                    ' Build creates the temporary table 离退 so Fill has a target; it is deleted
                    ' again at the end of this branch.
                    dtb.Build()
                    ' The subquery keeps only 工号 values that occur more than once in 离退记录, and all
                    ' their records are loaded, so a 工号 can appear several times.
                    DataTables("离退").Fill("Select * From [离退记录] where 工号 in (select 工号 from [离退记录] group by 工号 having count(*) > 1)", "华泰内控系统-ERP")
                    Dim gh As String
                    '判断离退结果是否存在 不存在 条件不满足所有数据
                    If Tables("离退").Rows.Count = 0 Then
                        ' Filtering on a null 工号 replaces the previous filter rather than leaving
                        ' it in place when no employee qualifies.
                        Tables("人事档案_人事档案Table1").Filter = "工号 Is Null"
                    Else
                        '存在  获取离退结果 获取工号 组成最终筛选条件
                        For Each row2 As Row In Tables("离退").Rows
                            ' gh starts unassigned; the first 工号 opens the list and later ones are
                            ' prefixed with a comma, e.g. A, A, B builds 'A','A','B'.
                            If gh = "" Then
                                gh = "'" & row2.Item("工号") & "'"
                            Else
                                gh &= ",'" & row2.Item("工号") & "'"
                            End If
                        Next
                        gh = "(" & gh & ")"
                        Tables("人事档案_人事档案Table1").Filter = "工号 In " & gh
                    End If
                    ' Removing the temporary table keeps the name 离退 free for the next
                    ' double-click.
                    DataTables.Delete("离退")
                ElseIf e.Node.Text = "1年以内" Then
                    ' These filters treat 工龄 as text starting with the year count followed by 年,
                    ' so a 0年 prefix means under one year.
                    Tables("人事档案_人事档案Table1").Filter = " [工龄] Like '0年*'"
                ElseIf e.Node.Text = "1年以上" Then
                    Tables("人事档案_人事档案Table1").Filter = " Not [工龄] Like '0年*'"
                ElseIf e.Node.Text = "1-2年" Then
                    ' The comparison is by string, so a value starting with 1年 is at least '1年'
                    ' and below '2年'.
                    Tables("人事档案_人事档案Table1").Filter = " [工龄] >= '1年' and [工龄] < '2年' "
                ElseIf e.Node.Text = "2-3年" Then
                    Tables("人事档案_人事档案Table1").Filter = " [工龄] >= '2年' and [工龄] < '3年' "
                ElseIf e.Node.Text = "3年以上" Then
                    ' The second test catches values whose second character is not 年, such as
                    ' 10年…, which would sort below '3年' as text.
                    Tables("人事档案_人事档案Table1").Filter = " [工龄] >= '3年' Or Substring([工龄], 2, 1) <> '年'"
                End If


                ' Under the category nodes 文化程度, 职位状态, 部门, 区域, 性别 and 婚姻状况, a child filters the
                ' column named by its parent to the child's text. This runs after the chain above,
                ' so its filter wins for such children.
                If e.Node.ParentNode.Text = "文化程度" Or e.Node.ParentNode.Text = "职位状态" Or e.Node.ParentNode.Text = "部门" _
                    Or e.Node.ParentNode.Text = "区域" Or e.Node.ParentNode.Text = "性别" Or e.Node.ParentNode.Text = "婚姻状况" Then
                    ' 回聘 is skipped so the 工号 filter built above stays in force.
                    If e.Node.Text <> "回聘" Then
                        Tables("人事档案_人事档案Table1").Filter = "[" & e.Node.ParentNode.Text & "] = '" & e.Node.Text & "'"
                    End If
                End If
        End Select
    End Sub

    Public Sub Enter_e97b1a7e(e As Foxtable.ControlEventArgs)
        ' Entering the control fills its drop-down with the 客户来源 values already present in the
        ' table.
        e.Sender.ComboList = DataTables("A卡录入与审查_A卡录入与审查table2").GetComboListString("客户来源")
    End Sub

    Public Sub TextChanged_e992082c(e As Foxtable.ControlEventArgs)
        Forms("绩效考核录入").Controls("Button07").Enabled = True
    End Sub

    Public Sub Click_ec685174(e As Foxtable.ControlEventArgs)
        ' Only the first row of the transfer entry table is checked and copied.
        Dim dr As Row = Tables("人事调动录入_Table1").Rows(0)
        Dim ColName As String = "调动日期|调动类别|调动后区域|调动后部门|调动后岗位" '设置要检查的全部列名称
        Dim ColNameArray() As String
        ColNameArray = ColName.Split("|"c)
        '遍历ColNameArray()中的所有列名称，如果这些列的数据为空，则提示并退出
        For Each Col As String In ColNameArray
            ' The first empty column stops the handler, so nothing is copied or saved until all
            ' five are filled.
            If dr.IsNull(Col) Then
                MessageBox.Show("【" & Col & "】未填写", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
        Next
        ' The new area, department and post overwrite the current personnel row and 调 is set to 1;
        ' the personnel row is saved before the transfer row.
        Tables("人事档案_人事档案Table1").Current.Item("区域") = dr.Item("调动后区域")
        Tables("人事档案_人事档案Table1").Current.Item("部门") = dr.Item("调动后部门")
        Tables("人事档案_人事档案Table1").Current.Item("岗位") = dr.Item("调动后岗位")
        Tables("人事档案_人事档案Table1").Current.Item("调") = 1
        Tables("人事档案_人事档案Table1").Current.Save()
        dr.Save()
        e.Sender.Enabled = False
    End Sub

    Public Sub Click_ee4e6e4a(e As Foxtable.ControlEventArgs)
        Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[意向级别] = 'C'"
    End Sub

    Public Sub Click_ef942a99(e As Foxtable.ControlEventArgs)
        ' Rows match only when 建档日期 equals the 服务器时间 value as written between # marks.
        Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[建档日期] = #" & Functions.Execute("服务器时间") & "#"
    End Sub

    Public Sub Click_f125973a(e As Foxtable.ControlEventArgs)
        ' All three attendance tables are saved before the button is disabled.
        DataTables("考勤管理_考勤管理Table1").Save()
        DataTables("考勤管理_考勤管理Table2").Save()
        DataTables("考勤管理_考勤管理Table3").Save()
        e.Sender.enabled = False
    End Sub

    Public Sub TextChanged_f29875ca(e As Foxtable.ControlEventArgs)
        e.Form.Controls("Button2").Enabled = True
    End Sub

    Public Sub AfterClose_f2b49797(e As Foxtable.FormEventArgs)
        ' Checking first means closing the form does not depend on the relation still existing.
        If Relations.Contains("意向客户_历史回访") Then
            Relations.Delete("意向客户_历史回访")
        End If
    End Sub

    Public Sub Click_f34c4460(e As Foxtable.ControlEventArgs)
        Forms("设置管理").Open()
    End Sub

    Public Sub Click_f426aff8(e As Foxtable.ControlEventArgs)
        ' The project is exited first and the form closed afterwards.
        Syscmd.Project.Exit()
        e.Form.Close()
    End Sub

    Public Sub TextChanged_f48f4628(e As Foxtable.ControlEventArgs)
        e.Form.Controls("Button1").Enabled = True
    End Sub

    Public Sub Click_f5ca335e(e As Foxtable.ControlEventArgs)
        Tables("人事档案录入_Table6").AddNew()
        ' The new family-relation row is linked to the current employee by copying 工号 into
        ' 家庭关系_编号.
        Tables("人事档案录入_Table6").Current.Item("家庭关系_编号") = Tables("人事档案_人事档案Table1").Current.Item("工号")
        Forms("人事档案录入").Controls("button8").enabled = True
    End Sub

    Public Sub Enter_f5d5a502(e As Foxtable.ControlEventArgs)
        e.Sender.ComboList = DataTables("A卡录入与审查_A卡录入与审查table2").GetComboListString("意向级别")
    End Sub

    Public Sub Click_f6809539(e As Foxtable.ControlEventArgs)
        Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[业务员申请] = '申请战胜'"
    End Sub

    '人事档案上条记录
    Public Sub Click_f7ed0cad(e As Foxtable.ControlEventArgs)
        With Tables("人事档案_人事档案Table1")
            ' Moving is refused while the current row has unsaved edits; the user is asked to save
            ' or undo first.
            If .Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
                ' Position 0 is the first row, so there is nothing above it.
                If .Position <= 0 Then
                    MessageBox.Show("已经移动到最顶部! " & .Position)
                Else
                    .Position -= 1
                End If

            Else
                MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
            End If
        End With
    End Sub

    Public Sub Click_f8153a70(e As Foxtable.ControlEventArgs)
        Dim s_Filter As String
        Dim Str_MustJoin As String = Forms("ERP界面").Controls("离退记录TextBox1").Value
        ' Builds an Or of Like tests over every column that is not date, boolean or numeric, so a
        ' row matches when any of them contains the text. For input ab the result is [A] Like
        ' '*ab*' Or [B] Like '*ab*'; an empty input gives '**', matching every non-null value.
        For Each col As Col In Tables("离退记录_离退记录Table1").Cols
            If (col.DataCol.IsDate = True Or col.DataCol.IsBoolean = True) Then Continue For
            If col.DataCol.IsNumeric = False Then
                ' s_Filter starts as Nothing, which compares as empty, so no Or precedes the first
                ' test.
                If s_Filter > "" Then
                    s_Filter = s_Filter & " Or "
                End If
                ' Single quotes in the input are doubled so the Like pattern stays a valid string
                ' literal.
                s_Filter = s_Filter & "[" & col.Name & "]" & " Like " & "'" & "*" & Replace(Str_MustJoin, "'", "''") & "*" & "'"
            End If
        Next
        Tables("离退记录_离退记录Table1").Filter = s_Filter
    End Sub

    Public Sub Enter_f816935e(e As Foxtable.ControlEventArgs)
        e.Sender.ComboList = DataTables("绩效录入与审查_绩效录入与审查table1").GetComboListString("岗位")
    End Sub

    Public Sub Click_f876ec61(e As Foxtable.ControlEventArgs)
        ' Shows customers whose next visit date equals the 服务器时间 value and whose 意向级别 is neither O
        ' nor X.
        Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[下次回访日期] = #" & Functions.Execute("服务器时间") & "# and 意向级别 <> 'O' and 意向级别 <> 'X'"
    End Sub

    Public Sub Click_fa160506(e As Foxtable.ControlEventArgs)
        ' The contract is saved first; the current employee is then made 正式, 离职时间 is cleared and
        ' an empty 合 is set to 1.
        DataTables("劳动合同_Table1").Save()
        If Tables("人事档案_人事档案Table1").Current.Item("职位状态") <> "正式" Then
            Tables("人事档案_人事档案Table1").Current.Item("职位状态") = "正式"
        End If
        If Tables("人事档案_人事档案Table1").Current.Item("离职时间") IsNot Nothing Then
            Tables("人事档案_人事档案Table1").Current.Item("离职时间") = Nothing
        End If
        If Tables("人事档案_人事档案Table1").Current.Item("合") = Nothing Then
            Tables("人事档案_人事档案Table1").Current.Item("合") = 1
        End If
        ' The employee row is saved only if one of the steps above changed it.
        If Tables("人事档案_人事档案Table1").Current.DataRow.RowState <> Foxtable.DataRowState.Unchanged Then
            Tables("人事档案_人事档案Table1").Current.Save()
        End If
        e.Sender.enabled = False
        ' The success message appears only when the contract table holds exactly one row.
        If Tables("劳动合同_Table1").Count = 1 Then MessageBox.Show("转正成功")
    End Sub

    Public Sub Click_fa8c52da(e As Foxtable.ControlEventArgs)
        Dim s_Filter As String
        Dim Str_MustJoin As String = Forms("ERP界面").Controls("合同管理TextBox1").Value
        ' Same search as the 离退记录 handler, applied to the contract table and its search box.
        For Each col As Col In Tables("合同管理_合同管理Table1").Cols
            If (col.DataCol.IsDate = True Or col.DataCol.IsBoolean = True) Then Continue For
            If col.DataCol.IsNumeric = False Then
                If s_Filter > "" Then
                    s_Filter = s_Filter & " Or "
                End If
                s_Filter = s_Filter & "[" & col.Name & "]" & " Like " & "'" & "*" & Replace(Str_MustJoin, "'", "''") & "*" & "'"
            End If
        Next
        Tables("合同管理_合同管理Table1").Filter = s_Filter
    End Sub

    Public Sub Click_fee7c083(e As Foxtable.ControlEventArgs)
        ' Counts up from 分组1 to the first name not already a node, e.g. with 分组1 and 分组2 present
        ' the new group is 分组3.
        Dim a% = 0 '定义变量当作计数器
        '找出一个树中不存在的名称
        Dim Tv As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView2")
        Tv.Select()
restart:
        a += 1
        Dim thisName As String = "分组" & a
        If Tv.Nodes.Contains(thisName) = False Then
            '先在授权表中新建一个分组
            Dim row As Foxtable.DataRow = DataTables("授权_授权table1").AddNew()
            Dim thisNode As Foxtable.WinForm.TreeNode
            thisNode = Tv.Nodes.Add(thisName) '向Tv控件中添加一个节点
            row.Item("分组") = thisName '将树分组的信息存放到DataTable中
            GlobalProperties.Forms("ERP界面").Controls("授权保存").Enabled = True
            Tv.SelectedNode = thisNode
            ' Selecting the new node and starting an edit lets the user rename it at once; the
            ' tree already has focus from Select.
            Tv.BeginEdit()
        Else
            GoTo restart
        End If
    End Sub

End Module
