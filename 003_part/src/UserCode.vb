' Event handlers for one Foxtable project's context-menu commands and ribbon buttons: most call
' built-in grid commands through Syscmd, open forms or start external programs. The main logic is
' a request workflow on the current row of table A卡录入与审查_A卡录入与审查table2, where the field 业务员申请
' holds a request state. Request handlers write a pending state (申请…), the approve handler turns
' pending or rejected states into approved ones (批准…), and the reject handler turns pending or
' approved states into rejected ones (驳回 …); each saves the row at once. Approving a win or loss
' stores the previous 意向级别 in the global Vars.Var("YXJB") so that a later reject can restore it.
' Option Compare Text makes every string comparison here case-insensitive, so "x" and "o" match
' the level checks too.
Option Compare Text
Imports Foxtable
Imports System.Reflection
Imports System.Windows.Forms

Public Module UserCode

    Public Sub Click_1a6af7d2(ByVal e As Foxtable.ContextCommandEventArgs)
        ' The column is the one at the grid's selected column index (ColSel), so the command works
        ' on whichever cell column the user right-clicked.
        Dim column As Col = Tables("考勤管理_考勤管理Table1").Cols(Tables("考勤管理_考勤管理Table1").ColSel)
        ' The title takes the form person(combo1-combo2-converted column name) 星期 plus the first
        ' character of the column caption, so every column used here needs a non-empty caption.
        Vars.Var("xxnrbt") = Tables("考勤管理_考勤管理Table1").Current("人员") & "(" & Forms("ERP界面").Controls("考勤管理ComboBox1").value & "-" & Forms("ERP界面").Controls("考勤管理ComboBox2").value & "-" & Functions.Execute("数值转换4", column.Name) & ")" & " 星期" & column.Caption.Substring(0, 1)
        ' Vars.Var is set before the form opens, so it already holds the title text when the form
        ' loads.
        Forms("详细内容").open()
    End Sub

    Public Sub Click_3584cb6a(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Sort.Descending()
    End Sub

    Public Sub Click_511527a5(ByVal e As Foxtable.ContextCommandEventArgs)
        Forms("表视图管理").open()
    End Sub
    Public Sub Click_45d7f7c8(ByVal e As Foxtable.RibbonButtonEventArgs)
        Dim p As Process = New Process
        With p
            ' Each of these ribbon handlers starts one program or control-panel file by its bare
            ' name with the same Process pattern, so the name must resolve on the user's machine.
            .File = "excel.exe"
            .Start()
        End With
    End Sub
    Public Sub Click_6362319d(ByVal e As Foxtable.RibbonButtonEventArgs)
        Dim p As Process = New Process
        With p
            .File = "winword.exe"
            .Start()
        End With
    End Sub
    Public Sub Click_ab8f8b7d(ByVal e As Foxtable.RibbonButtonEventArgs)
        Dim p As Process = New Process
        With p
            .File = "Notepad.exe"
            .Start()
        End With
    End Sub
    Public Sub Click_96bd31fa(ByVal e As Foxtable.RibbonButtonEventArgs)
        Dim p As Process = New Process
        With p
            .File = "calc.exe"
            .Start()
        End With
    End Sub
    Public Sub Click_c9d041e7(ByVal e As Foxtable.RibbonButtonEventArgs)
        Dim p As Process = New Process
        With p
            .File = "timedate.cpl"
            .Start()
        End With
    End Sub


    Public Sub Popup_3752f121(ByVal e As Foxtable.ContextMenuEventArgs)
        With ContextMenus.Items("cell")

            ' With no pending request the two review items stay hidden whatever the user's rights;
            ' otherwise their visibility is whatever the shouquan function returns for the A卡审核
            ' right.
            If Tables("A卡录入与审查_A卡录入与审查table2").Current.IsNull("业务员申请") = True Then
                .Item("标准项目5").visible = False
                .Item("标准项目6").visible = False

            Else
                .Item("标准项目5").visible = Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡审核")
                .Item("标准项目6").visible = Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡审核")

            End If
            ' The entry items 7 to 11 and the rename item 1 ignore the request state and depend
            ' only on the A卡录入 and 业务员更名 rights.
            .Item("标准项目7").visible = Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡录入")
            .Item("标准项目8").visible = Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡录入")
            .Item("标准项目9").visible = Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡录入")
            .Item("标准项目10").visible = Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡录入")
            .Item("标准项目11").visible = Functions.Execute("shouquan", "销售管理", "A卡管理", "A卡录入")

            .Item("标准项目1").visible = Functions.Execute("shouquan", "销售管理", "A卡管理", "业务员更名")


        End With


    End Sub

    Public Sub Click_409083ba(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Column.MoveLeft()
    End Sub

    Public Sub Click_6b7600b4(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Column.MoveRight()
    End Sub

    Public Sub Click_6f4d2e37(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Column.UnHide()
    End Sub

    Public Sub Click_7159967f(ByVal e As Foxtable.ContextCommandEventArgs)
        ' Reject: a pending request becomes the matching 驳回 state, and an approved one is undone.
        ' States that match no branch, such as an empty field or one already rejected, fall
        ' through unchanged but are still saved.
        If Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "申请战败" Then
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "驳回 战败申请"
        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "申请战胜" Then
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "驳回 战胜申请"
        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "申请修改" Then
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "驳回 修改申请"
        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "申请删除" Then
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "驳回 删除申请"

        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "批准战败" Then
            ' This undoes the approval. For example, level "A" with 申请战胜 is approved to "O", with
            ' "A" kept in YXJB; this reject writes "A" back. YXJB holds whatever the most recent
            ' win or loss approval stored, from whichever row that was.
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("意向级别") = Vars.Var("YXJB")
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "驳回 战败申请"
        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "批准战胜" Then
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("意向级别") = Vars.Var("YXJB")
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "驳回 战胜申请"
        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "批准修改" Then
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "驳回 修改申请"
            ' Rejecting an approved edit locks the card again.
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("客户资料锁定") = True
        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "批准删除" Then
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "驳回 删除申请"
            ' As with an edit, a rejected delete locks the card again.
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("客户资料锁定") = True
        End If

        Tables("A卡录入与审查_A卡录入与审查table2").Current.Save()

    End Sub

    Public Sub Click_7717d354(ByVal e As Foxtable.ContextCommandEventArgs)
        ' Approve: both pending and previously rejected requests become approved. Win and loss
        ' first save the current level in YXJB, then set it to "O" or "X".
        If Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "申请战败" Then
            Vars.Var("YXJB") = Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("意向级别")
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("意向级别") = "X"
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "批准战败"

        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "申请战胜" Then
            Vars.Var("YXJB") = Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("意向级别")
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("意向级别") = "O"
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "批准战胜"

        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "申请修改" Then
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "批准修改"
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("客户资料锁定") = False
        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "申请删除" Then
            ' Approving a pending delete leaves 客户资料锁定 as it is, while approving after a rejected
            ' delete (the last branch) clears the lock.
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "批准删除"

        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "驳回 战胜申请" Then
            ' Re-approving after a rejection saves the level again. That level is the one the
            ' reject restored, so a later reject has the right value to go back to.
            Vars.Var("YXJB") = Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("意向级别")
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("意向级别") = "O"
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "批准战胜"
        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "驳回 战败申请" Then

            Vars.Var("YXJB") = Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("意向级别")
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("意向级别") = "X"
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "批准战败"
        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "驳回 修改申请" Then
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("客户资料锁定") = False
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "批准修改"
        ElseIf Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "驳回 删除申请" Then
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("客户资料锁定") = False
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "批准删除"
        End If

        Tables("A卡录入与审查_A卡录入与审查table2").Current.Save()
    End Sub

    Public Sub Click_92d9a291(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Column.UnFreeze()
    End Sub

    Public Sub Click_9d08416b(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Column.Freeze()
    End Sub
    Public Sub Click_9d3777b3(ByVal e As Foxtable.ContextCommandEventArgs)
        Forms("业务员改名").Open()
    End Sub

    Public Sub Click_a49926b0(ByVal e As Foxtable.ContextCommandEventArgs)
        ' Unlike the other request handlers, this delete request has no guard and overwrites any
        ' state, approved or rejected ones included.
        Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "申请删除"
        Tables("A卡录入与审查_A卡录入与审查table2").Current.Save()
    End Sub

    Public Sub Click_b5695b2c(ByVal e As Foxtable.ContextCommandEventArgs)

        Forms("保存表视图").Open()

    End Sub

    Public Sub Click_c3e6c197(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Column.Width()

    End Sub

    Public Sub Click_c81a6c13(ByVal e As Foxtable.RibbonButtonEventArgs)

        Forms("秒表").Open()

    End Sub

    Public Sub Click_dc320134(ByVal e As Foxtable.RibbonButtonEventArgs)

        Syscmd.Project.Update(True, True)

    End Sub

    Public Sub Click_e044061d(ByVal e As Foxtable.RibbonButtonEventArgs)

        Forms("更改密码").Open()
    End Sub

    Public Sub Click_f210cb88(ByVal e As Foxtable.ContextCommandEventArgs)
        ' An empty value matches no branch in the approve or reject handlers, so both leave a
        ' cleared row untouched apart from saving it.
        Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = ""
        Tables("A卡录入与审查_A卡录入与审查table2").Current.Save()

    End Sub

    Public Sub Click_f293240b(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Sort.Ascending()
    End Sub

    Public Sub Click_f541ee8a(ByVal e As Foxtable.ContextCommandEventArgs)
        ' A win request is refused when the level is already "O", the value set when a win is
        ' approved, so a row cannot be approved as won twice.
        If Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("意向级别") = "O" Then
            MessageBox.Show("此客户已战胜,不可再次申请战胜")
        Else

            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "申请战胜"
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Save()

        End If
    End Sub


    Public Sub Click_f9c938e2(ByVal e As Foxtable.ContextCommandEventArgs)

        Syscmd.Column.Hide()

    End Sub

    Public Sub Click_0607cc16(ByVal e As ContextCommandEventArgs)
        ' A loss request is refused when the level is already "X", which is what approving a loss
        ' sets.
        If Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("意向级别") = "X" Then
            MessageBox.Show("此客户已战败,不可再次申请战败")
        Else
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "申请战败"


            Tables("A卡录入与审查_A卡录入与审查table2").Current.Save()
        End If
    End Sub


    Public Sub Click_dd1434fd(ByVal e As Foxtable.ContextCommandEventArgs)
        ' Only a locked card can ask for edits. Approving the edit request clears 客户资料锁定, and
        ' rejecting it sets the lock again.
        If Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("客户资料锁定") = False Then
            MessageBox.Show("已解锁,可以修改.请勿重复申请修改!")
        Else

            Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("业务员申请") = "申请修改"
            Tables("A卡录入与审查_A卡录入与审查table2").Current.Save()
        End If
    End Sub

End Module
