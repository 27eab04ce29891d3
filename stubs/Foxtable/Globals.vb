' Stand-in for the host platform: the globals the parts call bare under Imports Foxtable
' (Tables, DataTables, Forms, Vars, Functions …) and the small host services beside them.
Public Module GlobalProperties
    Public ReadOnly Property Tables As TableCollection = New TableCollection()
    Public ReadOnly Property DataTables As DataTableCollection = New DataTableCollection()
    Public ReadOnly Property Forms As FormCollection = New FormCollection()
    Public ReadOnly Property Vars As VarCollection = New VarCollection()
    Public ReadOnly Property Functions As FunctionCollection = New FunctionCollection()
    Public ReadOnly Property ContextMenus As ContextMenuCollection = New ContextMenuCollection()
    Public ReadOnly Property Relations As RelationCollection = New RelationCollection()
    Public ReadOnly Property User As UserInfo = New UserInfo()
    Public ReadOnly Property Syscmd As SyscmdCommands = New SyscmdCommands()
    Public Property ProjectPath As String = ""
    Public ReadOnly Property Connections As ConnectionCollection = New ConnectionCollection()

    Public ReadOnly Property CurrentTable As Table
        Get
            Return Host.Current
        End Get
    End Property

    ''' <summary>
    ''' This gives the same table as CurrentTable. In Foxtable, MainTable is the table shown in the
    ''' main window, while CurrentTable can be a related child table that has the focus.
    ''' </summary>
    Public ReadOnly Property MainTable As Table
        Get
            Return Host.Current
        End Get
    End Property

    ' Images the project loads by name; blank placeholders in Images\.
    Public Function GetImage(name As String) As System.Drawing.Image
        Dim file = IO.Path.Combine(ProjectPath, "Images", name)
        If IO.File.Exists(file) Then
            Try
                Using s = IO.File.OpenRead(file)
                    Return New System.Drawing.Bitmap(s)
                End Using
            Catch ex As Exception
            End Try
        End If
        Return New System.Drawing.Bitmap(16, 16)
    End Function

    ' Asks the user for a value; the shell answers it. True when confirmed.
    Public Function InputValue(ByRef value As Object, title As String, prompt As String) As Boolean
        Dim answer = Host.Ask(title & ": " & prompt)
        If answer Is Nothing Then Return False
        value = answer
        Return True
    End Function

    Public Function Execute(name As String, ParamArray args() As Object) As Object
        Return Functions.Execute(name, args)
    End Function
End Module

Public Class TableCollection
    Default Public ReadOnly Property Item(name As String) As Table
        Get
            Return Host.Tables(name)
        End Get
    End Property
    Public Function Contains(name As String) As Boolean
        Return Host.TableMap.ContainsKey(name)
    End Function
End Class

Public Class DataTableCollection
    Default Public ReadOnly Property Item(name As String) As DataTable
        Get
            Return Host.DataTables(name)
        End Get
    End Property
    Public Function Contains(name As String) As Boolean
        Return Host.DataTableMap.ContainsKey(name)
    End Function
    Public Sub Delete(name As String)
        Host.DataTableMap.Remove(name)
        Host.TableMap.Remove(name)
    End Sub
End Class

Public Class FormCollection
    Default Public ReadOnly Property Item(name As String) As WinForm.Form
        Get
            Dim f As WinForm.Form = Nothing
            If Not Host.FormMap.TryGetValue(name, f) Then Throw New ArgumentException("窗口不存在: " & name)
            Return f
        End Get
    End Property
    Public Function Contains(name As String) As Boolean
        Return Host.FormMap.ContainsKey(name)
    End Function
End Class

Public Class VarCollection
    Private ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Default Public Property Item(name As String) As Object
        Get
            Dim v As Object = Nothing
            values.TryGetValue(name, v)
            Return v
        End Get
        Set(value As Object)
            values(name) = value
        End Set
    End Property
    Public Property Var(name As String) As Object
        Get
            Return Item(name)
        End Get
        Set(value As Object)
            Item(name) = value
        End Set
    End Property
End Class

Public Class FunctionCollection
    Friend ReadOnly Members As New Dictionary(Of String, Reflection.MethodInfo)(StringComparer.OrdinalIgnoreCase)
    ' Calls the project function registered under the name, handing it the arguments as Args().
    Public Function Execute(name As String, ParamArray args() As Object) As Object
        Dim m As Reflection.MethodInfo = Nothing
        If Not Members.TryGetValue(name, m) Then Throw New ArgumentException("函数不存在: " & name)
        Try
            Return m.Invoke(Nothing, New Object() {If(args, New Object() {})})
        Catch ex As Reflection.TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function
End Class

Public Class Relation
    Public Property Name As String
    Public Property ParentCol As DataCol
    Public Property ChildCol As DataCol
End Class

Public Class RelationCollection
    Private ReadOnly list As New Dictionary(Of String, Relation)(StringComparer.OrdinalIgnoreCase)
    Public Function Contains(name As String) As Boolean
        Return list.ContainsKey(name)
    End Function
    Public Sub Delete(name As String)
        list.Remove(name)
    End Sub
    Public Sub Add(name As String, parent As DataCol, child As DataCol)
        list(name) = New Relation With {.Name = name, .ParentCol = parent, .ChildCol = child}
    End Sub
    Default Public ReadOnly Property Item(name As String) As Relation
        Get
            Return list(name)
        End Get
    End Property
End Class

Public Class UserInfo
    Public Property Name As String = ""
End Class

' The project's settings, kept across starts in Project.config beside Project.xml.
Public Class ProjectConfig
    Private Shared Function Load() As Xml.Linq.XElement
        Dim file = IO.Path.Combine(ProjectPath, "Project.config")
        Return If(IO.File.Exists(file), Xml.Linq.XElement.Load(file), New Xml.Linq.XElement("Config"))
    End Function
    Public Shared Function GetConfigValue(name As String, Optional defaultValue As String = "") As String
        Dim v = Load().Elements("Value").FirstOrDefault(Function(x) String.Equals(x.@name, name, StringComparison.OrdinalIgnoreCase))
        Return If(v Is Nothing, defaultValue, v.Value)
    End Function
    Public Shared Sub SaveConfigValue(name As String, value As String)
        Dim config = Load()
        config.Elements("Value").Where(Function(x) String.Equals(x.@name, name, StringComparison.OrdinalIgnoreCase)).Remove()
        config.Add(New Xml.Linq.XElement("Value", New Xml.Linq.XAttribute("name", name), value))
        config.Save(IO.Path.Combine(ProjectPath, "Project.config"))
    End Sub
End Class

Public Class StatusBarInfo
    Private _m1 As String = ""
    Public Property Message1 As String
        Get
            Return _m1
        End Get
        Set(value As String)
            _m1 = value
            Host.Say("STATUS: " & value)
        End Set
    End Property
End Class

Public Class RibbonMenu
    Public Shared ReadOnly Property StatusBar As New StatusBarInfo()
End Class

Public Class ChineseFunctions
    ' Birthday from an 18- or 15-digit resident ID number.
    Public Shared Function ReadBirthDay(id As String) As Object
        id = (id & "").Trim()
        Dim s = If(id.Length = 18, id.Substring(6, 8), If(id.Length = 15, "19" & id.Substring(6, 6), ""))
        Dim d As Date
        If s.Length = 8 AndAlso Date.TryParseExact(s, "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    ' 男 or 女 from the ID number's sequence digit (odd is male).
    Public Shared Function ReadSex(id As String) As String
        id = (id & "").Trim()
        Dim c = If(id.Length = 18, id(16), If(id.Length = 15, id(14), " "c))
        If Not Char.IsDigit(c) Then Return ""
        Return If(CInt(c.ToString()) Mod 2 = 1, "男", "女")
    End Function
End Class

' Opening a file or program through the Windows shell: here it prints what it was asked to open.
Public Class Process
    Public Property File As String = ""
    Public Sub Start()
        Host.Say("OPEN: " & File)
    End Sub
End Class

Public Class SQLCommand
    Public Property ConnectionName As String
    Public Property CommandText As String
    Public Function ExecuteReader(Optional keyed As Boolean = False) As DataTable
        Dim t As New DataTable("SQLCommand", Db.Query(ConnectionName, CommandText))
        t.Connection = ConnectionName
        Return t
    End Function
    Public Function ExecuteScalar() As Object
        Dim v = Db.Scalar(ConnectionName, CommandText)
        Return If(IsDBNull(v), Nothing, v)
    End Function
    Public Function ExecuteNonQuery() As Integer
        Return Db.NonQuery(ConnectionName, CommandText)
    End Function
End Class

' Makes an empty temporary table under the name; Fill then loads it.
Public Class DataTableBuilder
    Private ReadOnly name As String
    Public Sub New(name As String)
        Me.name = name
    End Sub
    Public Sub Build(Optional show As Boolean = True)
        Host.AddDataTable(New DataTable(name), show)
    End Sub
End Class

' Copies the given columns of a source table into a target table's columns.
Public Class Filler
    Public Property SourceTable As Object
    Public Property SourceCols As String = ""
    Public Property DataTable As DataTable
    Public Property DataCols As String = ""
    Public Property Filter As String = ""
    Public Property ExcludeExistValue As Boolean
    Public Property ExcludeNullValue As Boolean
    Public Property Distinct As Boolean
    Public Property Append As Boolean
    Public Sub Fill()
        Dim src = If(TypeOf SourceTable Is Table, CType(SourceTable, Table).DataTable, CType(SourceTable, DataTable))
        Dim sc = SourceCols.Split(","c).Select(Function(s) s.Trim()).ToArray()
        Dim dc = If(DataCols = "", SourceCols, DataCols).Split(","c).Select(Function(s) s.Trim()).ToArray()
        If Not Append Then DataTable.DataRows.Clear()
        Dim key = Function(vals As IEnumerable(Of Object)) String.Join(ChrW(1), vals.Select(Function(v) v & ""))
        Dim cell = Function(r As DataRow, c As String) If(r.IsNull(c), Nothing, r(c))
        Dim have As New HashSet(Of String)(DataTable.DataRows.Select(Function(r) key(dc.Select(Function(c) cell(r, c)))))
        For Each r In src.Select(Filter)
            Dim vals = sc.Select(Function(c) cell(r, c)).ToList()
            If ExcludeNullValue AndAlso vals.Any(Function(v) v Is Nothing) Then Continue For
            Dim k = key(vals)
            If (ExcludeExistValue OrElse Distinct) AndAlso have.Contains(k) Then Continue For
            have.Add(k)
            Dim n = DataTable.AddNew()
            For i = 0 To dc.Length - 1
                n(dc(i)) = vals(i)
            Next
        Next
    End Sub
End Class

Public Enum BooleanEnum
    [Default] = -1
    [False] = 0
    [True] = 1
End Enum

' The outer data sources. A server the code names is reached through Project.xml's <Route>,
' which points it at a local database file; without a route, or while that file is absent, it
' can't be reached.
Public Class ConnectionCollection
    Public Function TryConnect(connectionString As String) As Boolean
        Dim file = Host.Route(connectionString)
        Return file IsNot Nothing AndAlso IO.File.Exists(file)
    End Function
    Public Function Contains(name As String) As Boolean
        Return Db.Files.ContainsKey(name)
    End Function
    Public Sub Add(name As String, connectionString As String)
        Dim file = Host.Route(connectionString)
        If file Is Nothing Then Throw New InvalidOperationException("无法连接: " & name)
        Db.Connect(name, "Data Source=" & file)
    End Sub
    Public Sub Delete(name As String)
        Db.Files.Remove(name)
    End Sub
End Class
