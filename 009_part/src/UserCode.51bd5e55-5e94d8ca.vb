' Event handlers for several Foxtable ERP forms: they write a dialog's textbox value back into a
' grid row, validate a date range, delete A-card records, fill a contact address from a region
' tree, and set up and maintain an advanced-filter condition grid. Most handlers pick their target
' through GlobalProperties.CurrentTable, so the same dialog behaves differently depending on which
' table had focus. Option Compare Text makes every string "=" comparison in this module, including
' those table-name tests, case-insensitive. The filter form loads its conditions in AfterLoad and
' saves them only in BeforeClose.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode
    Sub Click_51bd5e55(e As Foxtable.ControlEventArgs)
        ' The textbox value is written into the current row's column whose name is held in
        ' Vars("xxnrbt"), so that variable must name an existing column before this dialog is
        ' confirmed.
        If GlobalProperties.CurrentTable.Name = "绩效录入与审查_绩效录入与审查Table1" Then
            GlobalProperties.Vars.Var("xxnr") = e.Form.Controls("textbox1").value
            GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Current.item(GlobalProperties.Vars.Var("xxnrbt")) = GlobalProperties.Vars.Var("xxnr")
            e.Form.Close()
        ElseIf GlobalProperties.CurrentTable.Name = "A卡录入与审查_A卡录入与审查Table1" Then
            GlobalProperties.Vars.Var("xxnr") = e.Form.Controls("textbox1").value
            GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Current.item(GlobalProperties.Vars.Var("xxnrbt")) = GlobalProperties.Vars.Var("xxnr")
            e.Form.Close()
        ElseIf GlobalProperties.CurrentTable.Name = "A卡录入与审查_A卡录入与审查Table2" Then
            e.Form.Close()
        ElseIf GlobalProperties.CurrentTable.Name = "A卡录入_Table1" Then
            e.Form.Close()
        ElseIf GlobalProperties.CurrentTable.Name = "考勤管理_考勤管理Table1" Then
            Dim table As Foxtable.Table = GlobalProperties.Tables("考勤管理_考勤管理Table1")
            ' ColSel is the index of the selected column; its name is passed through 数值转换4 below
            ' to form the day part of the saved date.
            Dim col As Foxtable.Col = table.Cols(table.ColSel) '获取选中列
            ' An empty Table3 gets a new row filled with employee number, date, name and note;
            ' otherwise only the note on Table3's current row is overwritten.
            If GlobalProperties.Tables("考勤管理_考勤管理Table3").Rows.Count = 0 Then
                GlobalProperties.Tables("考勤管理_考勤管理Table3").AddNew
                GlobalProperties.Tables("考勤管理_考勤管理Table3").Current.item("工号") = GlobalProperties.Tables("考勤管理_考勤管理Table1").Current.item("工号") '保存工号
                ' The date string is the year combo value, "-", the converted month combo value,
                ' "-", and the converted column name, so all three parts come from the ERP form's
                ' current selection.
                GlobalProperties.Tables("考勤管理_考勤管理Table3").Current.item("时间") = GlobalProperties.Forms("ERP界面").Controls("考勤管理ComboBox1").value & "-" & GlobalProperties.Functions.Execute("数值转换2",GlobalProperties.Forms("ERP界面").Controls("考勤管理ComboBox2").value) & "-" & GlobalProperties.Functions.Execute("数值转换4",col.Name) '保存时间
                GlobalProperties.Tables("考勤管理_考勤管理Table3").Current.item("情况备注") = e.Form.Controls("textbox1").value '保存情况备注
                GlobalProperties.Tables("考勤管理_考勤管理Table3").Current.item("姓名") = GlobalProperties.Tables("考勤管理_考勤管理Table1").Current.item("人员")
            Else
                GlobalProperties.Tables("考勤管理_考勤管理Table3").Current.item("情况备注") = e.Form.Controls("textbox1").value '保存情况备注
            End If
            e.Form.Close()
        End If
    End Sub

    Sub ValueChanged_53454b0c(e As Foxtable.ControlEventArgs)
        ' Rejects an end date earlier than the value in A卡录入与审查datetimepicker9 and clears the
        ' entry.
        If Not e.Sender.value Is Nothing And e.Sender.value < GlobalProperties.Forms("ERP界面").Controls("A卡录入与审查datetimepicker9").value Then
            MessageBox.Show("结束日期不可小于开始日期")
            e.Sender.Value = ""
        End If
    End Sub

    Sub TextChanged_55067e2d(e As Foxtable.ControlEventArgs)
        ' Any text edit enables Button1, so saving is only offered once something has changed.
        e.Form.Controls("Button1").Enabled = True
    End Sub

    Sub Click_570a5f63(e As Foxtable.ControlEventArgs)
        Dim result As DialogResult = MessageBox.Show("确认是否真的要删除?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result = DialogResult.Yes Then
            ' DeleteFor takes the grid's current Filter, so every row the grid shows is removed
            ' and saved before the card row itself is deleted.
            GlobalProperties.DataTables("A卡录入_table1").DeleteFor(GlobalProperties.Tables("A卡录入_table1").Filter)
            GlobalProperties.DataTables("A卡录入_table1").Save
            '上面这部分代码是删除table1的数据
            GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Current.Delete
            GlobalProperties.DataTables("A卡录入与审查_A卡录入与审查table2").Save
            '上面这部分代码是删除table2的数据
        End If
    End Sub

    Sub NodeMouseClick_591d4396(e As Foxtable.TreeViewEventArgs)
        ' The chosen address is written into the current card row of table2.
        Dim card As Foxtable.Row = GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Current
        Dim cmd As New SQLCommand
        cmd.ConnectionName = "华泰内控系统-ERP"
        ' Distinct province/city/district triples are reloaded on every node click.
        cmd.CommandText = "SELECT DISTINCT 省市,县市,区域 From {编码}"
        Dim codes As Foxtable.DataTable = cmd.ExecuteReader
        '上面这部分代码是主要是将条件从{编码}里全部查找出来赋值到codes里面

        If e.Node.Level = 1 Then
            Dim fullpath() As String
            fullpath = e.node.FullPath.Split("\")
            Dim region As Foxtable.DataRow = codes.Find("省市 = '" & fullpath(0) & "' and 县市 = '" & fullpath(1) & "'")
            If Not region Is Nothing Then
                ' If no code row matches, the address is left unchanged but the form still closes.
                card("联系地址") = region("省市") & region("县市")
            End If
            e.Form.Close()
        End If
        '上面这部分是地址第二级
        If e.Node.Level = 2 Then
            Dim fullpath() As String
            fullpath = e.node.FullPath.Split("\")
            Dim region As Foxtable.DataRow = codes.Find("省市 = '" & fullpath(0) & "' and 县市 = '" & fullpath(1) & "' and 区域 = '" & fullpath(2) & "'")
            If Not region Is Nothing Then
                card("联系地址") = region("省市") & region("县市") & region("区域")
            End If
            e.Form.Close()
        End If
        '上面这部分是地址第三级
    End Sub

    Sub Click_59de36b2(e As Foxtable.ControlEventArgs)
        ' Shows unreviewed records whose check date is earlier than the server time; the # marks
        ' wrap the time as a date literal in the filter expression.
        GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Filter = "审核状态 = false and [检查日期] < #" & GlobalProperties.Functions.Execute("服务器时间") & "#"
    End Sub

    Sub AfterLoad_5a03279d(e As Foxtable.FormEventArgs)
        ' The current table name is stored under config key "bm" and read back, so bm holds the
        ' table the filter form was opened from.
        ProjectConfig.SaveConfigValue("bm", GlobalProperties.CurrentTable.Name) '输入表名称
        Dim bm As String = ProjectConfig.GetConfigValue("bm") '根据名称查找配置文件中表名对应的值，并赋值到bm。
        ' Loads all saved filter conditions from {高级筛选} into the form's condition grid.
        GlobalProperties.Tables(e.Form.Name & "_Table1").Fill("Select * From {高级筛选}", "华泰内控系统-ERP")


        With GlobalProperties.Tables(e.Form.Name & "_Table1")
            ' Only the TextAlign line depends on col; every other setting is reapplied with the
            ' same result on each pass.
            For Each col As Foxtable.Col In GlobalProperties.Tables(e.Form.Name & "_Table1").Cols
                .EnterKeyActionDown = True
                .AutoAddNew = True
                .AutoSizeCols(2)
                .AutoSizeRows(2)
                .DataTable.SysStyles("EmptyArea").BackColor = Color.Gray
                .AllowEdit = True
                .Grid.ExtendLastCol = True
                ' Selects the last condition row.
                .Position = .Rows.Count - 1
                .Cols("逻辑").ComboList = "And|Or"
                .Cols("比较").ComboList = "=|<>|>=|<=|>|<|Like"
                .Cols("公式").Visible = False
                .Cols("工号").Visible = False
                .Cols("表名").Visible = False
                .Cols(col.Name).TextAlign = TextAlignEnum.Center

                .UseVisualStyle = False
            Next
        End With
        ' An empty grid gets a starter row with "=" and the current user's employee number and
        ' table name, tying conditions to that user and table.
        If GlobalProperties.Tables(e.Form.Name & "_Table1").Rows.Count = 0 Then
            With GlobalProperties.Tables(e.Form.Name & "_Table1").AddNew
                .Item("比较") = "="
                .Item("工号") = GlobalProperties.Functions.Execute("登录用户人事信息")("工号")
                .Item("表名") = bm  '将变量的值赋到新列表的表名列上
            End With
        End If

        Dim cmd As New SQLCommand
        cmd.ConnectionName = "华泰内控系统-ERP"
        cmd.CommandText = "SELECT DISTINCT 保存设置,工号,表名 From {保存设置}"
        Dim dt As Foxtable.DataTable = cmd.ExecuteReader
        Dim Tree1 As Foxtable.WinForm.TreeView = e.Form.Controls("TreeView1")
        ' The tree lists only saved settings that belong to the current user and the current
        ' table.
        Tree1.BuildTree(dt, "保存设置", "工号 = '" & GlobalProperties.Functions.Execute("登录用户人事信息")("工号") & "' And 表名 = '" & bm & "'")

        Dim str As String
        ' Builds the options for 查询项目: columns A and B give "|A|B", and Trim removes the leading
        ' "|" to leave "A|B".
        For Each col As Foxtable.Col In GlobalProperties.CurrentTable.Cols
            str = str & "|" & col.Name
        Next
        GlobalProperties.Tables(e.Form.Name & "_Table1").Cols("查询项目").ComboList = str.Trim("|")
    End Sub

    Sub BeforeClose_5a03279d(e As Foxtable.FormEventArgs)
        ' Condition edits exist only in memory until the form closes.
        GlobalProperties.DataTables(e.Form.Name & "_Table1").Save()
    End Sub

    Sub TextChanged_5a6c3a76(e As Foxtable.ControlEventArgs)
        e.Form.Controls("Button1").Enabled = True
    End Sub

    Sub Click_5a837f40(e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub

    Sub Click_5ad3bd47(e As Foxtable.ControlEventArgs)
        With GlobalProperties.Tables(e.Form.Name & "_Table1")
            If Not .Current Is Nothing Then
                ' When the first condition is deleted, the second one becomes first; its 逻辑 is
                ' cleared because the first condition has no preceding And/Or. For example, rows
                ' ("", X) and ("And", Y) leave ("", Y).
                If .Current.Index = 0 And .Rows.Count > 1 Then
                    .Rows(1).Item("逻辑") = ""
                End If
                .Current.Delete()
            End If
        End With
    End Sub

    Sub TextChanged_5b91b35d(e As Foxtable.ControlEventArgs)
        ' Editing enables Button07 on the separate 绩效考核录入 form.
        GlobalProperties.Forms("绩效考核录入").Controls("Button07").Enabled = True
    End Sub

    Sub Enter_5bf2ad74(e As Foxtable.ControlEventArgs)
        ' The department list is rebuilt from 考核项目定义 each time the control receives focus, so it
        ' reflects the latest data.
        e.Sender.ComboList = GlobalProperties.DataTables("考核项目定义_考核项目定义table1").GetComboListString("部门")
    End Sub

    Sub Click_5e5973d4(e As Foxtable.ControlEventArgs)
        With GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2")
            ' Moves to the last card only when the current row has no unsaved edits; otherwise the
            ' user is asked to save or undo first.
            If .Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
                .Position = .Rows.Count - 1
            Else
                MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
            End If
        End With
    End Sub

    Sub CheckedChanged_5e94d8ca(e As Foxtable.ControlEventArgs)
        ' Checking this box unchecks CheckBox1 and CheckBox4 and shows only Table2, like a radio
        ' button. Unchecking it changes nothing.
        If e.Sender.checked = True Then
            e.Form.Controls("CheckBox1").checked = False
            e.Form.Controls("CheckBox4").checked = False

            e.Form.Controls("Table2").visible = True
            e.Form.Controls("Table1").visible = False
            e.Form.Controls("Table3").visible = False
        End If
    End Sub

End Module
