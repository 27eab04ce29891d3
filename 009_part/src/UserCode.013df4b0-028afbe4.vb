Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' Inserts a new user row into 人事档案 from the form's name, group and password fields. Name and
    ''' group are required, but the password may be left blank.
    ''' </summary>
    Sub Click_013df4b0(ByVal e As Foxtable.ControlEventArgs)
        Dim UserName As String = e.Form.Controls("UserName").Value
        Dim UserGroup As String = e.Form.Controls("UserGroup").Value
        Dim PassWord As String = e.Form.Controls("PassWord").Value
        Dim Sql As New Foxtable.SQLCommand
        Sql.ConnectionName = "华泰内控系统-ERP"

        If UserName = "" OrElse UserGroup = "" Then
            MessageBox.Show("请输入用户名和用户分组!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Every value has its single quotes doubled, so a name like O'Neil stays inside its SQL
        ' string literal.
        Sql.CommandText = "Insert Into {人事档案} ([姓名],[岗位],[系统密码]) Values ('"
        Sql.CommandText = Sql.CommandText + Replace(UserName, "'", "''") + "','" + Replace(UserGroup, "'", "''") + "','" + Replace(PassWord, "'", "''") + "')"
        ' ExecuteNonQuery returns the number of rows written. Only exactly one row counts as
        ' success; any other count shows the failure message and leaves this form open.
        If Sql.ExecuteNonQuery = 1 Then '如果成功写入数据库
            With Forms("用户管理")
                ' When the user-management form is open, the new name is appended to its list and
                ' selected at index Count - 1, so it shows without a reload. For example, with 5
                ' names the new one lands at index 5.
                If .Opened Then
                    Dim ListBox1 = .Controls("ListBox1")
                    ListBox1.Items.Add(UserName)
                    ListBox1.SelectedIndex = ListBox1.Items.Count - 1
                End If
            End With
            e.Form.Close()
        Else
            MessageBox.Show("增加用户失败, 可能存在同名用户!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Sub Click_016cdd95(ByVal e As Foxtable.ControlEventArgs)
        ' The grid filter is parked in Vars before Load and written back afterwards, so the
        ' refresh keeps the rows the user had narrowed to.
        Vars.Var("Filter") = GlobalProperties.Tables("车辆出入库_车辆出入库table1").Filter
        DataTables("车辆出入库_车辆出入库table1").Load()
        GlobalProperties.Tables("车辆出入库_车辆出入库table1").Filter = Vars.Var("Filter")
    End Sub

    Sub MouseEnter_016cdd95(ByVal e As Foxtable.ControlEventArgs)
        e.Sender.ToolTip = "刷新"
    End Sub

    Sub AfterLoad_0210864e(ByVal e As Foxtable.FormEventArgs)
        Dim bm As String = ProjectConfig.GetConfigValue("bm", "")

        ' The 视图 table is built before Fill, so the Fill and the combo list below have a table to
        ' work on.
        Dim builder As New DataTableBuilder("视图")
        builder.Build()
        ' Only the views stored for the logged-in user's 工号 and the configured bm table name are
        ' loaded. Appending an empty string turns a null 工号 into text before Replace.
        GlobalProperties.DataTables("视图").Fill("Select * From {视图} where 工号 = '" & Replace(Functions.Execute("登录用户人事信息")("工号") & "", "'", "''") & "' And 表名 = '" & Replace(bm, "'", "''") & "'", "华泰内控系统-ERP", False)

        e.Form.Controls("listbox1").Combolist = GlobalProperties.DataTables("视图").GetComboListString("视图名", "", "")

        Dim listbox1 As WinForm.ListBox = e.Form.Controls("ListBox1")
        ' The first view is selected only when the list has items, since index 0 does not exist on
        ' an empty list.
        If listbox1.Items.Count > 0 Then
            e.Form.Controls("listbox1").SelectedIndex = 0
        End If
    End Sub

    Sub Click_028afbe4(ByVal e As Foxtable.ControlEventArgs)
        Dim RequiredFields As String = "检查日期|检查人员|责任人|考核序号|考核内容|检查结果|应审核者"
        ' The first empty required field of the current row is named, and nothing is saved or
        ' recounted.
        For Each field As String In RequiredFields.Split("|")
            If GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Current.IsNull(field) = True Then
                MessageBox.Show("【" & field & "】未填写,无法保存!")
                Exit Sub
            End If
        Next
        ' Only while the review form is open are the two pending counts (审核状态 = 0) split at the
        ' server time, the current row saved and the button disabled.
        If GlobalProperties.Forms("绩效录入与审查").Opened = True Then
            Dim TodayLabel As WinForm.Label = GlobalProperties.Forms("ERP界面").Controls("绩效录入与审查Label40")
            Dim EarlierLabel As WinForm.Label = GlobalProperties.Forms("ERP界面").Controls("绩效录入与审查Label41")
            TodayLabel.Text = GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Compute("count(审核状态)", _
                                                                                               "审核状态 = 0 and [录入时间] >= #" & Functions.Execute("服务器时间") & "#")
            EarlierLabel.Text = GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Compute("count(审核状态)", _
                                                                                               "审核状态 = 0 and [录入时间] < #" & Functions.Execute("服务器时间") & "#")
            GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Current.Save()
            e.Sender.Enabled = False
        End If
        ' These labels are recomputed whether or not the review form is open.
        Dim Label40 As WinForm.Label = GlobalProperties.Forms("ERP界面").Controls("绩效录入与审查Label40")
        Dim Label41 As WinForm.Label = GlobalProperties.Forms("ERP界面").Controls("绩效录入与审查Label41")
        Dim LabelA As WinForm.Label = GlobalProperties.Forms("ERP界面").Controls("绩效录入与审查LabelA")
        Dim Label50 As WinForm.Label = GlobalProperties.Forms("ERP界面").Controls("绩效录入与审查Label50")
        Dim Label51 As WinForm.Label = GlobalProperties.Forms("ERP界面").Controls("绩效录入与审查Label51")

        Dim wk As Integer
        Dim KsWeekDate As Date
        Dim JsweekDate As Date
        Dim KsMonthDate As Date
        Dim JsMonthDate As Date
        ' DayOfWeek is 0 for Sunday, so the week runs Monday to Sunday. On a Wednesday (wk = 3)
        ' the start is 2 days back and the end 4 days ahead; on a Sunday (wk = 0) the start is 6
        ' days back and the end is today. Both bounds keep the server's time of day.
        wk = Functions.Execute("服务器时间").DayOfWeek
        KsWeekDate = IIf(wk = 0, Functions.Execute("服务器时间").Adddays(wk - 6), Functions.Execute("服务器时间").Adddays(1 - wk))
        JsweekDate = IIf(wk = 0, Functions.Execute("服务器时间").Adddays(wk), Functions.Execute("服务器时间").Adddays(7 - wk))
        ' The month bounds are midnight on the 1st and midnight on the last day; for April that is
        ' April 1 and April 30.
        KsMonthDate = New Date(Functions.Execute("服务器时间").Year, Functions.Execute("服务器时间").month, 1)
        JsMonthDate = New Date(Functions.Execute("服务器时间").Year, Functions.Execute("服务器时间").month, Date.DaysInMonth(Functions.Execute("服务器时间").Year, Functions.Execute("服务器时间").Month))
        Label40.Text = GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Compute("count(审核状态)", _
                                                                                           "审核状态 = 0 and [录入时间] >= #" & Functions.Execute("服务器时间") & "#")
        Label41.Text = GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Compute("count(审核状态)", _
                                                                                           "审核状态 = 0 and [录入时间] < #" & Functions.Execute("服务器时间") & "#")
        ' This counts only rows whose 审核时间 equals the server time exactly.
        LabelA.Text = GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Compute("count(审核状态)", _
                                                                                             "[审核时间] = #" & Functions.Execute("服务器时间") & "#")
        ' The filter bounds are exclusive, so each end is moved out by one day.
        Label50.Text = GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Compute("count(审核状态)", _
                                                                                               "[审核时间] > #" & KsWeekDate.AddDays(-1) & "# And [审核时间] < #" & JsweekDate.AddDays(1) & "#")
        Label51.Text = GlobalProperties.Tables("绩效录入与审查_绩效录入与审查table1").Compute("count(审核状态)", _
                                                             "[审核时间] > #" & KsMonthDate.AddDays(-1) & "# And [审核时间] < #" & JsMonthDate.AddDays(1) & "#")
    End Sub

End Module
