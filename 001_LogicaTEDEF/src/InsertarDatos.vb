Imports System.Data.OracleClient
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Oracle
''' <summary>
''' Wraps the Oracle stored procedures for loading a billing batch: batch and error records, invoice
''' header and detail lines, duplicate checks and the supplier-document interface. Every failing
''' database call appends one line to InsertarDatos.txt under pathLog and then rethrows.
''' </summary>
Public Class InsertarDatos
    ''' <summary>
    ''' db serves every procedure in this class except POS5I900, which runs on db2.
    ''' </summary>
    Public db As Database = Nothing, db2 As Database = Nothing, db3 As Database = Nothing
    ''' <summary>
    ''' Every catch block in this class appends to pathLog &amp; "\InsertarDatos.txt", and the two
    ''' lookup helpers near the end write their own files in the same folder. The folder must
    ''' therefore exist before any method runs, or the logging step throws instead of recording the
    ''' database error.
    ''' </summary>
    Public pathLog As String
    Public s_ruta_lotes As String

    ''' <summary>
    ''' Connection that carries the batch transaction. iniTrTEDEF creates and opens it from db, and
    ''' endTrTEDEF closes it and sets it to Nothing. Nothing else in the class closes it, so it
    ''' stays open for as long as trTEDEF is in use.
    ''' </summary>
    Public cnTEDEF As OracleConnection
    ''' <summary>
    ''' Handed to db.ExecuteNonQuery by each insert that checks bIniTrTEDEF. Commit and rollback
    ''' happen on this object outside the class, between iniTrTEDEF and endTrTEDEF.
    ''' </summary>
    Public trTEDEF As OracleTransaction
    ''' <summary>
    ''' When True, the insert methods pass trTEDEF so their rows join the open batch transaction.
    ''' </summary>
    Public bIniTrTEDEF As Boolean = False
    ''' <summary>
    ''' Set True when the transaction starts and False when starting it fails.
    ''' </summary>
    Public bProcesTEDEFOK As Boolean = True
    ''' <summary>
    ''' Opened from db2, the same database execSP_POS5I900 uses. That method still runs through
    ''' db2.ExecuteNonQuery(cmd), which takes a connection of its own rather than this one.
    ''' </summary>
    Public cnINSUNIX As OracleConnection
    ''' <summary>
    ''' Begun by iniTrINSUNIX and disposed by endTrINSUNIX. As with trTEDEF, committing or rolling
    ''' it back is left to the code that drives the batch.
    ''' </summary>
    Public trINSUNIX As OracleTransaction
    ''' <summary>
    ''' When True, iniTrINSUNIX has run; the shown methods do not pass trINSUNIX to any call.
    ''' </summary>
    Public bIniTrINSUNIX As Boolean = False
    ''' <summary>
    ''' Same pattern as bProcesTEDEFOK, but for the second transaction: True once iniTrINSUNIX has
    ''' opened its connection and begun trINSUNIX, and False when either step throws.
    ''' </summary>
    Public bProcesINSUNIXOK As Boolean = True

    ''' <summary>
    ''' Each Database is created only when its connection string is non-empty. The others stay
    ''' Nothing, and any method that reaches them fails with a null reference.
    ''' </summary>
    Sub New(ByVal csOracle As String, ByVal csOracle_2 As String, ByVal csOracleVTime As String, ByVal pathLog As String, ByVal s_ruta_lotes As String)
        ' Inside this constructor the name pathLog refers to the parameter, so Me. is needed to
        ' reach the field. The catch block below writes its log line using the parameter value.
        Me.pathLog = pathLog
        ' Same shadowing as pathLog. Without Me. the assignment would copy the parameter onto
        ' itself and leave the field Nothing.
        Me.s_ruta_lotes = s_ruta_lotes
        Try
            ' In Visual Basic a Nothing string compares equal to "", so both an empty and a
            ' missing connection string skip creation and leave db as Nothing.
            If Not csOracle = "" Then
                ' OracleDatabase keeps the connection string and the provider factory; no
                ' connection is opened here. A wrong password or host therefore surfaces on the
                ' first command or in iniTrTEDEF, not in this constructor.
                db = New Oracle.OracleDatabase(csOracle)
            End If

            If Not csOracle_2 = "" Then
                ' db2 serves execSP_POS5I900 and the INSUNIX transaction. An empty csOracle_2 is
                ' workable only while neither of those is called.
                db2 = New Oracle.OracleDatabase(csOracle_2)
            End If

            If Not csOracleVTime = "" Then
                db3 = New Oracle.OracleDatabase(csOracleVTime)
            End If

        Catch ex As Exception
            ' Creation stops at the first failure, which is logged (without the connection
            ' strings, as they hold the credentials) and rethrown.
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("Surgieron errores al intentar conectarse a la Base de Datos <InsertarDatos.Oracle>." & ex.Message)
            sw.Close()
            sw = Nothing
            ' Throw with no argument rethrows the caught exception after the log line is written,
            ' so construction fails and the caller receives no object.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Opens a connection from db and starts the transaction that every insert joins while
    ''' bIniTrTEDEF is True. This requires db to exist, so csOracle must have been non-empty.
    ''' </summary>
    Public Sub iniTrTEDEF()
        Try
            cnTEDEF = New OracleConnection
            ' CreateConnection is declared to return DbConnection. Assigning it to an
            ' OracleConnection works because OracleDatabase builds its connections with the
            ' System.Data.OracleClient provider. The connection comes back closed.
            cnTEDEF = db.CreateConnection
            ' Open is the first step that actually contacts the server, so a wrong csOracle fails
            ' here. When it does, the catch below leaves both flags False.
            cnTEDEF.Open()
            ' trTEDEF belongs to cnTEDEF. Both must stay open until the caller has committed or
            ' rolled back and then called endTrTEDEF.
            trTEDEF = cnTEDEF.BeginTransaction()
            ' Within this class bIniTrTEDEF becomes True only after BeginTransaction has returned,
            ' so an insert that sees the flag also finds trTEDEF set.
            bIniTrTEDEF = True
            bProcesTEDEFOK = True

        Catch ex As Exception
            ' When the connection or the transaction fails, both flags go False. Inserts made
            ' afterwards then run without trTEDEF and commit one call at a time.
            bProcesTEDEFOK = False
            bIniTrTEDEF = False
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Commit and rollback are not done here; the caller must finish trTEDEF first. trTEDEF is
    ''' disposed before any null check, so calling this without a prior iniTrTEDEF throws a null
    ''' reference.
    ''' </summary>
    Public Sub endTrTEDEF()
        trTEDEF.Dispose()
        If cnTEDEF Is Nothing Then
            'No realiza Nada
        Else
            ' Only an open connection is closed. A connection in any other state is simply
            ' released by the assignment below.
            If cnTEDEF.State = ConnectionState.Open Then
                cnTEDEF.Close()
            End If
            ' Clearing the reference makes the next iniTrTEDEF build a fresh connection from db
            ' instead of reusing this one.
            cnTEDEF = Nothing
        End If
        ' Clearing the flag sends later inserts back to committing one call at a time.
        bIniTrTEDEF = False
    End Sub

    ''' <summary>
    ''' Opens a connection from db2 and starts trINSUNIX. This requires a non-empty csOracle_2.
    ''' </summary>
    Public Sub iniTrINSUNIX()
        Try
            cnINSUNIX = New OracleConnection
            ' Same cast as in iniTrTEDEF. The connection comes from db2, so a missing csOracle_2
            ' makes this line throw a null reference, which the catch below turns into False flags
            ' before rethrowing.
            cnINSUNIX = db2.CreateConnection
            ' Opening contacts the server behind csOracle_2. A failure here leaves bIniTrINSUNIX
            ' False.
            cnINSUNIX.Open()
            ' trINSUNIX belongs to cnINSUNIX. Both must stay open until the caller has finished
            ' the transaction and called endTrINSUNIX.
            trINSUNIX = cnINSUNIX.BeginTransaction()
            ' Set only after the transaction exists, in the same order used for the TEDEF flags.
            bIniTrINSUNIX = True
            bProcesINSUNIXOK = True

        Catch ex As Exception
            bProcesINSUNIXOK = False
            bIniTrINSUNIX = False
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Like endTrTEDEF: the caller must commit or roll back trINSUNIX first, and a missing
    ''' iniTrINSUNIX makes the Dispose call throw.
    ''' </summary>
    Public Sub endTrINSUNIX()
        trINSUNIX.Dispose()
        If cnINSUNIX Is Nothing Then
            'No realiza Nada
        Else
            ' As in endTrTEDEF, only an open connection is closed, and the reference is dropped in
            ' every case.
            If cnINSUNIX.State = ConnectionState.Open Then
                cnINSUNIX.Close()
            End If
            cnINSUNIX = Nothing
        End If
        ' After this, iniTrINSUNIX must run again before the flag is True.
        bIniTrINSUNIX = False
    End Sub

    ''' <summary>
    ''' Records an uploaded batch file for the user and returns the value the procedure places in
    ''' p_nitem.
    ''' </summary>
    Public Function InsertaLotesxUsuario(ByVal NIDUSUARIO As Long, ByVal V_NOMBRE_ARCHIVO As String, ByVal V_RUTA_ARCHIVO_PC_CLIENTE As String, ByVal TAMANIO_ARCHIO_BYTES As Double, ByVal N_ITEM As Integer) As Integer
        Try
            ' GetStoredProcCommand makes the command a stored-procedure call, and
            ' System.Data.OracleClient binds its parameters by name. Each name below must
            ' therefore match an argument of INSERTA_WEB_LOTES_X_USUARIO exactly, while their
            ' order does not matter.
            Dim cmd As OracleCommand = db.GetStoredProcCommand("INSERTA_WEB_LOTES_X_USUARIO")
            ' NIDUSUARIO is a Long but is bound with DbType.String, so a user id of 1234 travels
            ' as the text "1234". The error method below binds the same id the same way.
            db.AddInParameter(cmd, "p_nidusuario", DbType.String, NIDUSUARIO)
            db.AddInParameter(cmd, "p_vnombrearchivo", DbType.String, V_NOMBRE_ARCHIVO)
            db.AddInParameter(cmd, "p_vrutaarchivopccliente", DbType.String, V_RUTA_ARCHIVO_PC_CLIENTE)
            ' The file size is passed as Double, so sizes beyond the Int32 range still fit.
            db.AddInParameter(cmd, "p_tamanioarchivobites", DbType.Double, TAMANIO_ARCHIO_BYTES)
            ' The incoming N_ITEM only sets the size of the out parameter and never reaches the
            ' procedure. The value returned is read back from p_nitem after execution.
            db.AddOutParameter(cmd, "p_nitem", DbType.Int32, N_ITEM)

            ' While a batch transaction is open, the row is written on trTEDEF and commits or
            ' rolls back with the rest of the batch. Otherwise the call commits on its own.
            If bIniTrTEDEF Then
                ' With a transaction, Enterprise Library runs the command on the transaction's
                ' connection, cnTEDEF, instead of taking a new one from db.
                db.ExecuteNonQuery(cmd, trTEDEF)
            Else
                ' Without a transaction, a connection is opened for this one call and closed
                ' afterwards. The row is committed by the time the call returns.
                db.ExecuteNonQuery(cmd)
            End If

            ' GetParameterValue returns Object, and the assignment converts it to Integer. A null
            ' p_nitem makes that conversion throw, and the catch below logs and rethrows.
            N_ITEM = db.GetParameterValue(cmd, "p_nitem")
            cmd = Nothing

            Return N_ITEM
        Catch ex As Exception
            ' The writer appends to the file and creates it when missing. If the folder in pathLog
            ' does not exist, the writer itself throws, and that exception replaces the original
            ' one.
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            ' Only ex.Message is written, so the log line holds the provider's text without a
            ' stack trace.
            sw.WriteLine("InsertaLotesxUsuario - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Writes one validation problem found in an uploaded file through INSERTA_WEB_LOTES_X_USR_ERR.
    ''' The problem is placed by row (FILA), field (CAMPO) and digit count, alongside the raw line
    ''' and the offending value. The invoice identifiers go as text and every position as Int32.
    ''' </summary>
    Public Function InsertaLotesxUsuarioError(ByVal NIDUSUARIO As Long, ByVal NITEMCAB As Integer, ByVal NIDERROR As Integer, ByVal RUC As String, ByVal SEDE As String, ByVal TIPO_DOCPAGO As String, ByVal NRO_DOCPAGO As String, ByVal PRESTACION As String, ByVal OBSERVACIONES As String, ByVal LINEA_DE_DATOS As String, ByVal DIGITOS As Integer, ByVal FILA As Integer, ByVal CAMPO As Integer, ByVal DATO As String) As Integer
        Try
            ' Parameters are bound by name, so their order below does not need to follow the
            ' procedure's argument order.
            Dim cmd As OracleCommand = db.GetStoredProcCommand("INSERTA_WEB_LOTES_X_USR_ERR")
            db.AddInParameter(cmd, "p_nidusuario", DbType.String, NIDUSUARIO)
            db.AddInParameter(cmd, "p_nitemcab", DbType.Int32, NITEMCAB)
            db.AddInParameter(cmd, "p_niderror", DbType.Int32, NIDERROR)
            db.AddInParameter(cmd, "p_ruc", DbType.String, RUC)
            db.AddInParameter(cmd, "p_sede", DbType.String, SEDE)
            db.AddInParameter(cmd, "p_tipo_docpago", DbType.String, TIPO_DOCPAGO)
            db.AddInParameter(cmd, "p_nro_docpago", DbType.String, NRO_DOCPAGO)
            db.AddInParameter(cmd, "p_prestacion", DbType.String, PRESTACION)
            db.AddInParameter(cmd, "p_observaciones", DbType.String, OBSERVACIONES)
            db.AddInParameter(cmd, "p_linea_de_datos", DbType.String, LINEA_DE_DATOS)
            db.AddInParameter(cmd, "p_digitos", DbType.Int32, DIGITOS)
            db.AddInParameter(cmd, "p_fila", DbType.Int32, FILA)
            db.AddInParameter(cmd, "p_campo", DbType.Int32, CAMPO)
            db.AddInParameter(cmd, "p_dato", DbType.String, DATO)

            ' Same transaction rule as InsertaLotesxUsuario.
            If bIniTrTEDEF Then
                db.ExecuteNonQuery(cmd, trTEDEF)
            Else
                db.ExecuteNonQuery(cmd)
            End If

            cmd = Nothing
        Catch ex As Exception
            ' The label in the log line names this method, which separates its failures from those
            ' of InsertaLotesxUsuario in the shared file.
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("InsertaLotesxUsuarioError - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes one invoice header through the procedure InsertaFactura. Dates and times are passed
    ''' as the caller's text, the service count as Int32 and every amount as Double. The procedure
    ''' therefore receives date strings in whatever layout the caller built.
    ''' </summary>
    Public Function InsertaFactura(ByVal D_FEC_ENVIO As String, _
                                   ByVal D_HORA_ENVIO As String, _
                                   ByVal C_NRO_TIPO_LOTE As String, _
                                   ByVal C_NRO_LOTE As String, _
                                   ByVal C_NRO_ENTIDAD_FINANCIA As String, _
                                   ByVal C_NRO_RUC_PRESTA_SERVI As String, _
                                   ByVal C_NRO_SEDE_PRESTA_SERVI As String, _
                                   ByVal C_NRO_TIP_DOCPAGO As String, _
                                   ByVal C_NRO_DOC_PAGO As String, _
                                   ByVal C_TIP_ENTIDA_FACTURA As String, _
                                   ByVal C_FEC_EMISION As String, _
                                   ByVal C_NRO_MECAPAGO As String, _
                                   ByVal I_CANT_SERVI_PRESTA As Integer, _
                                   ByVal C_FEC_INI_PERI_PACTA As String, _
                                   ByVal F_MONTO_PREPACTADO As Double, _
                                   ByVal C_NRO_TIPOMONEDA As String, _
                                   ByVal F_MONTO_NETO As Double, _
                                   ByVal F_IGV_MONTO As Double, _
                                   ByVal F_MONTO_TOTAL As Double, _
                                   ByVal C_NRO_TIPDOC_REF As String, _
                                   ByVal C_NRO_DOCREF As String, _
                                   ByVal C_IND_GLOB_DOCFAC As String, _
                                   ByVal C_FEC_RECEP_TRANSA As String, _
                                   ByVal D_FEC_RECEP_DOC As String, _
                                   ByVal C_COD_SEPS_ENTI_PRESTASERVI As String, _
                                   ByVal C_NRO_RECEP_EPS As String) As Integer

        Try
            ' The detail methods below take the same RUC, site, payment-document type and number
            ' as their first four values. Those are also the four values ValidaExisteFactura
            ' checks.
            Dim cmd As OracleCommand = db.GetStoredProcCommand("InsertaFactura")
            db.AddInParameter(cmd, "d_fec_envio", DbType.String, D_FEC_ENVIO)
            db.AddInParameter(cmd, "d_hora_envio", DbType.String, D_HORA_ENVIO)
            db.AddInParameter(cmd, "c_nro_tipo_lote", DbType.String, C_NRO_TIPO_LOTE)
            db.AddInParameter(cmd, "c_nro_lote", DbType.String, C_NRO_LOTE)
            db.AddInParameter(cmd, "c_nro_entidad_financia", DbType.String, C_NRO_ENTIDAD_FINANCIA)
            db.AddInParameter(cmd, "c_nro_ruc_presta_servi", DbType.String, C_NRO_RUC_PRESTA_SERVI)
            db.AddInParameter(cmd, "c_nro_sede_presta_servi", DbType.String, C_NRO_SEDE_PRESTA_SERVI)
            db.AddInParameter(cmd, "c_nro_tip_docpago", DbType.String, C_NRO_TIP_DOCPAGO)
            db.AddInParameter(cmd, "c_nro_doc_pago", DbType.String, C_NRO_DOC_PAGO)
            db.AddInParameter(cmd, "c_tip_entida_factura", DbType.String, C_TIP_ENTIDA_FACTURA)
            db.AddInParameter(cmd, "c_fec_emision", DbType.String, C_FEC_EMISION)
            db.AddInParameter(cmd, "c_nro_mecapago", DbType.String, C_NRO_MECAPAGO)
            ' The number of services is an Integer and is bound as Int32, the only integer among
            ' the header values.
            db.AddInParameter(cmd, "i_cant_servi_presta", DbType.Int32, I_CANT_SERVI_PRESTA)
            db.AddInParameter(cmd, "c_fec_ini_peri_pacta", DbType.String, C_FEC_INI_PERI_PACTA)
            ' Amounts travel as Double, so a value like 118.3 is sent as the nearest binary
            ' fraction rather than as an exact decimal.
            db.AddInParameter(cmd, "f_monto_prepactado", DbType.Double, F_MONTO_PREPACTADO)
            db.AddInParameter(cmd, "c_nro_tipomoneda", DbType.String, C_NRO_TIPOMONEDA)
            db.AddInParameter(cmd, "f_monto_neto", DbType.Double, F_MONTO_NETO)
            db.AddInParameter(cmd, "f_igv_monto", DbType.Double, F_IGV_MONTO)
            db.AddInParameter(cmd, "f_monto_total", DbType.Double, F_MONTO_TOTAL)
            db.AddInParameter(cmd, "c_nro_tipdoc_ref", DbType.String, C_NRO_TIPDOC_REF)
            db.AddInParameter(cmd, "c_nro_docref", DbType.String, C_NRO_DOCREF)
            db.AddInParameter(cmd, "c_ind_glob_docfac", DbType.String, C_IND_GLOB_DOCFAC)
            db.AddInParameter(cmd, "c_fec_recep_transa", DbType.String, C_FEC_RECEP_TRANSA)
            db.AddInParameter(cmd, "d_fec_recep_doc", DbType.String, D_FEC_RECEP_DOC)
            db.AddInParameter(cmd, "c_cod_seps_enti_prestaservi", DbType.String, C_COD_SEPS_ENTI_PRESTASERVI)
            db.AddInParameter(cmd, "c_nro_recep_eps", DbType.String, C_NRO_RECEP_EPS)

            ' The value returned is the count ExecuteNonQuery reports, not a generated key.
            Dim resultado As Integer
            ' Same transaction rule; the header row and its detail rows stand or fall together
            ' only while bIniTrTEDEF is True.
            If bIniTrTEDEF Then
                ' While the batch transaction is open, the header and its detail rows share
                ' cnTEDEF, so a later rollback removes all of them together.
                resultado = db.ExecuteNonQuery(cmd, trTEDEF)
            Else
                resultado = db.ExecuteNonQuery(cmd)
            End If

            Return resultado
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("InsertaFactura - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes one attention line of an invoice through InsertaDetalleFac: patient names, birth date
    ''' and sex, authorisation documents, hospital stay and payment amounts. The stay length is
    ''' Int32, the amounts are Double, and every date and code is text.
    ''' </summary>
    Public Function InsertaDetalleFActura(ByVal C_NRO_RUC_PRESTA_SERVI As String, _
                                          ByVal C_NRO_SEDE_PRESTA_SERVI As String, _
                                          ByVal C_NRO_TIP_DOCPAGO As String, _
                                          ByVal C_NRO_DOC_PAGO As String, _
                                          ByVal I_NRO_CORRELA_PRESTA As Integer, _
                                          ByVal C_COD_ENTI_VINCU As String, _
                                          ByVal C_COD_SEGURO_PACI As String, _
                                          ByVal C_NRO_TIP_AFILIA As String, _
                                          ByVal C_NRO_HISTO_CLINI As String, _
                                          ByVal C_COD_DOC_AUTORI_PRESTA As String, _
                                          ByVal C_NRO_DOC_AUTORI_PRESTA As String, _
                                          ByVal C_COD_DOC_AUTORIPRESTA_SEGUN As String, _
                                          ByVal C_NRO_DOC_AUTORIPRESTA_SEGUN As String, _
                                          ByVal C_NRO_AUTOGENERA_AUTORI As String, _
                                          ByVal C_CODTIP_SERV_PRESTA As String, _
                                          ByVal C_CODTIP_ORI_SERV_PRESTA As String, _
                                          ByVal C_NRO_CLASI_PRESTA As String, _
                                          ByVal C_CODTIP_COBERTURA As String, _
                                          ByVal C_COD_COBERTURA As String, _
                                          ByVal C_FEC_INI_PRESTA As String, _
                                          ByVal C_HORA_INI_PRESTA As String, _
                                          ByVal C_COD_RESP_PRESTA As String, _
                                          ByVal C_NRO_RESP_PRESTA As String, _
                                          ByVal C_COD_ESPECIALIDAD As String, _
                                          ByVal C_NRO_RUC_ENTI_REFE As String, _
                                          ByVal C_FEC_TRANSFERENCIA As String, _
                                          ByVal C_CODTIP_HOSPI As String, _
                                          ByVal C_FEC_ING_HOSPI As String, _
                                          ByVal C_FEC_EGRE_HOSPI As String, _
                                          ByVal C_CODTIP_EGRE_HOSPI As String, _
                                          ByVal I_NRO_DIAS_ESTANCIA As Integer, _
                                          ByVal F_PAGO_FIJO As Double, _
                                          ByVal F_PAGO_VARIABLE As Double, _
                                          ByVal F_MONTOS_CUBIERTOS As Double, _
                                          ByVal C_NRO_RUC_PROVE As String, _
                                          ByVal C_NRO_SEDE_PROVE As String, _
                                          ByVal C_COD_PRESTA_ORIGEN As String, _
                                          ByVal C_NRO_RUC_ORIGEN_PRESTA As String, _
                                          ByVal C_COD_SEDE_ORIGEN_PRESTA As String, _
                                          ByVal F_MONTO_PRE_PACTADO As Double, _
                                          ByVal C_APATERNO_PACI As String, _
                                          ByVal C_AMATERNO_PACI As String, _
                                          ByVal C_NOMBRES_PACI As String, _
                                          ByVal C_NRO_ESTA_PACI As String, _
                                          ByVal C_FEC_NACI_PACI As String, _
                                          ByVal C_NRO_SEXO As String, _
                                          ByVal C_COD_FILIACION As String, _
                                          ByVal C_NRO_RECEPCION As String, _
                                          ByVal SECCION As String, _
                                          ByVal NRO_POLIZA As String, _
                                          ByVal NRO_CERTIFICADO As String) As Integer
        Try
            Dim cmd As OracleCommand = db.GetStoredProcCommand("InsertaDetalleFac")

            ' The first four values repeat the header key that InsertaFactura was given, which
            ' ties this line to its invoice.
            db.AddInParameter(cmd, "iC_NRO_RUC_PRESTA_SERVI", DbType.String, C_NRO_RUC_PRESTA_SERVI)
            db.AddInParameter(cmd, "iC_NRO_SEDE_PRESTA_SERVI", DbType.String, C_NRO_SEDE_PRESTA_SERVI)
            db.AddInParameter(cmd, "iC_NRO_TIP_DOCPAGO", DbType.String, C_NRO_TIP_DOCPAGO)
            db.AddInParameter(cmd, "iC_NRO_DOC_PAGO", DbType.String, C_NRO_DOC_PAGO)
            ' The correlative is an Integer but is bound as DbType.String, so 5 arrives as "5".
            ' The other detail methods bind their correlatives as Int32.
            db.AddInParameter(cmd, "iI_NRO_CORRELA_PRESTA", DbType.String, I_NRO_CORRELA_PRESTA)
            db.AddInParameter(cmd, "iC_COD_ENTI_VINCU", DbType.String, C_COD_ENTI_VINCU)
            db.AddInParameter(cmd, "iC_COD_SEGURO_PACI", DbType.String, C_COD_SEGURO_PACI)
            db.AddInParameter(cmd, "iC_NRO_TIP_AFILIA", DbType.String, C_NRO_TIP_AFILIA)
            db.AddInParameter(cmd, "iC_NRO_HISTO_CLINI", DbType.String, C_NRO_HISTO_CLINI)
            db.AddInParameter(cmd, "iC_COD_DOC_AUTORI_PRESTA", DbType.String, C_COD_DOC_AUTORI_PRESTA)
            db.AddInParameter(cmd, "iC_NRO_DOC_AUTORI_PRESTA", DbType.String, C_NRO_DOC_AUTORI_PRESTA)
            db.AddInParameter(cmd, "iC_COD_DOC_AUTORIPRESTA_SEGUN", DbType.String, C_COD_DOC_AUTORIPRESTA_SEGUN)
            db.AddInParameter(cmd, "iC_NRO_DOC_AUTORIPRESTA_SEGUN", DbType.String, C_NRO_DOC_AUTORIPRESTA_SEGUN)
            db.AddInParameter(cmd, "iC_NRO_AUTOGENERA_AUTORI", DbType.String, C_NRO_AUTOGENERA_AUTORI)
            db.AddInParameter(cmd, "iC_CODTIP_SERV_PRESTA", DbType.String, C_CODTIP_SERV_PRESTA)
            db.AddInParameter(cmd, "iC_CODTIP_ORI_SERV_PRESTA", DbType.String, C_CODTIP_ORI_SERV_PRESTA)
            db.AddInParameter(cmd, "iC_NRO_CLASI_PRESTA", DbType.String, C_NRO_CLASI_PRESTA)
            db.AddInParameter(cmd, "iC_CODTIP_COBERTURA", DbType.String, C_CODTIP_COBERTURA)
            db.AddInParameter(cmd, "iC_COD_COBERTURA", DbType.String, C_COD_COBERTURA)
            db.AddInParameter(cmd, "iC_FEC_INI_PRESTA", DbType.String, C_FEC_INI_PRESTA)
            db.AddInParameter(cmd, "iC_HORA_INI_PRESTA", DbType.String, C_HORA_INI_PRESTA)
            db.AddInParameter(cmd, "iC_COD_RESP_PRESTA", DbType.String, C_COD_RESP_PRESTA)
            db.AddInParameter(cmd, "iC_NRO_RESP_PRESTA", DbType.String, C_NRO_RESP_PRESTA)
            db.AddInParameter(cmd, "iC_COD_ESPECIALIDAD", DbType.String, C_COD_ESPECIALIDAD)
            db.AddInParameter(cmd, "iC_NRO_RUC_ENTI_REFE", DbType.String, C_NRO_RUC_ENTI_REFE)
            db.AddInParameter(cmd, "iC_FEC_TRANSFERENCIA", DbType.String, C_FEC_TRANSFERENCIA)
            db.AddInParameter(cmd, "iC_CODTIP_HOSPI", DbType.String, C_CODTIP_HOSPI)
            db.AddInParameter(cmd, "iC_FEC_ING_HOSPI", DbType.String, C_FEC_ING_HOSPI)
            db.AddInParameter(cmd, "iC_FEC_EGRE_HOSPI", DbType.String, C_FEC_EGRE_HOSPI)
            db.AddInParameter(cmd, "iC_CODTIP_EGRE_HOSPI", DbType.String, C_CODTIP_EGRE_HOSPI)
            ' Days of stay go as Int32; the payment and coverage amounts that follow go as Double.
            db.AddInParameter(cmd, "iI_NRO_DIAS_ESTANCIA", DbType.Int32, I_NRO_DIAS_ESTANCIA)
            db.AddInParameter(cmd, "iF_PAGO_FIJO", DbType.Double, F_PAGO_FIJO)
            db.AddInParameter(cmd, "iF_PAGO_VARIABLE", DbType.Double, F_PAGO_VARIABLE)
            db.AddInParameter(cmd, "iF_MONTOS_CUBIERTOS", DbType.Double, F_MONTOS_CUBIERTOS)
            db.AddInParameter(cmd, "iC_NRO_RUC_PROVE", DbType.String, C_NRO_RUC_PROVE)
            db.AddInParameter(cmd, "iC_NRO_SEDE_PROVE", DbType.String, C_NRO_SEDE_PROVE)
            db.AddInParameter(cmd, "iC_COD_PRESTA_ORIGEN", DbType.String, C_COD_PRESTA_ORIGEN)
            db.AddInParameter(cmd, "iC_NRO_RUC_ORIGEN_PRESTA", DbType.String, C_NRO_RUC_ORIGEN_PRESTA)
            db.AddInParameter(cmd, "iC_COD_SEDE_ORIGEN_PRESTA", DbType.String, C_COD_SEDE_ORIGEN_PRESTA)
            ' Like the header's agreed amount, this is passed as Double.
            db.AddInParameter(cmd, "iF_MONTO_PRE_PACTADO", DbType.Double, F_MONTO_PRE_PACTADO)
            db.AddInParameter(cmd, "iC_APATERNO_PACI", DbType.String, C_APATERNO_PACI)
            db.AddInParameter(cmd, "iC_AMATERNO_PACI", DbType.String, C_AMATERNO_PACI)
            db.AddInParameter(cmd, "iC_NOMBRES_PACI", DbType.String, C_NOMBRES_PACI)
            db.AddInParameter(cmd, "iC_NRO_ESTA_PACI", DbType.String, C_NRO_ESTA_PACI)
            db.AddInParameter(cmd, "iC_FEC_NACI_PACI", DbType.String, C_FEC_NACI_PACI)
            db.AddInParameter(cmd, "iC_NRO_SEXO", DbType.String, C_NRO_SEXO)
            db.AddInParameter(cmd, "iC_COD_FILIACION", DbType.String, C_COD_FILIACION)
            ' The reception number is the last value taken as is. The three values after it go
            ' through the "-1" check described below.
            db.AddInParameter(cmd, "iC_NRO_RECEPCION", DbType.String, C_NRO_RECEPCION)

            ' "-1" marks these three fields as absent and is sent as a database null. The match is
            ' exact, so " -1" or an empty string goes through as text.
            db.AddInParameter(cmd, "iSECCION", DbType.String, IIf(SECCION = "-1", DBNull.Value, SECCION))
            db.AddInParameter(cmd, "iNRO_POLIZA", DbType.String, IIf(NRO_POLIZA = "-1", DBNull.Value, NRO_POLIZA))
            db.AddInParameter(cmd, "iNRO_CERTIFICADO", DbType.String, IIf(NRO_CERTIFICADO = "-1", DBNull.Value, NRO_CERTIFICADO))

            Dim resultado As Integer
            If bIniTrTEDEF Then
                ' Joins trTEDEF under the same flag check as the header insert, so detail and
                ' header commit or roll back together.
                resultado = db.ExecuteNonQuery(cmd, trTEDEF)
            Else
                resultado = db.ExecuteNonQuery(cmd)
            End If

            Return resultado
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("InsertaDetalleFActura - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes one service or procedure line through insertaserviciosprocedimientos. It is keyed by
    ''' the invoice's four header values plus C_NRO_CORRELA_PRESTA, which picks the attention, and
    ''' C_NRO_CORRELA_SERVIPROC, which numbers the service inside it.
    ''' </summary>
    Public Function InsertaServiciosProcedimientos(ByVal C_NRO_RUC_PRESTA_SERVI As String, _
                                                   ByVal C_NRO_SEDE_PRESTA_SERVI As String, _
                                                   ByVal C_NRO_TIP_DOCPAGO As String, _
                                                   ByVal C_NRO_DOC_PAGO As String, _
                                                   ByVal C_NRO_CORRELA_PRESTA As Integer, _
                                                   ByVal C_NRO_CORRELA_SERVIPROC As Integer, _
                                                   ByVal C_TIP_CLASI_GASTOS As String, _
                                                   ByVal C_COD_CLASI_GASTOS As String, _
                                                   ByVal C_TIP_RESP_PRESTA As String, _
                                                   ByVal C_NRO_RESP_PRESTA As String, _
                                                   ByVal C_FEC_PROCE_COMPLE As String, _
                                                   ByVal C_TIP_DOC_AUTORI_PRESTA As String, _
                                                   ByVal C_NRO_DOC_AUTORIZA As String, _
                                                   ByVal I_NRO_VECES_SERVPRESTA As Integer, _
                                                   ByVal F_MONTO_UNITARIO As Double, _
                                                   ByVal F_PAGO_SERV_COMPLE As Double, _
                                                   ByVal F_MONTO_CUBRE_SERVPROC_COMPLE As Double, _
                                                   ByVal F_MONTO_NOCUBRE_SERV_COMPLE As Double, _
                                                   ByVal C_COD_CATA_ESTA_PROCE As String, _
                                                   ByVal C_COD_DIAGNOSTICO As String, _
                                                   ByVal C_COD_DOC_SUSTENTA_COMPLE As String, _
                                                   ByVal C_NRO_DOC_SUSTENTA_COMPLE As String, _
                                                   ByVal C_NRO_RUC_PRESTA_SERV_COMPLE As String, _
                                                   ByVal F_NRO_CANCELA1 As Double, _
                                                   ByVal F_NRO_CANCELA2 As Double, _
                                                   ByVal C_NRO_RUBRO_SERVI As String, _
                                                   ByVal C_COD_CACENLA3 As String, _
                                                   ByVal C_NRO_RECEP_EPS As String) As Integer
        Try
            Dim cmd As OracleCommand = db.GetStoredProcCommand("insertaserviciosprocedimientos")

            db.AddInParameter(cmd, "c_nro_ruc_presta_servi", DbType.String, C_NRO_RUC_PRESTA_SERVI)
            db.AddInParameter(cmd, "c_nro_sede_presta_servi", DbType.String, C_NRO_SEDE_PRESTA_SERVI)
            db.AddInParameter(cmd, "c_nro_tip_docpago", DbType.String, C_NRO_TIP_DOCPAGO)
            db.AddInParameter(cmd, "c_nro_doc_pago", DbType.String, C_NRO_DOC_PAGO)
            ' Both correlatives are bound as Int32, unlike InsertaDetalleFActura, which sends its
            ' attention correlative as text.
            db.AddInParameter(cmd, "C_NRO_CORRELA_PRESTA", DbType.Int32, C_NRO_CORRELA_PRESTA)
            db.AddInParameter(cmd, "c_nro_correla_serviproc", DbType.Int32, C_NRO_CORRELA_SERVIPROC)
            db.AddInParameter(cmd, "C_TIP_CLASI_GASTOS", DbType.String, C_TIP_CLASI_GASTOS)
            db.AddInParameter(cmd, "c_cod_clasi_gastos", DbType.String, C_COD_CLASI_GASTOS)
            db.AddInParameter(cmd, "C_TIP_RESP_PRESTA", DbType.String, C_TIP_RESP_PRESTA)
            db.AddInParameter(cmd, "c_nro_resp_presta", DbType.String, C_NRO_RESP_PRESTA)
            ' This is the only value in this method bound as DbType.Date. The other dates here
            ' travel as DbType.String.
            db.AddInParameter(cmd, "c_fec_proce_comple", DbType.Date, C_FEC_PROCE_COMPLE)
            db.AddInParameter(cmd, "C_TIP_DOC_AUTORI_PRESTA", DbType.String, C_TIP_DOC_AUTORI_PRESTA)
            db.AddInParameter(cmd, "C_NRO_DOC_AUTORIZA", DbType.String, C_NRO_DOC_AUTORIZA)
            db.AddInParameter(cmd, "i_nro_veces_servpresta", DbType.Int32, I_NRO_VECES_SERVPRESTA)
            ' The unit amount, payment and the covered and uncovered parts are each passed
            ' separately as Double. No sum or check among them is made here.
            db.AddInParameter(cmd, "f_monto_unitario", DbType.Double, F_MONTO_UNITARIO)
            db.AddInParameter(cmd, "f_pago_serv_comple", DbType.Double, F_PAGO_SERV_COMPLE)
            db.AddInParameter(cmd, "f_monto_cubre_servproc_comple", DbType.Double, F_MONTO_CUBRE_SERVPROC_COMPLE)
            db.AddInParameter(cmd, "f_monto_nocubre_serv_comple", DbType.Double, F_MONTO_NOCUBRE_SERV_COMPLE)
            db.AddInParameter(cmd, "c_cod_cata_esta_proce", DbType.String, C_COD_CATA_ESTA_PROCE)
            db.AddInParameter(cmd, "c_cod_diagnostico", DbType.String, C_COD_DIAGNOSTICO)
            db.AddInParameter(cmd, "c_cod_doc_sustenta_comple", DbType.String, C_COD_DOC_SUSTENTA_COMPLE)
            db.AddInParameter(cmd, "c_nro_doc_sustenta_comple", DbType.String, C_NRO_DOC_SUSTENTA_COMPLE)
            db.AddInParameter(cmd, "c_nro_ruc_presta_serv_comple", DbType.String, C_NRO_RUC_PRESTA_SERV_COMPLE)
            ' Both cancellation amounts are Double values passed as given.
            db.AddInParameter(cmd, "f_nro_cancela1", DbType.Double, F_NRO_CANCELA1)
            db.AddInParameter(cmd, "f_nro_cancela2", DbType.Double, F_NRO_CANCELA2)
            ' A blank or all-space rubro is sent as null instead of as an empty string.
            If Trim(C_NRO_RUBRO_SERVI) = "" Then
                db.AddInParameter(cmd, "c_nro_rubro_servi", DbType.String, DBNull.Value)
            Else
                db.AddInParameter(cmd, "c_nro_rubro_servi", DbType.String, C_NRO_RUBRO_SERVI)
            End If


            ' The remaining two codes go as text with no blank check, unlike c_nro_rubro_servi
            ' above.
            db.AddInParameter(cmd, "c_cod_cacenla3", DbType.String, C_COD_CACENLA3)
            db.AddInParameter(cmd, "c_nro_recep_eps", DbType.String, C_NRO_RECEP_EPS)

            Dim resultado As Integer
            If bIniTrTEDEF = True Then
                ' Comparing with = True has the same effect as the plain flag test in the other
                ' inserts.
                resultado = db.ExecuteNonQuery(cmd, trTEDEF)
            Else
                resultado = db.ExecuteNonQuery(cmd)
            End If

            Return resultado
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("InsertaServiciosProcedimientos - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes one product line through insertaproductos. It is keyed by the four header values plus
    ''' the attention correlative and the product correlative, both Int32.
    ''' </summary>
    Public Function InsertaDetalleProductos(ByVal C_NRO_RUC_PRESTA_SERVI As String, _
                                            ByVal C_NRO_SEDE_PRESTA_SERVI As String, _
                                            ByVal C_NRO_TIP_DOCPAGO As String, _
                                            ByVal C_NRO_DOC_PAGO As String, _
                                            ByVal C_NRO_CORRELA_PRESTA As Integer, _
                                            ByVal C_COD_CORRELA_PRODUC As Integer, _
                                            ByVal C_COD_TIPO_PROD As String, _
                                            ByVal C_COD_PRODUCTO As String, _
                                            ByVal I_CANT_PROD As Integer, _
                                            ByVal F_MONTO_UNIT As Double, _
                                            ByVal F_COD_PAGO_PROD As Double, _
                                            ByVal F_MONTO_CUBRE_PROD_FARMA As Double, _
                                            ByVal F_MONTO_NOCUBRE_PROD_FARMA As Double, _
                                            ByVal C_COD_DIAGNOSTICO As String, _
                                            ByVal C_NRO_RUC_FARMA As String, _
                                            ByVal C_PROD_EXCLU_IGV As String, _
                                            ByVal C_NRO_RECEP_EPS As String) As Integer
        Try
            Dim cmd As OracleCommand = db.GetStoredProcCommand("insertaproductos")

            db.AddInParameter(cmd, "c_nro_ruc_presta_servi", DbType.String, C_NRO_RUC_PRESTA_SERVI)
            db.AddInParameter(cmd, "c_nro_sede_presta_servi", DbType.String, C_NRO_SEDE_PRESTA_SERVI)
            db.AddInParameter(cmd, "c_nro_tip_docpago", DbType.String, C_NRO_TIP_DOCPAGO)
            db.AddInParameter(cmd, "c_nro_doc_pago", DbType.String, C_NRO_DOC_PAGO)
            db.AddInParameter(cmd, "c_nro_correla_presta", DbType.Int32, C_NRO_CORRELA_PRESTA)
            db.AddInParameter(cmd, "c_cod_correla_produc", DbType.Int32, C_COD_CORRELA_PRODUC)
            db.AddInParameter(cmd, "c_cod_tipo_prod", DbType.String, C_COD_TIPO_PROD)
            db.AddInParameter(cmd, "c_cod_producto", DbType.String, C_COD_PRODUCTO)
            ' The quantity is Int32, while the unit amount and the payment, covered and uncovered
            ' amounts are Double.
            db.AddInParameter(cmd, "i_cant_prod", DbType.Int32, I_CANT_PROD)
            db.AddInParameter(cmd, "f_monto_unit", DbType.Double, F_MONTO_UNIT)
            db.AddInParameter(cmd, "f_cod_pago_prod", DbType.Double, F_COD_PAGO_PROD)
            db.AddInParameter(cmd, "f_monto_cubre_prod_farma", DbType.Double, F_MONTO_CUBRE_PROD_FARMA)
            db.AddInParameter(cmd, "f_monto_nocubre_prod_farma", DbType.Double, F_MONTO_NOCUBRE_PROD_FARMA)
            ' Only an exactly empty diagnosis code becomes null. Spaces are not trimmed here,
            ' unlike the rubro in InsertaServiciosProcedimientos.
            If C_COD_DIAGNOSTICO = "" Then
                db.AddInParameter(cmd, "c_cod_diagnostico", DbType.String, DBNull.Value)
            Else
                db.AddInParameter(cmd, "c_cod_diagnostico", DbType.String, C_COD_DIAGNOSTICO)
            End If
            ' The pharmacy RUC, the IGV exclusion marker and the reception number go as text
            ' without blank checks.
            db.AddInParameter(cmd, "c_nro_ruc_farma", DbType.String, C_NRO_RUC_FARMA)
            db.AddInParameter(cmd, "c_prod_exclu_igv", DbType.String, C_PROD_EXCLU_IGV)
            db.AddInParameter(cmd, "c_nro_recep_eps", DbType.String, C_NRO_RECEP_EPS)

            Dim resultado As Integer
            If bIniTrTEDEF Then
                ' Joins trTEDEF like the other detail inserts.
                resultado = db.ExecuteNonQuery(cmd, trTEDEF)
            Else
                resultado = db.ExecuteNonQuery(cmd)
            End If

            Return resultado
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("InsertaDetalleProductos - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes one diagnosis for an attention through the procedure insertadiagnsoticos. It is keyed
    ''' by the four header values plus c_cod_corre_atencion.
    ''' </summary>
    Public Function InsertaDetalleDiagnostico(ByVal c_nro_ruc_presta_servi As String, _
                                              ByVal c_nro_sede_presta_servi As String, _
                                              ByVal c_nro_tip_docpago As String, _
                                              ByVal c_nro_doc_pago As String, _
                                              ByVal c_cod_corre_atencion As Integer, _
                                              ByVal c_cod_enfermdad As String, _
                                              ByVal c_cod_tipo_diagnostico As String, _
                                              ByVal c_nro_clasi_diagno As String, _
                                              ByVal c_nro_recep_eps As String) As Integer
        Try
            Dim cmd As OracleCommand = db.GetStoredProcCommand("insertadiagnsoticos")

            ' Parameter names here carry an "ic_" prefix, and binding is by name, so they must
            ' match the procedure's arguments rather than this method's parameter names.
            db.AddInParameter(cmd, "ic_nro_ruc_presta_servi", DbType.String, c_nro_ruc_presta_servi)
            db.AddInParameter(cmd, "ic_nro_sede_presta_servi", DbType.String, c_nro_sede_presta_servi)
            db.AddInParameter(cmd, "ic_nro_tip_docpago", DbType.String, c_nro_tip_docpago)
            db.AddInParameter(cmd, "ic_nro_doc_pago", DbType.String, c_nro_doc_pago)
            ' The attention correlative is the only Int32 value. The disease code, diagnosis type
            ' and classification are text.
            db.AddInParameter(cmd, "ic_cod_corre_atencion", DbType.Int32, c_cod_corre_atencion)
            db.AddInParameter(cmd, "ic_cod_enfermdad", DbType.String, c_cod_enfermdad)
            db.AddInParameter(cmd, "ic_cod_tipo_diagnostico", DbType.String, c_cod_tipo_diagnostico)
            db.AddInParameter(cmd, "ic_nro_clasi_diagno", DbType.String, c_nro_clasi_diagno)
            db.AddInParameter(cmd, "ic_nro_recep_eps", DbType.String, c_nro_recep_eps)

            Dim resultado As Integer
            If bIniTrTEDEF Then
                ' Joins trTEDEF like the other detail inserts.
                resultado = db.ExecuteNonQuery(cmd, trTEDEF)
            Else
                resultado = db.ExecuteNonQuery(cmd)
            End If

            Return resultado
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("InsertaDetalleDiagnostico - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Writes one dental-service line through InsertaServicioOdontologico, recording a tooth code
    ''' and a dental surface code for a service within an attention.
    ''' </summary>
    Public Function InsertaServiciosOdontologico(ByVal c_nro_ruc_presta_servi As String, _
                                                 ByVal c_nro_sede_presta_servi As String, _
                                                 ByVal c_nro_tip_docpago As String, _
                                                 ByVal c_nro_doc_pago As String, _
                                                 ByVal c_nro_correla_aten As Integer, _
                                                 ByVal c_nro_correla_serproc_aten As String, _
                                                 ByVal c_cod_pieza_dent As String, _
                                                 ByVal c_cod_super_denta As String, _
                                                 ByVal c_nro_recep_eps As String) As Integer
        Try
            Dim cmd As OracleCommand = db.GetStoredProcCommand("InsertaServicioOdontologico")

            db.AddInParameter(cmd, "c_nro_ruc_presta_servi", DbType.String, c_nro_ruc_presta_servi)
            db.AddInParameter(cmd, "c_nro_sede_presta_servi", DbType.String, c_nro_sede_presta_servi)
            db.AddInParameter(cmd, "c_nro_tip_docpago", DbType.String, c_nro_tip_docpago)
            db.AddInParameter(cmd, "c_nro_doc_pago", DbType.String, c_nro_doc_pago)
            ' The attention number is bound as Int16, so it must lie within -32768..32767.
            db.AddInParameter(cmd, "c_nro_correla_aten", DbType.Int16, c_nro_correla_aten)
            ' Unlike c_nro_correla_aten, the service correlative is declared as String and bound
            ' as text.
            db.AddInParameter(cmd, "c_nro_correla_serproc_aten", DbType.String, c_nro_correla_serproc_aten)
            db.AddInParameter(cmd, "c_cod_pieza_dent", DbType.String, c_cod_pieza_dent)
            db.AddInParameter(cmd, "c_cod_super_denta", DbType.String, c_cod_super_denta)
            db.AddInParameter(cmd, "c_nro_recep_eps", DbType.String, c_nro_recep_eps)

            Dim resultado As Integer
            If bIniTrTEDEF Then
                ' Joins trTEDEF like the other detail inserts.
                resultado = db.ExecuteNonQuery(cmd, trTEDEF)
            Else
                resultado = db.ExecuteNonQuery(cmd)
            End If

            Return resultado
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("InsertaServiciosOdontologico - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Records one error for an invoice through InsertaErrores. It carries the invoice key, the
    ''' file name, the prestación and atención numbers, and two Int32 status values (v_i_envia,
    ''' v_i_estado_doc) whose meaning is settled by the procedure.
    ''' </summary>
    Public Function InsertaErrores(ByVal C_NRO_RUC_PRESTA_SERVI As String, _
                                   ByVal C_NRO_SEDE_PRESTA_SERVI As String, _
                                   ByVal C_NRO_TIP_DOCPAGO As String, _
                                   ByVal IDFACTURA As String, _
                                   ByVal FECHAREGISTRO As String, _
                                   ByVal DESCRIPCION As String, _
                                   ByVal OBSERVACIONES As String, _
                                   ByVal nombre_archivo As String, _
                                   ByVal v_c_nro_corre_presta As Integer, _
                                   ByVal v_c_nro_corre_ate As Integer, _
                                   ByVal v_i_envia As Integer, _
                                   ByVal v_i_estado_doc As Integer, _
                                   ByVal v_obs_externa As String) As Integer
        Try
            Dim cmd As OracleCommand = db.GetStoredProcCommand("InsertaErrores")
            db.AddInParameter(cmd, "v_C_NRO_RUC_PRESTA_SERVI", DbType.String, C_NRO_RUC_PRESTA_SERVI)
            db.AddInParameter(cmd, "v_C_NRO_SEDE_PRESTA_SERVI", DbType.String, C_NRO_SEDE_PRESTA_SERVI)
            db.AddInParameter(cmd, "v_C_NRO_TIP_DOCPAGO", DbType.String, C_NRO_TIP_DOCPAGO)
            ' ValidaExisteError takes the same RUC, site, document type and invoice id, plus two
            ' integers, when checking for an existing error.
            db.AddInParameter(cmd, "v_IDFACTURA", DbType.String, IDFACTURA)
            ' The registration date is bound as text, not as DbType.Date.
            db.AddInParameter(cmd, "v_FECHAREGISTRO", DbType.String, FECHAREGISTRO)
            db.AddInParameter(cmd, "v_DESCRIPCION", DbType.String, DESCRIPCION)
            db.AddInParameter(cmd, "v_OBSERVACIONES", DbType.String, OBSERVACIONES)
            db.AddInParameter(cmd, "v_nombrefile", DbType.String, nombre_archivo)
            db.AddInParameter(cmd, "v_c_nro_corre_presta", DbType.Int32, v_c_nro_corre_presta)
            db.AddInParameter(cmd, "v_c_nro_corre_ate", DbType.Int32, v_c_nro_corre_ate)
            ' Both status values are passed through unchanged as Int32.
            db.AddInParameter(cmd, "v_i_envia", DbType.Int32, v_i_envia)
            db.AddInParameter(cmd, "v_i_estado_doc", DbType.Int32, v_i_estado_doc)
            db.AddInParameter(cmd, "v_obs_externa", DbType.String, v_obs_externa)

            Dim resultado As Integer
            ' InsertaErrores never runs on trTEDEF, so an error row stays recorded even when the
            ' batch transaction is rolled back afterwards.
            resultado = db.ExecuteNonQuery(cmd)

            Return resultado
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            ' The label here reads "Errores" rather than "Error", which matters when searching the
            ' log for this method.
            sw.WriteLine("InsertaErrores - Errores: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns a table holding only the rows of one invoice. Clone copies the columns but no rows,
    ''' so an empty source or no match still gives an empty table with the same schema.
    ''' </summary>
    Public Function SelectDataTable(ByVal dt As DataTable, ByVal idFactura As String) As DataTable
        Dim dtAux As DataTable = dt.Clone
        ' An empty table skips the Select call. When rows are present, a table with no idFactura
        ' column makes Select throw straight to the caller, because this method has no Try and
        ' writes no log line.
        If dt.Rows.Count > 0 Then
            ' Single quotes are doubled so an id such as A'1 becomes 'A''1' inside the filter
            ' expression instead of ending the literal.
            Dim rows As DataRow() = dt.Select("idFactura='" & Replace(idFactura, "'", "''") & "'", "idFactura")
            For Each row As DataRow In rows
                ' ImportRow copies the values and the row state into dtAux and leaves dt
                ' unchanged. An Added or Modified source row keeps that state in the copy.
                dtAux.ImportRow(row)
            Next
        End If
        Return dtAux
    End Function

    ''' <summary>
    ''' Returns a copy of every row in dt, ordered by idFactura, so rows of one invoice sit next to
    ''' each other. Ids B, A, B come back as A, B, B. Clone keeps the schema, and the source table
    ''' is untouched.
    ''' </summary>
    Public Function AgrupaDataTable(ByVal dt As DataTable) As DataTable
        Dim dtAux As DataTable = dt.Clone
        ' An empty filter selects all rows; the second argument only sets the sort order.
        Dim rows As DataRow() = dt.Select("", "idFactura")
        For Each row As DataRow In rows
            dtAux.ImportRow(row)
        Next
        ' An empty dt gives an empty table with the same columns.
        Return dtAux
    End Function

    ''' <summary>
    ''' Runs outside trTEDEF, so the file record commits at once whether or not the batch
    ''' transaction later succeeds.
    ''' </summary>
    Public Function InsertaArchivosProcesados(ByVal xnombreFile As String, ByVal xfechaFile As String, ByVal xnum As Integer) As Integer
        ' Records a processed file name and date through InsertaArchivos. This is the write
        ' counterpart of the lookup ValidaExisteArchivos makes through VEXISTE_ARCHIVO.
        Try
            Dim cmd As OracleCommand = db.GetStoredProcCommand("InsertaArchivos")
            db.AddInParameter(cmd, "xnombreFile", DbType.String, xnombreFile)
            db.AddInParameter(cmd, "xfecha", DbType.String, xfechaFile)
            ' xnum only sizes the out parameter. The method returns the ExecuteNonQuery count, not
            ' the procedure's xnum output.
            db.AddOutParameter(cmd, "xnum", DbType.Int32, xnum)
            Dim resultado As Integer
            ' Runs on a connection of its own, so the record is committed when this call returns.
            resultado = db.ExecuteNonQuery(cmd)

            Return resultado
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            ' Uses the "Errores" label, like InsertaErrores.
            sw.WriteLine("InsertaArchivosProcesados - Errores: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Asks VEXISTE_ARCHIVO about the file name and returns the procedure's xsalida value. It runs
    ''' outside trTEDEF and sees only committed rows.
    ''' </summary>
    Public Function ValidaExisteArchivos(ByVal xnombreFile As String, ByVal xnum As Integer) As Integer
        ' Called with the file name alone. The procedure decides how a match is reported in
        ' xsalida.
        Try
            Dim cmd As OracleCommand = db.GetStoredProcCommand("VEXISTE_ARCHIVO")

            db.AddInParameter(cmd, "xNombreFile", DbType.String, xnombreFile)
            ' The incoming xnum only sizes the out parameter. The procedure's answer is read back
            ' from xsalida.
            db.AddOutParameter(cmd, "xsalida", DbType.Int32, xnum)

            ' The procedure is run only for its out parameter, so the count ExecuteNonQuery
            ' returns is discarded.
            db.ExecuteNonQuery(cmd)
            ' If the procedure leaves xsalida null, converting DBNull to Integer throws, and that
            ' error is logged and rethrown like any other.
            Dim resultado As Integer = db.GetParameterValue(cmd, "xsalida")

            ' The value is returned exactly as the procedure set it, with no mapping to True or
            ' False, so the caller must follow the procedure's own coding.
            Return resultado
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("ValidaExisteArchivos - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Checks for an existing error row for one invoice, prestación and atención, and returns the
    ''' procedure's xsalida value. The incoming xsalida only sizes the out parameter.
    ''' </summary>
    Public Function ValidaExisteError(ByVal xC_NRO_RUC_PRESTA_SERVI As String, _
                                      ByVal xC_NRO_SEDE_PRESTA_SERVI As String, _
                                      ByVal xC_NRO_TIP_DOCPAGO As String, _
                                      ByVal xIDFACTURA As String, _
                                      ByVal xIdPrestacion As Integer, _
                                      ByVal xIdAtencion As Integer, _
                                      ByVal xsalida As Integer) As Integer
        ' Every text key is bound as a string and the two numbers as Int32, matching the parameter
        ' types of InsertaErrores for the same invoice.
        Try
            Dim cmd As OracleCommand = db.GetStoredProcCommand("VEXISTE_ERROR")

            db.AddInParameter(cmd, "xC_NRO_RUC_PRESTA_SERVI", DbType.String, xC_NRO_RUC_PRESTA_SERVI)
            db.AddInParameter(cmd, "xC_NRO_SEDE_PRESTA_SERVI", DbType.String, xC_NRO_SEDE_PRESTA_SERVI)
            db.AddInParameter(cmd, "xC_NRO_TIP_DOCPAGO", DbType.String, xC_NRO_TIP_DOCPAGO)
            db.AddInParameter(cmd, "xIDFACTURA", DbType.String, xIDFACTURA)
            db.AddInParameter(cmd, "xIdPrestacion", DbType.Int32, xIdPrestacion)
            db.AddInParameter(cmd, "xIdAtencion", DbType.Int32, xIdAtencion)
            db.AddOutParameter(cmd, "xsalida", DbType.Int32, xsalida)
            ' This runs outside trTEDEF, like ValidaExisteFactura. Error rows written inside an
            ' uncommitted batch transaction are not visible to it.
            db.ExecuteNonQuery(cmd)

            ' GetParameterValue returns Object, and the assignment converts it to Integer. A null
            ' xsalida throws here and goes through the catch below.
            Dim resultado As Integer = db.GetParameterValue(cmd, "xsalida")

            Return resultado
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("ValidaExisteError - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Duplicate check for an invoice keyed by RUC, site, payment-document type and number. The
    ''' answer is whatever VEXISTE_FACTURA sets in xsalida, and the incoming xsalida only sizes the
    ''' out parameter.
    ''' </summary>
    Public Function ValidaExisteFactura(ByVal xc_nro_ruc_presta_servi As String, _
                                        ByVal xc_nro_sede_presta_servi As String, _
                                        ByVal xc_nro_tip_docpago As String, _
                                        ByVal xc_nro_doc_pago As String, _
                                        ByVal xsalida As Integer) As Integer
        Try
            ' Uses the same four key values that InsertaFactura and the detail inserts receive
            ' first.
            Dim cmd As OracleCommand = db.GetStoredProcCommand("VEXISTE_FACTURA")

            db.AddInParameter(cmd, "xc_nro_ruc_presta_servi", DbType.String, xc_nro_ruc_presta_servi)
            db.AddInParameter(cmd, "xc_nro_sede_presta_servi", DbType.String, xc_nro_sede_presta_servi)
            db.AddInParameter(cmd, "xc_nro_tip_docpago", DbType.String, xc_nro_tip_docpago)
            db.AddInParameter(cmd, "xc_nro_doc_pago", DbType.String, xc_nro_doc_pago)
            db.AddOutParameter(cmd, "xsalida", DbType.Int32, xsalida)

            ' This check does not pass trTEDEF, so Oracle shows it only committed rows. An invoice
            ' inserted earlier in the still-open batch transaction is not counted here.
            db.ExecuteNonQuery(cmd)

            ' A null xsalida fails the Integer conversion and is logged and rethrown, as in the
            ' other checks.
            Dim resultado As Integer = db.GetParameterValue(cmd, "xsalida")

            Return resultado
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("ValidaExisteFactura - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the current time as HHmmss, each part padded to two digits; 9:05:07 gives "090507".
    ''' </summary>
    Public Function Tiempo() As String
        ' Reads only the clock; no database or log is involved.
        Try
            Dim hora As Integer
            Dim minuto As Integer
            Dim segundo As Integer
            Dim hour As String
            Dim minute As String
            Dim second As String
            Dim resultado As String

            hora = Now.Hour
            minuto = Now.Minute
            segundo = Now.Second

            ' Len(CStr(9)) is 1, so 9 becomes "09" while 14 stays "14". Hours run 0-23 and minutes
            ' and seconds 0-59, so no part ever has more than two digits.
            If Len(CStr(hora)) = 1 Then
                hour = "0" & hora
            Else
                ' Assigning the Integer to a String variable converts it to its plain digits.
                hour = hora
            End If

            If Len(CStr(minuto)) = 1 Then
                minute = "0" & minuto
            Else
                minute = minuto
            End If

            If Len(CStr(segundo)) = 1 Then
                second = "0" & segundo
            Else
                second = segundo
            End If

            ' Three two-character parts always give six characters; 14:30:05 becomes "143005".
            resultado = hour & minute & second

            Return resultado
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the date as year, month and day run together, with month and day padded to two
    ''' digits. Month 3 and day 7 become "03" and "07".
    ''' </summary>
    Public Function CstrFecha(ByVal fecha As DateTime) As String
        ' Reads the three parts from the given value rather than from the clock.
        Try
            Dim anio As Integer = fecha.Year
            Dim mes As Integer = fecha.Month
            Dim dia As Integer = fecha.Day
            Dim year, month, day As String
            Dim resultado As String

            ' A four-digit year passes through unchanged, so every ordinary DateTime year needs no
            ' padding.
            If Len(CStr(anio)) < 4 Then
                year = "000" & CStr(anio)
            Else
                year = CStr(anio)
            End If

            ' Month 11 stays "11" and month 3 becomes "03"; the day follows the same rule below.
            If Len(CStr(mes)) = 1 Then
                month = "0" & mes
            Else
                month = CStr(mes)
            End If


            If Len(CStr(dia)) = 1 Then
                day = "0" & CStr(dia)
            Else
                day = CStr(dia)
            End If

            ' With a four-digit year the result has eight characters in year, month, day order,
            ' ready for text comparison.
            resultado = year & month & day

            Return resultado

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Left-pads iNum with zeros up to iLimit characters; LlenaCeros(42, 5) gives "00042".
    ''' </summary>
    Public Function LlenaCeros(ByVal iNum As Integer, ByVal iLimit As Integer) As String
        Try
            ' The length counts every character of the number's text, so 42 counts as 2.
            Dim iDigitosInicial As Integer = iNum.ToString.Length
            Dim ceros As String = ""
            Dim i As Integer = 0

            ' A number that already has iLimit or more characters comes back unchanged:
            ' LlenaCeros(123456, 5) gives "123456". An iLimit of 0 or less also skips padding.
            If iDigitosInicial < iLimit Then
                ' The loop adds iLimit minus the digit count zeros: for 42 and 5 that is 5 - 2 = 3
                ' zeros, giving "000" before "42".
                For i = 1 To iLimit - iDigitosInicial
                    ceros = ceros & "0"
                Next

                ceros = ceros & iNum.ToString
            Else
                ceros = iNum.ToString
            End If

            Return ceros

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes one supplier document to the accounting interface through db. It joins trTEDEF when
    ''' that transaction is open, so the entry rolls back with the batch.
    ''' </summary>
    Public Function InsertaINTRFAZ_COA_TEDEF(ByVal COMPANIA As String, _
                                             ByVal SUCURSAL As String, _
                                             ByVal SECCION As String, _
                                             ByVal SERIE As String, _
                                             ByVal NMRO_DCMNTO As String, _
                                             ByVal TPO_DCMNTO As String, _
                                             ByVal MONEDA As String, _
                                             ByVal FCHA_EMSION As String, _
                                             ByVal FCHA_VNCMNTO As String, _
                                             ByVal FCHA_TRMTE As String, _
                                             ByVal MONTO_OPGR As Double, _
                                             ByVal IGV_OPGR As Double, _
                                             ByVal MONTO_OPNG As Double, _
                                             ByVal IGV_OPNG As Double, _
                                             ByVal TOTAL As Double, _
                                             ByVal RUC As String, _
                                             ByVal CONDICION As String, _
                                             ByVal MONTO_ADSIVG As Double, _
                                             ByVal USRIO_CRDOR As String, _
                                             ByVal IR As Double, _
                                             ByVal TPO_DCMNTO_RFRNCIA As String, _
                                             ByVal NMRO_SRIE_RFRNCIA As String, _
                                             ByVal NMRO_DCMNTO_RFRNCIA As String, _
                                             ByVal CUENTA_CONTABLE As String, _
                                             ByVal CIIU As String, _
                                             ByVal FLAG_DTRCCION As String, _
                                             ByVal MNTO_DTRCCION As Double, _
                                             ByVal FLAG_CRGA As String, _
                                             ByVal TPO_ACTLZCION As String, _
                                             ByVal MNSJE_ERROR As String, _
                                             ByVal ESTDO_APRBCION As String, _
                                             ByVal FCHA_CRCION As String, _
                                             ByVal FCHA_TRMNO As String, _
                                             ByVal OBSERVACIONES As String, _
                                             ByVal FCHA_VLDEZ_IMPRSION As String, _
                                             ByVal TPO_RFRNCIA As String, _
                                             ByVal FCHA_APRBCION As String, _
                                             ByVal GLOSA As String, _
                                             ByVal lote_tedef As String, _
                                             ByVal cod_proveedor As Long) As Integer
        Try
            ' The procedure is called on db with the same flag check as the invoice inserts, so
            ' this entry joins trTEDEF when the batch transaction is open.
            Dim cmd As OracleCommand = db.GetStoredProcCommand("InsertaINTRFAZ_COA_TEDEF")
            ' Integer.Parse throws FormatException for an empty or non-numeric company, branch,
            ' section, condition or load flag. That happens before anything is sent, and the error
            ' is then logged and rethrown.
            db.AddInParameter(cmd, "COMPANIA", DbType.Int16, Integer.Parse(COMPANIA))
            ' The branch and section are parsed like the company, and a parsed value must also fit
            ' the Int16 binding, -32768 to 32767.
            db.AddInParameter(cmd, "SUCURSAL", DbType.Int16, Integer.Parse(SUCURSAL))
            db.AddInParameter(cmd, "SECCION", DbType.Int16, Integer.Parse(SECCION))
            db.AddInParameter(cmd, "SERIE", DbType.String, SERIE)
            db.AddInParameter(cmd, "NMRO_DCMNTO", DbType.String, NMRO_DCMNTO)
            db.AddInParameter(cmd, "TPO_DCMNTO", DbType.String, TPO_DCMNTO)
            ' Series, document number, type and currency go as text with no blank check.
            db.AddInParameter(cmd, "MONEDA", DbType.String, MONEDA)
            ' fechaToORACLE turns an empty date string into "01-01-1990", not null. Only
            ' FCHA_APRBCION is checked for blank and sent as null.
            db.AddInParameter(cmd, "FCHA_EMSION", DbType.Date, fechaToORACLE(FCHA_EMSION))
            db.AddInParameter(cmd, "FCHA_VNCMNTO", DbType.Date, fechaToORACLE(FCHA_VNCMNTO))
            db.AddInParameter(cmd, "FCHA_TRMTE", DbType.Date, fechaToORACLE(FCHA_TRMTE))
            ' All five amounts travel as Double and are not checked against one another here, so a
            ' total that differs from the sum of its parts is sent as given.
            db.AddInParameter(cmd, "MONTO_OPGR", DbType.Double, MONTO_OPGR)
            db.AddInParameter(cmd, "IGV_OPGR", DbType.Double, IGV_OPGR)
            db.AddInParameter(cmd, "MONTO_OPNG", DbType.Double, MONTO_OPNG)
            db.AddInParameter(cmd, "IGV_OPNG", DbType.Double, IGV_OPNG)
            db.AddInParameter(cmd, "TOTAL", DbType.Double, TOTAL)
            db.AddInParameter(cmd, "RUC", DbType.String, RUC)
            ' The condition is parsed like the company and branch, so it must be numeric text as
            ' well.
            db.AddInParameter(cmd, "CONDICION", DbType.Int16, Integer.Parse(CONDICION))
            db.AddInParameter(cmd, "MONTO_ADSIVG", DbType.Double, MONTO_ADSIVG)
            db.AddInParameter(cmd, "USRIO_CRDOR", DbType.String, USRIO_CRDOR)
            db.AddInParameter(cmd, "IR", DbType.Double, IR)
            ' The reference type decides for all three reference fields. When it is blank, series
            ' and number are sent as null too, even if they hold text.
            If Trim(TPO_DCMNTO_RFRNCIA) = "" Then
                db.AddInParameter(cmd, "TPO_DCMNTO_RFRNCIA", DbType.String, DBNull.Value)
                db.AddInParameter(cmd, "NMRO_SRIE_RFRNCIA", DbType.String, DBNull.Value)
                db.AddInParameter(cmd, "NMRO_DCMNTO_RFRNCIA", DbType.String, DBNull.Value)
            Else
                db.AddInParameter(cmd, "TPO_DCMNTO_RFRNCIA", DbType.String, TPO_DCMNTO_RFRNCIA)
                db.AddInParameter(cmd, "NMRO_SRIE_RFRNCIA", DbType.String, NMRO_SRIE_RFRNCIA)
                db.AddInParameter(cmd, "NMRO_DCMNTO_RFRNCIA", DbType.String, NMRO_DCMNTO_RFRNCIA)
            End If
            db.AddInParameter(cmd, "CUENTA_CONTABLE", DbType.String, CUENTA_CONTABLE)
            db.AddInParameter(cmd, "CIIU", DbType.Int32, DBNull.Value)
            db.AddInParameter(cmd, "FLAG_DTRCCION", DbType.String, FLAG_DTRCCION)
            db.AddInParameter(cmd, "MNTO_DTRCCION", DbType.Double, MNTO_DTRCCION)
            ' The load flag is an input parsed from text here, whereas in execSP_POS5I900 it comes
            ' back as an output.
            db.AddInParameter(cmd, "FLAG_CRGA", DbType.Int16, Integer.Parse(FLAG_CRGA))
            db.AddInParameter(cmd, "TPO_ACTLZCION", DbType.String, TPO_ACTLZCION)
            db.AddInParameter(cmd, "MNSJE_ERROR", DbType.String, MNSJE_ERROR)
            db.AddInParameter(cmd, "ESTDO_APRBCION", DbType.String, ESTDO_APRBCION)
            db.AddInParameter(cmd, "FCHA_CRCION", DbType.Date, fechaToORACLE(FCHA_CRCION))
            db.AddInParameter(cmd, "FCHA_TRMNO", DbType.Date, fechaToORACLE(FCHA_TRMNO))
            ' Blank or all-space observations are sent as null.
            If Trim(OBSERVACIONES) = "" Then
                db.AddInParameter(cmd, "OBSERVACIONES", DbType.String, DBNull.Value)
            Else
                db.AddInParameter(cmd, "OBSERVACIONES", DbType.String, OBSERVACIONES)
            End If
            ' The print-validity date always goes through fechaToORACLE, so a blank value reaches
            ' the procedure as the default text rather than null.
            db.AddInParameter(cmd, "FCHA_VLDEZ_IMPRSION", DbType.Date, fechaToORACLE(FCHA_VLDEZ_IMPRSION))
            db.AddInParameter(cmd, "TPO_RFRNCIA", DbType.String, TPO_RFRNCIA)
            ' The approval date is the only date checked for blank before conversion. A blank or
            ' all-space value becomes a database null.
            If Trim(FCHA_APRBCION) = "" Then
                db.AddInParameter(cmd, "FCHA_APRBCION", DbType.Date, DBNull.Value)
            Else
                db.AddInParameter(cmd, "FCHA_APRBCION", DbType.Date, fechaToORACLE(FCHA_APRBCION))
            End If
            ' The gloss goes as given, blank or not.
            db.AddInParameter(cmd, "GLOSA", DbType.String, GLOSA)

            ' A blank batch number is sent as null.
            If Trim(lote_tedef) = "" Then
                db.AddInParameter(cmd, "plote_tedef", DbType.String, DBNull.Value)
            Else
                db.AddInParameter(cmd, "plote_tedef", DbType.String, lote_tedef)
            End If
            ' The supplier code travels as Int64, matching its Long parameter.
            db.AddInParameter(cmd, "pProveedor", DbType.Int64, cod_proveedor)

            Dim resultado As Integer
            If bIniTrTEDEF Then
                ' Joins trTEDEF, so a rollback of the batch also removes this interface entry.
                resultado = db.ExecuteNonQuery(cmd, trTEDEF)
            Else
                resultado = db.ExecuteNonQuery(cmd)
            End If

            Return resultado
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("InsertaINTRFAZ_COA_TEDEF - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function


    ' Ejecutar SP POS5I900
    Public Function execSP_POS5I900(ByVal COMPANIA As String, _
                                            ByVal SUCURSAL As String, _
                                            ByVal SECCION As String, _
                                            ByVal SERIE As String, _
                                            ByVal NMRO_DCMNTO As String, _
                                            ByVal TPO_DCMNTO As String, _
                                            ByVal MONEDA As String, _
                                            ByVal FCHA_EMSION As String, _
                                            ByVal FCHA_VNCMNTO As String, _
                                            ByVal FCHA_TRMTE As String, _
                                            ByVal MONTO_OPGR As Double, _
                                            ByVal IGV_OPGR As Double, _
                                            ByVal MONTO_OPNG As Double, _
                                            ByVal IGV_OPNG As Double, _
                                            ByVal TOTAL As Double, _
                                            ByVal RUC As String, _
                                            ByVal CONDICION As String, _
                                            ByVal MONTO_ADSIVG As Double, _
                                            ByVal USRIO_CRDOR As String, _
                                            ByVal IR As Double, _
                                            ByVal TPO_DCMNTO_RFRNCIA As String, _
                                            ByVal NMRO_SRIE_RFRNCIA As String, _
                                            ByVal NMRO_DCMNTO_RFRNCIA As String, _
                                            ByVal CUENTA_CONTABLE As String, _
                                            ByVal CIIU As String, _
                                            ByVal FLAG_DTRCCION As String, _
                                            ByVal MNTO_DTRCCION As Double, _
                                            ByVal TPO_ACTLZCION As String, _
                                            ByVal MNSJE_ERROR As String, _
                                            ByVal FCHA_VLDEZ_IMPRSION As String, _
                                            ByVal TPO_RFRNCIA As String, _
                                            ByVal OBSERVACIONES As String, _
                                            ByVal ESTDO_APRBCION As String, _
                                            ByVal FCHA_APRBCION As String, _
                                            ByVal GLOSA As String, _
                                            ByVal lote_tedef As String, _
                                            ByVal cod_proveedor As Long) As String


        ' Flag and message are filled only after the procedure has run; on failure the exception
        ' is rethrown instead.
        Dim p_salida As String
        ' Unlike InsertaINTRFAZ_COA_TEDEF, the load flag and the error message are outputs here,
        ' and the method returns them as text.
        Try
            Dim resultado As Integer
            ' db2 rather than db, so this call reaches the database given by csOracle_2. It does
            ' not depend on the TEDEF transaction.
            Dim cmd As OracleCommand = db2.GetStoredProcCommand("POS5I900")

            ' The same parsing rule as in InsertaINTRFAZ_COA_TEDEF applies: non-numeric company,
            ' branch, section or condition text throws before the call.
            db2.AddInParameter(cmd, "pCOMPANIA", DbType.Int16, Integer.Parse(COMPANIA))
            db2.AddInParameter(cmd, "pSUCURSAL", DbType.Int16, Integer.Parse(SUCURSAL))
            db2.AddInParameter(cmd, "pSECCION", DbType.Int16, Integer.Parse(SECCION))
            ' Series, document number, type and currency go as text, as in
            ' InsertaINTRFAZ_COA_TEDEF.
            db2.AddInParameter(cmd, "pSERIE", DbType.String, SERIE)
            db2.AddInParameter(cmd, "pNMRO_DCMNTO", DbType.String, NMRO_DCMNTO)
            db2.AddInParameter(cmd, "pTPO_DCMNTO", DbType.String, TPO_DCMNTO)
            db2.AddInParameter(cmd, "pMONEDA", DbType.String, MONEDA)
            ' These three dates always pass through fechaToORACLE, so a blank value becomes the
            ' default text rather than null.
            db2.AddInParameter(cmd, "pFCHA_EMSION", DbType.Date, fechaToORACLE(FCHA_EMSION))
            db2.AddInParameter(cmd, "pFCHA_VNCMNTO", DbType.Date, fechaToORACLE(FCHA_VNCMNTO))
            db2.AddInParameter(cmd, "pFCHA_TRMTE", DbType.Date, fechaToORACLE(FCHA_TRMTE))
            ' Amounts are bound as Double, as in the interface insert on db.
            db2.AddInParameter(cmd, "pMONTO_OPGR", DbType.Double, MONTO_OPGR)
            db2.AddInParameter(cmd, "pIGV_OPGR", DbType.Double, IGV_OPGR)
            db2.AddInParameter(cmd, "pMONTO_OPNG", DbType.Double, MONTO_OPNG)
            db2.AddInParameter(cmd, "pIGV_OPNG", DbType.Double, IGV_OPNG)
            db2.AddInParameter(cmd, "pTOTAL", DbType.Double, TOTAL)
            db2.AddInParameter(cmd, "pRUC", DbType.String, RUC)
            db2.AddInParameter(cmd, "pCONDICION", DbType.Int16, Integer.Parse(CONDICION))
            ' The argument MONTO_ADSIVG is bound under the name pMONTO_ADSIGV. Binding is by name,
            ' so it is the parameter name that must match the procedure.
            db2.AddInParameter(cmd, "pMONTO_ADSIGV", DbType.Double, MONTO_ADSIVG)
            db2.AddInParameter(cmd, "pUSRIO_CRDOR", DbType.String, USRIO_CRDOR)
            db2.AddInParameter(cmd, "pIR", DbType.Double, IR)
            ' As in InsertaINTRFAZ_COA_TEDEF, a blank reference type nulls all three reference
            ' fields.
            If Trim(TPO_DCMNTO_RFRNCIA) = "" Then
                db2.AddInParameter(cmd, "pTPO_DCMNTO_RFRNCIA", DbType.String, DBNull.Value)
                db2.AddInParameter(cmd, "pNMRO_SRIE_RFRNCIA", DbType.String, DBNull.Value)
                db2.AddInParameter(cmd, "pNMRO_DCMNTO_RFRNCIA", DbType.String, DBNull.Value)
            Else
                db2.AddInParameter(cmd, "pTPO_DCMNTO_RFRNCIA", DbType.String, TPO_DCMNTO_RFRNCIA)
                db2.AddInParameter(cmd, "pNMRO_SRIE_RFRNCIA", DbType.String, NMRO_SRIE_RFRNCIA)
                db2.AddInParameter(cmd, "pNMRO_DCMNTO_RFRNCIA", DbType.String, NMRO_DCMNTO_RFRNCIA)
            End If
            db2.AddInParameter(cmd, "pCUENTA_CONTABLE", DbType.String, CUENTA_CONTABLE)
            db2.AddInParameter(cmd, "pCIIU", DbType.Int32, DBNull.Value)
            db2.AddInParameter(cmd, "pFLAG_DTRCCION", DbType.String, FLAG_DTRCCION)
            db2.AddInParameter(cmd, "pMNTO_DTRCCION", DbType.Double, MNTO_DTRCCION)
            db2.AddInParameter(cmd, "pTPO_ACTLZCION", DbType.String, TPO_ACTLZCION)
            ' For AddOutParameter the last argument is the parameter size, not a value. Here 1 and
            ' 255 bound how much of the flag and the message can come back.
            db2.AddOutParameter(cmd, "pFlag_crga", DbType.Int16, 1)
            db2.AddOutParameter(cmd, "pMNSJE_ERROR", DbType.String, 255)
            ' Inputs resume after the two outputs. The position in the collection does not matter,
            ' since binding is by name.
            db2.AddInParameter(cmd, "pFCHA_VLDEZ_IMPRSION", DbType.Date, fechaToORACLE(FCHA_VLDEZ_IMPRSION))
            db2.AddInParameter(cmd, "pTPO_RFRNCIA", DbType.String, TPO_RFRNCIA)
            If Trim(OBSERVACIONES) = "" Then
                db2.AddInParameter(cmd, "pOBSERVACIONES", DbType.String, DBNull.Value)
            Else
                db2.AddInParameter(cmd, "pOBSERVACIONES", DbType.String, OBSERVACIONES)
            End If
            ' The approval state goes as text with no blank check.
            db2.AddInParameter(cmd, "pESTDO_APRBCION", DbType.String, ESTDO_APRBCION)
            ' Only the approval date is checked for blank; the other dates always go through
            ' fechaToORACLE.
            If Trim(FCHA_APRBCION) = "" Then
                db2.AddInParameter(cmd, "pFCHA_APRBCION", DbType.Date, DBNull.Value)
            Else
                db2.AddInParameter(cmd, "pFCHA_APRBCION", DbType.Date, fechaToORACLE(FCHA_APRBCION))
            End If
            ' The gloss goes as given, blank or not.
            db2.AddInParameter(cmd, "pGLOSA", DbType.String, GLOSA)

            ' Like the interface insert, a blank or all-space batch number becomes a database
            ' null.
            If Trim(lote_tedef) = "" Then
                db2.AddInParameter(cmd, "plote_tedef", DbType.String, DBNull.Value)
            Else
                db2.AddInParameter(cmd, "plote_tedef", DbType.String, lote_tedef)
            End If
            ' The supplier code travels as Int64.
            db2.AddInParameter(cmd, "pProveedor", DbType.Int64, cod_proveedor)

            ' No transaction is passed, so this call is not part of trINSUNIX even while
            ' bIniTrINSUNIX is True.
            resultado = db2.ExecuteNonQuery(cmd)
            ' POS5I900 reports its outcome through pFlag_crga and pMNSJE_ERROR, not through the
            ' row count. The caller receives the flag, a "-" and the message; a null output turns
            ' into an empty part, so flag 0 with no message gives "0-".
            p_salida = db2.GetParameterValue(cmd, "pFlag_crga").ToString
            p_salida = Trim(p_salida) & "-" & db2.GetParameterValue(cmd, "pMNSJE_ERROR").ToString
            ' pMNSJE_ERROR is registered with size 255. With a one-digit flag, the flag, the "-"
            ' and the message fit in 1 + 1 + 255 = 257 characters. Mid keeps at most that many,
            ' and RTrim drops trailing blanks from a space-padded message.
            p_salida = RTrim(Mid(p_salida, 1, 257))

            ' The returned text holds both outcomes, so callers must split it at the first "-" to
            ' separate flag and message.
            Return p_salida
        Catch ex As Exception
            p_salida = "1-ERROR AL EJECUTAR POS5I900:[" & ex.Message & "]"
            p_salida = RTrim(Mid(p_salida, 1, 257))
            ' The failure is also logged under this method's name before the exception is
            ' rethrown.
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("execSP_POS5I900 - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Turns text laid out as yyyy-MM-dd into dd-MON-yyyy with an English month abbreviation. The
    ''' year is read from characters 1-4, the month from 6-7 and the day from 9-10, so month 03 with
    ''' day 07 gives "07-MAR-" followed by the year. Anything after character 10, such as a time, is
    ''' ignored.
    ''' </summary>
    Public Function fechaToORACLE(ByVal dato As String) As String
        Dim dia As String = ""
        Dim mes As String = ""
        Dim year As String = ""
        ' Len of a Nothing string is 0, so Nothing takes the same default path as "".
        If Len(dato) > 0 Then
            ' Mid returns "" when the text ends before character 9. A seven-character input in
            ' yyyy-MM form therefore yields an empty day, giving "-MAR-" followed by the year for
            ' month 03.
            dia = Mid(dato, 9, 2)
            ' Integer.Parse throws when characters 6-7 are not digits. A month outside 1-12
            ' matches no case and leaves the month part empty, giving "07--" followed by the year.
            Select Case Integer.Parse(Mid(dato, 6, 2)) - 1
                Case 0
                    mes = "JAN"
                Case 1
                    mes = "FEB"
                Case 2
                    mes = "MAR"
                Case 3
                    mes = "APR"
                Case 4
                    mes = "MAY"
                Case 5
                    mes = "JUN"
                Case 6
                    mes = "JUL"
                Case 7
                    mes = "AUG"
                Case 8
                    mes = "SEP"
                Case 9
                    mes = "OCT"
                Case 10
                    mes = "NOV"
                Case 11
                    mes = "DEC"
            End Select
            ' The year is the first four characters, taken without any check that they are digits.
            year = Mid(dato, 1, 4)
        Else
            ' Empty input yields the fixed text "01-01-1990", with a numeric month rather than an
            ' abbreviation.
            dia = "01"
            mes = "01"
            year = "1990"
        End If
        ' Parts are joined with "-". Day 15 of month 11 gives "15-NOV-" followed by the year.
        Dim cadena_resultado As String = dia & "-" & mes & "-" & year
        Return cadena_resultado
    End Function

    ''' <summary>
    ''' This method has no Try, so a failure to open or write the log reaches the caller directly
    ''' and leaves nothing in InsertarDatos.txt.
    ''' </summary>
    Public Function sp_getDatosVTIME(ByVal C_NRO_DOC_AUTORI_PRESTA As String) As String
        Dim salida_SP As String = ""

        ' Each call appends to its own file, sp_getDatosVTIME.txt, under pathLog, not to
        ' InsertarDatos.txt.
        Dim f_log As New System.IO.StreamWriter(pathLog & "\sp_getDatosVTIME.txt", True)

        ' The timestamp is written as day/month/year hour:minute:second without zero padding, so
        ' 9:05:03 appears as 9:5:3.
        f_log.WriteLine(String.Concat(DatePart(DateInterval.Day, Now).ToString(), "/", DatePart(DateInterval.Month, Now).ToString(), "/", DatePart(DateInterval.Year, Now).ToString(), " ", DatePart(DateInterval.Hour, Now).ToString(), ":", DatePart(DateInterval.Minute, Now).ToString(), ":", DatePart(DateInterval.Second, Now).ToString()))

        ' Datos Ficticios Temporalmente
        salida_SP = "0|1|6[194302]1"
        ' Closing flushes the timestamp line to the file before the method returns.
        f_log.Close()
        f_log = Nothing
        Return salida_SP

    End Function

    ''' <summary>
    ''' Like sp_getDatosVTIME, this method has no Try, so a log failure reaches the caller without
    ''' any entry in InsertarDatos.txt.
    ''' </summary>
    Public Function sp_tedef_stro(ByVal C_NRO_DOC_AUTORI_PRESTA As String, ByVal csInformix As String) As String

        Dim salida_SP As String
        ' Opened in append mode, so each call adds one line. A missing folder under pathLog makes
        ' this constructor throw.
        Dim f_log As New System.IO.StreamWriter(pathLog & "\sp_tedef_stro.txt", True)

        ' Same unpadded timestamp format as in sp_getDatosVTIME, written to sp_tedef_stro.txt.
        f_log.WriteLine(String.Concat(DatePart(DateInterval.Day, Now).ToString(), "/", DatePart(DateInterval.Month, Now).ToString(), "/", DatePart(DateInterval.Year, Now).ToString(), " ", DatePart(DateInterval.Hour, Now).ToString(), ":", DatePart(DateInterval.Minute, Now).ToString(), ":", DatePart(DateInterval.Second, Now).ToString()))

        ' Datos Ficticios Temporalmente
        salida_SP = "0|0|23[194302]1"
        ' Closing flushes the line before the method returns.
        f_log.Close()
        f_log = Nothing
        Return salida_SP

    End Function

    ''' <summary>
    ''' Returns "0|" followed by the section the procedure yields for RAMO; a section of 7 comes
    ''' back as "0|7". A RAMO that is not an integer throws before the call.
    ''' </summary>
    Public Function sp_Ramo_Seccion(ByVal RAMO As String) As String
        Try
            Dim salida_SP As String
            ' Runs on db with no transaction, so it reads only committed data.
            Dim cmd As OracleCommand = db.GetStoredProcCommand("sp_Ramo_Seccion")
            ' Integer.Parse accepts surrounding spaces, so " 7 " is bound as 7, while "7a" or an
            ' empty RAMO throws and is logged below.
            db.AddInParameter(cmd, "pRAMO", DbType.Int32, Integer.Parse(RAMO))
            ' The last argument is the out parameter's size, as in the other lookups; the section
            ' comes back in pSECCION.
            db.AddOutParameter(cmd, "pSECCION", DbType.Int32, 10)
            Dim resultado As Integer
            resultado = db.ExecuteNonQuery(cmd)

            ' ToString on a null pSECCION gives "", so that case returns just "0|".
            salida_SP = "0|" & db.GetParameterValue(cmd, "pSECCION").ToString.Trim
            salida_SP = Trim(salida_SP)

            Return salida_SP
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("sp_Ramo_Seccion - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Looks up the section for one invoice, identified by RUC, site, payment-document type and
    ''' number. The result uses the same "0|" prefix as sp_Ramo_Seccion.
    ''' </summary>
    Public Function getSeccion(ByVal iC_NRO_RUC_PRESTA_SERVI As String, ByVal iC_NRO_SEDE_PRESTA_SERVI As String, ByVal iC_NRO_TIP_DOCPAGO As String, ByVal iC_NRO_DOC_PAGO As String) As String
        Try
            Dim valor_retorno As String
            ' Runs on db with no transaction, so an invoice inserted in the still-open batch
            ' transaction is not visible to this lookup.
            Dim cmd As OracleCommand = db.GetStoredProcCommand("getSeccion")
            db.AddInParameter(cmd, "iC_NRO_RUC_PRESTA_SERVI", DbType.String, iC_NRO_RUC_PRESTA_SERVI)
            db.AddInParameter(cmd, "iC_NRO_SEDE_PRESTA_SERVI", DbType.String, iC_NRO_SEDE_PRESTA_SERVI)
            db.AddInParameter(cmd, "iC_NRO_TIP_DOCPAGO", DbType.String, iC_NRO_TIP_DOCPAGO)
            db.AddInParameter(cmd, "iC_NRO_DOC_PAGO", DbType.String, iC_NRO_DOC_PAGO)
            ' The section comes back in pSECCION, sized 10 as in sp_Ramo_Seccion.
            db.AddOutParameter(cmd, "pSECCION", DbType.Int32, 10)

            Dim resultado As Integer
            resultado = db.ExecuteNonQuery(cmd)

            ' The output is read as text, so the section value is never converted to a number in
            ' this method.
            valor_retorno = db.GetParameterValue(cmd, "pSECCION").ToString

            ' A null pSECCION turns into an empty string, so the result is then just "0|".
            valor_retorno = "0|" & Trim(valor_retorno)
            Return valor_retorno
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("getSeccion - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Records a file name, date and status through sp_registra_archivo_procesado, outside trTEDEF,
    ''' and returns the count ExecuteNonQuery reports.
    ''' </summary>
    Public Function registra_archivo_procesado_int(ByVal p_vc_nombreFile As String, ByVal p_vc_fecha As String, ByVal p_vc_estado As String) As Integer
        Try
            ' Runs on db with no transaction, so the record is committed at once, independent of
            ' trTEDEF.
            Dim cmd As OracleCommand = db.GetStoredProcCommand("sp_registra_archivo_procesado")
            db.AddInParameter(cmd, "p_vc_nombreFile", DbType.String, p_vc_nombreFile)
            db.AddInParameter(cmd, "p_vc_fecha", DbType.String, p_vc_fecha)
            db.AddInParameter(cmd, "p_vc_estado", DbType.String, p_vc_estado)
            ' The return value below comes from ExecuteNonQuery, not from n_result.
            db.AddOutParameter(cmd, "n_result", DbType.Int32, 0)
            Dim resultado As Integer
            resultado = db.ExecuteNonQuery(cmd)

            Return resultado

        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            ' Uses the "Errores" label, like InsertaArchivosProcesados.
            sw.WriteLine("registra_archivo_procesado_int - Errores: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

End Class
