' Event handlers for controls on the ERP forms. They work through shared `GlobalProperties` state:
' named tables, forms, controls and `Vars`. Several handlers query the ERP connection with
' `SQLCommand` and push the results into combo lists, labels or table filters. The HR handlers
' build a quoted employee-number list from unexpired contracts, and `QuoteLiteral` escapes every
' value placed inside those SQL and filter strings. The saved-filter handlers read the config key
' `bm` to find which table they act on.
Option Compare Text
Imports System.Windows.Forms
Imports System.Drawing
Imports Foxtable
Partial Public Module UserCode
    Public Sub Enter_46fa091b(ByVal e As Foxtable.ControlEventArgs)

        Dim mysqlcmd As Foxtable.SQLCommand
        Dim mydt As Foxtable.DataTable
        mysqlcmd = New Foxtable.SQLCommand
        mysqlcmd.ConnectionName = "华泰内控系统-ERP"

        ' Does nothing unless the vehicle table has a current row with a storage-time value.
        If GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current IsNot Nothing AndAlso Not GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current("库存时间") Is Nothing Then


            Dim months As Integer
            ' Int truncates the value, so 6.7 becomes month 6. A value outside 1–12 matches no
            ' branch, and the combo list is left as it was.
            months = Int(GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current("库存时间"))

            ' The month picks which check intervals apply. For example, month 4 gives intervals
            ' '1' and '2', month 12 gives all rows, month 9 gives '1' and '3', and month 7 gives
            ' only '1'.
            If months = 2 Or months = 4 Or months = 8 Or months = 10 Then
                mysqlcmd.CommandText = "Select * From {参数设定} where 检查间隔 = '1' or 检查间隔 = '2'"
                mydt = mysqlcmd.ExecuteReader()
                ' The checked combo offers the brief-defect column of the selected parameter rows
                ' as a pipe-separated list.
                e.Form.Controls("CheckedComboBox1").Combolist = mydt.GetComboListString("缺陷项目简要", "", "")
            ElseIf months = 6 Or months = 12 Then
                mysqlcmd.CommandText = "Select * From {参数设定}"
                mydt = mysqlcmd.ExecuteReader()
                e.Form.Controls("CheckedComboBox1").Combolist = mydt.GetComboListString("缺陷项目简要", "", "")
            ElseIf months = 3 Or months = 9 Then
                mysqlcmd.CommandText = "Select * From {参数设定} where 检查间隔 = '1' or 检查间隔 = '3'"
                mydt = mysqlcmd.ExecuteReader()
                e.Form.Controls("CheckedComboBox1").Combolist = mydt.GetComboListString("缺陷项目简要", "", "")
            ElseIf months = 1 Or months = 5 Or months = 7 Or months = 11 Then
                mysqlcmd.CommandText = "Select * From {参数设定} where 检查间隔 = '1'"
                mydt = mysqlcmd.ExecuteReader()
                e.Form.Controls("CheckedComboBox1").Combolist = mydt.GetComboListString("缺陷项目简要", "", "")
            End If

        End If
    End Sub

    Public Sub TextChanged_4706d6e4(ByVal e As Foxtable.ControlEventArgs)

        e.Form.Controls("Button2").Enabled = True

    End Sub

    Public Sub Click_48a92399(ByVal e As Foxtable.ControlEventArgs)

        ' Server time is stored before the timer is toggled, so `Vars("Time")` is set on both
        ' start and stop.
        GlobalProperties.Vars("Time") = GlobalProperties.Functions.Execute("服务器精确时间")

        e.Form.TimerEnabled = Not e.Form.TimerEnabled
    End Sub

    Public Sub CheckedChanged_48b167f5(ByVal e As Foxtable.ControlEventArgs)

        ' Acts only when this box becomes checked. It unchecks the sibling boxes and shows only
        ' Table1. Unchecking restores nothing.
        If e.Sender.checked = True Then
            e.Form.Controls("CheckBox2").checked = False
            e.Form.Controls("CheckBox4").checked = False
            e.Form.Controls("Table1").Visible = True
            e.Form.Controls("Table2").visible = False
            e.Form.Controls("Table3").visible = False
        End If

    End Sub

    Public Sub ModalButtonClick_4902b2f8(ByVal e As Foxtable.ControlEventArgs)

        ' Both variables are assigned before the form opens, so they are already in place when it
        ' loads.
        GlobalProperties.Vars("xxnrbt") = "申诉"
        GlobalProperties.Vars("xxnr") = e.Sender.value
        ' An unreviewed row opens the editable detail form, and a reviewed row opens the read-only
        ' one.
        If GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Current("审核状态") = False Then
            GlobalProperties.Forms("详细内容").Open()
        Else
            GlobalProperties.Forms("详细内容readonly").Open()
        End If
    End Sub
    Public Sub TextChanged_4902b2f8(ByVal e As Foxtable.ControlEventArgs)

        GlobalProperties.Forms("绩效考核录入").Controls("Button07").Enabled = True

    End Sub

    Public Sub Click_4a4b8780(ByVal e As Foxtable.ControlEventArgs)

        Dim sfd As New SaveFileDialog
        ' Only the .xls format is offered for the export.
        sfd.Filter = "Excel文件|*.xls"
        If sfd.ShowDialog() = DialogResult.OK Then
            GlobalProperties.Tables("人事档案_人事档案Table1").SaveExcel(sfd.FileName, "人事档案")
        End If

    End Sub

    Public Sub SelectedIndexChanged_4b2f8be8(ByVal e As Foxtable.ControlEventArgs)

        e.Form.Controls("ERP界面TabControl3").SelectedTabBold = True
    End Sub
    Public Sub TextChanged_4b921422(ByVal e As Foxtable.ControlEventArgs)

        e.Form.Controls("Button2").Enabled = True

    End Sub

    Public Sub DoubleClick_4c2070f7(ByVal e As Foxtable.ControlEventArgs)

        e.Sender.Cursor = Cursors.WaitCursor
        Dim mysqlcmd As Foxtable.SQLCommand
        Dim mytb As Foxtable.DataTable
        Dim ts As String = "'',"   ' An empty item keeps the list valid when no contract matches.
        Dim myrow As Foxtable.DataRow
        mysqlcmd = New Foxtable.SQLCommand
        mysqlcmd.ConnectionName = "华泰内控系统-ERP"

        Dim Labelstring As String
        Dim labelName As String
        ' Counts unexpired contracts whose end date falls on or before server time plus 30 days,
        ' which includes dates already passed. The 15- and 5-day queries narrow the same window,
        ' so Label8 ≥ Label9 ≥ Label17.
        mysqlcmd.CommandText = "SELECT * From {劳动合同} where 劳动合同_到期 = false and [劳动合同_结束时间] <= #" & DateAdd("d", 30, GlobalProperties.Functions.Execute("服务器时间")) & "#"
        mytb = mysqlcmd.ExecuteReader
        ' Counting the `_Identify` column yields the row count as label text.
        GlobalProperties.Forms("ERP界面").Controls("人事档案Label8").text = mytb.Compute("count([_Identify])")

        mysqlcmd.CommandText = "SELECT * From {劳动合同} where 劳动合同_到期 = false and [劳动合同_结束时间] <= #" & DateAdd("d", 15, GlobalProperties.Functions.Execute("服务器时间")) & "#"
        mytb = mysqlcmd.ExecuteReader
        GlobalProperties.Forms("ERP界面").Controls("人事档案Label9").text = mytb.Compute("count([_Identify])")

        mysqlcmd.CommandText = "SELECT * From {劳动合同} where 劳动合同_到期 = false and [劳动合同_结束时间] <= #" & DateAdd("d", 5, GlobalProperties.Functions.Execute("服务器时间")) & "#"
        mytb = mysqlcmd.ExecuteReader
        GlobalProperties.Forms("ERP界面").Controls("人事档案Label17").text = mytb.Compute("count([_Identify])")

        mysqlcmd.CommandText = "SELECT * From {劳动合同} where 劳动合同_到期 = false"
        mytb = mysqlcmd.ExecuteReader
        ' Builds a quoted list of employee numbers. For example, contracts A01 and A02 give
        ' `'','A01','A02',`, and `Trim(",")` then removes the trailing comma.
        For Each myrow In mytb.DataRows

            ts = ts & QuoteLiteral(myrow("劳动合同_工号")) & ","

        Next
        ' Counts formal staff whose number has no unexpired contract.
        mysqlcmd.CommandText = "select * from [人事档案] where 职位状态 = '正式' and 工号 not in (" & ts.Trim(",") & ") "
        mytb = mysqlcmd.ExecuteReader
        GlobalProperties.Forms("ERP界面").Controls("人事档案Label11").text = mytb.Compute("count([_Identify])")

        Labelstring = "人事档案Label8|人事档案Label9|人事档案Label11|人事档案Label17"
        For Each labelName In Labelstring.Split("|")
            ' Compares the label text with the string "0". Any nonzero count turns red, and zero
            ' turns blue.
            If GlobalProperties.Forms("ERP界面").Controls(labelName).text <> "0" Then
                GlobalProperties.Forms("ERP界面").Controls(labelName).ForeColor = Color.Red
            Else
                GlobalProperties.Forms("ERP界面").Controls(labelName).ForeColor = Color.Blue
            End If
        Next
        e.Sender.Cursor = Cursors.Arrow
    End Sub

    Public Sub Click_4c4ff84f(ByVal e As Foxtable.ControlEventArgs)
        Dim bm As String
        bm = ProjectConfig.GetConfigValue("bm", "")
        Dim listbox1 As Foxtable.WinForm.ListBox = CType(e.Form.Controls("ListBox1"), Foxtable.WinForm.ListBox)
        ' Deleting needs at least one saved item in the list.
        If listbox1.Items.Count > 0 Then
            '选择删除
            Dim result As DialogResult = MessageBox.Show("确认删除此筛选条件?", "提示", _
           MessageBoxButtons.YesNo, _
           MessageBoxIcon.Question)
            If result = DialogResult.Yes Then
                Dim num As Integer
                ' The index is captured before the list is rebuilt, because rebuilding changes the
                ' selection.
                num = listbox1.SelectedIndex
                '创建数据表
                Dim builder As New Foxtable.DataTableBuilder("保存设置")
                ' A temporary table is built and filled with only the current user's saved
                ' settings for table `bm`.
                builder.Build()
                GlobalProperties.DataTables("保存设置").Fill("Select * From {保存设置} where 工号 = " & QuoteLiteral(GlobalProperties.Functions.Execute("登录用户人事信息")("工号")) & " And 表名 = " & QuoteLiteral(bm), "华泰内控系统-ERP")
                ' Removes rows named by the selected item, and `Save` writes the deletion back to
                ' the database.
                GlobalProperties.DataTables("保存设置").DeleteFor("保存设置 = " & QuoteLiteral(listbox1.SelectedValue))
                GlobalProperties.DataTables("保存设置").Save()
                ' The list box and the advanced-filter tree are both rebuilt from the same user
                ' and table condition, so they stay in step.
                e.Form.Controls("listbox1").Combolist = GlobalProperties.DataTables("保存设置").GetComboListString("保存设置", "工号 = " & QuoteLiteral(GlobalProperties.Functions.Execute("登录用户人事信息")("工号")) & " And 表名 = " & QuoteLiteral(bm), "")
                GlobalProperties.Forms("高级筛选").Controls("TreeView1").BuildTree(GlobalProperties.DataTables("保存设置"), "保存设置", "工号 = " & QuoteLiteral(GlobalProperties.Functions.Execute("登录用户人事信息")("工号")) & " And 表名 = " & QuoteLiteral(bm))
                ' Keeps the selection near the deleted item. Deleting index 2 of 3 leaves a count
                ' of 2, so index 1 is selected. Deleting the only item selects -1.
                If num = listbox1.Items.Count Then
                    listbox1.SelectedIndex = num - 1
                Else
                    listbox1.SelectedIndex = num
                End If
                '自动清空缓存数据
                If GlobalProperties.DataTables.Contains("保存设置") Then
                    GlobalProperties.DataTables.Delete("保存设置")
                End If
            Else
            End If
        Else
        End If
    End Sub

    Public Sub CheckedChanged_4d3a7cfc(ByVal e As Foxtable.ControlEventArgs)
        ' The detail panel toggles only when a row is selected. The arrow text follows the
        ' checkbox state either way.
        If GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Position >= 0 Then
            GlobalProperties.Forms("ERP界面").Controls("绩效录入与审查SplitContainer5").Panel2Collapsed = (Not GlobalProperties.Forms("ERP界面").Controls("绩效录入与审查SplitContainer5").Panel2Collapsed)
        End If
        If e.Sender.Checked = True Then
            e.Sender.text = "▶"
        Else
            e.Sender.text = "◀"
        End If
    End Sub

    Public Sub Click_4d58fd51(ByVal e As Foxtable.ControlEventArgs)
        ' Shows only rows whose check date equals the server's current date-time value.
        GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Filter = "[检查日期] = #" & GlobalProperties.Functions.Execute("服务器时间") & "#"

    End Sub

    Public Sub Click_4dcd423b(ByVal e As Foxtable.ControlEventArgs)
        Dim mysqlcmd As Foxtable.SQLCommand
        Dim mytb As Foxtable.DataTable
        Dim ts As String = "'',"   ' An empty item keeps the list valid when no contract matches.
        Dim myrow As Foxtable.DataRow
        mysqlcmd = New Foxtable.SQLCommand
        mysqlcmd.ConnectionName = "华泰内控系统-ERP"

        ' Uses the same employee-number list as the double-click handler, but applies it as an
        ' in-memory table filter instead of a SQL query.
        mysqlcmd.CommandText = "SELECT * From {劳动合同} where 劳动合同_到期 = false"
        mytb = mysqlcmd.ExecuteReader
        For Each myrow In mytb.DataRows
            ts = ts & QuoteLiteral(myrow("劳动合同_工号")) & ","
        Next
        GlobalProperties.Tables("人事档案_人事档案Table1").Filter = "职位状态 = '正式' and 工号 not in (" & ts.Trim(",") & ")"
    End Sub

    Public Sub Click_4ee1d24b(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Public Sub ValueChanged_515df0c8(ByVal e As Foxtable.ControlEventArgs)
        ' The end-date picker may not precede start picker 3. An earlier date is rejected and
        ' cleared.
        If Not e.Sender.value Is Nothing And e.Sender.value < GlobalProperties.Forms("ERP界面").Controls("绩效录入与审查datetimepicker3").value Then
            MessageBox.Show("结束日期不可小于开始日期")
            e.Sender.value = ""
        End If
    End Sub

    Public Sub TextChanged_51608f02(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("Button2").Enabled = True
    End Sub

    Public Sub Click_517f8786(ByVal e As Foxtable.ControlEventArgs)
        Dim bm As String
        bm = ProjectConfig.GetConfigValue("bm", "")
        ' `Focus` makes table `bm` the `CurrentTable` used below.
        GlobalProperties.Tables(bm).Focus()
        Dim value As String
        Dim filter As String
        ' Joins the formula column of this form's own table. Removing the pipes concatenates the
        ' fragments, so "a" and " and b" become "a and b".
        value = GlobalProperties.DataTables(e.Form.Name & "_Table1").GetComboListString("公式", "", "")
        filter = value.Replace("|", "")

        ' The filter is never applied to the form's own formula table.
        If GlobalProperties.CurrentTable.DataTable.Name <> e.Form.Name & "_Table1" Then
            If GlobalProperties.CurrentTable.Rows.Count > 0 Then
                ' A table with rows is filtered in memory. An empty table instead gets a load
                ' filter and reloads from the backend.
                GlobalProperties.CurrentTable.Filter = filter
            Else
                GlobalProperties.CurrentTable.DataTable.LoadFilter = filter
                GlobalProperties.CurrentTable.DataTable.Load(True)
            End If
        End If
    End Sub

    Private Function QuoteLiteral(ByVal value As Object) As String
        ' Wraps the value in single quotes and doubles any inner quote, so O'Neil becomes
        ' 'O''Neil'. Nothing converts to an empty string, giving ''.
        Return "'" & Convert.ToString(value).Replace("'", "''") & "'"
    End Function
End Module
