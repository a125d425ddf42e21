' Validates and loads lots of clinic billing text files. Insert takes zip files from a Comprimidos
' folder, unpacks each one, and checks that the DFAC, DATE, DFAR, DDIA and DSER files (plus an
' optional DDEN file) exist under names built from the zip name. It then hands each file to its
' validator object and merges their error rows into tError. Invoices are written through
' InsertarDatos only when the factura, detail, pharmacy, diagnosis and procedure validators all
' report 1; InsertarDetalleFactura then resolves branch, section, policy and certificate for each
' detail row and logs mismatches in dt_facturas_pendientes. Error rows go to the database and to a
' text file under Errores, the TEDEF and INSUNIX transactions are ended through CommitTr or
' rollbackTr, and lots that end in state 2 are copied to Por_Procesar.
Imports System.Text
Imports System.Data.OracleClient
Imports Ionic.Zip
''' <summary>
''' Holds one validation context: connection strings, folder paths and validator objects, all set
''' once and reused by every Insert call. TFac to TDiag keep the tables of the lot last parsed,
''' tError holds that lot's errors, and dt_facturas_pendientes gathers branch mismatches over
''' successive calls.
''' </summary>
Public Class ValidaInserta


    ''' <summary>
    ''' csOracle feeds the validators and Liquidaciones; all three connection strings, together with
    ''' pathLog and s_ruta_lotes, are passed to every InsertarDatos that Insert creates.
    ''' </summary>
    Public csOracle As String
    Public csOracle_2 As String
    Public csOracleVTime As String
    Public pathLog As String
    ''' <summary>
    ''' Root of the lot folders: zips are read from its Comprimidos subfolder and unpacked into
    ''' Descomprimidos and Descomprimidos\Admin\&lt;zip name&gt;. Error files go under Errores, and
    ''' zips to be redone are copied to Por_Procesar.
    ''' </summary>
    Public s_ruta_lotes As String


    ''' <summary>
    ''' Built in the constructor with csOracle and pathLog. After each list call, Insert reads their
    ''' ListaErrores tables and their PValida/pValida flags, and those flags decide whether invoices
    ''' are written.
    ''' </summary>
    Public ObjFac As ValidarFactura
    Public ObjDetFac As ValidarDetalleFactura
    Public ObjProc As ProcedimientosServicios
    Public ObjProd As ProductosFarmacia
    Public ObjOdo As ServicioOdontologico
    Public ObjDiag As Diagnosticos
    Private objDralaRia As ValidaDRALARIA

    ''' <summary>
    ''' Per-lot tables that Insert overwrites with the result of the matching validator's list call;
    ''' TDet is the table handed to InsertarDetalleFactura for every invoice.
    ''' </summary>
    Private TFac As New DataTable
    Private TDet As New DataTable
    Private TProc As New DataTable
    Private TProd As New DataTable
    Private TOdo As New DataTable
    Private TDiag As New DataTable

    ''' <summary>
    ''' Reset to empty when Insert starts, set to a user message when an invoice is blocked by
    ''' failed validation, and emptied again when Insert ends in its success branch.
    ''' </summary>
    Public s_mensaje As String = ""


    'Table Temporal para Dejar Facturas que no pudieron ser validas. Entonces No se procesa nada con este Lote.
    Public dt_facturas_pendientes As DataTable
    ''' <summary>
    ''' Replaced in Insert by the factura validator's error table, then grown with Merge from the
    ''' other validators; EstructuraError creates it when it is still Nothing. Each row becomes a
    ''' database error record and a line in the lot's error file.
    ''' </summary>
    Public tError As DataTable

    ''' <summary>
    ''' Stores the settings and builds the validator helpers with csOracle and pathLog; csOracle_2,
    ''' csOracleVTime and s_ruta_lotes are kept for the InsertarDatos objects that Insert builds
    ''' later.
    ''' </summary>
    Public Sub New(ByVal csOracle As String, ByVal csOracle_2 As String, ByVal csOracleVTime As String, ByVal pathLog As String, ByVal s_ruta_lotes As String)
        Me.csOracle = csOracle
        Me.csOracle_2 = csOracle_2
        Me.csOracleVTime = csOracleVTime
        Me.pathLog = pathLog
        Me.s_ruta_lotes = s_ruta_lotes

        ObjFac = New ValidarFactura(csOracle, pathLog)
        ObjDetFac = New ValidarDetalleFactura(csOracle, pathLog)
        ObjProc = New ProcedimientosServicios(csOracle, pathLog)
        ObjProd = New ProductosFarmacia(csOracle, pathLog)
        ObjOdo = New ServicioOdontologico(csOracle, pathLog)
        ObjDiag = New Diagnosticos(csOracle, pathLog)
        objDralaRia = New ValidaDRALARIA(csOracle, pathLog)

    End Sub

    ''' <summary>
    ''' Resolves branch (ramo), section, policy and certificate for each detail row of one invoice.
    ''' The lookup chain is sp_tedef_stro first, then sp_getDatosVTIME when that returns the empty
    ''' marker, then sp_Ramo_Seccion for the section. Rows that fall back to the user's branch, or
    ''' whose looked-up branch differs from s_ramo, are recorded in dt_facturas_pendientes. The
    ''' result is the section of the last row processed. Failures are appended to
    ''' InsertarDetalleFactura.txt under pathLog and rethrown.
    ''' </summary>
    Public Function InsertarDetalleFactura(ByVal TDet As DataTable, ByVal idFactura As String, ByVal oInsertarDatos As InsertarDatos, ByVal lote As String, ByVal s_clinica As String, ByVal csInformix As String, ByVal s_ramo As String, ByVal s_seccion As String) As String
        ' Default result, which is kept when SelectDataTable returns no rows and the loop body
        ' never runs.
        InsertarDetalleFactura = "1|"
        Dim vres As String
        Dim ContFila As Integer
        Dim vT As DataTable
        Dim fReg As DataRow
        Dim poliza As String
        Dim cert As String
        Dim i, j As Integer
        Dim ramo, seccion As String
        Try
            ' CARGA FACTURA
            ContFila = 0
            vT = New DataTable
            ' The loop below works on the rows that SelectDataTable returns from TDet for
            ' idFactura.
            vT = oInsertarDatos.SelectDataTable(TDet, idFactura)

            ' BLOQUE DOC. AUTORIZACION
            If dt_facturas_pendientes Is Nothing Then
                ' Created on the first call and reused afterwards, so rows added by successive
                ' invoices and lots stay in it; the 15 string columns match the fields each branch
                ' below fills in.
                dt_facturas_pendientes = New DataTable("facturas_pendientes")
                dt_facturas_pendientes.Columns.Add("OBSERVACIONES", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("RUC", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("CLINICA", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("SEDE", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("LOTE", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("TIPO_DOC", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("NRO_DOC", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("ID_PRESTAMO", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("NRO_SINIESTRO", Type.GetType("System.String"))

                dt_facturas_pendientes.Columns.Add("RAMO_LP", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("SECCION_LP", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("POLIZA_LP", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("CERTIF_LP", Type.GetType("System.String"))

                dt_facturas_pendientes.Columns.Add("RAMO_USUARIO", Type.GetType("System.String"))
                dt_facturas_pendientes.Columns.Add("SECCION_USUARIO", Type.GetType("System.String"))

            End If

            ' Each row ends in one of four cases: user fallback (code 99 with a blank number), a
            ' failed lookup (all values "-1"), both sources empty (all values blank), or parsed
            ' branch data that is compared with s_ramo.
            For Each dr As DataRow In vT.Rows

                ' Authorization code 99 with a blank number skips every lookup: the user's branch
                ' and upper-cased section are used, policy and certificate stay blank, and a
                ' pending row is written in every such case so the fallback is visible.
                If Trim(dr("C_COD_DOC_AUTORI_PRESTA")) = "99" And Trim(dr("C_NRO_DOC_AUTORI_PRESTA")) = "" Then
                    fReg = dt_facturas_pendientes.NewRow()
                    fReg("OBSERVACIONES") = "El comprobante No aplica Documento de autorización de la prestación. Se establecerá por defecto el Código de Ramo indicado por el Usuario, es decir " & s_ramo.Trim
                    fReg("RUC") = dr("C_NRO_RUC_PRESTA_SERVI")
                    fReg("CLINICA") = s_clinica
                    fReg("SEDE") = dr("C_NRO_SEDE_PRESTA_SERVI")
                    fReg("LOTE") = lote

                    fReg("TIPO_DOC") = dr("C_NRO_TIP_DOCPAGO")
                    fReg("NRO_DOC") = dr("C_NRO_DOC_PAGO")

                    fReg("ID_PRESTAMO") = Trim(dr("I_NRO_CORRELA_PRESTA"))

                    fReg("NRO_SINIESTRO") = Trim(dr("C_NRO_DOC_AUTORI_PRESTA"))

                    fReg("RAMO_LP") = ""
                    fReg("SECCION_LP") = ""
                    fReg("POLIZA_LP") = ""
                    fReg("CERTIF_LP") = ""

                    fReg("RAMO_USUARIO") = s_ramo.Trim
                    fReg("SECCION_USUARIO") = s_seccion.Trim.ToUpper
                    dt_facturas_pendientes.Rows.Add(fReg)

                    ramo = s_ramo.Trim
                    seccion = s_seccion.Trim.ToUpper
                    poliza = ""
                    cert = ""

                Else

                    ' sp_tedef_stro answers with a status prefix. A leading "1|" marks a failed
                    ' lookup, which sets all four values to "-1" and records no pending row; any
                    ' other answer has its first two characters stripped before it is read.
                    vres = oInsertarDatos.sp_tedef_stro(Trim(dr("C_NRO_DOC_AUTORI_PRESTA")), csInformix)
                    If Left(vres, 2) = "1|" Then
                        ramo = "-1"
                        seccion = "-1"
                        poliza = "-1"
                        cert = "-1"
                    Else

                        vres = Mid(vres, 3)

                        ' After stripping, "0|_[_]_" is the empty answer. It triggers a second
                        ' lookup through sp_getDatosVTIME with the same authorization number,
                        ' whose reply is read with the same prefixes and the same marker.
                        If Trim(vres) = "0|_[_]_" Then
                            'tenemos que hacer la consulta por el wservice de la vtime
                            vres = oInsertarDatos.sp_getDatosVTIME(Trim(dr("C_NRO_DOC_AUTORI_PRESTA")))
                            If Left(vres, 2) = "1|" Then
                                ramo = "-1"
                                seccion = "-1"
                                poliza = "-1"
                                cert = "-1"
                            Else
                                vres = Mid(vres, 3)
                                ' Both sources returned the empty marker, so all four values
                                ' become blank. The comparison below then records a pending row
                                ' whenever the user's branch is not blank.
                                If Trim(vres) = "0|_[_]_" Then
                                    ramo = ""
                                    seccion = ""
                                    poliza = ""
                                    cert = ""
                                    If ramo.Trim.ToUpper <> s_ramo.Trim.ToUpper Then


                                        fReg = dt_facturas_pendientes.NewRow()
                                        fReg("OBSERVACIONES") = "El Código de Ramo devuelto por el SP y el indicado por el Usuario nos diferentes."
                                        fReg("RUC") = dr("C_NRO_RUC_PRESTA_SERVI")
                                        fReg("CLINICA") = s_clinica
                                        fReg("LOTE") = lote

                                        fReg("SEDE") = dr("C_NRO_SEDE_PRESTA_SERVI")

                                        fReg("TIPO_DOC") = dr("C_NRO_TIP_DOCPAGO")
                                        fReg("NRO_DOC") = dr("C_NRO_DOC_PAGO")

                                        fReg("ID_PRESTAMO") = Trim(dr("I_NRO_CORRELA_PRESTA"))
                                        fReg("NRO_SINIESTRO") = Trim(dr("C_NRO_DOC_AUTORI_PRESTA"))

                                        fReg("RAMO_LP") = ramo
                                        fReg("SECCION_LP") = seccion
                                        fReg("POLIZA_LP") = poliza
                                        fReg("CERTIF_LP") = cert
                                        fReg("RAMO_USUARIO") = s_ramo.Trim
                                        fReg("SECCION_USUARIO") = s_seccion.Trim.ToUpper

                                        dt_facturas_pendientes.Rows.Add(fReg)


                                    End If

                                Else
                                    ' After a second two-character prefix is removed, the payload
                                    ' layout is branch[policy]certificate. Example: "0|74[123]4"
                                    ' becomes "74[123]4"; j = 3 gives ramo "74", i = 7 gives
                                    ' poliza "123" (three characters from position 4) and cert
                                    ' "4". A payload without "[" passes a negative length to Mid,
                                    ' which throws; the Catch below logs and rethrows it.
                                    vres = Mid(vres, 3)
                                    j = InStr(vres, "[")
                                    ramo = Mid(vres, 1, j - 1)
                                    i = InStr(vres, "]")
                                    poliza = Mid(vres, j + 1, i - j - 1)
                                    cert = Mid(vres, i + 1)

                                    ' sp_Ramo_Seccion follows the same convention: "1|" becomes
                                    ' "-1", and any other answer loses its first two characters.
                                    seccion = oInsertarDatos.sp_Ramo_Seccion(ramo)
                                    If Left(seccion, 2) = "1|" Then
                                        seccion = "-1"
                                    Else
                                        seccion = Mid(seccion, 3)
                                    End If

                                    ' The comparison is trimmed and case-insensitive. A match
                                    ' writes nothing; a mismatch logs the looked-up values next to
                                    ' the user's values for that row.
                                    If ramo.Trim.ToUpper <> s_ramo.Trim.ToUpper Then


                                        fReg = dt_facturas_pendientes.NewRow()
                                        fReg("OBSERVACIONES") = "El Código de Ramo devuelto por el SP y el indicado por el Usuario nos diferentes."
                                        fReg("RUC") = dr("C_NRO_RUC_PRESTA_SERVI")
                                        fReg("LOTE") = lote
                                        fReg("CLINICA") = s_clinica
                                        fReg("SEDE") = dr("C_NRO_SEDE_PRESTA_SERVI")

                                        fReg("TIPO_DOC") = dr("C_NRO_TIP_DOCPAGO")
                                        fReg("NRO_DOC") = dr("C_NRO_DOC_PAGO")

                                        fReg("ID_PRESTAMO") = Trim(dr("I_NRO_CORRELA_PRESTA"))
                                        fReg("NRO_SINIESTRO") = Trim(dr("C_NRO_DOC_AUTORI_PRESTA"))

                                        fReg("RAMO_LP") = ramo
                                        fReg("SECCION_LP") = seccion
                                        fReg("POLIZA_LP") = poliza
                                        fReg("CERTIF_LP") = cert
                                        fReg("RAMO_USUARIO") = s_ramo.Trim
                                        fReg("SECCION_USUARIO") = s_seccion.Trim.ToUpper

                                        dt_facturas_pendientes.Rows.Add(fReg)


                                    End If


                                End If
                            End If
                        Else
                            ' Same parse as in the VTIME branch, applied to the first lookup's
                            ' reply when it was not the empty marker.
                            vres = Mid(vres, 3)
                            j = InStr(vres, "[")
                            ramo = Mid(vres, 1, j - 1)
                            i = InStr(vres, "]")
                            poliza = Mid(vres, j + 1, i - j - 1)
                            cert = Mid(vres, i + 1)

                            seccion = oInsertarDatos.sp_Ramo_Seccion(ramo)
                            If Left(seccion, 2) = "1|" Then
                                seccion = "-1"
                            Else
                                seccion = Mid(seccion, 3)
                            End If

                            If ramo.Trim.ToUpper <> s_ramo.Trim.ToUpper Then


                                fReg = dt_facturas_pendientes.NewRow()
                                fReg("OBSERVACIONES") = "El Código de Ramo devuelto por el SP y el indicado por el Usuario nos diferentes."
                                fReg("RUC") = dr("C_NRO_RUC_PRESTA_SERVI")
                                fReg("LOTE") = lote
                                fReg("CLINICA") = s_clinica
                                fReg("SEDE") = dr("C_NRO_SEDE_PRESTA_SERVI")

                                fReg("TIPO_DOC") = dr("C_NRO_TIP_DOCPAGO")
                                fReg("NRO_DOC") = dr("C_NRO_DOC_PAGO")

                                fReg("ID_PRESTAMO") = Trim(dr("I_NRO_CORRELA_PRESTA"))
                                fReg("NRO_SINIESTRO") = Trim(dr("C_NRO_DOC_AUTORI_PRESTA"))

                                fReg("RAMO_LP") = ramo
                                fReg("SECCION_LP") = seccion
                                fReg("POLIZA_LP") = poliza
                                fReg("CERTIF_LP") = cert
                                fReg("RAMO_USUARIO") = s_ramo.Trim
                                fReg("SECCION_USUARIO") = s_seccion.Trim.ToUpper
                                dt_facturas_pendientes.Rows.Add(fReg)


                            End If


                        End If

                    End If

                End If


                ' Overwritten on every row, so the caller gets the section of the last row. That
                ' value can be the user's section, "-1" from a failed lookup, or blank when both
                ' sources were empty.
                InsertarDetalleFactura = seccion

                ContFila = ContFila + 1

            Next

        Catch ex As OracleException
            ' Both handlers append to the same log file and differ only in the Error(1)/Error(2)
            ' tag for Oracle versus other exceptions. They rethrow so that Insert's own Catch
            ' rolls back the open transactions.
            Dim _sw As New IO.StreamWriter(pathLog & "\InsertarDetalleFactura.txt", True)
            _sw.WriteLine("InsertarDetalleFactura - Error(1): " & ex.Message)
            _sw.Close()
            _sw = Nothing
            Throw ex

        Catch ex As Exception
            Dim _sw As New IO.StreamWriter(pathLog & "\InsertarDetalleFactura.txt", True)
            _sw.WriteLine("InsertarDetalleFactura - Error(2): " & ex.Message)
            _sw.Close()
            _sw = Nothing
            Throw ex

        End Try
    End Function


    ''' <summary>
    ''' Handles every zip in s_ruta_lotes\Comprimidos that matches the s_lote_zip pattern and that
    ''' ValidaExisteArchivos reports with 0. For each zip it opens the transactions, cuts fields
    ''' from the name, unpacks, and checks file presence and names, returning False at the first bad
    ''' lot. It then validates each text file, inserts invoices when all flags pass, writes errors,
    ''' ends the transactions and registers the lot with its state. Returns True with an empty
    ''' s_mensaje when the final state is not 2; otherwise the last zip is moved and bRes is
    ''' returned.
    ''' </summary>
    Public Function Insert(ByVal s_clinica As String, ByVal s_lote_zip As String, ByVal csInformix As String, ByVal s_ramo As String, ByVal s_seccion As String) As Boolean
        Dim bRes As Boolean
        Dim s_estado_procesado As Short
        Dim tHCE As DataTable
        Dim b_facturacion_TEDEF As Boolean = True
        Dim bContinuar As Boolean

        Dim rpta_tedef As String = ""
        Dim nro_lote_ZIP As String = ""
        Dim rutaLote As String = ""
        Dim s_ruta_lote_zip As String

        Dim i_codigo_clinica_liq As Long
        Dim objLiq As Liquidaciones = Nothing
        Dim ObjInserta As InsertarDatos = Nothing


        ' The log lands inside pathLog whether or not it ends with a separator. The writer appends.
        Dim _sw As New IO.StreamWriter(IO.Path.Combine(pathLog, "ValidadorTEDEF.txt"), True)
        _sw.WriteLine(get_fecha_hora_actual_Str())

        Try
            ' Both helpers are created inside the Try, so the Catch can test ObjInserta for
            ' Nothing before rolling back.
            If objLiq Is Nothing Then
                objLiq = New Liquidaciones(csOracle, pathLog)
            End If
            If ObjInserta Is Nothing Then
                ObjInserta = New InsertarDatos(csOracle, csOracle_2, csOracleVTime, pathLog, s_ruta_lotes)
            End If

            s_mensaje = ""

            rutaLote = s_ruta_lotes
            s_ruta_lote_zip = s_ruta_lotes & "\Comprimidos"

            Dim _di As New IO.DirectoryInfo(s_ruta_lote_zip)
            ' s_lote_zip is a search pattern for GetFiles, so a wildcard such as *.zip picks up
            ' several lots in one call. A missing Comprimidos folder throws, and the lot ends in
            ' the Catch.
            Dim aryFi As IO.FileInfo() = _di.GetFiles(s_lote_zip)

            For Each _file As IO.FileInfo In aryFi
                bContinuar = True
                ' Keeps the name of the last zip entered in the loop; both the move at the end of
                ' the call and the Catch work from it.
                nro_lote_ZIP = _file.Name

                'Validamos si el lote no ha sido procesado y PERMITIR NO DUPLICIDAD DE LOTE VALIDAR NOMBRE + HORA
                If ObjInserta.ValidaExisteArchivos(_file.Name, 0) = 0 Then
                    'registramos el inicio de las transacciones
                    If ObjInserta.bIniTrTEDEF = False Then
                        ' The bIniTr flags stop a transaction from being opened twice. A start
                        ' that fails shows up only in the bProcesOK flags and is logged; it does
                        ' not skip the lot.
                        ObjInserta.iniTrTEDEF()
                    End If
                    If ObjInserta.bProcesTEDEFOK = False Then
                        _sw.WriteLine("Surgieron problemas al iniciar el proceso de carga (TEDEF), del lote: " & nro_lote_ZIP)
                    End If

                    If ObjInserta.bIniTrINSUNIX = False Then
                        ObjInserta.iniTrINSUNIX()
                    End If
                    If ObjInserta.bProcesINSUNIXOK = False Then
                        _sw.WriteLine("Surgieron problemas al iniciar el proceso de carga (INSUNIX), del lote: " & nro_lote_ZIP)
                    End If

                    ' State 2 is what later sends the zip to Por_Procesar. It stays the default
                    ' until the invoice loop sets 1, and bRes starts False for the same reason.
                    s_estado_procesado = 2
                    bRes = False

                    _sw.WriteLine("Archivo Base: " & _file.Name)

                    Dim ttDTF As New DataTable

                    Dim n_prefijo, n_ruc, n_sede, n_lote As String
                    ' Fixed positions in the zip name: characters 1-3 are the prefix, 5-15 the
                    ' RUC, 17-21 the sede, 23-29 the lote and 31-38 the fecha, with one separator
                    ' between each. For PPP_RRRRRRRRRRR_SSSSS_LLLLLLL_FFFFFFFF.zip the expected
                    ' files are DFAC_RRRRRRRRRRR_SSSSS_LLLLLLL_FFFFFFFF.txt and so on, without the
                    ' prefix.
                    n_prefijo = Mid(_file.Name, 1, 3)
                    n_ruc = Mid(_file.Name, 5, 11)
                    n_sede = Mid(_file.Name, 17, 5)
                    n_lote = Mid(_file.Name, 23, 7)
                    Dim n_fecha As String
                    n_fecha = Mid(_file.Name, 31, 8)

                    If Len(n_lote) < 7 Then
                        n_lote = ObjInserta.LlenaCeros(n_lote.Length, 7)
                    End If

                    ' n_ruc is quoted with doubled apostrophes and n_sede goes through
                    ' Int64.Parse, so "00012" becomes 12 in the query. A non-numeric sede throws
                    ' into the outer Catch.
                    tHCE = objLiq.ListaDatos("select cod_proveedor_lp from clinica where ruc = '" & n_ruc.Replace("'", "''") & "' and idclinica = " & Int64.Parse(n_sede).ToString)
                    ' A clinic with no row only produces a log line below, and the lot carries on.
                    If tHCE.Rows.Count > 0 Then
                        i_codigo_clinica_liq = Int64.Parse(tHCE.Rows(0)("cod_proveedor_lp").ToString)
                    Else
                        _sw.WriteLine(" LA CLINICA NO CUENTA CON <COD_PROVEEDOR_LP>, NECESARIO PARA LA CARGA DEL LOTE")
                    End If

                    'descomprimimos
                    Dim o_zipfile As ZipFile = ZipFile.Read(s_ruta_lote_zip & "\" & _file.Name.ToString)

                    Dim s_ruta_descomprimidos As String = (rutaLote & "\Descomprimidos")
                    ' The check must run before ExtractAll, because ExtractAll writes every entry.
                    ' OverwriteSilently replaces files an earlier lot left in Descomprimidos
                    ' under the same names.
                    validarEntradasZip(o_zipfile, s_ruta_descomprimidos)
                    o_zipfile.ExtractAll(s_ruta_descomprimidos, ExtractExistingFileAction.OverwriteSilently)

                    Dim bTramasCorrectas As Boolean = True
                    Dim bExisteArchivoDFAC As Boolean = False
                    Dim bCorrectoNombreDFAC As Boolean = False
                    Dim bExisteArchivoDATE As Boolean = False
                    Dim bCorrectoNombreDATE As Boolean = False
                    Dim bExisteArchivoDFAR As Boolean = False
                    Dim bCorrectoNombreDFAR As Boolean = False
                    Dim bExisteArchivoDDIA As Boolean = False
                    Dim bCorrectoNombreDDIA As Boolean = False
                    Dim bExisteArchivoDDEN As Boolean = False
                    Dim bCorrectoNombreDDEN As Boolean = False
                    Dim bExisteArchivoDSER As Boolean = False
                    Dim bCorrectoNombreDSER As Boolean = False

                    Dim nombreSoloArchivo As String
                    nombreSoloArchivo = _file.Name
                    ' Length - (Length - LastIndexOf(".")) reduces to LastIndexOf("."), so this
                    ' keeps the name up to its last dot: "ABC.zip" gives "ABC". A name without a
                    ' dot gives Substring a length of -1, which throws.
                    nombreSoloArchivo = nombreSoloArchivo.Substring(0, nombreSoloArchivo.Length - (nombreSoloArchivo.Length - nombreSoloArchivo.LastIndexOf(".")))


                    ' A second copy goes into Admin\<zip name without extension>, where the
                    ' presence and name checks run. That copy is deleted before parsing, so the
                    ' validators read the flat copy extracted into Descomprimidos just above.
                    IO.Directory.CreateDirectory(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo)
                    ' descomprimimos los archivos dentro de administrativo
                    validarEntradasZip(o_zipfile, s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo)
                    o_zipfile.ExtractAll(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo)
                    o_zipfile.Dispose()

                    'Verificacion del Nombre de los Archivos
                    'Empezamos por verificar que existan los archivos dentro del lote

                    If existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "DFAC_*.txt") = True Or existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "dfac_*.txt") = True Then
                        bExisteArchivoDFAC = True
                    Else
                        bTramasCorrectas = False
                        Me.EstructuraError(n_ruc, n_sede, "NO EXISTE TRAMA Factura (DFAC TXT). RUC:" & n_ruc & ";Sede:" & n_sede & ";Lote:" & n_lote, "140", tError)
                        _sw.WriteLine("NO EXISTE TRAMA Factura (DFAC TXT).")
                    End If

                    ' Each presence check searches the Admin folder and its subfolders for the
                    ' prefix pattern in upper or lower case. A miss adds an EstructuraError row
                    ' carrying a code from 140 to 144 and marks the lot as wrong, but checking
                    ' continues, so every missing file gets its own row.
                    If existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "DATE_*.txt") = True Or existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "date_*.txt") = True Then
                        bExisteArchivoDATE = True
                    Else
                        bTramasCorrectas = False
                        Me.EstructuraError(n_ruc, n_sede, "NO EXISTE TRAMA Detalle Factura (DATE TXT). RUC:" & n_ruc & ";Sede:" & n_sede & ";Lote:" & n_lote, "141", tError)
                        _sw.WriteLine("NO EXISTE TRAMA Detalle Factura (DATE TXT).")
                    End If

                    If existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "DFAR_*.txt") = True Or existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "dfar_*.txt") = True Then
                        bExisteArchivoDFAR = True
                    Else
                        bTramasCorrectas = False
                        Me.EstructuraError(n_ruc, n_sede, "NO EXISTE TRAMA Productos de Farmacia (DFAR TXT). RUC:" & n_ruc & ";Sede:" & n_sede & ";Lote:" & n_lote, "142", tError)
                        _sw.WriteLine("NO EXISTE TRAMA Productos de Farmacia (DFAR TXT)")
                    End If

                    If existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "DDIA_*.txt") = True Or existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "ddia_*.txt") = True Then
                        bExisteArchivoDDIA = True
                    Else
                        bTramasCorrectas = False
                        Me.EstructuraError(n_ruc, n_sede, "NO EXISTE TRAMA Diagnosticos (DDIA TXT). RUC:" & n_ruc & ";Sede:" & n_sede & ";Lote:" & n_lote, "143", tError)
                        _sw.WriteLine("NO EXISTE TRAMA Disgnosticos (DDIA TXT)")
                    End If

                    If existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "DSER_*.txt") = True Or existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "dser_*.txt") = True Then
                        bExisteArchivoDSER = True
                    Else
                        bTramasCorrectas = False
                        Me.EstructuraError(n_ruc, n_sede, "NO EXISTE TRAMA Servicios Proced. (DSER TXT). RUC:" & n_ruc & ";Sede:" & n_sede & ";Lote:" & n_lote, "144", tError)
                        _sw.WriteLine("NO EXISTE TRAMA Servicios Proced. (DSER TXT)")
                    End If

                    ' DDEN is optional: its absence adds no error. A DDEN file that is present but
                    ' misnamed fails the lot with code 150.
                    If existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "DDEN_*.txt") = True Or existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "dden_*.txt") = True Then
                        bExisteArchivoDDEN = True
                    End If


                    'Estructura DFAC
                    If bExisteArchivoDFAC = True And (existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "DFAC_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt") = True Or existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "dfac_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt") = True) Then
                        bCorrectoNombreDFAC = True
                    Else
                        bTramasCorrectas = False
                        Me.EstructuraError(n_ruc, n_sede, "NO EXISTE TRAMA Factura NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DFAC TXT). RUC:" & n_ruc & ";Sede:" & n_sede & ";Lote:" & n_lote, "145", tError)
                        _sw.WriteLine("LA TRAMA Factura NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DFAC TXT)")
                    End If

                    ' The name checks look for the exact file name rebuilt from the zip name
                    ' parts. A file found by the prefix pattern but carrying another RUC, sede,
                    ' lote or fecha produces a row with a code from 145 to 149.
                    If bExisteArchivoDATE = True And existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "DATE_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt") = True Or existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "date_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt") = True Then
                        bCorrectoNombreDATE = True
                    Else
                        bTramasCorrectas = False
                        Me.EstructuraError(n_ruc, n_sede, "LA TRAMA Detalle Factura NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DATE TXT). RUC:" & n_ruc & ";Sede:" & n_sede & ";Lote:" & n_lote, "146", tError)
                        _sw.WriteLine("LA TRAMA Detalle Factura NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DATE TXT)")
                    End If

                    If bExisteArchivoDFAR = True And existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "DFAR_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt") = True Or existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "dfar_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt") = True Then
                        bCorrectoNombreDFAR = True
                    Else
                        bTramasCorrectas = False
                        Me.EstructuraError(n_ruc, n_sede, "LA TRAMA Productos de farmacia NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DFAR TXT). RUC:" & n_ruc & ";Sede:" & n_sede & ";Lote:" & n_lote, "147", tError)
                        _sw.WriteLine("LA TRAMA Productos de farmacia NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DFAR TXT)")
                    End If

                    If bExisteArchivoDDIA = True And existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "DDIA_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt") = True Or existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "ddia_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt") = True Then
                        bCorrectoNombreDDIA = True
                    Else
                        bTramasCorrectas = False
                        Me.EstructuraError(n_ruc, n_sede, "LA TRAMA Diagnosticos NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DDIA TXT). RUC:" & n_ruc & ";Sede:" & n_sede & ";Lote:" & n_lote, "148", tError)
                        _sw.WriteLine("LA TRAMA Diagnosticos NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DDIA TXT)")
                    End If

                    If bExisteArchivoDSER = True And existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "DSER_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt") = True Or existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "dser_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt") = True Then
                        bCorrectoNombreDSER = True
                    Else
                        bTramasCorrectas = False
                        Me.EstructuraError(n_ruc, n_sede, "LA TRAMA Servicios Proced. NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DSER TXT). RUC:" & n_ruc & ";Sede:" & n_sede & ";Lote:" & n_lote, "149", tError)
                        _sw.WriteLine("LA TRAMA Servicios Proced. NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DSER TXT)")
                    End If

                    If bExisteArchivoDDEN = True Then
                        If existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "DDEN_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt") = True Or existeArchivo(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, "dden_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt") = True Then
                            bCorrectoNombreDDEN = True
                        Else
                            bTramasCorrectas = False
                            Me.EstructuraError(n_ruc, n_sede, "LA TRAMA Servicios Odontologicos NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DDEN TXT). RUC:" & n_ruc & ";Sede:" & n_sede & ";Lote:" & n_lote, "150", tError)
                            _sw.WriteLine("LA TRAMA Servicios Odontologicos NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DDEN TXT)")
                        End If
                    End If
                    'Eliminamos archivos descomprimidos
                    _sw.WriteLine("Eliminando directorio: " & s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo)
                    ' The Admin copy is removed before the outcome is acted on, so none of it
                    ' remains whether the lot fails here or goes on.
                    System.IO.Directory.Delete(s_ruta_descomprimidos & "\Admin\" & nombreSoloArchivo, True)

                    ' Any missing or misnamed file ends the call here, before any data file is
                    ' parsed. The zip stays in Comprimidos, the started transactions are rolled back,
                    ' and later zips matched by s_lote_zip are not handled in this call.
                    If bTramasCorrectas = False Then
                        If ObjInserta.bIniTrTEDEF = True Then rollbackTr(1, ObjInserta)
                        If ObjInserta.bIniTrINSUNIX = True Then rollbackTr(2, ObjInserta)
                        ' Before the early return, the lot is registered with state 2 and today's
                        ' short date. Unlike the later failure paths, this path does not copy the
                        ' zip to Por_Procesar.
                        ObjInserta.registra_archivo_procesado_int(_file.Name, CDate(Now()).ToShortDateString, "2")
                        _sw.Close()
                        Return False
                    End If

                    _sw.WriteLine("Validcaciones adicionales")

                    Dim tError_ As Integer = 0
                    Dim directorio_lote As String = ""

                    ' directorio_lote is empty, so each data file is read straight from
                    ' Descomprimidos, out of the first extraction.
                    TFac = ObjFac.ListaFactura(s_ruta_descomprimidos & directorio_lote & "\dfac_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt")

                    ' tError is replaced by the factura validator's table; any structure error for
                    ' this lot has already returned above.
                    tError = ObjFac.ListaErrores()
                    ' tError_ holds the row count seen so far, and each later stage compares the
                    ' new count with it so its log line is written only when that stage added
                    ' rows. Example: 3 factura errors and then 2 detail errors give 5 > 3, one
                    ' detail log line, and tError_ becomes 5.
                    tError_ = tError.Rows.Count
                    If tError_ > 0 Then
                        _sw.WriteLine(" Hubo Errores al Validar FACTURA")
                    End If

                    Dim B_VALIDA_TRAMA_9 As Boolean

                    Try

                        ' Asks Liquidaciones whether this RUC and sede work with trama 9. The
                        ' answer goes to the detail and procedure parsers and into the multi-row
                        ' error row; a failure is rethrown into the outer Catch.
                        B_VALIDA_TRAMA_9 = objLiq.b_clinica_trabaja_con_trama_9(n_ruc, n_sede)

                    Catch ex As Exception
                        Throw ex

                    End Try

                    TDet = ObjDetFac.ListaDetalleFactura(s_ruta_descomprimidos & directorio_lote & "\date_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt", B_VALIDA_TRAMA_9)

                    tError.Merge(ObjDetFac.ListaErrores())

                    Dim vTemp As Integer = tError.Rows.Count
                    If vTemp > tError_ Then
                        tError_ = vTemp
                        _sw.WriteLine(" Hubo Errores al Validar DETALLE FACTURA")

                    Else
                        ' Runs only when the detail file added no errors. Select with an empty
                        ' filter returns every row, sorted so that all rows of one payment
                        ' document sit together in correlativo order.
                        Dim filasOrdenadas As DataRow() = TDet.Select("", "C_NRO_TIP_DOCPAGO ASC, C_NRO_DOC_PAGO ASC, I_NRO_CORRELA_PRESTA ASC")

                        Dim s_ultimo_tipo_doc As String = ""
                        Dim s_ultimo_nro_doc_pago As String = ""
                        Dim s_autorizacion_1641 As String = ""
                        Dim s_1641_declarado As String = ""


                        For Each drDet As DataRow In filasOrdenadas
                            Dim s_ruc As String
                            Dim s_sede As String
                            Dim s_tipo_doc_pago As String
                            Dim s_nro_doc_pago_declarado As String
                            Dim nro_prestamo As Integer
                            Dim s_codigo_documento_autorizacion As String
                            Dim s_valor_autorizacion_1641 As String
                            Dim s_descr_errores_nro_doc_pr As String
                            Dim s_descr_errores_date As String

                            s_ruc = Trim(drDet("C_NRO_RUC_PRESTA_SERVI"))
                            s_sede = Trim(drDet("C_NRO_SEDE_PRESTA_SERVI"))
                            s_tipo_doc_pago = Trim(drDet("C_NRO_TIP_DOCPAGO"))
                            s_nro_doc_pago_declarado = Trim(drDet("C_NRO_DOC_PAGO"))

                            ' A blank correlativo counts as 0; any other non-numeric text makes
                            ' CInt throw into the outer Catch.
                            nro_prestamo = CInt(IIf(Trim(drDet("I_NRO_CORRELA_PRESTA")) = "", "0", Trim(drDet("I_NRO_CORRELA_PRESTA"))))

                            s_codigo_documento_autorizacion = Trim(drDet("C_COD_DOC_AUTORI_PRESTA"))

                            s_valor_autorizacion_1641 = Trim(drDet("C_NRO_DOC_AUTORI_PRESTA"))

                            ' A row's authorization number is compared only with the previous row,
                            ' and only when both share TIP_DOCPAGO and DOC_PAGO; the sort puts the
                            ' rows of one document together. The first row of each document sets
                            ' the reference values.
                            If s_ultimo_tipo_doc <> s_tipo_doc_pago Or s_ultimo_nro_doc_pago <> s_nro_doc_pago_declarado Then
                                ' The first row of each document stores its authorization code and
                                ' number. Every later row of that document is compared with those
                                ' stored values, not with the row just before it.
                                s_ultimo_tipo_doc = s_tipo_doc_pago
                                s_ultimo_nro_doc_pago = s_nro_doc_pago_declarado

                                s_autorizacion_1641 = s_codigo_documento_autorizacion
                                s_1641_declarado = s_valor_autorizacion_1641

                                s_descr_errores_nro_doc_pr = ""
                                s_descr_errores_date = ""

                            Else
                                'estamos en el caso multifila...aqui tenemos que validar que el numero de 1641 sea el mismo...
                                If (s_codigo_documento_autorizacion <> "99") And (s_autorizacion_1641 <> "99") Then

                                    ' Rows are compared only when neither the stored code nor the
                                    ' current code is 99. Example: a document with correlativos 1,
                                    ' 2, 3 and authorization numbers A, A, B passes rows 1 and 2
                                    ' and flags row 3 with an error row carrying "39" and the
                                    ' stored number A.
                                    If s_1641_declarado <> s_valor_autorizacion_1641 Then
                                        'multifila error
                                        ObjDetFac.PValidaDetalleFactura = 0
                                        'Aqui tenemos que escribir en la tabla de errores de validacion.
                                        s_descr_errores_nro_doc_pr = "Nº de Autorización No Valido. El comprobante:|" & s_nro_doc_pago_declarado & "| registra diferentes números de autorización, comparar el correlativo:|" & nro_prestamo.ToString.Trim & "| con los correlativos anteriores y/o siguientes."
                                        s_descr_errores_date = "DATE  Nº de Autorización No Valido. El comprobante:|" & s_nro_doc_pago_declarado & "| registra diferentes números de autorización, comparar el correlativo:|" & nro_prestamo.ToString.Trim & "| con los correlativos anteriores y/o siguientes."
                                        ' The error row is added through the detail validator and
                                        ' pulled into tError via ListaErrores. The flag set just
                                        ' above blocks every invoice of the lot in the insert
                                        ' loop, not only this document.
                                        ObjDetFac.EstructuraError("01", s_ruc, s_sede, s_tipo_doc_pago, s_nro_doc_pago_declarado, CStr(Now), s_descr_errores_nro_doc_pr, _
                                                                               "39", nro_prestamo, 0, "", CInt(IIf(B_VALIDA_TRAMA_9, 1, 0)), -1, 11, s_1641_declarado)

                                        tError.Merge(ObjDetFac.ListaErrores())
                                        vTemp = tError.Rows.Count
                                        If vTemp > tError_ Then
                                            tError_ = vTemp
                                            _sw.WriteLine(" Hubo Errores al Validar DETALLE FACTURA")
                                        End If
                                    End If


                                End If
                            End If


                        Next

                    End If

                    ' The pharmacy, diagnosis and procedure files are parsed even when earlier
                    ' files had errors, so tError collects the problems of every file in one pass.
                    TProd = ObjProd.ListaProductos((s_ruta_descomprimidos & directorio_lote & "\dfar_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt"))
                    tError.Merge(ObjProd.ListaErrores())

                    vTemp = tError.Rows.Count
                    If vTemp > tError_ Then
                        tError_ = vTemp
                        _sw.WriteLine(" Hubo Errores al Validar PRODUCTOS FARMACIA")

                    End If

                    TDiag = ObjDiag.ListaDiagnostico((s_ruta_descomprimidos & directorio_lote & "\ddia_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt"))
                    tError.Merge(ObjDiag.ListaErrores())

                    vTemp = tError.Rows.Count
                    If vTemp > tError_ Then
                        tError_ = vTemp
                        _sw.WriteLine(" Hubo Errores al Validar DIAGNOSTICO")

                    End If

                    TProc = ObjProc.ListaProcedimientos((s_ruta_descomprimidos & directorio_lote & "\dser_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt"), B_VALIDA_TRAMA_9)
                    tError.Merge(ObjProc.ListaErrores())

                    vTemp = tError.Rows.Count
                    If vTemp > tError_ Then
                        tError_ = vTemp
                        _sw.WriteLine(" Hubo Errores al Validar PROCED. SERVICIOS")

                    End If

                    'Validar archivo de SERVICIOS ODONTOLOGICOS
                    If bExisteArchivoDDEN = True Then

                        If bCorrectoNombreDDEN = True Then
                            ' The dental file is parsed only when it exists and its name matched.
                            ' Its validator flag is not part of the insert condition below.
                            TOdo = ObjOdo.ListaServicosOdontologicos((s_ruta_descomprimidos & directorio_lote & "\dden_" & n_ruc & "_" & n_sede & "_" & n_lote & "_" & n_fecha & ".txt"))
                            tError.Merge(ObjOdo.ListaErrores())

                            vTemp = tError.Rows.Count
                            If vTemp > tError_ Then
                                tError_ = vTemp
                                _sw.WriteLine(" Hubo Errores al Validar SERVICIOS ODONTOLOGICOS")

                            End If
                        End If
                    End If

                    _sw.WriteLine(" Se intentará procesar " & TFac.Rows.Count.ToString & " FACTURA(S)")

                    b_facturacion_TEDEF = True

                    For Each drFac As DataRow In TFac.Rows

                        ' The five flags describe whole files, so one bad row in any of them stops
                        ' every invoice of the lot. When they all pass, invoices are inserted one
                        ' by one through ObjInserta.
                        If ObjFac.PValidaFactura = 1 And ObjDetFac.PValidaDetalleFactura = 1 _
                            And ObjProd.PValidaProductos = 1 And ObjDiag.pValidaDiagnostico = 1 _
                            And ObjProc.PValidaProcedimientos = 1 Then
                            ' A zero from ValidaExisteFactura (RUC, sede, document type and
                            ' number) lets the invoice in. Otherwise it is skipped with a log line
                            ' and its detail rows are not processed.
                            If ObjInserta.ValidaExisteFactura(drFac("C_NRO_RUC_PRESTA_SERVI"), drFac("C_NRO_SEDE_PRESTA_SERVI"), drFac("C_NRO_TIP_DOCPAGO"), drFac("C_NRO_DOC_PAGO"), 0) = 0 Then

                                ' Dates arrive as eight digits, year then month then day, and Mid
                                ' rebuilds them as day/month/year from positions 7-8, 5-6 and 1-4.
                                ' Blank dates become "" and blank amounts "0.00". The service
                                ' count is parsed as Double and converted with CInt, which rounds
                                ' halves to even, so "2.5" becomes 2.
                                ObjInserta.InsertaFactura(IIf(Trim(drFac("D_FEC_ENVIO")) = "", "", Mid(drFac("D_FEC_ENVIO"), 7, 2) & "/" & Mid(drFac("D_FEC_ENVIO"), 5, 2) & "/" & Mid(drFac("D_FEC_ENVIO"), 1, 4)),
                                                          drFac("D_HORA_ENVIO"),
                                                          drFac("C_NRO_TIPO_LOTE"),
                                                           drFac("C_NRO_LOTE"),
                                                           drFac("C_NRO_ENTIDAD_FINANCIA"),
                                                           drFac("C_NRO_RUC_PRESTA_SERVI"),
                                                           drFac("C_NRO_SEDE_PRESTA_SERVI"),
                                                           drFac("C_NRO_TIP_DOCPAGO"),
                                                   drFac("C_NRO_DOC_PAGO"),
                                                   drFac("C_TIP_ENTIDA_FACTURA"),
                                                           IIf(Trim(drFac("C_FEC_EMISION")) = "", "", Mid(drFac("C_FEC_EMISION"), 7, 2) & "/" & Mid(drFac("C_FEC_EMISION"), 5, 2) & "/" & Mid(drFac("C_FEC_EMISION"), 1, 4)),
                                                           drFac("C_NRO_MECAPAGO"),
                                                           CInt(Double.Parse(IIf(Trim(drFac("I_CANT_SERVI_PRESTA")) = "", "0.00", drFac("I_CANT_SERVI_PRESTA")))),
                                                           IIf(Trim(drFac("C_FEC_INI_PERI_PACTA")) = "", "", Mid(drFac("C_FEC_INI_PERI_PACTA"), 7, 2) & "/" & Mid(drFac("C_FEC_INI_PERI_PACTA"), 5, 2) & "/" & Mid(drFac("C_FEC_INI_PERI_PACTA"), 1, 4)),
                                                           Double.Parse(IIf(Trim(drFac("F_MONTO_PREPACTADO")) = "", "0.00", drFac("F_MONTO_PREPACTADO"))),
                                                           drFac("C_NRO_TIPOMONEDA"),
                                                           Double.Parse(IIf(Trim(drFac("F_MONTO_NETO")) = "", "0.00", drFac("F_MONTO_NETO"))),
                                                           Double.Parse(IIf(Trim(drFac("F_IGV_MONTO")) = "", "0.00", drFac("F_IGV_MONTO"))),
                                                           Double.Parse(IIf(Trim(drFac("F_MONTO_TOTAL")) = "", "0.00", drFac("F_MONTO_TOTAL"))),
                                                           drFac("C_NRO_TIPDOC_REF"),
                                                           drFac("C_NRO_DOCREF"),
                                                           drFac("C_IND_GLOB_DOCFAC"),
                                                           IIf(Trim(drFac("C_FEC_RECEP_TRANSA")) = "", "", Mid(drFac("C_FEC_RECEP_TRANSA"), 7, 2) & "/" & Mid(drFac("C_FEC_RECEP_TRANSA"), 5, 2) & "/" & Mid(drFac("C_FEC_RECEP_TRANSA"), 1, 4)),
                                                           IIf(Trim(drFac("D_FEC_RECEP_DOC")) = "", "", Mid(drFac("D_FEC_RECEP_DOC"), 7, 2) & "/" & Mid(drFac("D_FEC_RECEP_DOC"), 5, 2) & "/" & Mid(drFac("D_FEC_RECEP_DOC"), 1, 4)),
                                                           drFac("C_COD_SEPS_ENTI_PRESTASERVI"),
                                                           drFac("C_NRO_RECEP_EPS"))

                                ' CARGA DETALLE FACTURA

                                rpta_tedef = InsertarDetalleFactura(TDet, drFac("idFActura"), ObjInserta, n_lote, s_clinica, csInformix, s_ramo, s_seccion)

                            Else
                                _sw.WriteLine(" EL COMPROBANTE YA ESTA REGISTRADO EN LA BASE DE DATOS")
                            End If
                        Else
                            ' Reached for every invoice while any flag is 0. Besides the message
                            ' and the log lines naming the failing files, it rolls back any open
                            ' transaction and clears b_facturacion_TEDEF, so bRes stays False even
                            ' if tError ends up empty.
                            s_mensaje = "EXISTEN COMPROBANTES QUE NO PASARON LAS VALIDACIONES, verificar la carpeta de Errores."
                            _sw.WriteLine(" EXISTEN COMPROBANTES QUE NO PASARON LAS VALIDACIONES")

                            If ObjFac.PValidaFactura = 0 Then
                                _sw.WriteLine(" VERIFICAR TXT FACTURA")
                            End If

                            If ObjDetFac.PValidaDetalleFactura = 0 Then
                                _sw.WriteLine(" VERIFICAR TXT DETALLE FACTURA")
                            End If

                            If ObjProd.PValidaProductos = 0 Then
                                _sw.WriteLine(" VERIFICAR TXT PRODUCTOS FARMACIA")
                            End If

                            If ObjDiag.pValidaDiagnostico = 0 Then
                                _sw.WriteLine(" VERIFICAR TXT DIAGNOSTICOS")
                            End If

                            If ObjProc.PValidaProcedimientos = 0 Then
                                _sw.WriteLine(" VERIFICAR TXT PROCED. SERVICIOS")
                            End If

                            ObjInserta.bProcesTEDEFOK = False

                            If ObjInserta.bIniTrTEDEF = True Then
                                If ObjInserta.bProcesTEDEFOK = False Then
                                    rollbackTr(1, ObjInserta)
                                End If
                            End If

                            ObjInserta.bProcesINSUNIXOK = False

                            If ObjInserta.bIniTrINSUNIX = True Then
                                'si estoy en el proceso de carga (1), detecto un error y debo hacer rollback en las dos tr
                                If ObjInserta.bProcesINSUNIXOK = False Then
                                    rollbackTr(2, ObjInserta)
                                End If
                            End If

                            b_facturacion_TEDEF = False

                        End If

                        ' Set after every invoice, whether it failed or not; the error check below
                        ' turns it back to 2 when tError has rows, and an empty TFac leaves it at
                        ' 2.
                        s_estado_procesado = 1

                    Next

                    ' Any error row from any file marks the lot as state 2 and produces one file,
                    ' Errores\<zip name without extension>\<same name>_<Tiempo()>.txt. Each row is
                    ' also stored through InsertaErrores together with the zip name.
                    If tError.Rows.Count > 0 Then
                        s_estado_procesado = 2
                        bRes = False
                        'Generar Archivo de Errores
                        Dim nombre_archivo As String
                        nombre_archivo = _file.Name
                        nombre_archivo = nombre_archivo.Substring(0, nombre_archivo.Length - (nombre_archivo.Length - nombre_archivo.LastIndexOf(".")))
                        IO.Directory.CreateDirectory(rutaLote & "\Errores\" & nombre_archivo)
                        Dim s_ruta_fisica_errores As String
                        Dim hora_fracturacion As String
                        Dim s_nombre_archivo As String

                        s_ruta_fisica_errores = rutaLote & "\Errores\" & nombre_archivo & "\"

                        hora_fracturacion = ObjInserta.Tiempo()
                        s_nombre_archivo = s_ruta_fisica_errores & nombre_archivo & "_" & hora_fracturacion & ".txt"
                        Dim stream2 As IO.Stream = IO.File.OpenWrite(s_ruta_fisica_errores & nombre_archivo & "_" & hora_fracturacion & ".txt")
                        ' Using closes the writer, and the stream with it, also when a row fails.
                        Using sw2 As IO.StreamWriter = New IO.StreamWriter(stream2, System.Text.Encoding.UTF8)

                        Dim ObjAdmErrores As InsertarDatos
                        ' Rows reaching this loop come from the validators' ListaErrores.
                        ' EstructuraError rows, whose blank FECHAREGISTRO would fail CDate, never
                        ' get here because those lots return earlier.
                        For Each drErr As DataRow In tError.Rows
                            Dim s_nro_correlativo_prestacion As String

                            s_nro_correlativo_prestacion = drErr("C_NRO_CORRE_PRESTA")

                            ' Correlativos shorter than five characters go through LlenaCeros with
                            ' their numeric value and width 5 for the text line; the database call
                            ' still receives the plain integer.
                            If s_nro_correlativo_prestacion.Length < 5 Then
                                s_nro_correlativo_prestacion = ObjInserta.LlenaCeros(CInt(s_nro_correlativo_prestacion), 5)
                            End If


                            ' A fresh InsertarDatos is built for every error row instead of
                            ' reusing ObjInserta.
                            ObjAdmErrores = New InsertarDatos(csOracle, csOracle_2, csOracleVTime, pathLog, s_ruta_lotes)

                            ObjAdmErrores.InsertaErrores(drErr("c_nro_ruc_presta_servi"),
                                                                                   drErr("c_nro_sede_presta_servi"),
                                                                                   drErr("c_nro_tip_docpago"),
                                                                                   drErr("IDFACTURA"),
                                                                                   CDate(drErr("FECHAREGISTRO")).ToShortDateString,
                                                                                   drErr("DESCRIPCION"),
                                                                                   drErr("OBSERVACIONES"),
                                                                                   _file.Name.ToString,
                                                                                   CInt(drErr("C_NRO_CORRE_PRESTA")),
                                                                                   CInt(drErr("C_NRO_CORRE_ATE")),
                                                                                   2, _
                                                                                   4, "")

                            ObjAdmErrores = Nothing

                            ' Line format: IDFACTURA, two spaces, the padded correlativo, today's
                            ' short date, ERR and the observation text, written through a UTF-8
                            ' writer.
                            sw2.WriteLine(drErr("IDFACTURA") & "  " & s_nro_correlativo_prestacion & " " & Now().ToShortDateString & " " & "ERR" & " " & drErr("OBSERVACIONES"))
                        Next
                        End Using
                        stream2.Close()

                        If stream2 Is Nothing = False Then
                            stream2 = Nothing
                        End If
                    Else
                        s_estado_procesado = 1
                        ' With no error rows, the result follows b_facturacion_TEDEF, which the
                        ' insert loop clears whenever validation blocked an invoice.
                        bRes = b_facturacion_TEDEF
                    End If

                    'BORRAMOS en memoria
                    ttDTF.Dispose()
                    ttDTF.Clear()

                    ObjInserta.bProcesTEDEFOK = False

                    If ObjInserta.bProcesTEDEFOK = False Then
                        If ObjInserta.bIniTrTEDEF = True Then
                            rollbackTr(1, ObjInserta)
                        End If
                        s_estado_procesado = 2
                    Else
                        CommitTr(1, ObjInserta)
                        ObjInserta.endTrTEDEF()
                    End If

                    If ObjInserta.bProcesINSUNIXOK = False Then
                        If ObjInserta.bIniTrINSUNIX = True Then
                            rollbackTr(2, ObjInserta)
                        End If
                        s_estado_procesado = 2
                    Else
                        CommitTr(2, ObjInserta)
                        ObjInserta.endTrINSUNIX()
                    End If

                    Dim ObjLoteProcesado As InsertarDatos
                    ObjLoteProcesado = New InsertarDatos(csOracle, csOracle_2, csOracleVTime, pathLog, s_ruta_lotes)
                    ' The lot is registered through a new InsertarDatos with its final state and
                    ' today's short date.
                    ObjLoteProcesado.registra_archivo_procesado_int(_file.Name.ToString, CDate(Now()).ToShortDateString, CInt(s_estado_procesado))

                    ObjLoteProcesado = Nothing

                    'si genero el archivo de errores, mando el lote al por_procesar
                    If s_estado_procesado = 2 Then
                        ' Copies without overwrite: if Por_Procesar already holds a zip of that
                        ' name, CopyTo throws and the outer Catch handles the lot, copying with
                        ' overwrite.
                        _file.CopyTo(rutaLote & "\Por_Procesar\" & _file.Name)
                    End If

                End If

                If bContinuar = False Then
                    Exit For
                End If

            Next

            ObjInserta.bProcesTEDEFOK = False
            If ObjInserta.bProcesTEDEFOK = False Then
                'si estoy en el proceso de carga (1), detecto un error y debo hacer rollback en las dos tr
                If ObjInserta.bIniTrTEDEF = True Then
                    rollbackTr(1, ObjInserta)
                End If
                s_estado_procesado = 2
            End If

            ObjInserta.bProcesINSUNIXOK = False
            If ObjInserta.bProcesINSUNIXOK = False Then
                'si estoy en el proceso de carga (1), detecto un error y debo hacer rollback en las dos tr
                If ObjInserta.bIniTrINSUNIX = True Then
                    rollbackTr(2, ObjInserta)
                End If
                s_estado_procesado = 2
            End If

            _sw.WriteLine("Insert: Fin Proceso < OK >")
            _sw.Close()

            If s_estado_procesado = 2 Then


                ' Moves the zip named in nro_lote_ZIP, the last one entered in the loop, from
                ' Comprimidos to Por_Procesar. It is copied only when Por_Procesar has no file of
                ' that name, and the Comprimidos file is deleted in either case. When no zip
                ' matched, the name is empty and nothing moves.
                If nro_lote_ZIP <> "" Then
                    Dim InfoFile As New IO.FileInfo(rutaLote & "\Comprimidos\" & nro_lote_ZIP)
                    If System.IO.File.Exists(rutaLote & "\Por_Procesar\" & nro_lote_ZIP) = False Then
                        InfoFile.CopyTo(rutaLote & "\Por_Procesar\" & nro_lote_ZIP)
                    End If
                    InfoFile.Delete()
                    InfoFile = Nothing
                End If


                Return bRes

            Else
                s_mensaje = ""
                Return True
            End If
        Catch ex As Exception

            ' Failure path for any exception in the steps above, including the rethrows from the
            ' helpers, the zip entry check and the parsers.
            _sw.WriteLine("Insert - Error: " & ex.Message)

            'si hubo errores y la transaccion aun esta abierta 
            If Not ObjInserta Is Nothing Then

                ' Rollback happens only when ObjInserta exists and reports the transaction as
                ' started. An exception raised inside rollbackTr itself leaves this Catch, and the
                ' Finally still runs.
                If ObjInserta.bIniTrTEDEF = True Then
                    'las dos transacciones...depende del rollback en la capa de negocio...
                    rollbackTr(1, ObjInserta)
                End If

                If ObjInserta.bIniTrINSUNIX = True Then
                    rollbackTr(2, ObjInserta)
                End If

            End If

            ' When a zip name is known, the lot is registered with state 2 and moved to
            ' Por_Procesar, overwriting any earlier copy there, so the zip leaves Comprimidos.
            If Not nro_lote_ZIP = "" Then
                'MOVEMOS EL LOTE DE ZIP A POR PROCESAR
                Dim ObjLoteProcesado As InsertarDatos
                ObjLoteProcesado = New InsertarDatos(csOracle, csOracle_2, csOracleVTime, pathLog, s_ruta_lotes)

                ObjLoteProcesado.registra_archivo_procesado_int(nro_lote_ZIP, CDate(Now()).ToShortDateString, 2)

                ObjLoteProcesado = Nothing

                Dim InfoFile As New IO.FileInfo(rutaLote & "\Comprimidos\" & nro_lote_ZIP)
                InfoFile.CopyTo(rutaLote & "\Por_Procesar\" & nro_lote_ZIP, True)
                InfoFile.Delete()
                InfoFile = Nothing
            End If

            _sw.WriteLine("Problemas al cargar el lote(A).Error: " & ex.Message)
            _sw.Close()

            Return False

        Finally

            ' The Finally only drops references; _sw is closed on each return path above, not
            ' here.
            If objLiq Is Nothing = False Then
                objLiq = Nothing
            End If

            If ObjInserta Is Nothing = False Then
                ObjInserta = Nothing
            End If

            If _sw Is Nothing = False Then
                _sw = Nothing
            End If

        End Try
    End Function

    ''' <summary>
    ''' Commits and ends one of oInsertarDatos's two transactions: 1 is TEDEF, 2 is INSUNIX, and any
    ''' other number does nothing. If the commit fails, the exception is rethrown before the
    ''' matching endTr call runs.
    ''' </summary>
    Private Sub CommitTr(ByVal bd As Integer, ByVal oInsertarDatos As InsertarDatos)
        ' descripcion: commiteamos el estado completo de la TR
        ' parametros: 1 o 2 (define la Tr)

        Dim s_nombre_tr As String

        Try


            If bd = 1 Then
                s_nombre_tr = "TEDEF"
                oInsertarDatos.trTEDEF.Commit()
                oInsertarDatos.endTrTEDEF()

            ElseIf bd = 2 Then
                s_nombre_tr = "INSUNIX"
                oInsertarDatos.trINSUNIX.Commit()
                oInsertarDatos.endTrINSUNIX()
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Rolls back and ends one transaction, using the same mapping as CommitTr: 1 is TEDEF, 2 is
    ''' INSUNIX, and other numbers are ignored. trTEDEF or trINSUNIX is used directly here, which is
    ''' why callers test the bIniTr flags first.
    ''' </summary>
    Private Sub rollbackTr(ByVal bd As Integer, ByVal oInsertarDatos As InsertarDatos)
        ' descripcion: hacemos rollback completo de la tr(1 o 2)
        ' parametros: 1 o 2 dependiendo de la tr

        Dim s_nombre_tr As String

        Try

            If bd = 1 Then
                s_nombre_tr = "TEDEF"

                oInsertarDatos.trTEDEF.Rollback()

                oInsertarDatos.endTrTEDEF()
            ElseIf bd = 2 Then
                s_nombre_tr = "INSUNIX"
                oInsertarDatos.trINSUNIX.Rollback()

                oInsertarDatos.endTrINSUNIX()
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Sub


    ''' <summary>
    ''' Adds one lot-level error row, creating the table when it is Nothing and its 15 columns when
    ''' it has none; ByRef lets a newly created table reach the caller's field. Insert passes the
    ''' message as DESCRIPCION and a code from 140 to 150 as OBSERVACIONES. The row-level fields
    ''' stay blank or 0, because these errors concern whole files rather than invoice rows.
    ''' </summary>
    Public Sub EstructuraError(ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal DESCRIPCION As String, _
                                           ByVal OBSERVACIONES As String, ByRef tError As DataTable)
        Try
            If tError Is Nothing Then
                tError = New DataTable
            End If
            If tError.Columns.Count = 0 Then
                tError.Columns.Add("FECHAREGISTRO", GetType(String))
                tError.Columns.Add("C_NRO_RUC_PRESTA_SERVI", GetType(String))
                tError.Columns.Add("C_NRO_SEDE_PRESTA_SERVI", GetType(String))
                tError.Columns.Add("C_NRO_TIP_DOCPAGO", GetType(String))
                tError.Columns.Add("IDFACTURA", GetType(String))
                tError.Columns.Add("C_NRO_CORRE_PRESTA", GetType(Integer))
                tError.Columns.Add("C_NRO_CORRE_ATE", GetType(Integer))
                tError.Columns.Add("IDERROR", GetType(String))
                tError.Columns.Add("DESCRIPCION", GetType(String))
                tError.Columns.Add("OBSERVACIONES", GetType(String))

                ' TRAMA 8 
                tError.Columns.Add("LINEA_DE_DATOS", GetType(String))
                tError.Columns.Add("n9Digitos", GetType(Integer))
                tError.Columns.Add("iFila", GetType(Integer))
                tError.Columns.Add("iCampo", GetType(Integer))
                tError.Columns.Add("sDato", GetType(String))
            End If

            Dim fReg As DataRow
            fReg = tError.NewRow
            fReg("IDERROR") = ""

            fReg("C_NRO_RUC_PRESTA_SERVI") = C_NRO_RUC_PRESTA_SERVI.ToString
            fReg("C_NRO_SEDE_PRESTA_SERVI") = C_NRO_SEDE_PRESTA_SERVI.ToString
            fReg("C_NRO_TIP_DOCPAGO") = ""
            fReg("IDFACTURA") = ""
            fReg("FECHAREGISTRO") = ""

            fReg("DESCRIPCION") = DESCRIPCION.ToString
            fReg("OBSERVACIONES") = OBSERVACIONES.ToString

            fReg("C_NRO_CORRE_PRESTA") = 0
            fReg("C_NRO_CORRE_ATE") = 0

            ' tramas 8 y 16
            fReg("LINEA_DE_DATOS") = ""
            fReg("n9Digitos") = 0
            fReg("iFila") = 0
            fReg("iCampo") = 0
            fReg("sDato") = ""

            tError.Rows.Add(fReg)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Writes one line per tError row to Errores\&lt;zip name without extension&gt;\&lt;same
    ''' name&gt;_&lt;Tiempo()&gt;.txt under ruta, using the RUC and sede cut from the zip name at
    ''' the same positions as Insert. Each line is IDERROR, two spaces, RUC and sede, today's date,
    ''' ERR and DESCRIPCION. The table is disposed and cleared afterwards, also when it had no rows.
    ''' </summary>
    Private Sub setErrores(ByVal tError As DataTable, ByVal f As IO.FileInfo, ByVal ruta As String, ByVal oInsertarDatos As InsertarDatos)


        Dim n_ruc, n_sede, n_lote As String

        Dim n_fecha As String
        n_ruc = Mid(f.Name, 5, 11)
        n_sede = Mid(f.Name, 17, 5)
        n_lote = Mid(f.Name, 23, 7)
        n_fecha = Mid(f.Name, 31, 8)

        Dim objLiq As Liquidaciones = Nothing

        Try

            If tError.Rows.Count > 0 Then

                Dim nombre_archivo As String
                nombre_archivo = f.Name
                nombre_archivo = nombre_archivo.Substring(0, nombre_archivo.Length - (nombre_archivo.Length - nombre_archivo.LastIndexOf(".")))

                IO.Directory.CreateDirectory(ruta & "\Errores\" & nombre_archivo)

                Dim ruta_fisica As String


                ruta_fisica = ruta & "\Errores\" & nombre_archivo & "\"

                Dim hora_fracturacion As String
                Dim en_tempFile As String
                Dim s_nombre_archivo As String

                hora_fracturacion = oInsertarDatos.Tiempo()
                en_tempFile = ruta_fisica & nombre_archivo & "_" & hora_fracturacion & ".txt"

                Dim stream2 As IO.Stream = IO.File.OpenWrite(ruta_fisica & nombre_archivo & "_" & hora_fracturacion & ".txt")
                Dim sw2 As IO.StreamWriter = New IO.StreamWriter(stream2, System.Text.Encoding.UTF8)


                For Each drErr As DataRow In tError.Rows
                    s_nombre_archivo = n_ruc & " " & n_sede
                    sw2.WriteLine(drErr("IDERROR") & "  " & s_nombre_archivo & " " & Now().ToShortDateString & " " & "ERR" & " " & drErr("DESCRIPCION"))
                Next

                sw2.Close()
                If sw2 Is Nothing = False Then
                    sw2 = Nothing
                End If

                stream2.Close()

                If stream2 Is Nothing = False Then
                    stream2 = Nothing
                End If
            End If

            tError.Dispose()
            tError.Clear()
        Catch ex As Exception
            Throw ex
        Finally

            If Not objLiq Is Nothing Then
                objLiq = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rejects a zip whose entries would land outside s_destino. Each entry name is combined with
    ''' the full destination path, normalised by GetFullPath, and must start with that path,
    ''' ignoring case. The trailing separator added first keeps a sibling such as Descomprimidos2
    ''' from passing as inside Descomprimidos. Example: an entry named ..\x.txt resolves to the
    ''' parent folder and throws InvalidDataException, ending Insert in its Catch before any
    ''' extraction.
    ''' </summary>
    Private Sub validarEntradasZip(ByVal o_zipfile As ZipFile, ByVal s_destino As String)
        Dim s_base As String = IO.Path.GetFullPath(s_destino)
        If Not s_base.EndsWith(IO.Path.DirectorySeparatorChar.ToString) Then
            s_base &= IO.Path.DirectorySeparatorChar
        End If
        For Each o_entrada As ZipEntry In o_zipfile
            Dim s_ruta_entrada As String = IO.Path.GetFullPath(IO.Path.Combine(s_base, o_entrada.FileName))
            If Not s_ruta_entrada.StartsWith(s_base, StringComparison.OrdinalIgnoreCase) Then
                Throw New IO.InvalidDataException("El lote contiene una entrada con ruta no permitida: " & o_entrada.FileName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True when at least one file matching filtro exists in ruta or any of its subfolders,
    ''' so a file stored inside a folder of the zip still counts. A missing ruta makes GetFiles
    ''' throw, and the exception is rethrown.
    ''' </summary>
    Private Function existeArchivo(ByVal ruta As String, ByVal filtro As String) As Boolean
        Try
            Dim cont As Integer = 0
            For Each f As String In My.Computer.FileSystem.GetFiles( _
                ruta, FileIO.SearchOption.SearchAllSubDirectories, filtro)
                cont += 1
            Next
            If (cont > 0) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds the log timestamp as dd/MM/yyyy HH:mm:ss from separate DatePart calls, each
    ''' zero-padded by Format, so a day of 5 gives "05" and five in the afternoon gives hour "17".
    ''' </summary>
    Public Function get_fecha_hora_actual_Str() As String
        get_fecha_hora_actual_Str = Format(DatePart(DateInterval.Day, Now), "00") & "/" & Format(DatePart(DateInterval.Month, Now), "00") & "/" & Format(DatePart(DateInterval.Year, Now), "0000") & " " & Format(DatePart(DateInterval.Hour, Now), "00") & ":" & Format(DatePart(DateInterval.Minute, Now), "00") & ":" & Format(DatePart(DateInterval.Second, Now), "00")
    End Function




End Class
