' Event handlers for a personnel-record table. Grid cells can't be edited directly. When a column
' changes, birth date, sex, age and native place are derived from the ID number, and hire and
' leave dates yield a service length in years, months and days. Each row also carries a blank-cell
' counter: it is set when the row is added, adjusted on every tracked column change, and feeds a
' completeness percentage and a label colour on the entry form. Selecting a record refilters six
' child tables by its 工号, and double-clicks open forms chosen by column. Option Compare Text makes
' the module's "=" string comparisons case-insensitive.
Option Compare Text
Imports Foxtable
Imports Foxtable.Web.DataMVC
Imports Foxtable.Web.TaskCenter
Imports System.Windows.Forms
Imports Foxtable.Web

Public Module UserCode

	Sub PrepareEdit(e As RowColEventArgs)
		e.Cancel = True	'禁止直接编辑单元格。
	End Sub

	Sub DataColChanging(e As DataColEventArgs)
		If e.DataCol.Name = "年龄" Then
			' DataColChanging runs before the value is stored, so an age of 0 is swapped for null
			' here.
			If e.NewValue = 0 Then
				e.NewValue = Nothing
			End If
		End If
	End Sub

	''' <summary>
	''' After every change, steps run in this order: the ID number is checked, then the hire date is
	''' validated, then the handler switches on the column, and the completeness figures are updated
	''' last.
	''' </summary>
	Sub DataColChanged(e As DataColEventArgs)

		' Any column change re-enables button8 while the entry form is open.
		If Foxtable.GlobalProperties.Forms("人事档案录入").Opened Then
			GlobalProperties.Forms("人事档案录入").Controls("button8").enabled = True
		End If
		If e.DataCol.Name = "身份证号码" Then
			If e.DataRow.IsNull("身份证号码") Then
				e.DataRow.Item("出生日期") = Nothing
				e.DataRow.Item("性别") = Nothing
				e.DataRow.Item("籍贯") = Nothing
				e.DataRow.Item("年龄") = Nothing
			Else
				e.DataRow.Item("出生日期") = Foxtable.ChineseFunctions.ReadBirthDay(e.DataRow.Item("身份证号码"))
				e.DataRow.Item("性别") = Foxtable.ChineseFunctions.ReadSex(e.DataRow.Item("身份证号码"))
				' 出生日期 must already be set on the line above. Age is the server year minus the
				' birth year, so month and day are ignored.
				e.DataRow.Item("年龄") = Functions.Execute("服务器时间").Year - e.DataRow.Item("出生日期").Year
				Dim sql As New Foxtable.SQLCommand
				sql.ConnectionName = "华泰内控系统-ERP"
				' The whole region table is read on each ID change and searched by the first six
				' ID characters. If nothing matches, 籍贯 keeps its previous value.
				sql.CommandText = "SELECT DISTINCT * From {行政区域划分}"
				Dim Dt As DataTable = sql.ExecuteReader
				Dim RegionRow As DataRow = Dt.Find("身份证前六位 = '" & Strings.Left(e.DataRow.Item("身份证号码"), 6) & "'")
				If RegionRow IsNot Nothing Then
					e.DataRow.Item("籍贯") = RegionRow.Item("省") & RegionRow.Item("市") & RegionRow.Item("区县")
				End If
			End If
		End If

		'日期差====================

		If e.DataRow.Item("入职时间") > Functions.Execute("服务器时间") Then	'入职时间不能在今天之后
			' This check runs for every changed column, not only the hire date, and clears both
			' the hire date and 工龄.
			MessageBox.Show("【入职时间】不可大于【今天】,请重输【入职时间】!")
			e.DataRow.Item("入职时间") = Nothing
			e.DataRow.Item("工龄") = Nothing
		Else

			Dim HireDate As Date = e.DataRow.Item("入职时间")
			Dim LeaveDate As Date = e.DataRow.Item("离职时间").Adddays(1)
			Dim TodayDate As Date
			Dim Seniority As String
			Dim Years, Months, Days As Integer
			TodayDate = Functions.Execute("服务器时间").Adddays(1)

			Select Case e.DataCol.Name
				Case "入职时间"
					If e.DataRow.isnull("入职时间") Then
						e.DataRow.item("工龄") = Nothing

					ElseIf Not e.DataRow.isnull("入职时间") And Not e.DataRow.isnull("离职时间") Then
						If e.DataRow.Item("入职时间") > e.DataRow.Item("离职时间") Then
							MessageBox.Show("【入职时间】不可大于【离职时间】,请检查入职 离职时间!")
							e.DataRow.Item("入职时间") = Nothing
							e.DataRow.Item("工龄") = Nothing
						Else
							' DateDiff counts calendar boundaries, so years and months are
							' decremented when the anniversary isn't reached yet. Example: hire on
							' the 10th, effective end on the 25th fourteen months later. Months is
							' 14 and Years ends at 1, so Months becomes 2, and Days is the total
							' days minus the days up to 14 months after hire, which is 15. The
							' result is 1年2月15天.
							Years = DateDiff("yyyy", HireDate, LeaveDate)
							Months = DateDiff("m", HireDate, LeaveDate)
							Days = DateDiff("d", HireDate, LeaveDate)
							If HireDate.AddYears(Years) > LeaveDate Then
								Years = Years - 1
							End If
							If HireDate.AddMonths(Months) > LeaveDate Then
								Months = Months - 1
							End If
							Months = Months - 12 * Years
							Days = Days - DateDiff("d", HireDate, HireDate.AddMonths(Years * 12 + Months))

							Seniority = Years & "年" & Months & "月"
							Seniority = Seniority & Days & "天"
							e.DataRow.item("工龄") = Seniority
						End If
					ElseIf Not e.DataRow.isnull("入职时间") And e.DataRow.isnull("离职时间") Then
						' With no leave date, the same calculation is measured up to today plus
						' one day.
						Years = DateDiff("yyyy", HireDate, TodayDate)
						Months = DateDiff("m", HireDate, TodayDate)
						Days = DateDiff("d", HireDate, TodayDate)
						If HireDate.AddYears(Years) > TodayDate Then
							Years = Years - 1
						End If
						If HireDate.AddMonths(Months) > TodayDate Then
							Months = Months - 1
						End If
						Months = Months - 12 * Years
						Days = Days - DateDiff("d", HireDate, HireDate.AddMonths(Years * 12 + Months))

						Seniority = Years & "年" & Months & "月"
						Seniority = Seniority & Days & "天"
						e.DataRow.item("工龄") = Seniority
					End If

				Case "离职时间"
					If e.DataRow.isnull("入职时间") Then
						e.DataRow.item("工龄") = Nothing
					ElseIf Not e.DataRow.isnull("离职时间") And Not e.DataRow.isnull("入职时间") Then
						' This mirrors the hire-date branch, except that an invalid pair clears
						' the leave date instead of the hire date.
						If e.DataRow.Item("离职时间") < e.DataRow.Item("入职时间") Then
							MessageBox.Show("【离职时间】不可小于【入职时间】,请检查入职 离职时间!")
							e.DataRow.Item("离职时间") = Nothing
							e.DataRow.Item("工龄") = Nothing
						Else
							Years = DateDiff("yyyy", HireDate, LeaveDate)
							Months = DateDiff("m", HireDate, LeaveDate)
							Days = DateDiff("d", HireDate, LeaveDate)
							If HireDate.AddYears(Years) > LeaveDate Then
								Years = Years - 1
							End If
							If HireDate.AddMonths(Months) > LeaveDate Then
								Months = Months - 1
							End If
							Months = Months - 12 * Years
							Days = Days - DateDiff("d", HireDate, HireDate.AddMonths(Years * 12 + Months))

							Seniority = Years & "年" & Months & "月"
							Seniority = Seniority & Days & "天"
							e.DataRow.item("工龄") = Seniority
						End If
					ElseIf e.DataRow.isnull("离职时间") And Not e.DataRow.isnull("入职时间") Then
						Years = DateDiff("yyyy", HireDate, TodayDate)
						Months = DateDiff("m", HireDate, TodayDate)
						Days = DateDiff("d", HireDate, TodayDate)
						If HireDate.AddYears(Years) > TodayDate Then
							Years = Years - 1
						End If
						If HireDate.AddMonths(Months) > TodayDate Then
							Months = Months - 1
						End If
						Months = Months - 12 * Years
						Days = Days - DateDiff("d", HireDate, HireDate.AddMonths(Years * 12 + Months))

						Seniority = Years & "年" & Months & "月"
						Seniority = Seniority & Days & "天"
						e.DataRow.item("工龄") = Seniority
					End If

				Case "职位状态"
					If e.DataRow.Item("职位状态") = "离职" Then
						' 离 is 1 only for the 离职 status and null for every other status.
						e.DataRow.Item("离") = 1
					Else
						e.DataRow.Item("离") = Nothing
					End If
				Case "指纹编号"
					If e.DataRow.IsNull("指纹编号") = False Then
						Dim sql As New Foxtable.SQLCommand
						sql.ConnectionName = "华泰内控系统-ERP"
						' Counts database rows that already hold this fingerprint number, with
						' single quotes doubled. Any count above zero rejects the value.
						sql.CommandText = "Select DISTINCT Count(指纹编号) From {人事档案} WHERE 指纹编号 = '" & CStr(e.DataRow.Item("指纹编号")).Replace("'", "''") & "'"


						If sql.ExecuteScalar > 0 Then
							MessageBox.Show("该指纹编码已经存在,请重新输入")
							e.DataRow.Item("指纹编号") = Nothing
						End If
					End If
			End Select

			' These thirteen names are the 13 subtracted in the completeness formula and in
			' DataRowAdded, so changing this list means changing both constants.
			If "|详|调|合|离|员|离职时间|备注|系统密码|系统开启|系统在线与否|开启考勤|空白单元格|信息完整率|".Contains("|" & e.DataCol.Name & "|") = False Then

				' Only null-to-value and value-to-null changes move the counter; replacing one
				' value with another leaves it unchanged.
				If e.OldValue Is Nothing And e.NewValue IsNot Nothing Then
					e.DataRow.Item("空白单元格") -= 1
				ElseIf e.OldValue IsNot Nothing And e.NewValue Is Nothing Then
					e.DataRow.Item("空白单元格") += 1
				End If
				' Example with 43 columns, so 30 are tracked, and 7 blank: 23/30 rounds to 0.7667,
				' shown as 76.67%.
				e.DataRow.Item("信息完整率") = Math.Round((e.DataTable.DataCols.Count - 13 - e.DataRow.Item("空白单元格")) / (e.DataTable.DataCols.Count - 13), 4) * 100 & "%"

				If Foxtable.GlobalProperties.Forms("人事档案录入").Opened Then
					' More than 8 blank tracked cells turns the label red; otherwise it is blue.
					If e.DataRow.Item("空白单元格") > 8 Then
						GlobalProperties.Forms("人事档案录入").Controls("label16").forecolor = Color.Red
					Else
						GlobalProperties.Forms("人事档案录入").Controls("label16").forecolor = Color.Blue
					End If
				End If
			End If

		End If

	End Sub

	Sub DataRowAdded(e As DataRowEventArgs)
		' A new row starts with every tracked column (all but the 13 excluded ones) counted as
		' blank, and each tracked column that gets filled takes one off.
		e.DataRow.Item("空白单元格") = e.DataTable.DataCols.Count - 13
	End Sub

	Sub CurrentChanged(e As TableEventArgs)
		If Foxtable.GlobalProperties.Forms("人事档案录入").Opened Then

			Dim ContractTable As Table = GlobalProperties.Tables("人事档案录入_Table1")
			Dim MaterialTable As Table = GlobalProperties.Tables("人事档案录入_Table2")
			Dim ViolationTable As Table = GlobalProperties.Tables("人事档案录入_Table3")
			Dim WorkTable As Table = GlobalProperties.Tables("人事档案录入_Table4")
			Dim EducationTable As Table = GlobalProperties.Tables("人事档案录入_Table5")
			Dim FamilyTable As Table = GlobalProperties.Tables("人事档案录入_Table6")

			With e.Table
				If .Current Is Nothing Then
					' With no current record, the "False" filter hides every row in all six child
					' tables.
					ContractTable.Filter = "False"
					MaterialTable.Filter = "False"
					ViolationTable.Filter = "False"
					WorkTable.Filter = "False"
					EducationTable.Filter = "False"
					FamilyTable.Filter = "False"
				Else
					' Each child table links to the record through its own prefixed column holding
					' the 工号.
					MaterialTable.Filter = "物品领用_编号 = '" & .Current("工号") & "'"
					ContractTable.Filter = "劳动合同_工号 = '" & .Current("工号") & "'"
					ViolationTable.Filter = "交通违章记录_编号 = '" & .Current("工号") & "'"
					WorkTable.Filter = "工作经历_编号 = '" & .Current("工号") & "'"
					EducationTable.Filter = "教育经历_编号 = '" & .Current("工号") & "'"
					FamilyTable.Filter = "家庭关系_编号 = '" & .Current("工号") & "'"
				End If
			End With
		End If
	End Sub

	Sub PositionChanged(e As TableEventArgs)
		' Position is zero-based, hence the +1 for display.
		RibbonMenu.StatusBar.Message1 = "第" & CStr(e.Table.Position + 1) & "行,共" & e.Table.Rows.Count & "行"
	End Sub

	Sub BeforeResizeColumn(e As RowColPositionEventArgs)
		Dim ColName As String
		ColName = e.Table.Cols(e.Position).Name
		' Resizing is blocked only for these four columns.
		If ColName = "详" OrElse ColName = "调" OrElse ColName = "合" OrElse ColName = "离" Then
			e.Cancel = True
		End If
	End Sub

	Sub DoubleClick(e As RowColEventArgs)
		If e.Col.Name = "合" Then
			GlobalProperties.Forms("劳动合同").Open(Integer.MaxValue, Integer.MaxValue)

		ElseIf e.Col.Name = "离" Then
			' The status is read from the current row of 人事档案_人事档案Table1, not from e.Table.
			' Someone already marked 离职 can't be opened in 离退录入.
			If GlobalProperties.Tables("人事档案_人事档案Table1").Current("职位状态") = "离职" Then
				MessageBox.Show("该员工已离职!")
			Else
				GlobalProperties.Forms("离退录入").Open(Integer.MaxValue, Integer.MaxValue)
			End If
		ElseIf e.Col.Name = "调" Then
			GlobalProperties.Forms("人事调动录入").Open(Integer.MaxValue, Integer.MaxValue)
		Else
			' Double-clicking any other column opens the main entry form.
			GlobalProperties.Forms("人事档案录入").Open(Integer.MaxValue, Integer.MaxValue)
		End If
	End Sub

	Sub BeforeAttachFile(e As BeforeAttachFileEvents)
		Dim FileColName,RequiredFields As String
		Dim MyDataRow As Row
		FileColName = e.DataCol.Name
		Select Case FileColName
			Case "员工照片"
				RequiredFields = "区域|部门|岗位"
				MyDataRow = GlobalProperties.Tables("人事档案_人事档案Table1").Current
				' Every missing field gets its own message and sets Cancel. The loop doesn't stop
				' early, and SubFolder is still assigned after it.
				For Each StrName As String In RequiredFields.Split("|")
					If MyDataRow.IsNull(StrName) Then
						MessageBox.Show("【" & StrName & "】未填写", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
						e.Cancel = True
					End If
				Next

				' The photo goes under a region\department\post subfolder built from the current
				' row.
				e.SubFolder = MyDataRow.Item("区域") & "\" & MyDataRow.Item("部门") & "\" & MyDataRow.Item("岗位")
		End Select

	End Sub

	'右键菜单
	Sub BeforeShowContextMenu(e As BeforeShowContextMenuEventArgs)

		' Only right-clicks on a column header get the custom menu; other hit types keep the
		' default menu.
		If e.HitType = HitTypeEnum.ColHead Then
			e.ContextMenu = GlobalProperties.ContextMenus.Items("列快捷菜单")
		End If
	End Sub

End Module
