' Event handlers for a grid in which each row is one query condition: a field (查询项目), a comparison
' (比较), a value (查询内容) and a joining word (逻辑), which DataColChanged joins into a filter fragment
' in 公式. DataRowAdded fills defaults into the row before a new one, ChangeEdit keeps a spare row
' at the bottom, and BeforeDeleteDataRow keeps at least one row. Option Compare Text makes string
' tests such as the "Like" check case-insensitive.
Option Compare Text
Imports Foxtable
Imports Foxtable.Events
Imports Foxtable.Sys


Public Module UserCode

    Public Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
        ' The first row has no condition before it, so editing its 逻辑 cell is cancelled.
        If e.Col.Name = "逻辑" And Foxtable.GlobalProperties.CurrentTable.Position = 0 Then
            e.Cancel = True
        End If
    End Sub
    Public Sub ChangeEdit(ByVal e As Foxtable.ChangeEditEventArgs)
        '通过这两个事件可以自己控制实现单击增加一行
        '在数据视图的数据行编辑事件中键入如下代码实现
        If e.Row.Index = Tables(e.Table.Name).Count - 1 Then
            Dim r As Row
            r = Tables(e.Table.Name).Rows(Tables(e.Table.Name).Count - 1)
            For Each c As Col In Tables(e.Table.Name).Cols
                If r(c) IsNot Nothing Then
                    Tables(e.Table.Name).AddNew()
                    Return
                End If
            Next
        End If
    End Sub

    '当单元格的值发生变化时发生
    Public Sub DataColChanged(ByVal e As DataColEventArgs)
        Dim strColName As String = e.DataRow("查询项目")
        If e.DataCol.Name = "查询项目" Or e.DataCol.Name = "比较" Or e.DataCol.Name = "查询内容" Or e.DataCol.Name = "逻辑" Then
            ' 公式 is rebuilt only when field, value and comparison are all set.
            If e.DataRow("查询项目") <> Nothing And e.DataRow("查询内容") <> Nothing And e.DataRow("比较") <> Nothing Then
                If e.DataRow("比较") = "Like" Then '模糊查询，字符串时添加通配符
                    ' Example: 逻辑 "And", 查询项目 "名称", 比较 "Like" and 查询内容 "abc" give "And[名称] Like
                    ' '%abc%'", which matches abc anywhere in the value.
                    e.DataRow("公式") = e.DataRow("逻辑") & "[" & e.DataRow("查询项目") & "] " & e.DataRow("比较") & " " & "'" & "%" & e.DataRow("查询内容") & "%" & "'"
                ElseIf e.DataRow("比较") <> "Like" Then
                    ' Other comparisons quote the value unchanged: 比较 ">=" and 查询内容 "10" give
                    ' "And[名称] >= '10'".
                    e.DataRow("公式") = e.DataRow("逻辑") & "[" & e.DataRow("查询项目") & "] " & e.DataRow("比较") & " " & "'" & e.DataRow("查询内容") & "'"
                ElseIf Foxtable.DataTables(GlobalProperties.MainTable.Name).DataCols(strColName).IsDate Then
                    e.DataRow("公式") = e.DataRow("逻辑") & "[" & e.DataRow("查询项目") & "] " & e.DataRow("比较") & " #" & e.DataRow("查询内容") & "#"
                ElseIf Foxtable.DataTables(GlobalProperties.MainTable.Name).DataCols(strColName).IsNumeric Then
                    e.DataRow("公式") = e.DataRow("逻辑") & e.DataRow("查询项目") & e.DataRow("比较") & e.DataRow("查询内容")
                ElseIf Foxtable.DataTables(CurrentTable.DataTable.Name).DataCols(strColName).IsBoolean Then '布尔值时，不能用Like查询，只能用=
                    e.DataRow("公式") = e.DataRow("逻辑") & "[" & e.DataRow("查询项目") & "] " & "=" & e.DataRow("查询内容")
                End If
            End If
        End If

        ' This tests the table's current position, not the index of the changed row.
        If e.DataCol.Name = "查询项目" And e.DataRow("逻辑") = Nothing And Tables(e.DataTable.Name).Position <> 0 Then
            e.DataRow("逻辑") = "And"
        End If


        Dim strTableName As String = ProjectConfig.GetConfigValue("bm", "")

        If e.DataCol.Name = "查询项目" Then
            e.Cancel = True
            If e.NewValue IsNot Nothing Then

                ' The value column's drop-down is refilled with the values the chosen field holds
                ' in the table named by config key "bm". Because ComboList belongs to the column,
                ' every row shows the list for the field chosen most recently.
                Tables(e.DataTable.Name).Cols("查询内容").ComboList = _
                  Foxtable.DataTables(strTableName).GetComboListString(e.NewValue, "", "")

            End If
        End If

    End Sub


    Public Sub DataRowAdded(ByVal e As DataRowEventArgs)
        Dim strTableName As String = ProjectConfig.GetConfigValue("bm", "")

        ' Defaults go to the row before the new one, in the cells still empty (a loaded preset
        ' fills its rows first). With exactly two rows that is the first row, which gets no joining word.
        If e.DataTable.DataRows.Count > 2 Then
            If e.DataTable.DataRows(e.DataTable.DataRows.Count - 2).IsNull("比较") Then e.DataTable.DataRows(e.DataTable.DataRows.Count - 2)("比较") = "="
            If e.DataTable.DataRows(e.DataTable.DataRows.Count - 2).IsNull("逻辑") Then e.DataTable.DataRows(e.DataTable.DataRows.Count - 2)("逻辑") = "And"
            ' 工号 and 表名 are written every time, unlike 比较 and 逻辑, which are set only when empty.
            e.DataTable.DataRows(e.DataTable.DataRows.Count - 2)("工号") = Functions.Execute("登录用户人事信息")("工号")
            e.DataTable.DataRows(e.DataTable.DataRows.Count - 2)("表名") = strTableName
        ElseIf e.DataTable.DataRows.Count = 2 Then
            If e.DataTable.DataRows(e.DataTable.DataRows.Count - 2).IsNull("比较") Then e.DataTable.DataRows(e.DataTable.DataRows.Count - 2)("比较") = "="
            e.DataTable.DataRows(e.DataTable.DataRows.Count - 2)("工号") = Functions.Execute("登录用户人事信息")("工号")
            e.DataTable.DataRows(e.DataTable.DataRows.Count - 2)("表名") = strTableName
        End If

    End Sub

    Public Sub BeforeDeleteDataRow(ByVal e As DataRowEventArgs)
        ' Deleting the only remaining row is refused, so the grid is never empty.
        If e.DataTable.DataRows.Count = 1 Then
            e.Cancel = True
            Return

        End If
    End Sub

    Public Sub BeforeSelChange(ByVal e As Foxtable.CellRangeChangeEventArgs)
        If e.OldRange.RowSel <> e.NewRange.RowSel Then
            ' The bounds check skips -1 (no row selected) and any index past the last row.
            If e.OldRange.RowSel >= 0 AndAlso e.OldRange.RowSel < e.Table.Rows.Count Then
                Dim r As Row = e.Table.Rows(e.OldRange.RowSel)
                r.Save()
            End If
        End If
    End Sub

    Public Sub AfterSelChange(ByVal e As Foxtable.CellRangeChangeEventArgs)
        ' The same save runs again after the change, on the row that was left.
        If e.OldRange.RowSel <> e.NewRange.RowSel Then
            If e.OldRange.RowSel >= 0 AndAlso e.OldRange.RowSel < e.Table.Rows.Count Then
                Dim r As Row = e.Table.Rows(e.OldRange.RowSel)
                r.Save()
            End If
        End If
    End Sub


End Module
