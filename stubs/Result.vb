' Stand-in for the host program's result checks: qualifier letters must be known qualifiers.
Namespace EarthSoft.EDP.Checks
    Public Class Result
        Private ReadOnly _handler As EddCustomHandler

        Public Sub New(handler As EddCustomHandler)
            _handler = handler
        End Sub

        ' Each letter of the value must be a qualifier in the package's rt_qualifier.
        Public Sub VerifyQualifiers(e As DataColumnChangeEventArgs)
            Dim qualifiers As DataTable = DirectCast(e.Row.Table.DataSet, EddFormatDefinition).Package.Tables("rt_qualifier")
            For Each letter As Char In e.Row(e.Column).ToString()
                If Char.IsLetter(letter) AndAlso qualifiers.Select("qualifier = '" & letter & "'").Length = 0 Then
                    _handler.AddError(e.Row, e.Column, EddErrors.INVALID_QUALIFIER)
                    Return
                End If
            Next
            _handler.RemoveError(e.Row, e.Column, EddErrors.INVALID_QUALIFIER)
        End Sub
    End Class
End Namespace
