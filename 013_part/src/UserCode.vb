' Reacts to each field change in a labor-contract row: it rejects a sign date later than the
' server time or later than the end date, sets the expiry flag from the end date, and recomputes
' the contract term in years when both dates are present. Clearing the region also clears the
' department, post, name and number, and the form's button3 is enabled unless a date check exits
' early.
Option Compare Text
Imports Foxtable.GlobalProperties

Public Module UserCode '用户代码模块名称不可改动。

    '将此方法声明为DataColChanged中的代码会在更改字段的值时发生。
    Public Sub DataColChanged(ByVal e As Foxtable.DataColEventArgs)        
        ' Both dates are read before the branch, so they hold the row's values after the change.
        ' One day is added to the end date because DateDiff "yyyy" counts calendar-year
        ' boundaries: a contract from January 1 to December 31 two years later then gives 3
        ' instead of 2.
        Dim StartDate As Date = e.DataRow("劳动合同_签订时间")
        Dim EndDate As Date = CDate(e.DataRow("劳动合同_结束时间")).Adddays(1)
        Select Case e.DataCol.Name
            Case "劳动合同_签订时间"
                If e.DataRow("劳动合同_签订时间") > Functions.Execute("服务器时间") Then
                    MessageBox.Show("合同【签订时间】不可大于【今天】,请检查合同【签订时间】!")
                    e.DataRow("劳动合同_签订时间") = Nothing
                    e.DataRow("劳动合同_到期") = False
                Elseif  e.DataRow.IsNull("劳动合同_签订时间") Then                    
                    e.DataRow("劳动合同_合同期") = Nothing
                    e.DataRow("劳动合同_到期") = False
                Elseif not e.DataRow.IsNull("劳动合同_签订时间") and not e.DataRow.IsNull("劳动合同_结束时间")
                    If e.DataRow("劳动合同_签订时间") > e.DataRow("劳动合同_结束时间") Then
                        MessageBox.Show("合同【签订时间】不可大于【结束时间】,请检查合同时间!")
                        e.DataRow("劳动合同_签订时间") = Nothing
                        e.DataRow("劳动合同_合同期") = Nothing
                        e.DataRow("劳动合同_到期") = False
                        ' Exit Sub skips the term calculation and also the button3 enabling at the
                        ' end.
                        Exit Sub
                    End If
                    e.DataRow("劳动合同_合同期") = DateDiff("yyyy",StartDate ,EndDate)'计算合同期
                End If
                
            Case "劳动合同_结束时间"
                If e.DataRow.IsNull("劳动合同_结束时间") Then                    
                    e.DataRow("劳动合同_合同期") = Nothing
                    e.DataRow("劳动合同_到期") = False
                Else
                    ' The expiry flag is True when the end date is on or before the server time.
                    If Functions.Execute("服务器时间")>=e.DataRow("劳动合同_结束时间") Then
                        e.DataRow("劳动合同_到期") = True
                    Else
                        e.DataRow("劳动合同_到期") = False
                    End If
                    If not e.DataRow.IsNull("劳动合同_签订时间") and not e.DataRow.IsNull("劳动合同_结束时间")
                        If e.DataRow("劳动合同_结束时间") < e.DataRow("劳动合同_签订时间") Then
                            MessageBox.Show("合同【结束时间】不可小于【签订时间】,请检查合同时间!")
                            e.DataRow("劳动合同_结束时间") = Nothing
                            e.DataRow("劳动合同_合同期") = Nothing
                            e.DataRow("劳动合同_到期") = False
                            Exit Sub
                        End If
                        e.DataRow("劳动合同_合同期") = DateDiff("yyyy",StartDate, EndDate) '计算合同期
                    End If
                End If
                
            Case "劳动合同_区域" 
                If e.DataRow.IsNull("劳动合同_区域") Then
                    e.DataRow("劳动合同_部门") = Nothing
                    e.DataRow("劳动合同_岗位") = Nothing
                    e.DataRow("劳动合同_姓名") = Nothing
                    e.DataRow("劳动合同_工号") = Nothing
                End If
        End Select
        Forms("劳动合同").Controls("button3").enabled = True
    End Sub
End Module
