' Loads and formats a monthly attendance sheet when a month is picked, fills the month picker's
' choices on entry, and moves a vehicle table's row pointer up one row. On a month change, the
' year comes from ComboBox1 and the month from the sender. The handler fills the attendance table
' for that year and month, relabels its summary columns and captions each day column with its
' weekday. It then hides day columns past the month's end and loads the clock-in records for the
' same month into a second table. The row-move handler refuses to move while the current row has
' unsaved changes.
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    Public Sub SelectedIndexChanged_82d85201(ByVal e As Foxtable.ControlEventArgs)
'考勤管理的combobox2的SelectedIndexChanged事件
        Dim firstDay As New Date(Forms("ERP界面").Controls("考勤管理ComboBox1").value, e.Sender.value, 1)
        ' firstDay holds day 1 of the chosen month and lastDay its last day, so day1 is always 1
        ' and day2 is the month length, e.g. 2024 and 2 give 29.
        Dim lastDay As New Date(Forms("ERP界面").Controls("考勤管理ComboBox1").value, e.Sender.value, Date.DaysInMonth(Forms("ERP界面").Controls("考勤管理ComboBox1").value, e.Sender.value))
        Dim day1 As Integer = firstDay.Day
        Dim day2 As Integer = lastDay.Day

        ' These loop variables are shared by all three branches in different roles: col2 is the
        ' inner loop variable in the 31-day branch but the alignment variable in the 30-day
        ' branch.
        Dim ii As Integer
        Dim col As DataCol
        Dim i As Integer
        Dim col2 As DataCol
        Dim j As Integer
        Dim col3 As DataCol
        ' The values are wrapped in pipes so that only whole values match: month 1 gives "|1|",
        ' which is not found in "|4|6|9|11|", although "1" alone would be.
        If "|4|6|9|11|".Contains("|" & e.Sender.value & "|") Then
            ' CInt turns both combo values into integers for the SQL text, so only rows whose 年份
            ' and 月份 equal the picked year and month are loaded.
            Tables("考勤管理_考勤管理Table1").Fill("SELECT * From {考勤} where 年份 = " & CInt(Forms("ERP界面").Controls("考勤管理ComboBox1").value) & " and 月份 = " & CInt(e.Sender.value) & "", "华泰内控系统-ERP", False)
            ' Every day column 一 to 三十一 is listed, so columns hidden for a shorter month on an
            ' earlier pick come back here before the lines at the end of the branch hide the
            ' unused ones.
            Tables("考勤管理_考勤管理Table1").SetColVisibleWidth("部门|70|人员|60|一|30|二|30|三|30|四|30|五|30|六|30|七|30|八|30|九|30|十|30|十一|30|十二|30|十三|30|十四|30|十五|30|十六|30|十七|30|十八|30|十九|30|二十|30|二十一|30|二十二|30|二十三|30|二十四|30|二十五|30|二十六|30|二十七|30|二十八|30|二十九|30|三十|30|三十一|30|出勤|40|出勤率|40|早退|40|迟到1|40|迟到2|45|迟到3|40|迟到4|40|迟到5|45|事假1|40")

            ' An underscore in a caption splits it into a group and a sub-header once BuildHeader
            ' runs, so the five late columns all sit under 迟到.
            DataTables("考勤管理_考勤管理Table1").DataCols("迟到1").Caption = "迟到_总计"
            DataTables("考勤管理_考勤管理Table1").DataCols("迟到2").Caption = "迟到_5以内"
            DataTables("考勤管理_考勤管理Table1").DataCols("迟到3").Caption = "迟到_5-15"
            DataTables("考勤管理_考勤管理Table1").DataCols("迟到4").Caption = "迟到_15-30"
            DataTables("考勤管理_考勤管理Table1").DataCols("迟到5").Caption = "迟到_30以上"
            DataTables("考勤管理_考勤管理Table1").DataCols("事假1").Caption = "事假_次数"

            Tables("考勤管理_考勤管理Table1").AllowEdit = True
            ' MergeSort orders rows by 部门 so that rows of the same department are adjacent and
            ' merge into one department cell.
            With Tables("考勤管理_考勤管理Table1")
                .MergeMode = Foxtable.MergeModeEnum.Standard
                .MergeCols.Clear()
                .MergeCols.Add("部门")
                .MergeSort = "部门"
                .AllowMerge = True
            End With
            ' Because firstDay is day 1, AddDays(ii - 1) is day ii of the month, so each day column
            ' is matched to its own date.
            For ii = day1 To day2
                For Each col In DataTables("考勤管理_考勤管理Table1").DataCols
                    ' A column gets a caption only when the 数值转换 function's value for its name
                    ' equals the day number; summary columns fall through unchanged.
                    If firstDay.AddDays(ii - 1).Day = Functions.Execute("数值转换", col.Name) Then
                        ' DayOfWeek indexes the string: Sunday is 0, giving 日, and Saturday is 6,
                        ' giving 六.
                        DataTables("考勤管理_考勤管理Table1").DataCols(col.Name).Caption = "日一二三四五六"(firstDay.AddDays(ii - 1).DayOfWeek) & "_" & Functions.Execute("数值转换", col.Name)
                        ' Rebuilds the header after each caption change so the weekday group
                        ' shows.
                        DataTables("考勤管理_考勤管理Table1").BuildHeader()
                    End If
                Next
            Next
            ' Centers every column, including 部门 and 人员.
            For Each col2 In DataTables("考勤管理_考勤管理Table1").DataCols
                Tables("考勤管理_考勤管理Table1").Cols(col2.Name).TextAlign = TextAlignEnum.Center
            Next

            ' The title is built from the year and month values as they stand, e.g. 2024 and 6
            ' give "扬州华泰2024年6月份员工考勤表".
            Forms("ERP界面").Controls("考勤管理label3").text = "扬州华泰" & Forms("ERP界面").Controls("考勤管理ComboBox1").value & "年" & e.Sender.value & "月份员工考勤表"
            ' A 30-day month has no day 31. Days 29 and 30 are recaptioned on the grid columns:
            ' AddDays(29) from day 1 is day 30 and AddDays(28) is day 29.
            Tables("考勤管理_考勤管理Table1").Cols("三十一").Visible = False
            Tables("考勤管理_考勤管理Table1").Cols("三十").Visible = True
            Tables("考勤管理_考勤管理Table1").Cols("三十").Caption = "日一二三四五六"(firstDay.AddDays(29).DayOfWeek) & "_" & Functions.Execute("数值转换", "三十")
            Tables("考勤管理_考勤管理Table1").Cols("二十九").Visible = True
            Tables("考勤管理_考勤管理Table1").Cols("二十九").Caption = "日一二三四五六"(firstDay.AddDays(28).DayOfWeek) & "_" & Functions.Execute("数值转换", "二十九")
        ElseIf "|1|3|5|7|8|10|12|".Contains("|" & e.Sender.value & "|") Then
            ' The 31-day branch repeats the 30-day steps and differs only in the last few lines.
            Tables("考勤管理_考勤管理Table1").Fill("SELECT * From {考勤} where 年份 = " & CInt(Forms("ERP界面").Controls("考勤管理ComboBox1").value) & " and 月份 = " & CInt(e.Sender.value) & "", "华泰内控系统-ERP", False)
            Tables("考勤管理_考勤管理Table1").SetColVisibleWidth("部门|70|人员|60|一|30|二|30|三|30|四|30|五|30|六|30|七|30|八|30|九|30|十|30|十一|30|十二|30|十三|30|十四|30|十五|30|十六|30|十七|30|十八|30|十九|30|二十|30|二十一|30|二十二|30|二十三|30|二十四|30|二十五|30|二十六|30|二十七|30|二十八|30|二十九|30|三十|30|三十一|30|出勤|40|出勤率|40|早退|40|迟到1|40|迟到2|45|迟到3|40|迟到4|40|迟到5|45|事假1|40")
            DataTables("考勤管理_考勤管理Table1").DataCols("迟到1").Caption = "迟到_总计"
            DataTables("考勤管理_考勤管理Table1").DataCols("迟到2").Caption = "迟到_5以内"
            DataTables("考勤管理_考勤管理Table1").DataCols("迟到3").Caption = "迟到_5-15"
            DataTables("考勤管理_考勤管理Table1").DataCols("迟到4").Caption = "迟到_15-30"
            DataTables("考勤管理_考勤管理Table1").DataCols("迟到5").Caption = "迟到_30以上"
            DataTables("考勤管理_考勤管理Table1").DataCols("事假1").Caption = "事假_次数"

            Tables("考勤管理_考勤管理Table1").AllowEdit = True
            With Tables("考勤管理_考勤管理Table1")
                .MergeMode = Foxtable.MergeModeEnum.Standard
                .MergeCols.Clear()
                .MergeCols.Add("部门")
                .MergeSort = "部门"
                .AllowMerge = True
            End With
            ' With day2 equal to 31, day 31 is captioned here as well as in the explicit lines
            ' below.
            For i = day1 To day2
                For Each col2 In DataTables("考勤管理_考勤管理Table1").DataCols
                    If firstDay.AddDays(i - 1).Day = Functions.Execute("数值转换", col2.Name) Then
                        DataTables("考勤管理_考勤管理Table1").DataCols(col2.Name).Caption = "日一二三四五六"(firstDay.AddDays(i - 1).DayOfWeek) & "_" & Functions.Execute("数值转换", col2.Name)

                        DataTables("考勤管理_考勤管理Table1").BuildHeader()
                    End If
                Next
            Next
            For Each col3 In DataTables("考勤管理_考勤管理Table1").DataCols
                Tables("考勤管理_考勤管理Table1").Cols(col3.Name).TextAlign = TextAlignEnum.Center
            Next
            Forms("ERP界面").Controls("考勤管理label3").text = "扬州华泰" & Forms("ERP界面").Controls("考勤管理ComboBox1").value & "年" & e.Sender.value & "月份员工考勤表"
            Tables("考勤管理_考勤管理Table1").Cols("三十一").Visible = True
            ' AddDays(30) from day 1 is day 31, which exists in every month of this branch.
            Tables("考勤管理_考勤管理Table1").Cols("三十一").Caption = "日一二三四五六"(firstDay.AddDays(30).DayOfWeek) & "_" & Functions.Execute("数值转换", "三十一")
            Tables("考勤管理_考勤管理Table1").Cols("三十").Visible = True
            Tables("考勤管理_考勤管理Table1").Cols("三十").Caption = "日一二三四五六"(firstDay.AddDays(29).DayOfWeek) & "_" & Functions.Execute("数值转换", "三十")
            Tables("考勤管理_考勤管理Table1").Cols("二十九").Visible = True
            Tables("考勤管理_考勤管理Table1").Cols("二十九").Caption = "日一二三四五六"(firstDay.AddDays(28).DayOfWeek) & "_" & Functions.Execute("数值转换", "二十九")
        ElseIf e.Sender.value = 2 Then
            ' The February branch repeats the same load and formatting, then hides days 30 and 31.
            Tables("考勤管理_考勤管理Table1").Fill("SELECT * From {考勤} where 年份 = " & CInt(Forms("ERP界面").Controls("考勤管理ComboBox1").value) & " and 月份 = " & CInt(e.Sender.value) & "", "华泰内控系统-ERP", False)
            Tables("考勤管理_考勤管理Table1").SetColVisibleWidth("部门|70|人员|60|一|30|二|30|三|30|四|30|五|30|六|30|七|30|八|30|九|30|十|30|十一|30|十二|30|十三|30|十四|30|十五|30|十六|30|十七|30|十八|30|十九|30|二十|30|二十一|30|二十二|30|二十三|30|二十四|30|二十五|30|二十六|30|二十七|30|二十八|30|二十九|30|三十|30|三十一|30|出勤|40|出勤率|40|早退|40|迟到1|40|迟到2|45|迟到3|40|迟到4|40|迟到5|45|事假1|40")
            DataTables("考勤管理_考勤管理Table1").DataCols("迟到1").Caption = "迟到_总计"
            DataTables("考勤管理_考勤管理Table1").DataCols("迟到2").Caption = "迟到_5以内"
            DataTables("考勤管理_考勤管理Table1").DataCols("迟到3").Caption = "迟到_5-15"
            DataTables("考勤管理_考勤管理Table1").DataCols("迟到4").Caption = "迟到_15-30"
            DataTables("考勤管理_考勤管理Table1").DataCols("迟到5").Caption = "迟到_30以上"
            DataTables("考勤管理_考勤管理Table1").DataCols("事假1").Caption = "事假_次数"

            Tables("考勤管理_考勤管理Table1").AllowEdit = True
            With Tables("考勤管理_考勤管理Table1")
                .MergeMode = Foxtable.MergeModeEnum.Standard
                .MergeCols.Clear()
                .MergeCols.Add("部门")
                .MergeSort = "部门"
                .AllowMerge = True
            End With
            For j = day1 To day2
                For Each col3 In DataTables("考勤管理_考勤管理Table1").DataCols
                    If firstDay.AddDays(j - 1).Day = Functions.Execute("数值转换", col3.Name) Then
                        DataTables("考勤管理_考勤管理Table1").DataCols(col3.Name).Caption = "日一二三四五六"(firstDay.AddDays(j - 1).DayOfWeek) & "_" & Functions.Execute("数值转换", col3.Name)
                        DataTables("考勤管理_考勤管理Table1").BuildHeader()
                    End If
                Next
            Next
            For Each col In DataTables("考勤管理_考勤管理Table1").DataCols
                Tables("考勤管理_考勤管理Table1").Cols(col.Name).TextAlign = TextAlignEnum.Center
            Next

            Forms("ERP界面").Controls("考勤管理label3").text = "扬州华泰" & Forms("ERP界面").Controls("考勤管理ComboBox1").value & "年" & e.Sender.value & "月份员工考勤表"
            Tables("考勤管理_考勤管理Table1").Cols("三十一").Visible = False
            Tables("考勤管理_考勤管理Table1").Cols("三十").Visible = False
            ' Day 29 exists only in a leap year: for 2024 it is captioned and shown, while for
            ' 2023 it is hidden.
            If Date.IsLeapYear(Forms("ERP界面").Controls("考勤管理ComboBox1").value) Then
                Tables("考勤管理_考勤管理Table1").Cols("二十九").Caption = "日一二三四五六"(firstDay.AddDays(28).DayOfWeek) & "_" & Functions.Execute("数值转换", "二十九")
                Tables("考勤管理_考勤管理Table1").Cols("二十九").Visible = True
            Else
                Tables("考勤管理_考勤管理Table1").Cols("二十九").Visible = False
            End If
        End If

        ' This runs after whichever branch ran, or after none of them. year() and month() of 日期
        ' select the machine records for the same year and month.
        DataTables("考勤管理_考勤管理Table2").Fill("SELECT * From {考勤机} where year(日期) = " & CInt(Forms("ERP界面").Controls("考勤管理ComboBox1").value) & " And month(日期) = " & CInt(e.Sender.value) & "", "华泰内控系统-ERP", False)
        ' Only these six columns are listed for the clock-in table.
        Tables("考勤管理_考勤管理Table2").SetColVisibleWidth("登记号码|60|姓名|60|部门|80|日期|80|时间|180|迟到情况|180")

        DataTables("考勤管理_考勤管理Table2").AllowEdit = True
        Dim col1 As DataCol
        For Each col1 In DataTables("考勤管理_考勤管理Table2").DataCols
            ' Only the four listed columns are centered; 时间 and 迟到情况 keep their default alignment.
            ' Pipe wrapping again stops partial name matches.
            If "|登记号码|姓名|部门|日期|".Contains("|" & col1.Name & "|") Then
                Tables("考勤管理_考勤管理Table2").Cols(col1.Name).TextAlign = TextAlignEnum.Center
            End If

        Next

    End Sub

    ''' <summary>
    ''' The choices are rebuilt each time the combo box is entered, so months added to 考勤 since the
    ''' last visit appear.
    ''' </summary>
    Public Sub Enter_82d85201(ByVal e As Foxtable.ControlEventArgs)
'考勤管理的combobox2的Enter事件
        Dim sqlcommand1 As New Foxtable.SQLCommand
        Dim datatable1 As Foxtable.DataTable
        sqlcommand1.ConnectionName = "华泰内控系统-ERP"
        ' Every row of 考勤 is read, across all years, so the list holds any month value present in
        ' the table regardless of the year chosen in ComboBox1.
        sqlcommand1.CommandText = "SELECT * From {考勤}"
        datatable1 = sqlcommand1.ExecuteReader()
        ' Builds the combo list from the 月份 column of the fetched rows, with empty second and
        ' third arguments.
        e.Sender.ComboList = datatable1.GetComboListString("月份", "", "")

    End Sub

    Public Sub Click_82de7d10(ByVal e As Foxtable.ControlEventArgs)
'回上一行
        With Tables("车辆出入库_车辆出入库table1")
            '判断当前记录有没有被修改
            If .Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
                '判断记录指针是否已经在第一行
                If .Position <= 0 Then
                    ' Position counts from zero, so 0 is the top row; the message also shows the
                    ' current position.
                    MessageBox.Show("已经移动到最顶部! " & .Position)
                Else
                    ' Moves only the record pointer; no data is changed.
                    .Position = .Position - 1
                End If
            Else
                ' Any row state other than Unchanged, such as added or modified, blocks the move
                ' until the row is saved or its changes are undone.
                MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
            End If
        End With

    End Sub

End Module
