' Event handlers for a Foxtable ERP front end, each tied to one form control: they build row
' filters from checked combo boxes, fill drop-down lists when a control gains focus, load and
' prepare the labour-contract grid, and run small table actions such as add, delete, reject,
' refresh and Excel export. Handlers share state only through GlobalProperties: Vars("xxnrbt") and
' Vars("xxnr") must be set before the detail form opens, and the refresh handler parks the current
' filter in Vars("Filter") while the table reloads.
Option Compare Text
Imports Foxtable
Imports System.Windows.Forms

Partial Public Module UserCode


    '===============================以下为考核项目定义筛选按钮点击事件=================================
    Public Sub Click_be44aea5(ByVal e As Foxtable.ControlEventArgs)
        ' Declared as Object so Value and Text are resolved late, at run time, on whatever control
        ' the form returns.
        Dim combo As Object
        combo = GlobalProperties.Forms("ERP界面").Controls("考核项目定义CheckedComboBox8")

        Dim Filter1 As String
        Dim aArray1() As String
        Dim category As String
        ' An unchecked box leaves Value as Nothing and adds no clause; Filter1 then stays Nothing,
        ' which VB compares as empty, so the next box starts the expression fresh.
        If combo.Value IsNot Nothing Then
            Filter1 = ""
            ' Items are used as split, so a space after a comma stays inside the Like pattern;
            ' checking "A,B" gives (考核分类 Like '*A*' Or 考核分类 Like '*B*').
            aArray1 = combo.Text.Split(",")
            For Each category In aArray1
                If Filter1 > "" Then
                    Filter1 &= " Or "
                End If
                Filter1 &= "考核分类 Like '*" & category & "*'"
            Next
            ' The brackets keep each Or chain intact once later boxes join it with And.
            Filter1 = "(" & Filter1 & ")"
        End If
        combo = Nothing

        combo = GlobalProperties.Forms("ERP界面").Controls("考核项目定义CheckedComboBox01")

        Dim Filter2 As String
        Dim aArray2() As String
        Dim post As String
        If combo.Value IsNot Nothing Then
            Filter2 = ""
            aArray2 = combo.Text.Split(",")
            For Each post In aArray2
                If Filter2 > "" Then
                    Filter2 &= " Or "
                End If
                Filter2 &= "岗位 Like '*" & post & "*'"
            Next
            ' Each later box either appends " And (...)" or becomes the whole filter, so checking
            ' 考核分类 A and 岗位 P yields (考核分类 Like '*A*') And (岗位 Like '*P*').
            If Filter1 > "" Then
                Filter1 &= " And (" & Filter2 & ")"
            Else
                Filter1 = "(" & Filter2 & ")"
            End If
        End If
        combo = Nothing

        combo = GlobalProperties.Forms("ERP界面").Controls("考核项目定义CheckedComboBox11")

        Dim Filter3 As String
        Dim aArray3() As String
        Dim itemName As String
        If combo.Value IsNot Nothing Then
            Filter3 = ""
            aArray3 = combo.Text.Split(",")
            For Each itemName In aArray3
                If Filter3 > "" Then
                    Filter3 &= " Or "
                End If
                Filter3 &= "考核项 Like '*" & itemName & "*'"
            Next
            If Filter1 > "" Then
                Filter1 &= " And (" & Filter3 & ")"
            Else
                Filter1 = "(" & Filter3 & ")"
            End If
        End If
        combo = Nothing

        combo = GlobalProperties.Forms("ERP界面").Controls("考核项目定义CheckedComboBox10")

        Dim Filter4 As String
        Dim aArray4() As String
        Dim dept As String
        If combo.Value IsNot Nothing Then
            Filter4 = ""
            aArray4 = combo.Text.Split(",")
            For Each dept In aArray4
                If Filter4 > "" Then
                    Filter4 &= " Or "
                End If
                Filter4 &= "部门 Like '*" & dept & "*'"
            Next
            If Filter1 > "" Then
                Filter1 &= " And (" & Filter4 & ")"
            Else
                Filter1 = "(" & Filter4 & ")"
            End If
        End If
        combo = Nothing

        combo = GlobalProperties.Forms("ERP界面").Controls("考核项目定义CheckedComboBox9")

        Dim Filter5 As String
        Dim aArray5() As String
        Dim mainClass As String
        If combo.Value IsNot Nothing Then
            Filter5 = ""
            aArray5 = combo.Text.Split(",")
            For Each mainClass In aArray5
                If Filter5 > "" Then
                    Filter5 &= " Or "
                End If
                Filter5 &= "大类 Like '*" & mainClass & "*'"
            Next
            If Filter1 > "" Then
                Filter1 &= " And (" & Filter5 & ")"
            Else
                Filter1 = "(" & Filter5 & ")"
            End If
        End If
        combo = Nothing

        combo = GlobalProperties.Forms("ERP界面").Controls("考核项目定义CheckedComboBox02")

        Dim Filter6 As String
        Dim aArray6() As String
        Dim serialNo As String
        If combo.Value IsNot Nothing Then
            Filter6 = ""
            aArray6 = combo.Text.Split(",")
            For Each serialNo In aArray6
                If Filter6 > "" Then
                    Filter6 &= " Or "
                End If
                Filter6 &= "序号 Like '*" & serialNo & "*'"
            Next
            If Filter1 > "" Then
                Filter1 &= " And (" & Filter6 & ")"
            Else
                Filter1 = "(" & Filter6 & ")"
            End If
        End If
        combo = Nothing

        ' With no box checked, Filter1 is still Nothing when it is assigned here.
        GlobalProperties.Tables("考核项目定义_考核项目定义table1").Filter = Filter1
    End Sub
    '===============================以下为单行信息窗体窗体加载事件=================================
    Public Sub AfterLoad_be7b4619(ByVal e As Foxtable.FormEventArgs)
        ' Both values come from Vars set by the caller before opening this form: one becomes the
        ' caption, the other the text.
        e.Form.Text = GlobalProperties.Vars("xxnrbt")
        e.Form.Controls("textbox1").Value = GlobalProperties.Vars("xxnr")

        ' The form is reached by name rather than through e.Form.
        GlobalProperties.Forms("详细内容readonly").Controls("textbox1").ReadOnly = BooleanEnum.True
    End Sub
    '===============================以下为矩阵分析列表列表下拉选择改变后事件=================================
    Public Sub SelectedIndexChanged_bec1ed8d(ByVal e As Foxtable.ControlEventArgs)
        ' Clears the choice right after it is made.
        e.Sender.value = Nothing
    End Sub
    '===============================以下为矩阵分析列表列表获得焦点事件=================================
    Public Sub Enter_bec1ed8d(ByVal e As Foxtable.ControlEventArgs)
        ' Rebuilt on every focus from the 视图名 column of 视图, so the list reflects the table's
        ' current rows.
        e.Form.Controls("combobox1").Combolist = GlobalProperties.DataTables("视图").GetComboListString("视图名")
    End Sub
    '===============================以下为购车顾问列表列表获得焦点事件=================================
    Public Sub Enter_beed02d4(ByVal e As Foxtable.ControlEventArgs)
        e.Sender.ComboList = GlobalProperties.DataTables("A卡录入与审查_A卡录入与审查table2").GetComboListString("欲购车型")
    End Sub
    '===============================以下为刷新按钮事件=================================
    Public Sub Click_c2d54f8f(ByVal e As Foxtable.ControlEventArgs)
        ' Load(False) reloads the data, so the filter is saved first and put back after; swapping
        ' these steps would lose it.
        GlobalProperties.Vars("Filter") = GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Filter
        GlobalProperties.DataTables("A卡录入与审查_A卡录入与审查table2").Load(False)
        GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Filter = GlobalProperties.Vars("Filter")
    End Sub
    '===============================以下为刷新按钮鼠标进入事件=================================
    Public Sub MouseEnter_c2d54f8f(ByVal e As Foxtable.ControlEventArgs)
        e.Sender.ToolTip = "刷新"
    End Sub
    '===============================以下为删除按钮点击事件=================================
    Public Sub Click_c4f3c254(ByVal e As Foxtable.ControlEventArgs)
        ' Removes whichever row is current in the 人事档案 grid.
        GlobalProperties.Tables("人事档案_人事档案Table1").Current.Delete()
    End Sub
    '===============================以下为筛选合同按钮点击事件=================================
    Public Sub Click_c6392373(ByVal e As Foxtable.ControlEventArgs)
        Dim cmdd As New SQLCommand

        cmdd.ConnectionName = "华泰内控系统-ERP"
        ' Picks contracts not flagged 到期 whose end date is at most 15 days after server time, so
        ' past end dates match as well; at a server time of 1 March, end dates up to 16 March
        ' qualify.
        cmdd.CommandText = "SELECT * From {劳动合同} where 劳动合同_到期 = false And [劳动合同_结束时间] <= #" & DateAdd("d", 15, GlobalProperties.Functions.Execute("服务器时间")) & "#"
        Dim rowsName As Foxtable.DataTable = cmdd.ExecuteReader()
        Dim rowsStr As String = "'',"   ' An empty item keeps the list valid when no contract matches.

        For Each row As Foxtable.DataRow In rowsName.DataRows
            ' Each 工号 is quoted and followed by a comma.
            rowsStr = rowsStr & "'" & row.Item("劳动合同_工号") & "',"
        Next

        ' Trim removes the trailing comma, so "'','A01','A02'," becomes "'','A01','A02'" for the
        ' IN list, further limited to 职位状态 正式.
        GlobalProperties.Tables("人事档案_人事档案Table1").Filter = "职位状态 = '正式' and 工号 in (" & rowsStr.Trim(",") & ")"
    End Sub
    '===============================以下为劳动合同窗体窗体加载事件=================================
    Public Sub AfterLoad_c660b30a(ByVal e As Foxtable.FormEventArgs)
        ' Fills the grid with every contract row from the ERP connection.
        GlobalProperties.Tables("劳动合同_Table1").Fill("SELECT * From {劳动合同}", "华泰内控系统-ERP", False)
        ' The string holds column|width pairs, setting which columns show and how wide.
        GlobalProperties.Tables("劳动合同_Table1").SetColVisibleWidth("劳动合同_合同类型|80|劳动合同_签订时间|80|劳动合同_结束时间|80|劳动合同_合同期|60|劳动合同_到期|60")

        GlobalProperties.Tables("劳动合同_Table1").AllowEdit = True
        GlobalProperties.Tables("劳动合同_Table1").UseVisualStyle = False
        GlobalProperties.Tables("劳动合同_Table1").Cols("劳动合同_签订时间").TextAlign = 2
        GlobalProperties.Tables("劳动合同_Table1").Cols("劳动合同_结束时间").TextAlign = 2

        ' When 人事档案 has rows, the grid narrows to contracts of the employee current there.
        If GlobalProperties.Forms("劳动合同").Opened Then
            If GlobalProperties.Tables("人事档案_人事档案Table1").Count > 0 Then
                GlobalProperties.Tables("劳动合同_table1").Filter = "劳动合同_工号 = '" & GlobalProperties.Tables("人事档案_人事档案Table1").Current("工号") & "'"
            End If
        End If

        ' The two date columns stay editable with the built-in editor, while 合同期 and 到期 are locked
        ' below.
        GlobalProperties.Tables("劳动合同_Table1").Cols("劳动合同_签订时间").UsetBuildInEditor = True
        GlobalProperties.Tables("劳动合同_Table1").Cols("劳动合同_结束时间").UsetBuildInEditor = True
        GlobalProperties.Tables("劳动合同_Table1").Cols("劳动合同_合同期").AllowEdit = False
        GlobalProperties.Tables("劳动合同_Table1").Cols("劳动合同_到期").AllowEdit = False

        ' Unless the current employee is 离职 or 试用, a change event is raised on 劳动合同_结束时间 so any
        ' DataColChanged handling on that column runs, and the table is saved straight after.
        If GlobalProperties.Tables("人事档案_人事档案Table1").Current("职位状态") <> "离职" AndAlso GlobalProperties.Tables("人事档案_人事档案Table1").Current("职位状态") <> "试用" Then
            GlobalProperties.DataTables("劳动合同_Table1").DataCols("劳动合同_结束时间").RaiseDataColChanged()
            GlobalProperties.DataTables("劳动合同_Table1").Save()
        End If

        ' button2 is disabled when the grid has no rows; button3 is disabled on every load, and a
        ' text change elsewhere re-enables Button2.
        If GlobalProperties.Tables("劳动合同_Table1").Count = 0 Then
            e.Form.Controls("button2").Enabled = false
        End If
        e.Form.Controls("button3").Enabled = false
    End Sub
    '===============================以下为撤销按钮点击事件=================================
    Public Sub Click_c68f3c16(ByVal e As Foxtable.ControlEventArgs)
        ' Reject undoes the current row's unsaved edits.
        GlobalProperties.Tables("考核项目定义_考核项目定义table1").Current.Reject()
    End Sub
    '===============================以下为保存按钮里的按钮文本改变后事件=================================
    Public Sub TextChanged_c86c6986(ByVal e As Foxtable.ControlEventArgs)
        ' Any text change enables Button2 again.
        e.Form.Controls("Button2").Enabled = true
    End Sub
    '===============================以下为登记意向车型列表获得焦点事件=================================
    Public Sub Enter_c86c6986(ByVal e As Foxtable.ControlEventArgs)
        ' The list comes from whatever object Functions.Execute("参数设定表") returns, using its 车型
        ' column.
        e.Form.Controls("combobox2").Combolist = GlobalProperties.Functions.Execute("参数设定表").GetComboListString("车型")
    End Sub
    '===============================以下为新增按钮点击事件=================================
    Public Sub Click_c8b1fe7d(ByVal e As Foxtable.ControlEventArgs)
        ' Adds a new row to the assessment-item grid.
        GlobalProperties.Tables("考核项目定义_考核项目定义table1").AddNew()
    End Sub
    Public Sub Click_c91bd742(ByVal e As Foxtable.ControlEventArgs)
        ' The table is focused first, only when it is not focused and has rows, before the 高级筛选
        ' form opens.
        If Not GlobalProperties.Tables("车辆出入库_车辆出入库table1").Focused And GlobalProperties.Tables("车辆出入库_车辆出入库table1").Count <> 0 Then
            GlobalProperties.Tables("车辆出入库_车辆出入库table1").Focus()
        End If
        GlobalProperties.Forms("高级筛选").Open()
    End Sub
    Public Sub MouseEnter_c91bd742(ByVal e As Foxtable.ControlEventArgs)
        ' Sets the hover text for this button.
        e.Sender.ToolTip = "高级筛选"
    End Sub
    '===============================以下为岗位定位选择搜索输入改变后事件=================================
    Public Sub TextChanged_cacb1faf(ByVal e As Foxtable.ControlEventArgs)
        Dim tvw As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        Dim Text As String = e.Form.Controls("TextBox1").text
        Dim Node As Foxtable.WinForm.TreeNode
        ' The first node in AllNodes order whose text contains the typed text is selected; an
        ' empty box matches the first node, since every string contains "".
        For Each Node In tvw.AllNodes
            If Node.Text.Contains(Text) Then
                tvw.SelectedNode = Node
                Return '找到后跳出
            End If
        Next
    End Sub
    '===============================以下为导出考勤表按钮点击事件=================================
    Public Sub Click_cdeaed50(ByVal e As Foxtable.ControlEventArgs)
        ' Cancelling the dialog skips the export; otherwise the grid is written to the chosen file
        ' as sheet 考勤.
        Dim dlg As New SaveFileDialog
        dlg.Filter = "Excel文件|*.xls"
        If dlg.ShowDialog = DialogResult.OK Then
            GlobalProperties.Tables("考勤管理_考勤管理Table1").SaveExcel(dlg.FileName, "考勤")
        End If
    End Sub


End Module
