Imports Xunit

' Performance checks (J17–J19): the entry form, the review list and the assessment items.
Public Class PerformanceTests
    ''' <summary>
    ''' Seeds GH2 in 销售部 as 销售顾问. It also adds two items: K1 for 全部门 at -3 with -2 joint, and K2 for
    ''' 售后部 销售顾问 at -5. A check dated today is left unreviewed, a check from 2020-05-01 is already
    ''' reviewed, and GH3 is added with no department. The actions then run as the given user.
    ''' </summary>
    Private Shared Function Checks(user As String, ParamArray actions As String()) As String
        Harness.Run("管理员",
            "sql INSERT INTO 人事档案 (工号, 姓名, 部门, 岗位) VALUES ('GH2', '张三', '销售部', '销售顾问')",
            "sql INSERT INTO 考核项目 (序号, 考核分类, 大类, 部门, 岗位, 考核项, 考核内容, 分值, 连带责任, 详细规定) VALUES ('K1', '纪律', '考勤', '销售部', '全部门', '迟到', '迟到', -3, -2, '迟到扣分'), ('K2', '服务', '接待', '售后部', '销售顾问', '接待', '未接待', -5, 0, '未及时接待')",
            "sql INSERT INTO 绩效考核 (检查日期, 检查人员, 责任人, 部门, 岗位, 考核序号, 考核内容, 检查结果, 应审核者, 录入时间) VALUES (date('now','localtime'), '管理员', '张三', '销售部', '销售顾问', 'K1', '迟到', '迟到5分钟', '管理员', date('now','localtime'))",
            "sql INSERT INTO 绩效考核 (检查日期, 检查人员, 责任人, 部门, 岗位, 考核序号, 考核内容, 检查结果, 应审核者, 审核状态, 审核时间, 录入时间) VALUES ('2020-05-01', '管理员', '张三', '销售部', '销售顾问', 'K1', '迟到', '迟到', '管理员', 1, '2020-05-02', '2020-05-01')",
            "sql INSERT INTO 人事档案 (工号, 姓名) VALUES ('GH3', '访客')")
        Return Harness.Again(user, actions)
    End Function

    <Fact>
    Public Sub CheckIsEnteredWithRequiredFieldsAndSaved()
        ' The first save lacks 检查结果 and is refused. dropbox5 opens 详细内容 to fill it in, and the
        ' second save goes through.
        Dim out = Checks("管理员", "dblclick 绩效录入与审查_绩效录入与审查table1 1 责任人",
            "click 绩效考核录入.button04", "set 绩效考核录入.datetimepicker1 2026-12-01", "set 绩效考核录入.combobox7 管理员",
            "set 绩效考核录入.textbox8 张三", "set 绩效考核录入.combobox02 未接待", "set 绩效考核录入.combobox11 管理员",
            "click 绩效考核录入.button07", "click 绩效考核录入.dropbox5", "set 详细内容.textbox1 未接待客户", "click 详细内容.Button1",
            "click 绩效考核录入.button07", "sql SELECT 部门, 考核序号, 奖罚, 检查结果 FROM 绩效考核 WHERE 考核序号 = 'K2'", "click ERP界面.绩效录入与审查往日未审核")
        Assert.Contains("MESSAGE: 【检查结果】未填写,无法保存!", out)
        Assert.Contains("FORM: 详细内容 opened (检查结果)", out)
        ' 部门 comes from the staff record (销售部), not from K2's 售后部. 奖罚 takes K2's 分值 of -5.
        Assert.Contains("销售部 | K2 | -5 | 未接待客户", out)
        ' After the 往日未审核 filter, Label40 must read 2 and the list must hold the new K2 check
        ' alone.
        Assert.Equal("2", CType(Foxtable.Forms("ERP界面").Controls("绩效录入与审查Label40"), Foxtable.WinForm.Control).Text)
        Assert.Equal("K2", Foxtable.Tables("绩效录入与审查_绩效录入与审查table1").Rows.Single()("考核序号"))
    End Sub

    <Fact>
    Public Sub ApprovedCheckIsLockedUntilReopened()
        ' Row 2 opens the reviewed check, and button11 reopens it.
        Dim out = Checks("管理员", "dblclick 绩效录入与审查_绩效录入与审查table1 2 责任人",
            "get 绩效考核录入.textbox8", "get 绩效考核录入.button11", "click 绩效考核录入.button11",
            "get 绩效考核录入.textbox8", "sql SELECT 审核状态, 审核时间 FROM 绩效考核 WHERE 考核序号 = 'K1' ORDER BY 检查日期")
        ' While reviewed, the 责任人 box is disabled and button11 offers 重新审核. After the click, the
        ' box is enabled.
        Assert.Contains("textbox8 = 张三 | text=张三 | enabled=False", out)
        Assert.Contains("button11 = 重新审核 | text=重新审核 | enabled=True", out)
        Assert.Contains("textbox8 = 张三 | text=张三 | enabled=True", out)
        ' Ordered by date, the 2020 check comes first: its status is now False and its review time
        ' is empty.
        Assert.Contains("审核时间" & vbLf & "False | " & vbLf, out.Replace(vbCr, ""))
        ' 访客 has no department or post. Its edits are reported READONLY, add is disabled, the
        ' detail form opens read-only, and the photo viewer accepts no file.
        out = Harness.Again("访客", "dblclick 绩效录入与审查_绩效录入与审查table1 1 责任人", "get 绩效考核录入.button04", "click 绩效考核录入.dropbox5",
            "set 绩效考核录入.textbox8 李四", "set 绩效考核录入.dropbox5 改写", "answer OK " & IO.Path.GetTempFileName(), "click 绩效考核录入.PictureViewer1")
        Assert.Contains("button04 = 添加 | text=添加 | enabled=False", out)
        Assert.Contains("READONLY: 绩效考核录入.textbox8", out)
        Assert.Contains("READONLY: 绩效考核录入.dropbox5", out)
        Assert.Contains("FORM: 详细内容readonly opened (检查结果)", out)
        Assert.Contains("NO ADD: 绩效考核录入.PictureViewer1", out)
        Assert.DoesNotContain("ATTACHED", out)
        ' The form stays open while the cursor moves between the reviewed row 2 and the unreviewed
        ' row 1. Read-only follows the current row: dropbox3 set on row 2 is refused, while
        ' dropbox4 and dropbox5 set on row 1 are accepted.
        out = Checks("管理员", "dblclick 绩效录入与审查_绩效录入与审查table1 2 责任人", "go 绩效录入与审查_绩效录入与审查table1 1",
            "go 绩效录入与审查_绩效录入与审查table1 2", "set 绩效考核录入.dropbox3 改写", "go 绩效录入与审查_绩效录入与审查table1 1",
            "set 绩效考核录入.dropbox4 改写", "set 绩效考核录入.dropbox5 改写", "click ERP界面.绩效录入与审查往日未审核", "click 绩效考核录入.button04")
        Assert.Contains("READONLY: 绩效考核录入.dropbox3", out)
        Assert.DoesNotContain("READONLY: 绩效考核录入.dropbox4", out)
        Assert.DoesNotContain("READONLY: 绩效考核录入.dropbox5", out)
        Assert.DoesNotContain("ERROR", out)
    End Sub

    <Fact>
    Public Sub EmptyListEntryFollowsRightsAndTakesTheFirstCheck()
        ' Runs directly as 访客 with only one item seeded, so the check list starts empty.
        Dim out = Harness.Run("访客", "sql INSERT INTO 考核项目 (序号, 岗位, 考核内容, 分值, 连带责任) VALUES ('K1', '全部门', '迟到', -3, 0)",
            "dblclick 绩效录入与审查_绩效录入与审查table1 1 责任人", "click 绩效考核录入.button04")
        Assert.Contains("DISABLED: 绩效考核录入.button04", out)
        ' The admin can add the first check into the empty list; the last output line is that new
        ' row.
        out = Harness.Again("管理员", "dblclick 绩效录入与审查_绩效录入与审查table1 1 责任人", "click 绩效考核录入.button04",
            "set 绩效考核录入.datetimepicker1 2026-12-01", "set 绩效考核录入.combobox7 管理员", "set 绩效考核录入.textbox8 管理员",
            "set 绩效考核录入.combobox02 迟到", "set 绩效考核录入.combobox11 管理员", "set 绩效考核录入.dropbox5 迟到5分钟",
            "click 绩效考核录入.button07", "sql SELECT 考核序号, 检查结果 FROM 绩效考核")
        Assert.DoesNotContain("ERROR", out)
        Assert.EndsWith("K1 | 迟到5分钟" & vbLf, out.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub PhotoNeedsDepartmentPostAndDate()
        Dim photo = IO.Path.GetTempFileName()
        ' Attaching a photo before 部门 and 检查日期 are filled gives both messages and attaches
        ' nothing.
        Dim out = Checks("管理员", "dblclick 绩效录入与审查_绩效录入与审查table1 1 责任人", "click 绩效考核录入.button04",
            "answer OK " & photo, "click 绩效考核录入.PictureViewer1")
        Assert.Contains("MESSAGE: 【部门】未填写", out)
        Assert.Contains("MESSAGE: 【检查日期】未填写", out)
        Assert.DoesNotContain("ATTACHED", out)
    End Sub

    <Fact>
    Public Sub ReviewListFilters()
        ' 今日 keeps only the check dated today.
        Dim out = Checks("管理员", "click ERP界面.绩效录入与审查今日")
        Dim t = Foxtable.Tables("绩效录入与审查_绩效录入与审查table1")
        Assert.Equal(1, t.Count)
        ' 往日未审核 finds nothing, because the only older check was seeded as reviewed.
        Foxtable.Shell.Act("click ERP界面.绩效录入与审查往日未审核")
        Assert.Equal(0, t.Count)
        ' 已审核 followed by 查询 yields the 2020-05-01 check.
        Foxtable.Shell.Act("set ERP界面.绩效录入与审查ComboBox3 已审核")
        Foxtable.Shell.Act("click ERP界面.绩效录入与审查查询")
        Assert.Equal("2020-05-01", CDate(t.Rows(0)("检查日期")).ToString("yyyy-MM-dd"))
        ' 全部显示 brings back both seeded checks.
        Foxtable.Shell.Act("node ERP界面.绩效录入与审查TreeView1 全部显示 double")
        Assert.Equal(2, t.Count)
        ' The same date-order refusal and bottom-of-list message as in the lead list.
        out = Harness.Again("管理员", "set ERP界面.绩效录入与审查DateTimePicker3 2026-12-10", "set ERP界面.绩效录入与审查DateTimePicker4 2026-12-01",
            "click ERP界面.绩效录入与审查最后一条", "click ERP界面.绩效录入与审查下一条")
        Assert.Contains("MESSAGE: 结束日期不可小于开始日期", out)
        Assert.Contains("MESSAGE: 已经移动到最底部!", out)
    End Sub

    <Fact>
    Public Sub AssessmentItemsAreFilteredAddedAndDeleted()
        ' The department filter 售后部 leaves K2 first.
        Dim out = Checks("管理员", "set ERP界面.考核项目定义CheckedComboBox10 售后部", "click ERP界面.考核项目定义筛选")
        Dim t = Foxtable.Tables("考核项目定义_考核项目定义table1")
        Assert.Equal("K2", t.Rows(0)("序号"))
        ' K3 is added as row 3 and saved. Two confirmed deletes at row 2 remove two items, so the
        ' query must end with K1 as the only 序号.
        out = Harness.Again("管理员", "click ERP界面.考核项目定义添加", "edit 考核项目定义_考核项目定义table1 3 序号 K3",
            "edit 考核项目定义_考核项目定义table1 3 考核内容 早退", "click ERP界面.考核项目定义保存",
            "go 考核项目定义_考核项目定义table1 2", "answer Yes", "click ERP界面.考核项目定义删除", "answer Yes", "click ERP界面.考核项目定义删除",
            "sql SELECT 序号 FROM 考核项目")
        Assert.EndsWith("序号" & vbLf & "K1" & vbLf, out.Replace(vbCr, ""))
    End Sub
End Class
