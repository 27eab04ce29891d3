' Stand-in for the host platform: the arguments the host hands to the parts' event handlers.
Public Class DataColEventArgs
    Inherits EventArgs
    Public ReadOnly Property DataTable As DataTable
    Public ReadOnly Property DataRow As DataRow
    Public ReadOnly Property DataCol As DataCol
    Public Property NewValue As Object
    Public ReadOnly Property OldValue As Object
    Public Property Cancel As Boolean
    Public Sub New(t As DataTable, r As DataRow, c As DataCol, newValue As Object, oldValue As Object)
        DataTable = t : DataRow = r : DataCol = c : Me.NewValue = newValue : Me.OldValue = oldValue
    End Sub
End Class

Public Class DataRowEventArgs
    Inherits EventArgs
    Public ReadOnly Property DataTable As DataTable
    Public ReadOnly Property DataRow As DataRow
    Public Property Cancel As Boolean
    Public Sub New(t As DataTable, r As DataRow)
        DataTable = t : DataRow = r
    End Sub
End Class

Public Class TableEventArgs
    Inherits EventArgs
    Public ReadOnly Property Table As Table
    Public Sub New(t As Table)
        Table = t
    End Sub
    Public ReadOnly Property Position As Integer
        Get
            Return Table.Position
        End Get
    End Property
End Class

Public Class RowColEventArgs
    Inherits TableEventArgs
    Public ReadOnly Property Row As Row
    Public ReadOnly Property Col As Col
    Public Property Cancel As Boolean
    Public Sub New(t As Table, r As Row, c As Col)
        MyBase.New(t)
        Row = r : Col = c
    End Sub
    Public ReadOnly Property DataRow As DataRow
        Get
            Return Row?.DataRow
        End Get
    End Property
    Public ReadOnly Property DataCol As DataCol
        Get
            Return Col?.DataCol
        End Get
    End Property
End Class

Public Class ChangeEditEventArgs
    Inherits RowColEventArgs
    Public Property Text As String
    Public Sub New(t As Table, r As Row, c As Col, text As String)
        MyBase.New(t, r, c)
        Me.Text = text
    End Sub
End Class

Public Class RowColPositionEventArgs
    Inherits TableEventArgs
    Public Property Cancel As Boolean
    Private ReadOnly _pos As Integer
    Public Sub New(t As Table, position As Integer)
        MyBase.New(t)
        _pos = position
    End Sub
    Public Shadows ReadOnly Property Position As Integer
        Get
            Return _pos
        End Get
    End Property
End Class

Public Class CellRange
    Public Property RowSel As Integer
    Public Property ColSel As Integer
    Public Sub New(row As Integer, col As Integer)
        RowSel = row : ColSel = col
    End Sub
End Class

Public Class CellRangeChangeEventArgs
    Inherits TableEventArgs
    Public ReadOnly Property OldRange As CellRange
    Public ReadOnly Property NewRange As CellRange
    Public Property Cancel As Boolean
    Public Sub New(t As Table, oldRow As Integer, newRow As Integer)
        MyBase.New(t)
        OldRange = New CellRange(oldRow, t.ColSel) : NewRange = New CellRange(newRow, t.ColSel)
    End Sub
End Class

Public Class CellStyle
    Public Property Name As String
    Public Property BackColor As System.Drawing.Color
End Class

Public Class DrawCellEventArgs
    Inherits RowColEventArgs
    Public Property Style As String
    Public Property Text As String
    Public Sub New(t As Table, r As Row, c As Col, text As String)
        MyBase.New(t, r, c)
        Me.Text = text
    End Sub
End Class

Public Enum HitTypeEnum
    None = 0
    ColHead = 1
    Cell = 2
    RowHead = 3
End Enum

Public Class BeforeShowContextMenuEventArgs
    Inherits RowColEventArgs
    Public Property ContextMenu As ContextMenu
    Public Property HitType As HitTypeEnum
    Public Sub New(t As Table, r As Row, c As Col, hit As HitTypeEnum)
        MyBase.New(t, r, c)
        HitType = hit
    End Sub
End Class

Public Class BeforeAttachFileEvents
    Inherits RowColEventArgs
    Public Property SubFolder As String = ""
    Public Sub New(t As Table, r As Row, c As Col)
        MyBase.New(t, r, c)
    End Sub
End Class

Public Class BeforeConnectOuterDataSourceEventArgs
    Inherits EventArgs
    Public Property Name As String
    Public Property ProjectPath As String
    Public Property ConnectionString As String
End Class

Public Class FormEventArgs
    Inherits EventArgs
    Public ReadOnly Property Form As WinForm.Form
    Public Property Cancel As Boolean
    Public Sub New(f As WinForm.Form)
        Form = f
    End Sub
End Class

Public Class ControlEventArgs
    Inherits FormEventArgs
    Public ReadOnly Property Sender As Object
    Public Sub New(f As WinForm.Form, sender As Object)
        MyBase.New(f)
        Me.Sender = sender
    End Sub
End Class

Public Class TreeViewEventArgs
    Inherits ControlEventArgs
    Public ReadOnly Property Node As WinForm.TreeNode
    Public Sub New(f As WinForm.Form, sender As Object, node As WinForm.TreeNode)
        MyBase.New(f, sender)
        Me.Node = node
    End Sub
End Class

Public Class ControlMouseEventArgs
    Inherits ControlEventArgs
    Public ReadOnly Property Button As System.Windows.Forms.MouseButtons
    Public ReadOnly Property X As Integer
    Public ReadOnly Property Y As Integer
    Public Sub New(f As WinForm.Form, sender As Object, button As System.Windows.Forms.MouseButtons, x As Integer, y As Integer)
        MyBase.New(f, sender)
        Me.Button = button : Me.X = x : Me.Y = y
    End Sub
End Class

Public Class ContextCommandEventArgs
    Inherits EventArgs
    Public ReadOnly Property Item As ContextMenuItem
    Public Sub New(item As ContextMenuItem)
        Me.Item = item
    End Sub
End Class

Public Class ContextMenuEventArgs
    Inherits EventArgs
    Public ReadOnly Property ContextMenu As ContextMenu
    Public Sub New(menu As ContextMenu)
        ContextMenu = menu
    End Sub
End Class

Public Class RibbonButtonEventArgs
    Inherits EventArgs
    Public ReadOnly Property Sender As Object
    Public Sub New(sender As Object)
        Me.Sender = sender
    End Sub
End Class

Namespace Global
    ' Part 009's UserCode.ff1e8970-ffca6f96.vb imports System.Windows.Forms and Foxtable and names
    ' the argument ControlEventArgs bare: the host's own type, found first in the global namespace.
    Public Class ControlEventArgs
        Inherits Foxtable.ControlEventArgs
        Public Sub New(f As Foxtable.WinForm.Form, sender As Object)
            MyBase.New(f, sender)
        End Sub
    End Class
End Namespace
