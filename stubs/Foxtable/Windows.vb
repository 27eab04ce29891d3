' Stand-in for the host platform's own windows: the code editor, the command window and the grid's
' filter dialog, as real WinForms forms with just the controls on the paths part 001 and plan 计划1
' follow. The code windows' buttons hand their clicks to the members Project.xml names.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml.Linq

Friend Module HostWindows
    Friend ReadOnly Open As New Dictionary(Of String, System.Windows.Forms.Form)(StringComparer.OrdinalIgnoreCase)
    Friend Definitions As IEnumerable(Of XElement) = {}

    <DllImport("libX11")> Private Function XChangeProperty(display As IntPtr, w As IntPtr, prop As IntPtr, type As IntPtr, format As Integer, mode As Integer, ByRef data As IntPtr, n As Integer) As Integer
    End Function
    <DllImport("libX11")> Private Function XFlush(display As IntPtr) As Integer
    End Function

    Friend Function IsWindow(name As String) As Boolean
        Return Definitions.Any(Function(d) String.Equals(d.@name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Friend Sub Show(name As String)
        Dim f As System.Windows.Forms.Form = If(name.Equals("FilterEditorForm", StringComparison.OrdinalIgnoreCase), New C1.Win.C1FlexGrid.FilterEditorForm(), CodeWindow(name))
        For Each b In Definitions.First(Function(d) String.Equals(d.@name, name, StringComparison.OrdinalIgnoreCase)).Elements("Button")
            Dim member = b.@member
            Dim button As New Button With {.Name = b.@name, .Text = b.@name}
            AddHandler button.Click, Sub(s, e) Host.RaiseWith(member, s, e)
            f.Controls.Add(button)
        Next
        f.Show()
        Open(name) = f
        Activate(f)
        Host.Say("WINDOW: " & name & " opened")
    End Sub

    Friend Sub Close(name As String)
        Dim f As System.Windows.Forms.Form = Nothing
        If Not Open.TryGetValue(name, f) Then Exit Sub
        Open.Remove(name)
        f.Close()
        Application.DoEvents()
        Activate(Open.Values.LastOrDefault())
    End Sub

    ' Marks the window as the active one, as a window manager would (Form.ActiveForm reads it).
    Private Sub Activate(f As System.Windows.Forms.Form)
        Dim x11 = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUIX11")
        Dim flags = Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic
        Dim display = x11?.GetField("DisplayHandle", flags)?.GetValue(Nothing)
        If display Is Nothing Then Exit Sub
        Dim handle = If(f Is Nothing, IntPtr.Zero, f.Handle)
        XChangeProperty(CType(display, IntPtr), CType(x11.GetField("RootWindow", flags).GetValue(Nothing), IntPtr), CType(x11.GetField("_NET_ACTIVE_WINDOW", flags).GetValue(Nothing), IntPtr), New IntPtr(33), 32, 0, handle, 1)
        XFlush(CType(display, IntPtr))
        Application.DoEvents()
    End Sub

    ' frmCommand: SplitContainer1 › MyCodeEditor21 › SplitContainer1 › SplitContainer2 › Editor;
    ' frmCodeEditor: MyCodeEditor1 › SplitContainer1 › SplitContainer2 › Editor.
    Private Function CodeWindow(name As String) As System.Windows.Forms.Form
        Dim f As New System.Windows.Forms.Form With {.Name = name, .Text = name}
        Dim inner As New SplitContainer With {.Name = "SplitContainer1"}
        Dim code As New SplitContainer With {.Name = "SplitContainer2"}
        code.Panel1.Controls.Add(New RichTextBox With {.Name = "Editor", .Multiline = True, .WordWrap = False})
        inner.Panel1.Controls.Add(code)
        Dim editor As New UserControl With {.Name = If(name = "frmCommand", "MyCodeEditor21", "MyCodeEditor1")}
        editor.Controls.Add(inner)
        If name = "frmCommand" Then
            Dim outer As New SplitContainer With {.Name = "SplitContainer1"}
            outer.Panel1.Controls.Add(editor)
            f.Controls.Add(outer)
        Else
            f.Controls.Add(editor)
        End If
        Return f
    End Function

    ' A control (or tool strip item) of an open window, by name.
    Friend Function Find(path As String) As Object
        Dim i = path.IndexOf("."c)
        Dim f = Open(path.Substring(0, i))
        Dim name = path.Substring(i + 1)
        Dim c = f.Controls.Find(name, True).FirstOrDefault()
        If c IsNot Nothing Then Return c
        For Each strip In f.Controls.Find("_toolStrip", True).OfType(Of ToolStrip)()
            Dim item = strip.Items.Find(name, True).FirstOrDefault()
            If item IsNot Nothing Then Return item
        Next
        Throw New ArgumentException("控件不存在: " & path)
    End Function
End Module
