Imports Npgsql

''' <summary>
''' Reads the stand-in database, to check what a job left there.
''' </summary>
Public Module BaseDatos
    Public ReadOnly Conexion As String = If(Environment.GetEnvironmentVariable("TEDEF_BD"), "Host=127.0.0.1;Port=55432;Database=tedef;Username=postgres")

    ''' <summary>
    ''' The first value of the first row; the parameters are @p0, @p1, ...
    ''' </summary>
    Public Function Valor(ByVal sql As String, ParamArray parametros As Object()) As Object
        Using cn As New NpgsqlConnection(Conexion), cmd As New NpgsqlCommand(sql, cn)
            For i As Integer = 0 To parametros.Length - 1
                cmd.Parameters.AddWithValue("p" & i, parametros(i))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Module
