' Event handlers for several Foxtable forms, with most of the work on the personnel record entry
' form. Its load handler fills seven child grids from the "华泰内控系统-ERP" source and binds the form's
' controls to the current row of 人事档案_人事档案Table1. It then filters each child grid to that row's 工号
' and sets their styles and editing rules. The other handlers enable buttons after text edits and
' refresh combo lists from definition tables when a control is entered. They also step to the next
' vehicle record, reload and save the personnel table while keeping its filter in Vars("Filter"),
' delete a saved view from 视图, and delete a row. Option Compare Text makes string comparisons
' here, such as the 离职 test, compare as text rather than as binary values.
Option Compare Text

Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' Each Fill replaces a grid's rows with the query result, so the grids hold every row of their
    ''' source table until the filters further down narrow them to one employee.
    ''' </summary>
    Public Sub AfterLoad_028d0acf(ByVal e As Foxtable.FormEventArgs)
        Tables("人事档案录入_Table1").Fill("SELECT * From {劳动合同}", "华泰内控系统-ERP")
        ' Each column name is paired with its width, separated by "|". Columns left out of the
        ' string are not shown, so a new database column stays hidden until it is added here.
        Tables("人事档案录入_Table1").SetColVisibleWidth("劳动合同_合同类型|80|劳动合同_签订时间|80|劳动合同_结束时间|80|劳动合同_合同期|60|劳动合同_到期|60")
        Tables("人事档案录入_Table1").AllowEdit = True

        Tables("人事档案录入_Table2").Fill("SELECT * From {物品领用}", "华泰内控系统-ERP")
        Tables("人事档案录入_Table2").AllowEdit = True

        Tables("人事档案录入_Table3").Fill("SELECT * From {交通违章记录}", "华泰内控系统-ERP")
        Tables("人事档案录入_Table3").AllowEdit = True

        Tables("人事档案录入_Table4").Fill("SELECT * From {工作经历}", "华泰内控系统-ERP")
        Tables("人事档案录入_Table4").SetColVisibleWidth("工作经历_开始时间|80|工作经历_结束时间|80|工作经历_单位|160|工作经历_备注|120")
        Tables("人事档案录入_Table4").AllowEdit = True

        Tables("人事档案录入_Table5").Fill("SELECT * From {教育经历}", "华泰内控系统-ERP")
        Tables("人事档案录入_Table5").SetColVisibleWidth("教育经历_开始时间|80|教育经历_结束时间|80|教育经历_学校|120|教育经历_备注|120")
        Tables("人事档案录入_Table5").AllowEdit = True

        Tables("人事档案录入_Table6").Fill("SELECT * From {家庭关系}", "华泰内控系统-ERP")
        Tables("人事档案录入_Table6").SetColVisibleWidth("家庭关系_姓名|60|家庭关系_关系|60|家庭关系_工作单位|160|家庭关系_联系方式|120")
        Tables("人事档案录入_Table6").AllowEdit = True

        Tables("人事档案录入_Table7").Fill("SELECT * From {人事调动}", "华泰内控系统-ERP")
        Tables("人事档案录入_Table7").AllowEdit = True


        ' Every binding targets the personnel table rather than the child grids, so these controls
        ' show and edit whichever employee row is current there.
        e.Form.Controls("label16").BindingField = "人事档案_人事档案Table1.信息完整率"
        e.Form.Controls("textbox1").BindingField = "人事档案_人事档案Table1.姓名"
        e.Form.Controls("ComboBox8").BindingField = "人事档案_人事档案Table1.部门"
        e.Form.Controls("textbox3").BindingField = "人事档案_人事档案Table1.工号"
        e.Form.Controls("ComboBox2").BindingField = "人事档案_人事档案Table1.职位状态"
        e.Form.Controls("textbox2").BindingField = "人事档案_人事档案Table1.身份证号码"
        e.Form.Controls("textbox6").BindingField = "人事档案_人事档案Table1.籍贯"
        e.Form.Controls("ComboBox5").BindingField = "人事档案_人事档案Table1.民族"
        e.Form.Controls("DateTimePicker6").BindingField = "人事档案_人事档案Table1.出生日期"
        e.Form.Controls("ComboBox1").BindingField = "人事档案_人事档案Table1.性别"
        e.Form.Controls("textbox15").BindingField = "人事档案_人事档案Table1.固定电话"
        e.Form.Controls("textbox11").BindingField = "人事档案_人事档案Table1.联系方式"
        e.Form.Controls("textbox17").BindingField = "人事档案_人事档案Table1.身份证地址"
        e.Form.Controls("textbox18").BindingField = "人事档案_人事档案Table1.现住址"
        e.Form.Controls("textbox19").BindingField = "人事档案_人事档案Table1.备注"
        e.Form.Controls("combobox4").BindingField = "人事档案_人事档案Table1.婚姻状况"
        e.Form.Controls("combobox6").BindingField = "人事档案_人事档案Table1.文化程度"
        e.Form.Controls("combobox7").BindingField = "人事档案_人事档案Table1.政治面貌"
        e.Form.Controls("textbox4").BindingField = "人事档案_人事档案Table1.所学专业"
        e.Form.Controls("textbox14").BindingField = "人事档案_人事档案Table1.毕业院校"
        e.Form.Controls("textbox24").BindingField = "人事档案_人事档案Table1.英语水平"
        e.Form.Controls("textbox25").BindingField = "人事档案_人事档案Table1.计算机水平"
        e.Form.Controls("PictureViewer1").BindingField = "人事档案_人事档案Table1.员工照片"
        e.Form.Controls("ComboBox10").BindingField = "人事档案_人事档案Table1.区域"
        e.Form.Controls("ComboBox9").BindingField = "人事档案_人事档案Table1.岗位"
        e.Form.Controls("datetimepicker1").BindingField = "人事档案_人事档案Table1.入职时间"
        e.Form.Controls("datetimepicker3").BindingField = "人事档案_人事档案Table1.离职时间"
        e.Form.Controls("textbox20").BindingField = "人事档案_人事档案Table1.工龄"
        e.Form.Controls("ComboBox3").BindingField = "人事档案_人事档案Table1.驾照"
        e.Form.Controls("textbox7").BindingField = "人事档案_人事档案Table1.QQ号码"
        e.Form.Controls("textbox8").BindingField = "人事档案_人事档案Table1.邮箱地址"
        e.Form.Controls("textbox10").BindingField = "人事档案_人事档案Table1.内线电话"
        e.Form.Controls("textbox22").BindingField = "人事档案_人事档案Table1.指纹编号"
        e.Form.Controls("textbox23").BindingField = "人事档案_人事档案Table1.服装尺码"
        e.Form.Controls("textbox12").BindingField = "人事档案_人事档案Table1.年龄"
        e.Form.Controls("CheckBox3").BindingField = "人事档案_人事档案Table1.系统开启"
        e.Form.Controls("CheckBox5").BindingField = "人事档案_人事档案Table1.开启考勤"


        Tables("人事档案录入_Table1").UseVisualStyle = False
        Tables("人事档案录入_Table2").UseVisualStyle = False
        Tables("人事档案录入_Table3").UseVisualStyle = False
        Tables("人事档案录入_Table4").UseVisualStyle = False
        Tables("人事档案录入_Table5").UseVisualStyle = False
        Tables("人事档案录入_Table6").UseVisualStyle = False
        Tables("人事档案录入_Table7").UseVisualStyle = False

        ' The highlight colour is set on the data table's CurrentRow style, so it applies to every
        ' grid view built on that table.
        DataTables("人事档案录入_Table1").SysStyles("CurrentRow").BackColor = SystemColors.Highlight
        DataTables("人事档案录入_Table2").SysStyles("CurrentRow").BackColor = SystemColors.Highlight
        DataTables("人事档案录入_Table3").SysStyles("CurrentRow").BackColor = SystemColors.Highlight
        DataTables("人事档案录入_Table4").SysStyles("CurrentRow").BackColor = SystemColors.Highlight
        DataTables("人事档案录入_Table5").SysStyles("CurrentRow").BackColor = SystemColors.Highlight
        DataTables("人事档案录入_Table6").SysStyles("CurrentRow").BackColor = SystemColors.Highlight
        DataTables("人事档案录入_Table7").SysStyles("CurrentRow").BackColor = SystemColors.Highlight

        Tables("人事档案录入_Table1").Cols("劳动合同_签订时间").TextAlign = TextAlignEnum.Center
        Tables("人事档案录入_Table1").Cols("劳动合同_结束时间").TextAlign = TextAlignEnum.Center

        ' Filters are built only when the personnel table has rows. With no employees the child
        ' grids stay unfiltered and show everything that was filled. For 工号 A001, grid 1 gets
        ' "劳动合同_工号 = 'A001'". Grids 2 to 6 match a prefixed 编号 column against the 工号 value, and
        ' grid 7 matches a column named 工号 directly.
        If Tables("人事档案_人事档案Table1").Count <> 0 Then
            Tables("人事档案录入_Table2").Filter = "物品领用_编号 = '" & Tables("人事档案_人事档案Table1").Current.Item("工号") & "'"
            Tables("人事档案录入_Table1").Filter = "劳动合同_工号 = '" & Tables("人事档案_人事档案Table1").Current.Item("工号") & "'"
            Tables("人事档案录入_Table3").Filter = "交通违章记录_编号 = '" & Tables("人事档案_人事档案Table1").Current.Item("工号") & "'"
            Tables("人事档案录入_Table4").Filter = "工作经历_编号 = '" & Tables("人事档案_人事档案Table1").Current.Item("工号") & "'"
            Tables("人事档案录入_Table5").Filter = "教育经历_编号 = '" & Tables("人事档案_人事档案Table1").Current.Item("工号") & "'"
            Tables("人事档案录入_Table6").Filter = "家庭关系_编号 = '" & Tables("人事档案_人事档案Table1").Current.Item("工号") & "'"
            Tables("人事档案录入_Table7").Filter = "工号 = '" & Tables("人事档案_人事档案Table1").Current.Item("工号") & "'"
        End If

        Tables("人事档案录入_Table1").Cols("劳动合同_签订时间").UsetBuildInEditor = True
        Tables("人事档案录入_Table1").Cols("劳动合同_结束时间").UsetBuildInEditor = True
        Tables("人事档案录入_Table4").Cols("工作经历_开始时间").UsetBuildInEditor = True
        Tables("人事档案录入_Table4").Cols("工作经历_结束时间").UsetBuildInEditor = True
        Tables("人事档案录入_Table5").Cols("教育经历_开始时间").UsetBuildInEditor = True
        Tables("人事档案录入_Table5").Cols("教育经历_结束时间").UsetBuildInEditor = True


        ' These two contract columns are read-only in the grid, so their values change only
        ' through code such as the DataColChanged call below.
        Tables("人事档案录入_Table1").Cols("劳动合同_合同期").AllowEdit = False
        Tables("人事档案录入_Table1").Cols("劳动合同_到期").AllowEdit = False

        ' A ComboList of "..." gives these remark cells a button rather than a list of choices.
        Tables("人事档案录入_Table4").Cols("工作经历_备注").ComboList = "..."
        Tables("人事档案录入_Table5").Cols("教育经历_备注").ComboList = "..."

        ' Grids 2 and 3 are still filled and filtered but are hidden from view.
        Tables("人事档案录入_Table2").Visible = False
        Tables("人事档案录入_Table3").Visible = False


        ' The status combo is locked unless there is a current employee whose status is already 离职.
        If Tables("人事档案_人事档案Table1").Current Is Nothing OrElse Tables("人事档案_人事档案Table1").Current.Item("职位状态") <> "离职" Then
            e.Form.Controls("ComboBox2").Enabled = False
        End If

        ' This re-raises DataColChanged for the 到期 column after the fill, so whatever logic the
        ' table runs on that event is applied to the freshly loaded rows.
        DataTables("人事档案录入_Table1").DataCols("劳动合同_到期").RaiseDataColChanged()

        ' More than 8 blank cells turns the completeness label red and 8 or fewer turns it blue;
        ' for example, 9 blanks gives red and 8 gives blue. With no current employee it is blue.
        If Tables("人事档案_人事档案Table1").Current IsNot Nothing AndAlso Tables("人事档案_人事档案Table1").Current.Item("空白单元格") > 8 Then
            e.Form.Controls("label16").ForeColor = Color.Red
        Else
            e.Form.Controls("label16").ForeColor = Color.Blue
        End If
    End Sub

    ''' <summary>
    ''' Any text change on this control enables button8 on the entry form. Nothing in this module
    ''' disables it again.
    ''' </summary>
    Public Sub TextChanged_028d0acf(ByVal e As Foxtable.ControlEventArgs)
        Forms("人事档案录入").Controls("button8").enabled = True
    End Sub

    Public Sub Enter_0326f648(ByVal e As Foxtable.ControlEventArgs)
        ' The list is rebuilt from the 考核分类 values of the definition table each time the control
        ' gains focus, so values added to that table appear without reopening the form.
        e.Sender.ComboList = DataTables("考核项目定义_考核项目定义table1").GetComboListString("考核分类")
    End Sub

    Public Sub SelectedIndexChanged_05e63ef3(ByVal e As Foxtable.ControlEventArgs)
        ' Switching tabs sets bold text for the selected tab of ERP界面TabControl2.
        e.Form.Controls("ERP界面TabControl2").SelectedTabBold = True
    End Sub

    Public Sub Enter_068ef569(ByVal e As Foxtable.ControlEventArgs)
        e.Sender.ComboList = DataTables("考核项目定义_考核项目定义table1").GetComboListString("大类")
    End Sub

    Public Sub TextChanged_06c090ab(ByVal e As Foxtable.ControlEventArgs)
        Forms("绩效考核录入").Controls("Button07").Enabled = True
    End Sub

    Public Sub Click_078418eb(ByVal e As Foxtable.ControlEventArgs)
        ' A next-record button for the vehicle in/out grid.
        Dim t As Table = Tables("车辆出入库_车辆出入库table1")
        ' Moving is refused while the current row has unsaved edits, so the user must save or undo
        ' before leaving it. With no current row there is nothing to move from.
        If t.Current Is Nothing Then Exit Sub
        If t.Current.DataRow.RowState = DataRowState.Unchanged Then
            ' Position is zero-based, so the last row sits at Rows.Count - 1. With 5 rows and
            ' Position at 4 the user gets the bottom-reached message instead of a move.
            If t.Position >= t.Rows.Count - 1 Then
                MessageBox.Show("已经移动到最底部! ")
            Else
                t.Position = t.Position + 1
            End If
        Else
            MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
        End If
        ' This only clears the local reference. The grid itself is unaffected.
        t = Nothing
    End Sub

    Public Sub TextChanged_08d7c7d5(ByVal e As Foxtable.ControlEventArgs)
        Forms("绩效考核录入").Controls("Button07").Enabled = True
    End Sub

    Public Sub Click_09e30807(ByVal e As Foxtable.ControlEventArgs)
        ' The personnel grid gets focus before the filter form opens, but only when it has rows
        ' and is not already focused.
        If Tables("人事档案_人事档案table1").Focused = False And Tables("人事档案_人事档案table1").Count <> 0 Then
            Tables("人事档案_人事档案table1").Focus()
        End If
        Forms("高级筛选").Open()
    End Sub
    Public Sub MouseEnter_09e30807(ByVal e As Foxtable.ControlEventArgs)
        e.Sender.ToolTip = "高级筛选"
    End Sub

    Public Sub Click_0ad39531(ByVal e As Foxtable.ControlEventArgs)
        ' Redraw is suspended around the reload and save and resumed only at the end.
        DataTables("人事档案_人事档案Table1").StopRedraw()
        ' Load re-reads the table from its source. The current filter is kept in Vars("Filter")
        ' first and reapplied afterwards, so the user's filtered view survives the refresh.
        Vars.Var("Filter") = Tables("人事档案_人事档案table1").Filter
        DataTables("人事档案_人事档案table1").Load()
        Tables("人事档案_人事档案table1").Filter = Vars.Var("Filter")
        ' Raising DataColChanged on 出生日期 and 入职时间 re-runs the table's handling for those columns
        ' on the reloaded rows. Save then writes any values that handling changed.
        DataTables("人事档案_人事档案Table1").DataCols("出生日期").RaiseDataColChanged()
        DataTables("人事档案_人事档案Table1").DataCols("入职时间").RaiseDataColChanged()

        DataTables("人事档案_人事档案Table1").Save()
        DataTables("人事档案_人事档案Table1").ResumeRedraw()
        MessageBox.Show("数据已刷新!")

    End Sub

    Public Sub MouseEnter_0ad39531(ByVal e As Foxtable.ControlEventArgs)
        e.Sender.ToolTip = "刷新"
    End Sub

    Public Sub Click_0b59b066(ByVal e As Foxtable.ControlEventArgs)
        ' DirectCast needs the control to really be a ListBox, otherwise the cast throws before
        ' anything is deleted.
        Dim listbox1 = DirectCast(e.Form.Controls("ListBox1"), Foxtable.WinForm.ListBox)
        If listbox1.Items.Count > 0 Then
            Dim mr As DialogResult = MessageBox.Show("确认删除此视图?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If mr = DialogResult.Yes Then
                ' The index is taken before the delete because rebuilding the combo list changes
                ' the item count.
                Dim selectIndex As Integer = listbox1.SelectedIndex
                ' Single quotes are doubled so that a view name containing an apostrophe still
                ' forms a valid filter expression. With no item selected, or the view gone, nothing is deleted.
                Dim view As DataRow = DataTables("视图").Find("视图名 = '" & Replace(CStr(listbox1.SelectedValue), "'", "''") & "'")
                If view IsNot Nothing Then view.Delete()
                e.Form.Controls("listbox1").Combolist = DataTables("视图").GetComboListString("视图名")

                ' After a deletion the list is one item shorter. If the last item was removed, the
                ' previous one is selected. For example, with 3 items and index 2 deleted, Count
                ' becomes 2 and index 1 is selected. Otherwise the same index now points at the
                ' next view.
                If selectIndex = listbox1.Items.Count Then
                    listbox1.SelectedIndex = selectIndex - 1
                Else
                    listbox1.SelectedIndex = selectIndex
                End If
            End If
        End If
    End Sub

    Public Sub Click_0cc39fc8(ByVal e As Foxtable.ControlEventArgs)
        ' The row supplied by Syscmd.Row is deleted. The Save below writes the personnel table's
        ' pending changes, which sends this deletion to the source when the row belongs to that
        ' table.
        Syscmd.Row.Delete()
        '提交刷新
        DataTables("人事档案_人事档案Table1").Save()

    End Sub

End Module
