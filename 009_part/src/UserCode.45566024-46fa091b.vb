' Event handlers for an attendance screen on the ERP界面 form, wired to two controls. The year
' combo's Enter handler loads its drop-down list from the 年份 values in the 考勤 table. Its
' SelectedIndexChanged handler reads the month already picked in 考勤管理ComboBox2, reloads the
' monthly grid Table1, and rebuilds its captions, merging and day-column visibility to fit that
' month's length. It then refills the punch-clock grid Table2 for the same year and month. The
' month combo therefore has to hold a value before a year is picked, or Table1 stays as it was.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    ' 注意！此区域内的内容是由设计器管理的，请不要直接修改。
    ' 可以在此区域内用设计器添加/移除事件处理器和 Hook 过程。
#Region "Foxtable 事件生成的代码,请不要手动修改"
    ''' <summary>
    ''' The sender is the year combo, so e.Sender.value is the year. It is combined with the month
    ''' combo's value to choose one of three branches (30-day months, 31-day months, February),
    ''' which differ only in how they end.
    ''' </summary>
    Public Sub SelectedIndexChanged_45566024(ByVal e As Foxtable.ControlEventArgs)
        ' With no month chosen, all of the Table1 setup is skipped, but the Table2 refill at the
        ' end still runs.
        If Forms("ERP界面").Controls("考勤管理ComboBox2").value Is Nothing Then
        Else
            Dim month1 As Integer = Forms("ERP界面").Controls("考勤管理ComboBox2").value '获取选择的月份,月份不转换成2位数转换日期会报错
            ' New Date throws if the year value is not a valid year.
            Dim time1 As Date = New Date(e.Sender.value, month1, 1) '时间人返回选择月的1号
            Dim time2 As Date = New Date(e.Sender.value, month1, DateTime.DaysInMonth(e.Sender.value, month1)) ' 返回选择月份的最后一天
            ' Mystart is always 1 because time1 is the first of the month; myend is 28, 29, 30 or
            ' 31, e.g. 29 for February 2024.
            Dim Mystart As Integer = time1.Day '获取1号的天数(1-31日)
            Dim myend As Integer = time2.Day '获取最后一天的天数(28-31日)
            ' M1 lists the 30-day months and M2 the 31-day months. The surrounding pipes stop a
            ' partial match: month 1 searched as "|1|" hits only M2, whereas a bare "1" would also
            ' hit the "11" in M1. A value in neither list and not 2 skips the setup.
            Dim M1 As String = "|4|6|9|11|"
            Dim M2 As String = "|1|3|5|7|8|10|12|"
            If M1.Contains("|" & Forms("ERP界面").Controls("考勤管理ComboBox2").value & "|") Then '4对应的就是4月,非的话,那么之后的列只显示29,30列,31天这列隐藏
                '1.显示或者隐藏月份的针对选择的天数添加表头显示
                Tables("考勤管理_考勤管理Table1").Fill("SELECT * From {考勤} where 年份 = " & CInt(e.Sender.value) & " and 月份 = " & month1 & "", "华泰内控系统-ERP", False)
                ' Every day column up to 三十一 is shown here. The lines at the end of each branch
                ' then hide the days the month does not have.
                Tables("考勤管理_考勤管理Table1").SetColVisibleWidth("部门|70|人员|60|一|30|二|30|三|30|四|30|五|30|六|30|七|30|八|30|九|30|十|30|十一|30|十二|30|十三|30|十四|30|十五|30|十六|30|十七|30|十八|30|十九|30|二十|30|二十一|30|二十二|30|二十三|30|二十四|30|二十五|30|二十六|30|二十七|30|二十八|30|二十九|30|三十|30|三十一|30|出勤|40|出勤率|40|早退|40|迟到1|40|迟到2|45|迟到3|40|迟到4|40|迟到5|45|事假1|40")
                DataTables("考勤管理_考勤管理Table1").DataCols("迟到1").Caption = "迟到_总计"
                DataTables("考勤管理_考勤管理Table1").DataCols("迟到2").Caption = "迟到_5以内"
                DataTables("考勤管理_考勤管理Table1").DataCols("迟到3").Caption = "迟到_5-15"
                DataTables("考勤管理_考勤管理Table1").DataCols("迟到4").Caption = "迟到_15-30"
                DataTables("考勤管理_考勤管理Table1").DataCols("迟到5").Caption = "迟到_30以上"
                DataTables("考勤管理_考勤管理Table1").DataCols("事假1").Caption = "事假_次数"
                Tables("考勤管理_考勤管理Table1").AllowEdit = True
                ' The merge list is cleared before 部门 is added back, so repeated selections never
                ' stack duplicate merge columns. MergeSort keeps rows of one department adjacent
                ' so vertical merging can join them.
                With Tables("考勤管理_考勤管理Table1")
                    .MergeMode = Foxtable.MergeModeEnum.vertical
                    .MergeCols.Clear()
                    .MergeCols.Add("部门")
                    .MergeSort = "部门"
                    .AllowMerge = True
                End With
                ' For each day, every column is checked. A column gets a caption when the custom
                ' 数值转换 function, applied to its name, equals that day.
                For i As Integer = Mystart To myend '循环1号-月末,
                    For Each c As DataCol In DataTables("考勤管理_考勤管理Table1").DataCols
                        ' time1 is the 1st, so adding i-1 days gives day i of the selected month.
                        Dim tmp_date As Date = time1.AddDays(i - 1) '解决日到列没有挂上问题
                        If tmp_date.Day = Functions.Execute("数值转换", c.Name) Then '判断到列没有和日一致的,如果有的话,使用如下判断显示列表头
                            ' The string is indexed by DayOfWeek, where Sunday is 0, giving 日 to
                            ' 六. For example, 1 March 2024 is a Friday (5), so the matching
                            ' column's caption becomes 五_ followed by the converted number.
                            DataTables("考勤管理_考勤管理Table1").DataCols(c.Name).Caption = "日一二三四五六"(tmp_date.DayOfWeek) & "_" & Functions.Execute("数值转换", c.Name) '毕竟获取到了1号,能显示1号的表头就是显示存在的天数的表头(蓝色划掉部分)
                            ' The header is rebuilt after each caption change so the
                            ' underscore-separated captions show up as a two-level header.
                            DataTables("考勤管理_考勤管理Table1").BuildHeader()
                        End If
                    Next
                Next
                ' Every column in Table1 is centred, including the non-day columns.
                For Each c As DataCol In DataTables("考勤管理_考勤管理Table1").DataCols '获取所有列,第二个字没有居中,使用centter
                    Tables("考勤管理_考勤管理Table1").Cols(c.Name).TextAlign = Foxtable.TextAlignEnum.Center '居中显示
                Next
                Forms("ERP界面").Controls("考勤管理label3").text = "扬州华泰" & e.Sender.value & "年" & Forms("ERP界面").Controls("考勤管理ComboBox2").value & "月份员工考勤表"
                ' For a 30-day month, 三十一 is hidden. The grid captions of 三十 and 二十九 are then set
                ' to name plus number, after the weekday loop has already run.
                Tables("考勤管理_考勤管理Table1").Cols("三十一").Visible = False
                Tables("考勤管理_考勤管理Table1").Cols("三十").Visible = True
                Tables("考勤管理_考勤管理Table1").Cols("三十").Caption = "三十_" & Functions.Execute("数值转换", "三十")
                Tables("考勤管理_考勤管理Table1").Cols("二十九").Visible = True
                Tables("考勤管理_考勤管理Table1").Cols("二十九").Caption = "二十九_" & Functions.Execute("数值转换", "二十九")
            ElseIf M2.Contains("|" & Forms("ERP界面").Controls("考勤管理ComboBox2").value & "|") Then
                Tables("考勤管理_考勤管理Table1").Fill("SELECT * From {考勤} where 年份 = " & CInt(e.Sender.value) & " and 月份 = " & month1 & "", "华泰内控系统-ERP", False)
                Tables("考勤管理_考勤管理Table1").SetColVisibleWidth("部门|70|人员|60|一|30|二|30|三|30|四|30|五|30|六|30|七|30|八|30|九|30|十|30|十一|30|十二|30|十三|30|十四|30|十五|30|十六|30|十七|30|十八|30|十九|30|二十|30|二十一|30|二十二|30|二十三|30|二十四|30|二十五|30|二十六|30|二十七|30|二十八|30|二十九|30|三十|30|三十一|30|出勤|40|出勤率|40|早退|40|迟到1|40|迟到2|45|迟到3|40|迟到4|40|迟到5|45|事假1|40")
                DataTables("考勤管理_考勤管理Table1").DataCols("迟到1").Caption = "迟到_总计"
                DataTables("考勤管理_考勤管理Table1").DataCols("迟到2").Caption = "迟到_5以内"
                DataTables("考勤管理_考勤管理Table1").DataCols("迟到3").Caption = "迟到_5-15"
                DataTables("考勤管理_考勤管理Table1").DataCols("迟到4").Caption = "迟到_15-30"
                DataTables("考勤管理_考勤管理Table1").DataCols("迟到5").Caption = "迟到_30以上"
                DataTables("考勤管理_考勤管理Table1").DataCols("事假1").Caption = "事假_次数"
                Tables("考勤管理_考勤管理Table1").AllowEdit = True
                With Tables("考勤管理_考勤管理Table1")
                    .MergeMode = Foxtable.MergeModeEnum.vertical
                    .MergeCols.Clear() '一定要加上clear,要不点击月份的时候下面合并的时候会一直添加的不合并,我前面使用的方法是选择之后才把部门重新加入的
                    .MergeCols.Add("部门")
                    .MergeSort = "部门"
                    .AllowMerge = True
                End With
                For i As Integer = Mystart To myend '循环1号-月末,
                    For Each c As DataCol In DataTables("考勤管理_考勤管理Table1").DataCols
                        Dim tmp_date As Date = time1.AddDays(i - 1) '解决日到列没有挂上问题
                        If tmp_date.Day = Functions.Execute("数值转换", c.Name) Then '判断到列没有和日一致的,如果有的话,使用如下判断显示列表头
                            DataTables("考勤管理_考勤管理Table1").DataCols(c.Name).Caption = "日一二三四五六"(tmp_date.DayOfWeek) & "_" & Functions.Execute("数值转换", c.Name) '毕竟获取到了1号,能显示1号的表头就是显示存在的天数的表头(蓝色划掉部分)
                            DataTables("考勤管理_考勤管理Table1").BuildHeader()
                        End If
                    Next
                Next
                For Each c As DataCol In DataTables("考勤管理_考勤管理Table1").DataCols '获取所有列,第二个字没有居中,使用centter
                    Tables("考勤管理_考勤管理Table1").Cols(c.Name).TextAlign = Foxtable.TextAlignEnum.Center '居中显示
                Next
                Forms("ERP界面").Controls("考勤管理label3").text = "扬州华泰" & e.Sender.value & "年" & Forms("ERP界面").Controls("考勤管理ComboBox2").value & "月份员工考勤表"
                ' For a 31-day month, all three late-month columns are shown again, undoing any
                ' hiding left over from an earlier February or 30-day selection.
                Tables("考勤管理_考勤管理Table1").Cols("三十一").Visible = True
                Tables("考勤管理_考勤管理Table1").Cols("三十一").Caption = "三十一_" & Functions.Execute("数值转换", "三十一")
                Tables("考勤管理_考勤管理Table1").Cols("三十").Visible = True
                Tables("考勤管理_考勤管理Table1").Cols("三十").Caption = "三十_" & Functions.Execute("数值转换", "三十")
                Tables("考勤管理_考勤管理Table1").Cols("二十九").Visible = True
                Tables("考勤管理_考勤管理Table1").Cols("二十九").Caption = "二十九_" & Functions.Execute("数值转换", "二十九")
            ElseIf month1 = 2 Then
                Tables("考勤管理_考勤管理Table1").Fill("SELECT * From {考勤} where 年份 = " & CInt(e.Sender.value) & " and 月份 = " & month1 & "", "华泰内控系统-ERP", False)
                Tables("考勤管理_考勤管理Table1").SetColVisibleWidth("部门|70|人员|60|一|30|二|30|三|30|四|30|五|30|六|30|七|30|八|30|九|30|十|30|十一|30|十二|30|十三|30|十四|30|十五|30|十六|30|十七|30|十八|30|十九|30|二十|30|二十一|30|二十二|30|二十三|30|二十四|30|二十五|30|二十六|30|二十七|30|二十八|30|二十九|30|三十|30|三十一|30|出勤|40|出勤率|40|早退|40|迟到1|40|迟到2|45|迟到3|40|迟到4|40|迟到5|45|事假1|40")
                DataTables("考勤管理_考勤管理Table1").DataCols("迟到1").Caption = "迟到_总计"
                DataTables("考勤管理_考勤管理Table1").DataCols("迟到2").Caption = "迟到_5以内"
                DataTables("考勤管理_考勤管理Table1").DataCols("迟到3").Caption = "迟到_5-15"
                DataTables("考勤管理_考勤管理Table1").DataCols("迟到4").Caption = "迟到_15-30"
                DataTables("考勤管理_考勤管理Table1").DataCols("迟到5").Caption = "迟到_30以上"
                DataTables("考勤管理_考勤管理Table1").DataCols("事假1").Caption = "事假_次数"
                Tables("考勤管理_考勤管理Table1").AllowEdit = True
                With Tables("考勤管理_考勤管理Table1")
                    .MergeMode = Foxtable.MergeModeEnum.vertical
                    .MergeCols.Clear() '一定要加上clear,要不点击月份的时候下面合并的时候会一直添加的不合并,我前面使用的方法是选择之后才把部门重新加入的
                    .MergeCols.Add("部门")
                    .MergeSort = "部门" '默认没这个属性,加上实现按照部门排列
                    .AllowMerge = True
                End With
                For i As Integer = Mystart To myend '循环1号-nn号,
                    For Each c As DataCol In DataTables("考勤管理_考勤管理Table1").DataCols
                        Dim tmp_date As Date = time1.AddDays(i - 1) '解决日到列没有挂上问题
                        If tmp_date.Day = Functions.Execute("数值转换", c.Name) Then '判断到列没有和日一致的,如果有的话,使用如下判断显示列表头
                            DataTables("考勤管理_考勤管理Table1").DataCols(c.Name).Caption = "日一二三四五六"(tmp_date.DayOfWeek) & "_" & Functions.Execute("数值转换", c.Name) '毕竟获取到了1号,能显示1号的表头就是显示存在的天数的表头(蓝色划掉部分)
                            DataTables("考勤管理_考勤管理Table1").BuildHeader()
                        End If
                    Next
                Next
                For Each c As DataCol In DataTables("考勤管理_考勤管理Table1").DataCols '获取所有列,第二个字没有居中,使用centter
                    Tables("考勤管理_考勤管理Table1").Cols(c.Name).TextAlign = Foxtable.TextAlignEnum.Center '居中显示
                Next
                Forms("ERP界面").Controls("考勤管理label3").text = "扬州华泰" & e.Sender.value & "年" & Forms("ERP界面").Controls("考勤管理ComboBox2").value & "月份员工考勤表"
                ' February always hides 三十 and 三十一. Column 二十九 depends on the year: 2024 is a leap
                ' year so it is shown, while in 2023 it is hidden.
                Tables("考勤管理_考勤管理Table1").Cols("三十一").Visible = False
                Tables("考勤管理_考勤管理Table1").Cols("三十").Visible = False
                If DateTime.IsLeapYear(e.Sender.value) Then
                    Tables("考勤管理_考勤管理Table1").Cols("二十九").Caption = "二十九_" & Functions.Execute("数值转换", "二十九") '因为隐藏的时候最大的31(初值的时候为确定好最大的时候,初值为31,所以三十一和三十的值会保留-但是隐藏了,为了不保留之前的值,那么在隐藏的时候也恢复一下默认的值--为了显示二十九的时候不瞎几把显示3个网格保留默认值)
                    Tables("考勤管理_考勤管理Table1").Cols("二十九").Visible = True
                Else
                    Tables("考勤管理_考勤管理Table1").Cols("二十九").Visible = False
                End If
            End If
        End If
        ' year() and month() are applied to 日期 in SQL. Val turns the combo values into numbers for
        ' the filter, and this refill runs whichever branch was taken above.
        DataTables("考勤管理_考勤管理Table2").Fill("SELECT * From {考勤机} where year(日期) = " & Val(e.Sender.value) & " And month(日期) = " & Val(Forms("ERP界面").Controls("考勤管理ComboBox2").value) & "", "华泰内控系统-ERP", False)
        ' Only these six columns get widths; the time and lateness columns are the widest.
        Tables("考勤管理_考勤管理Table2").SetColVisibleWidth("登记号码|60|姓名|60|部门|80|日期|80|时间|180|迟到情况|180") '| 符号 split
        DataTables("考勤管理_考勤管理Table2").AllowEdit = True
        For Each c As DataCol In DataTables("考勤管理_考勤管理Table2").DataCols
            ' The pipe-wrapped list limits centring to exact column names, so a name that merely
            ' contains one of these words is left aligned.
            If ("|登记号码|姓名|部门|日期|").Contains("|" & c.Name & "|") Then '因为只有登记号码,姓名,部门.日期需要居中
                Tables("考勤管理_考勤管理Table2").Cols(c.Name).TextAlign = Foxtable.TextAlignEnum.Center
            End If
        Next
    End Sub
    ''' <summary>
    ''' Runs each time the year combo gains focus. It reads the whole 考勤 table and builds the
    ''' drop-down from its 年份 column, so newly added years appear without restarting.
    ''' </summary>
    Public Sub Enter_45566024(ByVal e As Foxtable.ControlEventArgs)
        '年份的初始化
        Dim cmd As SQLCommand = New SQLCommand
        cmd.ConnectionName = "华泰内控系统-ERP"
        cmd.CommandText = "SELECT * From {考勤}" '能自己简洁出通用的那就切换之后它给考勤之前获取的年份也能切换了
        Dim attendance As Foxtable.DataTable = cmd.ExecuteReader
        ' The two empty arguments are passed as-is to GetComboListString; only the 年份 column
        ' drives the list.
        e.Sender.ComboList = attendance.GetComboListString("年份", "", "")
    End Sub
    ''' <summary>
    ''' Any text change enables Button2. Nothing in these handlers disables it again.
    ''' </summary>
    Public Sub TextChanged_46fa091b(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("Button2").Enabled = True
    End Sub
#End Region

End Module
