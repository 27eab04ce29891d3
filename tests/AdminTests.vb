Imports Xunit

' Users, rights, saved views, the advanced filter and data sync (part 009's admin forms).
Public Class AdminTests
    ''' <summary>
    ''' Two sign-ins share one database here. Harness.Run builds a fresh project and Harness.Again
    ''' reuses it, so the second script sees the rows the first one left.
    ''' </summary>
    <Fact>
    Public Sub UsersAreAddedChangedAndDeleted()
        ' 增加用户.Button1 is clicked once before any field is set, which gives the message checked
        ' below. 用户管理.Button3 is clicked again later and read with "get" at once, to show how the
        ' add form's fields look on its second opening.
        Dim out = Harness.Run("管理员", "open 用户管理", "click 用户管理.Button3", "click 增加用户.Button1",
            "set 增加用户.UserName 张三", "set 增加用户.UserGroup 销售顾问", "set 增加用户.PassWord 123", "click 增加用户.Button1",
            "sql SELECT 姓名, 系统密码 FROM 人事档案 WHERE 姓名 = '张三'", "click 用户管理.Button3", "get 增加用户.UserName",
            "set 增加用户.UserName 李四", "set 增加用户.UserGroup 销售顾问", "click 增加用户.Button1",
            "close 用户管理", "open 用户管理", "set 用户管理.ListBox1 张三", "click 用户管理.Button4", "set 更改用户.UserName 张三丰", "set 更改用户.UserGroup 服务顾问", "set 更改用户.PassWord 456", "click 更改用户.Button2",
            "get 用户管理.ListBox1", "sql SELECT 姓名, 岗位, 系统密码 FROM 人事档案 WHERE 姓名 LIKE '张%' OR 姓名 = '李四'")
        Assert.Contains("MESSAGE: 请输入用户名和用户分组!", out)
        ' After 张三 is changed to 张三丰 through 更改用户, the list holds the admin, 张三丰 and 李四, and the
        ' renamed entry stays selected.
        Assert.Contains("用户管理.ListBox1 = 管理员, 张三丰, 李四 ; selected=张三丰", out)
        ' 李四 was added with no password, so its 系统密码 cell prints empty and the line ends right
        ' after the separator. Carriage returns are stripped so the check holds for either line
        ' ending.
        Assert.Contains("李四 | 销售顾问 | " & vbLf, out.Replace(vbCr, ""))
        ' Nothing follows "=" before the separator, so the user name field was blank when the add
        ' form opened the second time.
        Assert.Contains("增加用户.UserName =  |", out)
        ' This is the first query, run before the rename, with the password 123 entered for 张三.
        Assert.Contains("张三 | 123", out)
        Assert.Contains("张三丰 | 服务顾问 | 456", out)
        ' Deleting 张三丰 with Button5 in a new sign-in leaves the count asserted below.
        out = Harness.Again("管理员", "open 用户管理", "set 用户管理.ListBox1 张三丰", "click 用户管理.Button5", "sql SELECT count(*) FROM 人事档案")
        Assert.Contains("count(*)" & vbLf & "2", out.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub TickingRightsGrantsAndRevokesThem()
        ' This only creates the sales user 张三 with no password, and its output is not checked.
        Harness.Run("管理员", "open 用户管理", "click 用户管理.Button3", "set 增加用户.UserName 张三", "set 增加用户.UserGroup 销售顾问", "click 增加用户.Button1")
        ' Each "node" action takes a tree node by its backslash path. The script selects 张三, ticks
        ' the whole A卡管理 branch, unticks A卡审核 and saves. It then unticks 数据合并, selects 张三 again
        ' and saves a second time.
        Dim out = Harness.Again("管理员", "node ERP界面.授权TreeView1 销售顾问\张三 click",
            "node ERP界面.授权TreeView2 销售管理\A卡管理 check", "node ERP界面.授权TreeView2 销售管理\A卡管理\A卡审核 uncheck",
            "click ERP界面.授权保存", "node ERP界面.授权TreeView2 销售管理\A卡管理\数据合并 uncheck",
            "node ERP界面.授权TreeView1 销售顾问\张三 click", "click ERP界面.授权保存", "sql SELECT 流程 FROM 授权 WHERE 用户 LIKE '%张三%'",
            "node ERP界面.授权TreeView1 系统管理员\管理员 click", "get ERP界面.授权TreeView2")
        ' The echoed "> node" command follows the query rows, so 张三's rights are exactly A卡录入 and
        ' 业务员更名 after the second save.
        Assert.Contains("流程" & vbLf & "A卡录入" & vbLf & "业务员更名" & vbLf & "> node", out.Replace(vbCr, ""))
        ' Selecting the admin reloads TreeView2 with the admin's own rights, and this node shows
        ' as ticked ([x]).
        Assert.Contains("综合管理\人事档案\人事档案录入[x]", out)
        ' Every node path in the script resolved.
        Assert.DoesNotContain("NO NODE", out)
        ' A separate sign-in as 张三 leaves only 销售管理 visible, and the other two tabs are reported
        ' as hidden.
        Assert.Contains("ERP界面TabControl1 = 综合管理(hidden), 销售管理, ERP项目管理(hidden)", Harness.Again("张三", "get ERP界面.ERP界面TabControl1"))
    End Sub

    <Fact>
    Public Sub GroupEditorAddsTheFirstFreeRight()
        ' This puts every 销售管理 right into group 销售, with 权限 equal to 流程, so the group tree has a
        ' 销售 branch before the editor opens.
        Harness.Run("管理员", "sql UPDATE 授权 SET 分组 = '销售', 权限 = 流程 WHERE 导航分组 = '销售管理'")
        ' Each "answer" queues the reply to the next prompt: 权限甲 for 添加权限, and Cancel for 添加分组.
        ' After that, 数据合并 is deleted and the change saved.
        Dim out = Harness.Again("管理员", "click ERP界面.授权保存", "open 权限管理", "node 权限管理.TreeView2 销售\A卡录入 click", "answer OK 权限甲",
            "click 权限管理.添加权限", "get 权限管理.TreeView2", "click ERP界面.授权保存", "answer Cancel", "click 权限管理.添加分组",
            "node 权限管理.TreeView1 销售\数据合并 click", "click 权限管理.删除", "click ERP界面.授权保存", "sql SELECT 分组, 权限 FROM 授权 WHERE 分组 <> ''")
        Assert.Contains("销售\权限甲", out)
        ' The stored rows include 权限1 under 销售 and a group 分组1 with an empty right.
        Assert.Contains("销售 | 权限1", out)
        Assert.Contains("分组1 | " & vbLf, out.Replace(vbCr, ""))
        ' The right deleted through 权限管理.删除 no longer has a row.
        Assert.DoesNotContain("销售 | 数据合并", out)
        Assert.DoesNotContain("DISABLED", out)
    End Sub

    <Fact>
    Public Sub ColumnViewsAreSavedAppliedRenamedAndDeleted()
        ' This saves view 全部 with all columns, hides 性别 from the header menu, saves 无性别, and then
        ' picks 全部 from the view list.
        Dim out = Harness.Run("管理员", "click ERP界面.人事档案视图", "pick 保存视图", "set 保存表视图.combobox1 全部",
            "click 保存表视图.Button1", "menu 人事档案_人事档案Table1 head 性别", "pick 隐藏",
            "click ERP界面.人事档案视图", "pick 保存视图", "set 保存表视图.combobox1 无性别", "click 保存表视图.Button1",
            "set ERP界面.人事档案视图列表 全部")
        ' Choosing 全部 shows 性别 again, even though it was hidden when that view was picked.
        Assert.True(Foxtable.Tables("人事档案_人事档案Table1").Cols("性别").Visible)
        out = Harness.Again("管理员", "set ERP界面.人事档案视图列表 无性别", "open 表视图管理", "get 表视图管理.ListBox1")
        Assert.Contains("表视图管理.ListBox1 = 全部, 无性别 ;", out)
        ' 无性别 was picked in the new sign-in, so 性别 is hidden once more.
        Assert.False(Foxtable.Tables("人事档案_人事档案Table1").Cols("性别").Visible)
        ' The answer 全部列 renames 全部 through Button3. "Yes" confirms Button1 on 无性别, and Button4
        ' comes last.
        out = Harness.Again("管理员", "go 人事档案_人事档案Table1 1", "click ERP界面.人事档案视图", "pick 视图管理",
            "set 表视图管理.ListBox1 全部", "answer OK 全部列", "click 表视图管理.Button3",
            "set 表视图管理.ListBox1 无性别", "answer Yes", "click 表视图管理.Button1", "click 表视图管理.Button4",
            "sql SELECT 视图名 FROM 视图")
        ' The first row of 视图 is now the renamed view.
        Assert.Contains("视图名" & vbLf & "全部列" & vbLf, out.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub FilterConditionsAreAppliedSavedAndLoaded()
        ' This adds 张三 in 销售部 and 张四 in 综合部.
        Harness.Run("管理员", "sql INSERT INTO 人事档案 (工号, 姓名, 部门) VALUES ('GH2', '张三', '销售部'), ('GH3', '张四', '综合部')")
        ' Row 3 gets no logic and row 1 no comparison. The condition set is saved as preset 张姓销售,
        ' then cleared.
        Dim out = Harness.Again("管理员", "click ERP界面.人事档案高级筛选",
            "edit 高级筛选_Table1 1 查询项目 姓名", "edit 高级筛选_Table1 1 比较 Like", "edit 高级筛选_Table1 1 查询内容 张",
            "edit 高级筛选_Table1 2 逻辑 Or", "edit 高级筛选_Table1 2 查询项目 部门", "edit 高级筛选_Table1 2 查询内容 销售部",
            "edit 高级筛选_Table1 3 查询项目 姓名", "edit 高级筛选_Table1 3 查询内容 张四", "click 高级筛选.筛选",
            "answer OK 张姓销售", "click 高级筛选.保存设置", "click 高级筛选.清空")
        ' The conditions join in row order with no spaces around the logic word. The Like value is
        ' wrapped in %, and the missing comparison becomes "=".
        Assert.Equal("[姓名] Like '%张%'Or[部门] = '销售部'And[姓名] = '张四'", Foxtable.Tables("人事档案_人事档案Table1").Filter)
        Assert.Equal("GH2", Foxtable.Tables("人事档案_人事档案Table1").Rows(0)("工号"))
        ' 清空 leaves one row in the condition table.
        Assert.Equal(1, Foxtable.Tables("高级筛选_Table1").Count)
        ' Double-clicking preset 张姓销售 loads its rows back, and 取消筛选 then drops the filter.
        out = Harness.Again("管理员", "go 人事档案_人事档案Table1 3", "click ERP界面.人事档案高级筛选", "node 高级筛选.TreeView1 张姓销售 double",
            "click 高级筛选.取消筛选", "show 高级筛选_Table1")
        ' Row 1 keeps an empty logic cell, while row 3 comes back as And and "=".
        Assert.Contains("1:  | 姓名 | Like | 张" & vbLf & "2: Or | 部门 | = | 销售部" & vbLf & "3: And | 姓名 | = | 张四", out.Replace(vbCr, ""))
        Assert.Equal("", Foxtable.Tables("人事档案_人事档案Table1").Filter)
        ' Shell.Act runs one action in the live session without a new sign-in, so the loaded
        ' conditions are edited in place.
        Foxtable.Shell.Act("edit 高级筛选_Table1 1 查询内容 四")
        Foxtable.Shell.Act("click 高级筛选.筛选")
        ' Only the first condition's value changes, and the rest of the filter is rebuilt the same
        ' way.
        Assert.Equal("[姓名] Like '%四%'Or[部门] = '销售部'And[姓名] = '张四'", Foxtable.Tables("人事档案_人事档案Table1").Filter)
    End Sub

    <Fact>
    Public Sub SavedFilterPresetsAreRenamedAndDeleted()
        ' This stores two presets, 甲 and 乙, for 工号 GH1 on the staff table.
        Harness.Run("管理员", "sql INSERT INTO 保存设置 (保存设置, 查询项目, 工号, 表名) VALUES ('甲', '姓名', 'GH1', '人事档案_人事档案Table1'), ('乙', '部门', 'GH1', '人事档案_人事档案Table1')")
        ' 丙 answers the rename prompt for the selected 甲, and "Yes" confirms deleting 乙.
        Dim out = Harness.Again("管理员", "click ERP界面.人事档案高级筛选", "click ERP界面.设置", "get 设置管理.ListBox1",
            "answer OK 丙", "click 设置管理.重命名", "set 设置管理.ListBox1 乙", "answer Yes", "click 设置管理.删除",
            "get 高级筛选.TreeView1", "sql SELECT 保存设置 FROM 保存设置")
        Assert.Contains("设置管理.ListBox1 = 甲, 乙 ; selected=甲", out)
        ' The preset tree on 高级筛选 already shows the new name.
        Assert.Contains("高级筛选.TreeView1 = 丙 |", out)
        Assert.Contains("保存设置" & vbLf & "丙" & vbLf, out.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub BranchLeadsAreSyncedAndConflictsListed()
        ' There is no 西区.db yet at this point, so 同步 reports that the source can't be reached.
        Dim out = Harness.Run("管理员", "open 数据同步", "click 数据同步.同步")
        Assert.Contains("MESSAGE: 数据源无法连通!", out)
        Harness.Again("管理员",
            "sql INSERT INTO 销售意向客户进度管制 (编号, 客户名称, 联系号码, 区域区分) VALUES ('XQ1', '张三', '111', '西区'), ('XQ2', '李四', '222', '西区')",
            "sql INSERT INTO 意向客户历史回访情况 (编号, 最后一次回访情况) VALUES ('XQ2', '电话')")
        ' The copy taken here holds XQ1, XQ2 (both 西区) and XQ2's visit, and it serves as the 西区.db
        ' source.
        IO.File.Copy(Foxtable.ProjectPath & "扬州华泰ERP信息管理系统数据库.mdb", Foxtable.ProjectPath & "西区.db")
        ' Locally, XQ2 and all visits are removed and XQ1 is relabelled 本区 before 同步 runs with
        ' "Yes" answered.
        out = Harness.Again("管理员", "sql DELETE FROM 销售意向客户进度管制 WHERE 编号 = 'XQ2'", "sql UPDATE 销售意向客户进度管制 SET 区域区分 = '本区'",
            "sql DELETE FROM 意向客户历史回访情况", "open 数据同步", "answer Yes", "click 数据同步.同步",
            "get 数据同步.数据同步label1", "sql SELECT 编号, 区域区分 FROM 销售意向客户进度管制", "sql SELECT 编号 FROM 意向客户历史回访情况")
        ' One row is reported unmerged, and the label below shows the same count.
        Assert.Contains("MESSAGE: 共有1条冲突数据 未被合并!", out)
        Assert.Contains("数据同步label1 = 1条", out)
        ' XQ2, missing locally, comes back with region 西区 and its visit row.
        Assert.Contains("XQ2 | 西区", out)
        Assert.Contains("编号" & vbLf & "XQ2", out.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub StaffAndRightsAreCopiedFromTheOtherSite()
        ' Every 授权 row is given user 东区员工 before the database is copied as 东区.db.
        Harness.Run("管理员", "sql INSERT INTO 人事档案 (工号, 姓名) VALUES ('GH7', '东区员工')", "sql UPDATE 授权 SET 用户 = '东区员工'")
        IO.File.Copy(Foxtable.ProjectPath & "扬州华泰ERP信息管理系统数据库.mdb", Foxtable.ProjectPath & "东区.db")
        ' With 东区.db in place, 数据同步(西).同步 runs after GH7 has been deleted locally.
        Dim out = Harness.Again("管理员", "sql DELETE FROM 人事档案 WHERE 工号 = 'GH7'", "open 数据同步(西)", "click 数据同步(西).同步",
            "sql SELECT 姓名 FROM 人事档案", "sql SELECT DISTINCT 用户 FROM 授权")
        Assert.Contains("MESSAGE: 同步成功,请重启系统以便生效", out)
        Assert.Contains("管理员" & vbLf & "东区员工" & vbLf, out.Replace(vbCr, ""))
        Assert.Contains("用户" & vbLf & "东区员工" & vbLf, out.Replace(vbCr, ""))
    End Sub
End Class
