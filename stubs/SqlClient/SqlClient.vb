' Stand-in for SQL Server's client: no SQL Server can be had on these machines. It is compiled into
' EventLogWrapper in place of System.Data.SqlClient when not on Windows, and hands each command on
' to SQLite through Mono.Data.Sqlite. The database that the connection string's Initial Catalog
' names is the file <catalog>.db in the folder that SQL_DATA_DIR names (the current folder when it
' is unset).
Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Global.System.Data.SqlClient

    Public Class SqlConnection

        Friend ReadOnly Connection As New SqliteConnection()

        Public Property ConnectionString As String

        Public ReadOnly Property State As ConnectionState
            Get
                Return Connection.State
            End Get
        End Property

        Public Sub Open()
            Dim settings As New DbConnectionStringBuilder()
            settings.ConnectionString = ConnectionString
            Dim folder As String = If(Environment.GetEnvironmentVariable("SQL_DATA_DIR"), ".")
            Connection.ConnectionString = "Data Source=" & Path.Combine(folder, settings("Initial Catalog") & ".db")
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub

        Public Function BeginTransaction() As SqlTransaction
            Return New SqlTransaction(Connection.BeginTransaction())
        End Function

        Public Shared Sub ClearAllPools()
            SqliteConnection.ClearAllPools()
        End Sub

    End Class

    Public Class SqlCommand
        Implements IDisposable

        Private ReadOnly m_command As SqliteCommand

        Public ReadOnly Property Parameters As New List(Of SqlParameter)

        Public Sub New(cmdText As String, connection As SqlConnection, transaction As SqlTransaction)
            m_command = New SqliteCommand(cmdText, connection.Connection, transaction.Transaction)
        End Sub

        Public Function ExecuteNonQuery() As Integer
            For Each parameter As SqlParameter In Parameters
                m_command.Parameters.AddWithValue(parameter.ParameterName, parameter.Value)
            Next
            Return m_command.ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_command.Dispose()
        End Sub

    End Class

    ''' <summary>
    ''' Closing the connection before Commit rolls the transaction back.
    ''' </summary>
    Public Class SqlTransaction

        Friend ReadOnly Transaction As SqliteTransaction

        Friend Sub New(transaction As SqliteTransaction)
            Me.Transaction = transaction
        End Sub

        Public Sub Commit()
            Transaction.Commit()
        End Sub

    End Class

    Public Class SqlParameter

        Public ReadOnly Property ParameterName As String
        Public ReadOnly Property Value As Object

        Public Sub New(parameterName As String, value As Object)
            Me.ParameterName = parameterName
            Me.Value = value
        End Sub

    End Class

End Namespace
