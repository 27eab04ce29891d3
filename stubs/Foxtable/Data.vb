' Stand-in for the host platform: DataTable, DataRow and DataCol over System.Data. Values read
' from an empty cell come back as the column type's default ("" / 0 / #12:00:00 AM# / False),
' as the parts compare them directly; a Yes/No cell holds False, never Null; setting a value
' raises DataColChanging and DataColChanged.
Imports System.Data

Public Enum DataRowState
    Detached = 1
    Unchanged = 2
    Added = 4
    Deleted = 8
    Modified = 16
End Enum

Public Class DataTable
    Friend Base As System.Data.DataTable
    Friend Source As String
    Friend Connection As String
    Friend Part As Type
    Friend ReadOnly Wrappers As New Dictionary(Of System.Data.DataRow, DataRow)
    Public Property Name As String
    Public Property LoadFilter As String = ""
    ''' <summary>
    ''' Nothing in this stub reads AllowEdit, so setting it to False blocks no edit, unlike
    ''' Foxtable, where it makes the table's data read-only.
    ''' </summary>
    Public Property AllowEdit As Boolean = True
    Private ReadOnly styles As New Dictionary(Of String, CellStyle)(StringComparer.OrdinalIgnoreCase)
    ' Columns a new row numbers as the prefix and its key (Project.xml: <Col prefix=>).
    Friend ReadOnly Prefixes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property SysStyles(name As String) As CellStyle
        Get
            If Not styles.ContainsKey(name) Then styles(name) = New CellStyle With {.Name = name}
            Return styles(name)
        End Get
    End Property

    ''' <summary>
    ''' Does nothing in this stub, whereas Foxtable rebuilds the column headers shown for this table
    ''' here.
    ''' </summary>
    Public Sub BuildHeader()
    End Sub

    ''' <summary>
    ''' Both redraw calls are empty in this stub, so nothing is suspended, unlike Foxtable, where
    ''' StopRedraw halts redrawing of the tables bound to this one until ResumeRedraw.
    ''' </summary>
    Public Sub StopRedraw()
    End Sub

    Public Sub ResumeRedraw()
    End Sub

    ' Sets the column to the value in every row the filter takes.
    Public Sub ReplaceFor(col As String, value As Object, Optional filter As String = "")
        For Each r In [Select](filter)
            r(col) = value
        Next
    End Sub
    Public ReadOnly Property DataCols As New DataColCollection(Me)
    Public ReadOnly Property DataRows As New DataRowCollection(Me)

    Public Sub New(name As String, Optional base As System.Data.DataTable = Nothing)
        Me.Name = name
        Me.Base = If(base, New System.Data.DataTable(name))
        EnsureKey()
    End Sub

    Private Sub EnsureKey()
        If Not Base.Columns.Contains("_Identify") Then
            Dim c = Base.Columns.Add("_Identify", GetType(Integer))
            Dim n = -1
            For Each r As System.Data.DataRow In Base.Rows
                r("_Identify") = n : n -= 1
            Next
            Base.AcceptChanges()
        End If
    End Sub

    Friend Function Wrap(r As System.Data.DataRow) As DataRow
        If r Is Nothing Then Return Nothing
        Dim w As DataRow = Nothing
        If Not Wrappers.TryGetValue(r, w) Then
            w = New DataRow(Me, r)
            Wrappers(r) = w
        End If
        Return w
    End Function

    Friend Sub Replace(data As System.Data.DataTable, Optional append As Boolean = False)
        Wrappers.Clear()
        If append Then
            Base.Merge(data, False, MissingSchemaAction.Add)
        Else
            Base = data
        End If
        EnsureKey()
        Host.Reset(Me)
    End Sub

    Public Function AddNew(Optional count As Integer = 1) As DataRow
        Dim r = Base.NewRow()
        r("_Identify") = NextId()
        For Each c In Base.Columns.Cast(Of DataColumn)().Where(Function(x) x.DataType Is GetType(Boolean))
            r(c) = False
        Next
        For Each p In Prefixes
            r(p.Key) = p.Value & r("_Identify")
        Next
        Dim w = New DataRow(Me, r)
        Dim e As New DataRowEventArgs(Me, w)
        Host.RaiseTable(Me, "DataRowAdding", e)
        Base.Rows.Add(r)
        Wrappers(r) = w
        Host.RaiseTable(Me, "DataRowAdded", e)
        Host.Added(Me, w)
        Return w
    End Function

    ' The key a new row gets: one past the largest held here or in its table of the data source.
    Private Function NextId() As Integer
        Dim n = 0
        For Each r As System.Data.DataRow In Base.Rows
            Dim v = If(r.RowState = System.Data.DataRowState.Deleted, r("_Identify", DataRowVersion.Original), r("_Identify"))
            If Not IsDBNull(v) Then n = Math.Max(n, CInt(v))
        Next
        If Source IsNot Nothing AndAlso Connection IsNot Nothing Then
            Dim m = Db.Scalar(Connection, "SELECT max(_Identify) FROM [" & Source & "]")
            If Not IsDBNull(m) AndAlso m IsNot Nothing Then n = Math.Max(n, CInt(m))
        End If
        Return n + 1
    End Function

    Public Function Find(filter As String, Optional sort As String = "") As DataRow
        Dim rs = Base.Select(filter, sort)
        Return If(rs.Length = 0, Nothing, Wrap(rs(0)))
    End Function

    ' The rows the filter takes, in the table's own order unless a sort is given.
    Public Function [Select](filter As String, Optional sort As String = "") As List(Of DataRow)
        Dim rows As IEnumerable(Of System.Data.DataRow) = Base.Select(filter, sort)
        If sort = "" Then rows = Base.Rows.Cast(Of System.Data.DataRow)().Where(AddressOf New HashSet(Of System.Data.DataRow)(rows).Contains)
        Return rows.Select(Function(r) Wrap(r)).ToList()
    End Function

    Public Function Compute(expression As String, Optional filter As String = "") As Object
        Return Base.Compute(expression, filter)
    End Function

    Public Function GetComboListString(col As String, Optional filter As String = "", Optional sort As String = "") As String
        Dim seen As New List(Of String)
        For Each r In Base.Select(filter, sort)
            Dim v = If(IsDBNull(r(col)), "", r(col).ToString())
            If v <> "" AndAlso Not seen.Contains(v) Then seen.Add(v)
        Next
        Return String.Join("|", seen)
    End Function

    Public Function DeleteFor(filter As String) As Integer
        Dim rs = Base.Select(filter)
        For Each r In rs
            Wrap(r).Delete()
        Next
        Return rs.Length
    End Function

    Public ReadOnly Property HasChanges As Boolean
        Get
            Return Base.GetChanges() IsNot Nothing
        End Get
    End Property

    Public Sub RejectChanges()
        Base.RejectChanges()
        Host.Reset(Me)
    End Sub

    Public Sub Load(Optional async As Boolean = False)
        If Source Is Nothing Then Exit Sub
        Dim sql = "SELECT * FROM [" & Source & "]" & If(LoadFilter & "" = "", "", " WHERE " & LoadFilter)
        For Each t In Host.TableMap.Values.Where(Function(x) x.DataTable Is Me)
            t.ClearFilter()
        Next
        Replace(Db.Query(Connection, sql))
    End Sub

    Public Sub Fill(sql As String, connectionName As String, Optional append As Boolean = False)
        Connection = connectionName
        Dim m = System.Text.RegularExpressions.Regex.Match(sql, "from\s+[\{\[]([^}\]]+)[\}\]]", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If m.Success Then Source = m.Groups(1).Value
        Replace(Db.Query(connectionName, sql), append)
    End Sub

    Public Sub Save()
        For Each r In Base.Rows.Cast(Of System.Data.DataRow)().ToList()
            If r.RowState <> System.Data.DataRowState.Unchanged Then Wrap(r).Save()
        Next
    End Sub
End Class

Public Class DataRowCollection
    Implements IEnumerable(Of DataRow)
    Private ReadOnly t As DataTable
    Friend Sub New(t As DataTable)
        Me.t = t
    End Sub
    Private Function Live() As List(Of DataRow)
        Return t.Base.Rows.Cast(Of System.Data.DataRow)().Where(Function(r) r.RowState <> System.Data.DataRowState.Deleted).Select(Function(r) t.Wrap(r)).ToList()
    End Function
    Default Public ReadOnly Property Item(index As Integer) As DataRow
        Get
            Return Live()(index)
        End Get
    End Property
    Public ReadOnly Property Count As Integer
        Get
            Return Live().Count
        End Get
    End Property
    ' Clears the rows loaded; with delete the stored records go too, at the next Save.
    Public Sub Clear(Optional delete As Boolean = False)
        If delete Then
            For Each r In Live()
                r.Base.Delete()
            Next
        Else
            t.Base.Rows.Clear()
            t.Wrappers.Clear()
        End If
        Host.Reset(t)
    End Sub
    Public Function GetEnumerator() As IEnumerator(Of DataRow) Implements IEnumerable(Of DataRow).GetEnumerator
        Return Live().GetEnumerator()
    End Function
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

Public Class DataColCollection
    Implements IEnumerable(Of DataCol)
    Private ReadOnly t As DataTable
    Friend Sub New(t As DataTable)
        Me.t = t
    End Sub
    Private Function All() As List(Of DataCol)
        Return t.Base.Columns.Cast(Of DataColumn)().Where(Function(c) Not c.ColumnName.StartsWith("_")).Select(Function(c) New DataCol(t, c)).ToList()
    End Function
    Default Public ReadOnly Property Item(name As String) As DataCol
        Get
            Dim c = t.Base.Columns(name)
            Return If(c Is Nothing, Nothing, New DataCol(t, c))
        End Get
    End Property
    Default Public ReadOnly Property Item(index As Integer) As DataCol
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
        Return t.Base.Columns.Contains(name)
    End Function
    ''' <summary>
    ''' The length argument is ignored in this stub, whereas Foxtable uses it as the maximum length
    ''' of a string column.
    ''' </summary>
    Public Sub Add(name As String, type As Type, Optional length As Integer = 0)
        t.Base.Columns.Add(name, type)
    End Sub
    Public Function GetEnumerator() As IEnumerator(Of DataCol) Implements IEnumerable(Of DataCol).GetEnumerator
        Return All().GetEnumerator()
    End Function
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

Public Class DataCol
    Friend ReadOnly Column As DataColumn
    Public ReadOnly Property DataTable As DataTable
    Friend Sub New(t As DataTable, c As DataColumn)
        DataTable = t : Column = c
    End Sub
    Public ReadOnly Property Name As String
        Get
            Return Column.ColumnName
        End Get
    End Property
    Public Property Caption As String
        Get
            Return Column.Caption
        End Get
        Set(value As String)
            Column.Caption = value
        End Set
    End Property
    Public ReadOnly Property IsNumeric As Boolean
        Get
            Return {GetType(Integer), GetType(Long), GetType(Double), GetType(Decimal), GetType(Single), GetType(Short)}.Contains(Column.DataType)
        End Get
    End Property
    Public ReadOnly Property IsDate As Boolean
        Get
            Return Column.DataType Is GetType(Date)
        End Get
    End Property
    Public ReadOnly Property IsBoolean As Boolean
        Get
            Return Column.DataType Is GetType(Boolean)
        End Get
    End Property
    Public ReadOnly Property IsString As Boolean
        Get
            Return Column.DataType Is GetType(String)
        End Get
    End Property
    ' Raises DataColChanged for every row, as if each value had just been set.
    Public Sub RaiseDataColChanged()
        For Each r In DataTable.DataRows
            Dim v = If(r.IsNull(Name), Nothing, r(Name))
            Host.RaiseTable(DataTable, "DataColChanged", New DataColEventArgs(DataTable, r, Me, v, v))
        Next
    End Sub
End Class

Public Class DataRow
    Friend Base As System.Data.DataRow
    Public ReadOnly Property DataTable As DataTable
    Friend Sub New(t As DataTable, r As System.Data.DataRow)
        DataTable = t : Base = r
    End Sub

    Default Public Property Item(name As String) As Object
        Get
            Dim c = Base.Table.Columns(name)
            If c Is Nothing Then Throw New ArgumentException("列不存在: " & name)
            Dim v = If(Base.RowState = System.Data.DataRowState.Deleted, Base(c, DataRowVersion.Original), Base(c))
            Return If(IsDBNull(v), Blank(c.DataType), v)
        End Get
        Set(value As Object)
            Dim c = Base.Table.Columns(name)
            If c Is Nothing Then Throw New ArgumentException("列不存在: " & name)
            Dim col As New DataCol(DataTable, c)
            Dim old = If(IsDBNull(Base(c)), Nothing, Base(c))
            If IsDBNull(value) OrElse TypeOf value Is String AndAlso CStr(value) = "" Then value = Nothing
            Dim e As New DataColEventArgs(DataTable, Me, col, value, old)
            Host.RaiseTable(DataTable, "DataColChanging", e)
            If e.Cancel Then Exit Property
            Dim v = Store(e.NewValue, c.DataType)
            If Object.Equals(v, Base(c)) Then Exit Property
            Base(c) = v
            Host.RaiseTable(DataTable, "DataColChanged", e)
        End Set
    End Property

    Default Public Property Item(index As Integer) As Object
        Get
            Return Item(DataTable.DataCols(index).Name)
        End Get
        Set(value As Object)
            Item(DataTable.DataCols(index).Name) = value
        End Set
    End Property

    Friend Shared Function Blank(t As Type) As Object
        If t Is GetType(String) Then Return ""
        If t Is GetType(Date) Then Return New Date()
        If t Is GetType(Boolean) Then Return False
        Return Convert.ChangeType(0, t)
    End Function

    Friend Shared Function Store(value As Object, t As Type) As Object
        If value Is Nothing OrElse IsDBNull(value) Then Return If(t Is GetType(Boolean), CObj(False), DBNull.Value)
        If TypeOf value Is String AndAlso (CStr(value) = "" OrElse t IsNot GetType(String) AndAlso CStr(value).Trim() = "") Then Return DBNull.Value
        If t Is GetType(Date) AndAlso TypeOf value Is Date AndAlso CDate(value) = Date.MinValue Then Return DBNull.Value
        If t Is GetType(Boolean) AndAlso TypeOf value Is String Then Return CBool(value)
        If TypeOf value Is Single Then value = CDbl(CStr(value))
        Return Convert.ChangeType(value, t)
    End Function

    Public Function IsNull(name As String) As Boolean
        Return IsDBNull(Base(name))
    End Function

    Public ReadOnly Property RowState As DataRowState
        Get
            Return CType(CInt(Base.RowState), DataRowState)
        End Get
    End Property

    Public ReadOnly Property Index As Integer
        Get
            Return DataTable.DataRows.ToList().IndexOf(Me)
        End Get
    End Property

    Public Sub Delete()
        Dim e As New DataRowEventArgs(DataTable, Me)
        Host.RaiseTable(DataTable, "BeforeDeleteDataRow", e)
        If e.Cancel Then Exit Sub
        Dim added = Base.RowState = System.Data.DataRowState.Added
        Base.Delete()
        If added Then DataTable.Wrappers.Remove(Base)
        Host.RaiseTable(DataTable, "DataRowDeleted", e)
        Host.Reset(DataTable)
    End Sub

    Public Sub Reject()
        Dim added = Base.RowState = System.Data.DataRowState.Added
        Base.RejectChanges()
        If added Then DataTable.Wrappers.Remove(Base)
        Host.Reset(DataTable)
    End Sub

    ' Writes this row to its table in the data source (insert, update or delete by _Identify).
    Public Sub Save()
        Dim t = DataTable
        If t.Source Is Nothing OrElse t.Connection Is Nothing Then Base.AcceptChanges() : Exit Sub
        Dim tbl = "[" & t.Source & "]"
        Dim cols = Db.Columns(t.Connection, t.Source).Where(Function(c) c <> "_Identify" AndAlso Base.Table.Columns.Contains(c)).ToList()
        Select Case Base.RowState
            Case System.Data.DataRowState.Added
                cols.Insert(0, "_Identify")
                Dim sql = "INSERT INTO " & tbl & " (" & String.Join(",", cols.Select(Function(c) "[" & c & "]")) & ") VALUES (" & String.Join(",", cols.Select(Function(c) "?")) & ")"
                Db.NonQuery(t.Connection, sql, cols.Select(Function(c) Base(c)))
            Case System.Data.DataRowState.Modified
                Dim sql = "UPDATE " & tbl & " SET " & String.Join(",", cols.Select(Function(c) "[" & c & "]=?")) & " WHERE _Identify=?"
                Db.NonQuery(t.Connection, sql, cols.Select(Function(c) Base(c)).Concat({Base("_Identify")}))
            Case System.Data.DataRowState.Deleted
                Db.NonQuery(t.Connection, "DELETE FROM " & tbl & " WHERE _Identify=?", {Base("_Identify", DataRowVersion.Original)})
        End Select
        Dim gone = Base.RowState = System.Data.DataRowState.Deleted
        Base.AcceptChanges()
        If gone Then t.Wrappers.Remove(Base)
    End Sub
End Class
