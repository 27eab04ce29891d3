' Reacts to a changed column on a labor-contract row by checking the signing and end dates against
' each other and against the result of Execute("服务器时间"). From those dates it derives the contract
' term in years and the expired flag, and it blanks dependent columns when the region is emptied.
' Both dates are read once, before the column switch, so each branch computes the term from the
' row's values as they stand when the event fires.
Option Compare Text

Imports Foxtable
Imports Foxtable.GlobalProperties

Public Module UserCode

    Public Sub DataColChanged(ByVal e As DataColEventArgs)
        Dim StartDate As Date = CDate(e.DataRow("劳动合同_签订时间"))
        ' One day is added because DateDiff with "yyyy" counts calendar-year boundaries crossed,
        ' so a term that ends the day before a boundary still counts that boundary.
        Dim EndDate As Date = CDate(e.DataRow("劳动合同_结束时间")).Adddays(1)
        Select Case e.DataCol.Name
            Case "劳动合同_签订时间"
                ' A signing date later than the server value is rejected and cleared, and the row
                ' is marked not expired.
                If e.DataRow("劳动合同_签订时间") > Execute("服务器时间") Then
                    MessageBox.Show("合同【签订时间】不可大于【今天】,请检查合同【签订时间】!")
                    e.DataRow("劳动合同_签订时间") = Nothing
                    e.DataRow("劳动合同_到期") = False
                Else
                    If e.DataRow.IsNull("劳动合同_签订时间") Then
                        e.DataRow("劳动合同_合同期") = Nothing
                        e.DataRow("劳动合同_到期") = False
                        Exit Sub
                    Else
                        If e.DataRow.IsNull("劳动合同_签订时间") = False And e.DataRow.IsNull("劳动合同_结束时间") = False Then
                            If e.DataRow("劳动合同_签订时间") > e.DataRow("劳动合同_结束时间") Then
                                MessageBox.Show("合同【签订时间】不可大于【结束时间】,请检查合同时间!")
                                e.DataRow("劳动合同_签订时间") = Nothing
                                e.DataRow("劳动合同_合同期") = Nothing
                                e.DataRow("劳动合同_到期") = False
                                Exit Sub
                            Else
                                ' The term is stored only when both dates exist and signing is not
                                ' after the end.
                                e.DataRow("劳动合同_合同期") = DateDiff("yyyy", StartDate, EndDate)
                            End If
                        End If
                    End If
                End If

            Case "劳动合同_结束时间"
                If e.DataRow.IsNull("劳动合同_结束时间") Then
                    e.DataRow("劳动合同_合同期") = Nothing
                    e.DataRow("劳动合同_到期") = False
                    Exit Sub
                Else
                    ' The row is expired once the server value reaches the end date. This flag is
                    ' set before the order check, which may then reset it.
                    If Execute("服务器时间") >= e.DataRow("劳动合同_结束时间") Then
                        e.DataRow("劳动合同_到期") = True
                    Else
                        e.DataRow("劳动合同_到期") = False
                    End If
                    If e.DataRow.IsNull("劳动合同_签订时间") = False And e.DataRow.IsNull("劳动合同_结束时间") = False Then
                        If e.DataRow("劳动合同_结束时间") < e.DataRow("劳动合同_签订时间") Then
                            MessageBox.Show("合同【结束时间】不可小于【签订时间】,请检查合同时间!")
                            e.DataRow("劳动合同_结束时间") = Nothing
                            e.DataRow("劳动合同_合同期") = Nothing
                            e.DataRow("劳动合同_到期") = False
                            Exit Sub
                        Else
                            e.DataRow("劳动合同_合同期") = DateDiff("yyyy", StartDate, EndDate)
                        End If
                    End If
                End If
            Case "劳动合同_区域"
                ' Only an emptied region clears the four dependent columns; a new non-empty region
                ' leaves them as they are.
                If e.DataRow.IsNull("劳动合同_区域") = True Then
                    e.DataRow("劳动合同_部门") = Nothing
                    e.DataRow("劳动合同_岗位") = Nothing
                    e.DataRow("劳动合同_姓名") = Nothing
                    e.DataRow("劳动合同_工号") = Nothing
                End If

        End Select
    End Sub

End Module
