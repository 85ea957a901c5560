' Keeps dependent cells in step when a result cell changes, and fills file attachment fields when
' a cell's button is clicked. The button handler opens a file picker, stores the bare file name in
' the cell, and passes the full path to PopulatedFileFields. That method sets file_type, file_date
' and content in the same row. Other helpers look up or allocate database IDs and decide whether
' and how a field sample is built from a row.
Imports System.Windows.Forms
Imports EarthSoft.EDP
Imports System.Text
Imports System.IO

Partial Public Class EPAR4Handler
    Inherits EarthSoft.EDP.EddCustomHandler

    ''' <summary>
    ''' The edited column key is lowercased, and the dependent cells in the same row are re-run
    ''' through AfterCellUpdate in the order listed; some pairs, such as test_batch_id and
    ''' test_batch_type, each trigger the other.
    ''' </summary>
    Private Sub VI_Result_Refresh(sender, e, edp)
        Select Case e.Cell.Column.Key.ToLower
            Case "cas_rn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            Case "detect_flag"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("quantitation_limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            Case "result_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("quantitation_limit"))
            Case "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
            Case "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
            Case "test_batch_id"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("test_batch_type"))
            Case "test_batch_type"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("test_batch_id"))
            Case "quantitation_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detect_flag"))
        End Select
    End Sub
    Public Overrides Sub Grid_ClickCellButton(sender, e, edp)
        Dim dlg As New OpenFileDialog

        With dlg
            .Title = "Select File"
            .Filter = "All Files (*.*)|*.*|PDF Files (*.pdf)|*.pdf|" & _
                    "Image Files (*.jpg; *jpeg; *.bmp; *.png; *.gif)|*.jpg; *.jpeg; *.bmp; *.png; *.gif"
            ' Cancelling leaves the cell and its file fields untouched.
            If .ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            End If
        End With

        ' Only the name without its directory goes into the cell, while the full path is still
        ' needed to read the file's date and type.
        e.Cell.Value = Path.GetFileName(dlg.FileName)

        'add the other file fields
        PopulatedFileFields(e, dlg.FileName)
    End Sub

    Public Sub PopulatedFileFields(ByVal e As Object, ByVal filename As String)
        Dim cells As Object = e.cell.row.cells
        Dim fs As FileStream = Nothing
        If File.Exists(filename) Then
            Dim fileTypeColumn As EddColumn = Files.Columns("file_type")
            ' With no lookup the raw extension, dot included (such as ".pdf"), is stored;
            ' otherwise the first lookup row matching the extension supplies file_type, falling
            ' back to the extension when nothing matches.
            If fileTypeColumn.Lookup Is Nothing Then
                cells.Item("file_type").value = Path.GetExtension(filename)
            Else
                Dim answers() As DataRowView
                answers = fileTypeColumn.Lookup.FindRows(Path.GetExtension(filename))
                If answers.Length > 0 Then
                    cells.Item("file_type").value = answers(0).Item("file_type")
                Else
                    cells.Item("file_type").value = Path.GetExtension(filename)
                End If
            End If

            cells.Item("file_date").value = File.GetCreationTime(filename)
            ' The file is opened read-only and closed in Finally, but content holds no file bytes:
            ' it is the Base64 of the UTF-16 bytes of "edp.file::" plus the full path, and any
            ' encoding error is swallowed, leaving content as it was.
            fs = New FileStream(filename, FileMode.Open, FileAccess.Read)
            Try
                Dim unicode As New UnicodeEncoding
                cells.item("content").value = Convert.ToBase64String(unicode.GetBytes("edp.file::" & filename))
            Catch ex As Exception
            Finally
                fs.Close()
            End Try

        Else
            ' A path that no longer exists clears all three derived fields, so stale values from
            ' an earlier pick do not remain.
            cells.Item("file_type").value = DBNull.Value
            cells.Item("file_date").value = DBNull.Value
            cells.Item("content").value = DBNull.Value
        End If

    End Sub

    Public Function GetFileID(ByVal eddRow As System.Data.DataRow) As Integer
        ' Single quotes in the name and type are doubled, so a'b becomes a''b inside the SQL
        ' literal; the facility id is inserted as it is.
        Return GetIDQuery(String.Format("select file_id from dt_file where file_name= '{0}' and file_type = '{1}' and facility_id = '{2}'", eddRow("file_name").ToString().Replace("'", "''"), eddRow("file_type").ToString().Replace("'", "''"), _formatDefinition.package.Connection.FacilityId))
    End Function

    Public Function GetIDQuery(ByVal query As String) As Integer
        Try
            Dim id As Object = _formatDefinition.package.Connection.ExecuteScalar(query)
            ' A non-null existing file_id is reused; otherwise a fresh id comes from NewId. Any
            ' error is logged and 0 is returned, so callers must treat 0 as a failure.
            If Not id Is Nothing AndAlso id IsNot DBNull.Value Then
                Return CInt(id)
            End If

            Return _formatDefinition.package.Connection.NewId()
        Catch ex As Exception
            Log.Error("Error getting ID.", ex)
            Return 0
        End Try
    End Function
    Public Function CreateFieldSample(ByVal eddRow As System.Data.DataRow) As Boolean
        Dim dataRow() As DataRow
        ' True only when the first sample type matching the code has class FQ or NF; an unknown
        ' code gives False.
        dataRow = _package.Tables("rt_sample_type").Select("sample_type_code = '" & eddRow("sample_type_code") & "'")
        If dataRow.Length = 0 Then Return False
        If dataRow(0)("sample_type_class").ToString() = "FQ" Or dataRow(0)("sample_type_class").ToString() = "NF" Then
            Return True
        End If
        Return False
    End Function
    Public Function CreateFieldSampleCode(ByVal eddRow As System.Data.DataRow) As Object
        Try
            If eddRow.Table.TableName = FSample.TableName Then
                ' The code is the project number, then the sample name, then the date as 14 digits
                ' in MMddyyyyHHmmss order on a 24-hour clock. Rows from the sample table take
                ' their date from GetSampleDate, and other rows use result_date.
                Return String.Format("{0}{1}{2:MMddyyyyHHmmss}", eddRow("project_number"), eddRow("sample_name"), MyBase.GetSampleDate(eddRow))
            End If
            Return String.Format("{0}{1}{2:MMddyyyyHHmmss}", eddRow("project_number"), eddRow("sample_name"), CDate(eddRow("result_date")))
        Catch ex As Exception
            ' On any error the first 40 characters of the message (or fewer) become the returned
            ' code, so the failure shows up as text in the field rather than as a thrown
            ' exception.
            Return ex.Message.Substring(0, Math.Min(ex.Message.Length, 40))
        End Try
    End Function

End Class
