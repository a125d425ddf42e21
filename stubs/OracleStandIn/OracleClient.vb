' Stand-in for System.Data.OracleClient: only the types and members that TEDEF's code calls. They
' hand every call on to PostgreSQL through Npgsql (see Database.vb).
Imports Npgsql

Namespace System.Data.OracleClient

    Public Class OracleParameter
        Public Property ParameterName As String
        Public Property DbType As DbType
        Public Property Direction As ParameterDirection = ParameterDirection.Input
        Public Property Value As Object
    End Class

    Public Class OracleCommand
        Public Property CommandText As String
        Public Property CommandType As CommandType = CommandType.Text
        Public ReadOnly Property Parameters As New List(Of OracleParameter)
    End Class

    Public Class OracleConnection
        Friend Conexion As NpgsqlConnection

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Unlike System.Data.OracleClient, where the connection-string constructor is public, code
        ''' outside this assembly can only build an empty connection, and Open on that fails because
        ''' it holds no NpgsqlConnection.
        ''' </summary>
        Friend Sub New(ByVal connectionString As String)
            Conexion = New NpgsqlConnection(connectionString)
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                If Conexion Is Nothing Then Return ConnectionState.Closed
                Return Conexion.State
            End Get
        End Property

        Public Sub Open()
            Try
                Conexion.Open()
            Catch ex As NpgsqlException
                Throw New OracleException(ex)
            End Try
        End Sub

        Public Sub Close()
            If Conexion IsNot Nothing Then Conexion.Close()
        End Sub

        Public Function BeginTransaction() As OracleTransaction
            Return New OracleTransaction(Me, Conexion.BeginTransaction())
        End Function
    End Class

    Public Class OracleTransaction
        Implements IDisposable

        Friend ReadOnly Connection As OracleConnection
        Friend ReadOnly Transaccion As NpgsqlTransaction

        Friend Sub New(ByVal connection As OracleConnection, ByVal transaccion As NpgsqlTransaction)
            Me.Connection = connection
            Me.Transaccion = transaccion
        End Sub

        Public Sub Commit()
            Try
                Transaccion.Commit()
            Catch ex As NpgsqlException
                Throw New OracleException(ex)
            End Try
        End Sub

        Public Sub Rollback()
            Transaccion.Rollback()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Transaccion.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' A database error, carrying the PostgreSQL message.
    ''' </summary>
    Public Class OracleException
        Inherits Exception

        Public Sub New(ByVal inner As Exception)
            MyBase.New(inner.Message, inner)
        End Sub
    End Class

End Namespace
