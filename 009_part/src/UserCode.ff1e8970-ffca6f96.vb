' Imports a spreadsheet of attendance punches and turns it into a monthly attendance sheet, and
' also provides the contract-table filter button handlers. Click_ff1e8970 merges the Excel rows
' into 考勤管理_考勤管理Table2 and drops rows already stored in 考勤机. For each person in Table1, it then
' counts lateness categories and writes a mark into each day's column from the punch times. A
' punch from another month rolls back both tables and ends the import. Option Compare Text makes
' the month and name comparisons below case-insensitive.
Option Compare Text
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports System.Drawing
Imports Foxtable
Imports Foxtable.Util
Imports Foxtable.Util.Printing
Imports Foxtable.Runtime
Imports Foxtable.Script
Imports Foxtable.Lib
Imports C1.Win.C1FlexGrid

Partial Public Module UserCode

#Region " 在这里为单据添加事件代码 "

    Sub Click_ff1e8970(e As ControlEventArgs)
        ' 停止界面重绘
        DataTables("考勤管理_考勤管理Table2").StopRedraw()

        ' Only a single .xls file can be picked, and nothing is imported unless the dialog returns
        ' OK and the user then confirms.
        Dim fd As New OpenFileDialog()
        fd.Filter = "Excel文件|*.xls"
        fd.Multiselect = False

        If fd.ShowDialog() = DialogResult.OK Then '如果已选择Excel文件
            Dim mr = MessageBox.Show("确定导入数据吗?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question) '弹出提问消息
            If mr = DialogResult.Yes Then '如果选择是才导入
                ' Reloads Table2 with only the rows whose [_identify] is null, so the merge builds
                ' on that set rather than on whatever was loaded before.
                DataTables("考勤管理_考勤管理Table2").Fill("Select * From [考勤机] where [_identify] is null", "华泰内控系统-ERP", False)

                Tables("考勤管理_考勤管理Table2").SetColVisibleWidth("登记号码|60|姓名|60|部门|80|日期|80|时间|180|迟到情况|180")

                Tables("考勤管理_考勤管理Table2").AllowEdit = True

                Dim merger As New Merger '创建合并对象
                merger.SourcePath = fd.FileName '要合并的数据源路径
                '合并数据
                merger.Format = "excel"
                'Excel文件中的工作表一定要加$字符
                merger.SourceTableName = "Sheet 1$"
                merger.DataTableName = "考勤管理_考勤管理Table2"
                ' Appends the rows of the worksheet "Sheet 1$" to Table2.
                merger.Merge()

                Dim cmd As New SQLCommand
                cmd.ConnectionName = "华泰内控系统-ERP"
                cmd.CommandText = "SELECT * From {考勤机}"
                ' dt holds every row of 考勤机 from the database. The loop below uses it to find
                ' punches that were imported before.
                Dim dt As Foxtable.DataTable = cmd.ExecuteReader()

                '删除重复行
                For Each drj As Foxtable.DataRow In DataTables("考勤管理_考勤管理Table2").Select("")
                    ' A punch is a duplicate when both its 登记号码 and its 日期 match a stored row.
                    ' Such a row is deleted so it is not counted again.
                    Dim stored = dt.Find("登记号码 = '" & drj("登记号码") & "' And 日期= #" & drj("日期") & "#")
                    If stored IsNot Nothing Then
                        drj.Delete()
                    End If
                Next

                For Each sheetRow As Row In Tables("考勤管理_考勤管理Table1")
                    ' Each count is the number of Table2 rows that have this person's name and one
                    ' lateness category.
                    sheetRow("迟到2") = Tables("考勤管理_考勤管理Table2").Compute("count([_Identify])", "迟到情况 = '5以内' And 姓名 = '" & sheetRow("人员") & "'")
                    sheetRow("迟到3") = Tables("考勤管理_考勤管理Table2").Compute("count([_Identify])", "迟到情况 = '5-15' And 姓名 = '" & sheetRow("人员") & "'")
                    sheetRow("迟到4") = Tables("考勤管理_考勤管理Table2").Compute("count([_Identify])", "迟到情况 = '15-30' And 姓名 = '" & sheetRow("人员") & "'")
                    sheetRow("迟到5") = Tables("考勤管理_考勤管理Table2").Compute("count([_Identify])", "迟到情况 = '30以上' And 姓名 = '" & sheetRow("人员") & "'")
                    For Each punchRow As Row In Tables("考勤管理_考勤管理Table2")

                        Dim rowMonth As String = Left(punchRow("日期"), 7)
                        ' The sheet's month is the ComboBox1 value, a dash, and the ComboBox2
                        ' value passed through 数值转换2. It is compared with the first seven
                        ' characters of the punch date.
                        Dim sheetMonth As Object = Forms("ERP界面").Controls("考勤管理ComboBox1").value & "-" & Functions.Execute("数值转换2", Forms("ERP界面").Controls("考勤管理ComboBox2").value)
                        ' This check runs inside the per-person loop, so the first mismatching
                        ' punch stops the whole import and keeps nothing.
                        If rowMonth <> sheetMonth Then
                            MessageBox.Show("当前表为" & Forms("ERP界面").Controls("考勤管理ComboBox1").value & "-" & Forms("ERP界面").Controls("考勤管理ComboBox2").value & ",导入的数据中有" & Left(punchRow("日期"), 4) & "-" & Functions.Execute("数值转换3", Mid(punchRow("日期"), 6, 2)) & "的数据" & ",请检查日期!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Question)
                            DataTables("考勤管理_考勤管理Table2").RejectChanges()
                            DataTables("考勤管理_考勤管理Table1").RejectChanges()
                            ' The import stops here, so nothing more is written to the rolled-back tables.
                            DataTables("考勤管理_考勤管理Table2").ResumeRedraw()
                            Exit Sub
                        Else

                            If sheetRow("人员") = punchRow("姓名") Then
                                ' Only an empty day cell is filled, so when a person has several
                                ' punch rows for one day, the first one processed sets the mark.
                                If sheetRow(Functions.Execute("数值转换1", Right(punchRow("日期"), 2))) = Nothing And punchRow("时间") IsNot Nothing Then
                                    If Len(punchRow("时间")) > 5 Then
                                        ' Times longer than five characters hold a first and a
                                        ' last punch. For "08:10 17:45" the first is before 8:25
                                        ' and the last is at or after 17:30, giving "√". For
                                        ' "08:30 17:00" the late test wins, giving "迟". For "08:10
                                        ' 17:00" the mark is "早".
                                        If CDate(Left(punchRow("时间"), 5)) < #8:25:00 AM# And CDate(Right(punchRow("时间"), 5)) >= #5:30:00 PM# Then
                                            sheetRow(Functions.Execute("数值转换1", Right(punchRow("日期"), 2))) = "√"
                                        ElseIf CDate(Left(punchRow("时间"), 5)) >= #8:25:00 AM# Then
                                            sheetRow(Functions.Execute("数值转换1", Right(punchRow("日期"), 2))) = "迟"
                                        ElseIf CDate(Right(punchRow("时间"), 5)) < #5:30:00 PM# Then
                                            sheetRow(Functions.Execute("数值转换1", Right(punchRow("日期"), 2))) = "早"
                                        End If
                                    ElseIf Len(punchRow("时间")) = 5 Then
                                        ' A single five-character time counts as one punch and is
                                        ' marked "一".
                                        sheetRow(Functions.Execute("数值转换1", Right(punchRow("日期"), 2))) = "一"
                                    End If
                                End If
                            End If

                        End If
                    Next
                Next
            End If

        End If
        ' Redraw is resumed here when the import finishes or is cancelled.
        DataTables("考勤管理_考勤管理Table2").ResumeRedraw()


    End Sub
    ''' <summary>
    ''' Focus moves to the contract table only when it has rows and is not already focused.
    ''' </summary>
    Sub Click_ffca6f96(e As ControlEventArgs)
        '先把表的焦点取消，否则焦点在子表，然后界面上的是父表，此时再点击筛选，筛选的就是子表的数据，控件只能作用于屏幕显示的表
        If Tables("合同管理_合同管理Table1").Focused = False And Tables("合同管理_合同管理Table1").Count <> 0 Then
            Tables("合同管理_合同管理Table1").Focus()
        End If

        '调用表单的Open方法
        Forms("高级筛选").Open(Integer.MaxValue, Integer.MaxValue)

    End Sub
    ''' <summary>
    ''' Sets the hover tooltip of the control that raised the event to the advanced-filter label.
    ''' </summary>
    Sub MouseEnter_ffca6f96(e As ControlEventArgs)
        e.Sender.ToolTip = "高级筛选"

    End Sub
#End Region


End Module
