' Event handlers for several Foxtable forms: customer lead cards, personnel records, labour
' contracts, transfers and vehicle stock inspections. The handlers keep no state of their own and
' work on named global tables and forms. A typical handler reads the current row of a grid, checks
' its required columns, writes derived values back, then saves, so fields must be set before Save
' is called. Close buttons check for pending edits first, then either discard them or keep the
' form open. Option Compare Text makes every string comparison in this module case-insensitive.
Option Compare Text
Imports Foxtable
Imports System.Windows.Forms

Partial Public Module UserCode

    Public Sub Click_90328c40(e As Foxtable.ControlEventArgs)
        Dim colName As String
        Dim filler As Foxtable.Filler
        Dim tbl As Foxtable.Table
        ' All validation and writes below target this current review row.
        Dim card As Foxtable.Row = GlobalProperties.Tables("A卡录入与审查_A卡录入与审查Table2").Current()
        Dim requiredCols As String() = "客户来源|客户名称|联系号码|欲购车型|意向级别|最后联系日期|最后一次回访情况".Split("|")
        ' The loop stops at the first empty required column and names it in the message, so
        ' nothing is copied or saved until all seven columns hold values.
        For Each colName In requiredCols
            If card.IsNull(colName) Then
                System.Windows.Forms.MessageBox.Show("【" & colName & "】未填写", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
        Next
        ' Any approved or rejected request outcome is cleared, so the card goes back to having no
        ' pending salesperson request.
        If card.Item("业务员申请") = "驳回 修改申请" Or card.Item("业务员申请") = "驳回 删除申请" Or card.Item("业务员申请") = "驳回 战败申请" Or card.Item("业务员申请") = "驳回 战胜申请" Or card.Item("业务员申请") = "驳回 修改申请" Or card.Item("业务员申请") = "批准修改" Or card.Item("业务员申请") = "批准删除" Or card.Item("业务员申请") = "批准战胜" Or card.Item("业务员申请") = "批准战败" Then
            card.Item("业务员申请") = ""
        End If
        ' The five source columns pair by position with the five target columns. ExcludeExistValue
        ' skips combinations already in the target, Distinct collapses repeats, Append keeps
        ' existing target rows, and rows with empty values are still copied.
        filler = New Foxtable.Filler()
        filler.SourceTable = GlobalProperties.DataTables("A卡录入与审查_A卡录入与审查Table2")
        filler.SourceCols = "编号,意向级别,最后联系日期,最后一次回访情况,备注"
        filler.DataTable = GlobalProperties.DataTables("A卡录入_Table1")
        filler.DataCols = "编号,意向级别,最后联系日期,最后一次回访情况,备注"
        filler.ExcludeExistValue = True
        filler.ExcludeNullValue = False
        filler.Distinct = True
        filler.Append = True
        filler.Fill()
        ' The lock flag is set before the save below, so the locked state is stored in the same
        ' save.
        card.Item("客户资料锁定") = True
        GlobalProperties.Tables("A卡录入与审查_A卡录入与审查Table2").Current.Save()
        ' Saves the data behind the form's Table1 grid.
        Dim grid As Foxtable.WinForm.Table = CType(e.Form.Controls("Table1"), Foxtable.WinForm.Table)
        tbl = grid.Table
        tbl.DataTable.Save()

        ' Reloads Table1 with only the current card's 编号. Appending "" turns a null into an empty
        ' string, and single quotes are doubled: O'K becomes 编号 = 'O''K'.
        GlobalProperties.DataTables("A卡录入与审查_A卡录入与审查Table1").LoadFilter = "编号 = '" & CStr(GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Current().Item("编号") & "").Replace("'", "''") & "'"
        GlobalProperties.DataTables("A卡录入与审查_A卡录入与审查Table1").Load(True)
        ' Disabling the button stops the copy from being repeated for the same card.
        e.Sender.Enabled = False

    End Sub
    ''' <summary>
    ''' Fills the list box with the saved settings that belong to the logged-in user's 工号 and to the
    ''' table named by config value bm. The query returns all distinct rows, and the filtering
    ''' happens in memory through the combo-list condition.
    ''' </summary>
    Public Sub AfterLoad_91e85521(e As Foxtable.FormEventArgs)
        Dim BM As String = Foxtable.ProjectConfig.GetConfigValue("bm", "")
        Dim sql As New Foxtable.SQLCommand()
        sql.ConnectionName = "华泰内控系统-ERP"
        sql.CommandText = "SELECT DISTINCT 保存设置,工号,表名 From {保存设置}"
        Dim dt As Foxtable.DataTable = sql.ExecuteReader()
        e.Form.Controls("listbox1").Combolist = dt.GetComboListString("保存设置", "工号 = '" & GlobalProperties.Functions.Execute("登录用户人事信息")("工号") & "' And 表名 = '" & BM & "'", "")
        Dim box As Foxtable.WinForm.ListBox = e.Form.Controls("ListBox1")
        ' The first entry is selected only when one exists, because index 0 is out of range on an
        ' empty list.
        If box.Items.Count > 0 Then
            e.Form.Controls("listbox1").SelectedIndex = 0
        End If
    End Sub
    ''' <summary>
    ''' Pending transfer-record edits are written when the form closes. HasChanges avoids a save
    ''' when nothing changed.
    ''' </summary>
    Public Sub BeforeClose_92579cd8(e As Foxtable.FormEventArgs)
        If GlobalProperties.DataTables("离退记录_离退记录Table1").HasChanges = True Then
            GlobalProperties.DataTables("离退记录_离退记录Table1").Save()
        End If
    End Sub

    ''' <summary>
    ''' The dropdown is rebuilt on each entry, so departments added since the last visit appear in
    ''' it.
    ''' </summary>
    Public Sub Enter_92758f6c(e As Foxtable.ControlEventArgs)
        e.Sender.ComboList = GlobalProperties.DataTables("绩效录入与审查_绩效录入与审查table1").GetComboListString("部门", "", "")
    End Sub
    ''' <summary>
    ''' The review grid gets focus only when it has rows and is not already focused, so it is the
    ''' focused table when the 高级筛选 form opens.
    ''' </summary>
    Public Sub Click_928e2cf6(e As Foxtable.ControlEventArgs)
        If GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Focused = False And GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Count <> 0 Then
            GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Focus()
        End If
        GlobalProperties.Forms("高级筛选").Open()
    End Sub
    Public Sub MouseEnter_928e2cf6(e As Foxtable.ControlEventArgs)
        e.Sender.ToolTip = "高级筛选"
    End Sub
    ''' <summary>
    ''' The form closes at once when the current row has no edits. Otherwise the user is asked, and
    ''' Yes rejects that row's edits before closing. Edits to other rows are not considered.
    ''' </summary>
    Public Sub Click_95073247(e As Foxtable.ControlEventArgs)
        Dim result As System.Windows.Forms.DialogResult
        Dim dt As Foxtable.Table = GlobalProperties.Tables("人事调动录入_Table1")
        If dt.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
            e.Form.Close()
        Else
            result = MessageBox.Show("没有保存,是否放弃保存?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If result = System.Windows.Forms.DialogResult.No Then
                Exit Sub
            Else
                dt.Current.Reject()
                e.Form.Close()
                dt = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Checks the whole table for changes. Yes closes without rejecting them, so the edits stay in
    ''' memory.
    ''' </summary>
    Public Sub Click_965c149b(e As Foxtable.ControlEventArgs)
        If GlobalProperties.DataTables("劳动合同_Table1").HasChanges = True Then
            Dim result As System.Windows.Forms.DialogResult
            result = MessageBox.Show("没有保存,是否放弃保存?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If result = System.Windows.Forms.DialogResult.Yes Then
                e.Form.Close()
            End If
        Else
            e.Form.Close()
        End If
    End Sub
    Public Sub Click_974a0161(e As Foxtable.ControlEventArgs)
        e.Form.Close()
    End Sub
    ''' <summary>
    ''' Only level-1 nodes act. The first three names reload from the source using LoadFilter. The
    ''' 30/15-day nodes only apply Filter to rows already loaded, comparing end dates against the
    ''' server time plus that many days.
    ''' </summary>
    Public Sub NodeMouseDoubleClick_989c5662(e As Foxtable.TreeViewEventArgs)
        Dim path As String = e.Node.FullPath
        Dim parts As String() = path.Split("\")
        Select Case e.Node.Level

            Case 1
                If e.Node().Text = "全部的合同" Then
                    GlobalProperties.Tables("合同管理_合同管理Table1").DataTable.LoadFilter = ""
                    GlobalProperties.Tables("合同管理_合同管理Table1").DataTable.Load(True)
                ElseIf e.Node().Text = "已到期合同" Then
                    GlobalProperties.Tables("合同管理_合同管理Table1").DataTable.LoadFilter = "[劳动合同_到期] = 'true'"
                    GlobalProperties.Tables("合同管理_合同管理Table1").DataTable.Load(True)
                ElseIf e.Node().Text = "未到期合同" Then
                    GlobalProperties.Tables("合同管理_合同管理Table1").DataTable.LoadFilter = "[劳动合同_到期] = 'false'"
                    GlobalProperties.Tables("合同管理_合同管理Table1").DataTable.Load(True)
                ElseIf e.Node().Text = "30天后" Then
                    GlobalProperties.Tables("合同管理_合同管理Table1").Filter = "[劳动合同_到期] = 'false' and [劳动合同_结束时间] <= '" & DateAdd("d", 30, GlobalProperties.Functions.Execute("服务器时间")) & "'"
                ElseIf e.Node().Text = "15天后" Then
                    GlobalProperties.Tables("合同管理_合同管理Table1").Filter = "[劳动合同_到期] = 'false' and [劳动合同_结束时间] <= '" & DateAdd("d", 15, GlobalProperties.Functions.Execute("服务器时间")) & "'"
                End If
                ' Under any other parent, the parent text names a column suffix. For example,
                ' parent 部门 with node 销售 gives [劳动合同_部门] = '销售'.
                If e.Node().ParentNode.Text <> "加载" And e.Node().ParentNode.Text <> "合同提醒" Then
                    GlobalProperties.Tables("合同管理_合同管理Table1").Filter = "[劳动合同_" & e.Node().ParentNode.Text() & "] = '" & e.Node().Text() & "'"
                End If
        End Select
    End Sub
    ''' <summary>
    ''' The table is saved before it is removed from the collection, so its edits are not lost.
    ''' </summary>
    Public Sub Click_9a55a768(e As Foxtable.ControlEventArgs)
        GlobalProperties.DataTables("视图").Save()
        If GlobalProperties.DataTables.Contains("视图") = True Then
            GlobalProperties.DataTables.Delete("视图")
        End If
        e.Form.Close()
    End Sub
    ''' <summary>
    ''' Any text change enables Button2.
    ''' </summary>
    Public Sub TextChanged_9b2f0ab4(e As Foxtable.ControlEventArgs)
        e.Form.Controls("Button2").Enabled = True
    End Sub
    ''' <summary>
    ''' The panel is toggled on every change, and the arrow follows the checkbox: ▲ when unchecked,
    ''' ▼ when checked.
    ''' </summary>
    Public Sub CheckedChanged_9c60cf84(e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("ERP界面").Controls("考勤管理SplitContainer4").Panel2Collapsed = Not (GlobalProperties.Forms("ERP界面").Controls("考勤管理SplitContainer4").Panel2Collapsed)
        If e.Sender.Checked = False Then
            e.Sender.text = "▲"
        Else
            e.Sender.text = "▼"
        End If
    End Sub
    ''' <summary>
    ''' Builds one OR filter with a Like test over every text column. Date, boolean and numeric
    ''' columns are skipped because a wildcard Like applies to strings.
    ''' </summary>
    Public Sub Click_9c9ba75f(e As Foxtable.ControlEventArgs)
        Dim where As String
        Dim col As Foxtable.Col
        Dim co As String = GlobalProperties.Forms("ERP界面").Controls("人事档案TextBox1").Value
        For Each col In GlobalProperties.Tables("人事档案_人事档案Table1").Cols
            If col.DataCol.IsDate OrElse col.DataCol.IsBoolean OrElse col.DataCol.IsNumeric Then Continue For

            ' where starts as Nothing, which compares as empty, so the first term gets no leading
            ' " Or ". Example: 张 over 姓名 and 部门 gives [姓名] Like '*张*' Or [部门] Like '*张*'.
            If where > "" Then where = where & " Or "

            where = where & "[" & col.Name & "] Like '*" & Replace(co, "'", "''") & "*'"

        Next
        GlobalProperties.Tables("人事档案_人事档案Table1").Filter = where
    End Sub
    ''' <summary>
    ''' Exports only when the user confirms the dialog. The sheet is named 车辆出入库.
    ''' </summary>
    Public Sub Click_9ce32819(e As Foxtable.ControlEventArgs)

        Dim sl As New SaveFileDialog()
        sl.Filter = "Excel文件|*.xls"

        If sl.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            GlobalProperties.Tables("车辆出入库_车辆出入库table1").SaveExcel(sl.FileName, "车辆出入库")
        End If
    End Sub
    ''' <summary>
    ''' A level-0 node sets only the channel type. A level-1 node sets "channel | subtype", e.g.
    ''' parts 线上 and 网站 give "线上 | 网站". A value is written only when a matching parameter row
    ''' exists, and the form closes in every case.
    ''' </summary>
    Public Sub NodeMouseClick_9d13b232(e As Foxtable.TreeViewEventArgs)
        Dim path As String = e.Node.FullPath
        Dim parts As String() = path.Split("\")
        Select Case e.Node.Level
            Case 0
                Dim source As Foxtable.DataRow = GlobalProperties.Functions.Execute("参数设定表").Find("客户来源_渠道类型 = '" & parts(0) & "'")
                If source IsNot Nothing Then
                    GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("客户来源") = source("客户来源_渠道类型")
                End If
            Case 1
                Dim source As Foxtable.DataRow = GlobalProperties.Functions.Execute("参数设定表").Find("客户来源_渠道类型 = '" & parts(0) & "' and 客户来源_细分类型 = '" & parts(1) & "'")
                If source IsNot Nothing Then
                    GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Current.Item("客户来源") = source("客户来源_渠道类型") & " " & "|" & " " & source("客户来源_细分类型")
                End If
        End Select
        e.Form.Close()
    End Sub
    ''' <summary>
    ''' A left click shows the "cell" context menu at the cursor position, relative to the control.
    ''' </summary>
    Public Sub MouseDown_9e7b9010(e As Foxtable.ControlMouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then

            GlobalProperties.ContextMenus.Items("cell").Show(e.Sender, e.X, e.Y)
        End If
    End Sub
    ''' <summary>
    ''' Saves a vehicle row. With no defect summary, it saves and locks. With defects, it creates
    ''' one inspection record per defect and clears the defect fields.
    ''' </summary>
    Public Sub Click_9e8f2878(e As Foxtable.ControlEventArgs)
        Dim vehicle As Foxtable.Row = GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current
        Dim requiredFields As String = "底盘号|车辆型号|入库时间"

        For Each a As String In requiredFields.Split("|")
            If vehicle.IsNull(a) Then
                System.Windows.Forms.MessageBox.Show("【" & a & "】未填写", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
        Next
        If GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current.IsNull("缺陷项目简要") = True Then
            ' Once the outbound time is filled, the five input controls are locked against further
            ' editing.
            If GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current.IsNull("出库时间") = False Then
                Dim a As String = "textbox3|combobox2|datetimepicker3|datetimepicker4|checkedcombobox1"
                For Each b As String In a.Split("|")
                    e.Form.Controls(b).Enabled = False
                Next
                GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current.Save()
                e.Sender.Enabled = False
            End If
            GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current.Save()
            e.Sender.Enabled = False
        Else
            Dim sql As New Foxtable.SQLCommand()
            sql.ConnectionName = "华泰内控系统-ERP"
            ' Comma-separated summaries pair by index with |-separated full defect items, so the
            ' second list needs at least as many entries as the first.
            Dim briefItems() As String = GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current.Item("缺陷项目简要").split(",")
            Dim defectItems() As String = GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current.Item("缺陷项目").split("|")
            Dim i As Integer
            For i = 0 To briefItems.Length - 1
                Dim check As Foxtable.DataRow = GlobalProperties.DataTables("库存车录入_table1").AddNew(1)
                check("缺陷项目简要") = briefItems(i)
                check("缺陷项目") = defectItems(i)
                check("检查日期") = GlobalProperties.Functions.Execute("服务器时间")
                ' The first parameter row matching the summary supplies the check interval and
                ' item number.
                sql.CommandText = "Select * From {参数设定} where 缺陷项目简要 = '" & briefItems(i).Replace("'", "''") & "'"
                Dim dt As Foxtable.DataTable = sql.ExecuteReader
                Dim setting As Foxtable.DataRow = dt.DataRows(0)
                ' The check round is the whole number of intervals in stock time. Stock time 45
                ' with interval 30 gives Int(1.5) = 1, so the column is "a1".
                Dim roundCol As String = "a" & Int(Int(GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current.Item("库存时间")) / setting("检查间隔")) & ""
                ' The item number is prepended to that round column. Trim removes the trailing
                ' comma when the column was empty: "3," becomes "3", while an existing "5" becomes
                ' "3,5".
                GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current.Item(roundCol) = (setting("项目序号") & "," & GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current.Item(roundCol)).trim(",")

                check("第几次检查") = Int(Int(GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current.Item("库存时间")) / setting("检查间隔"))
                check("项目序号") = setting("项目序号")
                check("编号") = GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current.Item("_Identify")
            Next
            ' Clearing both defect fields sends the next click into the no-defect branch.
            GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current.Item("缺陷项目简要") = Nothing
            GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current.Item("缺陷项目") = Nothing
            GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current.Save()
            GlobalProperties.DataTables("库存车录入_table1").Save()
            e.Sender.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' The 录入 form opens only when the review grid has rows, and the grid is focused first.
    ''' </summary>
    Public Sub Click_a133c5ce(e As Foxtable.ControlEventArgs)
        If GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Count > 0 Then
            GlobalProperties.Tables("A卡录入与审查_A卡录入与审查table2").Focus()
            GlobalProperties.Forms("A卡录入").Open()
        End If
    End Sub
    Public Sub Click_a155d29b(e As Foxtable.ControlEventArgs)
        ' The current filter is kept in a global variable and re-applied after Load, so the grid
        ' shows the same subset after the refresh.
        GlobalProperties.Vars.Var("Filter") = GlobalProperties.Tables("人事调动_人事调动Table1").Filter
        GlobalProperties.DataTables("人事调动_人事调动Table1").Load()
        GlobalProperties.Tables("人事调动_人事调动Table1").Filter = CStr(GlobalProperties.Vars.Var("Filter"))
    End Sub
    ''' <summary>
    ''' Deletes the current vehicle row only after confirmation. No save happens here.
    ''' </summary>
    Public Sub Click_a467f2d0(e As Foxtable.ControlEventArgs)
        Dim result As System.Windows.Forms.DialogResult
        result = MessageBox.Show("确认是否真的要删除?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result = System.Windows.Forms.DialogResult.Yes Then
            GlobalProperties.Tables("车辆出入库_车辆出入库table1").Current.Delete()
        End If
    End Sub
    ''' <summary>
    ''' Makes the selected tab's caption bold.
    ''' </summary>
    Public Sub SelectedIndexChanged_a4982b65(e As Foxtable.ControlEventArgs)
        e.Form.Controls("ERP界面TabControl1").SelectedTabBold = True
    End Sub
    Public Sub Click_a4c38e40(e As Foxtable.ControlEventArgs)
        Dim dt As Foxtable.Table = GlobalProperties.Tables("人事档案_人事档案Table1")
        ' A new row is added only when there is no current row or it has no pending edits, so
        ' unsaved changes are never left behind.
        If dt.Current Is Nothing OrElse dt.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
            dt.AddNew()
            ' Must follow AddNew, which supplies _Identify. For example, 17 gives 工号 "GH17".
            dt.Current.Item("工号") = "GH" & dt.Current.Item("_Identify")
            ' New staff start in the probation status 试用.
            dt.Current.Item("职位状态") = "试用"
        Else
            System.Windows.Forms.MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
        End If
        dt = Nothing
    End Sub
End Module
