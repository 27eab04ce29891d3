' Stand-in for the host platform's user interface, in text: one action a line on standard
' input, printing what a user would see (see README, "The shell").
Public Module Shell
    Public Sub Run(input As IO.TextReader)
        Dim line = input.ReadLine()
        While line IsNot Nothing AndAlso Not Host.Exiting
            line = line.Trim()
            If line <> "" AndAlso Not line.StartsWith("#") Then
                Host.Say("> " & line)
                Try
                    If Not HostWindowAct(line) Then Act(line)
                    System.Windows.Forms.Application.DoEvents()
                Catch ex As Exception
                    Host.Say("ERROR: " & ex.Message)
                End Try
            End If
            line = input.ReadLine()
        End While
    End Sub

    ' Actions on the host's own windows (code editor, command window, filter dialog).
    Public Function HostWindowAct(line As String) As Boolean
        Dim w = Words(line, 3)
        Dim target = w(1).Split("."c)(0)
        If Not HostWindows.IsWindow(target) Then Return False
        Select Case w(0).ToLowerInvariant()
            Case "open" : HostWindows.Show(target)
            Case "close" : HostWindows.Close(target)
            Case "click" : CType(HostWindows.Find(w(1)), System.Windows.Forms.Button).PerformClick()
            Case "set"
                Dim value = Words(line, 3)(2).Replace("\n", vbLf)
                If w(1).EndsWith(".Selection") Then
                    Dim box = CType(HostWindows.Find(w(1).Substring(0, w(1).Length - 10)), System.Windows.Forms.RichTextBox)
                    Dim a = CInt(value.Split("-"c)(0)) - 1, b = CInt(value.Split("-"c)(1)) - 1
                    box.SelectionStart = box.GetFirstCharIndexFromLine(a)
                    ' Mono's SelectionLength counts each line break once more than it selects: the
                    ' selection is shortened until its start plus that length ends on line b.
                    Dim length = box.GetFirstCharIndexFromLine(b) + box.Lines(b).Length - box.SelectionStart
                    Do
                        box.SelectionLength = length
                        If length = 0 OrElse box.GetLineFromCharIndex(box.SelectionStart + box.SelectionLength) <= b Then Exit Do
                        length -= 1
                    Loop
                Else
                    CType(HostWindows.Find(w(1)), System.Windows.Forms.Control).Text = value
                End If
            Case "get"
                Dim c = HostWindows.Find(w(1))
                Dim text = If(TypeOf c Is System.Windows.Forms.ToolStripItem, CType(c, System.Windows.Forms.ToolStripItem).Text, CType(c, System.Windows.Forms.Control).Text)
                If TypeOf c Is System.Windows.Forms.ComboBox Then text = String.Join(", ", CType(c, System.Windows.Forms.ComboBox).Items.Cast(Of Object)())
                If TypeOf c Is System.Windows.Forms.ToolStripSplitButton Then text &= " [" & String.Join(", ", CType(c, System.Windows.Forms.ToolStripSplitButton).DropDownItems.Cast(Of System.Windows.Forms.ToolStripItem)().Select(Function(i) i.Text)) & "]"
                Host.Say("VALUE: " & w(1) & " = " & text.Replace(vbLf, "\n"))
            Case Else : Return False
        End Select
        Return True
    End Function

    Private Function Words(s As String, n As Integer) As String()
        Dim parts = s.Split(New Char() {" "c}, n, StringSplitOptions.RemoveEmptyEntries)
        Return parts.Concat(Enumerable.Repeat("", n - parts.Length)).ToArray()
    End Function

    Private Function Ctl(path As String) As WinForm.Control
        Dim i = path.IndexOf("."c)
        Return CType(GlobalProperties.Forms(path.Substring(0, i)).Controls(path.Substring(i + 1)), WinForm.Control)
    End Function

    Private Function RowIndex(s As String) As Integer
        Return CInt(s) - 1
    End Function

    Public Sub Act(line As String)
        Dim w = Words(line, 2)
        Dim rest = w(1)
        Select Case w(0).ToLowerInvariant()
            Case "open" : GlobalProperties.Forms(rest).Open()
            Case "close" : GlobalProperties.Forms(rest).Close()
            Case "set"
                Dim a = Words(rest, 2)
                Dim c = Ctl(a(0))
                If Not c.Enabled Then Host.Say("DISABLED: " & a(0)) : Exit Sub
                If c.ReadOnly OrElse c.Kind = "DropBox" AndAlso Not c.AllowEditValue Then Host.Say("READONLY: " & a(0)) : Exit Sub
                c.Focus()
                SetValue(c, a(1))
            Case "click"
                Dim c = Ctl(rest)
                If Not c.Enabled Then Host.Say("DISABLED: " & rest) : Exit Sub
                If TypeOf c Is WinForm.PictureViewer AndAlso Not CType(c, WinForm.PictureViewer).AddCommand.Visible Then Host.Say("NO ADD: " & rest) : Exit Sub
                c.Focus()
                c.Raise("MouseEnter")
                c.Raise("MouseDown", New ControlMouseEventArgs(c.Form, c, System.Windows.Forms.MouseButtons.Left, 0, 0))
                c.Raise("Click")
                If c.Kind = "PictureViewer" Then Host.AttachFile(c)
                If c.Kind = "CheckBox" Then c.Checked = Not c.Checked
                If c.Kind = "DropBox" Then c.Raise("ModalButtonClick")
                If c.DropDown IsNot Nothing Then GlobalProperties.Forms(c.DropDown).Open()
            Case "enter" : Ctl(rest).Focus()
            Case "node" : NodeAction(rest)
            Case "tick"
                Dim f = GlobalProperties.Forms(rest)
                If Not f.TimerEnabled Then Host.Say("TIMER OFF: " & rest) : Exit Sub
                Host.RaiseForm(f, f.Id, "TimerTick", New FormEventArgs(f))
            Case "edit"
                Dim a = Words(rest, 4)
                Dim t = Go(a(0), a(1), a(2))
                Dim e As New RowColEventArgs(t, t.Current, t.Cols(a(2)))
                Host.RaiseTable(t.DataTable, "PrepareEdit", e)
                If e.Cancel OrElse Not t.AllowEdit OrElse Not t.Cols(a(2)).AllowEdit Then Host.Say("READONLY: " & a(2)) : Exit Sub
                Dim list = t.Cols(a(2)).ComboList
                If Not t.Cols(a(2)).AllowDirectType AndAlso list <> "" AndAlso a(3) <> "" AndAlso Not list.Split("|"c).Contains(a(3)) Then Host.Say("NOT IN LIST: " & a(3)) : Exit Sub
                Dim row = t.Current
                Host.RaiseTable(t.DataTable, "ChangeEdit", New ChangeEditEventArgs(t, row, t.Cols(a(2)), a(3)))
                t.Position = row.Index
                row(a(2)) = If(a(3) = "", Nothing, CObj(a(3)))
            Case "add"
                Dim t = GlobalProperties.Tables(rest)
                Host.Focus(t)
                t.AddNew()
            Case "remove"
                Dim a = Words(rest, 2)
                Go(a(0), a(1), "").Current.Delete()
            Case "go"
                Dim a = Words(rest, 3)
                Go(a(0), a(1), a(2))
            Case "dblclick", "button"
                Dim a = Words(rest, 3)
                If a(0).Contains(".") Then Ctl(a(0)).Raise("DoubleClick") : Exit Sub
                Dim t = Go(a(0), a(1), a(2))
                Host.RaiseTable(t.DataTable, If(w(0).ToLower() = "button", "CellButtonClick", "DoubleClick"), New RowColEventArgs(t, t.Current, t.Cols(a(2))))
                Dim dropDown As String = Nothing
                If w(0).ToLower() = "button" AndAlso Host.DropDowns.TryGetValue(t.Name & "." & a(2), dropDown) Then GlobalProperties.Forms(dropDown).Open()
            Case "menu"
                Dim a = Words(rest, 3)
                Dim head = a(1).ToLower() = "head"
                ' A right-click on a selected row keeps the selection (taking the column clicked);
                ' elsewhere it moves the cursor.
                Dim t = GlobalProperties.Tables(a(0))
                If Not head AndAlso RowIndex(a(1)) >= t.TopRow AndAlso RowIndex(a(1)) <= t.BottomRow Then
                    Host.Focus(t)
                    t.ColSel = t.Cols(a(2)).Index
                Else
                    t = Go(a(0), If(head, "1", a(1)), a(2))
                End If
                Dim e As New BeforeShowContextMenuEventArgs(t, t.Current, t.Cols(a(2)), If(head, HitTypeEnum.ColHead, HitTypeEnum.Cell))
                Host.RaiseTable(t.DataTable, "BeforeShowContextMenu", e)
                If e.ContextMenu IsNot Nothing Then e.ContextMenu.Show()
            Case "pick"
                Dim m = Host.OpenMenu
                Dim item = m?.List.FirstOrDefault(Function(i) i.Visible AndAlso (String.Equals(i.Name, rest, StringComparison.OrdinalIgnoreCase) OrElse i.Text = rest))
                If item Is Nothing Then Host.Say("NO ITEM: " & rest) Else item.PerformClick()
            Case "ribbon" : Host.ClickRibbon(rest)
            Case "plan" : Host.RunPlan(rest)
            Case "show" : Show(GlobalProperties.Tables(rest))
            Case "get"
                Dim c = Ctl(rest)
                Host.Say(String.Format("VALUE: {0} = {1} | text={2} | enabled={3} | visible={4}", rest, Describe(c), c.Text, c.Enabled, c.Visible))
            Case "sql"
                If Not rest.TrimStart().StartsWith("select", StringComparison.OrdinalIgnoreCase) Then Host.Say("ROWS: " & Db.NonQuery(Db.Main, rest)) : Exit Sub
                Dim t = Db.Query(Db.Main, rest)
                Host.Say(String.Join(" | ", t.Columns.Cast(Of System.Data.DataColumn)().Select(Function(c) c.ColumnName)))
                For Each r As System.Data.DataRow In t.Rows
                    Host.Say(String.Join(" | ", r.ItemArray.Select(Function(v) Cell(v))))
                Next
            Case "answer" : Host.Answers.Enqueue(rest)
            Case Else : Host.Say("UNKNOWN: " & w(0))
        End Select
    End Sub

    Private Function Describe(c As WinForm.Control) As String
        If TypeOf c Is WinForm.TreeView Then
            Dim tv = CType(c, WinForm.TreeView)
            Return String.Join(", ", tv.AllNodes.Select(Function(n) n.FullPath & If(n.Checked, "[x]", "") & If(n.Expanded, "[+]", ""))) & If(tv.SelectedNode Is Nothing, "", " ; selected=" & tv.SelectedNode.FullPath)
        ElseIf TypeOf c Is WinForm.ListBox Then
            Return String.Join(", ", CType(c, WinForm.ListBox).Items) & " ; selected=" & c.Text
        ElseIf TypeOf c Is WinForm.TabControl Then
            Dim tc = CType(c, WinForm.TabControl)
            Return String.Join(", ", tc.TabPages.Select(Function(p) p.Name & If(p.Visible, "", "(hidden)") & If(p.Enabled, "", "(disabled)")))
        End If
        Return Cell(c.Value)
    End Function

    Private Sub SetValue(c As WinForm.Control, v As String)
        Select Case (c.Kind & "").ToLowerInvariant()
            Case "checkbox", "radiobutton" : c.Checked = CBool(v)
            Case "datetimepicker" : c.Value = If(v = "", Nothing, CObj(CDate(v)))
            Case "tabcontrol"
                Dim tc = CType(c, WinForm.TabControl)
                tc.SelectedPage = tc.TabPages(v)
            Case "listbox"
                CType(c, WinForm.ListBox).SelectedIndex = CType(c, WinForm.ListBox).Items.IndexOf(v)
            Case Else
                c.Value = If(v = "", Nothing, CObj(v))
        End Select
    End Sub

    Private Sub NodeAction(rest As String)
        Dim a = Words(rest, 2)
        Dim tv = CType(Ctl(a(0)), WinForm.TreeView)
        Dim path = a(1), act = "click"
        Dim k = path.LastIndexOf(" "c)
        If k > 0 AndAlso {"click", "double", "check", "uncheck", "expand"}.Contains(path.Substring(k + 1).ToLower()) Then
            act = path.Substring(k + 1).ToLower() : path = path.Substring(0, k)
        End If
        tv.Focus()
        Dim node = tv.AllNodes.FirstOrDefault(Function(n) n.FullPath = path)
        If node Is Nothing Then Host.Say("NO NODE: " & path) : Exit Sub
        Select Case act
            Case "check" : tv.SelectedNode = node : node.Checked = True
            Case "uncheck" : tv.SelectedNode = node : node.Checked = False
            Case "expand" : node.Expand()
            Case "double"
                tv.SelectedNode = node
                Host.RaiseForm(tv.Form, tv.Id, "NodeMouseDoubleClick", New TreeViewEventArgs(tv.Form, tv, node))
            Case Else
                tv.SelectedNode = node
                Host.RaiseForm(tv.Form, tv.Id, "NodeMouseClick", New TreeViewEventArgs(tv.Form, tv, node))
        End Select
    End Sub

    ' Moves to a row; "2-4" selects rows 2 to 4, the cursor on row 2.
    Private Function Go(table As String, row As String, col As String) As Table
        Dim t = GlobalProperties.Tables(table)
        Host.Focus(t)
        If col <> "" Then t.ColSel = t.Cols(col).Index
        t.Position = RowIndex(row.Split("-"c)(0))
        If row.Contains("-") Then t.RowSel = RowIndex(row.Split("-"c)(1))
        Return t
    End Function

    Friend Function Cell(v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        If TypeOf v Is Date Then Return CDate(v).ToString(If(CDate(v).TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"))
        Return v.ToString()
    End Function

    Private Sub Show(t As Table)
        Dim cols = t.Cols.Where(Function(c) c.Visible).ToList()
        Host.Say("TABLE: " & t.Name & " (" & t.Count & " rows" & If(t.Filter = "", "", ", filter " & t.Filter) & ")")
        Host.Say(String.Join(" | ", cols.Select(Function(c) c.Caption)))
        For Each r In t.Rows
            Dim cells As New List(Of String)
            For Each c In cols
                Dim e As New DrawCellEventArgs(t, r, c, Cell(If(r.IsNull(c.Name), Nothing, r(c.Name))))
                Host.RaiseTable(t.DataTable, "DrawCell", e)
                cells.Add(e.Text & If(e.Style = "", "", "{" & e.Style & "}"))
            Next
            Host.Say((r.Index + 1) & ": " & String.Join(" | ", cells))
        Next
    End Sub
End Module
