' Event handlers for one Foxtable form, each finding its table by name. Double-clicking a
' first-level tree node either reloads every retirement record or filters them by the year of the
' server's clock. Buttons step the performance table's current row up or down, delete it after a
' confirmation, or open the advanced filter on it. Another button limits a second table to level
' 'H' rows.
Option Compare Text
Imports System.Data.OleDb
Imports Foxtable
Imports Foxtable.Font
Imports System.Net.Mail

Partial Public Module UserCode
#Region " Foxtable 自动生成,请不要修改 TreeView控件2(ID:581763360)的NodeMouseDoubleClick 事件"
	Public Sub NodeMouseDoubleClick_751603e0(ByVal e As Foxtable.TreeViewEventArgs)
	    Dim StrArr As String() = e.Node.FullPath.Split(New Char() {"\"c})
	    ' Only first-level nodes react; double-clicking a root or deeper node does nothing.
	    Select Case e.Node.Level
	        Case 1
	            If e.Node.Text = "全部" Then
	                ' An empty load filter followed by a reload brings back all records instead of
	                ' a subset.
	                Tables("离退记录_离退记录Table1").DataTable.LoadFilter() = ""
	                Tables("离退记录_离退记录Table1").DataTable.Load(True)
	            ElseIf e.Node.Text = "今年离职" Then
	                ' The server year sets the range, so the client's clock plays no part.
	                Dim StartTime As Date = New Date(Year(Execute("服务器时间")), 1, 1)
	                ' DaysInMonth for December is always 31, so in year Y the range runs from
	                ' Y-01-01 to Y-12-31, both ends inclusive.
	                Dim EndTime As Date = New Date(Year(Execute("服务器时间")), 12, DateTime.DaysInMonth(Year(Execute("服务器时间")), 12))
	                Tables("离退记录_离退记录Table1").Filter = "[离退日期] >= #" & StartTime & "# And [离退日期] <= #" & EndTime & "#"
	            ElseIf e.Node.Text = "往年离职" Then
	                Dim StartTime As Date = New Date(Year(Execute("服务器时间")), 1, 1)
	                ' Any date before January 1 of the server's current year counts as an earlier
	                ' year.
	                Tables("离退记录_离退记录Table1").Filter = "[离退日期] < #" & StartTime & "#"
	            End If
	    End Select
	End Sub
#End Region

#Region " Foxtable 自动生成,请不要修改 Button控件2(ID:581763880)的Click 事件"
	Public Sub Click_75a79ae1(ByVal e As Foxtable.ControlEventArgs)
	    Dim mytable As Table = Tables("绩效录入与审查_绩效录入与审查table1")
	    
	    ' Moving is blocked while the current row has added or edited values, so those values must
	    ' be saved or undone first. With no current row there is nothing to move from.
	    If mytable.Current Is Nothing Then Exit Sub
	    If mytable.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
	        
	        ' Positions start at zero, so with 5 rows the last is 4 (Count - 1), and a further
	        ' step down stops there.
	        If mytable.Position >= mytable.Rows.Count - 1 Then
	            MessageBox.Show("已经移动到最底部! ")
	        Else
	            mytable.Position = mytable.Position + 1
	        End If
	    Else
	        MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
	    End If
	End Sub
#End Region

#Region " Foxtable 自动生成,请不要修改 Button控件4(ID:582663192)的Click 事件"
	Public Sub Click_78e1d417(ByVal e As Foxtable.ControlEventArgs)
	    ' This replaces any earlier filter on the table, so only 'H' rows stay visible.
	    Tables("A卡录入与审查_A卡录入与审查table2").Filter = "[意向级别] = 'H'"
	End Sub
#End Region

#Region " Foxtable 自动生成,请不要修改 Button控件3(ID:581773776)的Click 事件"
	Public Sub Click_7a63e921(ByVal e As Foxtable.ControlEventArgs)
	    Dim mytable As Table = Tables("绩效录入与审查_绩效录入与审查table1")
	
	    ' Like the down button, this only moves off a row with no added or edited values.
	    If mytable.Current.DataRow.RowState = Foxtable.DataRowState.Unchanged Then
	        
	        ' Position 0 is the first row; the message also shows the current position.
	        If mytable.Position <=0  Then
	            MessageBox.Show("已经移动到最顶部! " & mytable.Position)
	        Else
	            mytable.Position = mytable.Position - 1
	        End If
	    Else
	        MessageBox.Show("该记录已经被修改,若想保存结果请先<保存修改>,否则请<撤销修改>! ")
	    End If
	End Sub
#End Region

#Region " Foxtable 自动生成,请不要修改 Button控件16(ID:581777784)的Click 事件"
	Public Sub Click_7a674050(ByVal e As Foxtable.ControlEventArgs)
		Dim MyResult As DialogResult = MessageBox.Show("确认是否真的要删除?", "提示", MessageBoxButtons.yesno, MessageBoxIcon.question)
		' The row is deleted only if the user answers Yes and there is a current row.
		If MyResult = DialogResult.Yes AndAlso Tables("绩效录入与审查_绩效录入与审查table1").Current IsNot Nothing then
			Tables("绩效录入与审查_绩效录入与审查table1").Current.Delete()
		End If
	End Sub
#End Region

#Region " Foxtable 自动生成,请不要修改 Button控件8(ID:583482253)的Click 事件"
	Public Sub Click_8185434f(ByVal e As Foxtable.ControlEventArgs)
	' The table gets focus first, but only if it has rows and doesn't already have focus.
	if Not Tables("绩效录入与审查_绩效录入与审查table1").Focused And Tables("绩效录入与审查_绩效录入与审查table1").Count() <> 0 Then
	    Tables("绩效录入与审查_绩效录入与审查table1").Focus
	End If
	Syscmd.Filter.Advanced()
	End Sub
#End Region

#Region " Foxtable 自动生成,请不要修改 Button控件8(ID:583482253)的MouseEnter 事件"
	Public Sub MouseEnter_8185434f(ByVal e As Foxtable.ControlEventArgs)
	' The tooltip is set each time the pointer enters the button.
	e.Sender.ToolTip = "高级筛选"
	End Sub
#End Region

End Module
