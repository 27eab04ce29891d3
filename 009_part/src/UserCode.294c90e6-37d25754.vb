' Event handlers for Foxtable forms. They check required columns before an entry form closes, undo
' or save the current row, refill combo lists each time a control gets focus, and enable buttons
' once text is edited. One handler copies the 人事档案 and 授权 tables from the east-region database
' into the local connection. Handlers share nothing but tables, forms and controls that they look
' up by name, so each one assumes the names it uses are loaded.
Option Compare Text
Imports C1.Win.C1FlexGrid
Imports System.Windows.Forms
Imports Foxtable
Imports Foxtable.Util

Partial Public Module UserCode

    Public Sub Click_294c90e6(ByVal e As Foxtable.ControlEventArgs)
        Dim result As DialogResult, mymustinput As String, colname As String
        Dim row As Foxtable.Row
        row = Tables("车辆出入库_车辆出入库table1").Current
        mymustinput = "底盘号|车辆型号|入库时间"
        ' Split("|") yields the three required column names in order. The first empty one is
        ' reported and the form stays open, so later columns are not checked.
        For Each colname In mymustinput.Split("|")
            If row.IsNull(colname) Then
                MessageBox.Show("【" & colname & "】未填写", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
        Next
        With Tables("车辆出入库_车辆出入库table1")
            ' An Unchanged row closes at once. A new or edited row asks first, and answering No
            ' leaves the form open with the edits kept.
            If .Current.DataRow.RowState = DataRowState.Unchanged Then
                e.Form.Close()
            Else
                result = MessageBox.Show("没有保存,是否放弃保存?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If result = DialogResult.Yes Then
                    ' Reject drops the row's unsaved edits before the form closes, so this handler
                    ' never saves.
                    .Current.Reject()
                    e.Form.Close()
                End If
            End If
        End With

    End Sub


    Public Sub TextChanged_29d8e947(ByVal e As Foxtable.ControlEventArgs)

        ' Any text edit enables Button1 on the same form, and nothing in this handler disables it
        ' again.
        e.Form.Controls("Button1").Enabled = True

    End Sub

    Public Sub TextChanged_29e669a3(ByVal e As Foxtable.ControlEventArgs)

        ' The button is on the 绩效考核录入 form, looked up by name, not on e.Form.
        Forms("绩效考核录入").Controls("Button07").Enabled = True

    End Sub

    Public Sub CheckedChanged_2a074c0c(ByVal e As Foxtable.ControlEventArgs)

        ' Position is -1 when the table has no current row, so the panel toggles only while a row
        ' is selected. The arrow caption below follows Checked either way.
        If Tables("A卡录入与审查_A卡录入与审查table2").Position >= 0 Then
            Forms("ERP界面").Controls("A卡录入与审查SplitContainer13").Panel2Collapsed = Not Forms("ERP界面").Controls("A卡录入与审查SplitContainer13").Panel2Collapsed
        End If

        ' Unchecked shows ▶ and checked shows ◀.
        If e.Sender.Checked = False Then
            e.Sender.text = "▶"
        Else
            e.Sender.text = "◀"
        End If
    End Sub

    Public Sub Click_2b06c2f7(ByVal e As Foxtable.ControlEventArgs)
        Dim connectionString As String
        ' The password is kept in the project's settings, not in the code.
        connectionString = "Provider=SQLOLEDB;Password=" & ProjectConfig.GetConfigValue("东区数据库密码") & ";Persist Security Info=True;User ID=sa;Initial Catalog=扬州华泰ERP信息管理系统数据库;Data Source=erp-server.example,1433"

        ' TryConnect tests the string before anything is registered or loaded. On failure only a
        ' message is shown.
        If Connections.TryConnect(connectionString) Then
            If Not Connections.Contains("华泰内控系统-ERP(东区)") Then
                Connections.Add("华泰内控系统-ERP(东区)", connectionString)
            Else
                ' An existing entry is deleted and re-added so that it always uses the
                ' connection string above.
                Connections.Delete("华泰内控系统-ERP(东区)")
                Connections.Add("华泰内控系统-ERP(东区)", connectionString)
            End If


            ' Filling Table1 from the 华泰内控系统-ERP connection, clearing its rows with Clear(True)
            ' and saving empties that table before the copy.
            Tables("数据同步(西)_数据同步(西)Table1").Fill("select * from {人事档案}", "华泰内控系统-ERP", False)
            DataTables("数据同步(西)_数据同步(西)Table1").DataRows.Clear(True)
            DataTables("数据同步(西)_数据同步(西)Table1").Save()
            ' Table2 receives the same table from the east-region connection registered above.
            Tables("数据同步(西)_数据同步(西)Table2").Fill("select * from {人事档案}", "华泰内控系统-ERP(东区)", False)

            ' Redraw is paused while rows are added and resumed before the save.
            DataTables("数据同步(西)_数据同步(西)Table1").StopRedraw()
            Dim row As DataRow
            Dim newrow As DataRow
            For Each row In Tables("数据同步(西)_数据同步(西)Table2").DataTable.DataRows
                ' Each source row becomes a new Table1 row. Columns are matched by name from
                ' Table1's list, so every Table1 column must also exist in the source. Extra
                ' source columns are ignored.
                newrow = Tables("数据同步(西)_数据同步(西)Table1").DataTable.AddNew(1)
                Dim column As DataCol
                For Each column In Tables("数据同步(西)_数据同步(西)Table1").DataTable.DataCols
                    newrow(column.Name) = row(column.Name)
                Next
            Next

            DataTables("数据同步(西)_数据同步(西)Table1").ResumeRedraw()
            ' Saving writes the copied rows through Table1's connection. Table2 only holds rows
            ' read from the east.
            DataTables("数据同步(西)_数据同步(西)Table1").Save()
            DataTables("数据同步(西)_数据同步(西)Table2").Save()

            ' The same clear-and-copy sequence repeats for 授权, reusing Table1 and Table2 after
            ' refilling them.
            Tables("数据同步(西)_数据同步(西)Table1").Fill("select * from {授权}", "华泰内控系统-ERP", False)
            DataTables("数据同步(西)_数据同步(西)Table1").DataRows.Clear(True)
            DataTables("数据同步(西)_数据同步(西)Table1").Save()
            Tables("数据同步(西)_数据同步(西)Table2").Fill("select * from {授权}", "华泰内控系统-ERP(东区)", False)

            Tables("数据同步(西)_数据同步(西)Table1").StopRedraw()
            Dim row1 As DataRow
            Dim newrow1 As DataRow
            For Each row1 In Tables("数据同步(西)_数据同步(西)Table2").DataTable.DataRows
                newrow1 = Tables("数据同步(西)_数据同步(西)Table1").DataTable.AddNew(1)
                Dim column1 As DataCol
                For Each column1 In Tables("数据同步(西)_数据同步(西)Table1").DataTable.DataCols
                    newrow1(column1.Name) = row1(column1.Name)
                Next
            Next

            Tables("数据同步(西)_数据同步(西)Table1").ResumeRedraw()
            DataTables("数据同步(西)_数据同步(西)Table1").Save()
            DataTables("数据同步(西)_数据同步(西)Table2").Save()
            MsgBox("同步成功,请重启系统以便生效")

        Else
            MessageBox.Show("数据源无法连通!")
        End If

        ' The button is disabled whether the sync ran or the connection failed.
        e.Sender.enabled = False

    End Sub

    Public Sub Click_2b984476(ByVal e As Foxtable.ControlEventArgs)
        ' RaiseDataColChanged raises the column-changed event again for 入库时间, so handling tied to
        ' that column runs before Save writes the result.
        DataTables("车辆出入库_车辆出入库Table1").DataCols("入库时间").RaiseDataColChanged()
        DataTables("车辆出入库_车辆出入库Table1").Save()
    End Sub

    Public Sub Enter_2c81cc66(ByVal e As Foxtable.ControlEventArgs)
        ' The list is rebuilt on every entry, so 考核项 values added since the last focus appear.
        e.Sender.ComboList = DataTables("考核项目定义_考核项目定义table1").GetComboListString("考核项")
    End Sub

    Public Sub Click_2e8686e2(ByVal e As Foxtable.ControlEventArgs)
        With Tables("绩效录入与审查_绩效录入与审查table1")
            ' An Unchanged current row has nothing to undo. Otherwise Reject restores the row's
            ' last saved values.
            If .Current.DataRow.RowState = DataRowState.Unchanged Then
                System.Windows.Forms.MessageBox.Show("该记录未曾修改,无法撤销!:) ")
            Else
                Tables("绩效录入与审查_绩效录入与审查table1").Current.Reject()
                System.Windows.Forms.MessageBox.Show("已经撤销修改!:) ")
            End If
        End With
    End Sub

    Public Sub Enter_2f72ee01(ByVal e As Foxtable.ControlEventArgs)
        e.Sender.ComboList = DataTables("A卡录入与审查_A卡录入与审查table2").GetComboListString("销售顾问")
    End Sub

    Public Sub AfterLoad_3086213c(ByVal e As Foxtable.FormEventArgs)
        ' This runs only while 库存车录入 is open, since its current row supplies the text. For
        ' example, summary "A", check count 2 and detail "B" give "A  【第2次检查】", a line break, a
        ' line holding one space, another break, then "B".
        If Forms("库存车录入").Opened = True Then
            e.Form.Controls("textbox1").value = Tables("库存车录入_table1").Current.Item("缺陷项目简要") & "  【第" & Tables("库存车录入_table1").Current.Item("第几次检查") & "次检查】" & vbCrLf & " " & vbCrLf & Tables("库存车录入_table1").Current.Item("缺陷项目")
        End If
    End Sub

    Public Sub Click_30e174d8(ByVal e As Foxtable.ControlEventArgs)
        ' The 离退记录 table is given focus before 高级筛选 opens, unless it already has focus or holds no
        ' rows.
        If Tables("离退记录_离退记录Table1").Focused = False And Tables("离退记录_离退记录Table1").Count <> 0 Then
            Tables("离退记录_离退记录Table1").Focus()
        End If
        Forms("高级筛选").Open()
    End Sub

    Public Sub MouseEnter_30e174d8(ByVal e As Foxtable.ControlEventArgs)
        e.Sender.ToolTip = "高级筛选"
    End Sub

    Public Sub Click_3132cf80(ByVal e As Foxtable.ControlEventArgs)
        DataTables("授权_授权table1").Save()
        ' After saving, the button stays disabled until some other handler enables it.
        e.Sender.enabled = False
    End Sub

    Public Sub TextChanged_34755658(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("Button2").Enabled = True
    End Sub

    Public Sub Enter_34755658(ByVal e As Foxtable.ControlEventArgs)
        ' Functions.Execute runs the project function 参数设定表, and its result is used here like a
        ' data table to list 车型 values.
        e.Sender.Combolist = Functions.Execute("参数设定表").GetComboListString("车型")
    End Sub

    Public Sub Click_34e14c69(ByVal e As Foxtable.ControlEventArgs)
        With Tables("人事档案_人事档案Table1")
            ' Moving to the last row is allowed only when the current row has no unsaved edits, so
            ' navigation never leaves changes pending.
            If .Current.DataRow.RowState = DataRowState.Unchanged Then
                .Position = .Rows.Count - 1
            Else
                System.Windows.Forms.MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
            End If
        End With
    End Sub

    Public Sub BeforeClose_35259868(ByVal e As Foxtable.FormEventArgs)

        '保存合同列表表数据
        If DataTables.Contains("合同管理_合同管理Table1") Then
            ' The Contains check covers the case where the table is not loaded. Save runs only
            ' when there are pending changes.
            If DataTables("合同管理_合同管理Table1").HasChanges Then
                DataTables("合同管理_合同管理Table1").Save()
            End If
        End If
    End Sub

    Public Sub Click_360491f7(ByVal e As Foxtable.ControlEventArgs)
        Dim mymustinput As String, colname As String, result As DialogResult
        mymustinput = "检查日期|检查人员|责任人|考核序号|考核内容|检查结果|应审核者"

        ' The seven required columns are checked in order. The first empty one stops the handler
        ' before any close.
        For Each colname In mymustinput.Split("|")
            If Tables("绩效录入与审查_绩效录入与审查table1").Current.IsNull(colname) = True Then
                MessageBox.Show("【" & colname & "】未填写,无法退出!")
                Exit Sub
            End If
        Next
        With Tables("绩效录入与审查_绩效录入与审查table1")
            ' An unchanged row closes and returns at once, and answering No returns with the form
            ' open. The summary labels on ERP界面 are refreshed only after the edits are discarded.
            If .Current.DataRow.RowState = DataRowState.Unchanged Then
                e.Form.Close()
                Exit Sub
            Else
                result = MessageBox.Show("没有保存,是否放弃保存?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If result = DialogResult.Yes Then
                    .Current.Reject()
                    e.Form.Close()
                Else
                    Exit Sub
                End If
            End If
        End With


        Dim Label40 As WinForm.Label
        Dim Label41 As WinForm.Label
        Dim LabelA As WinForm.Label
        Dim Label50 As WinForm.Label
        Dim Label51 As WinForm.Label
        ' The five labels are looked up on the ERP界面 form and cast so their Text can be set.
        Label40 = CType(Forms("ERP界面").Controls("绩效录入与审查Label40"), WinForm.Label)
        Label41 = CType(Forms("ERP界面").Controls("绩效录入与审查Label41"), WinForm.Label)
        LabelA = CType(Forms("ERP界面").Controls("绩效录入与审查LabelA"), WinForm.Label)
        Label50 = CType(Forms("ERP界面").Controls("绩效录入与审查Label50"), WinForm.Label)
        Label51 = CType(Forms("ERP界面").Controls("绩效录入与审查Label51"), WinForm.Label)
        '判断是否为周日
        Dim wk As Integer, weekstart As Date, weekend As Date, monthstart As Date, monthend As Date
        wk = Functions.Execute("服务器时间").DayOfWeek
        ' DayOfWeek is 0 on Sunday, so the week runs Monday to Sunday. On a Wednesday (wk 3),
        ' weekstart is 2 days back and weekend is 4 days ahead. On a Sunday, weekstart is 6 days
        ' back and weekend is today.
        weekstart = IIf(wk = 0, Functions.Execute("服务器时间").Adddays(wk - 6), Functions.Execute("服务器时间").Adddays(1 - wk))
        weekend = IIf(wk = 0, Functions.Execute("服务器时间").Adddays(wk), Functions.Execute("服务器时间").Adddays(7 - wk))
        monthstart = New Date(Functions.Execute("服务器时间").Year, Functions.Execute("服务器时间").month, 1)
        ' DaysInMonth gives the last day of the month, for example 28 or 29 for February depending
        ' on the leap year.
        monthend = New Date(Functions.Execute("服务器时间").Year, Functions.Execute("服务器时间").month, DateTime.DaysInMonth(Functions.Execute("服务器时间").Year, Functions.Execute("服务器时间").Month))

        ' These two counts take rows with 审核状态 = 0 entered at or after the server time and before
        ' it. The time is inserted into the filter as a # date literal.
        Label40.Text = Tables("绩效录入与审查_绩效录入与审查table1").Compute("count(审核状态)", "审核状态 = 0 and [录入时间] >= #" & Functions.Execute("服务器时间") & "#")
        Label41.Text = Tables("绩效录入与审查_绩效录入与审查table1").Compute("count(审核状态)", "审核状态 = 0 and [录入时间] < #" & Functions.Execute("服务器时间") & "#")
        LabelA.Text = Tables("绩效录入与审查_绩效录入与审查table1").Compute("count(审核状态)", "[审核时间] = #" & Functions.Execute("服务器时间") & "#")
        ' The bounds sit one day outside the week or month and use strict comparisons, so the
        ' range includes both its first and last day.
        Label50.Text = Tables("绩效录入与审查_绩效录入与审查table1").Compute("count(审核状态)", "[审核时间] > #" & weekstart.AddDays(-1) & "# And [审核时间] < #" & weekend.AddDays(1) & "#")
        Label51.Text = Tables("绩效录入与审查_绩效录入与审查table1").Compute("count(审核状态)", "[审核时间] > #" & monthstart.AddDays(-1) & "# And [审核时间] < #" & monthend.AddDays(1) & "#")

    End Sub

    Public Sub Click_37d25754(ByVal e As Foxtable.ControlEventArgs)
        ' AddNew makes the new contract row Current, so the next lines fill it from the current
        ' 人事档案 row.
        Tables("劳动合同_Table1").AddNew()
        Tables("劳动合同_Table1").Current.Item("劳动合同_工号") = Tables("人事档案_人事档案Table1").Current.Item("工号")
        Tables("劳动合同_Table1").Current.Item("劳动合同_区域") = Tables("人事档案_人事档案Table1").Current.Item("区域")
        Tables("劳动合同_Table1").Current.Item("劳动合同_部门") = Tables("人事档案_人事档案Table1").Current.Item("部门")
        Tables("劳动合同_Table1").Current.Item("劳动合同_岗位") = Tables("人事档案_人事档案Table1").Current.Item("岗位")
        Tables("劳动合同_Table1").Current.Item("劳动合同_姓名") = Tables("人事档案_人事档案Table1").Current.Item("姓名")
        ' Once a contract row exists, button3 on the 劳动合同 form and button2 on this form are
        ' enabled.
        Forms("劳动合同").Controls("button3").enabled = True
        If e.Form.Controls("button2").enabled = False Then
            e.Form.Controls("button2").enabled = True
        End If
    End Sub

End Module
