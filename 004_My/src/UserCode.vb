' When the active form is named FilterEditorForm, Timer_计划1 replaces the English captions of its
' filter editor's label, buttons, both operator combo boxes, toolbar buttons and text-filter menu
' with Chinese text. The label check lets repeated timer ticks skip a form already translated.
' BeforeConnectOuterDataSource builds an Access (Jet OLEDB) connection string for one named outer
' data source from the project path.
Option Compare Text
Imports Foxtable
Imports System.Windows.Forms
Public Module UserCode
	Public Sub BeforeConnectOuterDataSource(ByVal e As BeforeConnectOuterDataSourceEventArgs)
	   ' Only the source with this exact name gets a connection string. Option Compare Text makes
	   ' the match case-insensitive.
	   If e.Name = "华泰内控系统-ERP" Then
	     ' The database file name is appended straight to e.ProjectPath with no separator added.
	     e.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" & "Data Source=" & e.ProjectPath & "扬州华泰ERP信息管理系统数据库.mdb;" & "Persist Security Info=False"
	   End If
	End Sub

	Public Sub Timer_计划1()
	    ' A missing control, or a combo with fewer items than the array, skips just that
	    ' statement, so a form can end up partly translated.
	    On Error Resume Next
	    Dim frm As Form = Form.ActiveForm
	    If frm Is Nothing Then Return
	    If frm.Name = "FilterEditorForm" Then
	        Dim ctrl As Control
	        ctrl = frm.Controls("ColumnFilterEditor").Controls("_conditionFilterEditor")
	        ' A label that already shows the Chinese text means this form was done on an earlier
	        ' tick, so the routine stops without redoing it.
	        If ctrl.Controls("_label").Text = "按以下条件显示行" Then Exit Sub
	        ctrl.Controls("_label").Text = "按以下条件显示行"
	        ctrl.Controls("_btnOr").Text = "或"
	        ctrl.Controls("_btnAnd").Text = "与"

	        Dim cmb As ComboBox
	        Dim englishOperators(), chineseOperators() As String
	        englishOperators = New String() {"(Not Set)", "Equals", "Does Not Equals", "Is Greater than", "Is Less than", _
	                            "Is Greater than or Equal to", "Is Less than or Equal to", "Contains", "Does Not Contain", _
	                            "Begins with", "Ends with"}
	        chineseOperators = New String() {"(不设置)", "等于", "不等于", "大于", "小于", "大于等于", "小于等于", "包含", "不包含", "开始于", "结束于"}
	        Dim Num, Num1 As Integer
	        cmb = ctrl.Controls("_cmbOp1")
	        For Num = 0 To UBound(chineseOperators)
	            ' Items are replaced by position, so the order of chineseOperators must match the combo's
	            ' existing operator order. Any extra entries are skipped by the error handler.
	            cmb.Items(Num) = chineseOperators(Num)
	        Next
	        ' The second operator combo gets the same positional replacement as the first.
	        cmb = ctrl.Controls("_cmbOp2")
	        For Num1 = 0 To UBound(chineseOperators)
	            cmb.Items(Num1) = chineseOperators(Num1)
	        Next
	        ctrl = Nothing


	        Dim btn As ToolStripSplitButton
	        Dim tlbar As ToolStrip
	        tlbar = frm.Controls("_toolStrip")
	        With tlbar
	            .Items("_btnCancel").Text = "取消"
	            .Items("_btnClearFilter").Text = "清除"
	            .Items("_btnApplyFilter").Text = "筛选"
	            .Items("_btnTextFilter").Text = "文本筛选"
	            .Items("_btnDateTimeFilter").Text = "日期/时间筛选"
	            .Items("_btnNumericFilter").Text = "数值筛选"
	            .Items("_btnValueFilter").Text = "值筛选"
	            ' Only the text-filter button's drop-down items are renamed. The date/time,
	            ' numeric and value filter menus keep their captions.
	            btn = .Items("_btnTextFilter")
	            With btn.DropDownItems
	                .Item("_mnuEquals").Text = "等于"
	                .Item("_mnuDoesNotEqual").Text = "不等于"
	                .Item("_mnuBeginsWith").Text = "开始于"
	                .Item("_mnuEndsWith").Text = "结束于"
	                .Item("_mnuContains").Text = "包含"
	                .Item("_mnuDoesNotContain").Text = "不包含"
	                .Item("_mnuGreaterThan").Text = "大于"
	                .Item("_mnuGreaterThanOrEqualTo").Text = "大于等于"
	                .Item("_mnuLessThan").Text = "小于"
	                .Item("_mnuLessThanOrEqualTo").Text = "小于等于"
	                .Item("_mnuBetween").Text = "介于"
	            End With
	        End With
	    End If
	End Sub
End Module
