' Event handlers for a Foxtable project's forms. Buttons export, filter, delete, save or undo rows
' of named tables, and a group of handlers stores and restores each user's column layouts
' ("views"). The view handlers share state: AfterLoad_bd9731cc stores the current table's name
' under config key "bm" and builds and fills a temporary 视图 table. Click_ba5adb36 later reads that
' key, appends to that table, saves it and deletes it, so the loading form must run first.
' Enter_b7643dd5 lists the user's view names and SelectedIndexChanged_b7643dd5 applies the chosen
' one. Option Compare Text makes string comparisons case-insensitive.
Option Compare Text

Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Module UserCode

    '点击按钮时发生

    Public Sub Click_b39c1268(ByVal e As Foxtable.ControlEventArgs)
        Dim dlg As System.Windows.Forms.SaveFileDialog
        dlg = New System.Windows.Forms.SaveFileDialog
        ' Only .xls is offered, and SaveExcel writes the rows to a sheet with the given name. If
        ' the dialog is cancelled, nothing is written.
        dlg.Filter = "Excel文件|*.xls"
        '显示保存文件对话框，点击"确定"按钮时，导出到指定的Excel文件
        If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").SaveExcel(dlg.FileName, "销售意向客户进度管制")
        End If
    End Sub

    '删除行事件

    Public Sub Click_b3e4c4f0(ByVal e As Foxtable.ControlEventArgs)
        Dim result As System.Windows.Forms.DialogResult = System.Windows.Forms.MessageBox.Show("是否要删除选定行?", _
            "提示", _
            System.Windows.Forms.MessageBoxButtons.YesNo, _
            System.Windows.Forms.MessageBoxIcon.Question)
        ' Deletion needs both a Yes answer and a current row. AndAlso skips the Current check when
        ' the user answers No.
        If result = System.Windows.Forms.DialogResult.Yes AndAlso GlobalProperties.Tables("人事档案录入_Table5").Current IsNot Nothing Then
            '下面语句只能删除自身的记录，父表的记录请移步到父表窗体内删除
            GlobalProperties.Tables("人事档案录入_Table5").Current.Delete()
        End If
    End Sub

    '关闭前的处理事件
    Public Sub BeforeClose_b4c803ab(ByVal e As Foxtable.FormEventArgs)
        '如果数据表有修改，保存修改
        If GlobalProperties.DataTables("合同管理_合同管理Table1").HasChanges Then
            ' Saving only when HasChanges is true avoids a database round trip when the form
            ' closes with nothing edited.
            GlobalProperties.DataTables("合同管理_合同管理Table1").Save()
        End If
    End Sub

    '撤销修改事件

    Public Sub Click_b4f9c39a(ByVal e As Foxtable.ControlEventArgs)
        '撤销未保存的修改

        GlobalProperties.DataTables("考勤管理_考勤管理Table1").RejectChanges()
    End Sub

    '点击按钮时的处理事件
    Public Sub Click_b536b4e5(ByVal e As Foxtable.ControlEventArgs)
        '获取筛选条件
        Dim foxFilter As String
        '从ERP界面中获取相应控件的值
        If Not Forms("ERP界面").Controls("A卡录入与审查CheckedComboBox3").Value Is Nothing Then
            ' Each selected item of the checked combo box becomes one Like clause, and the clauses
            ' are joined with Or. For example, text "A,B" gives (销售顾问 Like '*A*' Or 销售顾问 Like
            ' '*B*'). The *…* wildcards match the item anywhere in the field.
            Dim strFilter As String = ""
            Dim s As String
            For Each s In Forms("ERP界面").Controls("A卡录入与审查CheckedComboBox3").Text.Split(",")

                If strFilter > "" Then
                    strFilter = strFilter + " Or "
                End If
                strFilter = strFilter + "销售顾问" + " Like '*" + s + "*'"
            Next
            foxFilter = "(" + strFilter + ")"
        End If
        ' Each later group is joined to what is already built with And. A row must therefore match
        ' at least one selected value in every control that has a value.
        If Not Forms("ERP界面").Controls("A卡录入与审查CheckedComboBox1").Value Is Nothing Then
            Dim strFilter As String = ""
            Dim s As String
            For Each s In Forms("ERP界面").Controls("A卡录入与审查CheckedComboBox1").Text.Split(",")

                If strFilter > "" Then
                    strFilter = strFilter + " Or "
                End If
                strFilter = strFilter + "客户来源" + " Like '*" + s + "*'"
            Next
            ' With Option Compare Text, > "" is true only for a non-empty string. This tells the
            ' first group apart from the ones that follow.
            If foxFilter > "" Then
                foxFilter = foxFilter + " And " + "(" + strFilter + ")"
            Else
                foxFilter = "(" + strFilter + ")"
            End If
        End If
        If Not Forms("ERP界面").Controls("A卡录入与审查CheckedComboBox2").Value Is Nothing Then
            Dim strFilter As String = ""
            Dim s As String
            For Each s In Forms("ERP界面").Controls("A卡录入与审查CheckedComboBox2").Text.Split(",")

                If strFilter > "" Then
                    strFilter = strFilter + " Or "
                End If
                strFilter = strFilter + "欲购车型" + " Like '*" + s + "*'"
            Next
            If foxFilter > "" Then
                foxFilter = foxFilter + " And " + "(" + strFilter + ")"
            Else
                foxFilter = "(" + strFilter + ")"
            End If
        End If
        If Not Forms("ERP界面").Controls("A卡录入与审查CheckedComboBox4").Value Is Nothing Then
            Dim strFilter As String = ""
            Dim s As String
            For Each s In Forms("ERP界面").Controls("A卡录入与审查CheckedComboBox4").Text.Split(",")

                If strFilter > "" Then
                    strFilter = strFilter + " Or "
                End If
                strFilter = strFilter + "意向级别" + " Like '*" + s + "*'"
            Next
            If foxFilter > "" Then
                foxFilter = foxFilter + " And " + "(" + strFilter + ")"
            Else
                foxFilter = "(" + strFilter + ")"
            End If
        End If
        If Not Forms("ERP界面").Controls("A卡录入与审查DateTimePicker9").Value Is Nothing Then
            Dim strFilter As String = ""
            If strFilter > "" Then
                strFilter = strFilter + " And "
            End If
            ' The picker value is concatenated between # marks, the date-literal delimiter used in
            ' the filter expression. It gives a lower bound on 建档日期, and the next block gives the
            ' upper bound.
            strFilter = strFilter + "[建档日期]" + " >= #" & Forms("ERP界面").Controls("A卡录入与审查DateTimePicker9").Value & "#"
            If foxFilter > "" Then
                foxFilter = foxFilter + " And " + "(" + strFilter + ")"
            Else
                foxFilter = "(" + strFilter + ")"
            End If
        End If
        If Not Forms("ERP界面").Controls("A卡录入与审查DateTimePicker10").Value Is Nothing Then
            Dim strFilter As String = ""
            If strFilter > "" Then
                strFilter = strFilter + " And "
            End If
            strFilter = strFilter + "[建档日期]" + " <= #" & Forms("ERP界面").Controls("A卡录入与审查DateTimePicker10").Value & "#"
            If foxFilter > "" Then
                foxFilter = foxFilter + " And " + "(" + strFilter + ")"
            Else
                foxFilter = "(" + strFilter + ")"
            End If
        End If
        '设置当前表的筛选条件
        GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Filter = foxFilter
    End Sub

    '保存修改按钮的处理事件

    Public Sub Click_b6850fe5(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.DataTables("考核项目定义_考核项目定义table1").Save()
    End Sub

    '内容发生变化时执行

    Public Sub TextChanged_b74abd66(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("Button2").Enabled = True
    End Sub

    '选中条目时的处理事件
    Public Sub SelectedIndexChanged_b7643dd5(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Tables("人事档案_人事档案Table1").StopRedraw()
        Dim sql As New Foxtable.SQLCommand
        sql.ConnectionName = "华泰内控系统-ERP"
        ' Quotes in the user's 工号 and in the typed view name are doubled so they stay inside the
        ' SQL string literals. Appending & "" turns a Nothing value into an empty string before
        ' Replace.
        sql.CommandText = "Select * From {视图} WHERE 工号 = '" & Replace(Functions.Execute("登录用户人事信息")("工号") & "", "'", "''") & "' and 表名 = '人事档案_人事档案Table1' And 视图名 = '" & Replace(e.Sender.value & "", "'", "''") & "'"
        Dim dt As Foxtable.DataTable = sql.ExecuteReader()
        ' A cleared selection or a typed name that matches no stored view changes nothing.
        If dt.DataRows.Count = 0 Then
            GlobalProperties.Tables("人事档案_人事档案Table1").ResumeRedraw()
            Exit Sub
        End If
        Dim dr As Foxtable.DataRow = dt.DataRows(0)
        ' 视图属性 holds the string that GetColVisibleWidth produced when the view was saved. Applying
        ' it restores the column widths and visibility, and StopRedraw above keeps the grid from
        ' repainting while this happens.
        GlobalProperties.Tables("人事档案_人事档案Table1").SetColVisibleWidth(dr("视图属性"))
        '设置不显示已隐藏的列
        For Each c As Col In GlobalProperties.Tables("人事档案_人事档案Table1").Cols
            ' A column whose restored width is 0 is hidden outright rather than left as a
            ' zero-width column.
            If c.Width = 0 Then
                c.visible = False
            End If
        Next

        GlobalProperties.Tables("人事档案_人事档案Table1").ResumeRedraw()
    End Sub

    '获得焦点时事件

    Public Sub Enter_b7643dd5(ByVal e As Foxtable.ControlEventArgs)
        Dim sql As New Foxtable.SQLCommand
        sql.ConnectionName = "华泰内控系统-ERP"
        sql.CommandText = "Select * From {视图} WHERE 工号 = '" & Replace(Functions.Execute("登录用户人事信息")("工号") & "", "'", "''") & "' and 表名 = '人事档案_人事档案Table1'"
        Dim dt As Foxtable.DataTable = sql.ExecuteReader()

        ' The list is rebuilt from the database each time the control gains focus. Views saved
        ' since the last visit therefore appear, limited to this user and this table.
        e.Sender.Combolist = dt.GetComboListString("视图名")
    End Sub

    '按钮或图片被点击时执行
    Public Sub Click_b789d5e5(ByVal e As Foxtable.ControlEventArgs)
        Dim lstBox As Foxtable.WinForm.ListBox = e.Form.Controls("ListBox1")
        If lstBox.SelectedIndex >= 0 Then
            Dim strName As String = lstBox.SelectedItem

            Dim sql As New Foxtable.SQLCommand
            sql.ConnectionName = "华泰内控系统-ERP"
            ' The delete matches on 姓名, so every row in the database with that name is removed,
            ' not just one record.
            sql.CommandText = "Delete From {人事档案} Where [姓名] = '" & Replace(strName, "'", "''") & "'"
            sql.ExecuteNonQuery()

            ' The list entry is removed only after the SQL delete returns. Select then puts focus
            ' back on the list box.
            lstBox.Items.RemoveAt(lstBox.SelectedIndex)
            lstBox.Select()
        End If
    End Sub

    '选中或取消选中单选或复选框时执行的代码

    Public Sub CheckedChanged_b78babef(ByVal e As Foxtable.ControlEventArgs)
        ' The panel's collapsed state flips on every change. The button text only reports the new
        ' Checked state: unchecked shows ∨∨∨ and checked shows ∧∧∧.
        Forms("ERP界面").Controls("人事档案SplitContainer7").Panel2Collapsed = Not Forms("ERP界面").Controls("人事档案SplitContainer7").Panel2Collapsed
        If e.Sender.Checked = False Then
            e.Sender.text = "∨∨∨"
        Else
            e.Sender.text = "∧∧∧"
        End If
    End Sub

    '删除按钮的事件处理
    Public Sub Click_b8618721(ByVal e As Foxtable.ControlEventArgs)
        Dim result As System.Windows.Forms.DialogResult = System.Windows.Forms.MessageBox.Show("确认是否真的要删除?", _
            "提示", _
            System.Windows.Forms.MessageBoxButtons.YesNo, _
            System.Windows.Forms.MessageBoxIcon.Question)
        If result = System.Windows.Forms.DialogResult.Yes Then
            ' The deletion is saved at once, so it cannot be undone by rejecting changes
            ' afterwards.
            GlobalProperties.Tables("考核项目定义_考核项目定义table1").Current.Delete()
            '保存修改
            GlobalProperties.DataTables("考核项目定义_考核项目定义table1").Save()
        End If
    End Sub

    '保存视图按钮的事件处理

    Public Sub Click_ba5adb36(ByVal e As Foxtable.ControlEventArgs)

        ' "bm" holds the table name recorded by AfterLoad_bd9731cc when the form was loaded.
        Dim strTable As String = ProjectConfig.GetConfigValue("bm", "")
        Dim strName As String = Functions.Execute("登录用户人事信息")("工号")

        If e.Form.Controls("combobox1").value = Nothing Then
            MessageBox.Show("没有输入视图名称,请命名!")
            Exit Sub
        End If
        Dim sql As New Foxtable.SQLCommand
        sql.ConnectionName = "华泰内控系统-ERP"
        ' The duplicate check filters only on table name and view name, not on 工号. A view name
        ' must therefore be unique for that table across all users.
        sql.CommandText = "Select DISTINCT Count(表名) From {视图} WHERE 表名 = '" & Replace(strTable, "'", "''") & _
                "' and 视图名 = '" & Replace(e.Form.Controls("combobox1").value & "", "'", "''") & "'"
        Dim lngCount As Long = sql.ExecuteScalar()
        If lngCount > 0 Then
            MessageBox.Show("该视图名已经存在,请重新命名!")
            Exit Sub
        End If

        ' Tables("视图") exists only because AfterLoad_bd9731cc built it. The new row takes the
        ' user's 工号, the stored table name, the typed name and the current table's column layout.
        GlobalProperties.Tables("视图").AddNew()
        GlobalProperties.Tables("视图").Current("工号") = strName
        GlobalProperties.Tables("视图").Current("表名") = strTable
        Dim visiblewidth As String = GlobalProperties.CurrentTable.GetColVisibleWidth()
        GlobalProperties.Tables("视图").Current("视图名") = e.Form.Controls("combobox1").value
        GlobalProperties.Tables("视图").Current("视图属性") = visiblewidth
        GlobalProperties.DataTables("视图").Save()

        ' The temporary table is removed after saving, so the next load of the form rebuilds it
        ' fresh.
        If GlobalProperties.DataTables.Contains("视图") Then
            GlobalProperties.DataTables.Delete("视图")
        End If

        e.Form.Close()

    End Sub

    '按钮的点击事件



    Public Sub Click_bbd930b8(ByVal e As Foxtable.ControlEventArgs)
        ' The workbook is built from the template in Attachments and saved to Reports, replacing
        ' any earlier output. It is then opened with the program the system associates with .xls
        ' files.
        Dim book As New Foxtable.XLS.Book(GlobalProperties.ProjectPath + "Attachments\库存整车检查单.xls")
        Dim filePath = GlobalProperties.ProjectPath + "Reports\库存整车检查单.xls"
        book.Build()
        book.Save(filePath)
        Dim process As New Foxtable.Process()
        process.File = filePath
        process.Start()
    End Sub

    '按钮的处理事件

    Public Sub Click_bbd9fa0a(ByVal e As Foxtable.ControlEventArgs)
        Dim table As Foxtable.Table = GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1")
        ' The position moves to the last row only when the current row has no unsaved edits, so
        ' edits are never left behind silently. With no current row there is nothing to move from.
        If table.Current Is Nothing Then Exit Sub
        If table.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
            ' The table has a current row here, so Rows.Count is at least 1 and Count - 1 is a
            ' valid last position.
            table.Position = table.Rows.Count - 1
        Else
            MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
        End If
    End Sub


    '当Autotext内容改变时触发

    Public Sub TextChanged_bc5db82e(ByVal e As Foxtable.ControlEventArgs)
        Forms("绩效考核录入").Controls("Button07").Enabled = True
    End Sub

    '窗体定时执行事件
    Public Sub TimerTick_bd76dcb6(ByVal e As Foxtable.FormEventArgs)

        ' The elapsed time is the gap between the time stored in the shared variable "Time" and
        ' the current server time fetched on each tick.
        Dim svrTime As Date = Foxtable.GlobalProperties.Vars.Var("Time")
        Dim nowTime As Date = Foxtable.GlobalProperties.Functions.Execute("服务器精确时间")

        Dim ts As TimeSpan = nowTime - svrTime

        ' Only the minute, second and millisecond parts are shown, and hours are dropped. For
        ' example, 1 minute 2.005 seconds gives "1:2:005": the seconds are not padded, while the
        ' milliseconds are padded to three digits.
        Dim text As String = ts.Minutes & ":" & ts.Seconds & ":" & Format(ts.Milliseconds, "000")

        e.Form.Controls("Button1").text = text
    End Sub

    '删除行事件

    Public Sub Click_bd8e0cc7(ByVal e As Foxtable.ControlEventArgs)
        Dim result As System.Windows.Forms.DialogResult = System.Windows.Forms.MessageBox.Show("是否要删除选定行?", _
            "提示", _
            System.Windows.Forms.MessageBoxButtons.YesNo, _
            System.Windows.Forms.MessageBoxIcon.Question)
        If result = System.Windows.Forms.DialogResult.Yes Then
            GlobalProperties.Tables("人事档案录入_Table4").Current.Delete()
        End If
    End Sub

    '载入后的处理事件
    Public Sub AfterLoad_bd9731cc(ByVal e As Foxtable.FormEventArgs)
        ' The current table's name is stored under "bm" and read straight back. Click_ba5adb36
        ' depends on this value.
        Foxtable.ProjectConfig.SaveConfigValue("bm", GlobalProperties.CurrentTable.Name)
        Dim StrName As String = Foxtable.ProjectConfig.GetConfigValue("bm", "")
        Dim dtb As New Foxtable.DataTableBuilder("视图")
        dtb.Build()
        ' The view table is filled only with this user's saved views for this table, using the
        ' same quote escaping as the other queries.
        GlobalProperties.DataTables("视图").Fill("Select * From {视图} where 工号 = '" & Replace(Functions.Execute("登录用户人事信息")("工号") & "", "'", "''") & "' And 表名 = '" & Replace(StrName, "'", "''") & "'", "华泰内控系统-ERP")
    End Sub

End Module
