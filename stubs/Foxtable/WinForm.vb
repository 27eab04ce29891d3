' Stand-in for the host platform: the project's forms and their controls, as declared in
' Project.xml. Controls keep the properties the parts set and read and raise their events to the
' parts' Event_<id> handlers; they are not drawn.
Namespace WinForm

    Public Class Form
        Public Property Name As String
        Public Property Id As String
        Public Property Text As String = ""
        Public Property Opened As Boolean
        Public Property TimerEnabled As Boolean
        Public ReadOnly Property Controls As New ControlCollection()
        Friend Definition As Xml.Linq.XElement

        ''' <summary>
        ''' The left and top arguments are ignored in this stub, whereas the host uses them to place
        ''' the form on screen. No window appears; the form only raises its opening events and
        ''' prints a FORM line.
        ''' </summary>
        Public Sub Open(Optional left As Integer = -1, Optional top As Integer = -1)
            If Opened Then Exit Sub
            Opened = True
            Host.Opening(Me)
            Host.RaiseForm(Me, Id, "AfterLoad", New FormEventArgs(Me))
            Host.Say("FORM: " & Name & " opened" & If(Text = Name, "", " (" & Text & ")"))
            For Each page In Pages()
                page.Open()
            Next
        End Sub

        ' The forms shown as pages of this one (page="<this form>"): they open and close with it.
        Private Function Pages() As List(Of Form)
            Return Host.FormMap.Values.Where(Function(f) f.Definition.@page = Name).ToList()
        End Function

        Public Sub Close()
            If Not Opened Then Exit Sub
            Dim e As New FormEventArgs(Me)
            Host.RaiseForm(Me, Id, "BeforeClose", e)
            If e.Cancel Then Exit Sub
            For Each page In Pages()
                page.Close()
            Next
            Opened = False
            TimerEnabled = False
            Host.RaiseForm(Me, Id, "AfterClose", New FormEventArgs(Me))
            Host.Say("FORM: " & Name & " closed")
        End Sub
    End Class

    Public Class ControlCollection
        Friend ReadOnly All As New List(Of Control)
        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Dim c = All.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                If c Is Nothing Then Throw New ArgumentException("控件不存在: " & name)
                Return c
            End Get
        End Property
        Public Function Contains(name As String) As Boolean
            Return All.Any(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return All.Count
            End Get
        End Property
    End Class

    Public Class Control
        Public Property Name As String
        Public Property Id As String
        Public Property Kind As String
        Public Property Form As Form
        Public Property Enabled As Boolean = True
        Private _visible As Boolean = True
        Public Overridable Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
            End Set
        End Property
        Public Property [ReadOnly] As Boolean
        Public Property ToolTip As String = ""
        Public Property Cursor As Object
        Public Property ForeColor As System.Drawing.Color = System.Drawing.Color.Black
        Public Property BackColor As System.Drawing.Color = System.Drawing.Color.White
        Public Property BorderStyle As Object
        Public Property AllowEditValue As Boolean = True
        Public Property Panel2Collapsed As Boolean
        Friend DropDown As String
        Public ReadOnly Property Focused As Boolean
            Get
                Return Host.Active Is Me
            End Get
        End Property
        Private _text As String = ""
        Private _value As Object
        Private _combo As String = ""
        Private _binding As String = ""

        Public Property BindingField As String
            Get
                Return _binding
            End Get
            Set(value As String)
                _binding = If(value, "")
            End Set
        End Property

        Friend Function Bound() As Tuple(Of Foxtable.Table, String)
            Dim i = _binding.LastIndexOf("."c)
            If i <= 0 Then Return Nothing
            Return Tuple.Create(Host.Tables(_binding.Substring(0, i)), _binding.Substring(i + 1))
        End Function

        Public Overridable Property Value As Object
            Get
                Dim b = Bound()
                If b IsNot Nothing Then
                    Dim r = b.Item1.Current
                    If r Is Nothing OrElse r.IsNull(b.Item2) Then Return Nothing
                    Return r(b.Item2)
                End If
                Return _value
            End Get
            Set(value As Object)
                Dim b = Bound()
                If b IsNot Nothing Then
                    If b.Item1.Current Is Nothing Then Exit Property
                    Dim old = Me.Value
                    b.Item1.Current(b.Item2) = value
                    If Not Object.Equals(old, Me.Value) Then Changed()
                    Exit Property
                End If
                If TypeOf value Is String AndAlso CStr(value) = "" Then value = Nothing
                If Object.Equals(_value, value) Then Exit Property
                _value = value
                _text = If(value Is Nothing, "", CStr(value))
                Changed()
            End Set
        End Property

        Public Overridable Property Text As String
            Get
                If Bound() IsNot Nothing Then Return If(Value Is Nothing, "", CStr(Value))
                Return _text
            End Get
            Set(value As String)
                If Bound() IsNot Nothing Then Me.Value = value : Exit Property
                If _text = If(value, "") Then Exit Property
                _text = If(value, "")
                _value = If(_text = "", Nothing, _text)
                Changed()
            End Set
        End Property

        ' A check box keeps its state apart from its caption, unless it is bound to a column.
        Public Property Checked As Boolean
            Get
                If Bound() Is Nothing Then Return _checked
                Dim v = Value
                Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso CBool(v)
            End Get
            Set(value As Boolean)
                If Bound() IsNot Nothing Then Me.Value = value : Exit Property
                If _checked = value Then Exit Property
                _checked = value
                Raise("CheckedChanged")
            End Set
        End Property
        Private _checked As Boolean

        Public Overridable Property ComboList As String
            Get
                Return _combo
            End Get
            Set(value As String)
                _combo = If(value, "")
            End Set
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return Array.IndexOf(_combo.Split("|"c), Text)
            End Get
            Set(value As Integer)
                Dim items = _combo.Split("|"c)
                Text = If(value >= 0 AndAlso value < items.Length, items(value), "")
            End Set
        End Property

        ' The event a user's change raises on this kind of control.
        Protected Overridable Sub Changed()
            Dim ev = "TextChanged"
            Select Case (Kind & "").ToLowerInvariant()
                Case "checkbox", "radiobutton" : ev = If(Bound() Is Nothing, "TextChanged", "CheckedChanged")
                Case "combobox", "checkedcombobox"
                    ' Picking from the list changes the selection; typing another text only the text.
                    If Text <> "" AndAlso Text.Split(","c).All(Function(t) _combo.Split("|"c).Contains(t)) Then ev = "SelectedIndexChanged"
                Case "datetimepicker", "numericcombobox" : ev = "ValueChanged"
            End Select
            Raise(ev)
            If ev <> "TextChanged" AndAlso ev <> "CheckedChanged" Then Raise("TextChanged")
        End Sub

        Friend Sub Raise(ev As String, Optional e As ControlEventArgs = Nothing)
            If Form Is Nothing Then Exit Sub
            Host.RaiseForm(Form, Id, ev, If(e, New ControlEventArgs(Form, Me)))
        End Sub

        Public Sub Focus()
            Host.Activate(Me)
        End Sub

        Public Sub [Select]()
            Focus()
        End Sub

    End Class

    Public Class Label
        Inherits Control
    End Class

    ' A picture viewer bound to a file column; its commands can be hidden.
    Public Class PictureViewer
        Inherits Control
        Public ReadOnly Property AddCommand As New TabPage()
        Public ReadOnly Property DeleteCommand As New TabPage()
        Public ReadOnly Property ClearCommand As New TabPage()
    End Class

    Public Class TabPage
        Public Property Name As String
        Public Property Text As String
        Public Property Visible As Boolean = True
        Public Property Enabled As Boolean = True
    End Class

    Public Class DockingTab
        Public Property CanMoveTabs As Boolean
    End Class

    Public Class TabControl
        Inherits Control
        Public ReadOnly Property TabPages As New TabPageCollection()
        Public Property SelectedTabBold As Boolean
        Public ReadOnly Property BaseControl As New DockingTab()
        Public Property SelectedPage As TabPage
            Get
                Return If(TabIndex >= 0 AndAlso TabIndex < TabPages.All.Count, TabPages.All(TabIndex), Nothing)
            End Get
            Set(value As TabPage)
                TabIndex = TabPages.All.IndexOf(value)
            End Set
        End Property
        Private _index As Integer
        Public Property TabIndex As Integer
            Get
                Return _index
            End Get
            Set(value As Integer)
                If _index = value Then Exit Property
                _index = value
                Raise("SelectedIndexChanged")
            End Set
        End Property
        Public Shadows Property SelectedIndex As Integer
            Get
                Return TabIndex
            End Get
            Set(value As Integer)
                TabIndex = value
            End Set
        End Property
    End Class

    Public Class TabPageCollection
        Implements IEnumerable(Of TabPage)
        Friend ReadOnly All As New List(Of TabPage)
        Default Public ReadOnly Property Item(name As String) As TabPage
            Get
                Return All.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As TabPage
            Get
                Return All(index)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return All.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of TabPage) Implements IEnumerable(Of TabPage).GetEnumerator
            Return All.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return All.GetEnumerator()
        End Function
    End Class

    Public Class ListBox
        Inherits Control
        Public ReadOnly Property Items As New ItemCollection(Me)
        Private _index As Integer = -1

        ' A list box's ComboList sets its items.
        Public Overrides Property ComboList As String
            Get
                Return String.Join("|", Items)
            End Get
            Set(value As String)
                Items.Clear()
                Items.AddRange((value & "").Split("|"c).Where(Function(v) v <> ""))
            End Set
        End Property
        Public Shadows Property SelectedIndex As Integer
            Get
                Return _index
            End Get
            Set(value As Integer)
                If value >= Items.Count Then value = Items.Count - 1
                If _index = value Then Exit Property
                _index = value
                Raise("SelectedIndexChanged")
            End Set
        End Property
        Public Property SelectedItem As Object
            Get
                Return If(_index >= 0 AndAlso _index < Items.Count, Items(_index), Nothing)
            End Get
            Set(value As Object)
                SelectedIndex = Items.IndexOf(value)
            End Set
        End Property
        Public ReadOnly Property SelectedValue As Object
            Get
                Return SelectedItem
            End Get
        End Property
        Public Overrides Property Value As Object
            Get
                Return SelectedItem
            End Get
            Set(value As Object)
                SelectedIndex = Items.IndexOf(value)
            End Set
        End Property
        Public Overrides Property Text As String
            Get
                Return If(SelectedItem Is Nothing, "", SelectedItem.ToString())
            End Get
            Set(value As String)
                SelectedIndex = Items.IndexOf(value)
            End Set
        End Property
    End Class

    Public Class ItemCollection
        Implements IEnumerable(Of Object)
        Private ReadOnly list As New List(Of Object)
        Private ReadOnly owner As ListBox
        Friend Sub New(owner As ListBox)
            Me.owner = owner
        End Sub
        Default Public Property Item(index As Integer) As Object
            Get
                Return list(index)
            End Get
            Set(value As Object)
                list(index) = value
            End Set
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property
        Public Function Add(item As Object) As Integer
            list.Add(item)
            Return list.Count - 1
        End Function
        Public Sub AddRange(items As IEnumerable)
            For Each i In items
                list.Add(i)
            Next
        End Sub
        Public Sub Remove(item As Object)
            Dim i = IndexOf(item)
            If i >= 0 Then RemoveAt(i)
        End Sub
        Public Sub RemoveAt(index As Integer)
            list.RemoveAt(index)
            If owner.SelectedIndex >= list.Count Then owner.SelectedIndex = list.Count - 1
        End Sub
        Public Sub Clear()
            list.Clear()
            owner.SelectedIndex = -1
        End Sub
        Public Function Contains(item As Object) As Boolean
            Return IndexOf(item) >= 0
        End Function
        Public Function IndexOf(item As Object) As Integer
            Return list.FindIndex(Function(x) String.Equals(x & "", item & ""))
        End Function
        Public Function GetEnumerator() As IEnumerator(Of Object) Implements IEnumerable(Of Object).GetEnumerator
            Return list.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list.GetEnumerator()
        End Function
    End Class

    ' A grid control on a form; its Table is the project's table "<form>_<control>".
    Public Class Table
        Inherits Control
        Public Property TableName As String
        Public ReadOnly Property AddCommand As New TabPage()
        Public ReadOnly Property DeleteCommand As New TabPage()
        Public ReadOnly Property ClearCommand As New TabPage()
        Public ReadOnly Property Table As Foxtable.Table
            Get
                Return Host.Tables(TableName)
            End Get
        End Property
        ' The grid control shows or hides the table itself.
        Public Overrides Property Visible As Boolean
            Get
                Return Table.Visible
            End Get
            Set(value As Boolean)
                Table.Visible = value
            End Set
        End Property
    End Class
End Namespace
