' Stand-in for the host platform: Table, Row and Col, the grid's view of a DataTable (its filter,
' sort, shown rows, current position and column layout). Grids need not be drawn here.
Public Enum TextAlignEnum
    General = 0
    Left = 1
    Center = 2
    Right = 3
End Enum

Public Enum MergeModeEnum
    None = 0
    Standard = 1
    Vertical = 2
    Free = 3
End Enum

Public Class Table
    Implements IEnumerable(Of Row)
    Public ReadOnly Property Name As String
    Public ReadOnly Property DataTable As DataTable
    Friend Shown As New List(Of DataRow)
    Private _filter As String = ""
    Private _sort As String = ""
    Private _position As Integer = -1
    Private ReadOnly colMap As New Dictionary(Of String, Col)(StringComparer.OrdinalIgnoreCase)
    Public Property AllowEdit As Boolean = True
    Public Property Visible As Boolean = True
    Public Property UseVisualStyle As Boolean
    Public Property SysStyles As Object
    Public Property ColSel As Integer
    Public Property RowSel As Integer
    Public Property MergeMode As MergeModeEnum
    Public Property AllowMerging As Boolean
    Public Property Focused As Boolean
    Public Property Redrawing As Boolean = True
    Public Property Frozen As Integer
    Public Property MergeCols As New List(Of String)
    Public Property MergeSort As String = ""
    Public Property AllowMerge As Boolean
    Public Property EnterKeyActionDown As Boolean
    Public Property AutoAddNew As Boolean
    Public ReadOnly Property Grid As New GridOptions()

    ''' <summary>
    ''' Does nothing here, unlike the platform's Table.AutoSizeCols, which fits each column's width
    ''' to its content.
    ''' </summary>
    Public Sub AutoSizeCols(Optional mode As Integer = 0)
    End Sub

    ''' <summary>
    ''' Does nothing here, unlike the platform's Table.AutoSizeRows, which fits each row's height to
    ''' its content.
    ''' </summary>
    Public Sub AutoSizeRows(Optional mode As Integer = 0)
    End Sub

    ' The selected rows: from the current row (Position) to RowSel, the other end of the range.
    Public ReadOnly Property TopRow As Integer
        Get
            Return Math.Min(_position, RowSel)
        End Get
    End Property

    Public ReadOnly Property BottomRow As Integer
        Get
            Return Math.Max(_position, RowSel)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of Row) Implements IEnumerable(Of Row).GetEnumerator
        Return Rows.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Rows.GetEnumerator()
    End Function

    ' Writes the shown rows and visible columns, captions first, to a worksheet of an .xls file.
    Public Sub SaveExcel(path As String, sheet As String, Optional options As Object = Nothing)
        Dim book As New NPOI.HSSF.UserModel.HSSFWorkbook()
        Dim ws = book.CreateSheet(sheet)
        Dim cols = Me.Cols.Where(Function(c) c.Visible).ToList()
        Dim head = ws.CreateRow(0)
        For i = 0 To cols.Count - 1
            head.CreateCell(i).SetCellValue(cols(i).Caption)
        Next
        For k = 0 To Shown.Count - 1
            Dim x = ws.CreateRow(k + 1)
            For i = 0 To cols.Count - 1
                ExcelFiles.Put(x.CreateCell(i), If(Shown(k).IsNull(cols(i).Name), Nothing, Shown(k)(cols(i).Name)))
            Next
        Next
        ExcelFiles.Save(book, path)
    End Sub

    Public Sub New(name As String, table As DataTable)
        Me.Name = name : DataTable = table
        Shown = DataTable.Select("", "")
        _position = If(Shown.Count > 0, 0, -1)
        _row = Current?.DataRow
    End Sub

    Public Property Filter As String
        Get
            Return _filter
        End Get
        Set(value As String)
            _filter = If(value, "")
            Refresh()
        End Set
    End Property

    Public Property Sort As String
        Get
            Return _sort
        End Get
        Set(value As String)
            _sort = If(value, "")
            Refresh()
        End Set
    End Property

    ' Loading the table's data shows all of it: the filter is cleared without a rebuild of its own.
    Friend Sub ClearFilter()
        _filter = ""
    End Sub

    ' Rebuilds the shown rows from the filter and sort; keeps the current row where it can. When
    ' the current row was deleted, the row that takes its place (or the new last row) is current.
    Friend Sub Refresh()
        Dim cur = Current
        Shown = DataTable.Select(_filter, _sort)
        Dim i = If(cur Is Nothing, -1, Shown.IndexOf(cur.DataRow))
        Dim gone = cur IsNot Nothing AndAlso (cur.RowState = DataRowState.Deleted OrElse cur.RowState = DataRowState.Detached)
        If i < 0 Then i = If(gone, Math.Min(_position, Shown.Count - 1), If(Shown.Count > 0, 0, -1))
        MoveTo(i, True)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Shown.Count
        End Get
    End Property

    Public ReadOnly Property Rows As New RowCollection(Me)

    Public ReadOnly Property Cols As New ColCollection(Me)

    Friend Function ColOf(name As String) As Col
        Dim c As Col = Nothing
        If Not colMap.TryGetValue(name, c) Then
            Dim dc = DataTable.DataCols(name)
            If dc Is Nothing Then Return Nothing
            c = New Col(Me, dc)
            colMap(name) = c
        End If
        Return c
    End Function

    Public Property Position As Integer
        Get
            Return _position
        End Get
        Set(value As Integer)
            MoveTo(value, False)
        End Set
    End Property

    ' The row the events were last raised for: another row at the same index raises them again.
    Private _row As DataRow

    Private Sub MoveTo(i As Integer, quiet As Boolean)
        If i >= Shown.Count Then i = Shown.Count - 1
        If i < -1 Then i = -1
        Dim old = _position
        Dim row = If(i >= 0, Shown(i), Nothing)
        If old = i AndAlso quiet AndAlso row Is _row Then Exit Sub
        Dim e As New CellRangeChangeEventArgs(Me, old, i)
        If Not quiet Then Host.RaiseTable(DataTable, "BeforeSelChange", e)
        If e.Cancel Then Exit Sub
        _position = i
        _row = row
        RowSel = i
        RaiseCurrent()
        If Not quiet Then Host.RaiseTable(DataTable, "AfterSelChange", e)
    End Sub

    ' Tells the table's part where the cursor is now.
    Friend Sub RaiseCurrent()
        Host.RaiseTable(DataTable, "PositionChanged", New TableEventArgs(Me))
        Host.RaiseTable(DataTable, "CurrentChanged", New TableEventArgs(Me))
    End Sub

    Public ReadOnly Property Current As Row
        Get
            Return If(_position >= 0 AndAlso _position < Shown.Count, New Row(Me, Shown(_position)), Nothing)
        End Get
    End Property

    Friend Sub Added(r As DataRow)
        Shown.Add(r)
        MoveTo(Shown.Count - 1, False)
    End Sub

    Public Function AddNew() As Row
        DataTable.AddNew()
        Return Current
    End Function

    Public Sub Save()
        DataTable.Save()
    End Sub

    Public Function Compute(expression As String, Optional filter As String = "") As Object
        Return DataTable.Compute(expression, filter)
    End Function

    Public Function Find(value As Object, start As Integer, col As String, Optional partialMatch As Boolean = True, Optional sensitive As Boolean = False, Optional forward As Boolean = True) As Integer
        For k = 0 To Shown.Count - 1
            Dim i = If(forward, start + k, start - k)
            If i < 0 OrElse i >= Shown.Count Then Exit For
            Dim s = CStr(Shown(i)(col) & "")
            ' The sensitive argument is never read: a partial match always ignores case and a
            ' whole match always compares exactly, unlike the platform, where sensitive chooses
            ' whether case counts.
            If If(partialMatch, s.IndexOf(CStr(value), StringComparison.OrdinalIgnoreCase) >= 0, s = CStr(value)) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Only top and left are used: bottom and right are ignored, so no range of rows or columns is
    ''' selected, unlike the platform's Table.Select, which selects the whole block between the two
    ''' corners.
    ''' </summary>
    Public Function [Select](Optional top As Integer = 0, Optional left As Integer = 0, Optional bottom As Integer = -1, Optional right As Integer = -1) As Boolean
        Position = top
        ColSel = left
        Return True
    End Function

    Public Function GetComboListString(col As String, Optional filter As String = "") As String
        Return DataTable.GetComboListString(col, filter)
    End Function

    Public Sub SetColVisibleWidth(spec As String)
        ' The spec is "col|width|col|width…": the named columns are shown, in that order, the rest hidden.
        Dim bits = spec.Split("|"c)
        Dim shownCols As New List(Of String)
        For k = 0 To bits.Length - 2 Step 2
            shownCols.Add(bits(k))
            Dim c = ColOf(bits(k))
            If c IsNot Nothing Then c.Width = Val(bits(k + 1)) : c.Visible = True
        Next
        For Each dc In DataTable.DataCols
            If Not shownCols.Contains(dc.Name, StringComparer.OrdinalIgnoreCase) Then ColOf(dc.Name).Visible = False
        Next
        Cols.Order = shownCols.Concat(DataTable.DataCols.Select(Function(d) d.Name).Where(Function(n) Not shownCols.Contains(n, StringComparer.OrdinalIgnoreCase))).ToList()
    End Sub

    Public Function GetColVisibleWidth() As String
        Return String.Join("|", Cols.Where(Function(c) c.Visible).Select(Function(c) c.Name & "|" & c.Width))
    End Function

    Public Sub Focus()
        Host.Focus(Me)
    End Sub

    Public Sub StopRedraw()
        Redrawing = False
    End Sub

    Public Sub ResumeRedraw()
        Redrawing = True
    End Sub

    ''' <summary>
    ''' Does nothing here, unlike the platform's BuildHeader, which rebuilds the grid's header,
    ''' including multi-level headers built from the column captions.
    ''' </summary>
    Public Sub BuildHeader()
    End Sub

    Public Sub Fill(sql As String, connectionName As String, Optional append As Boolean = False)
        DataTable.Fill(sql, connectionName, append)
    End Sub

    Public Sub Load(Optional async As Boolean = False)
        DataTable.Load(async)
    End Sub

    Public ReadOnly Property HasChanges As Boolean
        Get
            Return DataTable.HasChanges
        End Get
    End Property

    Public Sub RejectChanges()
        DataTable.RejectChanges()
    End Sub

    Public Function DeleteFor(filter As String) As Integer
        Return DataTable.DeleteFor(filter)
    End Function

    Public Property LoadFilter As String
        Get
            Return DataTable.LoadFilter
        End Get
        Set(value As String)
            DataTable.LoadFilter = value
        End Set
    End Property
End Class

Public Class GridOptions
    Public Property ExtendLastCol As Boolean
End Class

Public Class RowCollection
    Implements IEnumerable(Of Row)
    Private ReadOnly t As Table
    Friend Sub New(t As Table)
        Me.t = t
    End Sub
    Default Public ReadOnly Property Item(index As Integer) As Row
        Get
            Return New Row(t, t.Shown(index))
        End Get
    End Property
    Public ReadOnly Property Count As Integer
        Get
            Return t.Shown.Count
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator(Of Row) Implements IEnumerable(Of Row).GetEnumerator
        Return t.Shown.Select(Function(r) New Row(t, r)).ToList().GetEnumerator()
    End Function
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

Public Class ColCollection
    Implements IEnumerable(Of Col)
    Private ReadOnly t As Table
    Friend Order As List(Of String)
    Friend Sub New(t As Table)
        Me.t = t
    End Sub
    Private Function All() As List(Of Col)
        Dim names = t.DataTable.DataCols.Select(Function(d) d.Name).ToList()
        If Order IsNot Nothing Then names = Order.Where(Function(n) names.Contains(n, StringComparer.OrdinalIgnoreCase)).Concat(names.Where(Function(n) Not Order.Contains(n, StringComparer.OrdinalIgnoreCase))).ToList()
        Return names.Select(Function(n) t.ColOf(n)).ToList()
    End Function
    Default Public ReadOnly Property Item(name As String) As Col
        Get
            Return t.ColOf(name)
        End Get
    End Property
    Default Public ReadOnly Property Item(index As Integer) As Col
        Get
            Return All()(index)
        End Get
    End Property
    Public ReadOnly Property Count As Integer
        Get
            Return All().Count
        End Get
    End Property
    Public Function Contains(name As String) As Boolean
        Return t.DataTable.DataCols.Contains(name)
    End Function
    Public Function GetEnumerator() As IEnumerator(Of Col) Implements IEnumerable(Of Col).GetEnumerator
        Return All().GetEnumerator()
    End Function
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

Public Class Col
    Public ReadOnly Property Table As Table
    Private ReadOnly _name As String
    Public Property Visible As Boolean = True
    Public Property Width As Integer = 80
    Public Property AllowEdit As Boolean = True
    Public Property ComboList As String = ""
    Public Property TextAlign As TextAlignEnum
    Public Property UsetBuildInEditor As Boolean = True
    Public Property AllowDirectType As Boolean = True
    Friend Sub New(t As Table, dc As DataCol)
        Table = t : _name = dc.Name
    End Sub
    ' The column of the table's data as it is now: Fill and Load replace the data underneath.
    Public ReadOnly Property DataCol As DataCol
        Get
            Return Table.DataTable.DataCols(_name)
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property
    Public Property Caption As String
        Get
            Return DataCol.Caption
        End Get
        Set(value As String)
            DataCol.Caption = value
        End Set
    End Property
    Public ReadOnly Property Index As Integer
        Get
            Return Table.Cols.ToList().FindIndex(Function(c) c.Name = Name)
        End Get
    End Property
End Class

Public Class Row
    Public ReadOnly Property Table As Table
    Public ReadOnly Property DataRow As DataRow
    Friend Sub New(t As Table, r As DataRow)
        Table = t : DataRow = r
    End Sub
    Default Public Property Item(name As String) As Object
        Get
            Return DataRow(name)
        End Get
        Set(value As Object)
            DataRow(name) = value
        End Set
    End Property
    Default Public Property Item(col As Col) As Object
        Get
            Return DataRow(col.Name)
        End Get
        Set(value As Object)
            DataRow(col.Name) = value
        End Set
    End Property
    Default Public Property Item(index As Integer) As Object
        Get
            Return DataRow(Table.Cols(index).Name)
        End Get
        Set(value As Object)
            DataRow(Table.Cols(index).Name) = value
        End Set
    End Property
    Public ReadOnly Property Index As Integer
        Get
            Return Table.Shown.IndexOf(DataRow)
        End Get
    End Property
    Public Function IsNull(name As String) As Boolean
        Return DataRow.IsNull(name)
    End Function
    Public Sub Save()
        DataRow.Save()
    End Sub
    Public Sub Delete()
        DataRow.Delete()
    End Sub
    Public Sub Reject()
        DataRow.Reject()
    End Sub
    Public ReadOnly Property RowState As DataRowState
        Get
            Return DataRow.RowState
        End Get
    End Property
End Class
