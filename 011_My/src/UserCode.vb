' For the 最后一次回访情况 and 备注 columns, a cell button click stores the column title in xxnrbt and the
' cell's text in xxnr, then opens the 详细内容readonly form, which reads these shared variables.
Option Compare Text
Imports Foxtable

Public Module UserCode


Public Sub CellButtonClick(ByVal e As Foxtable.RowColEventArgs)
    Select Case e.Col.Name
        Case "最后一次回访情况"
            '最后一次回访情况
            GlobalProperties.Vars.Var("xxnrbt") = "最后一次回访情况"
            ' The value comes from the current row of A卡录入_table1, not from the row in e.
            GlobalProperties.Vars.Var("xxnr") = GlobalProperties.Tables("A卡录入_table1").Current("最后一次回访情况")
            GlobalProperties.Forms("详细内容readonly").Open
            ' Cancelling stops the default button handling; clicks in other columns are not
            ' cancelled.
            e.Cancel = True
        Case "备注"
            GlobalProperties.Vars.Var("xxnrbt") = "备注"
            GlobalProperties.Vars.Var("xxnr") = GlobalProperties.Tables("A卡录入_table1").Current("备注")
            GlobalProperties.Forms("详细内容readonly").Open
            e.Cancel = True
    End Select

End Sub
End Module
