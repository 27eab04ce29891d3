Imports Xunit

' Context menus, grid column commands and ribbon buttons (003), as a right-click or the ribbon runs them.
Public Class MenuTests
    <Fact>
    Public Sub LeadMenuFollowsRequestsAndRights()
        ' XQ1 starts with a pending 申请修改 and XQ2 is already at level O. 审核员 is added to the A卡审核
        ' flow only.
        Harness.Run("管理员",
            "sql INSERT INTO 销售意向客户进度管制 (编号, 客户名称, 意向级别, 业务员申请) VALUES ('XQ1', '张三', 'A', '申请修改')",
            "sql INSERT INTO 销售意向客户进度管制 (编号, 客户名称, 意向级别) VALUES ('XQ2', '李四', 'O')",
            "sql INSERT INTO 人事档案 (工号, 姓名) VALUES ('GH2', '审核员')",
            "sql UPDATE 授权 SET 用户 = '管理员,审核员' WHERE 流程 = 'A卡审核'")
        Dim out = Harness.Again("管理员", "menu A卡录入与审查_A卡录入与审查table2 1 客户名称",
            "menu A卡录入与审查_A卡录入与审查table2 2 客户名称", "pick 申请战胜",
            "menu A卡录入与审查_A卡录入与审查table2 1 客户名称", "pick 申请战胜",
            "sql SELECT 编号, 业务员申请 FROM 销售意向客户进度管制")
        ' XQ1 has a pending request, so the admin's menu for it also holds 批准申请 and 驳回申请.
        Assert.Contains("MENU: cell: 业务员更名, 批准申请, 驳回申请, 申请战胜, 申请战败, 申请修改, 申请删除, 清除申请", out)
        ' XQ2 has no request, so its menu leaves those two items out.
        Assert.Contains("MENU: cell: 业务员更名, 申请战胜, 申请战败, 申请修改, 申请删除, 清除申请", out)
        ' XQ2 at level O refuses a new 申请战胜. XQ1 accepts it, and its 申请修改 is replaced.
        Assert.Contains("MESSAGE: 此客户已战胜,不可再次申请战胜", out)
        Assert.Contains("XQ1 | 申请战胜", out)
        Assert.Contains("XQ2 | " & vbLf, out.Replace(vbCr, ""))
        out = Harness.Again("审核员", "menu A卡录入与审查_A卡录入与审查table2 1 客户名称")
        ' The reviewer sees only the two approval items; the vbLf right after the list shows
        ' nothing else follows.
        Assert.Contains("MENU: cell: 批准申请, 驳回申请" & vbLf, out.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub ColumnMenuSortsMovesHidesAndSizesColumns()
        Harness.Run("管理员", "sql INSERT INTO 人事档案 (工号, 姓名) VALUES ('GH2', '张三')")
        Dim t = Foxtable.Tables("人事档案_人事档案Table1")
        ' 降序 on 工号 puts GH2 ahead of GH1.
        Dim out = Harness.Again("管理员", "menu 人事档案_人事档案Table1 head 工号", "pick 降序")
        t = Foxtable.Tables("人事档案_人事档案Table1")
        Assert.Equal("GH2", t.Rows(0)("工号"))
        ' The picks after 右移 follow without a new menu. answer OK 120 supplies the width that 列宽
        ' asks for.
        Harness.Again("管理员", "menu 人事档案_人事档案Table1 head 工号", "pick 升序", "menu 人事档案_人事档案Table1 head 姓名", "pick 隐藏",
            "menu 人事档案_人事档案Table1 head 工号", "pick 右移", "answer OK 120", "pick 列宽", "pick 冻结")
        t = Foxtable.Tables("人事档案_人事档案Table1")
        Assert.Equal("GH1", t.Rows(0)("工号"))
        Assert.False(t.Cols("姓名").Visible)
        ' 工号 has moved right of 姓名. Freezing at 工号, now the second column, gives Frozen = 2.
        Assert.Equal({"姓名", "工号"}, {t.Cols(0).Name, t.Cols(1).Name})
        Assert.Equal(120, t.Cols("工号").Width)
        Assert.Equal(2, t.Frozen)
        ' Undoing the three steps brings 工号 back to index 0 and Frozen back to 0.
        Foxtable.Shell.Act("pick 取消隐藏") : Foxtable.Shell.Act("pick 左移") : Foxtable.Shell.Act("pick 取消冻结")
        Assert.True(t.Cols("姓名").Visible)
        Assert.Equal("工号", t.Cols(0).Name)
        Assert.Equal(0, t.Frozen)
        ' For the 合 column, the width command reports FIXED.
        Dim out2 = Harness.Again("管理员", "menu 人事档案_人事档案Table1 head 合", "answer OK 120", "pick 列宽")
        Assert.Contains("FIXED: 合", out2)
    End Sub

    <Fact>
    Public Sub RibbonOpensProgramsFormsAndTheStopwatch()
        ' The stopwatch is started, ticked, then clicked again and ticked once more.
        Dim out = Harness.Run("管理员", "ribbon Excel", "ribbon Word", "ribbon 记事本", "ribbon 计算器", "ribbon 日期和时间",
            "ribbon 更改密码", "ribbon 项目更新", "ribbon 秒表", "click 秒表.开始", "tick 秒表", "click 秒表.开始", "tick 秒表")
        For Each p In {"excel.exe", "winword.exe", "Notepad.exe", "calc.exe", "timedate.cpl"}
            Assert.Contains("OPEN: " & p, out)
        Next
        Assert.Contains("FORM: 更改密码 opened", out)
        Assert.Contains("UPDATE: ", out)
        ' The second click on 开始 turns its timer off.
        Assert.Contains("TIMER OFF: 秒表", out)
        ' Button1 must show the elapsed time as 0, a number and three digits, separated by colons.
        Assert.Matches("^0:\d+:\d{3}$", CType(Foxtable.Forms("秒表").Controls("Button1"), Foxtable.WinForm.Control).Text)
    End Sub
End Class
