' Does the host's part for the tests: a fresh SQLite host database, its rows, then the package,
' the shipped format definition and the handler attached to it.
Friend Class Host
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Public ReadOnly Connection As Connection
    Public Format As EddFormatDefinition
    Public Handler As New EPAR4Handler()

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Connection = New Connection("Mono.Data.Sqlite", "Data Source=" & Path.Combine(Folder, "host.db"), 1)
        Connection.ExecuteScalar(File.ReadAllText(Path.Combine(Here, "host.sql")))
    End Sub

    Public Shared ReadOnly Property Here As String
        Get
            Return AppDomain.CurrentDomain.BaseDirectory
        End Get
    End Property

    Public Sub Insert(table As String, ParamArray values() As Object)
        Using command As IDbCommand = Connection.CreateCommand()
            Dim names As New List(Of String)
            For i As Integer = 0 To values.Length - 1
                Dim p As IDbDataParameter = command.CreateParameter()
                p.ParameterName = "@p" & i
                p.Value = values(i)
                command.Parameters.Add(p)
                names.Add(p.ParameterName)
            Next
            command.CommandText = "insert into " & table & " values (" & String.Join(", ", names) & ")"
            command.ExecuteNonQuery()
        End Using
    End Sub

    ' Attaches the handler to the shipped format, or to a copy whose enum schema is the text given.
    Public Function Attach(Optional enumSchema As String = Nothing) As EPAR4Handler
        Dim xsd As String = Path.Combine(Here, "EPAR4.xsd")
        If enumSchema IsNot Nothing Then
            File.Copy(xsd, Path.Combine(Folder, "EPAR4.xsd"))
            File.WriteAllText(Path.Combine(Folder, "EPAR4-enum.xsd"), enumSchema)
            xsd = Path.Combine(Folder, "EPAR4.xsd")
        End If
        Format = New EddFormatDefinition(xsd, New EddPackage(Path.Combine(Here, "package.xsd"), Connection))
        Format.Attach(Handler)
        Return Handler
    End Function

    ' Writes the section's EDD file: the first text names the columns (separated by "|"), each
    ' other text is a row with the values of those columns; the rest stay empty.
    Public Sub Write(section As String, columns As String, ParamArray rows() As String)
        Dim names() As String = columns.Split("|"c)
        Dim table As DataTable = Format.Tables(section)
        Dim lines As New List(Of String)
        For Each text As String In rows
            Dim values(table.Columns.Count - 1) As String
            Dim given() As String = text.Split("|"c)
            For i As Integer = 0 To names.Length - 1
                values(table.Columns(names(i)).Ordinal) = given(i)
            Next
            lines.Add(String.Join(vbTab, values))
        Next
        Directory.CreateDirectory(Path.Combine(Folder, "edd"))
        File.WriteAllLines(Path.Combine(Folder, "edd", section & ".txt"), lines)
    End Sub

    ' Loads the EDD files written, then gives the rows of the section named.
    Public Function Load(section As String) As DataRowCollection
        Format.LoadEdd(Path.Combine(Folder, "edd"))
        Return Format.Tables(section).Rows
    End Function

    ' The names of the errors that a column of the row carries, separated by commas.
    Public Shared Function Errors(row As DataRow, column As String) As String
        Dim list As New EddError()
        list.Parse(row.GetColumnError(column))
        Return String.Join(",", list.Codes)
    End Function

    ' A new row of a section, with the values given as column/value pairs.
    Public Function Row(section As String, ParamArray pairs() As Object) As DataRow
        Dim result As DataRow = Format.Tables(section).NewRow()
        For i As Integer = 0 To pairs.Length - 1 Step 2
            result(CStr(pairs(i))) = pairs(i + 1)
        Next
        Format.Tables(section).Rows.Add(result)
        Return result
    End Function
End Class
