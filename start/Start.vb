' The short start: loads Project.xml, signs the user in (--user NAME), connects the data source,
' opens the main window and runs the text shell on standard input.
Module Start
    Sub Main(args As String())
        Dim user = "", project = "Project.xml"
        For i = 0 To args.Length - 2
            If args(i) = "--user" Then user = args(i + 1)
            If args(i) = "--project" Then project = args(i + 1)
        Next
        Foxtable.Host.Start(project, user)
        Foxtable.Shell.Run(Console.In)
    End Sub
End Module
