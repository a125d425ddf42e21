Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports System.Data.OracleClient
''' <summary>
''' Wraps an Oracle database held in db. Each method builds a command from db, runs it, and returns
''' one of three things: the first result table, the count from ExecuteNonQuery, or the value of an
''' output parameter that the stored procedure fills.
''' </summary>
Public Class Liquidaciones
    ''' <summary>
    ''' Every method reads this public field. The constructor assigns it and rethrows if that fails,
    ''' so a constructed instance holds a database unless the field is reassigned from outside.
    ''' </summary>
    Public db As Database = Nothing

    ''' <summary>
    ''' If creating the Oracle database from the connection string fails, the constructor appends a
    ''' line with the exception message to Liquidaciones.txt under pathLog. It then rethrows, so
    ''' construction still fails for the caller.
    ''' </summary>
    Public Sub New(ByVal conectionString As String, ByVal pathLog As String)
        Try
            db = New Microsoft.Practices.EnterpriseLibrary.Data.Oracle.OracleDatabase(conectionString)
        Catch ex As Exception
            ' The True argument opens the file in append mode, so earlier entries are kept, and
            ' StreamWriter creates the file when it does not exist yet.
            Dim objStreamWriter As New System.IO.StreamWriter(pathLog + "\Liquidaciones.txt", True)
            objStreamWriter.WriteLine("Surgieron errores al intentar conectarse a la Base de Datos <" & "Liquidaciones" & ".Oracle>." + vbCrLf + ex.Message)
            objStreamWriter.Close()
            objStreamWriter = Nothing
            ' A bare Throw rethrows the same exception after logging, so the caller sees the
            ' connection error rather than a logging one.
            Throw
        End Try
    End Sub

    Public Function ListaClinica() As DataTable
        Try
            Dim dtListaClinica As New DataTable
            Dim sql As OracleCommand
            ' Rows come back ordered by IdClinica; the method returns only the first table of the
            ' DataSet, which holds this query's single result set.
            sql = CType(db.GetSqlStringCommand("Select IdClinica, NombreClinica From Clinica Order By IdClinica"), OracleCommand)
            dtListaClinica = db.ExecuteDataSet(sql).Tables(0)
            Return dtListaClinica
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ListaTipoDocumento() As DataTable
        Try
            Dim dtTipoDocumento As New DataTable
            Dim sql As OracleCommand
            sql = CType(db.GetSqlStringCommand("select idnrodoc, descripcion from tipodocumento"), OracleCommand)
            dtTipoDocumento = db.ExecuteDataSet(sql).Tables(0)
            Return dtTipoDocumento
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Runs any SQL text the caller supplies and returns the first table. ListaDetalles below does
    ''' exactly the same with its own argument.
    ''' </summary>
    Public Function ListaDatos(ByVal SQl As String) As DataTable
        Try
            Dim dtTipoDocumento As New DataTable
            Dim comand As OracleCommand
            comand = CType(db.GetSqlStringCommand(SQl), OracleCommand)
            dtTipoDocumento = db.ExecuteDataSet(comand).Tables(0)
            Return dtTipoDocumento
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The fourth argument of AddOutParameter is the parameter size, so xnum sets the size of the
    ''' output parameter, not its value. The result is whatever the procedure writes into xnum.
    ''' </summary>
    Public Function EliminarLoteUsuarioErrores(xpNidusuario As String, xpVnombrearchivo As String, ByVal xnum As Integer) As Integer
        Try
            Dim sql As OracleCommand
            sql = CType(db.GetStoredProcCommand("EliminarLoteUsuarioErrores"), OracleCommand)
            db.AddInParameter(sql, "pNidusuario", DbType.String, xpNidusuario)
            db.AddInParameter(sql, "pVnombrearchivo", DbType.String, xpVnombrearchivo)
            db.AddOutParameter(sql, "xnum", DbType.Int32, xnum)
            db.ExecuteNonQuery(sql)
            ' CInt on a DBNull output raises InvalidCastException, so the procedure must always
            ' assign xnum.
            Return CInt(db.GetParameterValue(sql, "xnum"))
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ListaDetalles(ByVal sql As String) As DataTable
        Try
            Dim dtListaClinica As New DataTable
            Dim comand As OracleCommand
            comand = CType(db.GetSqlStringCommand(sql), OracleCommand)
            dtListaClinica = db.ExecuteDataSet(comand).Tables(0)
            Return dtListaClinica
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' All eight arguments go in as input parameters of ActualizaFactura under the same names. The
    ''' return value is the count ExecuteNonQuery reports.
    ''' </summary>
    Public Function ActualizaFactura(ByVal v_i_nro_estado As Integer, _
                                    ByVal v_c_observacion As String, _
                                    ByVal v_c_nro_tipo_lote As String, _
                                    ByVal v_c_nro_lote As String, _
                                    ByVal v_c_nro_ruc_presta_servi As String, _
                                    ByVal v_c_nro_sede_presta_servi As String, _
                                    ByVal v_c_nro_tip_docpago As String, _
                                    ByVal v_c_nro_doc_pago As String) As Integer
        Try
            Dim sql As OracleCommand
            sql = CType(db.GetStoredProcCommand("ActualizaFactura"), OracleCommand)
            db.AddInParameter(sql, "v_i_nro_estado", DbType.Int32, v_i_nro_estado)
            db.AddInParameter(sql, "v_c_observacion", DbType.String, v_c_observacion)
            db.AddInParameter(sql, "v_c_nro_tipo_lote", DbType.String, v_c_nro_tipo_lote)
            db.AddInParameter(sql, "v_c_nro_lote", DbType.String, v_c_nro_lote)
            db.AddInParameter(sql, "v_c_nro_ruc_presta_servi", DbType.String, v_c_nro_ruc_presta_servi)
            db.AddInParameter(sql, "v_c_nro_sede_presta_servi", DbType.String, v_c_nro_sede_presta_servi)
            db.AddInParameter(sql, "v_c_nro_tip_docpago", DbType.String, v_c_nro_tip_docpago)
            db.AddInParameter(sql, "v_c_nro_doc_pago", DbType.String, v_c_nro_doc_pago)
            Dim i As Integer = db.ExecuteNonQuery(sql)
            Return i
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Follows the EliminarLoteUsuarioErrores pattern: the v_salida argument only sizes the output
    ''' parameter, and the procedure's written value is returned.
    ''' </summary>
    Public Function InsertaRuta(ByVal v_descripcion As String, _
                                ByVal v_carpeta As String, _
                                ByVal v_salida As Integer) As Integer
        Try
            Dim sql As OracleCommand
            sql = CType(db.GetStoredProcCommand("INSERTA_RUTA"), OracleCommand)
            db.AddInParameter(sql, "v_descripcion", DbType.String, v_descripcion)
            db.AddInParameter(sql, "v_carpeta", DbType.String, v_carpeta)
            db.AddOutParameter(sql, "v_salida", DbType.Int32, v_salida)
            db.ExecuteNonQuery(sql)
            Return CInt(db.GetParameterValue(sql, "v_salida"))
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '----------------------nuevos 28/01/2013-----------------------------------
    Public Function bExisteClinica(ByVal cRUC As String, ByVal cSede As String) As Boolean
        Try
            Dim sql As OracleCommand
            sql = CType(db.GetStoredProcCommand("VExisteClinica"), OracleCommand)
            db.AddInParameter(sql, "pRUC", DbType.String, cRUC)
            ' Long.Parse runs before any database call. An empty or non-numeric sede throws
            ' FormatException here, while "005" becomes 5.
            db.AddInParameter(sql, "pID", DbType.Int64, Long.Parse(cSede))
            ' The 1 is the size of the Int16 output. The procedure's answer replaces it after
            ' execution.
            db.AddOutParameter(sql, "pResultado", DbType.Int16, 1)
            db.ExecuteNonQuery(sql)
            Dim Resultado As Integer = CInt(db.GetParameterValue(sql, "pResultado"))

            ' Only a result of exactly 1 gives True; 0 or any other value gives False.
            If Resultado = 1 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Mirrors bExisteClinica with the b_clinica_trabaja_con_trama_9 procedure. The sede is parsed
    ''' to Int64 the same way, and True is returned only when pResultado comes back as 1.
    ''' </summary>
    Public Function b_clinica_trabaja_con_trama_9(ByVal s_RUC As String, ByVal s_SEDE As String) As Boolean
        Try
            Dim sql As OracleCommand
            sql = CType(db.GetStoredProcCommand("b_clinica_trabaja_con_trama_9"), OracleCommand)
            db.AddInParameter(sql, "pRUC", DbType.String, s_RUC)
            db.AddInParameter(sql, "pID", DbType.Int64, Long.Parse(s_SEDE))
            db.AddOutParameter(sql, "pResultado", DbType.Int16, 1)
            db.ExecuteNonQuery(sql)
            Dim Resultado As Integer = CInt(db.GetParameterValue(sql, "pResultado"))
            If Resultado = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    '-------------------------------------------------------------------------------------------------------------------
End Class
