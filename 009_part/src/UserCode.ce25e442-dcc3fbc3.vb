Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Module UserCode

    ''' <summary>
    ''' Every permission flag is read once at load from shouquan, with a module, group and function
    ''' name. The enabling lines below then reuse the stored flags instead of asking again for each
    ''' control.
    ''' </summary>
    Public Sub AfterLoad_ce25e442(ByVal e As Foxtable.FormEventArgs)   '窗体名.AfterLoad

        Dim 绩效定义, 绩效录入, 绩效审核, 人事档案录入, 车辆录入 As Boolean
        绩效定义 = Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效定义") '返回True或者False,True表示有权限,False表示没有权限
        绩效录入 = Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效录入") '返回True或者False,True表示有权限,False表示没有权限
        绩效审核 = Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效审核") '返回True或者False,True表示有权限,False表示没有权限
        人事档案录入 = Functions.Execute("shouquan", "综合管理", "人事档案", "人事档案录入") '返回True或者False,True表示有权限,False表示没有权限
        车辆录入 = Functions.Execute("shouquan", "销售管理", "车辆出入库", "车辆录入") '返回True或者False,True表示有权限,False表示没有权限

        Dim 数据合并, 授权 As Boolean


        授权 = Functions.Execute("shouquan", "ERP项目管理", "ERP项目管理", "授权") '返回True或者False,True表示有权限,False表示没有权限
        数据合并 = Functions.Execute("shouquan", "销售管理", "A卡管理", "数据合并") '返回True或者False,True表示有权限,False表示没有权限

        ' canmovetabs is set on the base control of tab controls 2 to 4, so the user can drag
        ' their tabs into another order.
        e.Form.Controls("ERP界面tabcontrol2").basecontrol.canmovetabs = True
        e.Form.Controls("ERP界面tabcontrol3").basecontrol.canmovetabs = True

        e.Form.Controls("ERP界面tabcontrol4").basecontrol.canmovetabs = True
        e.Form.Controls("ERP界面TabControl1").SelectedTabBold = True
        e.Form.Controls("ERP界面TabControl2").SelectedTabBold = True
        e.Form.Controls("ERP界面TabControl3").SelectedTabBold = True
        e.Form.Controls("ERP界面TabControl4").SelectedTabBold = True

        ' Panels 1 to 3 get the same white background with a sunken three-dimensional border.
        e.Form.Controls("ERP界面panel1").BackColor = Color.White
        e.Form.Controls("ERP界面panel1").BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D

        e.Form.Controls("ERP界面panel2").BackColor = Color.White
        e.Form.Controls("ERP界面panel2").BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D

        e.Form.Controls("ERP界面panel3").BackColor = Color.White
        e.Form.Controls("ERP界面panel3").BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D


        ' The top-level tab pages are matched by index: 0 to 综合管理, 1 to 销售管理, 2 to ERP项目管理. Each
        ' page is hidden when its navigation group returns False.
        e.Form.Controls("ERP界面tabcontrol1").tabpages(0).visible = Functions.Execute("shouquan导航分组", "综合管理")
        e.Form.Controls("ERP界面tabcontrol1").tabpages(1).visible = Functions.Execute("shouquan导航分组", "销售管理")
        e.Form.Controls("ERP界面tabcontrol1").tabpages(2).visible = Functions.Execute("shouquan导航分组", "ERP项目管理")
        ' Each button is enabled together with its label from the same permission flag, so the
        ' pair always look alike. Button2 needs either entry or audit rights, so an auditor
        ' without entry rights can still open it.
        e.Form.Controls("ERP界面button1").enabled = 绩效定义
        e.Form.Controls("ERP界面label3").enabled = 绩效定义
        e.Form.Controls("ERP界面button2").enabled = 绩效录入 Or 绩效审核
        e.Form.Controls("ERP界面label4").enabled = 绩效录入 Or 绩效审核
        ' Button3, button8 and button9 all follow the one 人事档案录入 flag, so changing that permission
        ' moves all three pairs together.
        e.Form.Controls("ERP界面button3").enabled = 人事档案录入
        e.Form.Controls("ERP界面label5").enabled = 人事档案录入
        ' The A卡管理 pair uses shouquan功能模块 with the module name alone, unlike the other pairs,
        ' which check one named function through shouquan.
        e.Form.Controls("ERP界面button4").enabled = Functions.Execute("shouquan功能模块", "A卡管理")
        e.Form.Controls("ERP界面label7").enabled = Functions.Execute("shouquan功能模块", "A卡管理")
        e.Form.Controls("ERP界面button5").enabled = 车辆录入
        e.Form.Controls("ERP界面label9").enabled = 车辆录入
        e.Form.Controls("ERP界面button6").enabled = 授权
        e.Form.Controls("ERP界面label11").enabled = 授权
        e.Form.Controls("ERP界面button7").enabled = 数据合并
        e.Form.Controls("ERP界面label12").enabled = 数据合并
        e.Form.Controls("ERP界面button8").enabled = 人事档案录入
        e.Form.Controls("ERP界面label13").enabled = 人事档案录入
        e.Form.Controls("ERP界面button9").enabled = 人事档案录入
        e.Form.Controls("ERP界面label14").enabled = 人事档案录入

    End Sub

    Public Sub MouseEnter_d669cd41(ByVal e As Foxtable.ControlEventArgs)   '高级筛选.MouseEnter
        e.Sender.ToolTip = "高级筛选"


    End Sub

    Public Sub Click_d669cd41(ByVal e As Foxtable.ControlEventArgs)   '高级筛选.Click
        ' The grid gets focus only when it lacks focus and has rows, so the advanced filter dialog
        ' opened next acts on this table.
        If Tables("考核项目定义_考核项目定义table1").Focused = False And Tables("考核项目定义_考核项目定义table1").Count <> 0 Then
            Tables("考核项目定义_考核项目定义table1").Focus()
        End If
        Syscmd.Filter.Advanced()

    End Sub

    Public Sub Click_d6b1eea9(ByVal e As Foxtable.ControlEventArgs)   '查询第一行.Click
        '将以下代码复制到过程中，或将此过程改写为函数并在此调用
        Dim dt As Table = Tables("绩效录入与审查_绩效录入与审查table1")
        ' The grid jumps to row 0 only while the current row has no unsaved edits. Otherwise the
        ' user is told to save or undo first, so edits are never left behind by moving.
        If dt.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
            dt.Position = 0
        Else
            MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
        End If
        dt = Nothing


    End Sub

    Public Sub Click_d9254d13(ByVal e As Foxtable.ControlEventArgs)   '系统设置.Click
        '将以下代码复制到过程中，或将此过程改写为函数并在此调用
        Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[意向级别] = 'O'"

    End Sub

    Public Sub Click_d2090dc2(ByVal e As Foxtable.ControlEventArgs)   '添加档案.Click
        '将以下代码复制到过程中，或将此过程改写为函数并在此调用
        Dim dt As Table = Tables("车辆出入库_车辆出入库table1")
        ' OrElse skips the RowState check when there is no current row, as in an empty table, so a
        ' first row can still be added there.
        If dt.Current Is Nothing OrElse dt.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
            dt.AddNew()
        Else
            MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
        End If
        dt = Nothing

    End Sub


    Public Sub TextChanged_d7fe5163(ByVal e As Foxtable.ControlEventArgs)   '验证码TextBox.TextChanged
        ' Any change to the text unlocks Button2.
        e.Form.Controls("Button2").Enabled = True

    End Sub


    Public Sub Click_d045f14f(ByVal e As Foxtable.ControlEventArgs)   '删除行.Click
        '将以下代码复制到过程中，或将此过程改写为函数并在此调用
        Dim result As DialogResult
        ' Only a Yes answer deletes, and it deletes just the current row of 人事档案录入_Table6. No
        ' keeps the row.
        result = MessageBox.Show("是否要删除选定行?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result = DialogResult.Yes Then     '询问是否删除
            Tables("人事档案录入_Table6").Current.Delete()

        End If
    End Sub

    ''' <summary>
    ''' One filter string s is built from up to six controls. Each control with a value adds one
    ''' parenthesised group joined by And, and the result is applied to the grid at the end.
    ''' </summary>
    Public Sub Click_d08e0b4d(ByVal e As Foxtable.ControlEventArgs)   '查询.Click
        '将以下代码复制到过程中，或将此过程改写为函数并在此调用
        Dim s, cond As String
        Dim comboBox As Object
        comboBox = Forms("ERP界面").Controls("绩效录入与审查ComboBox3")
        ' The status box sets the base condition. 全部 leaves s empty, 已审核 keeps audited rows, and
        ' any other value is reset to 未审核 and keeps unaudited rows.
        If comboBox.Value Is Nothing = False Then
            If comboBox.value = "全部" Then
                s = ""
            ElseIf comboBox.value = "已审核" Then
                s = "审核状态 = True"
            Else
                comboBox.value = "未审核"
                s = "审核状态 = False"
            End If
        End If
        comboBox = Nothing 'Combobox


        Dim departmentBox As Object


        departmentBox = Forms("ERP界面").Controls("绩效录入与审查CheckedComboBox5")
        If departmentBox.Value Is Nothing = False Then
            cond = ""
            ' The checked items arrive as comma-separated text, and each item becomes a Like test
            ' joined by Or. For example, "A,B" gives "(部门 Like '*A*' Or 部门 Like '*B*')".
            Dim departments() As String = departmentBox.Text.Split(",")
            For Each f As String In departments
                If cond > "" Then cond += " Or "
                cond += "部门 Like '*" + f + "*'"
            Next
            ' The check s > "" decides whether this group is appended with And or starts the
            ' filter on its own.
            If s > "" Then
                s += " And (" + cond + ")"
            Else
                s = "(" + cond + ")"
            End If
        End If
        departmentBox = Nothing


        Dim postBox As Object


        postBox = Forms("ERP界面").Controls("绩效录入与审查CheckedComboBox6")
        If postBox.Value Is Nothing = False Then
            cond = ""
            ' 岗位 follows the same pattern as 部门, so several checked posts widen the match while
            ' still narrowing the earlier groups.
            Dim posts() As String = postBox.Text.Split(",")
            For Each f As String In posts
                If cond > "" Then cond += " Or "
                cond += "岗位 Like '*" + f + "*'"
            Next
            If s > "" Then
                s += " And (" + cond + ")"
            Else
                s = "(" + cond + ")"
            End If
        End If
        postBox = Nothing


        Dim personBox As Object


        personBox = Forms("ERP界面").Controls("绩效录入与审查CheckedComboBox7")
        If personBox.Value Is Nothing = False Then
            cond = ""
            ' 责任人 is matched the same way. "Zhang" also matches any name that contains Zhang,
            ' because of the * on both sides.
            Dim persons() As String = personBox.Text.Split(",")
            For Each f As String In persons
                If cond > "" Then cond += " Or "
                cond += "责任人 Like '*" + f + "*'"
            Next
            If s > "" Then
                s += " And (" + cond + ")"
            Else
                s = "(" + cond + ")"
            End If
        End If
        personBox = Nothing


        Dim startPicker As Object


        startPicker = Forms("ERP界面").Controls("绩效录入与审查DateTimePicker3")
        If startPicker.Value Is Nothing = False Then
            cond = ""
            If cond > "" Then cond += " And "
            ' The picker value goes between # marks so the filter compares 检查日期 as a date. The
            ' start bound is inclusive.
            cond = cond & "检查日期 >= #" & startPicker.Value & "#"
            If s > "" Then
                s += " And (" + cond + ")"
            Else
                s = "(" + cond + ")"
            End If
        End If
        startPicker = Nothing


        Dim endPicker As Object


        endPicker = Forms("ERP界面").Controls("绩效录入与审查DateTimePicker4")
        If endPicker.Value Is Nothing = False Then
            cond = ""
            If cond > "" Then cond += " And "
            ' The end bound is also inclusive, so equal start and end dates select that single
            ' day.
            cond = cond & "检查日期 <= #" & endPicker.Value & "#"
            If s > "" Then
                s += " And (" + cond + ")"
            Else
                s = "(" + cond + ")"
            End If
        End If
        endPicker = Nothing


        ' The combined string replaces whatever filter the grid had before.
        Tables("绩效录入与审查_绩效录入与审查table1").Filter = s

    End Sub

    Public Sub Click_d45a3285(ByVal e As Foxtable.ControlEventArgs)   '更改.Click
        '更改用户信息
        '当点击更改用户窗体时调用此函数
        Dim UserName As String = e.Form.Controls("UserName").Value
        Dim UserGroup As String = e.Form.Controls("UserGroup").Value
        Dim UserPass As String = e.Form.Controls("PassWord").Value
        Dim cmd As New SQLCommand
        '如果当前控件属于弹出窗体，返回的窗体标题中不包含窗体后缀
        '例：弹出窗体后缀及标题为“-弹出”，标题为“用户管理-弹出”，则返回“用户管理”
        '当前控件不是弹出窗体时返回的窗体标题中不包含代码名，还是标题
        '可以正确区分主窗体和弹出窗体，但如果主窗体和弹出窗体标题相同时，建议使用弹窗代码名来区分
        Dim FormName As String = e.Form.Text.Split("-").Last
        ' The update runs on the named connection, not on the project's built-in one.
        cmd.ConnectionName = "华泰内控系统-ERP"

        ' Name and group are required, but the password may be empty.
        If UserName = "" OrElse UserGroup = "" Then
            MessageBox.Show("请输入用户名和用户分组!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Return
        End If
        ' Each value has its single quotes doubled so it stays inside its SQL literal. The row is
        ' found where 姓名 equals the last "-" part of the form title.
        cmd.CommandText = "Update {人事档案} Set [姓名] = '" & Replace(UserName, "'", "''") & "',[岗位] = '" & Replace(UserGroup, "'", "''")
        cmd.CommandText &= "', [系统密码] = '" & Replace(UserPass, "'", "''") & "' Where [姓名] = '" & Replace(FormName, "'", "''") & "'"
        Dim n As Integer = cmd.ExecuteNonQuery
        ' Exactly one updated row counts as success. Zero or several rows keep the form open and
        ' show a failure message.
        If n = 1 Then
            '更改窗体中列表的值
            If Forms("用户管理").Opened Then
                ' The 用户管理 list is updated in place at its selected index, so it shows the new
                ' name without a reload.
                With Forms("用户管理").Controls("ListBox1")
                    .Items(.SelectedIndex) = UserName
                End With
            End If
            e.Form.Close()
        Else
            MessageBox.Show("更改用户失败!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End If

    End Sub

    Public Sub Click_d4db080b(ByVal e As Foxtable.ControlEventArgs)   '离退按钮.Click
        '将以下代码复制到过程中，或将此过程改写为函数并在此调用
        If DataTables.Contains("合同信息") Then
            DataTables.Delete("合同信息")
        End If
        If DataTables.Contains("离退记录") Then
            DataTables.Delete("离退记录")
        End If
        e.Form.Close()


    End Sub

    Public Sub Click_d0c63cd6(ByVal e As Foxtable.ControlEventArgs)   '取消按钮.Click
        '将以下代码复制到过程中，或将此过程改写为函数并在此调用
        e.Form.Close()

    End Sub

    Public Sub Click_dcc3fbc3(ByVal e As Foxtable.ControlEventArgs)
        Dim dt As Table = Tables("人事档案_人事档案Table1")
        ' The grid moves down one row only when the current row is unchanged. The last row sits at
        ' Rows.Count - 1, so with 5 rows, position 4 shows the bottom message.
        If dt.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
            If dt.Position >= dt.Rows.Count - 1 Then
                MessageBox.Show("已经移动到最底部! ")
            Else
                dt.Position = dt.Position + 1
            End If
        Else
            MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
        End If
        dt = Nothing

    End Sub

End Module
