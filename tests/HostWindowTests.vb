Imports Xunit

' The host's own windows: 001's code-window helpers and 004's plan 计划1 on the filter dialog.
Public Class HostWindowTests
    ''' <summary>
    ''' The editor holds three lines, and each button acts on the selected line range (1-2 or 2-3).
    ''' A second BtnNote click on range 1-2 must take the quote marks off again, because the later
    ''' gets expect unquoted text.
    ''' </summary>
    <Fact>
    Public Sub CodeWindowButtonsCommentIndentAndAddTheHeaderOnce()
        Dim out = Harness.Run("管理员", "open frmCommand", "set frmCommand.Editor a = 1\nb = 2\nc = 3",
            "set frmCommand.Editor.Selection 1-2", "click frmCommand.BtnNote", "get frmCommand.Editor",
            "set frmCommand.Editor.Selection 1-2", "click frmCommand.BtnNote",
            "set frmCommand.Editor.Selection 2-3", "click frmCommand.BtnTabRight", "get frmCommand.Editor",
            "set frmCommand.Editor.Selection 2-3", "click frmCommand.BtnTabLeft", "get frmCommand.Editor",
            "click frmCommand.BtnCodeExplain", "click frmCommand.BtnCodeExplain", "get frmCommand.Editor")
        ' In the first get, lines a and b of the 1-2 selection have gained a leading quote, and
        ' line c is unchanged.
        Assert.Contains("= 'a = 1\n'b = 2\nc = 3", out)
        ' BtnTabRight puts four spaces before each line of range 2-3 only. The next get after
        ' BtnTabLeft must show all three lines back at the margin.
        Assert.Contains("= a = 1\n    b = 2\n    c = 3", out)
        Assert.Contains("= a = 1\nb = 2\nc = 3", out)
        ' Cutting the output from the last VALUE: marker means only the get after the two
        ' BtnCodeExplain clicks is checked.
        Dim last = out.Substring(out.LastIndexOf("VALUE:"))
        ' Two clicks must still leave exactly one header line, and the original three lines must
        ' close the text.
        Assert.Equal(1, System.Text.RegularExpressions.Regex.Matches(last, "'名称:").Count)
        Assert.EndsWith("\na = 1\nb = 2\nc = 3", last.TrimEnd())
        ' On five lines, a 1-3 selection quotes exactly a, b and c and leaves d as it is.
        out = Harness.Run("管理员", "open frmCommand", "set frmCommand.Editor a = 1\nb = 2\nc = 3\nd = 4\ne = 5",
            "set frmCommand.Editor.Selection 1-3", "click frmCommand.BtnNote", "get frmCommand.Editor")
        Assert.Contains("= 'a = 1\n'b = 2\n'c = 3\nd = 4", out)
    End Sub

    <Fact>
    Public Sub CodeButtonsDoNothingOutsideACodeWindow()
        Dim out = Harness.Run("管理员", "open frmCodeEditor", "set frmCodeEditor.Editor a = 1", "open FilterEditorForm",
            "click frmCodeEditor.BtnNote", "click frmCodeEditor.BtnCodeExplain", "get frmCodeEditor.Editor")
        ' The vbLf right after the value shows the editor still holds only a = 1, with no quote or
        ' header added.
        Assert.Contains("frmCodeEditor.Editor = a = 1" & vbLf, out.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub PlanTranslatesTheFilterDialogOnce()
        Dim out = Harness.Run("管理员", "open FilterEditorForm", "plan 计划1", "get FilterEditorForm._label", "get FilterEditorForm._cmbOp2",
            "get FilterEditorForm._btnTextFilter", "set FilterEditorForm._btnAnd AND", "plan 计划1", "get FilterEditorForm._btnAnd")
        Assert.Contains("_label = 按以下条件显示行", out)
        Assert.Contains("_cmbOp2 = (不设置), 等于, 不等于, 大于, 小于, 大于等于, 小于等于, 包含, 不包含, 开始于, 结束于", out)
        Assert.Contains("_btnTextFilter = 文本筛选 [等于, 不等于, 开始于, 结束于, 包含, 不包含, 大于, 大于等于, 小于, 小于等于, 介于]", out)
        ' The button was set back to AND before the second plan run, and it must stay AND, so the
        ' plan does not translate a control twice.
        Assert.Contains("_btnAnd = AND", out)
    End Sub
End Class
