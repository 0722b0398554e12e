' Stand-in for the company library Lordaren.Data: PostgreSQL (through Npgsql) stands in for the SQL
' Server of the execution context.
Imports CCalnovel.Data
Imports Lordaren.Progs.Objets.Security
Imports Npgsql

Namespace Lordaren.Data
    Public NotInheritable Class LordarenSqlServerWorker
        Private Sub New()
        End Sub

        Public Shared Property Contexte As ContexteExecution
    End Class

    Public NotInheritable Class LordarenOracleWorker
        Private Sub New()
        End Sub

        Public Shared Property Contexte As ContexteExecution
    End Class

    ''' <summary>Runs SQL on one database of the context's server; parameters are named @p0, @p1...</summary>
    Public Class NewLordarenDataWorker
        Public Const RightsDatabase As String = "InterServices"
        Private ReadOnly _Database As String

        Public Sub New(database As String)
            _Database = database
        End Sub

        Public Shared Function OpenConnection(database As String, server As String, port As Integer, timeoutSeconds As Integer) As NpgsqlConnection
            Dim sql = LordarenSqlServerWorker.Contexte.NewServeurSql
            Dim builder As New NpgsqlConnectionStringBuilder With {
                .Host = server, .Port = port, .Database = database.ToLowerInvariant(),
                .Username = sql.UserName, .Password = sql.Password, .Timeout = timeoutSeconds, .Pooling = False}
            Dim connection As New NpgsqlConnection(builder.ConnectionString)
            connection.Open()
            Return connection
        End Function

        Private Function NewCommand(sqlText As String, parameters As Object()) As NpgsqlCommand
            Dim sql = LordarenSqlServerWorker.Contexte.NewServeurSql
            Dim command As New NpgsqlCommand(sqlText, OpenConnection(_Database, sql.ServerNameOrIp, sql.ServerPort, 15))
            For i = 0 To parameters.Length - 1
                command.Parameters.AddWithValue("p" & i, If(parameters(i), DBNull.Value))
            Next
            Return command
        End Function

        Public Function ExecuteNonQuery(sqlText As String, ParamArray parameters As Object()) As Integer
            Using command = NewCommand(sqlText, parameters), connection = command.Connection
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar(sqlText As String, ParamArray parameters As Object()) As Object
            Using command = NewCommand(sqlText, parameters), connection = command.Connection
                Return command.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteDataTable(sqlText As String, ParamArray parameters As Object()) As DataTable
            Using command = NewCommand(sqlText, parameters), connection = command.Connection, reader = command.ExecuteReader()
                Dim table As New DataTable
                table.Load(reader)
                Return table
            End Using
        End Function
    End Class

    ''' <summary>Checks one database by opening it.</summary>
    Public MustInherit Class LordarenDataChecker
        Inherits BaseDatabaseChecker(Of NewLordarenDataWorker)

        Private ReadOnly _DatabaseName As String

        Protected Sub New(databaseName As String)
            _DatabaseName = databaseName
        End Sub

        Protected Overrides ReadOnly Property DatabaseName As String
            Get
                Return _DatabaseName
            End Get
        End Property

        Protected Overrides Sub Connect(server As String, port As Integer, timeoutMs As Integer)
            NewLordarenDataWorker.OpenConnection(DatabaseName, server, port, Math.Max(1, timeoutMs \ 1000)).Dispose()
        End Sub
    End Class

    Public Class NewBelterexCpbDataChecker : Inherits LordarenDataChecker
        Public Sub New()
            MyBase.New("BelterexCpb")
        End Sub
    End Class

    Public Class NewBelterexIpgDataChecker : Inherits LordarenDataChecker
        Public Sub New()
            MyBase.New("BelterexIpg")
        End Sub
    End Class

    Public Class NewBelterexIpg2DataChecker : Inherits LordarenDataChecker
        Public Sub New()
            MyBase.New("BelterexIpg2")
        End Sub
    End Class

    Public Class NewBelterexPerfDataChecker : Inherits LordarenDataChecker
        Public Sub New()
            MyBase.New("BelterexPerf")
        End Sub
    End Class

    Public Class NewEdeDataChecker : Inherits LordarenDataChecker
        Public Sub New()
            MyBase.New("Ede")
        End Sub
    End Class

    Public Class NewElevageDataChecker : Inherits LordarenDataChecker
        Public Sub New()
            MyBase.New("Elevage")
        End Sub
    End Class

    Public Class NewInfraElevageDataChecker : Inherits LordarenDataChecker
        Public Sub New()
            MyBase.New("InfraElevage")
        End Sub
    End Class

    Public Class NewInterServicesDataChecker : Inherits LordarenDataChecker
        Public Sub New()
            MyBase.New("InterServices")
        End Sub
    End Class
End Namespace
