Imports Xunit

' The host's runtime as the start joins it: sign-in, the main window, and each part's table events.
Public Class RuntimeTests
    ''' <summary>
    ''' Action text that prints the database's local date in the session output.
    ''' </summary>
    Private Const Today As String = "sql SELECT date('now','localtime')"

    <Fact>
    Public Sub MainWindowFollowsTheSignedInUsersRights()
        ' The admin sees all three tabs. The 授权 update then gives 销售员 rights for the 销售管理
        ' navigation group only.
        Dim admin = Harness.Run("管理员", "get ERP界面.ERP界面TabControl1", "get ERP界面.ERP界面button1",
            "sql INSERT INTO 人事档案 (工号, 姓名) VALUES ('GH2', '销售员')",
            "sql UPDATE 授权 SET 用户 = '管理员,销售员' WHERE 导航分组 = '销售管理'")
        Assert.Contains("= 综合管理, 销售管理, ERP项目管理 |", admin)
        Assert.Contains("ERP界面.ERP界面button1 = 绩效定义 | text=绩效定义 | enabled=True", admin)
        ' As 销售员, the two other tabs are hidden, 绩效定义 is disabled and A卡管理 is enabled.
        Dim sales = Harness.Again("销售员", "get ERP界面.ERP界面TabControl1", "get ERP界面.ERP界面button1", "get ERP界面.ERP界面button4")
        Assert.Contains("= 综合管理(hidden), 销售管理, ERP项目管理(hidden) |", sales)
        Assert.Contains("button1 = 绩效定义 | text=绩效定义 | enabled=False", sales)
        Assert.Contains("button4 = A卡管理 | text=A卡管理 | enabled=True", sales)
    End Sub

    <Fact>
    Public Sub MovingInAGridShowsThePositionInTheStatusBar()
        ' Adding one staff record makes two rows; going to row 1 writes its position and the total
        ' to the status bar.
        Dim out = Harness.Run("管理员", "click ERP界面.人事档案添加", "close 人事档案录入", "go 人事档案_人事档案Table1 1")
        Assert.Contains("STATUS: 第1行,共2行", out)
    End Sub

    <Fact>
    Public Sub TabsTurnBoldAndExitEndsTheSession()
        Harness.Run("管理员")
        Dim tabs = CType(Foxtable.Forms("ERP界面").Controls("ERP界面TabControl2"), Foxtable.WinForm.TabControl)
        ' The bold flag is cleared first, so the assert shows that selecting a tab sets it.
        tabs.SelectedTabBold = False
        Foxtable.Shell.Act("set ERP界面.ERP界面TabControl2 人事调动")
        Assert.True(tabs.SelectedTabBold)
        ' 退出 ends the session: the form closes and the following get is never run, so no "> get"
        ' appears.
        Dim out = Harness.Again("管理员", "click ERP界面.退出", "get ERP界面.ERP界面TabControl2")
        Assert.Contains("EXIT", out)
        Assert.Contains("FORM: ERP界面 closed", out)
        Assert.DoesNotContain("> get", out)
    End Sub

    <Fact>
    Public Sub ServerTimeAndRightsComeFromTheDatabase()
        ' 服务器时间 must match the date the database returns, at midnight. 服务器精确时间 keeps a time of day
        ' but has the same date.
        Dim out = Harness.Run("管理员", Today)
        Dim day = CDate(Foxtable.Functions.Execute("服务器时间"))
        Assert.Contains(day.ToString("yyyy-MM-dd"), out)
        Assert.Equal(TimeSpan.Zero, day.TimeOfDay)
        Assert.Equal(day, CDate(Foxtable.Functions.Execute("服务器精确时间")).Date)
        ' shouquan takes group, module and flow; an unknown flow gives False.
        Assert.True(Foxtable.Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡审核"))
        Assert.False(Foxtable.Functions.Execute("shouquan", "销售管理", "A卡管理", "无此流程"))
        ' The signed-in admin's staff record is GH1.
        Assert.Equal("GH1", Foxtable.Functions.Execute("登录用户人事信息")("工号"))
        ' 访客 holds rights for neither the group nor the module.
        Harness.Again("访客")
        Assert.False(Foxtable.Functions.Execute("shouquan导航分组", "销售管理"))
        Assert.False(Foxtable.Functions.Execute("shouquan功能模块", "A卡管理"))
    End Sub

    <Fact>
    Public Sub ContractDatesGiveTermAndExpiryAndAreChecked()
        ' A contract signed 2020-07-01 and ending 2023-06-30 gives a term of 3 and, being over, an
        ' expiry flag of True. A sign date in 2099 is refused, and the sign date, term and flag
        ' are then cleared.
        Dim out = Harness.Run("管理员", "dblclick 人事档案_人事档案Table1 1 合", "click 劳动合同.button1",
            "edit 劳动合同_Table1 1 劳动合同_签订时间 2020-07-01", "edit 劳动合同_Table1 1 劳动合同_结束时间 2023-06-30",
            "show 劳动合同_Table1", "edit 劳动合同_Table1 1 劳动合同_签订时间 2099-01-01",
            "edit 劳动合同_Table1 1 劳动合同_区域", "show 劳动合同_Table1",
            "sql SELECT count(*) FROM 劳动合同")
        Assert.Contains("1:  | 2020-07-01 | 2023-06-30 | 3 | True", out)
        Assert.Contains("MESSAGE: 合同【签订时间】不可大于【今天】", out)
        Assert.Contains("1:  |  | 2023-06-30 |  | False", out)
        Dim row = Foxtable.Tables("劳动合同_Table1").Current
        ' After 劳动合同_区域 is cleared, 部门 and 工号 are both null.
        Assert.True(row.IsNull("劳动合同_部门") And row.IsNull("劳动合同_工号"))
    End Sub

    <Fact>
    Public Sub StaffIdNumberAndDatesFillTheRecord()
        ' In the ID number 321002199001151234, digits 7-14 give the birth date 1990-01-15, and the
        ' odd 17th digit, 3, gives 男.
        Dim out = Harness.Run("管理员", "dblclick 人事档案_人事档案Table1 1 姓名",
            "set 人事档案录入.textbox2 321002199001151234", "set 人事档案录入.datetimepicker1 2020-03-10",
            "get 人事档案录入.label16", "click 人事档案录入.button8",
            "sql SELECT 出生日期, 性别, 籍贯, 空白单元格 FROM 人事档案 WHERE 工号 = 'GH1'")
        Assert.Contains("1990-01-15 | 男 | 江苏省扬州市广陵区 | 19", out)
        Dim s = Foxtable.Tables("人事档案_人事档案Table1").Current
        ' Age is the current year minus 1990. 工龄 is written as years, months and days.
        Assert.Equal(Date.Today.Year - 1990, CInt(s("年龄")))
        Assert.Matches("^\d+年\d+月\d+天$", CStr(s("工龄")))
        Assert.Equal(System.Drawing.Color.Red, CType(Foxtable.Forms("人事档案录入").Controls("label16"), Foxtable.WinForm.Control).ForeColor)
    End Sub

    <Fact>
    Public Sub ServiceLengthCountsYearsMonthsAndDays()
        ' With datetimepicker3 at 2021-03-06 and datetimepicker1 at 2020-01-01, 工龄 is expected as
        ' 1年2月6天.
        Harness.Run("管理员", "dblclick 人事档案_人事档案Table1 1 姓名",
            "set 人事档案录入.datetimepicker3 2021-03-06", "set 人事档案录入.datetimepicker1 2020-01-01")
        Assert.Equal("1年2月6天", Foxtable.Tables("人事档案_人事档案Table1").Current("工龄"))
    End Sub

    <Fact>
    Public Sub DuplicateFingerprintIsRefusedAndAgeZeroIsEmpty()
        ' Fingerprint 7 and age 0 are saved on record 1. A new record then tries the same
        ' fingerprint.
        Dim out = Harness.Run("管理员", "dblclick 人事档案_人事档案Table1 1 姓名", "set 人事档案录入.textbox22 7",
            "set 人事档案录入.textbox12 0", "click 人事档案录入.button8",
            "click 人事档案录入.添加", "set 人事档案录入.textbox22 7", "get 人事档案录入.textbox22")
        Assert.Contains("MESSAGE: 该指纹编码已经存在,请重新输入", out)
        ' The refused fingerprint box is emptied.
        Assert.Contains("VALUE: 人事档案录入.textbox22 =  |", out)
        ' An age of 0 is stored as null.
        Assert.True(Foxtable.DataTables("人事档案_人事档案Table1").DataRows(0).IsNull("年龄"))
    End Sub

    <Fact>
    Public Sub AttendanceCodesKeepTheTallies()
        ' Row 1 gets 早 in 一, 事 in 二, and 事 in 三 later changed to 早. So 早退 counts 一 and 三 (2), and
        ' 事假1 counts only 二 (1).
        Dim out = Harness.Run("管理员", "add 考勤管理_考勤管理Table1", "edit 考勤管理_考勤管理Table1 1 一 早",
            "edit 考勤管理_考勤管理Table1 1 二 事", "edit 考勤管理_考勤管理Table1 1 三 事", "edit 考勤管理_考勤管理Table1 1 三 早",
            "edit 考勤管理_考勤管理Table1 1 四 X", "edit 考勤管理_考勤管理Table1 1 人员 赵六")
        Dim r = Foxtable.Tables("考勤管理_考勤管理Table1").Current
        Assert.Equal(Date.Today.Year, CInt(r("年份")))
        Assert.Equal(Date.Today.Month, CInt(r("月份")))
        Assert.Equal({2, 1}, {CInt(r("早退")), CInt(r("事假1"))})
        ' X is not in the code list, so cell 四 stays null. 人员 is still set afterwards.
        Assert.Contains("NOT IN LIST: X", out)
        Assert.Equal("赵六", r("人员"))
        Assert.True(r.IsNull("四"))
        ' On a fresh row, 一 is set to 早 and then to 旷. This takes away the only 早退, and a count of
        ' zero is stored as null.
        Harness.Again("管理员", "add 考勤管理_考勤管理Table1", "edit 考勤管理_考勤管理Table1 1 一 早", "edit 考勤管理_考勤管理Table1 1 一 旷")
        Assert.True(Foxtable.Tables("考勤管理_考勤管理Table1").Current.IsNull("早退"))
    End Sub

    <Fact>
    Public Sub PerformanceCheckFillsPostAndScore()
        Dim out = Harness.Run("管理员",
            "sql INSERT INTO 考核项目 (序号, 考核内容, 岗位, 分值, 连带责任) VALUES ('K1', '迟到', '全部门', 3, 2)",
            "sql INSERT INTO 绩效考核 (责任人, 审核状态) VALUES ('管理员', 0)")
        out = Harness.Again("管理员", "dblclick 绩效录入与审查_绩效录入与审查table1 1 责任人", "click 绩效考核录入.button04", "set 绩效考核录入.textbox8 管理员",
            "set 绩效考核录入.combobox02 迟到", "get 绩效考核录入.combobox9", "get 绩效考核录入.combobox01", "get 绩效考核录入.textbox5",
            "get 绩效考核录入.datetimepicker3")
        ' Picking 迟到 fills 考核序号 K1. textbox5 becomes 5, the item's 分值 3 plus its 连带责任 2.
        ' datetimepicker3 holds a full date and time.
        Assert.Contains("combobox9 = 综合部 |", out)
        Assert.Contains("combobox01 = K1 |", out)
        Assert.Contains("textbox5 = 5 |", out)
        Assert.Matches("datetimepicker3 = \d{4}-\d\d-\d\d \d\d:\d\d:\d\d", out)
    End Sub

    <Fact>
    Public Sub LeadPhoneIsUniqueAndLevelSetsTheNextVisit()
        ' XQ1 holds the phone number and a pending 申请修改.
        Dim out = Harness.Run("管理员",
            "sql INSERT INTO 销售意向客户进度管制 (编号, 客户名称, 联系号码, 业务员申请) VALUES ('XQ1', '张三', '13800000000', '申请修改')",
            "sql INSERT INTO 销售意向客户进度管制 (编号, 客户名称) VALUES ('XQ2', '李四')")
        out = Harness.Again("管理员", "go A卡录入与审查_A卡录入与审查table2 2", "click ERP界面.A卡录入与审查打开",
            "set A卡录入.textbox2 13800000000", "set A卡录入.datetimepicker1 2026-01-01", "set A卡录入.combobox1 B",
            "get A卡录入.datetimepicker3", "get A卡录入.textbox2", "show A卡录入与审查_A卡录入与审查table2")
        ' The same phone on XQ2 is refused and the box emptied. Level B with datetimepicker1 at
        ' 2026-01-01 gives a next visit of 2026-01-16, fifteen days later.
        Assert.Contains("MESSAGE: 该手机号码已经存在", out)
        Assert.Contains("A卡录入.textbox2 =  |", out)
        Assert.Contains("A卡录入.datetimepicker3 = 2026-01-16 |", out)
        Assert.Contains("申请修改{申请修改}", out)
    End Sub

    <Fact>
    Public Sub HistoryCellButtonsOpenTheReadOnlyText()
        Harness.Run("管理员", "sql INSERT INTO 意向客户历史回访情况 (编号, 备注) VALUES ('XQ1', '再联系')",
            "sql INSERT INTO 销售意向客户进度管制 (编号, 客户名称) VALUES ('XQ1', '张三')")
        ' The cell button on 备注 in the card's grid opens the read-only detail form holding the
        ' seeded text.
        Dim out = Harness.Again("管理员", "go A卡录入与审查_A卡录入与审查table2 1", "click ERP界面.A卡录入与审查打开",
            "button A卡录入_Table1 1 备注", "get 详细内容readonly.textbox1")
        Assert.Contains("FORM: 详细内容readonly opened", out)
        Assert.Contains("详细内容readonly.textbox1 = 再联系 |", out)
    End Sub

    <Fact>
    Public Sub StockTimeAndDefectsFollowTheDates()
        Harness.Run("管理员", "sql INSERT INTO 车辆出入库 (底盘号) VALUES ('LJ001')")
        ' A second stock row is added and opened. In on 2024-01-15 and out on 2024-03-20 is two
        ' months and five days, shown as 2.05.
        Dim out = Harness.Again("管理员", "go 车辆出入库_车辆出入库table1 1", "click ERP界面.车辆出入库添加", "dblclick 车辆出入库_车辆出入库table1 2 底盘号",
            "set 库存车录入.datetimepicker3 2024-01-15", "set 库存车录入.datetimepicker4 2024-03-20",
            "get 库存车录入.textbox4")
        Assert.Contains("textbox4 = 2.05 |", out)
        Dim r = Foxtable.Tables("车辆出入库_车辆出入库table1").Current
        ' A comma-separated short defect list expands to full names joined by |.
        r("缺陷项目简要") = "漆面,轮胎"
        Assert.Equal("漆面划伤|轮胎磨损", r("缺陷项目"))
        ' A stock time of 0 is stored as null.
        r("库存时间") = 0
        Assert.True(r.IsNull("库存时间"))
    End Sub

    <Fact>
    Public Sub FilterConditionsBuildTheirFormulaAndKeepOneRow()
        ' The condition 姓名 Like 管 builds a formula with the text wrapped in %. Removing row 2 and
        ' then row 1 still leaves one row.
        Dim out = Harness.Run("管理员", "go 人事档案_人事档案Table1 1", "click ERP界面.人事档案高级筛选",
            "edit 高级筛选_Table1 1 查询项目 姓名", "edit 高级筛选_Table1 1 比较 Like", "edit 高级筛选_Table1 1 查询内容 管",
            "remove 高级筛选_Table1 2", "remove 高级筛选_Table1 1", "show 高级筛选_Table1")
        Dim r = Foxtable.Tables("高级筛选_Table1").Rows(0)
        Assert.Equal("[姓名] Like '%管%'", r("公式"))
        Assert.Equal(1, Foxtable.Tables("高级筛选_Table1").Count)
    End Sub
End Class
