Imports Xunit

' Staff records (J10–J14): the list page, the entry form, contracts, transfers and leaving.
Public Class StaffTests
    ''' <summary>
    ''' Seeds GH2 (正式, hired 2020-01-01, 销售部) and GH3 (试用, hired 2026-02-01, 售后部). GH2 also gets a
    ''' contract ending ten days from now and not yet expired. The actions then run as 管理员.
    ''' </summary>
    Private Shared Function Staff(ParamArray actions As String()) As String
        Harness.Run("管理员",
            "sql INSERT INTO 人事档案 (工号, 姓名, 部门, 区域, 岗位, 职位状态, 入职时间) VALUES ('GH2', '张三', '销售部', '扬州', '销售顾问', '正式', '2020-01-01'), ('GH3', '李四', '售后部', '扬州', '服务顾问', '试用', '2026-02-01')",
            "sql INSERT INTO 劳动合同 (劳动合同_工号, 劳动合同_签订时间, 劳动合同_结束时间, 劳动合同_到期) VALUES ('GH2', '2024-01-01', date('now','+10 day'), 0)")
        Return Harness.Again("管理员", actions)
    End Function

    <Fact>
    Public Sub StaffListNavigatesSearchesAndFilters()
        ' 上一条 on the first row and 下一条 after 最后一条 give the top and bottom messages. The search
        ' then leaves one row.
        Dim out = Staff("click ERP界面.人事档案上一条", "click ERP界面.人事档案最后一条", "click ERP界面.人事档案下一条",
            "set ERP界面.人事档案TextBox1 张", "click ERP界面.人事档案查询")
        Assert.Contains("MESSAGE: 已经移动到最顶部! 0", out)
        Assert.Contains("MESSAGE: 已经移动到最底部!", out)
        Assert.Equal(1, Foxtable.Tables("人事档案_人事档案Table1").Count)
        Shell("node ERP界面.人事档案TreeView1 部门\售后部 double")
        Assert.Equal("GH3", Foxtable.Tables("人事档案_人事档案Table1").Rows(0)("工号"))
        ' GH2's contract ends in ten days: outside the 5-day window, inside the 15-day one.
        Shell("click ERP界面.人事档案合同5天")
        Assert.Equal(0, Foxtable.Tables("人事档案_人事档案Table1").Count)
        Shell("click ERP界面.人事档案合同15天")
        Assert.Equal("GH2", Foxtable.Tables("人事档案_人事档案Table1").Rows(0)("工号"))
        ' Only GH1 has no contract. 全部员工 then brings all three back.
        Shell("click ERP界面.人事档案无合同")
        Assert.Equal("GH1", Foxtable.Tables("人事档案_人事档案Table1").Rows(0)("工号"))
        Shell("node ERP界面.人事档案TreeView1 员工\全部员工 double")
        Assert.Equal(3, Foxtable.Tables("人事档案_人事档案Table1").Count)
        ' GH2 gets 空白单元格 30 and a 2014 hire date, and 刷新 reloads the list before the tree nodes
        ' are used.
        Shell("sql UPDATE 人事档案 SET 空白单元格 = 30, 入职时间 = '2014-01-01' WHERE 工号 = 'GH2'")
        Shell("click ERP界面.人事档案刷新")
        Shell("node ERP界面.人事档案TreeView1 完善信息 double")
        Assert.Equal("GH1,GH2", String.Join(",", Foxtable.Tables("人事档案_人事档案Table1").Rows.Select(Function(r) r("工号"))))
        ' GH3, hired 2026-02-01, falls under a year. GH2, hired 2014, is in both 1年以上 and 3年以上.
        For Each c In {("1年以内", "GH3"), ("1年以上", "GH2"), ("3年以上", "GH2")}
            Shell("node ERP界面.人事档案TreeView1 工龄\" & c.Item1 & " double")
            Assert.Equal(c.Item2, String.Join(",", Foxtable.Tables("人事档案_人事档案Table1").Rows.Select(Function(r) r("工号"))))
        Next
        Shell("dblclick ERP界面.人事档案合同提醒")
        ' Label9 must count one contract, GH2's, after 合同提醒.
        Assert.Equal("1", CType(Foxtable.Forms("ERP界面").Controls("人事档案Label9"), Foxtable.WinForm.Control).Text)
    End Sub

    ''' <summary>
    ''' Runs one action in the current session without seeding again.
    ''' </summary>
    Private Shared Sub Shell(action As String)
        Foxtable.Shell.Act(action)
    End Sub

    <Fact>
    Public Sub DoubleClickOpensTheFormOfTheCell()
        ' Each clicked column of row 2 opens its own form.
        Dim out = Staff("dblclick 人事档案_人事档案Table1 2 合", "dblclick 人事档案_人事档案Table1 2 调",
            "dblclick 人事档案_人事档案Table1 2 离", "dblclick 人事档案_人事档案Table1 2 姓名")
        For Each f In {"劳动合同", "人事调动录入", "离退录入", "人事档案录入"}
            Assert.Contains("FORM: " & f & " opened", out)
        Next
    End Sub

    <Fact>
    Public Sub EntryFormAddsStaffWithSubRecordsAndPhoto()
        Dim photo = IO.Path.GetTempFileName()
        ' The photo is first tried with only a name, then again after 区域, 部门 and 岗位 are set. A
        ' work-experience row is added and the record saved. It is then renamed and closed with
        ' Yes.
        Dim out = Staff("click ERP界面.人事档案添加", "get 人事档案录入.label16", "set 人事档案录入.textbox1 王五", "answer OK " & photo,
            "click 人事档案录入.PictureViewer1", "set 人事档案录入.ComboBox10 扬州", "set 人事档案录入.ComboBox8 销售部",
            "set 人事档案录入.ComboBox9 销售顾问", "answer OK " & photo, "click 人事档案录入.PictureViewer1",
            "click 人事档案录入.CheckBox2", "get 人事档案录入.Table2", "click 人事档案录入.增加工作经历", "edit 人事档案录入_Table4 1 工作经历_单位 某公司", "click 人事档案录入.button8",
            "set 人事档案录入.textbox1 王六", "answer Yes", "click 人事档案录入.关闭",
            "sql SELECT 工号, 姓名, 员工照片 FROM 人事档案 WHERE 姓名 LIKE '王%'", "sql SELECT 工作经历_编号 FROM 工作经历")
        Assert.Contains("label16 = 6.25% |", out)
        Assert.Contains("Table2 =  | text= | enabled=True | visible=True", out)
        Assert.Contains("MESSAGE: 【区域】未填写", out)
        Assert.Contains("MESSAGE: 【岗位】未填写", out)
        ' The new staff member takes the next number, GH4. The photo is copied under
        ' Attachments\区域\部门\岗位 in the project, and 员工照片 holds that relative path. The rename to 王六
        ' before closing is not stored.
        Assert.Contains("GH4 | 王五 | 扬州\销售部\销售顾问\" & IO.Path.GetFileName(photo), out)
        Assert.True(IO.File.Exists(IO.Path.Combine(Foxtable.ProjectPath, "Attachments", "扬州", "销售部", "销售顾问", IO.Path.GetFileName(photo))))
        ' The work-experience row carries the new number GH4.
        Assert.Contains("工作经历_编号" & vbLf & "GH4", out.Replace(vbCr, ""))
        ' Adding after a search that matches nobody must not error, whether started from the main
        ' window or from the entry form.
        out = Harness.Again("管理员", "set ERP界面.人事档案TextBox1 无此人", "click ERP界面.人事档案查询", "click ERP界面.人事档案添加") &
            Harness.Again("管理员", "dblclick 人事档案_人事档案Table1 1 姓名", "set ERP界面.人事档案TextBox1 无此人", "click ERP界面.人事档案查询", "click 人事档案录入.添加")
        Assert.DoesNotContain("ERROR", out)
        Assert.Contains("FORM: 人事档案录入 opened", out)
    End Sub

    <Fact>
    Public Sub ContractIsAddedAndConfirmsTheStaff()
        ' GH3 on row 3, still on trial, gets a contract from 2026-02-01 to 2029-01-31, a term of
        ' 3. button3 then confirms the staff member.
        Dim out = Staff("dblclick 人事档案_人事档案Table1 3 合", "click 劳动合同.button1",
            "edit 劳动合同_Table1 1 劳动合同_签订时间 2026-02-01", "edit 劳动合同_Table1 1 劳动合同_结束时间 2029-01-31",
            "click 劳动合同.button3", "sql SELECT 职位状态, 合 FROM 人事档案 WHERE 工号 = 'GH3'",
            "sql SELECT 劳动合同_合同期 FROM 劳动合同 WHERE 劳动合同_工号 = 'GH3'", "answer Yes", "click 劳动合同.button2",
            "sql SELECT 合 FROM 人事档案 WHERE 工号 = 'GH3'")
        Assert.Contains("MESSAGE: 转正成功", out)
        ' Once confirmed, the status is 正式 and 合 is 1. Deleting the contract with button2 after
        ' Yes clears 合.
        Assert.Contains("正式 | 1", out)
        Assert.Contains("劳动合同_合同期" & vbLf & "3", out.Replace(vbCr, ""))
        Assert.Contains("合" & vbLf & vbLf, out.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub ContractListLoadsSearchesAndSavesOnClose()
        ' 已到期合同 loads nothing, since GH2's contract has not expired.
        Dim out = Staff("node ERP界面.合同管理TreeView1 加载\已到期合同 double")
        Assert.Equal(0, Foxtable.Tables("合同管理_合同管理Table1").Count)
        Shell("node ERP界面.合同管理TreeView1 加载\未到期合同 double")
        Shell("set ERP界面.合同管理TextBox1 GH2") : Shell("click ERP界面.合同管理查询")
        Assert.Equal(1, Foxtable.Tables("合同管理_合同管理Table1").Count)
        Shell("edit 合同管理_合同管理Table1 1 劳动合同_合同类型 固定期限")
        Shell("click ERP界面.退出")
        ' The edit made in the contract list is saved on 退出, so no changes are left pending.
        Assert.False(Foxtable.DataTables("合同管理_合同管理Table1").HasChanges)
    End Sub

    <Fact>
    Public Sub TransferPicksThePostAndUpdatesTheStaff()
        ' GH3 is moved to 销售部 销售顾问 through the tree; the first 确定 lacks a date and is refused. GH2
        ' is then moved to 售后部 服务顾问.
        Dim out = Staff("dblclick 人事档案_人事档案Table1 3 调", "button 人事调动录入_Table1 1 调动后岗位",
            "set 岗位选择.TextBox1 销售", "node 岗位选择.TreeView1 扬州\销售部\销售顾问 click",
            "edit 人事调动录入_Table1 1 调动类别 平调", "click 人事调动录入.确定",
            "edit 人事调动录入_Table1 1 调动日期 2026-03-01", "click 人事调动录入.确定", "click 人事调动录入.关闭",
            "dblclick 人事档案_人事档案Table1 2 调", "button 人事调动录入_Table1 1 调动后部门", "node 岗位选择.TreeView1 扬州\售后部\服务顾问 click",
            "edit 人事调动录入_Table1 1 调动类别 调岗", "edit 人事调动录入_Table1 1 调动日期 2026-03-02", "click 人事调动录入.确定",
            "sql SELECT 工号, 调动前部门, 部门, 岗位, 调 FROM 人事档案 JOIN 人事调动 USING (工号) ORDER BY 工号", "set ERP界面.人事调动TextBox1 平调", "click ERP界面.人事调动查询")
        Assert.Contains("MESSAGE: 【调动日期】未填写", out)
        ' Each record keeps its old department in 调动前部门, takes the new department and post, and
        ' has 调 set to 1.
        Assert.Contains("GH2 | 销售部 | 售后部 | 服务顾问 | 1" & vbLf & "GH3 | 售后部 | 销售部 | 销售顾问 | 1", out.Replace(vbCr, ""))
        ' The search for 平调 finds nothing until 刷新 reloads the transfers, after which it finds
        ' one.
        Assert.Equal(0, Foxtable.Tables("人事调动_人事调动Table1").Count)
        Shell("click ERP界面.人事调动刷新")
        Assert.Equal(1, Foxtable.Tables("人事调动_人事调动Table1").Count)
    End Sub

    <Fact>
    Public Sub LeavingClosesOpenContracts()
        ' GH2 is first marked as having a contract.
        Dim out = Staff("sql UPDATE 人事档案 SET 合 = 1 WHERE 工号 = 'GH2'")
        out = Harness.Again("管理员", "dblclick 人事档案_人事档案Table1 2 离", "click 离退录入.业务处理",
            "edit 离退记录 1 离退日期 2026-03-15", "click 离退录入.业务处理",
            "sql SELECT 职位状态, 离职时间, 开启考勤 FROM 人事档案 WHERE 工号 = 'GH2'",
            "sql SELECT date(劳动合同_结束时间) = date('now','localtime'), 劳动合同_到期 FROM 劳动合同",
            "dblclick 人事档案_人事档案Table1 2 离", "node ERP界面.离退记录TreeView2 离职人员\往年离职 double")
        Assert.Contains("MESSAGE: 请填入【离退日期】", out)
        ' Leaving sets 职位状态 to 离职, stores 离职时间 and turns 开启考勤 off.
        Assert.Contains("离职 | 2026-03-15 | False", out)
        ' The open contract's end date moves to today, and its 到期 flag becomes True.
        Assert.Contains("1 | True", out)
        ' Reopening the leave form refuses a second leave, and the 往年离职 node then lists nobody.
        Assert.Contains("MESSAGE: 该员工已离职!", out)
        Assert.Equal(0, Foxtable.Tables("离退记录_离退记录Table1").Count)
    End Sub
End Class
