' Stand-in for the host program's common library: logging (handed on to log4net), text helpers
' and the database connection, which runs SQL on the host database through an ADO.NET provider.
Namespace EarthSoft.Common
    Public Class log4net
        Public Shared Function GetLogger(type As Type) As Global.log4net.ILog
            Return Global.log4net.LogManager.GetLogger(type)
        End Function
    End Class
End Namespace

Namespace EarthSoft.Common.Utilities
    Public Class [String]
        ' Null and DBNull give empty text.
        Public Shared Function ToUpper(value As Object) As System.String
            If value Is Nothing OrElse value Is DBNull.Value Then Return System.String.Empty
            Return value.ToString().ToUpper()
        End Function
    End Class
End Namespace

Namespace EarthSoft.Common.Data
    ' SQL text that its maker vouches for.
    Public Class SafeSqlString
        Private ReadOnly _sql As String

        Public Sub New(sql As String)
            _sql = sql
        End Sub

        Public Overrides Function ToString() As String
            Return _sql
        End Function
    End Class

    ' Every call opens the connection when it is closed.
    Public Class Connection
        Public Enum Ids
            Chain_of_custody_id
            Chain_of_custody_mag_id
            COCMagMember
        End Enum

        Private ReadOnly _factory As DbProviderFactory
        Private ReadOnly _connection As DbConnection
        Public ReadOnly FacilityId As Integer

        Public Sub New(providerInvariantName As String, connectionString As String, facilityId As Integer)
            _factory = DbProviderFactories.GetFactory(providerInvariantName)
            _connection = _factory.CreateConnection()
            _connection.ConnectionString = connectionString
            Me.FacilityId = facilityId
        End Sub

        Public Sub Open()
            If _connection.State = ConnectionState.Closed Then _connection.Open()
        End Sub

        Public Sub Close()
            _connection.Close()
        End Sub

        Public Function CreateCommand() As IDbCommand
            Open()
            Return _connection.CreateCommand()
        End Function

        Public Function ExecuteScalar(sql As String) As Object
            Using command As IDbCommand = CreateCommand()
                command.CommandText = sql
                Return command.ExecuteScalar()
            End Using
        End Function

        Public Function OpenReader(sql As String) As IDataReader
            Dim command As IDbCommand = CreateCommand()
            command.CommandText = sql
            Return command.ExecuteReader()
        End Function

        Public Sub Fill(ds As DataSet, tableName As String, sql As SafeSqlString)
            Using adapter As DbDataAdapter = _factory.CreateDataAdapter()
                adapter.SelectCommand = DirectCast(CreateCommand(), DbCommand)
                adapter.SelectCommand.CommandText = sql.ToString()
                adapter.Fill(ds, tableName)
            End Using
        End Sub

        ' The next value of the counter that the database keeps, so no id is handed out twice.
        Public Function NewId() As Integer
            Return CInt(ExecuteScalar("update id_counter set last_id = last_id + 1; select last_id from id_counter"))
        End Function

        ' All kinds of id draw from the one counter.
        Public Function NewId(kind As Ids) As Integer
            Return NewId()
        End Function
    End Class
End Namespace
