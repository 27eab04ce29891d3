' Event handlers for the attendance grid 考勤管理_考勤管理Table1. On edit, non-summary columns get a fixed
' mark dropdown, and typing is blocked in every column. When a day column changes, the summary
' counts are updated by counting the new mark and uncounting the old one. New rows take their year
' and month from the 服务器时间 function. The view handlers block column resizing, style columns whose
' captions hold 六 or 日, and choose the right-click menu.
Option Compare Text

Public Module UserCode

#Region "表格级事件"

    Public Sub PrepareEdit(ByVal e As Foxtable.RowColEventArgs)
        ' Wrapping the name in bars forces an exact match, so a day column such as 五 gets the
        ' dropdown and 出勤 does not.
        If Not "|工号|年份|月份|人员|部门|出勤|事假1|迟到1|迟到2|迟到3|迟到4|迟到5|早退|出勤率|".Contains("|"+e.Col.Name+"|") Then
            Foxtable.GlobalProperties.Tables("考勤管理_考勤管理Table1").Cols(e.Col.Name).ComboList = "事|旷|迟|早|公|补|调"
        End If        
        For Each DataCol As Foxtable.DataCol In Foxtable.GlobalProperties.DataTables("考勤管理_考勤管理Table1").DataCols
           Foxtable.GlobalProperties.Tables("考勤管理_考勤管理Table1").Cols(DataCol.Name).AllowDirectType =False    
        Next
    End Sub
    Public Sub DataColChanging(ByVal e As Foxtable.DataColEventArgs)
        If "|一|二|三|四|五|六|七|八|九|十|十一|十二|十三|十四|十五|十六|十七|十八|十九|二十|二十一|二十二|二十三|二十四|二十五|二十六|二十七|二十八|二十九|三十|三十一|".Contains("|"+e.DataCol.Name+"|") Then '日期列
            ' Changing a cell from √ to 事 adds 1 to 事假1 and takes 1 from 出勤.
            If e.NewValue=  "√" Then
                e.DataRow("出勤")+=1
            ElseIf e.NewValue=  "早" Then
                e.DataRow("早退")+=1
            ElseIf e.NewValue =  "事" Or e.NewValue =   "病" Then
                e.DataRow("事假1")+=1
            End If
            If e.OldValue=  "√" then
                e.DataRow("出勤")-=1
            ElseIf e.OldValue=  "早" then
                e.DataRow("早退")-=1
            ElseIf e.OldValue =  "事" Or e.OldValue =   "病" then
                e.DataRow("事假1")-=1
            End If
        End If
        If "|出勤|早退|迟到1|迟到2|迟到3|迟到4|迟到5|事假1|出勤率|".Contains("|"+e.DataCol.Name+"|") Then 
            ' A summary column given 0 is stored as empty instead.
            If e.NewValue=0 Then
                e.NewValue = Nothing               
            End If
        End If
    End Sub
    Public Sub DataRowAdded(ByVal e As Foxtable.DataRowEventArgs)
        e.DataRow("年份") = Foxtable.GlobalProperties.Functions.Execute("服务器时间").year
        e.DataRow("月份") = Foxtable.GlobalProperties.Functions.Execute("服务器时间").month
    End Sub
#End Region

#Region "视图事件"
    Public Sub BeforeResizeColumn(ByVal e As Foxtable.RowColPositionEventArgs)
        e.Cancel=true
    End Sub
    Public Sub DrawCell(ByVal e As Foxtable.DrawCellEventArgs)
        If e.Col.Caption.Contains("六") Or e.Col.Caption.Contains("日") Then
          e.Style="ab"
        End if
    End Sub
    Public Sub BeforeShowContextMenu(ByVal e As Foxtable.BeforeShowContextMenuEventArgs)
      ' Clicks on a cell and on empty space get the same menu; other hit types keep the default.
      If e.HitType=Foxtable.HitTypeEnum.Cell Then
        e.ContextMenu = Foxtable.GlobalProperties.ContextMenus("考勤右键功能") 
      ElseIf e.HitType=Foxtable.HitTypeEnum.None Then
        e.ContextMenu = Foxtable.GlobalProperties.ContextMenus("考勤右键功能")
      End If
    End Sub
#End Region

#Region "表单事件"

#End Region

End Module
