' Stand-in for the host platform's user: while a modal MessageBox or file dialog of
' System.Windows.Forms is open, a WinForms timer finds it, prints what it shows and answers it
' with the next queued answer (Host.Answers), as the user would.
Imports System.Reflection
Imports System.Windows.Forms

Friend Module Dialogs
    <ThreadStatic> Private timer As Timer

    ' One timer on each thread that shows dialogs: a modal loop only runs its own thread's timers.
    ' A file dialog opens in the folder Mono remembers (~/.mono/mwf_config); when that folder is
    ' gone Mono falls back to ~/Desktop, and where that is missing too its dialog never comes up:
    ' a remembered folder that is gone is replaced by the current one.
    Friend Sub Start()
        Dim config = GetType(Form).Assembly.GetType("System.Windows.Forms.MWFConfig")
        Dim last = config.GetMethod("GetValue", {GetType(String), GetType(String)}).Invoke(Nothing, {"FileDialog", "LastFolder"})
        If TypeOf last Is String AndAlso Not IO.Directory.Exists(CStr(last)) Then config.GetMethod("SetValue").Invoke(Nothing, {"FileDialog", "LastFolder", Environment.CurrentDirectory})
        If timer IsNot Nothing Then Exit Sub
        timer = New Timer With {.Interval = 20}
        AddHandler timer.Tick, AddressOf Tick
        timer.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If answered.Contains(f) Then Continue For
            Dim kind = f.GetType().FullName
            If kind.EndsWith("MessageBoxForm") Then
                Answer(f)
            ElseIf kind.EndsWith("DialogForm") Then
                AnswerFile(f)
            End If
        Next
    End Sub

    Private Function Buttons(c As Control) As List(Of Button)
        Dim all As New List(Of Button)
        For Each x As Control In c.Controls
            If TypeOf x Is Button Then all.Add(CType(x, Button))
            all.AddRange(Buttons(x))
        Next
        Return all
    End Function

    Private Sub Answer(f As Form)
        Dim field = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim text = If(field Is Nothing, f.Text, CStr(field.GetValue(f)))
        Host.Say("MESSAGE: " & text)
        Dim bs = Buttons(f)
        Dim wanted = If(Host.Answers.Count > 0, Host.Answers.Dequeue().Split(" "c)(0), If(bs.Count > 0, bs(0).Text.Replace("&", ""), "OK"))
        Dim b = bs.FirstOrDefault(Function(x) String.Equals(x.Text.Replace("&", ""), wanted, StringComparison.OrdinalIgnoreCase))
        If b Is Nothing Then b = bs.FirstOrDefault()
        Host.Say("ANSWER: " & If(b Is Nothing, "", b.Text.Replace("&", "")))
        If b IsNot Nothing Then Later(f, AddressOf b.PerformClick) Else Later(f, AddressOf f.Close)
    End Sub

    Private Sub AnswerFile(f As Form)
        Dim a = If(Host.Answers.Count > 0, Host.Answers.Dequeue(), "Cancel")
        Dim i = a.IndexOf(" "c)
        Dim path = If(i > 0, a.Substring(i + 1), "")
        Host.Say("FILE: " & f.Text & If(path = "", " (cancelled)", " -> " & path))
        If path = "" Then Later(f, AddressOf f.Close) : Exit Sub
        Dim box = Find(Of ComboBox)(f).First(Function(c) c.DropDownStyle <> ComboBoxStyle.DropDownList)
        box.Text = path
        Later(f, AddressOf CType(f.AcceptButton, Button).PerformClick)
    End Sub

    ' Answers once this tick is over, so a dialog the answer opens (a file-exists prompt) gets its own ticks.
    Private ReadOnly answered As New HashSet(Of Form)

    Private Sub Later(f As Form, act As MethodInvoker)
        answered.Add(f)
        AddHandler f.Closed, Sub() answered.Remove(f)
        f.BeginInvoke(act)
    End Sub

    Private Function Find(Of T As Control)(c As Control) As List(Of T)
        Dim all As New List(Of T)
        For Each x As Control In c.Controls
            If TypeOf x Is T Then all.Add(CType(x, T))
            all.AddRange(Find(Of T)(x))
        Next
        Return all
    End Function
End Module
