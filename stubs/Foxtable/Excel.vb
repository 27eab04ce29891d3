' Stand-in for the host platform: its Excel work (grid export, template reports, merging a
' worksheet into a table), handed on to NPOI (.xls, HSSF).
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

Friend Module ExcelFiles
    Friend Function Open(path As String) As HSSFWorkbook
        Using s = IO.File.OpenRead(Host.LocalPath(path))
            Return New HSSFWorkbook(s)
        End Using
    End Function

    Friend Sub Save(book As IWorkbook, path As String)
        path = Host.LocalPath(path)
        Dim dir = IO.Path.GetDirectoryName(IO.Path.GetFullPath(path))
        If Not IO.Directory.Exists(dir) Then IO.Directory.CreateDirectory(dir)
        Using s = IO.File.Create(path)
            book.Write(s)
        End Using
    End Sub

    Friend Sub Put(cell As ICell, v As Object)
        If v Is Nothing OrElse IsDBNull(v) Then
            cell.SetCellValue("")
        ElseIf TypeOf v Is Date Then
            cell.SetCellValue(CDate(v).ToString(If(CDate(v).TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss")))
        ElseIf TypeOf v Is Boolean OrElse TypeOf v Is String Then
            cell.SetCellValue(v.ToString())
        Else
            cell.SetCellValue(CDbl(v))
        End If
    End Sub

    Friend Function Text(cell As ICell) As Object
        If cell Is Nothing Then Return Nothing
        Select Case cell.CellType
            Case CellType.Numeric
                If DateUtil.IsCellDateFormatted(cell) Then Return cell.DateCellValue
                Return cell.NumericCellValue
            Case CellType.Boolean : Return cell.BooleanCellValue
            Case CellType.Blank : Return Nothing
            Case CellType.Formula : Return cell.ToString()
        End Select
        Dim s = cell.StringCellValue
        Return If(s = "", Nothing, s)
    End Function
End Module

' Merges a worksheet's rows into a table, by column name.
Public Class Merger
    Public Property SourcePath As String
    Public Property Format As String = "excel"
    Public Property SourceTableName As String
    Public Property DataTableName As String
    Public Sub Merge()
        ' Format is never read: the source is always opened as an .xls workbook, unlike the
        ' platform's Merger, which chooses the kind of source by this setting.
        Dim book = ExcelFiles.Open(SourcePath)
        Dim sheet = book.GetSheet(SourceTableName.TrimEnd("$"c))
        If sheet Is Nothing Then sheet = book.GetSheetAt(0)
        Dim head = sheet.GetRow(sheet.FirstRowNum)
        Dim names = Enumerable.Range(0, head.LastCellNum).Select(Function(i) CStr(ExcelFiles.Text(head.GetCell(i)) & "")).ToList()
        Dim t = GlobalProperties.DataTables(DataTableName)
        For k = sheet.FirstRowNum + 1 To sheet.LastRowNum
            Dim x = sheet.GetRow(k)
            If x Is Nothing Then Continue For
            Dim r = t.AddNew()
            For i = 0 To names.Count - 1
                If t.DataCols.Contains(names(i)) Then r(names(i)) = ExcelFiles.Text(x.GetCell(i))
            Next
        Next
    End Sub
End Class

Namespace XLS
    ' A report built from a template workbook. The template's first cell names the table, as
    ' <表名>; a cell [列名] takes that column of the table's current row, and a row whose cells
    ' are [关系名.列名] repeats once for each of the current row's child rows through the relation.
    Public Class Book
        Private ReadOnly book As HSSFWorkbook
        Public Sub New(template As String)
            book = ExcelFiles.Open(template)
        End Sub

        Public Sub Build()
            For s = 0 To book.NumberOfSheets - 1
                Dim sheet = book.GetSheetAt(s)
                Dim first = sheet.GetRow(0)?.GetCell(0)
                Dim name = If(first Is Nothing, "", first.ToString())
                If Not (name.StartsWith("<") AndAlso name.EndsWith(">")) Then Continue For
                Dim row = GlobalProperties.Tables(name.Trim("<"c, ">"c)).Current
                first.SetCellValue("")
                Dim k = 0
                While k <= sheet.LastRowNum
                    Dim x = sheet.GetRow(k)
                    k += 1
                    If x Is Nothing Then Continue While
                    Dim cells = x.Cells.Select(Function(c) Tuple.Create(c.ColumnIndex, Field(c), c.ToString())).ToList()
                    Dim rel = cells.Select(Function(c) c.Item2).FirstOrDefault(Function(f) f IsNot Nothing AndAlso f.Contains("."))
                    If rel IsNot Nothing Then
                        Dim children = Host.Children(rel.Split("."c)(0), row)
                        If children.Count > 1 AndAlso k <= sheet.LastRowNum Then sheet.ShiftRows(k, sheet.LastRowNum, children.Count - 1)
                        For j = 0 To Math.Max(children.Count, 1) - 1
                            Dim target = If(j = 0, x, sheet.CreateRow(k - 1 + j))
                            For Each c In cells
                                Dim cell = If(target.GetCell(c.Item1), target.CreateCell(c.Item1))
                                If c.Item2 Is Nothing Then
                                    cell.SetCellValue(c.Item3)
                                Else
                                    ExcelFiles.Put(cell, If(children.Count = 0, Nothing, Value(children(j), c.Item2.Substring(c.Item2.IndexOf("."c) + 1))))
                                End If
                            Next
                        Next
                        k += Math.Max(children.Count - 1, 0)
                    Else
                        For Each c In cells
                            If c.Item2 IsNot Nothing Then ExcelFiles.Put(x.GetCell(c.Item1), If(row Is Nothing, Nothing, Value(row.DataRow, c.Item2)))
                        Next
                    End If
                End While
            Next
        End Sub

        Private Shared Function Value(r As DataRow, col As String) As Object
            Return If(r.IsNull(col), Nothing, r(col))
        End Function

        Private Shared Function Field(c As ICell) As String
            If c Is Nothing OrElse c.CellType <> CellType.String Then Return Nothing
            Dim s = c.StringCellValue
            Return If(s.StartsWith("[") AndAlso s.EndsWith("]"), s.Substring(1, s.Length - 2), Nothing)
        End Function

        Public Sub Save(path As String)
            ExcelFiles.Save(book, path)
        End Sub
    End Class
End Namespace
