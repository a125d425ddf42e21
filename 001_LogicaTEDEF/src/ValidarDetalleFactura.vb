''' <summary>
''' Validates the fixed-width detail lines of a batch file (DATE, 363 characters) one at a time and
''' keeps the results in two in-memory tables: TDetalle for accepted lines and TError for each rule
''' a rejected line breaks. Error codes: 28 for field 1, 29 for field 2, 30 for the clinic lookup
''' and 28 + k for a checked field k from 3 to 41, so the authorization number (field 11) reports 39.
''' </summary>
Public Class ValidarDetalleFactura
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
    ''' Whether the clinic works with trama 9; it goes into n9Digitos of each error row, 1 or 0.
    ''' </summary>
    Private bTrama9 As Boolean

    ''' <summary>
    ''' Column, first position (1-based) and length of each field, in file order.
    ''' </summary>
    Private Shared ReadOnly Diseno As (Columna As String, Desde As Integer, Largo As Integer)() = {
        ("C_NRO_RUC_PRESTA_SERVI", 1, 11), ("C_NRO_SEDE_PRESTA_SERVI", 12, 5), ("C_NRO_TIP_DOCPAGO", 17, 2),
        ("C_NRO_DOC_PAGO", 19, 11), ("I_NRO_CORRELA_PRESTA", 30, 5), ("C_COD_ENTI_VINCU", 35, 2),
        ("C_COD_SEGURO_PACI", 37, 10), ("C_NRO_TIP_AFILIA", 47, 1), ("C_NRO_HISTO_CLINI", 48, 10),
        ("C_COD_DOC_AUTORI_PRESTA", 58, 2), ("C_NRO_DOC_AUTORI_PRESTA", 60, 15), ("C_COD_DOC_AUTORIPRESTA_SEGUN", 75, 2),
        ("C_NRO_DOC_AUTORIPRESTA_SEGUN", 77, 15), ("C_NRO_AUTOGENERA_AUTORI", 92, 15), ("C_CODTIP_SERV_PRESTA", 107, 2),
        ("C_CODTIP_ORI_SERV_PRESTA", 109, 2), ("C_NRO_CLASI_PRESTA", 111, 1), ("C_CODTIP_COBERTURA", 112, 1),
        ("C_COD_COBERTURA", 113, 6), ("C_FEC_INI_PRESTA", 119, 8), ("C_HORA_INI_PRESTA", 127, 6),
        ("C_COD_RESP_PRESTA", 133, 2), ("C_NRO_RESP_PRESTA", 135, 10), ("C_COD_ESPECIALIDAD", 145, 3),
        ("C_NRO_RUC_ENTI_REFE", 148, 11), ("C_FEC_TRANSFERENCIA", 159, 8), ("C_CODTIP_HOSPI", 167, 1),
        ("C_FEC_ING_HOSPI", 168, 8), ("C_FEC_EGRE_HOSPI", 176, 8), ("C_CODTIP_EGRE_HOSPI", 184, 1),
        ("I_NRO_DIAS_ESTANCIA", 185, 3), ("F_PAGO_FIJO", 188, 14), ("F_PAGO_VARIABLE", 202, 14),
        ("F_MONTOS_CUBIERTOS", 216, 14), ("C_NRO_RUC_PROVE", 230, 11), ("C_NRO_SEDE_PROVE", 241, 5),
        ("C_COD_PRESTA_ORIGEN", 246, 2), ("C_NRO_RUC_ORIGEN_PRESTA", 248, 11), ("C_COD_SEDE_ORIGEN_PRESTA", 259, 5),
        ("F_MONTO_PRE_PACTADO", 264, 14), ("C_APATERNO_PACI", 278, 20), ("C_AMATERNO_PACI", 298, 20),
        ("C_NOMBRES_PACI", 318, 20), ("C_NRO_ESTA_PACI", 338, 1), ("C_FEC_NACI_PACI", 339, 8),
        ("C_NRO_SEXO", 347, 1), ("C_COD_FILIACION", 348, 2), ("C_NRO_RECEPCION", 350, 14)}

    ''' <summary>
    ''' The fields of the line in progress, index 0 for field 1. A passing payment number is stored
    ''' normalized.
    ''' </summary>
    Private nCampos(Diseno.Length - 1) As String

    Private nValidaDetalleFactura As Integer
    ''' <summary>
    ''' The texts of the last failing check; every error row of the line gets pDESCRIPCION.
    ''' </summary>
    Private pDESCRIPCION As String
    Private pOBSERVACIONES As String

    ''' <summary>
    ''' Both tables live as long as this object; their columns are created with their first row.
    ''' </summary>
    Private TDetalle As New DataTable
    Private TError As New DataTable

    ''' <summary>
    ''' A connection failure is logged to InsertarDatos.txt and rethrown, as in the other
    ''' validators.
    ''' </summary>
    Sub New(ByVal connectionString As String, ByVal pathLog As String)
        Me.pathLog = pathLog
        Try
            oLiq = New Liquidaciones(connectionString, pathLog)
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("Surgieron errores al intentar conectarse a la Base de Datos <ValidarDetalleFactura.Oracle>." & ex.Message)
            sw.Close()
            sw = Nothing
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' 1 when the last line, or the whole file after ListaDetalleFactura, was accepted, and 0 when
    ''' it was rejected. ValidaInserta and Inserta set it to 0 when the rows of one voucher carry
    ''' different authorization numbers.
    ''' </summary>
    Public Property PValidaDetalleFactura() As Integer
        Get
            Return nValidaDetalleFactura
        End Get
        Set(ByVal Value As Integer)
            nValidaDetalleFactura = Value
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
        Return Registrar(EsRuc(Valor), "28", iCampo, Valor, "Número de Ruc no Valido", "Número de Ruc no Valido, debe tener 11 dígitos")
    End Function

    Function SedeFactura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsSede(Valor), "29", iCampo, Valor, "Sede No Valido", "Sede No Valido, debe tener 5 dígitos")
    End Function

    Function bExisteClinica(ByVal cRuc As String, ByVal cSede As String) As Boolean
        ' Checked through Liquidaciones, as the other validators do; a miss is recorded as code 30
        ' against field 2, with both values in pipes.
        Dim sDato As String = "RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
        Return Registrar(oLiq.bExisteClinica(cRuc, cSede), "30", 2, sDato, "La Clínica no esta registrada en la Base de Datos. " & sDato, "La Clínica no esta registrada en la Base de Datos. " & sDato)
    End Function

    Function TipoDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsTipoDocPago(Valor), "31", iCampo, Valor, "Tipo Documento Pago No Valido", "Tipo Documento de pago es diferente a '01','02','03','04','05','06','07','08'")
    End Function

    Function NumeroDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        If Not Registrar(EsNumeroDocPago(Valor), "32", iCampo, Valor, "Número Documento Pago No Valido", "Número Documento de Pago no corresponde al formato [0-9]-[0-9] de 11 caracteres") Then Return False
        nCampos(iCampo - 1) = NumeroDocPagoNormalizado(Valor)
        Return True
    End Function

    Function CorrelativoPrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsDigitos(Valor), "33", iCampo, Valor, "Correlativo de Prestación No Valido", "Correlativo de Prestación no pertenece al rango númerico [0-9]")
    End Function

    Function CodigoEntidadVinculada(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(Not EnBlanco(Valor), "34", iCampo, Valor, "Código de Entidad Vinculada No Valido", "Código de Entidad Vinculada esta en blanco")
    End Function

    Function CodigoSeguroPaciente(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(Not EnBlanco(Valor), "35", iCampo, Valor, "Código de Asegurado No Valido", "Código de Asegurado del Paciente esta en blanco")
    End Function

    Function TipoAfiliacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(Not EnBlanco(Valor), "36", iCampo, Valor, "Tipo de Afiliación No Valido", "Tipo de Afiliación esta en blanco")
    End Function

    Function HistoriaClinica(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(Not EnBlanco(Valor), "37", iCampo, Valor, "Número de Historia Clínica No Valido", "Número de Historia Clínica esta en blanco")
    End Function

    Function TipoDocAutorizacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsDigitos(Valor), "38", iCampo, Valor, "Tipo de Documento de Autorización No Valido", "Tipo de Documento de Autorización no pertenece al rango númerico [0-9]")
    End Function

    ''' <summary>
    ''' Blank when the document type before it is 99 (no authorization applies), not blank otherwise.
    ''' </summary>
    Function NumeroDocAutorizacion(ByVal Valor As String, ByVal sTipo As String, ByVal iCampo As Integer) As Boolean
        If Trim(sTipo) = "99" Then
            Return Registrar(EnBlanco(Valor), "39", iCampo, Valor, "Nº de Autorización No Valido", "Nº de Autorización debe estar en blanco cuando el Tipo de Documento de Autorización es 99")
        End If
        Return Registrar(Not EnBlanco(Valor), "39", iCampo, Valor, "Nº de Autorización No Valido", "Nº de Autorización esta en blanco")
    End Function

    Function TipoDocAutorizacionSegundo(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EnBlanco(Valor) OrElse EsDigitos(Valor), "40", iCampo, Valor, "Tipo de Documento de Autorización (segundo) No Valido", "Tipo de Documento de Autorización (segundo) no pertenece al rango númerico [0-9]")
    End Function

    Function TipoServicioPrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(Not EnBlanco(Valor), "43", iCampo, Valor, "Tipo de Servicio de la Prestación No Valido", "Tipo de Servicio de la Prestación esta en blanco")
    End Function

    Function TipoOrigenServicio(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(Not EnBlanco(Valor), "44", iCampo, Valor, "Tipo de Origen del Servicio No Valido", "Tipo de Origen del Servicio esta en blanco")
    End Function

    Function ClasificacionPrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(Not EnBlanco(Valor), "45", iCampo, Valor, "Clasificación de la Prestación No Valida", "Clasificación de la Prestación esta en blanco")
    End Function

    Function TipoCobertura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(Not EnBlanco(Valor), "46", iCampo, Valor, "Tipo de Cobertura No Valido", "Tipo de Cobertura esta en blanco")
    End Function

    Function CodigoCobertura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(Not EnBlanco(Valor), "47", iCampo, Valor, "Código de Cobertura No Valido", "Código de Cobertura esta en blanco")
    End Function

    Function FechaInicioPrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsFecha(Valor), "48", iCampo, Valor, "Fecha de Inicio de la Prestación No Valida", "La Fecha de Inicio de la Prestación no corresponde al Formato AAAAMMDD")
    End Function

    Function HoraInicioPrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsHora(Valor), "49", iCampo, Valor, "Hora de Inicio de la Prestación No Valida", "La Hora de Inicio de la Prestación no corresponde al Formato HHMMSS")
    End Function

    Function TipoResponsablePrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(Not EnBlanco(Valor), "50", iCampo, Valor, "Tipo de Documento del Responsable No Valido", "Tipo de Documento del Responsable de la Prestación esta en blanco")
    End Function

    Function NumeroResponsablePrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(Not EnBlanco(Valor), "51", iCampo, Valor, "Número de Documento del Responsable No Valido", "Número de Documento del Responsable de la Prestación esta en blanco")
    End Function

    Function RucEntidadReferencia(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EnBlanco(Valor) OrElse EsRuc(Valor), "53", iCampo, Valor, "Ruc de la Entidad de Referencia No Valido", "Ruc de la Entidad de Referencia debe tener 11 dígitos o estar en blanco")
    End Function

    Function FechaTransferencia(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EnBlanco(Valor) OrElse EsFecha(Valor), "54", iCampo, Valor, "Fecha de Transferencia No Valida", "La Fecha de Transferencia no corresponde al Formato AAAAMMDD")
    End Function

    Function FechaIngresoHospitalizacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EnBlanco(Valor) OrElse EsFecha(Valor), "56", iCampo, Valor, "Fecha de Ingreso Hospitalario No Valida", "La Fecha de Ingreso Hospitalario no corresponde al Formato AAAAMMDD")
    End Function

    Function FechaEgresoHospitalizacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EnBlanco(Valor) OrElse EsFecha(Valor), "57", iCampo, Valor, "Fecha de Egreso Hospitalario No Valida", "La Fecha de Egreso Hospitalario no corresponde al Formato AAAAMMDD")
    End Function

    Function DiasEstancia(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EnBlanco(Valor) OrElse EsDigitos(Valor), "59", iCampo, Valor, "Días de Estancia No Validos", "Días de Estancia no pertenece al rango númerico [0-9]")
    End Function

    Function PagoFijo(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsMonto(Valor), "60", iCampo, Valor, "Pago Fijo No Valido", "Pago Fijo no se encuentra dentro el rango numerico de [0-9] con dos decimales")
    End Function

    Function PagoVariable(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsMonto(Valor), "61", iCampo, Valor, "Pago Variable No Valido", "Pago Variable no se encuentra dentro el rango numerico de [0-9] con dos decimales")
    End Function

    Function MontosCubiertos(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsMonto(Valor), "62", iCampo, Valor, "Montos Cubiertos No Validos", "Montos Cubiertos no se encuentra dentro el rango numerico de [0-9] con dos decimales")
    End Function

    Function RucProveedor(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EnBlanco(Valor) OrElse EsRuc(Valor), "63", iCampo, Valor, "Ruc del Proveedor No Valido", "Ruc del Proveedor debe tener 11 dígitos o estar en blanco")
    End Function

    Function SedeProveedor(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EnBlanco(Valor) OrElse EsSede(Valor), "64", iCampo, Valor, "Sede del Proveedor No Valida", "Sede del Proveedor debe tener 5 dígitos o estar en blanco")
    End Function

    Function RucOrigenPrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EnBlanco(Valor) OrElse EsRuc(Valor), "66", iCampo, Valor, "Ruc de Origen de la Prestación No Valido", "Ruc de Origen de la Prestación debe tener 11 dígitos o estar en blanco")
    End Function

    Function SedeOrigenPrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EnBlanco(Valor) OrElse EsSede(Valor), "67", iCampo, Valor, "Sede de Origen de la Prestación No Valida", "Sede de Origen de la Prestación debe tener 5 dígitos o estar en blanco")
    End Function

    Function MontoPrePactado(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(EsMonto(Valor), "68", iCampo, Valor, "Monto Pre Pactado No Valido", "Monto Pre Pactado no se encuentra dentro el rango numerico de [0-9] con dos decimales")
    End Function

    Function ApellidoPaterno(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Return Registrar(Not EnBlanco(Valor), "69", iCampo, Valor, "Apellido Paterno del Paciente No Valido", "Apellido Paterno del Paciente esta en blanco")
    End Function

    ''' <summary>
    ''' Validates one line. Every check runs even after an earlier one fails, so a rejected line
    ''' reports all of its errors at once. iFila is the 1-based line number carried into the error
    ''' rows. On a short line, Mid returns a shorter or empty field past the end.
    ''' </summary>
    Function ValidarDetalle(ByVal Linea As String, ByVal iFila As Integer) As Boolean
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
            If CodigoEntidadVinculada(nCampos(5), 6) = False Then SwErr += 1
            If CodigoSeguroPaciente(nCampos(6), 7) = False Then SwErr += 1
            If TipoAfiliacion(nCampos(7), 8) = False Then SwErr += 1
            If HistoriaClinica(nCampos(8), 9) = False Then SwErr += 1
            If TipoDocAutorizacion(nCampos(9), 10) = False Then SwErr += 1
            If NumeroDocAutorizacion(nCampos(10), nCampos(9), 11) = False Then SwErr += 1
            If TipoDocAutorizacionSegundo(nCampos(11), 12) = False Then SwErr += 1
            If TipoServicioPrestacion(nCampos(14), 15) = False Then SwErr += 1
            If TipoOrigenServicio(nCampos(15), 16) = False Then SwErr += 1
            If ClasificacionPrestacion(nCampos(16), 17) = False Then SwErr += 1
            If TipoCobertura(nCampos(17), 18) = False Then SwErr += 1
            If CodigoCobertura(nCampos(18), 19) = False Then SwErr += 1
            If FechaInicioPrestacion(nCampos(19), 20) = False Then SwErr += 1
            If HoraInicioPrestacion(nCampos(20), 21) = False Then SwErr += 1
            If TipoResponsablePrestacion(nCampos(21), 22) = False Then SwErr += 1
            If NumeroResponsablePrestacion(nCampos(22), 23) = False Then SwErr += 1
            If RucEntidadReferencia(nCampos(24), 25) = False Then SwErr += 1
            If FechaTransferencia(nCampos(25), 26) = False Then SwErr += 1
            If FechaIngresoHospitalizacion(nCampos(27), 28) = False Then SwErr += 1
            If FechaEgresoHospitalizacion(nCampos(28), 29) = False Then SwErr += 1
            If DiasEstancia(nCampos(30), 31) = False Then SwErr += 1
            If PagoFijo(nCampos(31), 32) = False Then SwErr += 1
            If PagoVariable(nCampos(32), 33) = False Then SwErr += 1
            If MontosCubiertos(nCampos(33), 34) = False Then SwErr += 1
            If RucProveedor(nCampos(34), 35) = False Then SwErr += 1
            If SedeProveedor(nCampos(35), 36) = False Then SwErr += 1
            If RucOrigenPrestacion(nCampos(37), 38) = False Then SwErr += 1
            If SedeOrigenPrestacion(nCampos(38), 39) = False Then SwErr += 1
            If MontoPrePactado(nCampos(39), 40) = False Then SwErr += 1
            If ApellidoPaterno(nCampos(40), 41) = False Then SwErr += 1

            If SwErr = 0 Then
                ' idFactura: RUC, sede, payment type and normalized payment number joined, as the
                ' other validators build it.
                AgregarFila(TDetalle, Diseno.Select(Function(d) d.Columna).ToArray, nCampos, nCampos(0) & nCampos(1) & nCampos(2) & nCampos(3))
                PValidaDetalleFactura = 1
            Else
                ' One error row per failing check: IDERROR is its 1-based position in the line and
                ' OBSERVACIONES its code.
                For i = 0 To ArrErr.Count - 1
                    EstructuraError(CStr(i + 1), nCampos(0), nCampos(1), nCampos(2), nCampos(3), Format(Now, "dd/MM/yyyy HH:mm:ss"),
                                    pDESCRIPCION, ArrErr.Item(i).ToString, CInt(Val(nCampos(4))), 0,
                                    Linea, CInt(IIf(bTrama9, 1, 0)), iFila, ArrErrCampo.Item(i), ArrErrDato.Item(i))
                Next
                PValidaDetalleFactura = 0
                ArrErr.Clear()
                ArrErrCampo.Clear()
                ArrErrDato.Clear()
            End If
            Return SwErr = 0
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\ValidarDetalleFactura.txt", True)
            sw.WriteLine("ValidarDetalle - Error: " & ex.Message)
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
    ''' to the table from ListaErrores. PValidaDetalleFactura ends as 1 only when every line passed,
    ''' and also for an empty file.
    ''' </summary>
    Public Function ListaDetalleFactura(ByVal ruta As String, ByVal bTrama9 As Boolean) As DataTable
        Dim SwOK As Boolean = True
        Dim sr As System.IO.StreamReader = Nothing
        Dim iFila As Integer = 0
        Me.bTrama9 = bTrama9
        Try
            sr = System.IO.File.OpenText(ruta)
            Dim linea As String = sr.ReadLine()
            While linea IsNot Nothing
                iFila += 1
                If ValidarDetalle(linea, iFila) = False Then SwOK = False
                linea = sr.ReadLine()
            End While
            PValidaDetalleFactura = CInt(IIf(SwOK, 1, 0))
            Return TDetalle
        Catch ex As Exception
            PValidaDetalleFactura = 0
            Dim sw As New System.IO.StreamWriter(pathLog & "\ValidarDetalleFactura.txt", True)
            sw.WriteLine("ListaDetalleFactura - Error: " & ex.Message)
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
    Public Sub EstructuraError(ByVal IDERROR As String, ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal C_NRO_TIP_DOCPAGO As String, ByVal IDFACTURA As String, ByVal FECHAREGISTRO As String, ByVal DESCRIPCION As String, ByVal OBSERVACIONES As String, ByVal C_NRO_CORRE_PRESTA As Integer, ByVal C_NRO_CORRE_ATE As Integer, ByVal sLinea As String, ByVal n9Digitos As Integer, ByVal iFila As Integer, ByVal iCampo As Integer, ByVal sDato As String)
        AgregarError(TError, IDERROR, C_NRO_RUC_PRESTA_SERVI, C_NRO_SEDE_PRESTA_SERVI, C_NRO_TIP_DOCPAGO, IDFACTURA, FECHAREGISTRO, DESCRIPCION, OBSERVACIONES, C_NRO_CORRE_PRESTA, C_NRO_CORRE_ATE, sLinea, n9Digitos, iFila, iCampo, sDato)
    End Sub

End Class
