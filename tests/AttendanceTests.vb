Imports Xunit
Imports NPOI.HSSF.UserModel

' Attendance (J15, J16): the month sheet, day codes, remarks, save, undo and the clock-in import.
Public Class AttendanceTests
    ''' <summary>
    ''' These are two January 2026 staff rows; 张三 comes first and is the row the checks read as
    ''' Rows(0).
    ''' </summary>
    Private Const People As String = "sql INSERT INTO 考勤 (年份, 月份, 工号, 人员, 部门) VALUES (2026, 1, 'GH2', '张三', '销售部'), (2026, 1, 'GH3', '李四', '售后部')"

    <Fact>
    Public Sub MonthSheetKeepsCodesAndRemarks()
        Harness.Run("管理员", People)
        ' Day columns are named by Chinese numeral, so day 3's remark on 李四 opens 详细内容. Day 3 of
        ' 张三 is edited after the save and then undone.
        Dim out = Harness.Again("管理员", "set ERP界面.考勤管理ComboBox1 2026", "set ERP界面.考勤管理ComboBox2 1",
            "edit 考勤管理_考勤管理Table1 1 一 公", "edit 考勤管理_考勤管理Table1 1 二 事", "edit 考勤管理_考勤管理Table1 2 一 早",
            "menu 考勤管理_考勤管理Table1 2 三", "pick 备注", "set 详细内容.textbox1 病假条", "click 详细内容.Button1",
            "click ERP界面.考勤管理保存", "edit 考勤管理_考勤管理Table1 1 三 早", "click ERP界面.考勤管理撤销",
            "sql SELECT 人员, 一, 二, 三, 出勤, 早退, 事假1 FROM 考勤", "sql SELECT 姓名, 时间, 情况备注 FROM 考勤备注")
        Assert.Contains("扬州华泰2026年1月份员工考勤表", CType(Foxtable.Forms("ERP界面").Controls("考勤管理label3"), Foxtable.WinForm.Control).Text)
        Assert.Contains("FORM: 详细内容 opened (李四(2026-1-03) 星期六)", out)
        ' 张三's 事 on day 2 is counted once in 事假1.
        Assert.Contains("张三 | 公 | 事 |  |  |  | 1", out)
        Assert.Contains("李四 | 早 |  |  |  | 1 | ", out)
        Assert.Contains("李四 | 2026-01-03 | 病假条", out)
        ' The undo takes away the edit made after the save, so 张三's day 3 is empty.
        Assert.True(Foxtable.Tables("考勤管理_考勤管理Table1").Rows(0).IsNull("三"))
        ' The caption is weekday and day: 2026-01-01 is a Thursday, giving 四_1.
        Assert.Equal("四_1", Foxtable.Tables("考勤管理_考勤管理Table1").Cols("一").Caption)
        Assert.False(Foxtable.Tables("考勤管理_考勤管理Table1").Cols("三十一").Visible = False)
    End Sub

    <Fact>
    Public Sub AnotherMonthGetsItsOwnCaptionsAndWeekends()
        Dim out = Harness.Run("管理员", People, "sql INSERT INTO 考勤 (年份, 月份, 人员) VALUES (2026, 2, '张三')",
            "set ERP界面.考勤管理ComboBox1 2026", "set ERP界面.考勤管理ComboBox2 1", "set ERP界面.考勤管理ComboBox2 2", "show 考勤管理_考勤管理Table1")
        ' Switching to February re-captions the columns, and 2026-02-01 is a Sunday, giving 日_1.
        Assert.Equal("日_1", Foxtable.Tables("考勤管理_考勤管理Table1").Cols("一").Caption)
        Assert.Contains("人员 | 日_1 | 一_2 |", out)
        Assert.Contains("张三 | {ab} |  |", out)
    End Sub

    <Fact>
    Public Sub ImportSkipsStoredRowsAndRefusesAnotherMonth()
        Dim file = Harness.Workbook(({"登记号码", "姓名", "部门", "日期", "时间", "迟到情况"}), ({"8", "张三", "销售部", "2026-01-05", "08:10 17:40", ""}), ({"8", "张三", "销售部", "2026-02-06", "08:40 17:40", ""}))
        ' 张三's January 5 clock-in is already stored.
        Harness.Run("管理员", People, "sql INSERT INTO 考勤机 (登记号码, 姓名, 日期, 时间) VALUES ('8', '张三', '2026-01-05 00:00:00', '08:10 17:40')")
        ' The file path answers the open dialog, and "Yes" answers the confirm that follows.
        Dim out = Harness.Again("管理员", "set ERP界面.考勤管理ComboBox1 2026", "set ERP界面.考勤管理ComboBox2 1",
            "answer OK " & file, "answer Yes", "click ERP界面.考勤管理导入")
        Assert.Contains("MESSAGE: 当前表为2026-1,导入的数据中有2026-2的数据,请检查日期!", out)
        ' One February row in the file stops the whole import: nothing reaches Table2, and even
        ' January 5 stays unmarked.
        Assert.Equal(0, Foxtable.Tables("考勤管理_考勤管理Table2").Count)
        Assert.True(Foxtable.Tables("考勤管理_考勤管理Table1").Rows(0).IsNull("五"))
    End Sub
End Class
