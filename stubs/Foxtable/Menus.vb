' Stand-in for the host platform: context menus, their items, and the grid commands (Syscmd)
' the menus and ribbon run on the current table.
Public Class ContextMenuItem
    Public Property Name As String
    Public Property Id As String
    Public Property Text As String
    Public Property Visible As Boolean = True
    Public Property Enabled As Boolean = True
    Public Sub PerformClick()
        Host.RaiseById("Click_" & Id, New ContextCommandEventArgs(Me))
    End Sub
End Class

Public Class ContextMenu
    Public Property Name As String
    Public Property Id As String
    Friend ReadOnly List As New List(Of ContextMenuItem)
    Default Public ReadOnly Property Item(name As String) As ContextMenuItem
        Get
            Return List.FirstOrDefault(Function(i) String.Equals(i.Name, name, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    ' Opens the menu: its Popup handler runs, then the visible items are offered.
    Public Sub Show(Optional owner As Object = Nothing, Optional x As Integer = 0, Optional y As Integer = 0)
        ' The owner, x and y arguments are ignored in this stub. On the host they set where the
        ' menu appears; here the call goes straight to Host.ShowMenu.
        Host.ShowMenu(Me)
    End Sub
End Class

Public Class ContextMenuCollection
    Friend ReadOnly List As New Dictionary(Of String, ContextMenu)(StringComparer.OrdinalIgnoreCase)
    Default Public ReadOnly Property Item(name As String) As ContextMenu
        Get
            Return Items(name)
        End Get
    End Property
    Public ReadOnly Property Items(name As String) As ContextMenu
        Get
            Dim m As ContextMenu = Nothing
            If Not List.TryGetValue(name, m) Then Throw New ArgumentException("菜单不存在: " & name)
            Return m
        End Get
    End Property
End Class

Public Class SyscmdCommands
    Public ReadOnly Property Sort As New SortCommands()
    Public ReadOnly Property Column As New ColumnCommands()
    Public ReadOnly Property Row As New RowCommands()
    Public ReadOnly Property Project As New ProjectCommands()
    Public ReadOnly Property Filter As New FilterCommands()
End Class

Public Class SortCommands
    Public Sub Ascending()
        Dim t = Host.Current
        If t IsNot Nothing Then t.Sort = "[" & t.Cols(t.ColSel).Name & "]"
    End Sub
    Public Sub Descending()
        Dim t = Host.Current
        If t IsNot Nothing Then t.Sort = "[" & t.Cols(t.ColSel).Name & "] DESC"
    End Sub
End Class

Public Class ColumnCommands
    Private Function Sel() As Col
        Dim t = Host.Current
        Return If(t Is Nothing, Nothing, t.Cols(t.ColSel))
    End Function
    Private Sub Move(offset As Integer)
        Dim t = Host.Current
        If t Is Nothing Then Exit Sub
        Dim names = t.Cols.Select(Function(c) c.Name).ToList()
        Dim i = t.ColSel, j = t.ColSel + offset
        If j < 0 OrElse j >= names.Count Then Exit Sub
        Dim n = names(i) : names(i) = names(j) : names(j) = n
        t.Cols.Order = names
        t.ColSel = j
    End Sub
    Public Sub MoveLeft()
        Move(-1)
    End Sub
    Public Sub MoveRight()
        Move(1)
    End Sub
    Public Sub Hide()
        Dim c = Sel()
        If c IsNot Nothing Then c.Visible = False
    End Sub
    Public Sub UnHide()
        Dim t = Host.Current
        If t Is Nothing Then Exit Sub
        For Each c In t.Cols
            c.Visible = True
        Next
    End Sub
    Public Sub Freeze()
        Dim t = Host.Current
        If t IsNot Nothing Then t.Frozen = t.ColSel + 1
    End Sub
    Public Sub UnFreeze()
        Dim t = Host.Current
        If t IsNot Nothing Then t.Frozen = 0
    End Sub
    ' Asks for the selected column's width, unless the table's BeforeResizeColumn refuses it.
    Public Sub Width()
        Dim c = Sel()
        If c Is Nothing Then Exit Sub
        Dim e As New RowColPositionEventArgs(c.Table, c.Index)
        Host.RaiseTable(c.Table.DataTable, "BeforeResizeColumn", e)
        If e.Cancel Then Host.Say("FIXED: " & c.Name) : Exit Sub
        Dim w = Host.Ask("列宽: " & c.Name)
        If w IsNot Nothing AndAlso IsNumeric(w) Then c.Width = CInt(w)
    End Sub
End Class

Public Class RowCommands
    Public Sub Delete()
        Dim t = Host.Current
        If t IsNot Nothing AndAlso t.Current IsNot Nothing Then t.Current.Delete()
    End Sub
End Class

Public Class ProjectCommands
    ' The update server can't be had: this stand-in only says there is nothing newer.
    Public Sub Update(Optional prompt As Boolean = True, Optional restart As Boolean = True)
        Host.Say("UPDATE: 已是最新版本")
    End Sub
    ''' <summary>
    ''' On the host this command ends the program. This stub only prints EXIT and sets Host.Exiting,
    ''' which makes Shell.Run's loop stop before it acts on another line.
    ''' </summary>
    Public Sub [Exit]()
        Host.Say("EXIT")
        Host.Exiting = True
    End Sub
End Class

Public Class FilterCommands
    Public Sub Advanced()
        Host.Say("FILTER: " & If(Host.Current Is Nothing, "", Host.Current.Name))
    End Sub
End Class
