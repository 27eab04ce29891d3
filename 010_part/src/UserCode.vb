' Event handlers for a Foxtable form that keep a vehicle stock record read-only and keep its
' derived fields up to date. When the entry or exit date changes, DataColChanged checks the order
' of the two dates and recomputes the stocking duration. The duration runs to the exit date, or to
' the server time while the vehicle is still in stock. When the defect-code field changes, the
' handler rebuilds the defect names from a lookup table. CurrentChanged follows the current row of
' the 车辆出入库 table: it filters 库存车录入_Table1 to the matching 编号 and locks the edit controls once an
' exit date is set.
Option Compare Text
Public Module UserCode '当前窗体所在的模块名，此行不可删除也不可修改名称
'请将自定义的过程写在这，将窗体/表格/按钮中的事件拖到这里进行关联

	'窗体所绑定的表
	'以下所列的表（包含子表），您可以直接通过表名（已定义为全局对象变量）来使用它们
	'Table1 库存车录入_Table1

	'提示：可以双击【服务器资源管理器】中已创建好连接的表，代码窗口会自动创建一个表对象，并将此行注释粘贴到代码窗口。
	' ***************以下注释不可删除，否则 智能感知 将不可用***************
	'<Foxtable Database="企业资源管理" CreateDateTime="2025/6/25 15:55:44" UICulture="zh-Hans" Culture="0x0804" xmlns="http://tempuri.org/DatabaseSchema.xsd">
	'  <Table Name="库存车录入_Table1" />
	'</Foxtable>
	' ***************以上注释不可删除，否则 智能感知 将不可用***************


	'以下事件过程，可以通过双击相应的控件进入代码编辑区，您可以在相应的事件过程中编写自己的代码

	'准备编辑单元格，可以通过改变Cancel的值控制单元格是否允许编辑，如果设为True，则不允许编辑，设为False，则允许编辑
	Public Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs) '参数e包含事件所需的信息 ，如e.DataRow当前行，e.DataCol当前列

	' 默认锁定
	e.Cancel = True

End Sub

	'数据表中的字段值正在改变
	Public Sub DataColChanging(ByVal e As Foxtable.DataColEventArgs) '参数e包含事件所需的信息，如e.DataRow数据行，e.DataCol数据列，e.OldValue原来的值，e.NewValue将要设置的新值

	 '默认值改为空值
    If e.DataCol.IsNumeric AndAlso e.NewValue = 0 Then
        ' This runs before the value is stored, so a 0 in any numeric column, whether typed or set
        ' by code, is saved as null.
        e.NewValue = Nothing
    End If
End Sub

	'数据表中的字段值已改变
	Public Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs) '参数e包含事件所需的信息，如e.DataRow数据行，e.DataCol数据列，e.OldValue原来的值

	Dim 入库时间 As Date = e.DataRow("入库时间")
	Dim 出库时间 As Date = e.DataRow("出库时间")
	' This is the cutoff for vehicles still in stock; branches with an exit date use that date
	' instead.
	Dim 截止时间 As Date = Functions.Execute("服务器时间")

    Dim 比较时间 As Date
	Dim 月数 As Integer

    ' Only these three columns are handled, so the 库存时间 and 缺陷项目 values written below reach no
    ' case.
    Select Case e.DataCol.Name
        Case "入库时间"

			If e.DataRow.IsNull("入库时间") Then
				e.DataRow("库存时间") = Nothing

			ElseIf e.DataRow.IsNull("入库时间")=False And e.DataRow.IsNull("出库时间")=False Then
                ' An entry later than the exit is rejected: the user is warned, and both the entry
                ' time and the duration are cleared.
                If e.DataRow("入库时间") > e.DataRow("出库时间") Then
                    System.Windows.Forms.MessageBox.Show("【入库时间】不可大于【出库时间】,请检查出入库时间!")
                    e.DataRow("入库时间") = Nothing
					e.DataRow("库存时间") = Nothing
				Else
					' DateDiff("m") counts month boundaries crossed, so it can overshoot by one.
					' The step back below fixes that. For example, entry Jan 15 to cutoff Mar 10
					' gives 2, but Mar 15 is past Mar 10, so the months become 1.
					' A vehicle that has left is measured to its exit date.
					截止时间 = 出库时间
					月数 = DateDiff("m", 入库时间, 截止时间)
					比较时间 =入库时间.AddMonths( 月数)
					月数 = 月数-IIf(截止时间 < 比较时间, 1, 0)
					' 库存时间 holds whole months before the point and leftover days as two digits
					' after it. For example, 2 months and 5 days becomes the string "2.05", giving
					' 2.05; 15 days gives 2.15; 0 days gives just 2. The "0" added in the last
					' branch keeps 5 days from reading as 2.5.
					If (截止时间 - 入库时间.AddMonths(月数)).TotalDays = 0 Then
						e.DataRow("库存时间") = 月数
					ElseIf (截止时间 - 入库时间.AddMonths(月数)).TotalDays > 9 Then
						e.DataRow("库存时间") = CSng(月数 & "." & (截止时间 - 入库时间.AddMonths(月数)).TotalDays)
					Else
						e.DataRow("库存时间") = CSng(月数 & ".0" & (截止时间 - 入库时间.AddMonths(月数)).TotalDays)
					End If
				End If
				ElseIf e.DataRow.IsNull("入库时间")=False And e.DataRow.IsNull("出库时间")=True Then
                    月数 = DateDiff("m", 入库时间, 截止时间)
                    比较时间 = 入库时间.AddMonths(月数)
                    月数 = 月数 - IIf(截止时间 < 比较时间, 1, 0)
                    ' This uses the same encoding, but measured to the server time because no exit
                    ' date is recorded.
                    If (截止时间 - 入库时间.AddMonths(月数)).TotalDays = 0 Then
                        e.DataRow("库存时间") = 月数
                    ElseIf (截止时间 - 入库时间.AddMonths(月数)).TotalDays > 9 Then
                        e.DataRow("库存时间") = CSng(月数 & "." & (截止时间 - 入库时间.AddMonths(月数)).TotalDays)
                    Else
                        e.DataRow("库存时间") = CSng(月数 & ".0" & (截止时间 - 入库时间.AddMonths(月数)).TotalDays)
                    End If
                End If

        Case "出库时间"
         	' With both dates empty, there is nothing to measure.
         	If e.DataRow.IsNull("出库时间") And e.DataRow.IsNull("入库时间") Then
				e.DataRow("库存时间") = Nothing
			ElseIf e.DataRow.IsNull("出库时间") Then
                月数 = DateDiff("m", 入库时间, 截止时间)
                    比较时间 = 入库时间.AddMonths(月数)
                    月数 = 月数 - IIf(截止时间 < 比较时间, 1, 0)
                    ' The exit date was removed while the entry remains, so the vehicle counts as
                    ' in stock again and the duration runs to the server time.
                    If (截止时间 - 入库时间.AddMonths(月数)).TotalDays = 0 Then
                        e.DataRow("库存时间") = 月数
                    ElseIf (截止时间 - 入库时间.AddMonths(月数)).TotalDays > 9 Then
                        e.DataRow("库存时间") = CSng(月数 & "." & (截止时间 - 入库时间.AddMonths(月数)).TotalDays)
                    Else
                        e.DataRow("库存时间") = CSng(月数 & ".0" & (截止时间 - 入库时间.AddMonths(月数)).TotalDays)
                    End If
				ElseIf e.DataRow.IsNull("出库时间")=False And e.DataRow.IsNull("入库时间")=False Then
                ' An exit before the entry is rejected; the user is warned, and both the exit time
                ' and the duration are cleared.
                If e.DataRow("出库时间") < e.DataRow("入库时间") Then
                    System.Windows.Forms.MessageBox.Show("【出库时间】不可小于【入库时间】,请检查出入库时间!")
                    e.DataRow("出库时间") = Nothing
					e.DataRow("库存时间") = Nothing
				Else

                    月数 = DateDiff("m", 入库时间, 出库时间)
                    比较时间 = 入库时间.AddMonths(月数)
                    月数 = 月数 - IIf(出库时间 < 比较时间, 1, 0)
                    ' Here the exit date itself is the cutoff, so the result no longer depends on
                    ' the server time.
                    If (出库时间 - 入库时间.AddMonths(月数)).TotalDays = 0 Then
                        e.DataRow("库存时间") = 月数
                    ElseIf (出库时间 - 入库时间.AddMonths(月数)).TotalDays > 9 Then
                        e.DataRow("库存时间") = CSng(月数 & "." & (出库时间 - 入库时间.AddMonths(月数)).TotalDays)
                    Else
                        e.DataRow("库存时间") = CSng(月数 & ".0" & (出库时间 - 入库时间.AddMonths(月数)).TotalDays)
                    End If
                End If
				ElseIf e.DataRow.IsNull("出库时间")=False And e.DataRow.IsNull("入库时间")=True Then
                    ' Without an entry date, no duration can be computed.
                    e.DataRow("库存时间") = Nothing
                End If

			Case "缺陷项目简要"

            If e.DataRow("缺陷项目简要") <> "" Then '不为空时 执行
                Dim dr As Foxtable.DataRow = e.DataRow

                '获取记录数据
                Dim selectcommand As New Foxtable.SQLCommand
                selectcommand.ConnectionName = "华泰内控系统-ERP"

                ' The field holds comma-separated codes such as "A,B". 缺陷项目 is cleared first and
                ' then rebuilt, so names of removed codes do not linger.
                Dim lines() As String = e.DataRow("缺陷项目简要").split(",")
                dr("缺陷项目") = Nothing
                '遍历lines数组
                For i As Integer = 0 To lines.Length - 1

                    ' Doubling single quotes keeps a code that contains an apostrophe from ending
                    ' the SQL string literal early.
                    selectcommand.CommandText = "Select * From {参数设定} where 缺陷项目简要 = '" & lines(i).Replace("'", "''") & "'"
                    Dim model As Foxtable.DataTable
                    model = selectcommand.ExecuteReader()
                    Dim model_dr As Foxtable.DataRow '记录行
                    ' Only the first matching row is used; an item missing from 参数设定 is skipped.
                    If model.DataRows.Count > 0 Then
                    model_dr = model.DataRows(0)
                    ' Names are joined with "|". While the field is still empty, the result starts
                    ' with a bar, and Trim strips it, so codes A,B give "nameA|nameB".
                    dr("缺陷项目") = (dr("缺陷项目") & "|" & model_dr("缺陷项目")).trim("|")
                    End If

                Next
            End If

		End Select

End Sub

	'正在改变选定行
	Public Sub CurrentChanged(ByVal e As Foxtable.TableEventArgs) '参数e包含所需的事件信息，如e.Table是当前表，e.Position是当前行序号

	' Controls are only touched while the form is open and a row is current.
	If Forms("库存车录入").Opened = True AndAlso Tables("车辆出入库_车辆出入库table1").Current IsNot Nothing Then
	Dim fields As String = "textbox3|combobox2|datetimepicker3|datetimepicker4|checkedcombobox1"
	Dim strArr() As String = fields.Split("|")
	Dim field As String
	' A row with an exit date is treated as closed, and its entry controls are disabled.
	If Not Tables("车辆出入库_车辆出入库table1").Current.IsNull("出库时间") Then
		For Each field In strArr
		Forms("库存车录入").controls(field).Enabled = False
		Next
     Forms("库存车录入").controls("Button2").Enabled = False
Else
	Dim fields2 As String = "textbox3|combobox2|datetimepicker3|datetimepicker4|checkedcombobox1"
	Dim strArr2() As String = fields2.Split("|")
	Dim field2 As String
		For Each field2 In strArr2
		Forms("库存车录入").controls(field2).Enabled = True
		Next
End If
End If

' Filtering is kept apart from the locking above, so the table is still emptied when there is no
' current row.
If Forms("库存车录入").Opened = True Then
	Dim t1 As Table = Tables("库存车录入_Table1")

	Dim t2 As Table = Tables("车辆出入库_车辆出入库table1")
    If t2.Current Is Nothing Then
        ' The filter "False" matches no rows, so the form shows nothing.
        t1.Filter = "False"
    Else
        ' This links the form's table to the selected vehicle; for example, an _Identify of 42
        ' gives the filter "编号 = 42".
        t1.Filter = "编号 = " & Tables("车辆出入库_车辆出入库table1").Current("_Identify")

    End If

End If

End Sub

	'位置正在改变，数据浏览器、事件：PositionChang，PositionChanging在行序号改变时触发
	Public Sub PositionChanged(ByVal e As Foxtable.TableEventArgs) '参数e包含事件所需的信息，如e.Table是当前表
	' Position is zero-based, so the first row shows as 第1行.
	Foxtable.RibbonMenu.StatusBar.Message1 = "第" & e.Table.Position + 1 & "行,共" & e.Table.Rows.Count & "行"
End Sub

	'双击单元格，可以通过改变Cancel的值控制是否执行默认的进入编辑状态代码，如果设为True，则不会执行，设为False，则会执行
	Public Sub DoubleClick(ByVal e As Foxtable.RowColEventArgs) '参数e包含事件所需的信息，如e.DataRow当前行，e.DataCol当前列
		Forms("库存车录入").Open()
End Sub

End Module
