' Stand-in for the host platform: the outer data sources. Jet/Access can't be had, so each
' connection opens the Data Source file of its connection string as SQLite (Mono.Data.Sqlite),
' created from data/schema.sql when absent. Access's dialect is adapted here.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Friend Module Db
    Friend ReadOnly Files As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend SchemaFile As String

    Friend Sub Connect(name As String, connectionString As String)
        Dim m = Regex.Match(connectionString & "", "Data Source\s*=\s*([^;]+)", RegexOptions.IgnoreCase)
        Dim file = m.Groups(1).Value.Trim().Replace("\", IO.Path.DirectorySeparatorChar)
        Dim fresh = Not IO.File.Exists(file)
        Files(name) = file
        If fresh AndAlso SchemaFile IsNot Nothing AndAlso IO.File.Exists(SchemaFile) Then
            Using cn = Open(name), cmd = cn.CreateCommand()
                cmd.CommandText = IO.File.ReadAllText(SchemaFile)
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ' The project's own data source, the first one connected.
    Friend ReadOnly Property Main As String
        Get
            Return Files.Keys.First()
        End Get
    End Property

    Friend Function Open(name As String) As SqliteConnection
        If Not Files.ContainsKey(name) Then Throw New InvalidOperationException("未连接的数据源: " & name)
        Dim cn As New SqliteConnection("Data Source=" & Files(name))
        cn.Open()
        Return cn
    End Function

    ' Access SQL as the parts write it: {表} for a table, #date# literals, Date(), Now(), Year() ...
    Friend Function Adapt(sql As String) As String
        sql = Regex.Replace(sql, "\{([^}]+)\}", "[$1]")
        ' The date between the # signs goes through CDate, which reads it in the current culture,
        ' unlike Access, whose #…# date literals are read month first whatever the culture.
        sql = Regex.Replace(sql, "#([0-9/\- :]+)#", Function(d) "'" & CDate(d.Groups(1).Value).ToString("yyyy-MM-dd HH:mm:ss") & "'")
        sql = Regex.Replace(sql, "\bdate\(\s*\)", "date('now','localtime')", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bnow\(\s*\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\byear\(", "strftime('%Y',", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bmonth\(", "strftime('%m',", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "strftime\('%(Y|m)',([^)]*)\)", "CAST(strftime('%$1',$2) AS INTEGER)")
        sql = Regex.Replace(sql, "(?<![<>!])=\s*'?(true|false)\b'?", Function(b) "= " & If(b.Groups(1).Value.ToLower() = "true", "1", "0"), RegexOptions.IgnoreCase)
        Return sql
    End Function

    Friend Function Command(cn As SqliteConnection, sql As String, Optional params As IEnumerable(Of Object) = Nothing) As SqliteCommand
        Dim cmd = cn.CreateCommand()
        cmd.CommandText = Adapt(sql)
        If params IsNot Nothing Then
            For Each p In params
                cmd.Parameters.Add(New SqliteParameter With {.Value = If(p, DBNull.Value)})
            Next
        End If
        Return cmd
    End Function

    Friend Function Query(name As String, sql As String) As System.Data.DataTable
        Using cn = Open(name), cmd = Command(cn, sql), rd = cmd.ExecuteReader()
            Dim t As New System.Data.DataTable()
            For i = 0 To rd.FieldCount - 1
                Dim ty = ColumnType(rd.GetDataTypeName(i))
                If ty Is Nothing Then ty = rd.GetFieldType(i)
                If t.Columns.Contains(rd.GetName(i)) Then Continue For
                t.Columns.Add(rd.GetName(i), ty)
            Next
            While rd.Read()
                Dim r = t.NewRow()
                For i = 0 To Math.Min(rd.FieldCount, t.Columns.Count) - 1
                    Dim v = rd.GetValue(i)
                    r(i) = If(v Is Nothing OrElse IsDBNull(v), DBNull.Value, Convert.ChangeType(v, t.Columns(i).DataType))
                Next
                t.Rows.Add(r)
            End While
            t.AcceptChanges()
            Return t
        End Using
    End Function

    Friend Function ColumnType(decl As String) As Type
        Select Case (decl & "").ToUpperInvariant()
            Case "INTEGER", "INT", "LONG" : Return GetType(Integer)
            Case "REAL", "DOUBLE", "FLOAT", "NUMERIC", "DECIMAL" : Return GetType(Double)
            Case "DATETIME", "DATE" : Return GetType(Date)
            Case "BOOLEAN", "BIT" : Return GetType(Boolean)
            Case "TEXT", "VARCHAR", "MEMO", "" : Return GetType(String)
        End Select
        Return Nothing
    End Function

    Friend Function Columns(name As String, table As String) As List(Of String)
        Dim t = Query(name, "SELECT * FROM [" & table & "] WHERE 0")
        Return t.Columns.Cast(Of System.Data.DataColumn)().Select(Function(c) c.ColumnName).ToList()
    End Function

    Friend Function Scalar(name As String, sql As String) As Object
        Using cn = Open(name), cmd = Command(cn, sql)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Friend Function NonQuery(name As String, sql As String, Optional params As IEnumerable(Of Object) = Nothing) As Integer
        Using cn = Open(name), cmd = Command(cn, sql, params)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function
End Module
