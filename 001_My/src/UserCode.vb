' Holds shared session values and icons, lets a panel drag its parent window through a Win32
' message, and adds editing helpers for a code editor's RichTextBox. CodeRichTextBox finds that
' box by walking named controls of the active form. Each click handler calls it first and does
' nothing when it returns Nothing. Option Compare Text makes string comparisons and Like
' case-insensitive.
Option Compare Text

Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Security
Imports C1.Win.C1Ribbon

Public Module UserCode
    '全局变量
    Public _UserName As String
    Public _UserGroup As String
    Public dta As Foxtable.DataTable
    Public PD As New List(Of String)

    Public clerk As Image = Foxtable.GlobalProperties.GetImage("员工资料卡 16x16.ico")
    Public transfer As Image = Foxtable.GlobalProperties.GetImage("人事调动 16x16.ico")
    Public lizhi As Image = Foxtable.GlobalProperties.GetImage("离职 16x16.ico")
    Public contract As Image = Foxtable.GlobalProperties.GetImage("合同 16x16.ico")

    Public WithEvents RbnBtn As RibbonButton

#Region "窗体拖动事件"

    Private Declare Function ReleaseCapture Lib "user32" () As Long
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const HTCAPTION As Integer = 2

    Public Sub Panel_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Button = MouseButtons.Left Then '判断按入的是否是左键 
            ReleaseCapture() '释放占用的鼠标 
            ' Releasing capture and then sending WM_NCLBUTTONDOWN with HTCAPTION makes Windows
            ' treat the press as a click on the parent's title bar, so the parent window follows
            ' the mouse.
            SendMessage(sender.Parent.Handle.ToInt32, WM_NCLBUTTONDOWN, HTCAPTION, 0&)  '向父窗发送左键拖动非工作区消息 
        End If
    End Sub

#End Region

#Region "代码编辑"

    ''' <summary>
    ''' 代码编辑框，针对命令窗口、代码编辑窗口的代码框处理。
    ''' </summary>
    Public Function CodeRichTextBox() As RichTextBox
        Dim frm As Form
        frm = Form.ActiveForm
        If frm Is Nothing Then Return Nothing
        ' Any other active form yields Nothing, which makes every caller exit.
        If Not (frm.Name = "frmCommand" Or frm.Name = "frmCodeEditor") Then Return Nothing

        Dim spt As SplitContainer

        '主分隔窗口
        If frm.Name = "frmCommand" Then
            '代码在容器1
            spt = CType(frm.Controls("SplitContainer1"), SplitContainer)
            '代码编辑器
            spt = CType(spt.Panel1.Controls("MyCodeEditor21").Controls("SplitContainer1"), SplitContainer)
        Else
            ' Both branches end on a SplitContainer whose Panel1 holds "SplitContainer2", and the
            ' Editor is reached from there.
            spt = CType(frm.Controls("MyCodeEditor1").Controls("SplitContainer1"), SplitContainer)
        End If
        '代码分隔窗口
        spt = CType(spt.Panel1.Controls("SplitContainer2"), SplitContainer)
        Return CType(spt.Panel1.Controls("Editor"), RichTextBox)
    End Function

    ''' <summary>
    ''' 功能说明
    ''' </summary>
    Public Sub BtnCodeExplain_Click(sender As Object, e As EventArgs)
        Dim cd As RichTextBox = CodeRichTextBox()
        If cd Is Nothing Then Exit Sub
        ' Text that already starts with the header skips the insert, so repeated clicks never
        ' stack headers.
        If cd.Text Like "'名称*" Then Exit Sub
        cd.Text = "'名称:" & vbCrLf & "'用途:" & vbCrLf & "'参数:" & vbCrLf & "'作者:" & vbTab & Environ("ComputerName") & vbCrLf & "'时间:" & vbTab & Date.Now & vbCrLf & vbCrLf & cd.Text
    End Sub

    ''' <summary>
    ''' 单行或多行的代码编辑。
    ''' </summary>
    Public Sub BtnCodeEdit_Click(sender As Object, e As EventArgs)
        Dim cd As RichTextBox = CodeRichTextBox()
        If cd Is Nothing OrElse cd.Text = "" Then Exit Sub
        Dim firstline As Long = cd.GetLineFromCharIndex(cd.SelectionStart)
        Dim lastline As Long = cd.GetLineFromCharIndex(cd.SelectionStart + cd.SelectionLength)
        Dim cdlines() As String = cd.Lines
        ' The button's Name picks the action. Unknown names exit before the text is touched.
        Select Case sender.Name
            Case "BtnNote"  '批量注释、取消注释
                For i As Long = firstline To lastline
                    ' Each line toggles on its own, so in a mixed selection commented lines lose
                    ' one quote and the rest gain one.
                    cdlines(i) = If(cdlines(i).StartsWith("'"), cdlines(i).Substring(1), "'" + cdlines(i))
                Next
            Case "BtnTabLeft"   '向左缩进
                For i As Long = firstline To lastline
                    ' Only exactly four leading spaces are removed. Lines with fewer are left
                    ' unchanged.
                    If cdlines(i).Length >= 4 AndAlso cdlines(i).Substring(0, 4) = Space(4) Then cdlines(i) = cdlines(i).Substring(4)
                Next
            Case "BtnTabRight"  '向右缩进
                For i As Long = firstline To lastline
                    cdlines(i) = Space(4) + cdlines(i)
                Next
            Case Else
                Exit Sub
        End Select

        ' Assigning Lines replaces the whole text and loses the selection, so the caret is then
        ' put back at the start of the first edited line.
        cd.Lines = cdlines
        cd.SelectionStart = cd.GetFirstCharIndexFromLine(firstline)
    End Sub

#End Region

End Module
