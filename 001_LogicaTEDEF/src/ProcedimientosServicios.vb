''' <summary>
''' Validates the fixed-width service and procedure lines of a batch file (DSER, 227 characters) one
''' at a time and keeps the results in two in-memory tables: TProcedimientos for accepted lines and
''' TError for each rule a rejected line breaks. Error codes: 96 for field 1, 97 for field 2, 98 for
''' the clinic lookup and 95 + k for a checked field k from 3 to 28.
''' </summary>
Public Class ProcedimientosServicios
    ''' <summary>
    ''' ArrErr, ArrErrCampo and ArrErrDato are parallel lists: each failing check adds one entry to
    ''' all three, so index i in each describes the same error.
    ''' </summary>
    Private ArrErr As New ArrayList
    Private ArrErrCampo As New ArrayList
    Private ArrErrDato As New ArrayList
    Private oLiq As Liquidaciones
    Private pathLog As String
    ''' <summary>
    ''' Looks diagnosis codes up with VEXISTE_DIAGNOSTICO, as for the pharmacy file.
    ''' </summary>
    Private oDiagnosticos As ProductosFarmacia

    ''' <summary>
    ''' Whether the clinic works with trama 9; it goes into n9Digitos of each error row, 1 or 0.
    ''' </summary>
    Private bTrama9 As Boolean

    ''' <summary>
    ''' Column, first position (1-based) and length of each field, in file order.
    ''' </summary>
    Private Shared ReadOnly Diseno As (Columna As String, Desde As Integer, Largo As Integer)() = {
        ("c_nro_ruc_presta_servi", 1, 11), ("c_nro_sede_presta_servi", 12, 5), ("c_nro_tip_docpago", 17, 2),
        ("c_nro_doc_pago", 19, 11), ("c_nro_correla_presta", 30, 5), ("c_nro_correla_serviproc", 35, 3),
        ("c_nro_clasi_gastos", 38, 1), ("c_cod_clasi_gastos", 39, 11), ("c_cod_resp_presta", 50, 2),
        ("c_nro_resp_presta", 52, 10), ("c_fec_proce_comple", 62, 8), ("c_cod_doc_autori_presta", 70, 2),
        ("c_nro_autoriza", 72, 15), ("i_nro_veces_servpresta", 87, 7), ("f_monto_unitario", 94, 14),
        ("f_pago_serv_comple", 108, 14), ("f_monto_cubre_servproc_comple", 122, 14), ("f_monto_nocubre_serv_comple", 136, 14),
        ("c_cod_cata_esta_proce", 150, 1), ("c_cod_diagnostico", 151, 7), ("c_cod_doc_sustenta_comple", 158, 2),
        ("c_nro_doc_sustenta_comple", 160, 11), ("c_nro_ruc_presta_serv_comple", 171, 11), ("f_nro_cancela1", 182, 14),
        ("f_nro_cancela2", 196, 14), ("c_nro_rubro_servi", 210, 2), ("c_cod_cacenla3", 212, 2),
        ("c_nro_recep_eps", 214, 14)}

    ''' <summary>
    ''' The fields of the line in progress, index 0 for field 1. A passing payment number is stored
    ''' normalized.
    ''' </summary>
    Private nCampos(Diseno.Length - 1) As String

    Private nValidaProcedimientos As Integer
    ''' <summary>
    ''' The texts of the last failing check; every error row of the line gets pDESCRIPCION.
    ''' </summary>
    Private pDESCRIPCION As String
    Private pOBSERVACIONES As String

    ''' <summary>
    ''' Both tables live as long as this object; their columns are created with their first row.
    ''' </summary>
    Private TProcedimientos As New DataTable
    Private TError As New DataTable

    ''' <summary>
    ''' A connection failure is logged to InsertarDatos.txt and rethrown, as in the other
    ''' validators.
    ''' </summary>
    Sub New(ByVal connectionString As String, ByVal pathLog As String)
        Me.pathLog = pathLog
        Try
            oDiagnosticos = New ProductosFarmacia(connectionString, pathLog)
            oLiq = New Liquidaciones(connectionString, pathLog)
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("Surgieron errores al intentar conectarse a la Base de Datos <ProcedimientosServicios.Oracle>." & ex.Message)
            sw.Close()
            sw = Nothing
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' 1 when the last line, or the whole file after ListaProcedimientos, was accepted, and 0 when
    ''' it was rejected.
    ''' </summary>
    Public Property PValidaProcedimientos() As Integer
        Get
            Return nValidaProcedimientos
        End Get
        Set(ByVal Value As Integer)
            nValidaProcedimientos = Value
        End Set
    End Property

    ''' <summary>
    ''' Records a failing check: its texts, and one entry in each of the three error lists.
    ''' </summary>
    Private Function Registrar(ByVal bValido As Boolean, ByVal sCodigo As String, ByVal iCampo As Integer, ByVal Valor As String, ByVal sDescripcion As String, ByVal sObservacion As String) As Boolean
        If Not bValido Then
            pDESCRIPCION = sDescripcion
            pOBSERVACIONES = sObservacion
            ArrErr.Add(sCodigo)
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return bValido
    End Function

    Function RucEntidadFactura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsRuc(Valor), "96", iCampo, Valor, "Número de Ruc no Valido", "Número de Ruc no Valido, debe tener 11 dígitos")
    End Function

    Function SedeFactura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsSede(Valor), "97", iCampo, Valor, "Sede No Valido", "Sede No Valido, debe tener 5 dígitos")
    End Function

    Function bExisteClinica(ByVal cRuc As String, ByVal cSede As String) As Boolean
        ' Checked through Liquidaciones, as the other validators do; a miss is recorded as code 98
        ' against field 2, with both values in pipes.
        Dim sDato As String = "RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
        Return Registrar(oLiq.bExisteClinica(cRuc, cSede), "98", 2, sDato, "La Clínica no esta registrada en la Base de Datos. " & sDato, "La Clínica no esta registrada en la Base de Datos. " & sDato)
    End Function

    Function TipoDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsTipoDocPago(Valor), "98", iCampo, Valor, "Tipo Documento Pago No Valido", "Tipo Documento de pago es diferente a '01','02','03','04','05','06','07','08'")
    End Function

    Function NumeroDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        If Not Registrar(EsNumeroDocPago(Valor), "99", iCampo, Valor, "Número Documento Pago No Valido", "Número Documento de Pago no corresponde al formato [0-9]-[0-9] de 11 caracteres") Then Return False
        nCampos(iCampo - 1) = NumeroDocPagoNormalizado(Valor)
        Return True
    End Function

    Function CorrelativoPrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsDigitos(Valor), "100", iCampo, Valor, "Correlativo de Prestación No Valido", "Correlativo de Prestación no pertenece al rango númerico [0-9]")
    End Function

    Function CorrelativoServicio(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsDigitos(Valor), "101", iCampo, Valor, "Correlativo de Servicio No Valido", "Correlativo de Servicio no pertenece al rango númerico [0-9]")
    End Function

    Function TipoClasificacionGastos(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(Not EnBlanco(Valor), "102", iCampo, Valor, "Tipo de Clasificación de Gastos No Valido", "Tipo de Clasificación de Gastos esta en blanco")
    End Function

    Function CodigoClasificacionGastos(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(Not EnBlanco(Valor), "103", iCampo, Valor, "Código de Clasificación de Gastos No Valido", "Código de Clasificación de Gastos esta en blanco")
    End Function

    Function TipoResponsablePrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(Not EnBlanco(Valor), "104", iCampo, Valor, "Tipo de Documento del Responsable No Valido", "Tipo de Documento del Responsable de la Prestación esta en blanco")
    End Function

    Function NumeroResponsablePrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(Not EnBlanco(Valor), "105", iCampo, Valor, "Número de Documento del Responsable No Valido", "Número de Documento del Responsable de la Prestación esta en blanco")
    End Function

    Function FechaProcedimiento(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsFecha(Valor), "106", iCampo, Valor, "Fecha del Procedimiento No Valida", "La Fecha del Procedimiento no corresponde al Formato AAAAMMDD")
    End Function

    Function TipoDocAutorizacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsDigitos(Valor), "107", iCampo, Valor, "Tipo de Documento de Autorización No Valido", "Tipo de Documento de Autorización no pertenece al rango númerico [0-9]")
    End Function

    ''' <summary>
    ''' Blank when the document type before it is 99 (no authorization applies), not blank otherwise.
    ''' </summary>
    Function NumeroAutorizacion(ByVal Valor As String, ByVal sTipo As String, ByVal iCampo As Integer) As Boolean
        If Trim(sTipo) = "99" Then
            Return Registrar(EnBlanco(Valor), "108", iCampo, Valor, "Nº de Autorización No Valido", "Nº de Autorización debe estar en blanco cuando el Tipo de Documento de Autorización es 99")
        End If
        Return Registrar(Not EnBlanco(Valor), "108", iCampo, Valor, "Nº de Autorización No Valido", "Nº de Autorización esta en blanco")
    End Function

    Function VecesServicio(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsCantidad(Valor), "109", iCampo, Valor, "Cantidad de Servicios No Valida", "Cantidad de Servicios no se encuentra dentro el rango numerico de [0-9]")
    End Function

    Function MontoUnitario(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsMonto(Valor), "110", iCampo, Valor, "Monto Unitario No Valido", "Monto Unitario no se encuentra dentro el rango numerico de [0-9] con dos decimales")
    End Function

    Function PagoServicio(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsMonto(Valor), "111", iCampo, Valor, "Pago del Servicio No Valido", "Pago del Servicio no se encuentra dentro el rango numerico de [0-9] con dos decimales")
    End Function

    Function MontoCubierto(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsMonto(Valor), "112", iCampo, Valor, "Monto Cubierto No Valido", "Monto Cubierto no se encuentra dentro el rango numerico de [0-9] con dos decimales")
    End Function

    Function MontoNoCubierto(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsMonto(Valor), "113", iCampo, Valor, "Monto No Cubierto No Valido", "Monto No Cubierto no se encuentra dentro el rango numerico de [0-9] con dos decimales")
    End Function

    ''' <summary>
    ''' The diagnosis is optional: a blank code passes without querying the database.
    ''' </summary>
    Function Diagnostico(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EnBlanco(Valor) OrElse oDiagnosticos.ValidaDiagnostico(Valor, 0) = 1, "115", iCampo, Valor, "Diagnostico No Valido", "Diagnostico No se encuentra registrado en la tabla Diagnosticos")
    End Function

    Function RucPrestadorComplementario(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EnBlanco(Valor) OrElse EsRuc(Valor), "118", iCampo, Valor, "Ruc del Prestador Complementario No Valido", "Ruc del Prestador Complementario debe tener 11 dígitos o estar en blanco")
    End Function

    Function Cancelado1(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsMonto(Valor), "119", iCampo, Valor, "Monto Cancelado (1) No Valido", "Monto Cancelado (1) no se encuentra dentro el rango numerico de [0-9] con dos decimales")
    End Function

    Function Cancelado2(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsMonto(Valor), "120", iCampo, Valor, "Monto Cancelado (2) No Valido", "Monto Cancelado (2) no se encuentra dentro el rango numerico de [0-9] con dos decimales")
    End Function

    ''' <summary>
    ''' Validates one line. Every check runs even after an earlier one fails, so a rejected line
    ''' reports all of its errors at once. iFila is the 1-based line number carried into the error
    ''' rows. On a short line, Mid returns a shorter or empty field past the end.
    ''' </summary>
    Function ValidarProcedimiento(ByVal Linea As String, ByVal iFila As Integer) As Boolean
        Try
            Dim SwErr As Integer = 0
            Dim i As Integer
            For i = 0 To Diseno.Length - 1
                nCampos(i) = Mid(Linea, Diseno(i).Desde, Diseno(i).Largo)
            Next

            If RucEntidadFactura(nCampos(0), 1) = False Then SwErr += 1
            If SedeFactura(nCampos(1), 2) = False Then SwErr += 1
            ' The clinic lookup runs even when the RUC or sede has already failed.
            If bExisteClinica(nCampos(0), nCampos(1)) = False Then SwErr += 1
            If TipoDocPago(nCampos(2), 3) = False Then SwErr += 1
            If NumeroDocPago(nCampos(3), 4) = False Then SwErr += 1
            If CorrelativoPrestacion(nCampos(4), 5) = False Then SwErr += 1
            If CorrelativoServicio(nCampos(5), 6) = False Then SwErr += 1
            If TipoClasificacionGastos(nCampos(6), 7) = False Then SwErr += 1
            If CodigoClasificacionGastos(nCampos(7), 8) = False Then SwErr += 1
            If TipoResponsablePrestacion(nCampos(8), 9) = False Then SwErr += 1
            If NumeroResponsablePrestacion(nCampos(9), 10) = False Then SwErr += 1
            If FechaProcedimiento(nCampos(10), 11) = False Then SwErr += 1
            If TipoDocAutorizacion(nCampos(11), 12) = False Then SwErr += 1
            If NumeroAutorizacion(nCampos(12), nCampos(11), 13) = False Then SwErr += 1
            If VecesServicio(nCampos(13), 14) = False Then SwErr += 1
            If MontoUnitario(nCampos(14), 15) = False Then SwErr += 1
            If PagoServicio(nCampos(15), 16) = False Then SwErr += 1
            If MontoCubierto(nCampos(16), 17) = False Then SwErr += 1
            If MontoNoCubierto(nCampos(17), 18) = False Then SwErr += 1
            If Diagnostico(nCampos(19), 20) = False Then SwErr += 1
            If RucPrestadorComplementario(nCampos(22), 23) = False Then SwErr += 1
            If Cancelado1(nCampos(23), 24) = False Then SwErr += 1
            If Cancelado2(nCampos(24), 25) = False Then SwErr += 1

            If SwErr = 0 Then
                ' idFactura: RUC, sede, payment type and normalized payment number joined, as the
                ' other validators build it.
                AgregarFila(TProcedimientos, Diseno.Select(Function(d) d.Columna).ToArray, nCampos, nCampos(0) & nCampos(1) & nCampos(2) & nCampos(3))
                PValidaProcedimientos = 1
            Else
                ' One error row per failing check: IDERROR is its 1-based position in the line and
                ' OBSERVACIONES its code.
                For i = 0 To ArrErr.Count - 1
                    EstructuraError(CStr(i + 1), nCampos(0), nCampos(1), nCampos(2), nCampos(3), Format(Now, "dd/MM/yyyy HH:mm:ss"),
                                    pDESCRIPCION, ArrErr.Item(i).ToString, CInt(Val(nCampos(4))), CInt(Val(nCampos(5))),
                                    Linea, CInt(IIf(bTrama9, 1, 0)), iFila, ArrErrCampo.Item(i), ArrErrDato.Item(i))
                Next
                PValidaProcedimientos = 0
                ArrErr.Clear()
                ArrErrCampo.Clear()
                ArrErrDato.Clear()
            End If
            Return SwErr = 0
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\ProcedimientosServicios.txt", True)
            sw.WriteLine("ValidarProcedimiento - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the live error table, not a copy, so rows added later also appear in it.
    ''' </summary>
    Public Function ListaErrores() As DataTable
        Return TError
    End Function

    ''' <summary>
    ''' Validates every line of the file at ruta and returns the accepted rows; the rejected ones go
    ''' to the table from ListaErrores. PValidaProcedimientos ends as 1 only when every line passed,
    ''' and also for an empty file.
    ''' </summary>
    Public Function ListaProcedimientos(ByVal ruta As String, ByVal bTrama9 As Boolean) As DataTable
        Dim SwOK As Boolean = True
        Dim sr As System.IO.StreamReader = Nothing
        Dim iFila As Integer = 0
        Me.bTrama9 = bTrama9
        Try
            sr = System.IO.File.OpenText(ruta)
            Dim linea As String = sr.ReadLine()
            While linea IsNot Nothing
                iFila += 1
                If ValidarProcedimiento(linea, iFila) = False Then SwOK = False
                linea = sr.ReadLine()
            End While
            PValidaProcedimientos = CInt(IIf(SwOK, 1, 0))
            Return TProcedimientos
        Catch ex As Exception
            PValidaProcedimientos = 0
            Dim sw As New System.IO.StreamWriter(pathLog & "\ProcedimientosServicios.txt", True)
            sw.WriteLine("ListaProcedimientos - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        Finally
            If sr IsNot Nothing Then sr.Close()
        End Try
    End Function

    ''' <summary>
    ''' Appends one error row to TError, with the parameters of the other validators' EstructuraError.
    ''' </summary>
    Sub EstructuraError(ByVal IDERROR As String, ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal C_NRO_TIP_DOCPAGO As String, ByVal IDFACTURA As String, ByVal FECHAREGISTRO As String, ByVal DESCRIPCION As String, ByVal OBSERVACIONES As String, ByVal C_NRO_CORRE_PRESTA As Integer, ByVal C_NRO_CORRE_ATE As Integer, ByVal sLinea As String, ByVal n9Digitos As Integer, ByVal iFila As Integer, ByVal iCampo As Integer, ByVal sDato As String)
        AgregarError(TError, IDERROR, C_NRO_RUC_PRESTA_SERVI, C_NRO_SEDE_PRESTA_SERVI, C_NRO_TIP_DOCPAGO, IDFACTURA, FECHAREGISTRO, DESCRIPCION, OBSERVACIONES, C_NRO_CORRE_PRESTA, C_NRO_CORRE_ATE, sLinea, n9Digitos, iFila, iCampo, sDato)
    End Sub

End Class
