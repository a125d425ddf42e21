' Loads invoice batches delivered as zip archives into two databases through InsertarDatos, which
' carries two transactions named TEDEF and INSUNIX. Insert takes each zip matching a pattern in
' the Comprimidos folder and checks that the required text files are inside, under names built
' from the zip name. The validators built in the constructor then parse those files. When the five
' checked validators all report success, Insert adds each new invoice, calls execSP_POS5I900 and
' InsertaINTRFAZ_COA_TEDEF, then inserts its detail, product, diagnosis and procedure rows through
' the helpers. Flags shared with InsertarDatos decide commit or rollback, and failed zips are
' copied to Por_Procesar.
Option Explicit On

Imports System.IO
Imports System.Collections.Generic
Imports Ionic.Zip

''' <summary>
''' One instance holds the connection strings, the log and batch folders and the validator objects,
''' all set in the constructor and shared by every later call. Validator state such as the PValida
''' flags therefore carries from one zip, and one Insert call, to the next; this class only ever
''' sets those flags to 0, never back to 1.
''' </summary>
Public Class Inserta
    ''' <summary>
    ''' csOracle alone reaches the validators and Liquidaciones. All three connection strings,
    ''' together with pathLog and s_ruta_lotes, are handed unchanged to every InsertarDatos this
    ''' class creates.
    ''' </summary>
    Private csOracle As String
    Private csOracle_2 As String
    Private csOracleVTime As String
    ''' <summary>
    ''' Folder for log files. Each method appends to its own text file there, and Insert keeps
    ''' ValidadorTEDEF.txt open for its whole run.
    ''' </summary>
    Private pathLog As String
    ''' <summary>
    ''' Root of the batches. Insert works in its subfolders Comprimidos (input zips), Descomprimidos
    ''' (extracted text files), Errores (error reports) and Por_Procesar (copies of zips that
    ''' failed).
    ''' </summary>
    Private s_ruta_lotes As String
    ''' <summary>
    ''' Each validator is built once with csOracle and pathLog. Insert calls its List method to
    ''' parse one text file, then reads its ListaErrores table and its PValida flag.
    ''' </summary>
    Private ObjFac As ValidarFactura
    Private ObjDetFac As ValidarDetalleFactura
    Private ObjProc As ProcedimientosServicios
    Private ObjProd As ProductosFarmacia
    Private ObjOdo As ServicioOdontologico
    Private ObjDiag As Diagnosticos
    Private objDralaRia As ValidaDRALARIA
    ''' <summary>
    ''' Parsed rows of the current zip. Insert replaces each table with the result of the matching
    ''' List call and passes it to the insert helpers, which filter it by invoice id.
    ''' </summary>
    Private TFac As New DataTable
    Private TDet As New DataTable
    Private TProc As New DataTable
    Private TProd As New DataTable
    Private TOdo As New DataTable
    Private TDiag As New DataTable
    ''' <summary>
    ''' Status text for the caller. Insert clears it at the start, sets a message when comprobantes
    ''' fail validation, and clears it again before returning True. InsertarDetalleFactura declares
    ''' a local of the same name, so its assignments never reach this field.
    ''' </summary>
    Public s_mensaje As String = ""
    ''' <summary>
    ''' Holds the accumulated business-error text from the last InsertarDetalleFactura row that
    ''' produced one. This class sets it but never clears it.
    ''' </summary>
    Public s_VariableMensaje As String = ""

    ''' <summary>
    ''' Stores its arguments and builds the validators from csOracle and pathLog. The InsertarDatos
    ''' objects that carry the transactions are created later, once per Insert call.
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

    '' **********************************************************************************************
    ''
    '' INSERT
    ''
    '' **********************************************************************************************
    Public Function InsertarDetalleFactura( _
                    ByVal TDet As DataTable, _
                    ByVal idFactura As String, _
                    ByVal oInsertarDatos As InsertarDatos, _
                    ByVal lote As String, _
                    ByVal s_clinica As String, _
                    ByVal csInformix As String, _
                    ByVal sRamoUsuario As String, _
                    ByVal sSeccionUsuario As String, _
                    ByRef sMensajesDeError As String _
                ) As String
        ' Starts as "1|", so an invoice with no detail rows returns that value. Each processed row
        ' overwrites it with its own section code, so the caller receives the last row's section.
        Dim s_mensaje As String = "1|"
        ' Cleared on entry, then filled with one message per row whose ramo check fails, each
        ' ending in "|". Insert splits on "|" to log one message per line, plus an empty last
        ' piece.
        sMensajesDeError = ""
        Try
            Dim sCodigoRamo, sCodigoSeccion As String
            Dim nro_registros As Integer = 0
            Dim Tdetalle As New DataTable
            Dim Rdetalle As DataRow = Nothing

            Dim s_retorno As String
            Dim sCorrelativoDeAtencion As String
            Dim sNumeroFactura As String

            Dim i_startValue As Integer
            Dim i_endValue As Integer

            ' Works only on the rows SelectDataTable returns from TDet for idFactura. Every column
            ' named below must exist in that result, since a missing name makes the row indexer
            ' throw.
            Tdetalle = oInsertarDatos.SelectDataTable(TDet, idFactura)

            For Each Rdetalle In Tdetalle.Rows()
                ' Definimos a que Ramo y/o seccion pertence el archivo de autorizacion:
                If Trim(Rdetalle("C_COD_DOC_AUTORI_PRESTA")) = "99" And Trim(Rdetalle("C_NRO_DOC_AUTORI_PRESTA")) = "" Then
                    sCodigoRamo = sRamoUsuario
                    sCodigoSeccion = sSeccionUsuario
                    sNumeroFactura = ""
                    sCorrelativoDeAtencion = ""
                Else
                    'se invoca al stored procedure: sp_tedef_stro
                    s_retorno = oInsertarDatos.sp_tedef_stro(Trim(Rdetalle("C_NRO_DOC_AUTORI_PRESTA")), csInformix)
                    ' A reply starting with "1|" counts as a failed lookup. All four values become
                    ' "-1", no message is added, and the row is still inserted with those values.
                    If Left(s_retorno, 2) = "1|" Then
                        sCodigoRamo = "-1"
                        sCodigoSeccion = "-1"
                        sNumeroFactura = "-1"
                        sCorrelativoDeAtencion = "-1"
                    Else
                        ' Drops the two-character status prefix. What remains is either the
                        ' not-found marker or a second two-character prefix followed by
                        ' ramo[numero]correlativo.
                        s_retorno = Mid(s_retorno, 3)
                        ' The literal "0|_[_]_" left after the first prefix means sp_tedef_stro
                        ' found nothing. The same authorization number is then looked up through
                        ' sp_getDatosVTIME, whose reply follows the same prefix rules.
                        If Trim(s_retorno) = "0|_[_]_" Then
                            ' si no devolvio Nro de Poliza... se invoca a VTIME:
                            s_retorno = oInsertarDatos.sp_getDatosVTIME(Trim(Rdetalle("C_NRO_DOC_AUTORI_PRESTA")))
                            ' Same failure rule as for sp_tedef_stro: a "1|" reply puts "-1" in
                            ' all four values without any message.
                            If Left(s_retorno, 2) = "1|" Then
                                sCodigoRamo = "-1"
                                sCodigoSeccion = "-1"
                                sNumeroFactura = "-1"
                                sCorrelativoDeAtencion = "-1"
                            Else
                                s_retorno = Mid(s_retorno, 3)
                                If Trim(s_retorno) = "0|_[_]_" Then
                                    '' NO SE ENCONTRARON AUTORIZACIONES PARA ESTE NUMERO DE RECLAMO INFORMADO IMAGEN DEL ASEGURADO EN VTIME PARA LA AUTORIZACION INDICADA
                                    sCodigoRamo = ""
                                    ' Neither lookup found the authorization, so ramo, seccion,
                                    ' factura number and correlativo are all sent empty to the
                                    ' insert.
                                    sCodigoSeccion = ""
                                    sNumeroFactura = ""
                                    sCorrelativoDeAtencion = ""
                                    ' Because sCodigoRamo was just set to "", this test is true
                                    ' whenever sRamoUsuario is not empty. A not-found
                                    ' authorization is then reported as a business error for any
                                    ' user who gave a ramo.
                                    If sCodigoRamo.Trim.ToUpper <> sRamoUsuario Then
                                        sMensajesDeError = sMensajesDeError & "El codigo de autorizacion <" & Trim(Rdetalle("C_NRO_DOC_AUTORI_PRESTA")) & "> para el comprobante <" & Trim(Rdetalle("C_NRO_DOC_PAGO")) & "> no devuelve Ramo y no se puede validar con el que Usted indica.|"
                                        s_VariableMensaje = sMensajesDeError
                                        ' Clearing the TEDEF flag does not stop this loop, so this
                                        ' row and any later rows are still inserted. Insert checks
                                        ' the flag after this method returns, leaves its invoice
                                        ' loop and later rolls back the active TEDEF transaction.
                                        oInsertarDatos.bProcesTEDEFOK = False    ''***** ERROR DE NEGOCIO 
                                    End If
                                Else
                                    ' Si se encontro una Poliza en VTIME:
                                    s_retorno = Mid(s_retorno, 3)
                                    ' Splits ramo[numero]correlativo by the bracket positions. For
                                    ' "61[123]4", "[" is at 3 and "]" at 7, so ramo is Mid(1, 2) =
                                    ' "61", numero is Mid(4, 7-3-1 = 3) = "123" and correlativo is
                                    ' Mid(8) = "4". A reply with no "[" makes the length -1, and
                                    ' Mid throws.
                                    i_startValue = InStr(s_retorno, "[")
                                    sCodigoRamo = Mid(s_retorno, 1, i_startValue - 1)
                                    i_endValue = InStr(s_retorno, "]")
                                    sNumeroFactura = Mid(s_retorno, i_startValue + 1, i_endValue - i_startValue - 1)
                                    sCorrelativoDeAtencion = Mid(s_retorno, i_endValue + 1)
                                    'se invoca al stored procedure: sp_Ramo_Seccion
                                    sCodigoSeccion = oInsertarDatos.sp_Ramo_Seccion(sCodigoRamo)
                                    ' sp_Ramo_Seccion follows the same reply convention. "1|"
                                    ' marks failure and gives seccion "-1"; anything else loses
                                    ' its first two characters to leave the section code.
                                    If Left(sCodigoSeccion, 2) = "1|" Then
                                        sCodigoSeccion = "-1"
                                    Else
                                        sCodigoSeccion = Mid(sCodigoSeccion, 3)
                                    End If

                                    ' Only the looked-up ramo is trimmed and upper-cased;
                                    ' sRamoUsuario is compared exactly as given. The (*) marker in
                                    ' this message sets the VTIME path apart from the (**) path
                                    ' below.
                                    If sCodigoRamo.Trim.ToUpper <> sRamoUsuario Then
                                        sMensajesDeError = sMensajesDeError & "El codigo de autorizacion <" & Trim(Rdetalle("C_NRO_DOC_AUTORI_PRESTA")) & "> para el comprobante <" & Trim(Rdetalle("C_NRO_DOC_PAGO")) & "> devuelve el Ramo <" & sCodigoRamo & "> el cual es diferente al que Usted indica (*).|"
                                        s_VariableMensaje = sMensajesDeError
                                        oInsertarDatos.bProcesTEDEFOK = False    ''***** ERROR DE NEGOCIO
                                    End If
                                End If
                            End If
                        Else
                            '  Se encontro una Poliza: 
                            s_retorno = Mid(s_retorno, 3)
                            ' Same ramo[numero]correlativo parsing as in the VTIME branch, here
                            ' applied to the sp_tedef_stro reply after its second prefix is
                            ' removed.
                            i_startValue = InStr(s_retorno, "[")
                            sCodigoRamo = Mid(s_retorno, 1, i_startValue - 1)
                            i_endValue = InStr(s_retorno, "]")
                            sNumeroFactura = Mid(s_retorno, i_startValue + 1, i_endValue - i_startValue - 1)
                            sCorrelativoDeAtencion = Mid(s_retorno, i_endValue + 1)
                            'se invoca al stored procedure: sp_Ramo_Seccion
                            sCodigoSeccion = oInsertarDatos.sp_Ramo_Seccion(sCodigoRamo)
                            If Left(sCodigoSeccion, 2) = "1|" Then
                                sCodigoSeccion = "-1"
                            Else
                                sCodigoSeccion = Mid(sCodigoSeccion, 3)
                            End If

                            ' A mismatch on this path is reported with (**), so the log shows the
                            ' ramo came straight from sp_tedef_stro. The flag change has the same
                            ' effect as in the other branches.
                            If sCodigoRamo.Trim.ToUpper <> sRamoUsuario Then
                                sMensajesDeError = sMensajesDeError & "El codigo de autorizacion <" & Trim(Rdetalle("C_NRO_DOC_AUTORI_PRESTA")) & "> para el comprobante <" & Trim(Rdetalle("C_NRO_DOC_PAGO")) & "> devuelve el Ramo <" & sCodigoRamo & "> el cual es diferente al que Usted indica (**).|"
                                s_VariableMensaje = sMensajesDeError
                                oInsertarDatos.bProcesTEDEFOK = False    ''***** ERROR DE NEGOCIO
                            End If
                        End If
                    End If
                End If
                ' The insert below converts the file's text. Blank integer fields become 0 and
                ' blank amounts 0.00; other values go through Integer.Parse or Double.Parse, which
                ' throw on non-numeric text. Eight-character yyyyMMdd dates are rearranged into
                ' dd/MM/yyyy from characters 7-8, 5-6 and 1-4, and blank dates stay empty. The
                ' three looked-up values are trimmed and passed last.
                s_mensaje = sCodigoSeccion

                'INSERT
                oInsertarDatos.InsertaDetalleFActura( _
                                        Rdetalle("C_NRO_RUC_PRESTA_SERVI"), _
                                        Rdetalle("C_NRO_SEDE_PRESTA_SERVI"), _
                                        Rdetalle("C_NRO_TIP_DOCPAGO"), _
                                        Rdetalle("C_NRO_DOC_PAGO"), _
                                        Integer.Parse(CStr(IIf(Trim(Rdetalle("I_NRO_CORRELA_PRESTA")) = "", "0", Rdetalle("I_NRO_CORRELA_PRESTA")))), _
                                        Rdetalle("C_COD_ENTI_VINCU"), _
                                        Rdetalle("C_COD_SEGURO_PACI"), _
                                        Rdetalle("C_NRO_TIP_AFILIA"), _
                                        Rdetalle("C_NRO_HISTO_CLINI"), _
                                        Rdetalle("C_COD_DOC_AUTORI_PRESTA"), _
                                        Rdetalle("C_NRO_DOC_AUTORI_PRESTA"), _
                                        Rdetalle("C_COD_DOC_AUTORIPRESTA_SEGUN"), _
                                        Rdetalle("C_NRO_DOC_AUTORIPRESTA_SEGUN"), _
                                        Rdetalle("C_NRO_AUTOGENERA_AUTORI"), _
                                        Rdetalle("C_CODTIP_SERV_PRESTA"), _
                                        Rdetalle("C_CODTIP_ORI_SERV_PRESTA"), _
                                        Rdetalle("C_NRO_CLASI_PRESTA"), _
                                        Rdetalle("C_CODTIP_COBERTURA"), _
                                        Rdetalle("C_COD_COBERTURA"), _
                                        CStr(IIf(Trim(Rdetalle("C_FEC_INI_PRESTA")) = "", "", Mid(CStr(Rdetalle("C_FEC_INI_PRESTA")), 7, 2) & "/" & Mid(CStr(Rdetalle("C_FEC_INI_PRESTA")), 5, 2) & "/" & Mid(CStr(Rdetalle("C_FEC_INI_PRESTA")), 1, 4))), _
                                        Rdetalle("C_HORA_INI_PRESTA"), _
                                        Rdetalle("C_COD_RESP_PRESTA"), _
                                        Rdetalle("C_NRO_RESP_PRESTA"), _
                                        Rdetalle("C_COD_ESPECIALIDAD"), _
                                        Rdetalle("C_NRO_RUC_ENTI_REFE"), _
                                        CStr(IIf(Trim(Rdetalle("C_FEC_TRANSFERENCIA")) = "", "", Mid(CStr(Rdetalle("C_FEC_TRANSFERENCIA")), 7, 2) & "/" & Mid(CStr(Rdetalle("C_FEC_TRANSFERENCIA")), 5, 2) & "/" & Mid(CStr(Rdetalle("C_FEC_TRANSFERENCIA")), 1, 4))), _
                                        Rdetalle("C_CODTIP_HOSPI"), _
                                        CStr(IIf(Trim(Rdetalle("C_FEC_ING_HOSPI")) = "", "", Mid(CStr(Rdetalle("C_FEC_ING_HOSPI")), 7, 2) & "/" & Mid(CStr(Rdetalle("C_FEC_ING_HOSPI")), 5, 2) & "/" & Mid(CStr(Rdetalle("C_FEC_ING_HOSPI")), 1, 4))), _
                                        CStr(IIf(Trim(Rdetalle("C_FEC_EGRE_HOSPI")) = "", "", Mid(CStr(Rdetalle("C_FEC_EGRE_HOSPI")), 7, 2) & "/" & Mid(CStr(Rdetalle("C_FEC_EGRE_HOSPI")), 5, 2) & "/" & Mid(CStr(Rdetalle("C_FEC_EGRE_HOSPI")), 1, 4))), _
                                        Rdetalle("C_CODTIP_EGRE_HOSPI"), _
                                        Integer.Parse(CStr(IIf(Trim(Rdetalle("I_NRO_DIAS_ESTANCIA")) = "", "0", Rdetalle("I_NRO_DIAS_ESTANCIA")))), _
                                        Double.Parse(CStr(IIf(Trim(Rdetalle("F_PAGO_FIJO")) = "", "0.00", Rdetalle("F_PAGO_FIJO")))), _
                                        Double.Parse(CStr(IIf(Trim(Rdetalle("F_PAGO_VARIABLE")) = "", "0.00", Rdetalle("F_PAGO_VARIABLE")))), _
                                        Double.Parse(CStr(IIf(Trim(Rdetalle("F_MONTOS_CUBIERTOS")) = "", "0.00", Rdetalle("F_MONTOS_CUBIERTOS")))), _
                                        Rdetalle("C_NRO_RUC_PROVE"), _
                                        Rdetalle("C_NRO_SEDE_PROVE"), _
                                        Rdetalle("C_COD_PRESTA_ORIGEN"), _
                                        Rdetalle("C_NRO_RUC_ORIGEN_PRESTA"), _
                                        Rdetalle("C_COD_SEDE_ORIGEN_PRESTA"), _
                                        Double.Parse(CStr(IIf(Trim(Rdetalle("F_MONTO_PRE_PACTADO")) = "", "0.00", Rdetalle("F_MONTO_PRE_PACTADO")))), _
                                        Rdetalle("C_APATERNO_PACI"), _
                                        Rdetalle("C_AMATERNO_PACI"), _
                                        Rdetalle("C_NOMBRES_PACI"), _
                                        Rdetalle("C_NRO_ESTA_PACI"), _
                                        CStr(IIf(Trim(Rdetalle("C_FEC_NACI_PACI")) = "", "", Mid(CStr(Rdetalle("C_FEC_NACI_PACI")), 7, 2) & "/" & Mid(CStr(Rdetalle("C_FEC_NACI_PACI")), 5, 2) & "/" & Mid(CStr(Rdetalle("C_FEC_NACI_PACI")), 1, 4))), _
                                        Rdetalle("C_NRO_SEXO"), _
                                        Rdetalle("C_COD_FILIACION"), _
                                        Rdetalle("C_NRO_RECEPCION"), _
                                        Trim(sCodigoSeccion), _
                                        Trim(sNumeroFactura), _
                                        Trim(sCorrelativoDeAtencion))

                nro_registros = nro_registros + 1
            Next
            ' The result is the last row's section code: "-1" after a failed lookup, empty when
            ' nothing was found, the user's section for code-99 rows, or "1|" when there were no
            ' rows. Insert passes it to execSP_POS5I900 and InsertaINTRFAZ_COA_TEDEF.
            Return s_mensaje

        Catch exOraModif As OracleClient.OracleException
            ' Oracle errors and all other errors go to the same log file, tagged Error(1) or
            ' Error(2), and are then rethrown. Insert's own Catch therefore still sees them and
            ' rolls back.
            Dim StWriter As New StreamWriter(pathLog & "\InsertarDetalleFactura.txt", True)
            StWriter.WriteLine("InsertarDetalleFactura - Error(1): " & exOraModif.Message)
            StWriter.Close()
            StWriter = Nothing
            Throw exOraModif
        Catch ex As Exception
            Dim StWriter As New StreamWriter(pathLog & "\InsertarDetalleFactura.txt", True)
            StWriter.WriteLine("InsertarDetalleFactura - Error(2): " & ex.Message)
            StWriter.Close()
            StWriter = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Inserts the pharmacy product rows of one invoice, taken from TProd through SelectDataTable,
    ''' with one InsertaDetalleProductos call per row and no status check between rows. Any
    ''' exception is logged to InsertaProductos.txt and rethrown to Insert.
    ''' </summary>
    Public Sub InsertaProductos(ByVal TProd As DataTable, ByVal idfactura As String, ByVal oInsertarDatos As InsertarDatos)
        Try
            Dim nro_registros As Integer = 0
            Dim Tprod_farm As New DataTable
            Dim Rprod_farm As DataRow
            Tprod_farm = oInsertarDatos.SelectDataTable(TProd, idfactura)
            For Each Rprod_farm In Tprod_farm.Rows()
                ' The quantity is parsed as Double and then converted by CInt, which rounds halves
                ' to even: "2.5" becomes 2 and "3.5" becomes 4. Blank correlativos become 0 and
                ' blank amounts 0.00.
                oInsertarDatos.InsertaDetalleProductos(Rprod_farm("c_nro_ruc_presta_servi"), Rprod_farm("c_nro_sede_presta_servi"), Rprod_farm("c_nro_tip_docpago"), Rprod_farm("c_nro_doc_pago"), Integer.Parse(CStr(IIf(Trim(Rprod_farm("c_nro_correla_presta")) = "", "0", Rprod_farm("c_nro_correla_presta")))), _
                                                            Integer.Parse(CStr(IIf(Trim(Rprod_farm("c_cod_correla_produc")) = "", "0", Rprod_farm("c_cod_correla_produc")))), _
                                                            Rprod_farm("c_cod_tipo_prod"), _
                                                            Rprod_farm("c_cod_producto"), _
                                                            CInt(Double.Parse(CStr(IIf(Trim(Rprod_farm("i_cant_prod")) = "", "0.00", Rprod_farm("i_cant_prod"))))), _
                                                            Double.Parse(CStr(IIf(Trim(Rprod_farm("f_monto_unit")) = "", "0.00", Rprod_farm("f_monto_unit")))), _
                                                            Double.Parse(CStr(IIf(Trim(Rprod_farm("f_cod_pago_prod")) = "", "0.00", Rprod_farm("f_cod_pago_prod")))), _
                                                            Double.Parse(CStr(IIf(Trim(Rprod_farm("f_monto_cubre_prod_farma")) = "", "0.00", Rprod_farm("f_monto_cubre_prod_farma")))), _
                                                            Double.Parse(CStr(IIf(Trim(Rprod_farm("f_monto_nocubre_prod_farma")) = "", "0.00", Rprod_farm("f_monto_nocubre_prod_farma")))), _
                                                            Rprod_farm("c_cod_diagnostico"), _
                                                            Rprod_farm("c_nro_ruc_farma"), _
                                                            Rprod_farm("c_prod_exclu_igv"), _
                                                            Rprod_farm("c_nro_recep_eps"))

                nro_registros = nro_registros + 1
            Next
        Catch ex As Exception
            Dim StWriter As New StreamWriter(pathLog & "\InsertaProductos.txt", True)
            StWriter.WriteLine("InsertaProductos - Error: " & ex.Message)
            StWriter.Close()
            StWriter = Nothing
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for diagnoses. The rows for idFactura from TDiag go one by one to
    ''' InsertaDetalleDiagnostico, with a blank attention correlativo sent as 0. Failures are logged
    ''' to InsertaDiagnosticos.txt and rethrown.
    ''' </summary>
    Public Sub InsertaDiagnosticos(ByVal TDiag As DataTable, ByVal idFactura As String, ByVal oInsertarDatos As InsertarDatos)
        Try
            Dim nro_registros As Integer = 0
            Dim tdiag_factu As New DataTable
            Dim Rdiag_factu As DataRow
            tdiag_factu = oInsertarDatos.SelectDataTable(TDiag, idFactura)
            For Each Rdiag_factu In tdiag_factu.Rows()
                oInsertarDatos.InsertaDetalleDiagnostico(Rdiag_factu("c_nro_ruc_presta_servi"), Rdiag_factu("c_nro_sede_presta_servi"), Rdiag_factu("c_nro_tip_docpago"), Rdiag_factu("c_nro_doc_pago"), Integer.Parse(CStr(IIf(Trim(Rdiag_factu("c_cod_corre_atencion")) = "", "0", Rdiag_factu("c_cod_corre_atencion")))), Rdiag_factu("c_cod_enfermdad"), Rdiag_factu("c_cod_tipo_diagnostico"), Rdiag_factu("c_nro_clasi_diagno"), Rdiag_factu("c_nro_recep_eps"))

                nro_registros = nro_registros + 1
            Next
        Catch ex As Exception
            Dim StWriter As New StreamWriter(pathLog & "\InsertaDiagnosticos.txt", True)
            StWriter.WriteLine("InsertaDiagnosticos - Error: " & ex.Message)
            StWriter.Close()
            StWriter = Nothing
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for procedures and services from TProc. The completion date is rearranged from
    ''' yyyyMMdd to dd/MM/yyyy, the repetition count is parsed as Double then rounded by CInt, and
    ''' each blank amount is sent as 0.00.
    ''' </summary>
    Public Sub InsertaProcedimientosServicios(ByVal TProc As DataTable, ByVal idfactura As String, ByVal oInsertarDatos As InsertarDatos)
        Try
            Dim nro_registros As Integer = 0
            Dim Tproc_Serv As New DataTable
            Dim Rproc_Serv As DataRow
            Tproc_Serv = oInsertarDatos.SelectDataTable(TProc, idfactura)
            For Each Rproc_Serv In Tproc_Serv.Rows()
                oInsertarDatos.InsertaServiciosProcedimientos(Rproc_Serv("c_nro_ruc_presta_servi"), Rproc_Serv("c_nro_sede_presta_servi"), Rproc_Serv("c_nro_tip_docpago"), Rproc_Serv("c_nro_doc_pago"), Integer.Parse(CStr(IIf(Trim(Rproc_Serv("c_nro_correla_presta")) = "", "0", Rproc_Serv("c_nro_correla_presta")))), Integer.Parse(CStr(IIf(Trim(Rproc_Serv("c_nro_correla_serviproc")) = "", "0", Rproc_Serv("c_nro_correla_serviproc")))), Rproc_Serv("c_nro_clasi_gastos"), Rproc_Serv("c_cod_clasi_gastos"), Rproc_Serv("c_cod_resp_presta"), Rproc_Serv("c_nro_resp_presta"), _
                                                                   CStr(IIf(Trim(Rproc_Serv("c_fec_proce_comple")) = "", "", Mid(CStr(Rproc_Serv("c_fec_proce_comple")), 7, 2) & "/" & Mid(CStr(Rproc_Serv("c_fec_proce_comple")), 5, 2) & "/" & Mid(CStr(Rproc_Serv("c_fec_proce_comple")), 1, 4))), Rproc_Serv("c_cod_doc_autori_presta"), Rproc_Serv("c_nro_autoriza"), CInt(Double.Parse(CStr(IIf(Trim(Rproc_Serv("i_nro_veces_servpresta")) = "", "0.00", Rproc_Serv("i_nro_veces_servpresta"))))), Double.Parse(CStr(IIf(Trim(Rproc_Serv("f_monto_unitario")) = "", "0.00", Rproc_Serv("f_monto_unitario")))), Double.Parse(CStr(IIf(Trim(Rproc_Serv("f_pago_serv_comple")) = "", "0.00", Rproc_Serv("f_pago_serv_comple")))), Double.Parse(CStr(IIf(Trim(Rproc_Serv("f_monto_cubre_servproc_comple")) = "", "0.00", Rproc_Serv("f_monto_cubre_servproc_comple")))), Double.Parse(CStr(IIf(Trim(Rproc_Serv("f_monto_nocubre_serv_comple")) = "", "0.00", Rproc_Serv("f_monto_nocubre_serv_comple")))), Rproc_Serv("c_cod_cata_esta_proce"), Rproc_Serv("c_cod_diagnostico"), Rproc_Serv("c_cod_doc_sustenta_comple"), Rproc_Serv("c_nro_doc_sustenta_comple"), Rproc_Serv("c_nro_ruc_presta_serv_comple"), Double.Parse(CStr(IIf(Trim(Rproc_Serv("f_nro_cancela1")) = "", "0.00", Rproc_Serv("f_nro_cancela1")))), Double.Parse(CStr(IIf(Trim(Rproc_Serv("f_nro_cancela2")) = "", "0.00", Rproc_Serv("f_nro_cancela2")))), Rproc_Serv("c_nro_rubro_servi"), Rproc_Serv("c_cod_cacenla3"), Rproc_Serv("c_nro_recep_eps"))

                nro_registros = nro_registros + 1
            Next
        Catch ex As Exception
            Dim StWriter As New StreamWriter(pathLog & "\InsertaProcedimientosServicios.txt", True)
            StWriter.WriteLine("InsertaProcedimientosServicios - Error: " & ex.Message)
            StWriter.Close()
            StWriter = Nothing
            Throw ex
        End Try
    End Sub

    Public Sub IngresaServiciosOdontologicos(ByVal TOdo As DataTable, ByVal idFactura As String, ByVal oInsertarDatos As InsertarDatos)
        Try
            Dim nro_registros As Integer = 0
            Dim t_serv_odon As New DataTable
            Dim r_serv_odon As DataRow
            t_serv_odon = oInsertarDatos.SelectDataTable(TOdo, idFactura)
            For Each r_serv_odon In t_serv_odon.Rows()
                oInsertarDatos.InsertaServiciosOdontologico(r_serv_odon("c_nro_ruc_presta_servi"), r_serv_odon("c_nro_sede_presta_servi"), r_serv_odon("c_nro_tip_docpago"), r_serv_odon("c_nro_doc_pago"), Integer.Parse(CStr(IIf(Trim(r_serv_odon("c_nro_correla_aten")) = "", "0", r_serv_odon("c_nro_correla_aten")))), r_serv_odon("c_nro_correla_serproc_aten"), r_serv_odon("c_cod_pieza_dent"), r_serv_odon("c_cod_super_denta"), r_serv_odon("c_nro_recep_eps"))

                nro_registros = nro_registros + 1
            Next
        Catch ex As Exception
            Dim StWriter As New StreamWriter(pathLog & "\IngresaServiciosOdontologicos.txt", True)
            StWriter.WriteLine("IngresaServiciosOdontologicos - Error: " & ex.Message)
            StWriter.Close()
            StWriter = Nothing
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Processes every zip in Comprimidos that matches s_lote_zip and returns False when the final
    ''' state is error 2. s_clinica, csInformix and the user's ramo and seccion are passed to
    ''' InsertarDetalleFactura, where the ramo is the reference for the check.
    ''' bByPasearValidacionArchivo skips the test of whether a zip was already processed.
    ''' </summary>
    Public Function Insert( _
                     ByVal s_clinica As String, _
                     ByVal s_lote_zip As String, _
                     ByVal csInformix As String, _
                     ByVal bByPasearValidacionArchivo As Boolean, _
                     ByVal sRamoUsuario As String, _
                     ByVal sSeccionUsuario As String _
                   ) As Boolean

        ' Read from the clinica table for the current zip. It is declared once for the whole
        ' method, so a zip whose clinic has no row keeps the previous zip's value, or 0 for the
        ' first zip.
        Dim nk_proveedor_lp As Int64   '' codigo del proveedor LP
        ' Outcome code: 2 means error and 1 success. It is recorded with each zip name, and only a
        ' final value of 2 makes Insert return False, so the initial 0 also counts as success.
        Dim idErrorGlobal As System.Int16
        '___________________________________________________________________________________

        Dim TErrores As DataTable
        Dim vSucursal As String = ""
        Dim file As FileInfo

        Dim sPoliza As String
        Dim sFactur As String
        Dim sAutori As String
        Dim sReclam As String

        Dim oInsertarDatos As InsertarDatos = Nothing
        ' Set True for each zip. Any failed step during the invoice inserts clears it, and the
        ' outer loop then stops before the next zip.
        Dim CanExecSP_IngresoFacturas As Boolean

        ' Per-zip results of the file checks. bValida is True when a file with the prefix exists
        ' anywhere under the check folder; bNombre is True when the exactly named file exists.
        ' Both sets are reset for each zip.
        Dim bValidaDFAC As Boolean
        Dim bValidaDATE As Boolean
        Dim bValidaDFAR As Boolean
        Dim bValidaDDIA As Boolean
        Dim bValidaDSER As Boolean
        Dim bValidaDDEN As Boolean

        Dim bNombreDFAC As Boolean
        Dim bNombreDATE As Boolean
        Dim bNombreDFAR As Boolean
        Dim bNombreDDIA As Boolean
        Dim bNombreDSER As Boolean
        Dim bNombreDDEN As Boolean

        Dim sNombreArchDesCom As String

        Dim dRows As DataRow
        Dim s_ruta_archivos_por_procesar As String

        Dim obj_liq As Liquidaciones = Nothing

        Dim oTProcFac As New DataTable

        Dim err_global As AdminErrores
        Dim ss_mensaje As String
        Dim sRespuestaPOS As String

        Dim arreglosError() As String
        Dim sOutPath As String

        Dim s_cod_clinica As String
        Dim i_ind As Integer

        ''--------------------------------------------------------------------------------------------------
        Dim sSoloNombreArchivoZip As String
        Dim sMensajesDeError As String
        Dim path_dir_Informix As String
        Dim files As FileInfo()
        Dim dirInfoZip As IO.DirectoryInfo

        ' Result of ValidaExisteArchivos for the zip name. Only 0 lets the zip be processed, and
        ' forcing 0 is how the bypass option skips that test.
        Dim nroSigRegistro As Integer

        Dim conteoErrores As Integer

        ' Starts with no Liquidaciones or InsertarDatos object, so the checks just inside the Try
        ' always create fresh ones for this call.
        obj_liq = Nothing
        oInsertarDatos = Nothing
        oTProcFac = Nothing
        conteoErrores = 0
        sMensajesDeError = ""

        ' Leer directorio que contiene los lotes de ZIP;
        Dim StWriter_Log_Lotes As StreamWriter
        ' The log is opened before the Try so both exits can write to it, inside pathLog whether
        ' or not it ends with a separator.
        StWriter_Log_Lotes = New StreamWriter(Path.Combine(pathLog, "ValidadorTEDEF.txt"), True)
        ' Each run begins its log section with a dd/MM/yyyy HH:mm:ss timestamp.
        StWriter_Log_Lotes.WriteLine(Me.get_fecha_hora_actual_Str)
        Try
            If obj_liq Is Nothing Then
                obj_liq = New Liquidaciones(csOracle, pathLog)
            End If

            If oInsertarDatos Is Nothing Then
                ' This one object carries both transactions and their flags for every zip of the
                ' call. Error rows and file registration go through separate instances created
                ' later.
                oInsertarDatos = New InsertarDatos(csOracle, csOracle_2, csOracleVTime, pathLog, s_ruta_lotes)
            End If

            s_mensaje = ""
            sSoloNombreArchivoZip = ""

            '(0)
            ''se inicia el diretorio de los archivos
            s_ruta_archivos_por_procesar = s_ruta_lotes

            'Llenar ruta de archivos zip (de ser subdirectorios copiar todo el path), concadenar /Comprimidos
            path_dir_Informix = s_ruta_archivos_por_procesar & "\Comprimidos"
            ' The Comprimidos folder must exist, since GetFiles on a missing directory throws; the
            ' Catch then only logs, because no zip name is set yet.
            dirInfoZip = New IO.DirectoryInfo(path_dir_Informix)

            '(2)
            ''seguimos con el proceso
            files = dirInfoZip.GetFiles(s_lote_zip)

            ' Elegimos el archivo .zip 
            For Each sNomArchZip As FileInfo In files
                '(2)
                CanExecSP_IngresoFacturas = True

                ' Obtenemos el nombre del archivo zip
                sSoloNombreArchivoZip = sNomArchZip.Name

                ' En el caso de que se esté leyendo desde un subdirectorio
                If bByPasearValidacionArchivo Then
                    ' Bypass: the zip is treated as never processed before.
                    nroSigRegistro = 0
                Else
                    '(3)
                    nroSigRegistro = oInsertarDatos.ValidaExisteArchivos(sNomArchZip.Name, 0)
                End If

                ' A nonzero result skips the whole zip without writing a log line. The loop then
                ' still tests CanExecSP_IngresoFacturas, which was just set to True.
                If nroSigRegistro = 0 Then
                    '(3)
                    If oInsertarDatos.bIniTrTEDEF = False Then
                        ' Each transaction is begun only when its bIniTr flag shows it is not
                        ' active, so one left active by an earlier zip of this loop is reused.
                        oInsertarDatos.iniTrTEDEF()
                    End If

                    ' A false flag right after starting is only logged and processing of the zip
                    ' continues. At the commit step the same flag forces a rollback and error
                    ' state 2.
                    If oInsertarDatos.bProcesTEDEFOK = False Then
                        StWriter_Log_Lotes.WriteLine("Surgieron problemas al iniciar el proceso de carga (TEDEF), del lote: " & sSoloNombreArchivoZip)
                    End If
                    If oInsertarDatos.bIniTrINSUNIX = False Then
                        oInsertarDatos.iniTrINSUNIX()
                    End If

                    If oInsertarDatos.bProcesINSUNIXOK = False Then
                        StWriter_Log_Lotes.WriteLine("Surgieron problemas al iniciar el proceso de carga (INSUNIX), del lote: " & sSoloNombreArchivoZip)
                    End If
                    ''''''-------------------------------------------------------------------------------------------------------------------------
                    '(4)
                    idErrorGlobal = 2
                    StWriter_Log_Lotes.WriteLine("Archivo Base: " & sNomArchZip.Name)
                    Dim tErrorFactura As New DataTable
                    Dim tErrorDetalle As New DataTable
                    ' A fresh AdminErrores per zip collects the structural errors that setErrores
                    ' writes out.
                    err_global = New AdminErrores
                    ''RECUPERACION DEL CODIGO DEL PROVEEDOR LP Y CALCULA EL NUMERO DE SUCURSAL
                    s_cod_clinica = Mid(sNomArchZip.Name, 1, 3)
                    sPoliza = Mid(sNomArchZip.Name, 5, 11)
                    sReclam = Mid(sNomArchZip.Name, 17, 5)
                    sAutori = Mid(sNomArchZip.Name, 23, 7)
                    sFactur = Mid(sNomArchZip.Name, 31, 8)
                    ' Mid returns fewer characters for a short name. In that case sAutori is
                    ' replaced by what LlenaCeros returns for its length and 7.
                    If Len(sAutori) < 7 Then
                        sAutori = oInsertarDatos.LlenaCeros(sAutori.Length, 7)
                    End If

                    ' sPoliza is matched against the ruc column with its quotes doubled. sReclam
                    ' is parsed as Long before going into the query, so "00012" becomes 12, and
                    ' non-numeric text throws a FormatException into the Catch.
                    oTProcFac = obj_liq.ListaDatos("select cod_proveedor_lp, vSucursal from clinica where ruc = '" + sPoliza.Replace("'", "''") + "' and idclinica = " + Long.Parse(sReclam).ToString)
                    If oTProcFac.Rows.Count > 0 Then
                        nk_proveedor_lp = Long.Parse(oTProcFac.Rows(0).Item("cod_proveedor_lp").ToString)
                        vSucursal = oTProcFac.Rows(0).Item("vSucursal").ToString.Trim
                    Else
                        ' Only logged. The zip is still processed with vSucursal and
                        ' nk_proveedor_lp left over from an earlier zip, or empty and 0 for the
                        ' first one.
                        StWriter_Log_Lotes.WriteLine(" LA CLINICA NO CUENTA CON <Código Proveedor LP y/o número de Sucursal>, NECESARIOS PARA LA CARGA DEL LOTE")

                    End If

                    ' The archive is opened once, extracted twice, and disposed after the second
                    ' extraction.
                    Dim zip As ZipFile = ZipFile.Read(path_dir_Informix & "\" & sNomArchZip.Name.ToString)

                    sOutPath = s_ruta_archivos_por_procesar & "\Descomprimidos"

                    ' Every entry is checked first, so an archive with any entry resolving outside
                    ' sOutPath throws before a single file is written. Same-named files are
                    ' overwritten, so the readers below find this zip's files at fixed names.
                    validarEntradasZip(zip, sOutPath)
                    zip.ExtractAll(sOutPath, ExtractExistingFileAction.OverwriteSilently)

                    bValidaDFAC = False : bValidaDATE = False : bValidaDFAR = False : bValidaDDIA = False : bValidaDSER = False : bValidaDDEN = False
                    bNombreDFAC = False : bNombreDATE = False : bNombreDFAR = False : bNombreDDIA = False : bNombreDSER = False : bNombreDDEN = False

                    '(6 - INICIO)
                    sNombreArchDesCom = sNomArchZip.Name.Substring(0, sNomArchZip.Name.Length - (sNomArchZip.Name.Length - sNomArchZip.Name.LastIndexOf(".")))
                    ' A second copy under Admin\<name> is extracted only for the file checks and
                    ' removed afterwards. Leftover files from other zips in Descomprimidos
                    ' therefore cannot satisfy a check.
                    System.IO.Directory.CreateDirectory(sOutPath & "\Admin\" & sNombreArchDesCom)

                    validarEntradasZip(zip, sOutPath & "\Admin\" & sNombreArchDesCom)
                    zip.ExtractAll(sOutPath & "\Admin\" & sNombreArchDesCom)
                    zip.Dispose()
                    ' Both upper- and lower-case prefixes are tried. For each of the five required
                    ' files, a miss deletes the check folder, records error 01 through setErrores
                    ' and writes a log line.
                    If existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "DFAC_*.txt") Or existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "dfac_*.txt") Then
                        bValidaDFAC = True
                    Else
                        Directory.Delete(sOutPath & "\Admin\" & sNombreArchDesCom, True)
                        Call err_global.EstructuraError("01", "NO EXISTE TRAMA Factura (DFAC TXT).")
                        TErrores = err_global.ListaErrores
                        Call setErrores(TErrores, sNomArchZip, s_ruta_archivos_por_procesar, oInsertarDatos)
                        StWriter_Log_Lotes.WriteLine("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.")
                    End If
                    If existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "DATE_*.txt") Or existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "date_*.txt") Then
                        bValidaDATE = True
                    Else
                        Directory.Delete(sOutPath & "\Admin\" & sNombreArchDesCom, True)
                        Call err_global.EstructuraError("01", "NO EXISTE TRAMA Detalle Factura (DATE TXT).")
                        TErrores = err_global.ListaErrores
                        Call setErrores(TErrores, sNomArchZip, s_ruta_archivos_por_procesar, oInsertarDatos)
                        StWriter_Log_Lotes.WriteLine("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.")
                    End If
                    If existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "DFAR_*.txt") Or existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "dfar_*.txt") Then
                        bValidaDFAR = True
                    Else
                        Directory.Delete(sOutPath & "\Admin\" & sNombreArchDesCom, True)
                        Call err_global.EstructuraError("01", "NO EXISTE TRAMA Productos de Farmacia (DFAR TXT).")
                        TErrores = err_global.ListaErrores
                        Call setErrores(TErrores, sNomArchZip, s_ruta_archivos_por_procesar, oInsertarDatos)
                        StWriter_Log_Lotes.WriteLine("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.")
                    End If
                    If existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "DDIA_*.txt") Or existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "ddia_*.txt") Then
                        bValidaDDIA = True
                    Else
                        Directory.Delete(sOutPath & "\Admin\" & sNombreArchDesCom, True)
                        Call err_global.EstructuraError("01", "NO EXISTE TRAMA Disgnosticos (DDIA TXT).")
                        TErrores = err_global.ListaErrores
                        Call setErrores(TErrores, sNomArchZip, s_ruta_archivos_por_procesar, oInsertarDatos)
                        StWriter_Log_Lotes.WriteLine("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.")
                    End If
                    If existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "DSER_*.txt") Or existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "dser_*.txt") Then
                        bValidaDSER = True
                    Else
                        Directory.Delete(sOutPath & "\Admin\" & sNombreArchDesCom, True)
                        Call err_global.EstructuraError("01", "NO EXISTE TRAMA Servicios Proced. (DSER TXT).")
                        TErrores = err_global.ListaErrores
                        Call setErrores(TErrores, sNomArchZip, s_ruta_archivos_por_procesar, oInsertarDatos)
                        StWriter_Log_Lotes.WriteLine("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.")
                    End If


                    ' DDEN is optional. Its absence records no error; it only decides whether the
                    ' dental file is name-checked and parsed.
                    If existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "DDEN_*.txt") Or existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "dden_*.txt") Then
                        bValidaDDEN = True
                    End If

                    ' The required name is the prefix plus the four parts of the zip name, for
                    ' example DFAC_12345678901_00012_0000123_00000456.txt. A mismatch records
                    ' error 02, handled the same way as a missing file.
                    If bValidaDFAC = True And (existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "DFAC_" + sPoliza + "_" + sReclam + "_" + sAutori + "_" + sFactur + ".txt") Or existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "dfac_" + sPoliza + "_" + sReclam + "_" + sAutori + "_" + sFactur + ".txt")) Then
                        bNombreDFAC = True
                    Else
                        Directory.Delete(sOutPath & "\Admin\" & sNombreArchDesCom, True)
                        Call err_global.EstructuraError("02", "LA TRAMA Factura NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DFAC TXT)")
                        TErrores = err_global.ListaErrores
                        Call setErrores(TErrores, sNomArchZip, s_ruta_archivos_por_procesar, oInsertarDatos)
                        StWriter_Log_Lotes.WriteLine("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.")
                    End If

                    If bValidaDATE = True And existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "DATE_" + sPoliza + "_" + sReclam + "_" + sAutori + "_" + sFactur + ".txt") Or existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "date_" + sPoliza + "_" + sReclam + "_" + sAutori + "_" + sFactur + ".txt") Then
                        bNombreDATE = True
                    Else
                        Directory.Delete(sOutPath & "\Admin\" & sNombreArchDesCom, True)
                        Call err_global.EstructuraError("02", "LA TRAMA Detalle Factura NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DATE TXT)")
                        TErrores = err_global.ListaErrores
                        Call setErrores(TErrores, sNomArchZip, s_ruta_archivos_por_procesar, oInsertarDatos)
                        StWriter_Log_Lotes.WriteLine("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.")
                    End If

                    If bValidaDFAR = True And existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "DFAR_" + sPoliza + "_" + sReclam + "_" + sAutori + "_" + sFactur + ".txt") Or existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "dfar_" + sPoliza + "_" + sReclam + "_" + sAutori + "_" + sFactur + ".txt") Then
                        bNombreDFAR = True
                    Else
                        Directory.Delete(sOutPath & "\Admin\" & sNombreArchDesCom, True)
                        Call err_global.EstructuraError("02", "LA TRAMA Productos de farmacia NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DFAR TXT)")
                        TErrores = err_global.ListaErrores
                        Call setErrores(TErrores, sNomArchZip, s_ruta_archivos_por_procesar, oInsertarDatos)
                        StWriter_Log_Lotes.WriteLine("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.")
                    End If

                    If bValidaDDIA = True And existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "DDIA_" + sPoliza + "_" + sReclam + "_" + sAutori + "_" + sFactur + ".txt") Or existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "ddia_" + sPoliza + "_" + sReclam + "_" + sAutori + "_" + sFactur + ".txt") Then
                        bNombreDDIA = True
                    Else
                        Directory.Delete(sOutPath & "\Admin\" & sNombreArchDesCom, True)
                        Call err_global.EstructuraError("02", "LA TRAMA Diagnosticos NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DDIA TXT)")
                        TErrores = err_global.ListaErrores
                        Call setErrores(TErrores, sNomArchZip, s_ruta_archivos_por_procesar, oInsertarDatos)
                        StWriter_Log_Lotes.WriteLine("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.")
                    End If

                    If bValidaDSER = True And existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "DSER_" + sPoliza + "_" + sReclam + "_" + sAutori + "_" + sFactur + ".txt") Or existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "dser_" + sPoliza + "_" + sReclam + "_" + sAutori + "_" + sFactur + ".txt") Then
                        bNombreDSER = True
                    Else
                        Directory.Delete(sOutPath & "\Admin\" & sNombreArchDesCom, True)
                        Call err_global.EstructuraError("02", "LA TRAMA Servicios Proced. NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DSER TXT)")
                        TErrores = err_global.ListaErrores
                        Call setErrores(TErrores, sNomArchZip, s_ruta_archivos_por_procesar, oInsertarDatos)
                        StWriter_Log_Lotes.WriteLine("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.")
                    End If

                    ' A dental file is name-checked only when one is present, and a wrong name
                    ' records error 02.
                    If bValidaDDEN = True Then
                        If existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "DDEN_" + sPoliza + "_" + sReclam + "_" + sAutori + "_" + sFactur + ".txt") Or existeArchivo(sOutPath & "\Admin\" & sNombreArchDesCom, "dden_" + sPoliza + "_" + sReclam + "_" + sAutori + "_" + sFactur + ".txt") Then
                            bNombreDDEN = True
                        Else
                            Directory.Delete(sOutPath & "\Admin\" & sNombreArchDesCom, True)
                            Call err_global.EstructuraError("02", "LA TRAMA Servicios Odontologicos NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DDEN TXT)")
                            TErrores = err_global.ListaErrores
                            Call setErrores(TErrores, sNomArchZip, s_ruta_archivos_por_procesar, oInsertarDatos)
                            StWriter_Log_Lotes.WriteLine("Problemas al validar estructura de tramas (archivos TXT). Revisar el Log de Errores.")
                        End If
                    End If

                    ' The check copy is removed in every case; from here on the files used are
                    ' those in Descomprimidos.
                    Directory.Delete(sOutPath & "\Admin\" & sNombreArchDesCom, True)

                    ' Counts the invoices of this zip whose inserts all succeeded.
                    Dim cont_carg_comprob_lote As Integer = 0 ''conteo de registros cargados

                    'Se llama a las clases que procesSan los textos de acuerdo al orden de precedencia

                    ' Se validan las trama de FACTURA
                    Dim subPath As String = ""
                    Dim NombreArchivoFactura As String
                    ' The readers get the lower-case file name in Descomprimidos. subPath stays
                    ' empty, so the files are expected directly in that folder.
                    NombreArchivoFactura = sOutPath & subPath & "\dfac_" & sPoliza & "_" & sReclam & "_" & sAutori & "_" & sFactur & ".txt"

                    ' Each validator parses its file into a table and keeps its own error table
                    ' and PValida flag. They run in this order: factura, detalle, productos,
                    ' diagnosticos, procedimientos and, when present, dental.
                    TFac = ObjFac.ListaFactura(NombreArchivoFactura)

                    tErrorFactura = ObjFac.ListaErrores

                    ' conteoErrores keeps the error count after the previous step, so each later
                    ' step logs only when its merge added rows. tErrorFactura gathers the errors
                    ' from all files of the zip.
                    conteoErrores = tErrorFactura.Rows.Count
                    If conteoErrores > 0 Then
                        StWriter_Log_Lotes.WriteLine(" Hubo Errores al Validar FACTURA")
                    End If

                    Dim bMigrado As Boolean
                    Try
                        ' bMigrado comes from b_clinica_trabaja_con_trama_9 for this ruc and id.
                        ' It is passed to the detail and procedure readers and stored as 1 or 0 in
                        ' detail error rows.
                        bMigrado = obj_liq.b_clinica_trabaja_con_trama_9(sPoliza, sReclam)
                    Catch ex As Exception
                        Throw ex
                    End Try

                    ' Se validan las trama de DETALLE FACTURA
                    Dim NombreArchivoFacturaDet As String
                    NombreArchivoFacturaDet = sOutPath & subPath & "\date_" & sPoliza & "_" & sReclam & "_" & sAutori & "_" & sFactur & ".txt"

                    TDet = ObjDetFac.ListaDetalleFactura(NombreArchivoFacturaDet, bMigrado)

                    ' The detail errors are appended to the shared table. If the count rose, the
                    ' authorization grouping check below is skipped for this zip.
                    tErrorFactura.Merge(ObjDetFac.ListaErrores)

                    Dim Conteo_FACDET_Errores As Integer
                    Conteo_FACDET_Errores = tErrorFactura.Rows.Count

                    If Conteo_FACDET_Errores > conteoErrores Then
                        conteoErrores = Conteo_FACDET_Errores
                        StWriter_Log_Lotes.WriteLine(" Hubo Errores al Validar DETALLE FACTURA")
                    Else
                        Dim fila As DataRow
                        ' Sorting by document type, number and correlativo puts all rows of a
                        ' voucher together in correlativo order, which the adjacency grouping
                        ' below depends on.
                        Dim filasOrdenadas As DataRow() = TDet.Select("", "C_NRO_TIP_DOCPAGO ASC, C_NRO_DOC_PAGO ASC, I_NRO_CORRELA_PRESTA ASC")
                        Dim ss_cod_factura As String = ""
                        Dim ss_num_recibo As String = ""
                        Dim i_correla_atencion As Integer
                        Dim ss_cod_autorizacion As String = ""
                        Dim ss_num_autorizacion As String = ""
                        Dim sssMensaje As String = ""
                        Dim sssObservacion As String = ""
                        For Each fila In filasOrdenadas
                            Dim s_trimC_NRO_RUC_PRESTA_SERVI As String = Trim(fila("C_NRO_RUC_PRESTA_SERVI"))
                            Dim s_trimC_NRO_SEDE_PRESTA_SERVI As String = Trim(fila("C_NRO_SEDE_PRESTA_SERVI"))
                            Dim s_trimC_NRO_TIP_DOCPAGO As String = Trim(fila("C_NRO_TIP_DOCPAGO"))
                            Dim s_trimC_NRO_DOC_PAGO As String = Trim(fila("C_NRO_DOC_PAGO"))
                            Dim s_trimI_NRO_CORRELA_PRESTA As String = Trim(fila("I_NRO_CORRELA_PRESTA"))
                            Dim s_trimC_COD_DOC_AUTORI_PRESTA As String = Trim(fila("C_COD_DOC_AUTORI_PRESTA"))
                            Dim s_trimC_NRO_DOC_AUTORI_PRESTA As String = Trim(fila("C_NRO_DOC_AUTORI_PRESTA"))

                            ' A blank correlativo becomes 0; any other non-numeric text makes CInt
                            ' throw.
                            i_correla_atencion = CInt(IIf(s_trimI_NRO_CORRELA_PRESTA = "", "0", s_trimI_NRO_CORRELA_PRESTA))
                            Dim ss_cod_factura_validar As String = s_trimC_NRO_TIP_DOCPAGO
                            Dim ss_num_recibo_VALIDAR As String = s_trimC_NRO_DOC_PAGO
                            Dim ss_cod_autorizacion_VALIDAR As String = s_trimC_COD_DOC_AUTORI_PRESTA
                            Dim ss_num_autorizacion_VALIDAR As String = s_trimC_NRO_DOC_AUTORI_PRESTA
                            ' Each detail row is compared with the first row of its voucher, keyed
                            ' by C_NRO_TIP_DOCPAGO and C_NRO_DOC_PAGO. Only adjacent rows are
                            ' grouped; the sort puts the rows of one voucher together.
                            If ss_cod_factura <> ss_cod_factura_validar Or ss_num_recibo <> ss_num_recibo_VALIDAR Then
                                ss_cod_factura = ss_cod_factura_validar
                                ss_num_recibo = ss_num_recibo_VALIDAR
                                ss_cod_autorizacion = ss_cod_autorizacion_VALIDAR
                                ss_num_autorizacion = ss_num_autorizacion_VALIDAR
                                sssMensaje = ""
                                sssObservacion = ""
                            Else
                                ' Code 99 on either the current row or the voucher's first row
                                ' exempts the pair from the comparison. Otherwise every later row
                                ' must carry the first row's authorization number.
                                If ss_cod_autorizacion_VALIDAR <> "99" And ss_cod_autorizacion <> "99" Then
                                    If ss_num_autorizacion <> ss_num_autorizacion_VALIDAR Then
                                        ' Setting the detail flag to 0 blocks the insert of every
                                        ' invoice in this zip, not only this voucher, because the
                                        ' flags are tested for each invoice. The error row carries
                                        ' the first row's authorization number as its last value.
                                        ObjDetFac.PValidaDetalleFactura = 0
                                        sssMensaje = "Nº de Autorización No Valido. El comprobante:|" & ss_num_recibo & "| registra diferentes números de autorización, comparar el correlativo:|" & i_correla_atencion.ToString.Trim & "| con los correlativos anteriores y/o siguientes."
                                        sssObservacion = "DATE  Nº de Autorización No Valido. El comprobante:|" & ss_num_recibo & "| registra diferentes números de autorización, comparar el correlativo:|" & i_correla_atencion.ToString.Trim & "| con los correlativos anteriores y/o siguientes."
                                        ObjDetFac.EstructuraError("01", s_trimC_NRO_RUC_PRESTA_SERVI, s_trimC_NRO_SEDE_PRESTA_SERVI, s_trimC_NRO_TIP_DOCPAGO, s_trimC_NRO_DOC_PAGO, CStr(Now), sssMensaje, sssObservacion, i_correla_atencion, 0, "", CInt(IIf(bMigrado, 1, 0)), -1, 11, ss_num_autorizacion)
                                        tErrorFactura.Merge(ObjDetFac.ListaErrores)
                                        Dim Conteo_FACDETTPAC_Errores As Integer
                                        Conteo_FACDETTPAC_Errores = tErrorFactura.Rows.Count
                                        If Conteo_FACDETTPAC_Errores > conteoErrores Then
                                            conteoErrores = Conteo_FACDETTPAC_Errores
                                            StWriter_Log_Lotes.WriteLine(" Hubo Errores al Validar DETALLE FACTURA")
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' Se validan las trama de PRODUCTOS FARMACIA
                    Dim NombreArchivoProd As String
                    NombreArchivoProd = sOutPath & subPath & "\dfar_" & sPoliza & "_" & sReclam & "_" & sAutori & "_" & sFactur & ".txt"
                    ' Products, diagnoses and procedures are parsed and their errors merged the
                    ' same way; only procedures also receive bMigrado.
                    TProd = ObjProd.ListaProductos(NombreArchivoProd)
                    tErrorFactura.Merge(ObjProd.ListaErrores)
                    Dim Conteo_PRODFACT_Errores As Integer
                    Conteo_PRODFACT_Errores = tErrorFactura.Rows.Count
                    If Conteo_PRODFACT_Errores > conteoErrores Then
                        conteoErrores = Conteo_PRODFACT_Errores
                        StWriter_Log_Lotes.WriteLine(" Hubo Errores al Validar PRODUCTOS FARMACIA")
                    End If

                    ' Se validan las trama de DIAGNOSTICO
                    Dim NombreArchivodia As String
                    NombreArchivodia = sOutPath & subPath & "\ddia_" & sPoliza & "_" & sReclam & "_" & sAutori & "_" & sFactur & ".txt"
                    TDiag = ObjDiag.ListaDiagnostico(NombreArchivodia)
                    tErrorFactura.Merge(ObjDiag.ListaErrores)
                    Dim Conteo_DIAFACT_Errores As Integer
                    Conteo_DIAFACT_Errores = tErrorFactura.Rows.Count
                    If Conteo_DIAFACT_Errores > conteoErrores Then
                        conteoErrores = Conteo_DIAFACT_Errores
                        StWriter_Log_Lotes.WriteLine(" Hubo Errores al Validar DIAGNOSTICO")
                    End If

                    ' Se validan las trama de PROCED. SERVICIOS
                    Dim NombreArchivopro As String
                    NombreArchivopro = sOutPath & subPath & "\dser_" & sPoliza & "_" & sReclam & "_" & sAutori & "_" & sFactur & ".txt"
                    TProc = ObjProc.ListaProcedimientos(NombreArchivopro, bMigrado)
                    tErrorFactura.Merge(ObjProc.ListaErrores)
                    Dim Conteo_PROCFACT_Errores As Integer
                    Conteo_PROCFACT_Errores = tErrorFactura.Rows.Count
                    If Conteo_PROCFACT_Errores > conteoErrores Then
                        conteoErrores = Conteo_PROCFACT_Errores
                        StWriter_Log_Lotes.WriteLine(" Hubo Errores al Validar PROCED. SERVICIOS")
                    End If

                    '' _____________________________________________________________
                    '' solo si la clinica envia la trama de facturación odontologica se procesa
                    If bValidaDDEN = True Then
                        ' Dental rows are parsed only when the file exists and has the expected
                        ' name. Their errors join the zip's list, but their validator's flag is
                        ' not among those tested before inserting.
                        If bNombreDDEN = True Then
                            Dim NombreArchivoOdon As String
                            NombreArchivoOdon = sOutPath & subPath & "\dden_" & sPoliza & "_" & sReclam & "_" & sAutori & "_" & sFactur & ".txt"
                            TOdo = ObjOdo.ListaServicosOdontologicos(NombreArchivoOdon)
                            tErrorFactura.Merge(ObjOdo.ListaErrores)
                            Dim Conteo_ODONTO_Errores As Integer
                            Conteo_ODONTO_Errores = tErrorFactura.Rows.Count
                            If Conteo_ODONTO_Errores > conteoErrores Then
                                conteoErrores = Conteo_ODONTO_Errores
                                StWriter_Log_Lotes.WriteLine(" Hubo Errores al Validar SERVICIOS ODONTOLOGICOS")
                            End If
                        End If
                    End If
                    '(5)
                    StWriter_Log_Lotes.WriteLine(" Se intentará procesar " & TFac.Rows.Count.ToString & " FACTURA(S)")

                    ''_____________________________________________________________
                    For Each dRows In TFac.Rows

                        'Si Existen Datos
                        If ObjFac.PValidaFactura = 1 And ObjDetFac.PValidaDetalleFactura = 1 _
                            And ObjProd.PValidaProductos = 1 And ObjDiag.pValidaDiagnostico = 1 And ObjProc.PValidaProcedimientos = 1 Then
                            'INSERT en la Tabla COT_TEDEF_FACTURA
                            StWriter_Log_Lotes.WriteLine("COMPROBANTE [" & dRows("C_NRO_RUC_PRESTA_SERVI") & "-" & dRows("C_NRO_SEDE_PRESTA_SERVI") & "-" & dRows("C_NRO_TIP_DOCPAGO") & "-" & dRows("C_NRO_DOC_PAGO") & "]")

                            ' An invoice is inserted only when ValidaExisteFactura returns 0 for
                            ' its ruc, sede, document type and number. Otherwise it is only logged
                            ' as already registered.
                            If oInsertarDatos.ValidaExisteFactura(CStr(dRows("C_NRO_RUC_PRESTA_SERVI")), CStr(dRows("C_NRO_SEDE_PRESTA_SERVI")), CStr(dRows("C_NRO_TIP_DOCPAGO")), CStr(dRows("C_NRO_DOC_PAGO")), 0) = 0 Then
                                ' Dates go from yyyyMMdd to dd/MM/yyyy and blank numbers to 0.00,
                                ' as in the helpers. The service count goes through Double.Parse
                                ' and CInt, so "2.5" is sent as 2.
                                oInsertarDatos.InsertaFactura(CStr(IIf(Trim(dRows("D_FEC_ENVIO")) = "", "", Mid(CStr(dRows("D_FEC_ENVIO")), 7, 2) & "/" & Mid(CStr(dRows("D_FEC_ENVIO")), 5, 2) & "/" & Mid(CStr(dRows("D_FEC_ENVIO")), 1, 4))), dRows("D_HORA_ENVIO"), dRows("C_NRO_TIPO_LOTE"), dRows("C_NRO_LOTE"), dRows("C_NRO_ENTIDAD_FINANCIA"), dRows("C_NRO_RUC_PRESTA_SERVI"), dRows("C_NRO_SEDE_PRESTA_SERVI"), _
                                                                dRows("C_NRO_TIP_DOCPAGO"), dRows("C_NRO_DOC_PAGO"), dRows("C_TIP_ENTIDA_FACTURA"), _
                                                                CStr(IIf(Trim(dRows("C_FEC_EMISION")) = "", "", Mid(CStr(dRows("C_FEC_EMISION")), 7, 2) & "/" & Mid(CStr(dRows("C_FEC_EMISION")), 5, 2) & "/" & Mid(CStr(dRows("C_FEC_EMISION")), 1, 4))), _
                                                                dRows("C_NRO_MECAPAGO"), _
                                                                CInt(Double.Parse(CStr(IIf(Trim(dRows("I_CANT_SERVI_PRESTA")) = "", "0.00", dRows("I_CANT_SERVI_PRESTA"))))), _
                                                                CStr(IIf(Trim(dRows("C_FEC_INI_PERI_PACTA")) = "", "", Mid(CStr(dRows("C_FEC_INI_PERI_PACTA")), 7, 2) & "/" & Mid(CStr(dRows("C_FEC_INI_PERI_PACTA")), 5, 2) & "/" & Mid(CStr(dRows("C_FEC_INI_PERI_PACTA")), 1, 4))), _
                                                                Double.Parse(CStr(IIf(Trim(dRows("F_MONTO_PREPACTADO")) = "", "0.00", dRows("F_MONTO_PREPACTADO")))), _
                                                                dRows("C_NRO_TIPOMONEDA"), Double.Parse(CStr(IIf(Trim(dRows("F_MONTO_NETO")) = "", "0.00", dRows("F_MONTO_NETO")))), Double.Parse(CStr(IIf(Trim(dRows("F_IGV_MONTO")) = "", "0.00", dRows("F_IGV_MONTO")))), Double.Parse(CStr(IIf(Trim(dRows("F_MONTO_TOTAL")) = "", "0.00", dRows("F_MONTO_TOTAL")))), dRows("C_NRO_TIPDOC_REF"), _
                                                                dRows("C_NRO_DOCREF"), dRows("C_IND_GLOB_DOCFAC"), _
                                                                CStr(IIf(Trim(dRows("C_FEC_RECEP_TRANSA")) = "", "", Mid(CStr(dRows("C_FEC_RECEP_TRANSA")), 7, 2) & "/" & Mid(CStr(dRows("C_FEC_RECEP_TRANSA")), 5, 2) & "/" & Mid(CStr(dRows("C_FEC_RECEP_TRANSA")), 1, 4))), _
                                                                CStr(IIf(Trim(dRows("D_FEC_RECEP_DOC")) = "", "", Mid(CStr(dRows("D_FEC_RECEP_DOC")), 7, 2) & "/" & Mid(CStr(dRows("D_FEC_RECEP_DOC")), 5, 2) & "/" & Mid(CStr(dRows("D_FEC_RECEP_DOC")), 1, 4))), dRows("C_COD_SEPS_ENTI_PRESTASERVI"), dRows("C_NRO_RECEP_EPS"))
                                ' Each step is followed by this check. A failure clears the other
                                ' database's flag too, so both transactions are rolled back, and
                                ' leaving the loop also stops any remaining zips.
                                If Not oInsertarDatos.bProcesTEDEFOK Then
                                    idErrorGlobal = 2
                                    oInsertarDatos.bProcesINSUNIXOK = False
                                    CanExecSP_IngresoFacturas = False
                                    Exit For
                                End If

                                'INSERT en la Tabla DETALLE_FACTURA
                                ss_mensaje = Me.InsertarDetalleFactura(TDet, CStr(dRows("idFActura")), oInsertarDatos, sAutori, s_clinica, csInformix, sRamoUsuario, sSeccionUsuario, sMensajesDeError)
                                ' Ramo mismatches found during the detail insert are written to
                                ' the log one per line. The buffer is then cleared before the next
                                ' invoice.
                                If sMensajesDeError <> "" Then
                                    arreglosError = sMensajesDeError.Split(CChar("|"))

                                    For i_ind = 0 To arreglosError.Length - 1
                                        StWriter_Log_Lotes.WriteLine(arreglosError(i_ind))
                                    Next
                                End If
                                sMensajesDeError = ""
                                arreglosError = Nothing

                                ' This check follows the detail insert because a ramo mismatch
                                ' there clears the TEDEF flag without throwing.
                                If Not oInsertarDatos.bProcesTEDEFOK Then
                                    idErrorGlobal = 2
                                    oInsertarDatos.bProcesINSUNIXOK = False
                                    CanExecSP_IngresoFacturas = False
                                    Exit For
                                End If

                                ' The voucher number is split at "-": "001-0000123" gives series 1
                                ' (parsed as Short) and number 123, and a number without "-" makes
                                ' Mid throw. Document types 01, 03, 06, 07 and 02 map to 1, 2, 6,
                                ' 7 and 22, others to empty. Currencies 01 and 02 map to MN and
                                ' ME. Emission and today's date are sent as yyyy/MM/dd.
                                sRespuestaPOS = oInsertarDatos.execSP_POS5I900("1", vSucursal, ss_mensaje, CInt(Short.Parse(Mid(CStr(dRows("C_NRO_DOC_PAGO")), 1, InStr(CStr(dRows("C_NRO_DOC_PAGO")), "-") - 1))), Integer.Parse(Mid(CStr(dRows("C_NRO_DOC_PAGO")), InStr(CStr(dRows("C_NRO_DOC_PAGO")), "-") + 1)), _
                                                                IIf(dRows("C_NRO_TIP_DOCPAGO") = "01", "1", _
                                                                    IIf(dRows("C_NRO_TIP_DOCPAGO") = "03", "2", _
                                                                     IIf(dRows("C_NRO_TIP_DOCPAGO") = "06", "6", _
                                                                     IIf(dRows("C_NRO_TIP_DOCPAGO") = "07", "7", _
                                                                     IIf(dRows("C_NRO_TIP_DOCPAGO") = "02", "22", ""))))), _
                                                                IIf(dRows("C_NRO_TIPOMONEDA") = "01", "MN", _
                                                                    IIf(dRows("C_NRO_TIPOMONEDA") = "02", "ME", "")), _
                                                                CStr(IIf(Trim(dRows("C_FEC_EMISION")) = "", "", Mid(CStr(dRows("C_FEC_EMISION")), 1, 4) & "/" & Mid(CStr(dRows("C_FEC_EMISION")), 5, 2) & "/" & Mid(CStr(dRows("C_FEC_EMISION")), 7, 2))), _
                                                                CStr(IIf(Trim(Format(Today, "yyyyMMdd")) = "", "", Mid(Format(Today, "yyyyMMdd"), 1, 4) & "/" & Mid(Format(Today, "yyyyMMdd"), 5, 2) & "/" & Mid(Format(Today, "yyyyMMdd"), 7, 2))), _
                                                                CStr(IIf(Trim(Format(Today, "yyyyMMdd")) = "", "", Mid(Format(Today, "yyyyMMdd"), 1, 4) & "/" & Mid(Format(Today, "yyyyMMdd"), 5, 2) & "/" & Mid(Format(Today, "yyyyMMdd"), 7, 2))), _
                                                                Double.Parse(CStr(IIf(Trim(dRows("F_MONTO_NETO")) = "", "0.00", dRows("F_MONTO_NETO")))), Double.Parse(CStr(IIf(Trim(dRows("F_IGV_MONTO")) = "", "0.00", dRows("F_IGV_MONTO")))), Double.Parse(CStr(IIf(Trim("0.00") = "", "0.00", "0.00"))), Double.Parse(CStr(IIf(Trim("0.00") = "", "0.00", "0.00"))), Double.Parse(CStr(IIf(Trim(dRows("F_MONTO_TOTAL")) = "", "0.00", dRows("F_MONTO_TOTAL")))), _
                                                                sPoliza, "102", Double.Parse(CStr(IIf(Trim("0.00") = "", "0.00", "0.00"))), "USER", Double.Parse(CStr(IIf(Trim("0.00") = "", "0.00", "0.00"))), _
                                                                IIf(dRows("C_NRO_TIPDOC_REF") = "F", "1", _
                                                                     IIf(dRows("C_NRO_TIPDOC_REF") = "C", "6", _
                                                                     IIf(dRows("C_NRO_TIPDOC_REF") = "D", "7", _
                                                                     IIf(dRows("C_NRO_TIPDOC_REF") = "N", "", "")))), Mid(CStr(dRows("C_NRO_DOCREF")), 1, 3), Mid(CStr(dRows("C_NRO_DOCREF")), 5, 7), "200901", "", "NO", Double.Parse(CStr(IIf(Trim("0.00") = "", "0.00", "0.00"))), "INS", "", _
                                                                CStr(IIf(Trim(dRows("C_FEC_EMISION")) = "", "", Mid(CStr(dRows("C_FEC_EMISION")), 1, 4) & "/" & Mid(CStr(dRows("C_FEC_EMISION")), 5, 2) & "/" & Mid(CStr(dRows("C_FEC_EMISION")), 7, 2))), _
                                                                CStr(IIf(Math.Round(Double.Parse(CStr(dRows("F_MONTO_TOTAL"))), 2) = _
                                                                    Math.Round(Double.Parse(CStr(dRows("F_MONTO_NETO"))), 2), "RE", _
                                                                                                IIf(Math.Round(Double.Parse(CStr(dRows("F_IGV_MONTO"))) + _
                                                                                                Double.Parse(CStr(dRows("F_MONTO_NETO"))), 2) = _
                                                                                                Math.Round(Double.Parse(CStr(dRows("F_MONTO_TOTAL"))), 2), "PA", "NN"))), "", "PEN", "", "", sAutori, nk_proveedor_lp)

                                ' After the POS call the INSUNIX flag is tested. On failure the
                                ' TEDEF flag is cleared, so both transactions are rolled back.
                                If Not oInsertarDatos.bProcesINSUNIXOK Then
                                    idErrorGlobal = 2
                                    oInsertarDatos.bProcesTEDEFOK = False
                                    CanExecSP_IngresoFacturas = False
                                    Exit For
                                End If

                                ' The POS reply is split into its first character and the text
                                ' from its third character on: "0|OK" gives "0" and "OK". An
                                ' unmapped document type becomes "--" here. Amounts are labelled
                                ' RE when total equals net at two decimals, PA when net plus IGV
                                ' equals total, else NN: net 100, IGV 18, total 118 gives PA.
                                ' These three amounts have no blank default, so an empty one
                                ' throws.
                                oInsertarDatos.InsertaINTRFAZ_COA_TEDEF("1", vSucursal, ss_mensaje, CInt(Short.Parse(Mid(CStr(dRows("C_NRO_DOC_PAGO")), 1, InStr(CStr(dRows("C_NRO_DOC_PAGO")), "-") - 1))), Integer.Parse(Mid(CStr(dRows("C_NRO_DOC_PAGO")), InStr(CStr(dRows("C_NRO_DOC_PAGO")), "-") + 1)), _
                                                                IIf(dRows("C_NRO_TIP_DOCPAGO") = "01", "1", _
                                                                    IIf(dRows("C_NRO_TIP_DOCPAGO") = "03", "2", _
                                                                     IIf(dRows("C_NRO_TIP_DOCPAGO") = "06", "6", _
                                                                     IIf(dRows("C_NRO_TIP_DOCPAGO") = "07", "7", _
                                                                     IIf(dRows("C_NRO_TIP_DOCPAGO") = "02", "22", "--"))))), _
                                                                IIf(dRows("C_NRO_TIPOMONEDA") = "01", "MN", _
                                                                    IIf(dRows("C_NRO_TIPOMONEDA") = "02", "ME", "")), _
                                                                CStr(IIf(Trim(dRows("C_FEC_EMISION")) = "", "", Mid(CStr(dRows("C_FEC_EMISION")), 1, 4) & "/" & Mid(CStr(dRows("C_FEC_EMISION")), 5, 2) & "/" & Mid(CStr(dRows("C_FEC_EMISION")), 7, 2))), _
                                                                CStr(IIf(Trim(Format(Today, "yyyyMMdd")) = "", "", Mid(Format(Today, "yyyyMMdd"), 1, 4) & "/" & Mid(Format(Today, "yyyyMMdd"), 5, 2) & "/" & Mid(Format(Today, "yyyyMMdd"), 7, 2))), _
                                                                CStr(IIf(Trim(Format(Today, "yyyyMMdd")) = "", "", Mid(Format(Today, "yyyyMMdd"), 1, 4) & "/" & Mid(Format(Today, "yyyyMMdd"), 5, 2) & "/" & Mid(Format(Today, "yyyyMMdd"), 7, 2))), _
                                                                Double.Parse(CStr(IIf(Trim(dRows("F_MONTO_NETO")) = "", "0.00", dRows("F_MONTO_NETO")))), Double.Parse(CStr(IIf(Trim(dRows("F_IGV_MONTO")) = "", "0.00", dRows("F_IGV_MONTO")))), Double.Parse(CStr(IIf(Trim("0.00") = "", "0.00", "0.00"))), Double.Parse(CStr(IIf(Trim("0.00") = "", "0.00", "0.00"))), Double.Parse(CStr(IIf(Trim(dRows("F_MONTO_TOTAL")) = "", "0.00", dRows("F_MONTO_TOTAL")))), _
                                                                sPoliza, "102", Double.Parse(CStr(IIf(Trim("0.00") = "", "0.00", "0.00"))), "USER", Double.Parse(CStr(IIf(Trim("0.00") = "", "0.00", "0.00"))), _
                                                                IIf(dRows("C_NRO_TIPDOC_REF") = "F", "1", _
                                                                     IIf(dRows("C_NRO_TIPDOC_REF") = "C", "6", _
                                                                     IIf(dRows("C_NRO_TIPDOC_REF") = "D", "7", _
                                                                     IIf(dRows("C_NRO_TIPDOC_REF") = "N", "", "")))), Mid(CStr(dRows("C_NRO_DOCREF")), 1, 3), Mid(CStr(dRows("C_NRO_DOCREF")), 5, 7), "200901", "", "NO", Double.Parse(CStr(IIf(Trim("0.00") = "", "0.00", "0.00"))), _
                                                                Mid(sRespuestaPOS, 1, 1), "INS", Mid(sRespuestaPOS, 3, Len(sRespuestaPOS)), _
                                                                "PEN", _
                                                                CStr(IIf(Trim(Format(Today, "yyyyMMdd")) = "", "", Mid(Format(Today, "yyyyMMdd"), 1, 4) & "/" & Mid(Format(Today, "yyyyMMdd"), 5, 2) & "/" & Mid(Format(Today, "yyyyMMdd"), 7, 2))), _
                                                                CStr(IIf(Trim(Format(Today, "yyyyMMdd")) = "", "", Mid(Format(Today, "yyyyMMdd"), 1, 4) & "/" & Mid(Format(Today, "yyyyMMdd"), 5, 2) & "/" & Mid(Format(Today, "yyyyMMdd"), 7, 2))), _
                                                                "", _
                                                                CStr(IIf(Trim(dRows("C_FEC_EMISION")) = "", "", Mid(CStr(dRows("C_FEC_EMISION")), 1, 4) & "/" & Mid(CStr(dRows("C_FEC_EMISION")), 5, 2) & "/" & Mid(CStr(dRows("C_FEC_EMISION")), 7, 2))), _
                                                                CStr(IIf(Math.Round(Double.Parse(CStr(dRows("F_MONTO_TOTAL"))), 2) = _
                                                                    Math.Round(Double.Parse(CStr(dRows("F_MONTO_NETO"))), 2), "RE", _
                                                                                                IIf(Math.Round(Double.Parse(CStr(dRows("F_IGV_MONTO"))) + _
                                                                                                Double.Parse(CStr(dRows("F_MONTO_NETO"))), 2) = _
                                                                                                Math.Round(Double.Parse(CStr(dRows("F_MONTO_TOTAL"))), 2), "PA", "NN"))), "", "", sAutori, nk_proveedor_lp)

                                If Not oInsertarDatos.bProcesTEDEFOK Then
                                    idErrorGlobal = 2
                                    oInsertarDatos.bProcesINSUNIXOK = False
                                    CanExecSP_IngresoFacturas = False
                                    Exit For
                                End If

                                'INSERT en la Tabla PRODUCTOS FARMACIA
                                '******************************************************************************
                                InsertaProductos(TProd, CStr(dRows("idfactura")), oInsertarDatos)

                                ' Products, diagnoses and procedures are inserted in that order,
                                ' each followed by the same flag check. A helper that throws skips
                                ' straight to the Catch.
                                If Not oInsertarDatos.bProcesTEDEFOK Then
                                    idErrorGlobal = 2
                                    oInsertarDatos.bProcesINSUNIXOK = False
                                    CanExecSP_IngresoFacturas = False
                                    Exit For
                                End If

                                'INSERT en la Tabla DIAGNOSTICO
                                '******************************************************************************
                                InsertaDiagnosticos(TDiag, CStr(dRows("idfactura")), oInsertarDatos)

                                If Not oInsertarDatos.bProcesTEDEFOK Then
                                    idErrorGlobal = 2
                                    oInsertarDatos.bProcesINSUNIXOK = False
                                    CanExecSP_IngresoFacturas = False
                                    Exit For
                                End If

                                'INSERT en la Tabla PROCEDIMIENTOS_SERVICIOS
                                '******************************************************************************
                                InsertaProcedimientosServicios(TProc, CStr(dRows("idfactura")), oInsertarDatos)

                                If Not oInsertarDatos.bProcesTEDEFOK Then
                                    idErrorGlobal = 2
                                    oInsertarDatos.bProcesINSUNIXOK = False
                                    CanExecSP_IngresoFacturas = False
                                    Exit For
                                End If

                                ' Counted only after all inserts of this invoice passed their
                                ' checks.
                                cont_carg_comprob_lote = cont_carg_comprob_lote + 1
                            Else
                                StWriter_Log_Lotes.WriteLine(" EL COMPROBANTE YA ESTA REGISTRADO EN LA BASE DE DATOS")
                            End If
                        Else
                            ' A failed validator sends every invoice of the zip here, so the
                            ' message and log lines repeat once per invoice row.
                            s_mensaje = "EXISTEN COMPROBANTES QUE NO PASARON LAS VALIDACIONES, verificar la carpeta de Errores."
                            StWriter_Log_Lotes.WriteLine(" EXISTEN COMPROBANTES QUE NO PASARON LAS VALIDACIONES")

                            If ObjFac.PValidaFactura = 0 _
                                    Then StWriter_Log_Lotes.WriteLine(" VERIFICAR TXT FACTURA")
                            If ObjDetFac.PValidaDetalleFactura = 0 _
                                    Then StWriter_Log_Lotes.WriteLine(" VERIFICAR TXT DETALLE FACTURA")
                            If ObjProd.PValidaProductos = 0 _
                                    Then StWriter_Log_Lotes.WriteLine(" VERIFICAR TXT PRODUCTOS FARMACIA")
                            If ObjDiag.pValidaDiagnostico = 0 _
                                    Then StWriter_Log_Lotes.WriteLine(" VERIFICAR TXT DIAGNOSTICOS")
                            If ObjProc.PValidaProcedimientos = 0 _
                                    Then StWriter_Log_Lotes.WriteLine(" VERIFICAR TXT PROCED. SERVICIOS")

                            ' Both flags are forced false, so any active transaction is rolled
                            ' back here. The zip then ends with state 2 at the commit step below.
                            oInsertarDatos.bProcesTEDEFOK = False
                            If oInsertarDatos.bIniTrTEDEF Then
                                If Not oInsertarDatos.bProcesTEDEFOK Then
                                    rollbackTr(1, oInsertarDatos)
                                End If
                            End If
                            oInsertarDatos.bProcesINSUNIXOK = False
                            If oInsertarDatos.bIniTrINSUNIX Then
                                If Not oInsertarDatos.bProcesINSUNIXOK Then
                                    rollbackTr(2, oInsertarDatos)
                                End If
                            End If
                        End If
                        ' Reset after each invoice that reaches the end of the iteration; an Exit
                        ' For skips it and keeps 2. The zip's final state is decided again below
                        ' from the error table and the transaction flags.
                        idErrorGlobal = 1 'Para eliminar los primeros errores que existan
                    Next

                    ' Any validation error in the zip writes a report under Errores\<zip name>,
                    ' adds one database error row per entry, and marks the zip as failed.
                    If tErrorFactura.Rows.Count > 0 Then
                        idErrorGlobal = 2

                        ''********************************************************************************************************************
                        sNombreArchDesCom = sNomArchZip.Name.Substring(0, sNomArchZip.Name.Length - (sNomArchZip.Name.Length - sNomArchZip.Name.LastIndexOf(".")))

                        ' CreateDirectory does nothing when the folder already exists, so repeated
                        ' runs on the same zip share it.
                        System.IO.Directory.CreateDirectory(s_ruta_archivos_por_procesar & "\Errores\" & sNombreArchDesCom)

                        Dim sDirectorioErrores As String
                        sDirectorioErrores = s_ruta_archivos_por_procesar & "\Errores\" & sNombreArchDesCom & "\"

                        Dim stream As Stream
                        Dim strHora As String

                        strHora = oInsertarDatos.Tiempo

                        Dim sCarpetaNombreArchivo As String
                        sCarpetaNombreArchivo = sDirectorioErrores & sNombreArchDesCom & "_" & strHora & ".txt"
                        ' The report name adds oInsertarDatos.Tiempo to the zip name.
                        ' File.OpenWrite opens an existing file of that name without truncating
                        ' it.
                        stream = System.IO.File.OpenWrite(sDirectorioErrores & sNombreArchDesCom & "_" & strHora & ".txt")
                        ' Using closes the writer, and the stream with it, also when a row fails.
                        Using sw As StreamWriter = New StreamWriter(stream, System.Text.Encoding.UTF8)

                        Dim Rerrores As DataRow

                        Dim nk_corre_atencion As String

                        Dim InsERR As InsertarDatos

                        For Each Rerrores In tErrorFactura.Rows()

                            ''_-------------------------------------------------------------
                            '' se busca el correlativo de atención y se arma una cadena 
                            '' de acuerdo al tamaño del numeroremesa 

                            nk_corre_atencion = CStr(Rerrores("C_NRO_CORRE_PRESTA"))
                            ' Correlativos shorter than 5 characters are passed to LlenaCeros as a
                            ' number with 5, for the report line only. CInt throws if the text is
                            ' not numeric.
                            If nk_corre_atencion.Length < 5 Then
                                nk_corre_atencion = oInsertarDatos.LlenaCeros(CInt(nk_corre_atencion), 5)
                            End If
                            ' A new InsertarDatos per error row, so these rows do not go through
                            ' oInsertarDatos and its TEDEF and INSUNIX transactions.
                            InsERR = New InsertarDatos(csOracle, csOracle_2, csOracleVTime, pathLog, s_ruta_lotes)

                            ' The registration date is cut to a short date string, and the zip
                            ' name ties each error to its batch.
                            InsERR.InsertaErrores(CType(Rerrores("c_nro_ruc_presta_servi"), String), CType(Rerrores("c_nro_sede_presta_servi"), String), CType(Rerrores("c_nro_tip_docpago"), String), CType(Rerrores("IDFACTURA"), String), CDate(Rerrores("FECHAREGISTRO")).ToShortDateString, CType(Rerrores("DESCRIPCION"), String), CType(Rerrores("OBSERVACIONES"), String), sNomArchZip.Name, CInt(Rerrores("C_NRO_CORRE_PRESTA")), CInt(Rerrores("C_NRO_CORRE_ATE")), 2, 4, "")
                            InsERR = Nothing

                            ' Report line: invoice id, padded correlativo, today's short date, ERR
                            ' and the observation text.
                            sw.WriteLine(Rerrores("IDFACTURA") & "  " & nk_corre_atencion & " " & Now.Date.ToShortDateString & " " & "ERR" & " " & Rerrores("OBSERVACIONES"))
                        Next
                        End Using
                        stream.Close()
                    Else
                        idErrorGlobal = 1
                    End If

                    'GUARDA VALOR ANT CLI
                    tErrorFactura.Dispose()
                    tErrorFactura.Clear()
                    tErrorDetalle.Dispose()
                    tErrorDetalle.Clear()

                    '(8 - INICIO)

                    If oInsertarDatos.bProcesTEDEFOK = False Then
                        ' A false TEDEF flag rolls back the active transaction and marks the zip
                        ' as failed; otherwise it is committed. INSUNIX is decided on its own
                        ' right after, so one can commit while the other rolls back.
                        If oInsertarDatos.bIniTrTEDEF Then
                            rollbackTr(1, oInsertarDatos)
                        End If
                        idErrorGlobal = 2
                    Else
                        CommitTr(1, oInsertarDatos)
                        oInsertarDatos.endTrTEDEF()
                    End If

                    If oInsertarDatos.bProcesINSUNIXOK = False Then
                        If oInsertarDatos.bIniTrINSUNIX Then
                            rollbackTr(2, oInsertarDatos)
                        End If
                        idErrorGlobal = 2
                    Else
                        CommitTr(2, oInsertarDatos)
                        oInsertarDatos.endTrINSUNIX()
                    End If

                    'REGISTRA EL ARCHIVO COMO PROCESADO
                    Dim oInsertarDatosT As New InsertarDatos(csOracle, csOracle_2, csOracleVTime, pathLog, s_ruta_lotes)
                    ' The zip is registered, with state 1 or 2, through a fresh InsertarDatos
                    ' after both transactions have ended.
                    oInsertarDatosT.registra_archivo_procesado_int(sNomArchZip.Name.ToString, Now.Date.ToShortDateString, CStr(idErrorGlobal))
                    oInsertarDatosT = Nothing

                    'SI HUBO ERRORES SE TRASLADA EL ARCHIVO A LA CARPETA DE ARCHIVOS POR PROCESAR
                    If idErrorGlobal = 2 Then
                        ' CopyTo without overwrite throws if Por_Procesar already holds a zip of
                        ' that name, and the Catch then handles the zip again as failed.
                        sNomArchZip.CopyTo(s_ruta_archivos_por_procesar & "\Por_Procesar\" & sNomArchZip.Name)
                    End If
                    '(8 - FIN)
                End If

                ' A failure during the inserts stops the loop, leaving any remaining zips in
                ' Comprimidos for a later run.
                If Not CanExecSP_IngresoFacturas Then
                    Exit For
                End If
            Next

            '(9)
            If Not oInsertarDatos.bProcesTEDEFOK Then
                ' After the loop, any transaction still marked active with a false flag is rolled
                ' back, and the call counts as failed.
                If oInsertarDatos.bIniTrTEDEF Then
                    rollbackTr(1, oInsertarDatos)
                End If
                idErrorGlobal = 2
            End If

            If Not oInsertarDatos.bProcesINSUNIXOK Then
                If oInsertarDatos.bIniTrINSUNIX Then
                    rollbackTr(2, oInsertarDatos)
                End If
                idErrorGlobal = 2
            End If

            StWriter_Log_Lotes.WriteLine("Insert: Fin Proceso < OK >")
            ' The log is closed here on the normal path; the Catch closes it on the error path.
            StWriter_Log_Lotes.Close()

            If idErrorGlobal = 2 Then
                ' Only the last zip handled by the loop is moved: it is copied to Por_Procesar
                ' unless already there, then deleted from Comprimidos. When no zip matched, the
                ' name is empty and nothing moves.
                If sSoloNombreArchivoZip <> "" Then
                    file = New FileInfo(s_ruta_archivos_por_procesar & "\Comprimidos\" & sSoloNombreArchivoZip)
                    If Not System.IO.File.Exists(s_ruta_archivos_por_procesar & "\Por_Procesar\" & sSoloNombreArchivoZip) Then
                        file.CopyTo(s_ruta_archivos_por_procesar & "\Por_Procesar\" & sSoloNombreArchivoZip)
                    End If
                    file.Delete()
                    file = Nothing
                End If
                Return False
            Else
                s_mensaje = ""
                Return True
            End If

        Catch excep As Exception
            ' Errors from file checks, parsing, inserts or the helpers' rethrows land here. Active
            ' transactions are rolled back and the current zip is registered with state 2, copied
            ' to Por_Procesar with overwrite, and deleted from Comprimidos.
            StWriter_Log_Lotes.WriteLine("Insert - Error: " & excep.Message)
            If Not oInsertarDatos Is Nothing Then
                If oInsertarDatos.bIniTrTEDEF Then rollbackTr(1, oInsertarDatos)
                If oInsertarDatos.bIniTrINSUNIX Then rollbackTr(2, oInsertarDatos)
            End If

            If sSoloNombreArchivoZip <> "" Then
                Dim oInsertarDatos_1 As New InsertarDatos(csOracle, csOracle_2, csOracleVTime, pathLog, s_ruta_lotes)
                oInsertarDatos_1.registra_archivo_procesado_int(sSoloNombreArchivoZip, Now.Date.ToShortDateString, 2)
                file = New FileInfo(s_ruta_archivos_por_procesar & "\Comprimidos\" & sSoloNombreArchivoZip)
                file.CopyTo(s_ruta_archivos_por_procesar & "\Por_Procesar\" & sSoloNombreArchivoZip, True)
                file.Delete()
                file = Nothing
                oInsertarDatos_1 = Nothing
            End If
            StWriter_Log_Lotes.WriteLine("Problemas al cargar el lote(A). Error: " & excep.Message)
            StWriter_Log_Lotes.Close()

            Return False
        Finally
            ' Drops the references only; the log writer was already closed on both paths.
            If Not obj_liq Is Nothing Then
                obj_liq = Nothing
            End If

            If Not oInsertarDatos Is Nothing Then
                oInsertarDatos = Nothing
            End If
            If Not StWriter_Log_Lotes Is Nothing Then
                StWriter_Log_Lotes = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' bd 1 commits TEDEF and bd 2 commits INSUNIX, each followed by its endTr call; any other
    ''' value does nothing. A commit error is rethrown to Insert's Catch.
    ''' </summary>
    Private Sub CommitTr(ByVal bd As Integer, ByVal oInsertarDatos As InsertarDatos)

        Dim s_msg As String
        Try

            If bd = 1 Then
                s_msg = "TEDEF"
                oInsertarDatos.trTEDEF.Commit()
                oInsertarDatos.endTrTEDEF()
            ElseIf bd = 2 Then
                s_msg = "INSUNIX"
                oInsertarDatos.trINSUNIX.Commit()
                oInsertarDatos.endTrINSUNIX()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Same selection as CommitTr but rolling back. Callers test bIniTr first, so it runs only on a
    ''' transaction marked active.
    ''' </summary>
    Private Sub rollbackTr(ByVal bd As Integer, ByVal oInsertarDatos As InsertarDatos)

        Dim s_msg As String
        Try

            If bd = 1 Then
                s_msg = "TEDEF"
                oInsertarDatos.trTEDEF.Rollback()
                oInsertarDatos.endTrTEDEF()
            ElseIf bd = 2 Then
                s_msg = "INSUNIX"
                oInsertarDatos.trINSUNIX.Rollback()
                oInsertarDatos.endTrINSUNIX()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Writes a zip's structural errors to a report under ruta\Errores\&lt;zip name&gt;. It then
    ''' clears the table and calls InsertaArchivosProcesados with the zip name, today's date and 0,
    ''' whether or not any errors were written.
    ''' </summary>
    Private Sub setErrores(ByVal tError As DataTable, ByVal f As FileInfo, ByVal ruta As String, ByVal oInsertarDatos As InsertarDatos)
        Dim sNombreArchDesCom As String
        Dim s As String
        Dim Rerrores As DataRow

        Dim sPoliza As String
        Dim sReclam As String
        Dim sAutori As String
        Dim sFactur As String
        Dim obj_liq As Liquidaciones = Nothing

        Dim sDirectorioErrores As String

        Dim sCarpetaNombreArchivo As String

        Try
            '' se complementa los datos de la factura para ser asignados al listado 
            '' de errores
            ''_____________________________________
            sPoliza = Mid(f.Name, 5, 11)
            ' Same fixed positions as in Insert; only sPoliza and sReclam appear in the report
            ' lines.
            sReclam = Mid(f.Name, 17, 5)
            sAutori = Mid(f.Name, 23, 7)
            sFactur = Mid(f.Name, 31, 8)

            If tError.Rows.Count > 0 Then
                ' set variables
                sNombreArchDesCom = f.Name.Substring(0, f.Name.Length - (f.Name.Length - f.Name.LastIndexOf(".")))

                ' crear directorio de errores 
                System.IO.Directory.CreateDirectory(ruta & "\Errores\" & sNombreArchDesCom)
                sDirectorioErrores = ruta & "\Errores\" & sNombreArchDesCom & "\"

                ' crear archivo de errores por proceso de validacion
                Dim strHora As String
                Dim stream As Stream
                strHora = oInsertarDatos.Tiempo
                sCarpetaNombreArchivo = sDirectorioErrores & sNombreArchDesCom & "_" & strHora & ".txt"
                ' Each report is named with the zip name and the Tiempo value of oInsertarDatos,
                ' and written in UTF-8.
                stream = File.OpenWrite(sDirectorioErrores & sNombreArchDesCom & "_" & strHora & ".txt")
                Dim sw As StreamWriter = New StreamWriter(stream, System.Text.Encoding.UTF8)

                For Each Rerrores In tError.Rows()
                    s = sPoliza & " " & sReclam
                    ' Line format: error id, sPoliza and sReclam, today's short date, ERR and the
                    ' description.
                    sw.WriteLine(Rerrores("IDERROR") & "  " & s & " " & Now.Date.ToShortDateString & " " & "ERR" & " " & Rerrores("DESCRIPCION"))
                Next
                sw.Close()
                stream.Close()

            End If

            ' vaciar lista de errores
            tError.Dispose()
            tError.Clear()
            ' Runs after the table is cleared, so the zip is recorded with 0 even when no report
            ' was written.
            oInsertarDatos.InsertaArchivosProcesados(f.Name.ToString, Now.Date.ToShortDateString, 0)
        Catch ex As Exception
            Throw ex
        Finally
            If Not obj_liq Is Nothing Then
                obj_liq = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Rejects the whole archive if any entry would be written outside sDestino. Without this
    ''' check, an entry name containing ..\ would let ExtractAll write outside the destination.
    ''' </summary>
    Private Sub validarEntradasZip(ByVal zip As ZipFile, ByVal sDestino As String)
        ' The base is the full destination path with exactly one trailing separator, so a sibling
        ' folder such as C:\out2 fails the prefix test for C:\out.
        Dim sBase As String = Path.GetFullPath(sDestino).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        For Each entrada As ZipEntry In zip
            ' Each entry is resolved against the base, ignoring case. With base C:\out\, entry
            ' a\b.txt gives C:\out\a\b.txt and passes, while ..\b.txt gives C:\b.txt and throws an
            ' IOException naming the entry.
            Dim sRuta As String = Path.GetFullPath(Path.Combine(sBase, entrada.FileName))
            If Not sRuta.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then
                Throw New IOException("La entrada <" & entrada.FileName & "> del archivo comprimido queda fuera del directorio de destino.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True when at least one file under ruta, including subfolders, matches the wildcard
    ''' filter. It counts every match rather than stopping at the first, and a missing folder makes
    ''' GetFiles throw, which is rethrown.
    ''' </summary>
    Private Function existeArchivo(ByVal ruta As String, ByVal filtro As String) As Boolean
        Dim i As Integer = 0
        Dim archivos As String
        Try
            For Each archivos In My.Computer.FileSystem.GetFiles(ruta, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, filtro)
                i += 1
            Next
            If i > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Builds dd/MM/yyyy HH:mm:ss with each part zero-padded, so day 5 becomes "05". Each part
    ''' reads Now separately.
    ''' </summary>
    Public Function get_fecha_hora_actual_Str() As String
        get_fecha_hora_actual_Str = Format(Microsoft.VisualBasic.DateAndTime.DatePart(DateInterval.Day, Microsoft.VisualBasic.DateAndTime.Now), "00") & "/" & _
               Format(Microsoft.VisualBasic.DateAndTime.DatePart(DateInterval.Month, Microsoft.VisualBasic.DateAndTime.Now), "00") & "/" & _
               Format(Microsoft.VisualBasic.DateAndTime.DatePart(DateInterval.Year, Microsoft.VisualBasic.DateAndTime.Now), "0000") & " " & _
               Format(Microsoft.VisualBasic.DateAndTime.DatePart(DateInterval.Hour, Microsoft.VisualBasic.DateAndTime.Now), "00") & ":" & _
               Format(Microsoft.VisualBasic.DateAndTime.DatePart(DateInterval.Minute, Microsoft.VisualBasic.DateAndTime.Now), "00") & ":" & _
               Format(Microsoft.VisualBasic.DateAndTime.DatePart(DateInterval.Second, Microsoft.VisualBasic.DateAndTime.Now), "00")
    End Function

End Class
