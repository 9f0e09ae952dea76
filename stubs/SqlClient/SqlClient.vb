' Stand-in for the licence server's client (Microsoft.Data.SqlClient), which can't run under Mono (see the
' README). It holds only the members that LicenseService calls. The licence server is not reachable from
' here: every connection attempt fails with a SqlException, so no key is ever accepted.

Namespace Microsoft.Data.SqlClient

    Public Class SqlException
        Inherits Global.System.Data.Common.DbException

        Friend Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class SqlConnection
        Implements IDisposable

        Public ReadOnly Property ConnectionString As String

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>The server refuses every connection.</summary>
        Public Function OpenAsync() As Task
            Return Task.FromException(New SqlException("A connection was refused by the licence server."))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SqlParameterCollection
        Private ReadOnly _values As New Dictionary(Of String, Object)()

        Public Sub AddWithValue(parameterName As String, value As Object)
            _values(parameterName) = value
        End Sub
    End Class

    Public Class SqlCommand
        Implements IDisposable

        Public Property CommandText As String
        Public Property CommandType As CommandType = CommandType.Text
        Public ReadOnly Property Parameters As New SqlParameterCollection()
        Private ReadOnly _connection As SqlConnection

        Public Sub New(cmdText As String, connection As SqlConnection)
            CommandText = cmdText
            _connection = connection
        End Sub

        ''' <summary>No connection ever opens, so there is nothing to run the command on.</summary>
        Public Function ExecuteReaderAsync() As Task(Of SqlDataReader)
            Return Task.FromException(Of SqlDataReader)(New SqlException("The connection is not open."))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Never handed out: the command has no open connection to read from.</summary>
    Public Class SqlDataReader
        Implements IDisposable

        Private Sub New()
        End Sub

        Public Function ReadAsync() As Task(Of Boolean)
            Return Task.FromResult(False)
        End Function

        Public Function GetOrdinal(name As String) As Integer
            Throw New InvalidOperationException("No row has been read.")
        End Function

        Public Function GetInt32(ordinal As Integer) As Integer
            Throw New InvalidOperationException("No row has been read.")
        End Function

        Public Function GetString(ordinal As Integer) As String
            Throw New InvalidOperationException("No row has been read.")
        End Function

        Public Function GetDateTime(ordinal As Integer) As Date
            Throw New InvalidOperationException("No row has been read.")
        End Function

        Public Function IsDBNull(ordinal As Integer) As Boolean
            Throw New InvalidOperationException("No row has been read.")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
