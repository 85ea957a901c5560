' The start: does the host's part and no more. It makes a fresh SQLite host database, the
' package and the format definition, attaches the handler, loads the EDD folder given on the
' command line and prints every error of every data row.
Module Program
    Function Main(args() As String) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: Example.exe EDD-FOLDER")
            Return 2
        End If
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        Dim database As String = Path.Combine(Path.GetTempPath(), "epar4-" & Guid.NewGuid().ToString() & ".db")
        Dim connection As New Connection("Mono.Data.Sqlite", "Data Source=" & database, 1)
        connection.ExecuteScalar(File.ReadAllText(Path.Combine(here, "host.sql")) & File.ReadAllText(Path.Combine(here, "rows.sql")))
        Dim format As New EddFormatDefinition(Path.Combine(here, "EPAR4.xsd"), New EddPackage(Path.Combine(here, "package.xsd"), connection))
        Dim handler As New EPAR4Handler()
        format.Attach(handler)
        format.LoadEdd(args(0))

        Dim errors As New EddError()
        For Each table As DataTable In format.Tables
            For Each row As DataRow In table.Rows
                If format.IsCommentRow(row) Then Continue For
                Dim place As String = String.Format("{0} row {1}", table.TableName, table.Rows.IndexOf(row) + 1)
                errors.Parse(row.RowError)
                Print(handler, place, "(row)", errors)
                For Each column As DataColumn In row.GetColumnsInError()
                    errors.Parse(row.GetColumnError(column))
                    Print(handler, place, column.ColumnName, errors)
                Next
            Next
        Next
        File.Delete(database)
        Return 0
    End Function

    ' One line an error: the handler's message, or the error's name where it has none.
    Private Sub Print(handler As EPAR4Handler, place As String, column As String, errors As EddError)
        For Each code As EddErrors In errors.Codes
            Dim message As String = handler.ErrorMessage(code)
            Dim kind As String = If(handler.Err.GetStatus(code) = EddError.ErrorStatus.accepted, "warning", "error")
            Console.WriteLine("{0}, {1}: {2} {3}", place, column, kind, If(message = String.Empty, code.ToString(), message))
        Next
    End Sub
End Module
