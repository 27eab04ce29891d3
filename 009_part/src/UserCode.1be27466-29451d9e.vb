' Event handlers for the forms of a Foxtable database application: buttons that filter, move
' through, add, undo or delete table rows, a form-load routine that binds controls and sets what a
' user may edit, and actions that open other forms or export a workbook. Most handlers act on
' named tables through the global Tables and DataTables collections rather than on their own
' state. Edit permissions come from the user function "shouquan", called with a module, area and
' right name and treated as a Boolean. The 绩效 form's save button Button07 is disabled when the
' form loads and enabled again by TextChanged_24f6ece5 once a text box is edited.
Option Compare Text

Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    '以下省略的代码里有一些事件代码,请在设计器里双击具体的表、窗体或控件,然后在出现的代码窗口中粘贴

#Region "按钮Button7"

    Public Sub Click_1be27466(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table
        t = Tables("车辆出入库_车辆出入库table1")
        ' Only a row with pending edits can be undone; an Unchanged row has nothing for Reject to
        ' revert.
        If t.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
            MessageBox.Show("该记录未曾修改,无法撤销!:) ")
        Else
            Tables("车辆出入库_车辆出入库table1").Current.Reject()
            MessageBox.Show("已经撤销修改!:) ")
        End If
        t = Nothing
    End Sub

#End Region

#Region "文本框TextBox1"

    '在各文本列中模糊查找并筛选
    Public Sub Click_1c58d843(ByVal e As Foxtable.ControlEventArgs)
        ' filter starts as Nothing, and under Option Compare Text it compares as not greater than
        ' "", so the first matching column gets no leading " Or ".
        Dim searchText As String
        Dim filter As String
        Dim col As Foxtable.Col
        searchText = Forms("ERP界面").Controls("人事调动TextBox1").Value
        For Each col In Tables("人事调动_人事调动Table1").Cols
            ' Date, Boolean and numeric columns are skipped so that only text columns get a Like
            ' condition.
            If col.DataCol.IsDate OrElse col.DataCol.IsBoolean Then
                Continue For
            ElseIf col.DataCol.IsNumeric Then
                Continue For
            End If
            If filter > "" Then filter = filter + " Or "
            ' Single quotes are doubled so a search such as O'Neil gives [列] Like '*O''Neil*' and
            ' does not end the string literal early; with two text columns the filter becomes two
            ' such terms joined by Or.
            filter = filter + "[" & col.Name & "] Like '*" & Replace(searchText, "'", "''") & "*'"
        Next
        Tables("人事调动_人事调动Table1").Filter = filter
    End Sub

#End Region

#Region "窗体Form1"

    Public Sub AfterLoad_1c667c96(ByVal e As Foxtable.FormEventArgs)
        e.Form.Controls("datetimepicker1").BindingField = "绩效录入与审查_绩效录入与审查Table1.检查日期"
        e.Form.Controls("datetimepicker2").BindingField = "绩效录入与审查_绩效录入与审查Table1.审核时间"
        e.Form.Controls("datetimepicker3").BindingField = "绩效录入与审查_绩效录入与审查Table1.录入时间"
        e.Form.Controls("combobox7").BindingField = "绩效录入与审查_绩效录入与审查Table1.检查人员"
        e.Form.Controls("textbox8").BindingField = "绩效录入与审查_绩效录入与审查Table1.责任人"
        e.Form.Controls("combobox9").BindingField = "绩效录入与审查_绩效录入与审查Table1.部门"
        e.Form.Controls("combobox10").BindingField = "绩效录入与审查_绩效录入与审查Table1.岗位"
        e.Form.Controls("combobox01").BindingField = "绩效录入与审查_绩效录入与审查Table1.考核序号"
        e.Form.Controls("combobox02").BindingField = "绩效录入与审查_绩效录入与审查Table1.考核内容"
        e.Form.Controls("dropbox5").BindingField = "绩效录入与审查_绩效录入与审查Table1.检查结果"
        e.Form.Controls("dropbox3").BindingField = "绩效录入与审查_绩效录入与审查Table1.申诉"
        e.Form.Controls("dropbox4").BindingField = "绩效录入与审查_绩效录入与审查Table1.备注"
        e.Form.Controls("textbox5").BindingField = "绩效录入与审查_绩效录入与审查Table1.奖罚"
        e.Form.Controls("combobox11").BindingField = "绩效录入与审查_绩效录入与审查Table1.应审核者"
        e.Form.Controls("combobox1").BindingField = "绩效录入与审查_绩效录入与审查Table1.最终审核者"
        e.Form.Controls("PictureViewer1").BindingField = "绩效录入与审查_绩效录入与审查Table1.相关照片"

        ' The current record's 审核状态; with no current record the form is set up as for an unreviewed one.
        Dim approved As Boolean = Tables("绩效录入与审查_绩效录入与审查Table1").Current IsNot Nothing AndAlso Tables("绩效录入与审查_绩效录入与审查Table1").Current("审核状态")

        ' picturebox6 is shown only for a reviewed record.
        e.Form.Controls("picturebox6").visible = approved

        '通过窗体事件用函数统一设置“定义考核”，“绩效审核”按钮是否显示  
        e.Form.Controls("button10").enabled = Not approved And Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效审核")
        e.Form.Controls("button11").enabled = approved And Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效定义")


        '通过窗体事件用函数统一设置“取消考核”，“新增考核”，“保存考核”，“删除考核”按钮是否显示  
        e.Form.Controls("button04").enabled = Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效录入")
        e.Form.Controls("button05").enabled = Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效录入")
        e.Form.Controls("button09").enabled = Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效录入")
        ' Disabled at load; TextChanged_24f6ece5 enables it once a text box is edited.
        e.Form.Controls("button07").enabled = False

        ' The review and entry time pickers are never editable here, whatever the record's state.
        e.Form.Controls("DateTimePicker2").enabled = False
        e.Form.Controls("DateTimePicker3").enabled = False


        e.Form.Controls("PictureViewer1").AddCommand.visible = Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效录入")
        e.Form.Controls("PictureViewer1").deletecommand.visible = Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效录入")
        e.Form.Controls("PictureViewer1").ClearCommand.visible = Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效录入")

        ' 设置“直接审核”通过之后的审核人员只能看到简洁内容

        Dim lockedInputs, readOnlyInputs As String

        If approved Then

            ' A reviewed record locks the same nine inputs that the Else branch handles, by
            ' disabling them.
            lockedInputs = "DateTimePicker1|ComboBox02|ComboBox11|ComboBox10|TextBox8|TextBox5|ComboBox7|ComboBox9|ComboBox01"   ' 这一步只通过设置enabled状态来实现类似表单锁定的功能，可灵活保留其他通用设置

            For Each controlName In lockedInputs.Split("|"c)
                e.Form.Controls(controlName).enabled = False
            Next
            ' 设置条件会变的设置单独设置
            e.Form.Controls("DropBox3").AllowEditValue = False
            e.Form.Controls("DropBox4").AllowEditValue = False
            e.Form.Controls("DropBox5").AllowEditValue = False
        Else
            ' For an unreviewed record the inputs become read-only only when the user lacks the
            ' 绩效录入 right; DropBox3 is not changed on this path.
            readOnlyInputs = "DateTimePicker1|ComboBox02|ComboBox11|ComboBox10|TextBox8|TextBox5|ComboBox7|ComboBox9|ComboBox01"   ' 这一步只通过设置enabled状态来实现类似表单锁定的功能，可灵活保留其他通用设置
            If Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效录入") = False Then
                For Each controlName In readOnlyInputs.Split("|"c)
                    e.Form.Controls(controlName).readonly = BooleanEnum.True   '   readonly 1 是不可编辑，并且背景是默认非编辑背景
                Next
            End If
            ' 设置条件会变的设置单独设置
            e.Form.Controls("DropBox5").AllowEditValue = Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效录入")
            e.Form.Controls("DropBox4").AllowEditValue = Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效录入")
        End If

    End Sub

#End Region

#Region "文本框TextBox7"

    Public Sub TextChanged_1c9d8a53(ByVal e As Foxtable.ControlEventArgs)
        '选择时严苛审查
        e.Form.Controls("Button1").Enabled = True
    End Sub

#End Region

#Region "按钮Button1"

    ''' <summary>
    ''' Filters the A卡 list to rows whose salesperson request is 申请战败.
    ''' </summary>
    Public Sub Click_1eacf788(ByVal e As Foxtable.ControlEventArgs)
        Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[业务员申请] = '申请战败'"
    End Sub

#End Region

#Region "按钮Button3"

    Public Sub Click_1fa14a0d(ByVal e As Foxtable.ControlEventArgs)
        Dim lb As WinForm.ListBox
        lb = e.Form.Controls("ListBox1")
        ' Does nothing when the list is empty.
        If lb.Items.count > 0 Then
            Dim view As Foxtable.DataRow
            Dim index As Integer
            Dim name As String

            ' The index is kept so the same entry can be reselected after the list is rebuilt.
            index = lb.SelectedIndex
            name = lb.SelectedValue

            ' name is prefilled with the current entry and replaced by the user's input; the
            ' rename runs only if the dialog is confirmed.
            If Foxtable.GlobalProperties.InputValue(name, "重命名", "请输入视图名称:") Then
                ' The row is found by the list's selected value, which still holds the old name,
                ' with quotes doubled.
                view = DataTables("视图").Find("视图名 = '" & Replace(CStr(lb.SelectedValue), "'", "''") & "'")
                view("视图名") = name
                DataTables("视图").Save()
                DataTables("视图").Load()
                ' After saving, the table is refilled with only the logged-in user's views, and
                ' the list is rebuilt from it.
                Tables("视图").Fill("SELECT * From {视图} where 工号 = '" & Replace(Functions.Execute("登录用户人事信息")("工号") & "", "'", "''") & "'", "华泰内控系统-ERP")
                e.Form.Controls("listbox1").Combolist = DataTables("视图").GetComboListString("视图名")
                lb.SelectedIndex = index

            End If
        End If
    End Sub

#End Region

#Region "按钮Button8"

    Public Sub Click_2023ea2a(ByVal e As Foxtable.ControlEventArgs)
        Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[意向级别] = 'B'"
    End Sub

#End Region

#Region "按钮Button4"

    ''' <summary>
    ''' Deletes a group (root) node with all its 授权 rows, or a single permission (child) node with
    ''' its row; deeper nodes are ignored.
    ''' </summary>
    Public Sub Click_2052c10f(ByVal e As Foxtable.ControlEventArgs)
        ' 定义操作控件
        Dim tv As WinForm.TreeView
        Dim selectedNode As WinForm.TreeNode
        ' 获取控件和选中节点
        tv = e.Form.Controls("TreeView1")
        selectedNode = tv.SelectedNode
        ' 设置焦点
        tv.Select()
        '判断是否是根节点
        If selectedNode Is Nothing Then
            '未选中节点时不执行任何操作
            Exit Sub
        ElseIf selectedNode.Level = 0 Then
            Dim 授权_授权table1 As Foxtable.DataTable
            Dim dr As Foxtable.DataRow
            授权_授权table1 = DataTables("授权_授权table1")  '定义数据表变量
            '删除大分组
            If MessageBox.Show("确定要删除此分组码?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                '删除所有子数据行 
                For Each dr In 授权_授权table1.Select("分组 = '" & selectedNode.Name & "'")
                    dr.delete
                Next
                '删除本身节点
                selectedNode.delete()
                ' Deletions are not saved here; the 授权保存 button is enabled so they can be saved
                ' later.
                GlobalProperties.Forms("ERP界面").Controls("授权保存").Enabled = True
            End If
        ElseIf selectedNode.Level = 1 Then
            Dim 授权_授权table1 As Foxtable.DataTable
            Dim dr As Foxtable.DataRow
            Dim fzstr As String         ' 声明分组变量
            授权_授权table1 = DataTables("授权_授权table1")  '定义数据表变量
            ' A permission row is identified by its parent group name together with its own node
            ' name, and is removed without confirmation.
            fzstr = selectedNode.ParentNode.Name
            dr = 授权_授权table1.Find("分组 = '" & fzstr & "' And 权限 = '" & selectedNode.Name & "'") '删除
            dr.delete  '删除子数据行
            selectedNode.delete()
            GlobalProperties.Forms("ERP界面").Controls("授权保存").Enabled = True
        End If

    End Sub

#End Region

#Region "选项卡ERP界面TabControl4"

    Public Sub SelectedIndexChanged_20cfc3f9(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("ERP界面TabControl4").SelectedTabBold = True
    End Sub

#End Region

#Region "按钮Button7"

    Public Sub Click_21e78e85(ByVal e As Foxtable.ControlEventArgs)
        ' The personnel table is given focus before 高级筛选 opens, unless it is already focused or
        ' has no rows.
        If Tables("人事调动_人事调动Table1").Focused = False And Not Tables("人事调动_人事调动Table1").Count = 0 Then   '焦点约束
            Tables("人事调动_人事调动Table1").Focus()   '焦点约束
        End If
        Forms("高级筛选").Open()
    End Sub

#End Region

#Region "按钮Button7"

    Public Sub MouseEnter_21e78e85(ByVal e As Foxtable.ControlEventArgs)
        e.Sender.ToolTip = "高级筛选"
    End Sub

#End Region

#Region "文本框Combo12"

    Public Sub TextChanged_235f9658(ByVal e As Foxtable.ControlEventArgs)
        e.Form.Controls("Button2").Enabled = True  '选择下拉菜单时深度审查
    End Sub

#End Region

#Region "按钮Button3"

    ''' <summary>
    ''' After 增加用户 opens, focus returns to ListBox1 on this form.
    ''' </summary>
    Public Sub Click_23a91679(ByVal e As Foxtable.ControlEventArgs)
        Forms("增加用户").Open()
        e.Form.Controls("ListBox1").Select()
    End Sub

#End Region

#Region "按钮Button5"

    Public Sub Click_24381fca(ByVal e As Foxtable.ControlEventArgs)
        '判断关系是否创建，没有则创建
        If Not Relations.Contains("意向客户_历史回访") Then Relations.Add("意向客户_历史回访", DataTables("A卡录入与审查_A卡录入与审查table2").DataCols("编号"), DataTables("A卡录入与审查_A卡录入与审查Table1").DataCols("编号"))
        ' The template workbook in Attachments is built and written to Reports, overwriting any
        ' earlier output, then opened with the program associated with .xls files.
        Dim Fxls = New Foxtable.XLS.Book(ProjectPath + "Attachments\扬州华泰意向客户管理卡.xls")
        Dim Filepath = ProjectPath + "Reports\扬州华泰意向客户管理卡.xls"
        Fxls.Build()
        Fxls.Save(Filepath)

        Dim p = New Foxtable.Process
        p.File = Filepath
        p.Start()

    End Sub

#End Region

#Region "窗体Form1"

    Public Sub ModalButtonClick_24f6ece5(ByVal e As Foxtable.ControlEventArgs)
        ' Vars pass the field title and the clicked control's value to whichever detail form is
        ' opened next.
        Vars("xxnrbt") = "检查结果"
        Vars("xxnr") = e.Sender.value
        ' The editable detail form opens only for a user with the 绩效录入 right and an unreviewed
        ' current record; otherwise the read-only one opens.
        If Functions.Execute("shouquan", "综合管理", "绩效考核", "绩效录入") = True And Tables("绩效录入与审查_绩效录入与审查table1").Current("审核状态") = False Then
            Forms("详细内容").Open()
        Else
            Forms("详细内容readonly").Open()
        End If
    End Sub

#End Region

#Region "窗体Form1"

    ' 设置绩效录入页面保存按钮的enabled（只有编辑文本框的值才会触发修改保存按钮，下拉框不知如何设置）
    Public Sub TextChanged_24f6ece5(ByVal e As Foxtable.ControlEventArgs)
        Forms("绩效考核录入").Controls("Button07").Enabled = True
    End Sub

#End Region

#Region "按钮Button2"

    ' 人事档案录入
    Public Sub Click_27047913(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table
        t = Tables("人事档案_人事档案Table1")
        ' A new row is added only when there is no current row or it has no pending edits, so
        ' unsaved changes are not left behind.
        If t.Current Is Nothing OrElse t.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
            t.AddNew() '新增行
            ' 工号 is built from the new row's _Identify value, so an _Identify of 57 gives GH57.
            t.Current("工号") = "GH" & t.Current("_Identify")

            t.Current("职位状态") = "试用"
            Forms("人事档案录入").Open()
        Else
            MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
        End If
        t = Nothing
    End Sub

#End Region

#Region "按钮Button11"

    Public Sub Click_29451d9e(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table
        t = Tables("A卡录入与审查_A卡录入与审查table2")
        ' Moving on is refused while the current row has unsaved edits.
        If t.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
            ' Position is zero-based, so with 10 rows the last one is at 9; at 9, 9 >= 9 shows the
            ' bottom message instead of moving.
            If t.Position >= t.Rows.Count - 1 Then
                MessageBox.Show("已经移动到最底部! ")
            Else
                t.Position = t.Position + 1
            End If

        Else
            MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
        End If
        t = Nothing
    End Sub

#End Region


End Module
