' Runs the program as its users do: a fresh copy of the project (Project.xml, a new database from
' data/schema.sql), the user signed in, then the shell's actions; returns what was printed.
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Harness
    Private dir As String

    Public Function Run(user As String, ParamArray actions As String()) As String
        dir = IO.Path.Combine(IO.Path.GetTempPath(), "erp-test-" & Guid.NewGuid().ToString("N"))
        Dim source = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "project")
        For Each f In IO.Directory.GetFiles(source, "*", IO.SearchOption.AllDirectories)
            Dim target = IO.Path.Combine(dir, f.Substring(source.Length + 1))
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
            IO.File.Copy(f, target)
        Next
        Return Again(user, actions)
    End Function

    ' A workbook of one sheet "Sheet 1" holding the rows, as a user's clock-in export.
    Public Function Workbook(ParamArray rows As String()()) As String
        Dim file = IO.Path.GetTempFileName() & ".xls"
        Dim book As New NPOI.HSSF.UserModel.HSSFWorkbook()
        Dim sheet = book.CreateSheet("Sheet 1")
        For i = 0 To rows.Length - 1
            Dim r = sheet.CreateRow(i)
            For j = 0 To rows(i).Length - 1
                r.CreateCell(j).SetCellValue(rows(i)(j))
            Next
        Next
        Using s = IO.File.Create(file)
            book.Write(s)
        End Using
        Return file
    End Function

    ' Starts the program again on the same project and database, as another sign-in.
    Public Function Again(user As String, ParamArray actions As String()) As String
        Dim out As New Text.StringBuilder()
        Foxtable.Host.Output = Sub(s) out.AppendLine(s)
        Foxtable.Host.Start(IO.Path.Combine(dir, "Project.xml"), user)
        Foxtable.Shell.Run(New IO.StringReader(String.Join(vbLf, actions)))
        Return out.ToString()
    End Function
End Module
