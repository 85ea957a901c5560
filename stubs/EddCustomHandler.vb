' Stand-in for the host program's EddCustomHandler, the base class of every custom handler.
' It keeps a row's error codes in the row's column error (or row error) as the text that
' EddError.Parse reads, and gives the handler the host's date and test-key helpers.
Namespace EarthSoft.EDP
    Public MustInherit Class EddCustomHandler
        Protected _Err As EddError

        Public Structure TestAlternateKey
            Public sample_id As Integer
            Public analytic_method As String
            Public fraction As String
            Public test_type As String
            Public column_number As String
            Public analysis_date As Date
        End Structure

        Public Overridable Property Err As EddError
            Get
                Return _Err
            End Get
            Set(value As EddError)
                _Err = value
            End Set
        End Property

        Public MustOverride Sub AddDataHandlers(ByRef efd As EddFormatDefinition)

        Public Overridable Function ErrorMessage(err As EddErrors) As String
            Return String.Empty
        End Function

        Public Sub AddError(row As DataRow, column As DataColumn, err As EddErrors)
            row.SetColumnError(column, Changed(row.GetColumnError(column), err, True))
        End Sub

        Public Sub AddError(row As DataRow, err As EddErrors)
            row.RowError = Changed(row.RowError, err, True)
        End Sub

        Public Sub RemoveError(row As DataRow, column As DataColumn, err As EddErrors)
            row.SetColumnError(column, Changed(row.GetColumnError(column), err, False))
        End Sub

        Public Sub RemoveError(row As DataRow, err As EddErrors)
            row.RowError = Changed(row.RowError, err, False)
        End Sub

        Private Shared Function Changed(text As String, err As EddErrors, add As Boolean) As String
            Dim codes As New EddError()
            codes.Parse(text)
            codes.Codes.Remove(err)
            If add Then codes.Codes.Add(err)
            Return codes.ToString()
        End Function

        Public Overridable Sub Grid_AfterCellListCloseUp(sender As Object, e As Object, edp As Object)
        End Sub

        Public Overridable Sub Grid_AfterCellUpdate(sender As Object, e As Object, edp As Object)
        End Sub

        Public Overridable Sub Grid_ClickCellButton(sender As Object, e As Object, edp As Object)
        End Sub

        Public Overridable Sub SetupOpenFileDialog(dialog As Object, FormatName As String)
        End Sub

        Public Function GetSampleDate(row As DataRow) As Date
            Return CombinedDate(row, "sample_date", "sample_time")
        End Function

        Public Function GetAnalysisDate(row As DataRow) As Date
            Return CombinedDate(row, "analysis_date", "analysis_time")
        End Function

        ' The date column's day plus the time column's time of day, where the row has a time.
        Private Shared Function CombinedDate(row As DataRow, dateColumn As String, timeColumn As String) As Date
            Dim value As Date = CDate(row(dateColumn))
            If row.Table.Columns.Contains(timeColumn) AndAlso Not row.IsNull(timeColumn) Then
                value = value.Date + CDate(row(timeColumn)).TimeOfDay
            End If
            Return value
        End Function

        ' A test alternate key part: the row's value, or empty text where it is null.
        Public Function GetTAKValue(row As DataRow, column As String) As Object
            Return If(row.IsNull(column), CObj(String.Empty), row(column))
        End Function
    End Class
End Namespace
