' Stand-in for Enterprise Library Data (Database and Oracle.OracleDatabase): only the members that
' TEDEF's code calls. Each call runs on PostgreSQL through Npgsql:
' - a stored procedure runs as CALL name(p1 => @p0, ..., pout => NULL); the output values are read
'   from the row that CALL returns;
' - SQL text runs as given, except that "and rownum<=N" becomes LIMIT N;
' - every value is sent as text of unknown type, so PostgreSQL reads it as the procedure's or the
'   column's own type;
' - column names come back upper-case, as Oracle's do;
' - database errors surface as OracleException.
Imports System.Data.OracleClient
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

Namespace Microsoft.Practices.EnterpriseLibrary.Data

    Public MustInherit Class Database
        Private ReadOnly cadenaConexion As String

        Protected Sub New(ByVal connectionString As String)
            cadenaConexion = connectionString
        End Sub

        Public Function CreateConnection() As OracleConnection
            Return New OracleConnection(cadenaConexion)
        End Function

        Public Function GetStoredProcCommand(ByVal storedProcedureName As String) As OracleCommand
            Return New OracleCommand With {.CommandText = storedProcedureName, .CommandType = CommandType.StoredProcedure}
        End Function

        Public Function GetSqlStringCommand(ByVal query As String) As OracleCommand
            Return New OracleCommand With {.CommandText = query, .CommandType = CommandType.Text}
        End Function

        Public Sub AddInParameter(ByVal command As OracleCommand, ByVal name As String, ByVal dbType As DbType, ByVal value As Object)
            command.Parameters.Add(New OracleParameter With {.ParameterName = name, .DbType = dbType, .Value = value})
        End Sub

        ''' <summary>
        ''' Size is ignored here, whereas Enterprise Library sets it on the parameter it adds; the
        ''' output value comes back at whatever length the row returned by CALL holds.
        ''' </summary>
        Public Sub AddOutParameter(ByVal command As OracleCommand, ByVal name As String, ByVal dbType As DbType, ByVal size As Integer)
            command.Parameters.Add(New OracleParameter With {.ParameterName = name, .DbType = dbType, .Direction = ParameterDirection.Output, .Value = DBNull.Value})
        End Sub

        Public Function GetParameterValue(ByVal command As OracleCommand, ByVal name As String) As Object
            Return command.Parameters.Find(Function(p) String.Equals(p.ParameterName, name, StringComparison.OrdinalIgnoreCase)).Value
        End Function

        Public Function ExecuteNonQuery(ByVal command As OracleCommand) As Integer
            Using cn As New NpgsqlConnection(cadenaConexion)
                Abrir(cn)
                Return Ejecutar(command, cn, Nothing)
            End Using
        End Function

        Public Function ExecuteNonQuery(ByVal command As OracleCommand, ByVal transaction As OracleTransaction) As Integer
            Return Ejecutar(command, transaction.Connection.Conexion, transaction.Transaccion)
        End Function

        Public Function ExecuteDataSet(ByVal command As OracleCommand) As DataSet
            Dim ds As New DataSet
            Using cn As New NpgsqlConnection(cadenaConexion)
                Abrir(cn)
                Try
                    Using cmd As NpgsqlCommand = Traducir(command, cn, Nothing), rd As NpgsqlDataReader = cmd.ExecuteReader()
                        Do
                            Dim dt As New DataTable
                            For i As Integer = 0 To rd.FieldCount - 1
                                Dim nombre As String = rd.GetName(i).ToUpperInvariant()
                                While dt.Columns.Contains(nombre)
                                    ' A repeated column name gains one more "1" each time, so
                                    ' three columns named ID become ID, ID1 and ID11, whereas a
                                    ' DataAdapter filling a DataSet numbers them ID, ID1 and ID2.
                                    nombre &= "1"
                                End While
                                dt.Columns.Add(nombre, rd.GetFieldType(i))
                            Next
                            While rd.Read()
                                Dim valores(rd.FieldCount - 1) As Object
                                rd.GetValues(valores)
                                dt.Rows.Add(valores)
                            End While
                            ds.Tables.Add(dt)
                        Loop While rd.NextResult()
                    End Using
                Catch ex As PostgresException
                    Throw New OracleException(ex)
                End Try
            End Using
            Return ds
        End Function

        Private Shared Sub Abrir(ByVal cn As NpgsqlConnection)
            Try
                cn.Open()
            Catch ex As NpgsqlException
                Throw New OracleException(ex)
            End Try
        End Sub

        Private Shared Function Ejecutar(ByVal command As OracleCommand, ByVal cn As NpgsqlConnection, ByVal tr As NpgsqlTransaction) As Integer
            Try
                Using cmd As NpgsqlCommand = Traducir(command, cn, tr)
                    If command.CommandType <> CommandType.StoredProcedure Then Return cmd.ExecuteNonQuery()
                    Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                        If rd.Read() Then
                            For Each p As OracleParameter In command.Parameters
                                If p.Direction <> ParameterDirection.Input Then p.Value = rd(p.ParameterName.ToLowerInvariant())
                            Next
                        End If
                        Return rd.RecordsAffected
                    End Using
                End Using
            Catch ex As PostgresException
                Throw New OracleException(ex)
            End Try
        End Function

        ''' <summary>
        ''' Builds the PostgreSQL command: CALL with named arguments for a stored procedure, the SQL
        ''' text otherwise.
        ''' </summary>
        Private Shared Function Traducir(ByVal command As OracleCommand, ByVal cn As NpgsqlConnection, ByVal tr As NpgsqlTransaction) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand With {.Connection = cn, .Transaction = tr}
            If command.CommandType = CommandType.StoredProcedure Then
                Dim argumentos As New List(Of String)
                For Each p As OracleParameter In command.Parameters
                    Dim nombre As String = """" & p.ParameterName.ToLowerInvariant() & """ => "
                    If p.Direction = ParameterDirection.Input Then
                        Dim marca As String = "@p" & cmd.Parameters.Count
                        cmd.Parameters.Add(New NpgsqlParameter(marca.Substring(1), NpgsqlDbType.Unknown) With {.Value = Texto(p.Value)})
                        argumentos.Add(nombre & marca)
                    Else
                        argumentos.Add(nombre & "NULL")
                    End If
                Next
                cmd.CommandText = "CALL " & command.CommandText & "(" & String.Join(", ", argumentos) & ")"
            Else
                ' Only the first match is cut out, and LIMIT is appended at the very end instead
                ' of where the match stood: "select * from t where a = 1 and rownum <= 5 order by
                ' b" becomes "select * from t where a = 1 order by b LIMIT 5"; Oracle would run
                ' the text unchanged.
                Dim limite As Match = Regex.Match(command.CommandText, "\s+and\s+rownum\s*<=\s*(\d+)", RegexOptions.IgnoreCase)
                cmd.CommandText = command.CommandText
                If limite.Success Then
                    cmd.CommandText = command.CommandText.Remove(limite.Index, limite.Length) & " LIMIT " & limite.Groups(1).Value
                End If
            End If
            Return cmd
        End Function

        Private Shared Function Texto(ByVal valor As Object) As Object
            If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return DBNull.Value
            If TypeOf valor Is DateTime Then Return CDate(valor).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            If TypeOf valor Is Double Then Return CDbl(valor).ToString("R", CultureInfo.InvariantCulture)
            Return Convert.ToString(valor, CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace

Namespace Microsoft.Practices.EnterpriseLibrary.Data.Oracle

    Public Class OracleDatabase
        Inherits Database

        Public Sub New(ByVal connectionString As String)
            MyBase.New(connectionString)
        End Sub
    End Class

End Namespace
