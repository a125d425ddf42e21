' Validates a fixed-width invoice text file one line at a time by cutting each record into
' twenty-two positional fields and checking each field with its own routine. ListaFactura opens
' the file and passes every line to ValidarLineaFactura, which calls the field checks in column
' order. Each check stores the raw value in a property, and on failure it records a code, a field
' number and the value in three parallel lists and sets pDESCRIPCION and pOBSERVACIONES. A line
' with no failures becomes a row of TFactura; otherwise each recorded failure becomes a row of
' TError, and PValidaFactura reports the outcome. The properties and error lists are shared by
' every check and every line, so the checks must run in this order, one line at a time, on a
' single instance.
Imports System.Data.OracleClient
Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Oracle
Imports System.Data.Common


''' <summary>
''' Holds the state of one invoice line at a time: every line, and every check within it, overwrites
''' the properties, while TFactura and TError collect results across lines.
''' </summary>
Public Class ValidarFactura
    Dim objIQS As ValidaDRALARIA
    ''' <summary>
    ''' oLiq answers the clinic lookup in bExisteClinica. It and objIQS are built in the constructor
    ''' from the same connection string and log path as db.
    ''' </summary>
    Dim oLiq As Liquidaciones
    ''' <summary>
    ''' ArrErr, ArrErrCampo and ArrErrDato are parallel lists. Each failing check called from
    ''' ValidarLineaFactura adds one entry to all three, so index i describes the same error in each,
    ''' and ValidarLineaFactura reads them that way.
    ''' </summary>
    Dim ArrErr As New ArrayList
    Dim ArrErrCampo As New ArrayList
    Dim ArrErrDato As New ArrayList
    ''' <summary>
    ''' Enterprise Library Oracle database handle that insertaMecanismoPagoFactura uses to run its
    ''' stored procedure. It is public, so callers can also use it directly.
    ''' </summary>
    Public db As Database = Nothing
    ''' <summary>
    ''' Folder where the Catch blocks append to InsertarDatos.txt or ValidarFactura.txt. Each file
    ''' name is joined to this folder after a backslash.
    ''' </summary>
    Dim pathLog As String
    ''' <summary>
    ''' Accepted lines, one row for each line that passed every check. EstructuraTabla creates its
    ''' 27 string columns on first use, and no method in this class removes rows, so the table
    ''' accumulates across calls on the same instance.
    ''' </summary>
    Dim TFactura As New DataTable
    ''' <summary>
    ''' Rejected fields, one row per recorded failure, so a line with three bad fields gives three
    ''' rows. Whichever of EstructuraError or ErrorFac runs first builds the schema.
    ''' </summary>
    Public TError As New DataTable

    ''' <summary>
    ''' If any connection step fails, the error is appended to InsertarDatos.txt and rethrown.
    ''' </summary>
    Sub New(ByVal conectionString As String, ByVal pathLog As String)
        ' Stored before the Try because the Catch below needs it to locate the log file.
        Me.pathLog = pathLog
        Try
            ' If any of these three constructions throws, the later fields stay Nothing and no
            ' instance is returned, because the exception is rethrown.
            Me.db = New Oracle.OracleDatabase(conectionString)
            oLiq = New Liquidaciones(conectionString, pathLog)
            objIQS = New ValidaDRALARIA(conectionString, pathLog)
        Catch ex As Exception
            ' A StreamWriter opened with append True creates the file when it is missing and adds
            ' to its end otherwise.
            Dim escribir As New IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            escribir.WriteLine("Surgieron errores al intentar conectarse a la Base de Datos <ValidarFactura.Oracle>." & ex.Message)
            escribir.Close()
            escribir = Nothing
            ' Throw without an operand rethrows the exception and keeps its original stack trace,
            ' unlike the Throw ex used elsewhere in this class.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Backing fields for the public properties below. All except nValidaFactura hold the raw
    ''' fixed-width text of a field. The check that reads a field overwrites its backing field, so
    ''' after ValidarLineaFactura these fields describe the last line validated.
    ''' </summary>
    Dim nd_fec_envio As String
    Dim nd_hora_envio As String
    Dim nc_nro_tipo_lote As String
    Dim nc_nro_lote As String
    Dim nc_nro_entidad_financia As String
    Dim nc_nro_ruc_presta_servi As String
    Dim nc_nro_sede_presta_servi As String
    Dim nc_nro_tip_docpago As String
    Dim nc_nro_doc_pago As String
    Dim nc_tip_entida_factura As String
    Dim nc_fec_emision As String
    Dim nc_nro_mecapago As String
    Dim ni_cant_servi_presta As String
    Dim nc_fec_ini_peri_pacta As String
    Dim nf_monto_prepactado As String
    Dim nc_nro_tipomoneda As String
    Dim nf_monto_neto As String
    Dim nf_igv_monto As String
    Dim nf_monto_total As String
    Dim nc_nro_tipdoc_ref As String
    Dim nc_nro_docref As String
    Dim nc_ind_glob_docfac As String
    Dim nc_fec_recep_transa As String
    Dim nd_fec_recep_doc As String
    Dim nc_cod_seps_enti_prestaservi As String
    Dim nc_nro_recep_eps As String
    ''' <summary>
    ''' Set to 1 after a line passes and 0 after it fails. ListaFactura also forces it to 0 when any
    ''' line of the file failed.
    ''' </summary>
    Dim nValidaFactura As Integer
    Dim nIDFACTURA As String
    Dim nFECHAREGISTRO As String
    Dim nIDERROR As String
    Dim nDESCRIPCION As String
    Dim nOBSERVACIONES As String
    ''' <summary>
    ''' Each property is a plain get and set over its field. The Val* checks set the values,
    ''' ValidarLineaFactura reads them back to build the TFactura row, and assigning a value
    ''' performs no validation.
    ''' </summary>
    Public Property Pd_fec_envio() As String
        Get
            Return nd_fec_envio
        End Get
        Set(value As String)
            nd_fec_envio = value
        End Set
    End Property
    Public Property Pd_hora_envio() As String
        Get
            Return nd_hora_envio
        End Get
        Set(value As String)
            nd_hora_envio = value
        End Set
    End Property
    Public Property Pc_nro_tipo_lote() As String
        Get
            Return nc_nro_tipo_lote
        End Get
        Set(value As String)
            nc_nro_tipo_lote = value
        End Set
    End Property
    Public Property Pc_nro_lote() As String
        Get
            Return nc_nro_lote
        End Get
        Set(value As String)
            nc_nro_lote = value
        End Set
    End Property
    Public Property Pc_nro_entidad_financia() As String
        Get
            Return nc_nro_entidad_financia
        End Get
        Set(value As String)
            nc_nro_entidad_financia = value
        End Set
    End Property
    Public Property Pc_nro_ruc_presta_servi() As String
        Get
            Return nc_nro_ruc_presta_servi
        End Get
        Set(value As String)
            nc_nro_ruc_presta_servi = value
        End Set
    End Property
    Public Property Pc_nro_sede_presta_servi() As String
        Get
            Return nc_nro_sede_presta_servi
        End Get
        Set(value As String)
            nc_nro_sede_presta_servi = value
        End Set
    End Property
    Public Property Pc_nro_tip_docpago() As String
        Get
            Return nc_nro_tip_docpago
        End Get
        Set(value As String)
            nc_nro_tip_docpago = value
        End Set
    End Property
    Public Property Pc_nro_doc_pago() As String
        Get
            Return nc_nro_doc_pago
        End Get
        Set(value As String)
            nc_nro_doc_pago = value
        End Set
    End Property
    Public Property Pc_tip_entida_factura() As String
        Get
            Return nc_tip_entida_factura
        End Get
        Set(value As String)
            nc_tip_entida_factura = value
        End Set
    End Property
    ''' <summary>
    ''' FechaEmision writes nc_fec_emision directly instead of going through this setter; the stored
    ''' result is the same.
    ''' </summary>
    Public Property Pc_fec_emision() As String
        Get
            Return nc_fec_emision
        End Get
        Set(value As String)
            nc_fec_emision = value
        End Set
    End Property
    Public Property Pc_nro_mecapago() As String
        Get
            Return nc_nro_mecapago
        End Get
        Set(value As String)
            nc_nro_mecapago = value
        End Set
    End Property
    Public Property Pi_cant_servi_presta() As String
        Get
            Return ni_cant_servi_presta
        End Get
        Set(value As String)
            ni_cant_servi_presta = value
        End Set
    End Property
    Public Property Pc_fec_ini_peri_pacta() As String
        Get
            Return nc_fec_ini_peri_pacta
        End Get
        Set(value As String)
            nc_fec_ini_peri_pacta = value
        End Set
    End Property
    Public Property Pf_monto_prepactado() As String
        Get
            Return nf_monto_prepactado
        End Get
        Set(value As String)
            nf_monto_prepactado = value
        End Set
    End Property
    Public Property Pc_nro_tipomoneda() As String
        Get
            Return nc_nro_tipomoneda
        End Get
        Set(value As String)
            nc_nro_tipomoneda = value
        End Set
    End Property
    Public Property Pf_monto_neto() As String
        Get
            Return nf_monto_neto
        End Get
        Set(value As String)
            nf_monto_neto = value
        End Set
    End Property
    Public Property Pf_igv_monto() As String
        Get
            Return nf_igv_monto
        End Get
        Set(value As String)
            nf_igv_monto = value
        End Set
    End Property
    Public Property Pf_monto_total() As String
        Get
            Return nf_monto_total
        End Get
        Set(value As String)
            nf_monto_total = value
        End Set
    End Property
    Public Property Pc_nro_tipdoc_ref() As String
        Get
            Return nc_nro_tipdoc_ref
        End Get
        Set(value As String)
            nc_nro_tipdoc_ref = value
        End Set
    End Property
    Public Property Pc_nro_docref() As String
        Get
            Return nc_nro_docref
        End Get
        Set(value As String)
            nc_nro_docref = value
        End Set
    End Property
    Public Property Pc_ind_glob_docfac() As String
        Get
            Return nc_ind_glob_docfac
        End Get
        Set(value As String)
            nc_ind_glob_docfac = value
        End Set
    End Property
    Public Property Pc_fec_recep_transa() As String
        Get
            Return nc_fec_recep_transa
        End Get
        Set(value As String)
            nc_fec_recep_transa = value
        End Set
    End Property
    Public Property Pd_fec_recep_doc() As String
        Get
            Return nd_fec_recep_doc
        End Get
        Set(value As String)
            nd_fec_recep_doc = value
        End Set
    End Property

    Public Property Pc_cod_seps_enti_prestaservi() As String
        Get
            Return nc_cod_seps_enti_prestaservi
        End Get
        Set(value As String)
            nc_cod_seps_enti_prestaservi = value
        End Set
    End Property
    Public Property Pc_nro_recep_eps() As String
        Get
            Return nc_nro_recep_eps
        End Get
        Set(value As String)
            nc_nro_recep_eps = value
        End Set
    End Property
    ''' <summary>
    ''' The result flag that ListaFactura reads after each line, because it is what tells a passed
    ''' line from a failed one.
    ''' </summary>
    Public Property PValidaFactura() As Integer
        Get
            Return nValidaFactura
        End Get
        Set(value As Integer)
            nValidaFactura = value
        End Set
    End Property
    Public Property pIdFactura() As String
        Get
            Return nIDFACTURA
        End Get
        Set(value As String)
            nIDFACTURA = value
        End Set
    End Property
    Public Property pFECHAREGISTRO() As String
        Get
            Return nFECHAREGISTRO
        End Get
        Set(value As String)
            nFECHAREGISTRO = value
        End Set
    End Property
    Public Property pIDERROR() As String
        Get
            Return nIDERROR
        End Get
        Set(value As String)
            nIDERROR = value
        End Set
    End Property
    ''' <summary>
    ''' Every failing check overwrites this value, so after a line it holds only the message of the
    ''' last failing check. EstructuraError copies that single message into every error row of the
    ''' line.
    ''' </summary>
    Public Property pDESCRIPCION() As String
        Get
            Return nDESCRIPCION
        End Get
        Set(value As String)
            nDESCRIPCION = value
        End Set
    End Property
    ''' <summary>
    ''' Each failing check sets this together with pDESCRIPCION, but ValidarLineaFactura does not
    ''' pass it to the TError rows.
    ''' </summary>
    Public Property pOBSERVACIONES() As String
        Get
            Return nOBSERVACIONES
        End Get
        Set(value As String)
            nOBSERVACIONES = value
        End Set
    End Property
    ''' <summary>
    ''' Validates one record whose fields end at column 149. Each field is cut with Mid (1-based
    ''' start and length), checked, and counted if it fails. iFila is the 1-based line number in the
    ''' file and is copied into each error row.
    ''' </summary>
    Public Function ValidarLineaFactura(ByVal Linea As String, ByVal iFila As Integer) As Boolean
        Try
            ' Counts the failing checks. Every check that returns False also adds exactly one
            ' entry to each error list, so errorEstuct equals ArrErr.Count and zero means the
            ' lists are empty.
            Dim errorEstuct As Integer = 0
            Dim iGenerarError As Integer = 0
            Dim cRuc As String = ""
            Dim cSede As String = ""
            Dim valor As String = ""
            Dim ModalidadPago As String = ""
            Dim DocRefIgv As String = ""
            Dim MontoPrepactado As String = ""
            Dim MIgv As String = ""
            Dim MontoNeto As String = ""
            Dim DocumentoReferencia As String = ""

            ' Field 1, columns 1-8, is the send date as AAAAMMDD. Mid does not throw on a short
            ' line; it returns a shorter or empty string. Checks that use Substring can then
            ' throw, and that lands in the Catch below and stops the whole file.
            valor = Mid(Linea, 1, 8)
            If Not EsFecha(valor, 1, True) Then
                errorEstuct = errorEstuct + 1
            End If
            ' Field 2, columns 9-14, is the send time as HHMMSS.
            valor = Mid(Linea, 9, 6)
            If Not EsHora(valor, 2) Then
                errorEstuct = errorEstuct + 1
            End If
            ' Field 3, columns 15-16, is the lot type.
            valor = Mid(Linea, 15, 2)
            If Not ValTipoLote(valor, 3) Then
                errorEstuct = errorEstuct + 1
            End If
            ' Field 4, columns 17-23, is the seven-character lot number.
            valor = Mid(Linea, 17, 7)
            If Not ValNumeroLote(valor, 4) Then
                errorEstuct = errorEstuct + 1
            End If
            ' Field 5, columns 24-25, is the financing entity code.
            valor = Mid(Linea, 24, 2)
            If Not ValCodFinanciador(valor, 5) Then
                errorEstuct = errorEstuct + 1
            End If
            ' cRuc and cSede keep the raw RUC and branch text for the clinic lookup. That lookup
            ' runs even when either field failed its own format check, so one bad RUC can produce
            ' two errors: code 6 and code 8.
            valor = Mid(Linea, 26, 11)
            cRuc = valor
            If Not ValRucFacturador(valor, 6) Then
                errorEstuct = errorEstuct + 1
            End If
            valor = Mid(Linea, 37, 5)
            cSede = valor
            If Not ValSedeFacturador(valor, 7) Then
                errorEstuct = errorEstuct + 1
            End If

            ' Database lookup through oLiq. A miss is recorded against field 7 with both values
            ' wrapped in bars, so leading or trailing spaces show in the error text.
            If Not bExisteClinica(cRuc, cSede) Then
                errorEstuct = errorEstuct + 1
            End If

            ' Field 8, columns 42-43, is the payment document type. Field 9 follows in columns
            ' 44-54.
            valor = Mid(Linea, 42, 2)
            If Not ValTipoDocPago(valor, 8) Then
                errorEstuct = errorEstuct + 1
            End If
            valor = Mid(Linea, 44, 11)
            If Not ValNumeroDocPago(valor, 9) Then
                errorEstuct = errorEstuct + 1
            End If
            ' Field 10, column 55, is the billing entity type.
            valor = Mid(Linea, 55, 1)
            If Not ValTipoEntidaFactura(valor, 10) Then
                errorEstuct = errorEstuct + 1
            End If
            ' Field 11, columns 56-63, is the issue date as AAAAMMDD.
            valor = Mid(Linea, 56, 8)
            If Not FechaEmision(valor, 11) Then
                errorEstuct = errorEstuct + 1
            End If
            ' Field 12 is the payment mechanism. Its raw text, valid or not, steers fields 14, 15
            ' and 19. Modes 02 and 05 expect a start date, a prepaid amount, and a total equal to
            ' prepaid plus IGV. Every other value expects fields 14 and 15 blank and a total equal
            ' to net plus IGV.
            valor = Mid(Linea, 64, 2)
            ModalidadPago = valor
            If Not ValMecanismoPago(valor, 12) Then
                errorEstuct = errorEstuct + 1
            End If
            ' Field 13, columns 66-70, is the number of services. It may be blank.
            valor = Mid(Linea, 66, 5)
            If Not CantidadPrestaciones(valor, 13) Then
                errorEstuct = errorEstuct + 1
            End If
            ' Field 14, columns 71-78, is the period start date. Whether it is required or must be
            ' blank depends on ModalidadPago.
            valor = Mid(Linea, 71, 8)
            If Not FechaInicioPeriodo(valor, ModalidadPago, 14) Then
                errorEstuct = errorEstuct + 1
            End If
            ' Field 15, columns 79-92, is 14 characters long. It is kept in MontoPrepactado for
            ' the total check at field 19.
            valor = Mid(Linea, 79, 14)
            MontoPrepactado = valor
            If Me.MontoPrePactado(ModalidadPago, valor, 15) = False Then
                errorEstuct = errorEstuct + 1
            End If
            ' Field 16, columns 93-94, is the currency type.
            valor = Mid(Linea, 93, 2)
            If Not TipoMoneda(valor, 16) Then
                errorEstuct = errorEstuct + 1
            End If
            ' Field 17, columns 95-108, is the net amount. It is kept in MontoNeto for the total
            ' check.
            valor = Mid(Linea, 95, 14)
            MontoNeto = valor
            If Not ValMontoNeto(ModalidadPago, valor, 17) Then
                errorEstuct = errorEstuct + 1
            End If
            ' Field 18, columns 109-122, is the IGV. Its rule depends on the reference document
            ' type in column 137, which is read here before its own check at field 20. With 'E',
            ' the IGV text is not examined.
            valor = Mid(Linea, 109, 14)
            DocRefIgv = Mid(Linea, 137, 1)
            MIgv = valor
            If Not ValMontoIgv(DocRefIgv, valor, 18) Then
                errorEstuct = errorEstuct + 1
            End If
            ' Field 19, columns 123-136, is the total. It is compared against the raw prepaid, IGV
            ' and net texts gathered above.
            valor = Mid(Linea, 123, 14)
            If Not MontoTotalFactura(ModalidadPago, MontoPrepactado, 15, MIgv, 18, MontoNeto, 17, valor, 19) Then
                errorEstuct = errorEstuct + 1
            End If
            ' Field 20, column 137, is read a second time here for its own check and kept for
            ' field 21.
            valor = Mid(Linea, 137, 1)
            DocumentoReferencia = valor
            If Not ValTipoDocFacturadorReferencia(valor, 20) Then
                errorEstuct = errorEstuct + 1
            End If
            ' Field 21, columns 138-148, is the reference document number. What it must contain
            ' depends on field 20.
            valor = Mid(Linea, 138, 11)
            If Not ValNumeroPagoReferencia(DocumentoReferencia, valor, 21) Then
                errorEstuct = errorEstuct + 1
            End If
            ' Field 22, column 149, is the last field of the record.
            valor = Mid(Linea, 149, 1)
            If Not ValIndicadorGlobalDocFacturador(valor, 22) Then
                errorEstuct = errorEstuct + 1
            End If

            ' Fields 23 to 26 are not taken from the record. The two reception dates are left
            ' blank, and the provider code and the EPS reception number get the same fixed values
            ' for every line.
            Pc_fec_recep_transa = ""
            Pd_fec_recep_doc = ""
            Pc_cod_seps_enti_prestaservi = "99-9999-9"
            Pc_nro_recep_eps = "837"

            ' For an accepted line, the properties filled by the checks are copied into a new
            ' TFactura row. The last argument joins the RUC, branch, payment document type and
            ' normalized document number into one idFactura text. For example, an 11-character
            ' RUC, a 5-character branch, type '01' and '1-1234' are concatenated with no
            ' separator.
            If errorEstuct = 0 Then
                'Sino ha Encontrado Error esta Correcta
                EstructuraTabla(Pd_fec_envio, Pd_hora_envio, Pc_nro_tipo_lote, Pc_nro_lote, Pc_nro_entidad_financia, Pc_nro_ruc_presta_servi, Pc_nro_sede_presta_servi, Pc_nro_tip_docpago, Pc_nro_doc_pago, Pc_tip_entida_factura, Pc_fec_emision, Pc_nro_mecapago, Pi_cant_servi_presta, Pc_fec_ini_peri_pacta, Pf_monto_prepactado, Pc_nro_tipomoneda, Pf_monto_neto, Pf_igv_monto, Pf_monto_total, Pc_nro_tipdoc_ref, Pc_nro_docref, Pc_ind_glob_docfac, Pc_fec_recep_transa, Pd_fec_recep_doc, Pc_nro_recep_eps, Pc_cod_seps_enti_prestaservi, Pc_nro_ruc_presta_servi & Pc_nro_sede_presta_servi & Pc_nro_tip_docpago & Pc_nro_doc_pago)
                PValidaFactura = 1
            Else
                ' Adds one TError row per failure. IDERROR gets the 1-based position in the list,
                ' IDFACTURA gets the document number, and OBSERVACIONES gets the error code from
                ' ArrErr. iCampo and sDato come from the parallel lists at the same index.
                For iGenerarError = 0 To ArrErr.Count - 1
                    ' In the FECHAREGISTRO format string, '/' and ':' are replaced by the current
                    ' culture's date and time separators.
                    EstructuraError((iGenerarError + 1), Pc_nro_ruc_presta_servi, Pc_nro_sede_presta_servi, Pc_nro_tip_docpago, Pc_nro_doc_pago.ToString, Format(Now(), "dd/MM/yyyy HH:mm:ss"), pDESCRIPCION.ToString, ArrErr(iGenerarError).ToString, 1, 0, Linea, 0, iFila, ArrErrCampo(iGenerarError), ArrErrDato(iGenerarError))
                Next
                PValidaFactura = 0
                ' Clearing here makes the next line's entries start at index 0. On success the
                ' lists are already empty, so no clearing is needed there.
                ArrErr.Clear()
                ArrErrCampo.Clear()
                ArrErrDato.Clear()
            End If
        Catch ex As Exception
            Dim escribir As New IO.StreamWriter(pathLog & "\ValidarFactura.txt", True)
            escribir.WriteLine("ValidarFactura - Error: " & ex.Message)
            escribir.Close()
            escribir = Nothing
            ' The failed line's entries must not reach the next line validated.
            ArrErr.Clear()
            ArrErrCampo.Clear()
            ArrErrDato.Clear()
            ' Throw ex rethrows the exception but resets its stack trace to this point.
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Runs the stored procedure insertaMecanismoPagoFactura with the provider RUC, branch, payment
    ''' document type, document number and payment mechanism, all bound as strings. The Integer that
    ''' ExecuteNonQuery returns is turned into the String result by the implicit conversion on
    ''' Return. Failures are logged to ValidarFactura.txt and rethrown.
    ''' </summary>
    Public Function insertaMecanismoPagoFactura(ByVal pRucFacturador As String, ByVal pSedeFacturador As String, ByVal pTipoDocPago As String, ByVal pNumeroDocPago As String, ByVal pMecanismoPago As String) As String
        Try
            ' GetStoredProcCommand returns a DbCommand. The cast to OracleCommand relies on db
            ' being an OracleDatabase.
            Dim comm As OracleCommand = CType(Me.db.GetStoredProcCommand("insertaMecanismoPagoFactura"), OracleCommand)
            ' Each parameter name here must match an argument of the stored procedure.
            Me.db.AddInParameter(comm, "pC_NRO_RUC_PRESTA_SERVI", DbType.String, pRucFacturador)
            Me.db.AddInParameter(comm, "pC_NRO_SEDE_PRESTA_SERVI", DbType.String, pSedeFacturador)
            Me.db.AddInParameter(comm, "pC_NRO_TIP_DOCPAGO", DbType.String, pTipoDocPago)
            Me.db.AddInParameter(comm, "pC_NRO_DOC_PAGO", DbType.String, pNumeroDocPago)
            Me.db.AddInParameter(comm, "pC_NRO_MECAPAGO", DbType.String, pMecanismoPago)
            Dim ival As Integer = Me.db.ExecuteNonQuery(comm)
            Return ival
        Catch ex As Exception
            Dim escribir As New IO.StreamWriter(pathLog & "\ValidarFactura.txt", True)
            escribir.WriteLine("insertaMecanismoPagoFactura - Error: " & ex.Message)
            escribir.Close()
            escribir = Nothing
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Returns TError itself, not a copy, so the caller sees later additions.
    ''' </summary>
    Public Function ListaErrores() As DataTable
        Return TError
    End Function
    ''' <summary>
    ''' Reads the file at ruta and validates every line it returns, counting lines from 1. It
    ''' returns TFactura with the accepted lines; the rejected fields are in TError, which
    ''' ListaErrores exposes.
    ''' </summary>
    Public Function ListaFactura(ByVal ruta As String) As DataTable
        ' True means no line has failed yet. It becomes False on the first failed line and stays
        ' False.
        Dim ErrorGeneral As Boolean = True
        Dim NroFila As Integer = 0
        Dim archivo As IO.StreamReader = Nothing

        Try
            Dim linea As String = ""
            archivo = IO.File.OpenText(ruta)


            ' At end of file Peek returns -1, so this condition stays true. The loop ends through
            ' the Exit Do below, when ReadLine returns Nothing.
            Do While archivo.Peek - 1 <> 0 'Leyendo Cada 1 Linea del contenido
                linea = archivo.ReadLine()
                If Not linea Is Nothing Then
                    ' NroFila counts every line read, so error rows carry the file's own line
                    ' number. An empty line also reaches ValidarLineaFactura, where EsFecha's
                    ' Substring throws on the empty date and the Catch stops the whole read.
                    NroFila = NroFila + 1
                    ' The outcome of each line is read from PValidaFactura, which
                    ' ValidarLineaFactura sets.
                    ValidarLineaFactura(linea, NroFila)

                    If PValidaFactura = 0 Then
                        ErrorGeneral = False
                    End If
                Else
                    Exit Do
                End If
            Loop
            ' After the loop, PValidaFactura holds only the last line's outcome, so it is forced
            ' to 0 when any earlier line failed. It stays 1 only if every line passed. For an
            ' empty file it keeps whatever value it had before.
            If Not ErrorGeneral Then
                PValidaFactura = 0
            End If
            Return TFactura
        Catch ex As Exception
            ' A read or validation exception also reports failure through PValidaFactura before it
            ' is logged and rethrown.
            PValidaFactura = 0
            Dim escribir As New IO.StreamWriter(pathLog & "\ValidarFactura.txt", True)
            escribir.WriteLine("ListaFactura - Error: " & ex.Message)
            escribir.Close()
            escribir = Nothing
            Throw ex
        Finally
            ' Finally closes the reader whether the loop finished or threw. archivo is Nothing
            ' only when OpenText itself failed.
            If archivo IsNot Nothing Then
                archivo.Close()
            End If
        End Try


    End Function
    ''' <summary>
    ''' Appends one TFactura row from 27 string values and builds the columns on the first call.
    ''' Values are stored by column name, so the position of each argument in the call decides which
    ''' column receives it.
    ''' </summary>
    Public Sub EstructuraTabla(ByVal d_fec_envio As String, ByVal d_hora_envio As String, ByVal c_nro_tipo_lote As String, ByVal c_nro_lote As String, ByVal c_nro_entidad_financia As String, ByVal c_nro_ruc_presta_servi As String, ByVal c_nro_sede_presta_servi As String, ByVal c_nro_tip_docpago As String, ByVal c_nro_doc_pago As String, ByVal c_tip_entida_factura As String, ByVal c_fec_emision As String, ByVal c_nro_mecapago As String, ByVal i_cant_servi_presta As String, ByVal c_fec_ini_peri_pacta As String, ByVal f_monto_prepactado As String, ByVal c_nro_tipomoneda As String, ByVal f_monto_neto As String, ByVal f_igv_monto As String, ByVal f_monto_total As String, ByVal c_nro_tipdoc_ref As String, ByVal c_nro_docref As String, ByVal c_ind_glob_docfac As String, ByVal c_fec_recep_transa As String, ByVal d_fec_recep_doc As String, ByVal c_cod_seps_enti_prestaservi As String, ByVal c_nro_recep_eps As String, ByVal idFactura As String)

        Try
            ' A column count of zero means the schema has not been built yet. The table is never
            ' reset, so this block runs once per instance.
            If TFactura.Columns.Count = 0 Then
                TFactura.Columns.Add("d_fec_envio", GetType(String))
                TFactura.Columns.Add("d_hora_envio", GetType(String))
                TFactura.Columns.Add("c_nro_tipo_lote", GetType(String))
                TFactura.Columns.Add("c_nro_lote", GetType(String))
                TFactura.Columns.Add("c_nro_entidad_financia", GetType(String))
                TFactura.Columns.Add("c_nro_ruc_presta_servi", GetType(String))
                TFactura.Columns.Add("c_nro_sede_presta_servi", GetType(String))
                TFactura.Columns.Add("c_nro_tip_docpago", GetType(String))
                TFactura.Columns.Add("c_nro_doc_pago", GetType(String))
                TFactura.Columns.Add("c_tip_entida_factura", GetType(String))
                TFactura.Columns.Add("c_fec_emision", GetType(String))
                TFactura.Columns.Add("c_nro_mecapago", GetType(String))
                TFactura.Columns.Add("i_cant_servi_presta", GetType(String))
                TFactura.Columns.Add("c_fec_ini_peri_pacta", GetType(String))
                TFactura.Columns.Add("f_monto_prepactado", GetType(String))
                TFactura.Columns.Add("c_nro_tipomoneda", GetType(String))
                TFactura.Columns.Add("f_monto_neto", GetType(String))
                TFactura.Columns.Add("f_igv_monto", GetType(String))
                TFactura.Columns.Add("f_monto_total", GetType(String))
                TFactura.Columns.Add("c_nro_tipdoc_ref", GetType(String))
                TFactura.Columns.Add("c_nro_docref", GetType(String))
                TFactura.Columns.Add("c_ind_glob_docfac", GetType(String))
                TFactura.Columns.Add("c_fec_recep_transa", GetType(String))
                TFactura.Columns.Add("d_fec_recep_doc", GetType(String))
                TFactura.Columns.Add("c_cod_seps_enti_prestaservi", GetType(String))
                TFactura.Columns.Add("c_nro_recep_eps", GetType(String))
                TFactura.Columns.Add("idFactura", GetType(String))
            End If
            Dim LineaFact As DataRow = TFactura.NewRow()
            ' .ToString on a String returns the same text but throws on Nothing, so every argument
            ' used this way must already be set. c_nro_entidad_financia, f_monto_prepactado and
            ' d_fec_recep_doc are assigned without it.
            LineaFact.Item("d_fec_envio") = d_fec_envio.ToString
            LineaFact.Item("d_hora_envio") = d_hora_envio.ToString
            LineaFact.Item("c_nro_tipo_lote") = c_nro_tipo_lote.ToString
            LineaFact.Item("c_nro_lote") = c_nro_lote.ToString
            LineaFact.Item("c_nro_entidad_financia") = c_nro_entidad_financia
            LineaFact.Item("c_nro_ruc_presta_servi") = c_nro_ruc_presta_servi.ToString
            LineaFact.Item("c_nro_sede_presta_servi") = c_nro_sede_presta_servi.ToString
            LineaFact.Item("c_nro_tip_docpago") = c_nro_tip_docpago.ToString
            LineaFact.Item("c_nro_doc_pago") = c_nro_doc_pago.ToString
            LineaFact.Item("c_tip_entida_factura") = c_tip_entida_factura.ToString
            LineaFact.Item("c_fec_emision") = c_fec_emision.ToString
            LineaFact.Item("c_nro_mecapago") = c_nro_mecapago.ToString
            LineaFact.Item("i_cant_servi_presta") = i_cant_servi_presta.ToString
            LineaFact.Item("c_fec_ini_peri_pacta") = c_fec_ini_peri_pacta.ToString
            LineaFact.Item("f_monto_prepactado") = f_monto_prepactado
            LineaFact.Item("c_nro_tipomoneda") = c_nro_tipomoneda.ToString
            LineaFact.Item("f_monto_neto") = f_monto_neto.ToString
            LineaFact.Item("f_igv_monto") = f_igv_monto.ToString
            LineaFact.Item("f_monto_total") = f_monto_total.ToString
            LineaFact.Item("c_nro_tipdoc_ref") = c_nro_tipdoc_ref.ToString
            LineaFact.Item("c_nro_docref") = c_nro_docref.ToString
            LineaFact.Item("c_ind_glob_docfac") = c_ind_glob_docfac.ToString
            LineaFact.Item("c_fec_recep_transa") = c_fec_recep_transa.ToString
            LineaFact.Item("d_fec_recep_doc") = d_fec_recep_doc
            LineaFact.Item("c_cod_seps_enti_prestaservi") = c_cod_seps_enti_prestaservi.ToString
            LineaFact.Item("c_nro_recep_eps") = c_nro_recep_eps.ToString
            LineaFact.Item("idFactura") = idFactura.ToString
            TFactura.Rows.Add(LineaFact)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ' CREAR LA TABLA DE ERRORES
    Public Sub EstructuraError(ByVal IDERROR As String, ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal C_NRO_TIP_DOCPAGO As String, ByVal IDFACTURA As String, ByVal FECHAREGISTRO As String, ByVal DESCRIPCION As String, ByVal OBSERVACIONES As String, ByVal C_NRO_CORRE_PRESTA As Integer, ByVal C_NRO_CORRE_ATE As Integer, sLinea As String, n9Digitos As Integer, iFila As Integer, iCampo As Integer, sDato As String)
        Try
            ' If ErrorFac built TError first, the table already has columns, so this block is
            ' skipped. The assignments below then need the columns ErrorFac did not create, so
            ' EstructuraError must be the first method to touch TError.
            If TError.Columns.Count = 0 Then
                TError.Columns.Add("FECHAREGISTRO", GetType(String))
                TError.Columns.Add("C_NRO_RUC_PRESTA_SERVI", GetType(String))
                TError.Columns.Add("C_NRO_SEDE_PRESTA_SERVI", GetType(String))
                TError.Columns.Add("C_NRO_TIP_DOCPAGO", GetType(String))
                TError.Columns.Add("IDFACTURA", GetType(String))
                TError.Columns.Add("C_NRO_CORRE_PRESTA", GetType(Integer))
                TError.Columns.Add("C_NRO_CORRE_ATE", GetType(Integer))
                TError.Columns.Add("IDERROR", GetType(String))
                TError.Columns.Add("DESCRIPCION", GetType(String))
                TError.Columns.Add("OBSERVACIONES", GetType(String))
                TError.Columns.Add("LINEA_DE_DATOS", GetType(String))
                TError.Columns.Add("n9Digitos", GetType(Integer))
                TError.Columns.Add("iFila", GetType(Integer))
                TError.Columns.Add("iCampo", GetType(Integer))
                TError.Columns.Add("sDato", GetType(String))
            End If
            Dim LineaErr As DataRow = TError.NewRow()

            LineaErr.Item("IDERROR") = IDERROR.ToString
            LineaErr.Item("C_NRO_RUC_PRESTA_SERVI") = C_NRO_RUC_PRESTA_SERVI.ToString
            LineaErr.Item("C_NRO_SEDE_PRESTA_SERVI") = C_NRO_SEDE_PRESTA_SERVI.ToString
            LineaErr.Item("C_NRO_TIP_DOCPAGO") = C_NRO_TIP_DOCPAGO.ToString
            LineaErr.Item("IDFACTURA") = IDFACTURA.ToString
            LineaErr.Item("FECHAREGISTRO") = FECHAREGISTRO.ToString
            LineaErr.Item("DESCRIPCION") = DESCRIPCION.ToString
            LineaErr.Item("OBSERVACIONES") = OBSERVACIONES.ToString

            ' The Integer arguments are written as text, and the DataRow converts them back for
            ' these Integer columns.
            LineaErr.Item("C_NRO_CORRE_PRESTA") = C_NRO_CORRE_PRESTA.ToString
            LineaErr.Item("C_NRO_CORRE_ATE") = C_NRO_CORRE_ATE.ToString
            LineaErr.Item("LINEA_DE_DATOS") = sLinea
            ' ValidarLineaFactura always passes 1 and 0 for the two correlative numbers and 0 for
            ' n9Digitos.
            LineaErr.Item("n9Digitos") = n9Digitos
            LineaErr.Item("iFila") = iFila
            LineaErr.Item("iCampo") = iCampo
            LineaErr.Item("sDato") = sDato

            TError.Rows.Add(LineaErr)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Adds a minimal error row with only the error id, RUC and branch. If EstructuraError built
    ''' the table first, the other columns of this row stay DBNull.
    ''' </summary>
    Public Sub ErrorFac(ByVal IDERROR As Integer, ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String)
        Try
            If TError.Columns.Count = 0 Then
                TError.Columns.Add("IDERROR", GetType(String))
                TError.Columns.Add("C_NRO_RUC_PRESTA_SERVI", GetType(String))
                TError.Columns.Add("C_NRO_SEDE_PRESTA_SERVI", GetType(String))

            End If
            Dim LineaErr As DataRow = TError.NewRow()

            LineaErr.Item("IDERROR") = IDERROR.ToString
            LineaErr.Item("C_NRO_RUC_PRESTA_SERVI") = C_NRO_RUC_PRESTA_SERVI.ToString
            LineaErr.Item("C_NRO_SEDE_PRESTA_SERVI") = C_NRO_SEDE_PRESTA_SERVI.ToString

            TError.Rows.Add(LineaErr)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ' FECHA
    Public Function EsFecha(ByVal fecha As String, ByVal iCampo As Integer, ByVal bError As Boolean) As Boolean
        Dim errorLinea As Boolean = False
        If Not fecha Is Nothing Then
            If IsNumeric(Trim(fecha.Substring(0, 4))) Then 'AÑO
                Dim annio As Integer = Int32.Parse(Trim(fecha.Substring(0, 4)))
                ' With the expected 8 characters, Length - 6 is 2, so this cut takes characters
                ' 5-6 for the month and the next takes 7-8 for the day. A longer value would widen
                ' both cuts.
                If IsNumeric(Trim(fecha.Substring(4, fecha.Length - 6))) Then 'MES
                    Dim mes As Integer = Int32.Parse(Trim(fecha.Substring(4, fecha.Length - 6)))
                    If IsNumeric(Trim(fecha.Substring(6, fecha.Length - 6))) Then 'DIA
                        Dim dia As Integer = Int32.Parse(Trim(fecha.Substring(6, fecha.Length - 6)))
                        ' The parsed Integers lose their leading zeros, so month 02 becomes 2.
                        ' IsDate reads the text using the current culture.
                        Dim f As String = annio & "/" & mes & "/" & dia
                        If IsDate(f) Then
                            errorLinea = True
                        End If
                    End If
                End If
            End If
        End If
        ' Only the send date (field 1) is kept here; FechaInicioPeriodo keeps its own date.
        If iCampo = 1 Then
            Pd_fec_envio = fecha
        End If
        ' bError False lets FechaInicioPeriodo reuse this test without adding entries, so that
        ' caller records its own single error.
        If Not errorLinea And bError Then
            pDESCRIPCION = "Factura = Fecha no Válida"
            ArrErr.Add("1")
            pOBSERVACIONES = "Factura = La Fecha Registrada no Corresponde la Formato AAAAMMDD"
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(fecha)
        End If


        Return errorLinea
    End Function
    '-----------HORA-------------
    Public Function EsHora(ByVal hora As String, ByVal iCampo As Integer) As Boolean
        Dim errorLinea As Boolean = False
        If IsNumeric(Trim(hora.Substring(0, 2))) Then

            If Int32.Parse(Trim(hora.Substring(0, 2))) <= 23 Then
                ' For a 6-character value Length - 4 is 2, so this cut and the next each take two
                ' characters.
                If IsNumeric(Trim(hora.Substring(2, hora.Length - 4))) Then
                    If Int32.Parse(Trim(hora.Substring(2, hora.Length - 4))) <= 59 Then
                        If IsNumeric(Trim(hora.Substring(4, hora.Length - 4))) Then
                            If Int32.Parse(Trim(hora.Substring(4, hora.Length - 4))) <= 59 Then
                                errorLinea = True
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Pd_hora_envio = hora
        If Not errorLinea Then
            pDESCRIPCION = "Hora no Válida"
            pOBSERVACIONES = "La Hora Registrada no Corresponde la Formato HHMMSS"
            ArrErr.Add("2")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(hora)
        End If
        Return errorLinea
    End Function
    ''' <summary>
    ''' Only '01' or '02' pass. The value is stored either way, and a failure records code 3.
    ''' </summary>
    Public Function ValTipoLote(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim errorLinea As Boolean = False
        If Valor = "01" Or Valor = "02" Then
            errorLinea = True
            Pc_nro_tipo_lote = Valor
        Else
            errorLinea = False
            Pc_nro_tipo_lote = Valor
            pDESCRIPCION = "Tipo de Lote no Valido"
            pOBSERVACIONES = "Tipo de lote Registrado es diferente a '01','02'"
            ArrErr.Add("3")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return errorLinea
    End Function
    '-----------LOTE-------------
    Public Function ValNumeroLote(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim errorLinea As Boolean = False
        If IsNumeric(Valor) Then
            errorLinea = True
            Pc_nro_lote = Valor
        Else
            errorLinea = False
            Pc_nro_lote = Valor
            pDESCRIPCION = "Número de Lote no Valido"
            pOBSERVACIONES = "Número de Lote no corresponde al rango Númerico del [0-9]"
            ArrErr.Add("4")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return errorLinea
    End Function
    '----------CODIGO FINANCINADOR------

    Public Function ValCodFinanciador(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        ' True = Correcto
        ' False = Linea Eliminada (Por Error)

        Dim errorLinea As Boolean = False
        If Valor = "LP" Or Valor = "99" Then
            errorLinea = True
            Pc_nro_entidad_financia = Valor
        Else
            errorLinea = False
            Pc_nro_entidad_financia = Valor
            pDESCRIPCION = "Codigo Financiador  No Valido"
            pOBSERVACIONES = "Codigo de Financiador es Diferente a 'LP'"
            ArrErr.Add("5")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return errorLinea
    End Function
    ''' <summary>
    ''' Passes only an 11-character value in which every character is accepted by Char.IsNumber.
    ''' Another length skips the scan but still fails through the length test below. A failure
    ''' records code 6.
    ''' </summary>
    Public Function ValRucFacturador(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim iCantidadError As Integer = 0
            Dim Caracter As String = ""
            Dim errorLinea As Boolean = False
            If Not Valor Is Nothing Or Valor <> "" Then
                If Len(Valor) = 11 Then
                    Dim cadena As Char() = Valor.ToCharArray()
                    For Each caracteres As Char In cadena
                        Caracter = caracteres
                        If Not Char.IsNumber(Caracter) Then
                            iCantidadError = iCantidadError + 1
                        End If
                    Next
                End If
            End If

            If iCantidadError = 0 And Len(Valor) = 11 Then
                errorLinea = True
                Pc_nro_ruc_presta_servi = Valor
            Else
                errorLinea = False
                Pc_nro_ruc_presta_servi = Valor
                pDESCRIPCION = "Número de Ruc No Valido"
                pOBSERVACIONES = "Nº de Ruc No Valido o el Nº está en blanco"
                ArrErr.Add("6")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If
            Return errorLinea
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Only the length is checked, and Mid returns 5 characters whenever the line reaches column
    ''' 41, so this fails only on a short line. Its code is the text 'DFAC  Codigo de Sede no
    ''' Valido' instead of a number.
    ''' </summary>
    Public Function ValSedeFacturador(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim errorLinea As Boolean = False
        If Len(Valor) = 5 Then
            errorLinea = True
            Pc_nro_sede_presta_servi = Valor
        Else
            errorLinea = False
            Pc_nro_sede_presta_servi = Valor
            pDESCRIPCION = "Codigo de Sede no Valido"
            pOBSERVACIONES = "Codigo de Sede no Valido"
            ArrErr.Add("DFAC  Codigo de Sede no Valido")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return errorLinea
    End Function
    ''' <summary>
    ''' Values '01' through '08' pass. A failure records code 9.
    ''' </summary>
    Public Function ValTipoDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim errorLinea As Boolean = False
        If Valor = "01" Or Valor = "02" Or Valor = "03" Or Valor = "04" Or Valor = "05" Or Valor = "06" Or Valor = "07" Or Valor = "08" Then
            errorLinea = True
            Pc_nro_tip_docpago = Valor
        Else
            errorLinea = False
            Pc_nro_tip_docpago = Valor
            pDESCRIPCION = "Tipo Documento de Pago no Valido"
            pOBSERVACIONES = "Tipo Documento de pago es diferente a '01','02','03','04','05','06','07','08'"
            ArrErr.Add("9")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return errorLinea
    End Function
    ''' <summary>
    ''' Two tests must pass: for an 11-character value, every character other than '-' must be
    ''' numeric, and EsNumeroDocPago must accept the value. On success the stored number is
    ''' normalized by parsing both sides of the dash, so leading zeros drop: '001-0001234' is stored
    ''' as '1-1234'. A failure records code 10.
    ''' </summary>
    Public Function ValNumeroDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim errorLinea As Boolean = False
        Dim iCantidadError As Integer = 0
        Dim Caracter As String
        ' A value of any other length skips the character scan, so the decision rests on
        ' EsNumeroDocPago alone.
        If Len(Valor) = 11 Then
            Dim Cadena As Char() = Valor.ToCharArray()
            For Each caracteres As Char In Cadena
                Caracter = caracteres
                If Not Caracter = "-" Then
                    If Not Char.IsNumber(Caracter) Then
                        iCantidadError = iCantidadError + 1
                    End If
                End If
            Next
        End If


        If iCantidadError > 0 Or Not EsNumeroDocPago(Valor) Then
            'True : Paso
            'False : Tiene Error
            errorLinea = False
            Pc_nro_doc_pago = Valor
            pDESCRIPCION = "Factura = Número Documento de Pago No Valido"
            pOBSERVACIONES = "Factura = Número Documento de no corresponde al rango Númerico del [0-9] o el cuarto caracter es diferente a [ '-' ]"
            ArrErr.Add("10")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)

        Else
            errorLinea = True
            Dim np As Integer
            Dim nAnnio As String
            Dim numeroFactura As String
            ' The value holds a '-' with digits on both sides, as EsNumeroDocPago checked.
            np = InStr(Valor, "-")
            ' The Long result is assigned to a String, so the number is turned back into text
            ' without leading zeros. Integer.Parse limits the part after the dash to the Integer
            ' range.
            nAnnio = Long.Parse(Mid(Valor, 1, np - 1))
            numeroFactura = Integer.Parse(Mid(Valor, np + 1))
            Pc_nro_doc_pago = nAnnio & "-" & numeroFactura
        End If
        Return errorLinea
    End Function
    ''' <summary>
    ''' Only 'T' or 'S' pass. A failure records code 11.
    ''' </summary>
    Public Function ValTipoEntidaFactura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim errorLinea As Boolean = False
        If Valor = "T" Or Valor = "S" Then
            errorLinea = True
            Pc_tip_entida_factura = Valor
        Else
            errorLinea = False
            Pc_tip_entida_factura = Valor
            pDESCRIPCION = "Tipo Entidad no Valido"
            pOBSERVACIONES = "El Tipo de Entidad es Diferente de ['T','S']"
            ArrErr.Add("11")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return errorLinea
    End Function
    ''' <summary>
    ''' Applies the same AAAAMMDD test as EsFecha, but always records its failure as code 12 and
    ''' stores the raw text straight into nc_fec_emision.
    ''' </summary>
    Public Function FechaEmision(ByVal fecha As String, ByVal iCampo As Integer) As Boolean
        Dim errorLinea As Boolean = False
        If Not fecha Is Nothing Then
            If IsNumeric(Trim(fecha.Substring(0, 4))) Then 'AÑO
                Dim annio As Integer = Int32.Parse(Trim(fecha.Substring(0, 4)))
                If IsNumeric(Trim(fecha.Substring(4, fecha.Length - 6))) Then 'MES
                    Dim mes As Integer = Int32.Parse(Trim(fecha.Substring(4, fecha.Length - 6)))
                    If IsNumeric(Trim(fecha.Substring(6, fecha.Length - 6))) Then 'DIA
                        Dim dia As Integer = Int32.Parse(Trim(fecha.Substring(6, fecha.Length - 6)))
                        Dim f As String = annio & "/" & mes & "/" & dia
                        If IsDate(f) Then
                            errorLinea = True
                        End If
                    End If
                End If
            End If
        End If
        nc_fec_emision = fecha
        If Not errorLinea Then
            pDESCRIPCION = "Fecha de Emisión No Valida"
            pOBSERVACIONES = "La Fecha de Emisión no corresponde al Formato AAAAMMDD"
            ArrErr.Add("12")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(fecha)
        End If
        Return errorLinea
    End Function
    ''' <summary>
    ''' Only 01, 02, 05, 06, 07 and 08 pass, so 03 and 04 are rejected with code 13.
    ''' ValidarLineaFactura hands the raw value to the later checks either way.
    ''' </summary>
    Public Function ValMecanismoPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim errorLinea As Boolean = False
        If Valor = "01" Or Valor = "02" Or Valor = "05" Or Valor = "06" Or Valor = "07" Or Valor = "08" Then
            errorLinea = True
            Pc_nro_mecapago = Valor
        Else
            errorLinea = False
            Pc_nro_mecapago = Valor
            pDESCRIPCION = "Codigo mecanismo de pago no Valido"
            pOBSERVACIONES = "Codigo Mecanismo de Pago es Diferente de '01','02','05','06','07','08'"
            ArrErr.Add("13")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return errorLinea
    End Function
    ''' <summary>
    ''' Spaces and digits are allowed anywhere, so an all-blank field passes and so does '  1 2'.
    ''' Any other character fails with code 14.
    ''' </summary>
    Public Function CantidadPrestaciones(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim errorLinea As Boolean = False
        Dim nCantidad As Integer = 0
        Dim Caracter As String = ""
        Dim Cadena As Char() = Valor.ToCharArray()
        For Each caracteres As Char In Cadena
            Caracter = caracteres
            If Not Caracter = " " Then
                If Not Char.IsNumber(Caracter) Then
                    nCantidad = nCantidad + 1
                End If
            End If
        Next
        If nCantidad > 0 Then
            errorLinea = False
            Pi_cant_servi_presta = Valor
            pDESCRIPCION = "Cantidad de Prestaciones No Valida"
            pOBSERVACIONES = "Cantidad de Prestaciones no corresponde al rango Númerico del [0-9]"
            ArrErr.Add("14")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            errorLinea = True
            Pi_cant_servi_presta = Valor
        End If
        Return errorLinea
    End Function
    ''' <summary>
    ''' For modes 02 and 05 the field must be a valid AAAAMMDD date, or code 15 is recorded. For any
    ''' other mode it must be exactly eight spaces; anything else, even a valid date, fails with the
    ''' text code 'DFAC  Fecha de Inicio del Periodo debe estar en blanco'.
    ''' </summary>
    Public Function FechaInicioPeriodo(ByVal Valor As String, ByVal MecaPago As String, ByVal iCampo As Integer) As Boolean
        Dim errorLinea As Boolean = False
        If MecaPago = "02" Or MecaPago = "05" Then
            If EsFecha(Valor, iCampo, False) Then
                errorLinea = True
                Pc_fec_ini_peri_pacta = Valor
            Else
                errorLinea = False
                Pc_fec_ini_peri_pacta = Valor
                pDESCRIPCION = "Fecha No Valida"
                pOBSERVACIONES = "Fecha de Inicio del Periodo no corresponde al Formato AAAAMMDD"
                ArrErr.Add("15")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If
        Else
            ' The comparison is with eight literal spaces, so a shorter value from a short line
            ' also fails.
            If Valor = "        " Then
                errorLinea = True
                Pc_fec_ini_peri_pacta = Valor
            Else
                errorLinea = False
                Pc_fec_ini_peri_pacta = Valor
                pDESCRIPCION = "Fecha No Valida"
                pOBSERVACIONES = "Fecha de Inicio del Periodo debe estar en blanco"
                ArrErr.Add("DFAC  Fecha de Inicio del Periodo debe estar en blanco")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If
        End If
        Return errorLinea
    End Function
    ''' <summary>
    ''' For modes 02 and 05 the 14-character amount must have '.' as its third character from the
    ''' end and two numeric decimals after it, and otherwise contain only digits, dots and spaces.
    ''' For example, '       1234.50' passes and '        123450' fails with code 16. For any other
    ''' mode the field must be fourteen spaces, or code 17 is recorded.
    ''' </summary>
    Public Function MontoPrePactado(ByVal MecaPago As String, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim errorLinea As Boolean = False
            Dim nCantidad As Integer = 0
            Dim Caracter As String = ""

            If MecaPago = "02" Or MecaPago = "05" Then
                Dim Cadena As Char() = Valor.ToCharArray()
                For Each caracteres As Char In Cadena
                    Caracter = caracteres
                    If Not Caracter = "." Then
                        If Not Caracter = " " Then
                            If Not Char.IsNumber(Caracter) Then
                                nCantidad = nCantidad + 1
                            End If
                        End If
                    End If
                Next
                ' Len(Valor) - 3 requires at least three characters. A shorter value makes
                ' Substring throw, which ends the line in the caller's Catch.
                If Not Valor.Substring(Len(Valor) - 3, 1) = "." Then
                    nCantidad = nCantidad + 1
                End If
                Dim Cadena2 As String = Valor.Substring(Len(Valor) - 2, 2)
                For Each caracteres2 As Char In Cadena2
                    Caracter = caracteres2
                    If Not Caracter = "." Then
                        If Not Char.IsNumber(Caracter) Then
                            nCantidad = nCantidad + 1
                        End If
                    End If
                Next

                If nCantidad > 0 Then
                    errorLinea = False
                    Pf_monto_prepactado = Valor
                    pDESCRIPCION = "Monto Pre Pactado No Valido"
                    pOBSERVACIONES = "Monto Prepactado no corresponde al Rango Númerico [0-9]"
                    ArrErr.Add("16")
                    ArrErrCampo.Add(iCampo)
                    ArrErrDato.Add(Valor)
                Else
                    errorLinea = True
                    Pf_monto_prepactado = Valor
                End If
            Else
                ' Fourteen literal spaces are the only value accepted outside modes 02 and 05.
                If Valor = "              " Then
                    errorLinea = True
                    Pf_monto_prepactado = Valor
                Else
                    errorLinea = False
                    Pf_monto_prepactado = Valor

                    pDESCRIPCION = "Monto Pre Pactado No Valido"
                    pOBSERVACIONES = "Monto Prepactado debe estar en blanco"
                    ArrErr.Add("17")
                    ArrErrCampo.Add(iCampo)
                    ArrErrDato.Add(Valor)
                End If
            End If
            Return errorLinea
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Only '01' or '02' pass. A failure records code 16 in the field list and code 18 in ArrErr.
    ''' </summary>
    Public Function TipoMoneda(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim errorLinea As Boolean = False
        If Valor = "01" Or Valor = "02" Then
            errorLinea = True
            Pc_nro_tipomoneda = Valor
        Else
            errorLinea = False
            Pc_nro_tipomoneda = Valor
            pDESCRIPCION = "Tipo Moneda No Valido"
            pOBSERVACIONES = "Tipo de moneda es Diferente de '01','02'"
            ArrErr.Add("18")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return errorLinea
    End Function
    ''' <summary>
    ''' Applies the amount format of MontoPrePactado for every payment mode: '.' third from the end,
    ''' two numeric decimals, and otherwise only digits, dots or spaces. A failure records code 19;
    ''' on success the raw text is stored.
    ''' </summary>
    Public Function ValMontoNeto(ByVal MecaPago As String, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim errorLinea As Boolean = False
            Dim nCantidad As Integer = 0
            Dim Caracter As String = ""
            Dim Cadena As Char() = Valor.ToCharArray()
            For Each caracteres As Char In Cadena
                Caracter = caracteres
                If Not Caracter = "." Then
                    If Not Caracter = " " Then
                        If Not Char.IsNumber(Caracter) Then
                            nCantidad = nCantidad + 1
                        End If
                    End If
                End If
            Next
            If Not Valor.Substring(Len(Valor) - 3, 1) = "." Then
                nCantidad = nCantidad + 1
            End If

            Dim Cadena2 As String = Valor.Substring(Len(Valor) - 2, 2)
            For Each caracteres2 As Char In Cadena2
                Caracter = caracteres2
                If Not Caracter = "." Then
                    If Not Char.IsNumber(Caracter) Then
                        nCantidad = nCantidad + 1
                    End If
                End If
            Next
            If nCantidad > 0 Then
                errorLinea = False
                Pf_monto_neto = Valor
                pDESCRIPCION = "Monto Neto  No Valido"
                pOBSERVACIONES = "El Monto neto no corresponde al rango Númerico [0-9]"
                ArrErr.Add("19")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            Else
                If Not MecaPago = "07" Then
                    errorLinea = True
                    Pf_monto_neto = Valor
                Else
                    errorLinea = True
                    Pf_monto_neto = Valor
                End If
            End If

            Return errorLinea
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' When the reference type from column 137 is 'E', the IGV text is not examined and
    ''' Pf_igv_monto is set to '0.00'. Otherwise the text must meet the amount format, or code 20 is
    ''' recorded. The total check in ValidarLineaFactura still uses the raw IGV text from the line,
    ''' not this 0.00.
    ''' </summary>
    Public Function ValMontoIgv(ByVal DocuRefe As String, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim errorLinea As Boolean = False
            Dim nCantidad As Integer = 0
            Dim Caracter As String = ""
            If Not DocuRefe = "E" Then
                Dim Cadena As Char() = Valor.ToCharArray()
                For Each caracteres As Char In Cadena
                    Caracter = caracteres
                    If Not Caracter = "." Then
                        If Not Caracter = " " Then
                            If Not Char.IsNumber(Caracter) Then
                                nCantidad = nCantidad + 1
                            End If
                        End If
                    End If
                Next
                If Not Valor.Substring(Len(Valor) - 3, 1) = "." Then
                    nCantidad = nCantidad + 1
                End If

                Dim Cadena2 As String = Valor.Substring(Len(Valor) - 2, 2)
                For Each caracteres2 As Char In Cadena2
                    Caracter = caracteres2
                    If Not Caracter = "." Then
                        If Not Char.IsNumber(Caracter) Then
                            nCantidad = nCantidad + 1
                        End If
                    End If
                Next

                If nCantidad > 0 Then
                    errorLinea = False
                    Pf_igv_monto = Valor
                    pDESCRIPCION = "Monto Igv  No Valido"
                    pOBSERVACIONES = "El Monto IGV no corresponde al rango Númerico [0-9]"
                    ArrErr.Add("20")
                    ArrErrCampo.Add(iCampo)
                    ArrErrDato.Add(Valor)
                Else
                    errorLinea = True
                    Pf_igv_monto = Valor
                End If
            Else
                If DocuRefe = "E" Then
                    errorLinea = True
                    Pf_igv_monto = "0.00"
                End If
            End If
            Return errorLinea
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' First the total must meet the amount format, or code 21 is recorded. Only then is the sum
    ''' checked: the total must equal the raw texts read with Val, prepaid plus IGV for modes 02 and
    ''' 05 (code 22) or net plus IGV for any other mode (code 23).
    ''' </summary>
    Public Function MontoTotalFactura(ByVal MecaPago As String, ByVal MPrepactado As String, ByVal iCampoMontoPrepactado As Integer, ByVal MIgv As String, ByVal iCampoIGV As Integer, ByVal MontoNeto As String, ByVal iCampoMontoNeto As Integer, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim errorLinea As Boolean = False
            Dim nCantidad As Integer = 0
            Dim Caracter As String = ""
            Dim Cadena As Char() = Valor.ToCharArray()
            For Each caracteres As Char In Cadena
                Caracter = caracteres
                If Not Caracter = "." Then
                    If Not Caracter = " " Then
                        If Not Char.IsNumber(Caracter) Then
                            nCantidad = nCantidad + 1
                        End If
                    End If
                End If
            Next
            If Not Valor.Substring(Len(Valor) - 3, 1) = "." Then
                nCantidad = nCantidad + 1
            End If

            Dim Cadena2 As String = Valor.Substring(Len(Valor) - 2, 2)
            For Each caracteres2 As Char In Cadena2
                Caracter = caracteres2
                If Not Caracter = "." Then
                    If Not Char.IsNumber(Caracter) Then
                        nCantidad = nCantidad + 1
                    End If
                End If
            Next

            If nCantidad > 0 Then
                errorLinea = False
                Pf_monto_total = Valor
                pDESCRIPCION = "Monto Total No Valido"
                pOBSERVACIONES = "El Monto Total no corresponde al rango Númerico [0-9]"
                ArrErr.Add("21")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            Else

                If MecaPago = "02" Or MecaPago = "05" Then
                    ' These are the raw line texts, whatever their own checks decided. Val reads a
                    ' blank amount as 0 and stops at the first character that is not part of a
                    ' number, so a bad amount gives a mismatch here instead of an exception.
                    Dim montoTmp As Double = (Val(MPrepactado)) + Val(MIgv)
                    ' Prepactado plus IGV is rounded to two decimals before comparing, because
                    ' Double sums are inexact.
                    If Math.Round(montoTmp, 2) = Val(Valor) Then
                        errorLinea = True
                        Pf_monto_total = Valor
                    Else
                        errorLinea = False
                        Pf_monto_total = Valor
                        pDESCRIPCION = "Monto Total No Valido"
                        pOBSERVACIONES = "El Monto Total no es igual a la sumatoria del Monto Prepactado mas el IGV del Monto Neto"
                        ArrErr.Add("22")
                        ArrErrCampo.Add(iCampo)
                        ArrErrDato.Add("MPrepactado:" & MPrepactado & "; MIgv:" & MIgv & "; Valor:" & Valor)
                    End If
                Else
                    ' For example, net '        100.00' and IGV '         18.00' give 118, which
                    ' formats as '118.00' and equals the trimmed total '118.00'.
                    Dim montoTmp As Double = (Val(MontoNeto.Trim()) + Val(MIgv.Trim()))
                    If Format(Math.Round(montoTmp, 2), "#0.00") = Valor.Trim() Then
                        errorLinea = True
                        Pf_monto_total = Valor
                    Else
                        ' This numeric comparison accepts a total whose text differs from the
                        ' formatted sum but has the same value, such as '0118.00'. It also covers
                        ' a culture where Format writes a comma, because Val always reads '.' as
                        ' the decimal point.
                        If Math.Round(montoTmp, 2) = Val(Valor.Trim()) Then
                            errorLinea = True
                            Pf_monto_total = Valor
                        Else
                            errorLinea = False
                            Pf_monto_total = Valor
                            pDESCRIPCION = "Monto Total No Valido"
                            pOBSERVACIONES = "El Monto Total no es igual a la sumatoria del Monto Neto mas el IGV del Monto Neto"
                            ArrErr.Add("23")
                            ArrErrCampo.Add(iCampo)
                            ArrErrDato.Add("MontoNeto:" & MontoNeto & "; MIgv" & MIgv & "; Valor" & Valor)
                        End If
                    End If
                End If
            End If


            Return errorLinea
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The eight one-letter types F, N, C, D, R, P, E and O pass. A failure records code 24.
    ''' </summary>
    Public Function ValTipoDocFacturadorReferencia(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim errorLinea As Boolean = False
        If Valor = "F" Or Valor = "N" Or Valor = "C" Or Valor = "D" Or Valor = "R" Or Valor = "P" Or Valor = "E" Or Valor = "O" Then
            errorLinea = True
            Pc_nro_tipdoc_ref = Valor
        Else
            errorLinea = False
            Pc_nro_tipdoc_ref = Valor
            pDESCRIPCION = "Documento de Referencia no Valido"
            pOBSERVACIONES = "Documento de Referencia Diferente a ['F','N','C','D','R','P','E','O']"
            ArrErr.Add("24")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return errorLinea
    End Function
    ''' <summary>
    ''' The rule depends on the raw type from column 137. For F, C, D, R, P, E or O, the
    ''' 11-character number may hold only digits, dashes and spaces, and its fourth character must
    ''' be '-'; for example, '001-0000123' passes, and a failure records code 25. For N the field
    ''' must be eleven spaces. Any other type, including one that failed its own check, records code
    ''' 26.
    ''' </summary>
    Public Function ValNumeroPagoReferencia(ByVal TipoDocRefe As String, ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim errorLinea As Boolean = False
        Dim nCantidad As Integer = 0
        If TipoDocRefe = "F" Or TipoDocRefe = "C" Or TipoDocRefe = "D" Or TipoDocRefe = "R" Or TipoDocRefe = "P" _
            Or TipoDocRefe = "E" Or TipoDocRefe = "O" Then
            Dim Caracter As String = ""
            Dim Cadena As Char() = Valor.ToCharArray()
            For Each caracteres As Char In Cadena
                Caracter = caracteres
                If Not Caracter = "-" Then
                    If Not Caracter = " " Then
                        If Not Char.IsNumber(Caracter) Then
                            nCantidad = nCantidad + 1
                        End If
                    End If
                End If
            Next
            ' Substring(3, 1) is the fourth character, at zero-based index 3. A value shorter than
            ' four characters makes this call throw.
            If Not Valor.Substring(3, 1) = "-" Then
                nCantidad = nCantidad + 1
            End If

            If nCantidad > 0 Then
                errorLinea = False
                Pc_nro_docref = Valor
                pDESCRIPCION = "Nº Documento Referencia No valido"
                pOBSERVACIONES = "Nº Documento Referencia no corresponde al rango númerico [0-9]"
                ArrErr.Add("25")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            Else
                errorLinea = True
                Pc_nro_docref = Valor
            End If
        ElseIf TipoDocRefe = "N" Then
            If Valor = "           " Then
                errorLinea = True
                Pc_nro_docref = Valor
            Else
                errorLinea = False
                Pc_nro_docref = Valor
                pDESCRIPCION = "Nº Documento Referencia No valido"
                pOBSERVACIONES = "Nº Documento Referencia debe ser Nulo o Vacio"
                ArrErr.Add("26")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If
        Else
            errorLinea = False
            Pc_nro_docref = Valor
            pDESCRIPCION = "Nº Documento Referencia No valido"
            pOBSERVACIONES = "Nº Documento Referencia debe ser Nulo o Vacio"
            ArrErr.Add("26")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return errorLinea
    End Function
    ''' <summary>
    ''' Only 'S' or 'N' pass. A failure records code 27.
    ''' </summary>
    Public Function ValIndicadorGlobalDocFacturador(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim errorLinea As Boolean = False
        If Valor = "S" Or Valor = "N" Then
            errorLinea = True
            Pc_ind_glob_docfac = Valor
        Else
            errorLinea = False
            Pc_ind_glob_docfac = Valor
            pDESCRIPCION = "Indicador Global No Valido"
            pOBSERVACIONES = "Indicador Global es diferente a 'S','N'"
            ArrErr.Add("27")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return errorLinea
    End Function
    ''' <summary>
    ''' Builds yyyyMMddHHmmss text from a Date by zero-padding each one-digit part and stores it in
    ''' Pc_fec_recep_transa. The length reaches 14 only when the year has four digits; for example,
    ''' year 999 gives 13 characters and the text-coded error.
    ''' </summary>
    Public Function FechaRecepcionTransaccion(ByVal fecha As Date) As Boolean
        Try
            Dim annio As String
            Dim mes As String
            Dim dia As String
            Dim hora As String
            Dim minutos As String
            Dim segundo As String

            Dim f As String
            Dim errorLinea As Boolean = False
            ' Assigning Integers to these String variables converts them without padding, which is
            ' why the checks below add the leading zero.
            annio = Year(fecha)
            mes = fecha.Month
            dia = fecha.Day
            hora = fecha.Hour
            minutos = fecha.Minute
            segundo = fecha.Second
            If mes.Length = 1 Then
                mes = "0" & mes
            End If
            If dia.Length = 1 Then
                dia = "0" & dia
            End If
            If hora.Length = 1 Then
                hora = "0" & hora
            End If
            If minutos.Length = 1 Then
                minutos = "0" & minutos
            End If
            If segundo.Length = 1 Then
                segundo = "0" & segundo
            End If
            ' Month 3 and hour 9, for example, appear here as '03' and '09' after the padding
            ' above.
            f = annio & mes & dia & hora & minutos & segundo
            If Len(f) = 14 Then
                errorLinea = True
                Pc_fec_recep_transa = f
            Else
                errorLinea = False
                Pc_fec_recep_transa = f
                pDESCRIPCION = "Fecha de Transacción No Valida"
                pOBSERVACIONES = "Fecha de Transacción No Valida"
                ArrErr.Add("DFAC  Fecha de Transacción No Valida")
            End If
            Return errorLinea
        Catch ex As Exception
            Dim escribir As New IO.StreamWriter(pathLog & "\ValidarFactura.txt", True)
            escribir.WriteLine("FechaRecepcionTransaccion - Error: " & ex.Message)
            escribir.Close()
            escribir = Nothing
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Builds the same text as FechaRecepcionTransaccion and stores it in Pd_fec_recep_doc. On a
    ''' length mismatch, the property receives the error message itself instead of the date text.
    ''' </summary>
    Public Function FechaRecepcionDocumento(ByVal fecha As Date) As Boolean
        Try
            Dim annio As String
            Dim mes As String
            Dim dia As String
            Dim hora As String
            Dim minutos As String
            Dim segundo As String

            Dim f As String
            Dim errorLinea As Boolean = False
            annio = Year(fecha)
            mes = fecha.Month
            dia = fecha.Day
            hora = fecha.Hour
            minutos = fecha.Minute
            segundo = fecha.Second
            If mes.Length = 1 Then
                mes = "0" & mes
            End If
            If dia.Length = 1 Then
                dia = "0" & dia
            End If
            If hora.Length = 1 Then
                hora = "0" & hora
            End If
            If minutos.Length = 1 Then
                minutos = "0" & minutos
            End If
            If segundo.Length = 1 Then
                segundo = "0" & segundo
            End If
            f = annio & mes & dia & hora & minutos & segundo
            If Len(f) = 14 Then
                errorLinea = True
                Pd_fec_recep_doc = f
            Else
                errorLinea = False
                Pd_fec_recep_doc = "Fecha de Recpcion No Valida"
                pDESCRIPCION = "Fecha de Recpcion No Valida"
                pOBSERVACIONES = "Fecha de Recpcion No Valida"
                ArrErr.Add("DFAC  Fecha de Recpcion No Valida")
            End If
            Return errorLinea
        Catch ex As Exception
            Dim escribir As New IO.StreamWriter(pathLog & "\ValidarFactura.txt", True)
            escribir.WriteLine("FechaRecepcionDocumento - Error: " & ex.Message)
            escribir.Close()
            escribir = Nothing
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Maps 'Credito' and 'Reembolso' to fixed provider codes and returns True. Any other mode
    ''' returns False and leaves the property unchanged.
    ''' </summary>
    Public Function CodigoSeps(ByVal ModalidaPago As String, ByVal Valor As String) As Boolean
        Dim errorLinea As Boolean = False
        If ModalidaPago = "Credito" Then
            errorLinea = True
            Pc_cod_seps_enti_prestaservi = "XX-XXXX-C"
        ElseIf ModalidaPago = "Reembolso" Then
            errorLinea = True
            Pc_cod_seps_enti_prestaservi = "99-9999-9"
        End If
        Return errorLinea
    End Function
    ''' <summary>
    ''' Both branches return True; only the stored value differs: an empty string for empty text and
    ''' '837' otherwise.
    ''' </summary>
    Public Function NumeroRecepcionEPS(ByVal Valor As String) As Boolean
        Dim errorLinea As Boolean = False
        If IsDBNull(Valor) Or Valor = "" Then
            errorLinea = True
            Pc_nro_recep_eps = ""
        Else
            errorLinea = True
            Pc_nro_recep_eps = "837"
        End If
        Return errorLinea
    End Function
    ''' <summary>
    ''' The result comes from oLiq.bExisteClinica and is returned by assigning it to the function
    ''' name. A miss records code 8 against field 7 with both values between bars.
    ''' </summary>
    Public Function bExisteClinica(ByVal cRuc As String, ByVal cSede As String) As Boolean
        bExisteClinica = oLiq.bExisteClinica(cRuc, cSede)
        If Not bExisteClinica Then
            pDESCRIPCION = "La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
            pOBSERVACIONES = "La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
            ArrErr.Add("8")
            ArrErrCampo.Add(7)
            ArrErrDato.Add("RUC=|" & cRuc & "|, Sede=|" & cSede & "|")
        End If
    End Function

End Class
