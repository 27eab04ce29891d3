Imports Xunit

' Sales leads (J20–J22): the list's filters, the card entry form and the requests.
Public Class LeadTests
    ''' <summary>
    ''' Seeds two leads as 管理员, then runs the given actions as the given user through Harness.Again
    ''' and returns that output. XQ1 was made today, is locked, is at level A and has a pending
    ''' 申请战胜. XQ2 is older, at level B and unlocked, and it stores its source as the two parts "报纸 |
    ''' 扬州晚报". The 授权 update adds 顾问 to the A卡录入 flow only.
    ''' </summary>
    Private Shared Function Leads(user As String, ParamArray actions As String()) As String
        Harness.Run("管理员",
            "sql INSERT INTO 销售意向客户进度管制 (编号, 客户名称, 联系号码, 客户来源, 欲购车型, 意向级别, 建档日期, 最后联系日期, 最后一次回访情况, 下次回访日期, 销售顾问, 业务员申请, 客户资料锁定) VALUES ('XQ1', '张三', '111', '展厅', '瑞风', 'A', date('now','localtime'), date('now','localtime'), '初访', '2026-01-05', '王五', '申请战胜', 1), ('XQ2', '李四', '222', '报纸 | 扬州晚报', '和悦', 'B', '2026-01-01', '2026-01-01', '电话', '2026-01-16', '赵六', NULL, 0)",
            "sql INSERT INTO 意向客户历史回访情况 (编号, 意向级别, 最后联系日期, 最后一次回访情况) VALUES ('XQ1', 'H', '2026-12-01', '首次'), ('XQ2', 'B', '2026-01-01', '电话')",
            "sql INSERT INTO 人事档案 (工号, 姓名) VALUES ('GH2', '顾问')",
            "sql UPDATE 授权 SET 用户 = '管理员,顾问' WHERE 流程 = 'A卡录入'")
        Return Harness.Again(user, actions)
    End Function

    ''' <summary>
    ''' Joins the 编号 of the rows table2 now shows, with commas, in display order; an empty view
    ''' gives an empty string.
    ''' </summary>
    Private Shared Function Shown() As String
        Return String.Join(",", Foxtable.Tables("A卡录入与审查_A卡录入与审查table2").Rows.Select(Function(r) CStr(r("编号"))))
    End Function

    <Fact>
    Public Sub ListFiltersByLevelDateRequestAndConsultant()
        Dim out = Leads("管理员", "go A卡录入与审查_A卡录入与审查table2 2", "click ERP界面.A卡录入与审查战胜", "show A卡录入与审查_A卡录入与审查Table1",
            "click ERP界面.A卡录入与审查B级", "click ERP界面.A卡录入与审查打开", "get A卡录入.textbox2", "close A卡录入")
        Assert.Contains("(0 rows, filter False)", out)
        ' The card was opened on row 2 after the B级 filter, so it shows XQ2's seeded number.
        Assert.Contains("textbox2 = 222 |", out)
        Assert.Equal("XQ2", Shown())
        ' Each button must leave exactly these leads. 今日新增 keeps only XQ1, the lead made today.
        ' 战胜审查 keeps only XQ1, the one with a pending 申请战胜. 逾期回访 and 全部显示 keep both.
        For Each c In {("今日新增", "XQ1"), ("逾期回访", "XQ1,XQ2"), ("战胜审查", "XQ1"), ("全部显示", "XQ1,XQ2")}
            Foxtable.Shell.Act("click ERP界面.A卡录入与审查" & c.Item1)
            Assert.Equal(c.Item2, Shown())
        Next
        ' The consultant filter matches the 销售顾问 value seeded on XQ2 alone.
        Foxtable.Shell.Act("set ERP界面.A卡录入与审查CheckedComboBox3 赵六")
        Foxtable.Shell.Act("click ERP界面.A卡录入与审查查询")
        Assert.Equal("XQ2", Shown())
        ' The 有效客户 node under 意向级别 takes both seeded levels, A and B.
        Foxtable.Shell.Act("node ERP界面.A卡录入与审查TreeView1 意向级别\有效客户 double")
        Assert.Equal("XQ1,XQ2", Shown())
        ' A start date later than the end date is refused. 下一条 pressed after 最后一条 reports the
        ' bottom of the list.
        out = Harness.Again("管理员", "set ERP界面.A卡录入与审查DateTimePicker9 2026-12-10", "set ERP界面.A卡录入与审查DateTimePicker10 2026-12-01",
            "click ERP界面.A卡录入与审查最后一条", "click ERP界面.A卡录入与审查下一条")
        Assert.Contains("MESSAGE: 结束日期不可小于开始日期", out)
        Assert.Contains("MESSAGE: 已经移动到最底部!", out)
        ' The show output writes a pending request in braces after the row's value.
        Assert.Contains("XQ1{申请战胜}", Harness.Again("管理员", "show A卡录入与审查_A卡录入与审查table2"))
    End Sub

    <Fact>
    Public Sub CardIsFilledByPickersSavedAndLocked()
        ' Region and source are picked from tree nodes on picker forms. Setting level H and
        ' clicking button2 saves and locks XQ2.
        Dim out = Leads("管理员", "go A卡录入与审查_A卡录入与审查table2 2", "click ERP界面.A卡录入与审查打开",
            "click A卡录入.Dropbox4", "node 地区选择.TreeView1 江苏省\扬州市\邗江区 click",
            "click A卡录入.Dropbox3", "node 客户来源选择.TreeView1 展厅\来店 click",
            "set A卡录入.combobox1 H", "click A卡录入.button2",
            "sql SELECT 联系地址, 客户来源, 意向级别, 下次回访日期, 客户资料锁定 FROM 销售意向客户进度管制 WHERE 编号 = 'XQ2'",
            "sql SELECT count(*) FROM 意向客户历史回访情况 WHERE 编号 = 'XQ2' AND 意向级别 = 'H'", "get A卡录入.button2", "get A卡录入.button7")
        ' The three region nodes join into one address. The source path 展厅\来店 is stored as "展厅 |
        ' 来店", the same two-part form as XQ2's seed, so five columns print as six values.
        ' 2026-01-04 is three days after XQ2's seeded 最后联系日期 of 2026-01-01.
        Assert.Contains("江苏省扬州市邗江区 | 展厅 | 来店 | H | 2026-01-04 | True", out)
        ' The save adds exactly one history row carrying the new level H.
        Assert.Contains("count(*)" & vbLf & "1", out.Replace(vbCr, ""))
        Assert.Contains("button2 = 保存并锁定 | text=保存并锁定 | enabled=False", out)
        Assert.Contains("button7 = 删除 | text=删除 | enabled=False", out)
        ' XQ1 was seeded locked, so its phone box is disabled. After an edit, closing with button3
        ' asks whether to discard. Answering Yes leaves 区域区分 empty: the header is followed by a
        ' blank line.
        out = Harness.Again("管理员", "go A卡录入与审查_A卡录入与审查table2 1", "click ERP界面.A卡录入与审查打开", "get A卡录入.textbox2",
            "set A卡录入.textbox02 本区", "answer Yes", "click A卡录入.button3", "sql SELECT 区域区分 FROM 销售意向客户进度管制 WHERE 编号 = 'XQ1'")
        Assert.Contains("textbox2 = 111 | text=111 | enabled=False", out)
        Assert.Contains("MESSAGE: 没有保存,是否放弃保存?", out)
        Assert.Contains("区域区分" & vbLf & vbLf, out.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub RequestsAreApprovedRejectedAndOnlyByReviewers()
        ' On XQ1, button11 approves its pending win request and button02 then rejects it.
        Dim out = Leads("管理员", "go A卡录入与审查_A卡录入与审查table2 1", "click ERP界面.A卡录入与审查打开", "click A卡录入.button11",
            "sql SELECT 意向级别, 业务员申请 FROM 销售意向客户进度管制 WHERE 编号 = 'XQ1'", "click A卡录入.button02",
            "sql SELECT 意向级别, 业务员申请 FROM 销售意向客户进度管制 WHERE 编号 = 'XQ1'")
        ' Approval sets level O. The rejection puts the level back to A and records which kind of
        ' request was rejected.
        Assert.Contains("O | 批准战胜", out)
        Assert.Contains("A | 驳回 战胜申请", out)
        ' A 申请修改 request is raised, approved, then rejected from the grid menu. It is then
        ' approved again and rejected from the card's button02.
        out = Harness.Again("管理员", "menu A卡录入与审查_A卡录入与审查table2 1 客户名称", "pick 申请修改", "menu A卡录入与审查_A卡录入与审查table2 1 客户名称", "pick 批准申请",
            "menu A卡录入与审查_A卡录入与审查table2 1 客户名称", "pick 驳回申请", "sql SELECT 业务员申请, 客户资料锁定 FROM 销售意向客户进度管制 WHERE 编号 = 'XQ1'",
            "menu A卡录入与审查_A卡录入与审查table2 1 客户名称", "pick 批准申请", "click ERP界面.A卡录入与审查打开", "click A卡录入.button02",
            "sql SELECT 业务员申请, 客户资料锁定 FROM 销售意向客户进度管制 WHERE 编号 = 'XQ1'")
        ' Counts the rejected-edit line in the output: both rejections must show, and each must
        ' leave the lead locked (True).
        Assert.Equal(2, out.Split({"驳回 修改申请 | True"}, StringSplitOptions.None).Length - 1)
        ' 顾问 was added only to the A卡录入 flow, so the approve button stays disabled for that user.
        out = Harness.Again("顾问", "go A卡录入与审查_A卡录入与审查table2 1", "click ERP界面.A卡录入与审查打开", "get A卡录入.button11")
        Assert.Contains("button11 = 批准 | text=批准 | enabled=False", out)
    End Sub

    <Fact>
    Public Sub RangeIsReassignedAndOnlyAnApprovedLeadDeletedWithItsHistory()
        ' The consultant is renamed for the range of rows 1-2. A delete request on XQ2 is raised
        ' and approved. Button17 is tried on XQ1, which has no approved delete, and then on XQ2
        ' reached through the B级 filter, confirmed with Yes.
        Dim out = Leads("管理员", "show A卡录入与审查_A卡录入与审查Table1",
            "go A卡录入与审查_A卡录入与审查table2 1-2", "menu A卡录入与审查_A卡录入与审查table2 2 客户名称", "pick 业务员更名",
            "set 业务员改名.combobox1 管理员", "click 业务员改名.Button1",
            "go A卡录入与审查_A卡录入与审查table2 1", "menu A卡录入与审查_A卡录入与审查table2 2 客户名称", "pick 申请删除",
            "menu A卡录入与审查_A卡录入与审查table2 2 客户名称", "pick 批准申请",
            "go A卡录入与审查_A卡录入与审查table2 1", "click ERP界面.A卡录入与审查Button17",
            "click ERP界面.A卡录入与审查B级", "go A卡录入与审查_A卡录入与审查table2 1", "answer Yes", "click ERP界面.A卡录入与审查Button17",
            "sql SELECT 编号, 销售顾问 FROM 销售意向客户进度管制", "sql SELECT 编号 FROM 意向客户历史回访情况")
        ' With row 1 current, Table1 holds one row, filtered to that lead's 编号.
        Assert.Contains("TABLE: A卡录入与审查_A卡录入与审查Table1 (1 rows, filter 编号 = 'XQ1')", out)
        ' On XQ1 the delete button is disabled, so the click does nothing.
        Assert.Contains("DISABLED: ERP界面.A卡录入与审查Button17", out)
        ' Only XQ1 is left, now with 管理员 as consultant, and XQ2's history row was deleted along
        ' with it.
        Assert.Contains("编号 | 销售顾问" & vbLf & "XQ1 | 管理员" & vbLf & "> sql SELECT 编号 FROM 意向客户历史回访情况" & vbLf & "编号" & vbLf & "XQ1" & vbLf, out.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub NewLeadIsNumberedAndTreeReachesSubsources()
        Leads("顾问", "sql UPDATE 销售意向客户进度管制 SET 最后联系日期 = NULL WHERE 编号 = 'XQ1'")
        ' The new lead is added as row 3, after the two seeds, and filled in on the card.
        Dim out = Harness.Again("顾问", "add A卡录入与审查_A卡录入与审查table2", "dblclick A卡录入与审查_A卡录入与审查table2 3 客户名称",
            "click A卡录入.Dropbox3", "node 客户来源选择.TreeView1 展厅\来店 click", "set A卡录入.textbox3 钱七", "set A卡录入.textbox2 444",
            "set A卡录入.combobox2 瑞风", "set A卡录入.combobox1 A", "set A卡录入.datetimepicker2 2026-12-15", "set A卡录入.dropbox1 来电",
            "click A卡录入.button2", "close A卡录入", "show A卡录入与审查_A卡录入与审查Table1",
            "dblclick A卡录入与审查_A卡录入与审查table2 2 客户名称", "set A卡录入.combobox1 H", "click A卡录入.button2",
            "sql SELECT count(*) FROM 意向客户历史回访情况 WHERE 编号 = 'XQ1'")
        ' The new lead takes the next number, XQ3, and Table1 shows its level, next-visit date and
        ' source.
        Assert.Contains("1: XQ3 | A | 2026-12-15 | 来电 |", out)
        ' XQ1 had one seeded history row; saving it again with level H adds the second.
        Assert.Contains("count(*)" & vbLf & "2" & vbLf, out.Replace(vbCr, ""))
        ' The three-level node reaches the part after " | " in XQ2's stored source.
        out = Harness.Again("管理员", "node ERP界面.A卡录入与审查TreeView1 客户来源\报纸\扬州晚报 double")
        Assert.Equal("XQ2", Shown())
        ' Both XQ1 and the new XQ3 have 瑞风 as 欲购车型.
        Foxtable.Shell.Act("node ERP界面.A卡录入与审查TreeView1 欲购车型\瑞风\瑞风 double")
        Assert.Equal("XQ1,XQ3", Shown())
    End Sub
End Class
