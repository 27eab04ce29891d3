Imports Xunit
Imports NPOI.HSSF.UserModel

' Excel: grid exports, the two template reports and the clock-in import, through the parts' buttons.
Public Class ExcelTests
    ''' <summary>
    ''' Read turns the first sheet into one pipe-joined string per row and skips rows that are
    ''' missing. Only cells the row defines are joined, so an empty text cell shows as "||".
    ''' </summary>
    Private Shared Function Read(path As String) As List(Of String)
        Using s = IO.File.OpenRead(path)
            Dim sheet = New HSSFWorkbook(s).GetSheetAt(0)
            Return Enumerable.Range(0, sheet.LastRowNum + 1).Select(Function(i) sheet.GetRow(i)).Where(Function(r) r IsNot Nothing).
                Select(Function(r) String.Join("|", r.Cells.Select(Function(c) c.ToString()))).ToList()
        End Using
    End Function

    <Fact>
    Public Sub StaffExportHoldsTheShownRowsAndColumns()
        ' GetTempFileName creates an empty temp file, and the appended ".xls" names a different
        ' path for the export.
        Dim file = IO.Path.GetTempFileName() & ".xls"
        ' Mono's file dialog remembers a folder that is gone, as on a machine where it was deleted.
        Dim config = GetType(System.Windows.Forms.Form).Assembly.GetType("System.Windows.Forms.MWFConfig")
        ' MWFConfig.SetValue is reached through reflection. It points FileDialog's LastFolder at a
        ' new GUID folder that is never created.
        config.GetMethod("SetValue").Invoke(Nothing, {"FileDialog", "LastFolder", IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))})
        Harness.Run("管理员", "sql INSERT INTO 人事档案 (工号, 姓名) VALUES ('GH2', '张三')")
        Dim out = Harness.Again("管理员", "set ERP界面.人事档案TextBox1 张", "click ERP界面.人事档案查询",
            "menu 人事档案_人事档案Table1 head 性别", "pick 隐藏", "answer OK " & file, "click ERP界面.人事档案导出")
        Dim rows = Read(file)
        ' The query 张 leaves a header and one data row, and the header runs 姓名 then 民族, with 性别
        ' hidden.
        Assert.Equal(2, rows.Count)
        Assert.StartsWith("工号|姓名|民族|", rows(0))
        Assert.StartsWith("GH2|张三|", rows(1))
    End Sub

    <Fact>
    Public Sub LeadCardHoldsTheLeadAndItsHistory()
        Harness.Run("管理员",
            "sql INSERT INTO 销售意向客户进度管制 (编号, 客户名称, 意向级别) VALUES ('XQ1', '张三', 'A')",
            "sql INSERT INTO 意向客户历史回访情况 (编号, 最后联系日期, 最后一次回访情况) VALUES ('XQ1', '2026-01-06', '电话'), ('XQ1', '2026-01-09', '到店'), ('XQ2', '2026-01-09', '别人')")
        ' The report is written under the project's Reports folder.
        Dim out = Harness.Again("管理员", "click ERP界面.A卡录入与审查打印")
        Dim rows = Read(Foxtable.ProjectPath & "Reports/扬州华泰意向客户管理卡.xls")
        Assert.Contains("编号|XQ1|客户名称|张三", rows)
        Assert.Contains("2026-01-06||电话|", rows)
        Assert.Contains("2026-01-09||到店|", rows)
        ' XQ2's visit is left out of XQ1's card.
        Assert.DoesNotContain("2026-01-09||别人|", rows)
        ' The open notice gives the path with a backslash, while Read is passed a forward slash.
        Assert.Contains("OPEN: " & Foxtable.ProjectPath & "Reports\扬州华泰意向客户管理卡.xls", out)
    End Sub

    <Fact>
    Public Sub InspectionSheetHoldsTheCurrentVehicle()
        Harness.Run("管理员", "sql INSERT INTO 车辆出入库 (底盘号, 车辆型号, 入库时间) VALUES ('LJ001', '瑞风S3', '2026-01-02'), ('LJ002', '和悦', '2026-01-03')")
        ' "go … 2" makes the second vehicle, LJ002, the current row.
        Harness.Again("管理员", "go 车辆出入库_车辆出入库table1 2", "click 库存车录入.检查单")
        Dim rows = Read(Foxtable.ProjectPath & "Reports/库存整车检查单.xls")
        Assert.Contains("底盘号|LJ002|车辆型号|和悦", rows)
    End Sub

    <Fact>
    Public Sub ClockInImportMarksTheMonthSheet()
        ' The file holds three clock-in rows: 张三 on January 5 and 6, the second with a lateness
        ' entry, and 李四 on January 5 with one time.
        Dim file = Harness.Workbook(({"登记号码", "姓名", "部门", "日期", "时间", "迟到情况"}), ({"8", "张三", "销售部", "2026-01-05", "08:10 17:40", ""}), ({"8", "张三", "销售部", "2026-01-06", "08:40 17:40", "15-30"}), ({"9", "李四", "销售部", "2026-01-05", "08:00", ""}))
        Harness.Run("管理员", "sql INSERT INTO 考勤 (年份, 月份, 人员, 部门) VALUES (2026, 1, '张三', '销售部'), (2026, 1, '李四', '销售部')")
        Dim out = Harness.Again("管理员", "set ERP界面.考勤管理ComboBox1 2026", "set ERP界面.考勤管理ComboBox2 1",
            "answer OK " & file, "answer Yes", "click ERP界面.考勤管理导入", "show 考勤管理_考勤管理Table1", "show 考勤管理_考勤管理Table2")
        Dim t = Foxtable.Tables("考勤管理_考勤管理Table1")
        Dim zhang = t.Rows.First(Function(r) r("人员") = "张三")
        ' The 5th gets √ in column 五 and the 6th gets 迟 in 六, and 迟到4 counts 1.
        Assert.Equal({"√", "迟"}, {zhang("五"), zhang("六")})
        Assert.Equal(1, CInt(zhang("迟到4")))
        Assert.Equal("一", t.Rows.First(Function(r) r("人员") = "李四")("五"))
        ' Table2 receives all three imported rows.
        Assert.Equal(3, Foxtable.Tables("考勤管理_考勤管理Table2").Count)
    End Sub
End Class
