Imports Xunit

' Vehicle stock and defect checks (J23, J24).
Public Class VehicleTests
    ''' <summary>
    ''' Adds vehicle LJ001 (model 瑞风S3) with an entry date two months and three days before today,
    ''' then runs the given actions as 管理员 and returns their output.
    ''' </summary>
    Private Shared Function Stock(ParamArray actions As String()) As String
        Harness.Run("管理员", "sql INSERT INTO 车辆出入库 (底盘号, 车辆型号, 入库时间) VALUES ('LJ001', '瑞风S3', date('now','-2 month','-3 day'))")
        Return Harness.Again("管理员", actions)
    End Function

    <Fact>
    Public Sub VehicleIsEnteredCheckedAndLockedAfterExit()
        ' The first Button2 click has no model set. The exit date 2026-09-01 comes before the
        ' entry date 2026-10-01. Only the second pair of dates is valid when saved.
        Dim out = Stock("click ERP界面.车辆出入库添加", "dblclick 车辆出入库_车辆出入库table1 2 底盘号", "set 库存车录入.TextBox3 LJ002",
            "answer OK", "click 库存车录入.Button2", "set 库存车录入.combobox2 和悦A30",
            "set 库存车录入.datetimepicker3 2026-10-01", "set 库存车录入.datetimepicker4 2026-09-01",
            "set 库存车录入.datetimepicker3 2026-09-10", "set 库存车录入.datetimepicker4 2026-11-01", "click 库存车录入.Button2", "click 库存车录入.重算库存时间",
            "sql SELECT 底盘号, 库存时间 FROM 车辆出入库 WHERE 底盘号 = 'LJ002'", "get 库存车录入.TextBox3")
        Assert.Contains("MESSAGE: 【车辆型号】未填写", out)
        Assert.Contains("MESSAGE: 【出库时间】不可小于【入库时间】,请检查出入库时间!", out)
        ' Carriage returns are stripped so the check holds for either line ending. The trailing
        ' vbLf stops a longer value from matching. The expected 1.22 reads as one month and 22
        ' days, from 2026-09-10 to 2026-11-01.
        Assert.Contains("LJ002 | 1.22" & vbLf, out.Replace(vbCr, ""))
        Assert.Contains("TextBox3 = LJ002 | text=LJ002 | enabled=False", out)
        out = Harness.Again("管理员", "go 车辆出入库_车辆出入库table1 2", "dblclick 车辆出入库_车辆出入库table1 2 底盘号", "get 库存车录入.datetimepicker3")
        Assert.Contains("datetimepicker3 = 2026-09-10 | text=2026-09-10 | enabled=False", out)
        ' Setting datetimepicker4 with no value clears it, and textbox4 is then expected to be
        ' empty.
        out = Harness.Again("管理员", "click ERP界面.车辆出入库添加", "dblclick 车辆出入库_车辆出入库table1 3 底盘号",
            "set 库存车录入.datetimepicker4 2026-09-01", "set 库存车录入.datetimepicker4", "get 库存车录入.textbox4")
        Assert.Contains("textbox4 =  |", out)
    End Sub

    <Fact>
    Public Sub ListNavigatesFiltersAndUndoes()
        ' Adding twice, undoing, then moving to the next record must warn that the record has
        ' changed.
        Dim out = Stock("click ERP界面.车辆出入库添加", "click ERP界面.车辆出入库添加", "click 库存车录入.撤销",
            "click ERP界面.车辆出入库下一条")
        Assert.Contains("MESSAGE: 该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>!", out)
        out = Harness.Again("管理员", "click ERP界面.车辆出入库上一条", "click 库存车录入.撤销", "click 库存车录入.重算库存时间",
            "node ERP界面.车辆出入库TreeView1 库存时间\2个月以上 double",
            "node ERP界面.车辆出入库TreeView1 库存时间 expand", "node ERP界面.车辆出入库TreeView1 车辆型号 expand", "get ERP界面.车辆出入库TreeView1")
        Assert.Contains("MESSAGE: 已经移动到最顶部! 0", out)
        Assert.Contains("MESSAGE: 该记录未曾修改,无法撤销!:)", out)
        Assert.Contains("车辆型号[+]", out)
        Assert.DoesNotContain("库存时间[+]", out)
        ' Only LJ001, entered just over two months ago, passes the 2个月以上 filter.
        Assert.Equal(1, Foxtable.Tables("车辆出入库_车辆出入库table1").Count)
        Foxtable.Shell.Act("node ERP界面.车辆出入库TreeView1 车辆型号\和悦 double")
        ' LJ001 is a 瑞风S3, so the 和悦 filter leaves no rows.
        Assert.Equal(0, Foxtable.Tables("车辆出入库_车辆出入库table1").Count)
        out = Harness.Again("管理员", "dblclick 车辆出入库_车辆出入库table1 1 底盘号", "node ERP界面.车辆出入库TreeView1 车辆型号\和悦 double", "click ERP界面.车辆出入库添加")
        Assert.DoesNotContain("ERROR", out)
    End Sub

    <Fact>
    Public Sub DefectCheckLogsItsRowsByStockAge()
        Dim out = Stock("dblclick 车辆出入库_车辆出入库table1 1 底盘号", "click 库存车录入.重算库存时间", "set 库存车录入.checkedcombobox1 轮胎", "set 库存车录入.checkedcombobox1 漆面,轮胎", "click 库存车录入.Button2",
            "sql SELECT 缺陷项目, a1, a2 FROM 车辆出入库", "sql SELECT 第几次检查, 缺陷项目简要, 缺陷项目, 项目序号 FROM 库存车检查",
            "button 库存车录入_table1 1 缺陷项目", "get 缺陷详细.textbox1")
        ' Carriage returns are stripped as above. The leading " | " matches an empty 缺陷项目 cell.
        Assert.Contains(" | 2 | 1" & vbLf, out.Replace(vbCr, ""))
        ' 轮胎 was selected first and 漆面 second, which these check numbers reflect.
        Assert.Contains("2 | 漆面 | 漆面划伤 | 1", out)
        Assert.Contains("1 | 轮胎 | 轮胎磨损 | 2", out)
        Assert.Contains("textbox1 = 漆面  【第2次检查】", out)
        out = Harness.Again("管理员", "dblclick 车辆出入库_车辆出入库table1 1 底盘号", "enter 库存车录入.checkedcombobox1")
        ' The list keeps both selected items, joined by "|".
        Assert.Equal("漆面|轮胎", CType(Foxtable.Forms("库存车录入").Controls("checkedcombobox1"), Foxtable.WinForm.Control).ComboList)
    End Sub
End Class
