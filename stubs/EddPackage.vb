' Stand-in for the host program's package: the host database as a DataSet. Its tables come from
' the package schema (package.xsd); the reference tables (rt_*, vw_*) are filled from the
' database, the data tables (dt_*) start empty and hold what the mapping creates.
Imports EarthSoft.Common.Data

Namespace EarthSoft.EDP
    Public Class EddPackage
        Inherits DataSet

        Public ReadOnly Connection As Connection

        Public Sub New(schemaPath As String, connection As Connection)
            Me.Connection = connection
            ReadXmlSchema(schemaPath)
            For Each table As DataTable In Tables
                Dim name As String = table.TableName.ToLower()
                If name.StartsWith("rt_") OrElse name.StartsWith("vw_") Then
                    connection.Fill(Me, table.TableName, New SafeSqlString("select * from " & table.TableName))
                End If
            Next
        End Sub
    End Class
End Namespace
