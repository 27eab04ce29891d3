' Stand-in for the host platform: the runtime. It reads Project.xml, loads the parts, connects
' the data source through 004's BeforeConnectOuterDataSource, builds the tables and forms, and
' raises each event to the part member that serves it.
Imports System.Reflection
Imports System.Xml.Linq

Public Module Host
    Friend ReadOnly TableMap As New Dictionary(Of String, Table)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly DataTableMap As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly FormMap As New Dictionary(Of String, WinForm.Form)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Parts As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Handlers As New Dictionary(Of String, List(Of MethodInfo))(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Ribbon As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Plans As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Friend Current As Table
    Friend ReadOnly Routes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ' The local file Project.xml's <Route> gives for a server the connection string names.
    Friend Function Route(connectionString As String) As String
        For Each kv In Routes
            If (connectionString & "").IndexOf(kv.Key, StringComparison.OrdinalIgnoreCase) >= 0 Then Return IO.Path.Combine(ProjectPath, kv.Value)
        Next
        Return Nothing
    End Function

    ' A path the code writes with backslashes, as a path on this machine.
    Friend Function LocalPath(path As String) As String
        Return path.Replace("\"c, IO.Path.DirectorySeparatorChar)
    End Function

    ' The child rows of a row through a relation (Relations.Add).
    Friend Function Children(relation As String, row As Row) As List(Of DataRow)
        Dim rel = Relations(relation)
        If row Is Nothing Then Return New List(Of DataRow)
        Dim v = row(rel.ParentCol.Name)
        Return rel.ChildCol.DataTable.DataRows.Where(Function(r) Object.Equals(r(rel.ChildCol.Name), v)).ToList()
    End Function
    Public Property Output As Action(Of String) = AddressOf Console.WriteLine
    Public ReadOnly Property Answers As New Queue(Of String)
    Public ReadOnly Property Errors As New List(Of String)
    Public Property Exiting As Boolean

    Public Sub Say(text As String)
        Output.Invoke(text)
    End Sub

    ' The next queued answer to a question the host asks (InputValue, column width …).
    Friend Function Ask(prompt As String) As String
        ' Unlike the host, which shows an input dialog and waits for the user, this stub only
        ' prints the prompt and takes the next queued answer. An empty queue gives Nothing, as
        ' does any answer that does not begin with OK. "OK 12" gives "12", and "OK" alone gives an
        ' empty string.
        Say("INPUT: " & prompt)
        If Answers.Count = 0 Then Return Nothing
        Dim a = Answers.Dequeue()
        Dim i = a.IndexOf(" "c)
        If i < 0 Then Return If(a.Equals("OK", StringComparison.OrdinalIgnoreCase), "", Nothing)
        Return If(a.Substring(0, i).Equals("OK", StringComparison.OrdinalIgnoreCase), a.Substring(i + 1), Nothing)
    End Function

    Public Sub Start(projectFile As String, userName As String)
        Dialogs.Start()
        Clear()
        ' The dealership's machines show dates as yyyy-MM-dd, which the code's date strings rely on.
        Dim culture = CType(Globalization.CultureInfo.InvariantCulture.Clone(), Globalization.CultureInfo)
        culture.DateTimeFormat.ShortDatePattern = "yyyy-MM-dd"
        culture.DateTimeFormat.LongTimePattern = "HH:mm:ss"
        Threading.Thread.CurrentThread.CurrentCulture = culture
        Dim doc = XDocument.Load(projectFile)
        Dim root = doc.Root
        ProjectPath = IO.Path.GetDirectoryName(IO.Path.GetFullPath(projectFile)) & IO.Path.DirectorySeparatorChar
        User.Name = userName
        For Each p In root.Elements("Part")
            Dim t = Assembly.Load(p.@assembly).GetType("UserCode", True)
            Parts(p.@id) = t
            For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                If Not Handlers.ContainsKey(m.Name) Then Handlers(m.Name) = New List(Of MethodInfo)
                Handlers(m.Name).Add(m)
            Next
        Next
        For Each f In root.Elements("Function")
            Functions.Members(f.@name) = Parts(f.@part).GetMethod(f.@member)
        Next
        Db.SchemaFile = IO.Path.Combine(ProjectPath, "data", "schema.sql")
        For Each s In root.Elements("DataSource")
            Dim e As New BeforeConnectOuterDataSourceEventArgs With {.Name = s.@name, .ProjectPath = ProjectPath}
            RaiseById("BeforeConnectOuterDataSource", e)
            Db.Connect(e.Name, e.ConnectionString)
        Next
        For Each f In root.Elements("Form")
            Dim form As New WinForm.Form With {.Name = f.@name, .Id = f.@id, .Text = If(f.@text, f.@name), .Definition = f}
            Build(form)
            FormMap(form.Name) = form
        Next
        For Each t In root.Elements("Table")
            For Each c In t.Elements("Col").Where(Function(x) x.@dropdown IsNot Nothing)
                DropDowns(t.@name & "." & c.@name) = c.@dropdown
            Next
            If t.@form IsNot Nothing Then FormTables.Add(t) : Continue For
            Dim dt As New DataTable(t.@name)
            dt.Source = t.@source
            dt.Connection = If(t.@connection, root.Element("DataSource")?.@name)
            If t.@part IsNot Nothing Then dt.Part = Parts(t.@part)
            If dt.Source IsNot Nothing AndAlso t.@load <> "false" Then
                dt.Load()
            ElseIf dt.Source IsNot Nothing Then
                dt.Replace(Db.Query(dt.Connection, "SELECT * FROM [" & dt.Source & "] WHERE 0"))
            End If
            For Each c In t.Elements("Col")
                If Not dt.Base.Columns.Contains(c.@name) Then dt.Base.Columns.Add(c.@name, If(Db.ColumnType(c.@type), GetType(String)))
                If c.@prefix IsNot Nothing Then dt.Prefixes(c.@name) = c.@prefix
            Next
            AddDataTable(dt, True)
        Next
        For Each m In root.Elements("ContextMenu")
            Dim menu As New ContextMenu With {.Name = m.@name, .Id = m.@id}
            For Each i In m.Elements("Item")
                menu.List.Add(New ContextMenuItem With {.Name = i.@name, .Id = i.@id, .Text = If(i.@text, i.@name)})
            Next
            ContextMenus.List(menu.Name) = menu
        Next
        For Each r In root.Elements("Route")
            Routes(r.@server) = r.@file
        Next
        For Each b In root.Elements("RibbonButton")
            Ribbon(b.@name) = b.@id
        Next
        For Each p In root.Elements("Plan")
            Plans(p.@name) = p.@member
            Dim name = p.@name
            Dim timer As New System.Windows.Forms.Timer With {.Interval = CInt(If(p.@interval, "1000"))}
            AddHandler timer.Tick, Sub() RunPlan(name)
            PlanTimers.Add(timer)
            timer.Start()
        Next
        HostWindows.Definitions = root.Elements("HostWindow").ToList()
        Dim main = root.@main
        If main IsNot Nothing Then Forms(main).Open()
        ' Each grid with a current row tells its part once it is shown.
        For Each t In TableMap.Values.Where(Function(x) x.Current IsNot Nothing).ToList()
            t.RaiseCurrent()
        Next
    End Sub

    ' Forgets a project started before, so a new start begins clean.
    Private Sub Clear()
        FormTables.Clear()
        For Each t In PlanTimers
            t.Stop()
        Next
        PlanTimers.Clear()
        For Each w In HostWindows.Open.Keys.ToList()
            HostWindows.Close(w)
        Next
        For Each d As IDictionary In New IDictionary() {TableMap, DataTableMap, FormMap, Parts, Handlers, Ribbon, Plans, Routes, DropDowns, Db.Files, Functions.Members, ContextMenus.List}
            d.Clear()
        Next
        Answers.Clear() : Errors.Clear()
        Current = Nothing : OpenMenu = Nothing : Exiting = False : Active = Nothing
    End Sub

    Private Function MakeControl(form As WinForm.Form, x As XElement) As WinForm.Control
        Dim c As WinForm.Control
        Select Case (x.@kind & "").ToLowerInvariant()
            Case "table"
                c = New WinForm.Table With {.TableName = If(x.@table, form.Name & "_" & x.@name)}
            Case "treeview" : c = New WinForm.TreeView With {.CheckBoxes = x.@checkboxes = "true"}
            Case "listbox" : c = New WinForm.ListBox()
            Case "label" : c = New WinForm.Label()
            Case "pictureviewer" : c = New WinForm.PictureViewer()
            Case "tabcontrol"
                Dim tc As New WinForm.TabControl()
                For Each p In x.Elements("Page")
                    tc.TabPages.All.Add(New WinForm.TabPage With {.Name = p.@name, .Text = If(p.@text, p.@name)})
                Next
                c = tc
            Case Else : c = New WinForm.Control()
        End Select
        c.Name = x.@name : c.Id = x.@id : c.Kind = x.@kind : c.DropDown = x.@dropdown
        If x.@field IsNot Nothing Then c.BindingField = x.@field
        If x.@items IsNot Nothing Then c.ComboList = x.@items
        If x.@text IsNot Nothing Then c.Text = x.@text
        If x.@enabled = "false" Then c.Enabled = False
        c.Form = form
        Return c
    End Function

    Friend ReadOnly FormTables As New List(Of XElement)

    ' The drop-down form a grid column names ("表.列" to the form), opened by its "…" button.
    Friend ReadOnly DropDowns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ' The form's controls as its definition declares them.
    Private Sub Build(form As WinForm.Form)
        If Active IsNot Nothing AndAlso Active.Form Is form Then Active = Nothing
        form.Controls.All.Clear()
        For Each c In form.Definition.Descendants("Control")
            form.Controls.All.Add(MakeControl(form, c))
        Next
    End Sub

    ' What the host does as a form opens, before its AfterLoad: it builds the form afresh from its
    ' definition, (re)creates the form's own tables (their filter may name a value of another
    ' table's current row as {表.列}), builds the trees and fills the lists declared for its controls.
    Friend Sub Opening(form As WinForm.Form)
        Build(form)
        For Each t In FormTables.Where(Function(x) x.@form = form.Name)
            Dim filter = Fields(t.@filter, "''")
            Dim dt As New DataTable(t.@name) With {.Source = t.@source, .Connection = Db.Main}
            dt.Replace(Db.Query(dt.Connection, "SELECT * FROM [" & dt.Source & "] WHERE " & If(filter = "", "1", filter)))
            AddDataTable(dt, True)
            If t.@new IsNot Nothing Then
                Dim r = dt.AddNew()
                For Each pair In t.@new.Split(","c)
                    r(pair.Split("="c)(0)) = Fields(pair.Split("="c)(1), "'")
                Next
            End If
        Next
        For Each c In form.Controls.All
            If TypeOf c Is WinForm.Table AndAlso TableMap.ContainsKey(CType(c, WinForm.Table).TableName) Then c.Visible = True
            Dim x = form.Definition.Descendants("Control").First(Function(d) d.@name = c.Name)
            If x.@list IsNot Nothing Then c.ComboList = String.Join("|", Db.Query(Db.Main, x.@list).Rows.Cast(Of System.Data.DataRow)().Select(Function(r) r(0) & "").Where(Function(v) v <> ""))
            If TypeOf c Is WinForm.TreeView AndAlso (x.@sql IsNot Nothing OrElse x.Elements("Node").Any()) Then
                Dim tv = CType(c, WinForm.TreeView)
                tv.Nodes.Clear()
                AddNodes(tv.Nodes, x)
                If x.@sql IsNot Nothing Then
                    Dim saved = tv.Nodes.List.ToList()
                    tv.BuildTree(New DataTable("tree", Db.Query(Db.Main, x.@sql)), x.@cols)
                    tv.Nodes.List.InsertRange(0, saved)
                End If
            End If
        Next
    End Sub

    ' Text with each {表.列} replaced by that column of the table's current row.
    Private Function Fields(text As String, quote As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(text & "", "\{([^.}]+)\.([^}]+)\}", Function(m) CStr(Tables(m.Groups(1).Value).Current?(m.Groups(2).Value) & "").Replace("'", quote))
    End Function

    Private Sub AddNodes(nodes As WinForm.TreeNodeCollection, x As XElement)
        For Each n In x.Elements("Node")
            Dim node = nodes.Add(n.@text)
            AddNodes(node.Nodes, n)
            ' Each column of the node's query is one level further down.
            If n.@sql IsNot Nothing Then
                For Each r As System.Data.DataRow In Db.Query(Db.Main, n.@sql).Rows
                    node.Nodes.AddPath(r.ItemArray.Select(Function(o) CStr(o & "")))
                Next
            End If
        Next
    End Sub

    Friend Sub AddDataTable(dt As DataTable, show As Boolean)
        DataTableMap(dt.Name) = dt
        If show Then TableMap(dt.Name) = New Table(dt.Name, dt)
    End Sub

    Friend Function Tables(name As String) As Table
        Dim t As Table = Nothing
        If Not TableMap.TryGetValue(name, t) Then Throw New ArgumentException("表不存在: " & name)
        Return t
    End Function

    Friend Function DataTables(name As String) As DataTable
        Dim t As DataTable = Nothing
        If Not DataTableMap.TryGetValue(name, t) Then Throw New ArgumentException("表不存在: " & name)
        Return t
    End Function

    ' The grids showing this DataTable rebuild their rows.
    Friend Sub Reset(dt As DataTable)
        For Each t In TableMap.Values.Where(Function(x) x.DataTable Is dt).ToList()
            t.Refresh()
        Next
    End Sub

    Friend Sub Added(dt As DataTable, r As DataRow)
        For Each t In TableMap.Values.Where(Function(x) x.DataTable Is dt).ToList()
            t.Added(r)
        Next
    End Sub

    Friend Active As WinForm.Control

    ' Moves the focus to a control: the one that had it gets Leave, this one Enter; the grid
    ' that had it is no longer focused, but stays CurrentTable.
    Friend Sub Activate(c As WinForm.Control)
        If Active Is c Then Exit Sub
        Dim old = Active
        Active = c
        If c IsNot Nothing AndAlso Current IsNot Nothing Then Current.Focused = False
        old?.Raise("Leave")
        c?.Raise("Enter")
    End Sub

    Friend Sub Focus(t As Table)
        Activate(Nothing)
        If Current IsNot Nothing Then Current.Focused = False
        Current = t
        t.Focused = True
    End Sub

    Friend Sub ShowMenu(menu As ContextMenu)
        If menu.Id IsNot Nothing Then RaiseById("Popup_" & menu.Id, New ContextMenuEventArgs(menu))
        Say("MENU: " & menu.Name & ": " & String.Join(", ", menu.List.Where(Function(i) i.Visible).Select(Function(i) i.Text)))
        OpenMenu = menu
    End Sub

    Friend OpenMenu As ContextMenu

    Friend Sub RaiseTable(dt As DataTable, ev As String, e As Object)
        If dt.Part Is Nothing Then Exit Sub
        Dim m = dt.Part.GetMethod(ev, BindingFlags.Public Or BindingFlags.Static)
        If m IsNot Nothing Then Invoke(m, e)
    End Sub

    Friend Sub RaiseForm(form As WinForm.Form, id As String, ev As String, e As Object)
        If id Is Nothing Then Exit Sub
        RaiseById(ev & "_" & id, e)
    End Sub

    Friend Sub RaiseById(name As String, e As Object)
        Dim ms As List(Of MethodInfo) = Nothing
        If Handlers.TryGetValue(name, ms) Then
            For Each m In ms
                Invoke(m, e)
            Next
        End If
    End Sub

    ' Runs one handler; an error in event code is shown and the program goes on, as in the host.
    Private Sub Invoke(m As MethodInfo, e As Object)
        Dim p = m.GetParameters().FirstOrDefault()?.ParameterType
        If p IsNot Nothing AndAlso e IsNot Nothing AndAlso Not p.IsInstanceOfType(e) AndAlso TypeOf e Is ControlEventArgs Then
            e = Activator.CreateInstance(p, CType(e, ControlEventArgs).Form, CType(e, ControlEventArgs).Sender)
        End If
        Try
            m.Invoke(Nothing, If(m.GetParameters().Length = 0, Nothing, New Object() {e}))
        Catch ex As TargetInvocationException
            Dim inner = If(ex.InnerException, ex)
            Errors.Add(m.Name & ": " & inner.Message)
            Say("ERROR: " & m.DeclaringType.Assembly.GetName().Name & "." & m.Name & ": " & inner.GetType().Name & ": " & inner.Message)
        End Try
    End Sub

    ' A picture viewer's add command: the user picks a file, the table's BeforeAttachFile may
    ' refuse it or name a subfolder, and the file is copied under Attachments\ into the cell.
    Friend Sub AttachFile(c As WinForm.Control)
        Dim b = c.Bound()
        If b Is Nothing OrElse b.Item1.Current Is Nothing Then Exit Sub
        Dim dlg As New System.Windows.Forms.OpenFileDialog()
        If dlg.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        Dim row = b.Item1.Current
        Dim e As New BeforeAttachFileEvents(b.Item1, row, b.Item1.Cols(b.Item2))
        RaiseTable(b.Item1.DataTable, "BeforeAttachFile", e)
        If e.Cancel Then Exit Sub
        Dim name = IO.Path.Combine(LocalPath(e.SubFolder), IO.Path.GetFileName(dlg.FileName))
        Dim target = IO.Path.Combine(ProjectPath, "Attachments", name)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
        IO.File.Copy(dlg.FileName, target, True)
        row(b.Item2) = name.Replace(IO.Path.DirectorySeparatorChar, "\"c)
        Say("ATTACHED: " & row(b.Item2))
    End Sub

    Friend ReadOnly PlanTimers As New List(Of System.Windows.Forms.Timer)

    ' Hands a WinForms event of the host's own windows to the part member Project.xml names.
    Friend Sub RaiseWith(member As String, sender As Object, e As EventArgs)
        For Each m In Handlers(member)
            Try
                m.Invoke(Nothing, New Object() {sender, e})
            Catch ex As TargetInvocationException
                Errors.Add(member & ": " & ex.InnerException.Message)
                Say("ERROR: " & member & ": " & ex.InnerException.Message)
            End Try
        Next
    End Sub

    Public Sub RunPlan(name As String)
        Dim member As String = Nothing
        If Plans.TryGetValue(name, member) Then RaiseById(member, Nothing)
    End Sub

    Public Sub ClickRibbon(name As String)
        Dim id As String = Nothing
        If Ribbon.TryGetValue(name, id) Then RaiseById("Click_" & id, New RibbonButtonEventArgs(name))
    End Sub
End Module
