' Stand-in for the host program's error list: EddError reads the error codes that a row or
' column carries from their text and keeps a status for each code; EddErrors names the codes.
Namespace EarthSoft.EDP
    Public Class EddError
        Public Enum ErrorStatus
            [error]
            accepted
        End Enum

        Public ReadOnly Codes As New List(Of EddErrors)
        Private ReadOnly _status As New Dictionary(Of EddErrors, ErrorStatus)

        ' Reads the codes of an error text (numbers separated by commas), in place of those read before.
        Public Sub Parse(text As String)
            Codes.Clear()
            For Each part As String In If(text, String.Empty).Split(","c)
                Dim code As Integer
                If Integer.TryParse(part, code) Then Codes.Add(CType(code, EddErrors))
            Next
        End Sub

        Public Function Check(err As EddErrors) As Boolean
            Return Codes.Contains(err)
        End Function

        Public Sub SetStatus(err As EddErrors, status As ErrorStatus)
            _status(err) = status
        End Sub

        Public Function GetStatus(err As EddErrors) As ErrorStatus
            Return If(_status.ContainsKey(err), _status(err), ErrorStatus.error)
        End Function

        Public Overrides Function ToString() As String
            Return String.Join(",", Codes.ConvertAll(Function(code) CInt(code).ToString()))
        End Function
    End Class

    Public Enum EddErrors
        customError1 = 1
        customError2
        customError3
        customError4
        customError5
        customError6
        customError7
        customError8
        customError9
        customError10
        customError11
        customError12
        customError13
        customError14
        customError15
        customError16
        customError17
        customError18
        customError19
        customError20
        customError21
        customError22
        customError23
        customError24
        customError25
        customError26
        customError27
        customError28
        customError29
        customError30
        customError31
        customError32
        customError33
        customError34
        customError35
        customError36
        customError37
        customError38
        customError39
        customError40
        customError41
        customError42
        customError43
        customError44
        customError45
        customError46
        UNIT_REQUIRED = 66
        NOT_IN_LOOKUP = 69
        MISSING_SITE = 101
        INVALID_LOCATION
        INAPPROPRIATE_QC_LEVEL
        RESULT_MISSING_DETECTION
        OTHER
        MISSING_CHILD
        MISSING_PARENT_SAMPLE
        RESULT_MISSING_VALUE
        MISSING_QUANT
        MISSING_REPLICATE
        MISSING_MIGRATION_DATA
        BEGIN_END_DEPTH
        WRONG_PARENT
        MISSING_LAB_ID
        INVALID_PARENT_LOCATION
        MISSING_DET_LIMIT_UNIT
        MISSING_PREP_ID
        MISSING_LOCATION
        INVALID_QUALIFIER
    End Enum
End Namespace
