Imports LogicaTEDEF

''' <summary>
''' The rules of the detail (DATE) and procedure (DSER) validators and of AdminErrores, called as
''' ValidaInserta and Inserta call them, against the stand-in database.
''' </summary>
Public Class ValidadoresTests
    ''' <summary>
    ''' Same folder as LibreriaTests uses; CreateDirectory returns it when it already exists.
    ''' </summary>
    Private Shared ReadOnly Carpeta As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "tedef-pruebas")).FullName

    Private Shared Function Archivo(ByVal lineas As String()) As String
        ' A new GUID name per call keeps the lines of different tests and theory cases apart.
        Dim ruta As String = IO.Path.Combine(Carpeta, Guid.NewGuid().ToString & ".txt")
        IO.File.WriteAllLines(ruta, lineas)
        Return ruta
    End Function

    ''' <summary>
    ''' The (code, field) pairs of the error rows, in order.
    ''' </summary>
    Private Shared Function Codigos(ByVal errores As DataTable) As String()
        ' Code 48 on field 20 gives "48@20", the same form InlineData lists split on spaces.
        Return errores.Rows.Cast(Of DataRow).Select(Function(r) r("OBSERVACIONES").ToString & "@" & r("iCampo").ToString).ToArray
    End Function

    <Fact>
    Public Sub UnaLineaDeDetalleValidaQuedaConSuIdFactura()
        Dim v As New ValidarDetalleFactura(Conexion, Carpeta)
        Dim detalle As DataTable = v.ListaDetalleFactura(Archivo({Date_("001-0001234")}), False)

        Assert.Equal(1, v.PValidaDetalleFactura)
        Assert.Equal(0, v.ListaErrores().Rows.Count)
        ' "001-0001234" is normalized to "1-1234" by dropping each part's leading zeros. idFactura
        ' puts RUC, sede and document type "01" before it.
        Assert.Equal(Ruc & Sede & "01" & "1-1234", detalle.Rows(0)("idFactura"))
        Assert.Equal("1-1234", detalle.Rows(0)("C_NRO_DOC_PAGO"))
        Assert.Equal("AUT000000012345", detalle.Rows(0)("C_NRO_DOC_AUTORI_PRESTA"))
    End Sub

    ''' <summary>
    ''' Each case overwrites one DATE field and expects its codes in order. A malformed RUC in field
    ''' 1 gives 28@1 and also 30@2, the same code that sede "00009" gives.
    ''' </summary>
    <Theory>
    <InlineData(1, "2010000000A", "28@1 30@2")>
    <InlineData(2, "0001 ", "29@2")>
    <InlineData(2, "00009", "30@2")>
    <InlineData(3, "09", "31@3")>
    <InlineData(4, "00100012345", "32@4")>
    <InlineData(5, "0000A", "33@5")>
    <InlineData(12, "A1", "40@12")>
    <InlineData(7, "", "35@7")>
    <InlineData(20, "20260230", "48@20")>
    <InlineData(21, "236000", "49@21")>
    <InlineData(26, "2026011", "54@26")>
    <InlineData(32, "      100.000", "60@32")>
    <InlineData(25, "123", "53@25")>
    <InlineData(36, "12", "64@36")>
    <InlineData(11, "", "39@11")>
    Public Sub CadaReglaDelDetalleDaSuCodigo(ByVal campo As Integer, ByVal valor As String, ByVal esperados As String)
        Dim v As New ValidarDetalleFactura(Conexion, Carpeta)
        v.ListaDetalleFactura(Archivo({Date_("001-0001234", New Dictionary(Of Integer, String) From {{campo, valor}})}), True)

        Assert.Equal(0, v.PValidaDetalleFactura)
        Assert.Equal(esperados.Split(" "c), Codigos(v.ListaErrores()))
        ' Every one of these single-field cases expects n9Digitos 1 and iFila 1, the file's first
        ' line.
        Assert.Equal(1, v.ListaErrores().Rows(0)("n9Digitos"))
        Assert.Equal(1, v.ListaErrores().Rows(0)("iFila"))
    End Sub

    <Fact>
    Public Sub ConCodigo99ElNumeroDeAutorizacionDebeEstarEnBlanco()
        Dim v As New ValidarDetalleFactura(Conexion, Carpeta)
        ' Both lines set field 10 to "99". A blank field 11 passes, while "AUT1" is rejected.
        Dim detalle As DataTable = v.ListaDetalleFactura(Archivo({
            Date_("001-0000001", New Dictionary(Of Integer, String) From {{10, "99"}, {11, ""}}),
            Date_("001-0000002", New Dictionary(Of Integer, String) From {{10, "99"}, {11, "AUT1"}})}), False)

        Assert.Equal(1, detalle.Rows.Count)
        Assert.Equal({"39@11"}, Codigos(v.ListaErrores()))
        Assert.Equal(2, v.ListaErrores().Rows(0)("iFila"))
        Assert.Equal(0, v.ListaErrores().Rows(0)("n9Digitos"))
    End Sub

    <Theory>
    <InlineData(14, "  1,5  ", "109@14")>
    <InlineData(20, "Z99", "115@20")>
    <InlineData(15, "     50.0", "110@15")>
    <InlineData(1, "2010000000A", "96@1 98@2")>
    Public Sub CadaReglaDeLosProcedimientosDaSuCodigo(ByVal campo As Integer, ByVal valor As String, ByVal esperados As String)
        Dim v As New ProcedimientosServicios(Conexion, Carpeta)
        v.ListaProcedimientos(Archivo({Dser("001-0001234", New Dictionary(Of Integer, String) From {{campo, valor}})}), False)

        Assert.Equal(0, v.PValidaProcedimientos)
        Assert.Equal(esperados.Split(" "c), Codigos(v.ListaErrores()))
    End Sub

    <Fact>
    Public Sub UnaLineaDeProcedimientosValidaQuedaConSuIdFactura()
        Dim v As New ProcedimientosServicios(Conexion, Carpeta)
        ' The second line has another document and a blank field 20 yet raises no error, and each
        ' line gets its own idFactura.
        Dim procedimientos As DataTable = v.ListaProcedimientos(Archivo({Dser("001-0001234"), Dser("002-0000010", New Dictionary(Of Integer, String) From {{20, ""}})}), False)

        Assert.Equal(1, v.PValidaProcedimientos)
        Assert.Equal({Ruc & Sede & "01" & "1-1234", Ruc & Sede & "01" & "2-10"}, procedimientos.Rows.Cast(Of DataRow).Select(Function(r) r("idFactura").ToString).ToArray)
    End Sub

    ''' <summary>
    ''' A bad field of a DFAC, DDIA, DFAR or DDEN line gives its code, and the valid line after it is
    ''' still read.
    ''' </summary>
    <Theory>
    <InlineData("DFAC", 1, "2026AB01", "1@1")>
    <InlineData("DFAC", 2, "250000", "2@2")>
    <InlineData("DFAC", 9, "00100012345", "10@9")>
    <InlineData("DDIA", 4, "00100012345", "91@4")>
    <InlineData("DDIA", 5, "ABCDE", "92@5")>
    <InlineData("DDIA", 5, "0000A", "92@5")>
    <InlineData("DFAR", 4, "00100012345", "74@4")>
    <InlineData("DFAR", 6, "0A1", "76@6")>
    <InlineData("DDEN", 4, "00100012345", "135@4")>
    <InlineData("DDEN", 5, "ABC", "136@5")>
    Public Sub UnCampoMalFormadoDaSuCodigoYElArchivoSigue(ByVal tipo As String, ByVal campo As Integer, ByVal valor As String, ByVal esperados As String)
        Dim campos As New Dictionary(Of Integer, String) From {{campo, valor}}
        Dim validas As DataTable, errores As DataTable
        ' Each file type has its own reader, but all of them expose ListaErrores with the
        ' OBSERVACIONES and iCampo columns Codigos reads.
        Select Case tipo
            Case "DFAC"
                Dim v As New ValidarFactura(Conexion, Carpeta)
                ' The bad line comes first and a valid one with the next document number follows,
                ' so exactly one row must be left.
                validas = v.ListaFactura(Archivo({Dfac("001-0001234", campos), Dfac("001-0001235")}))
                errores = v.ListaErrores()
            Case "DDIA"
                Dim v As New Diagnosticos(Conexion, Carpeta)
                validas = v.ListaDiagnostico(Archivo({Ddia("001-0001234", campos), Ddia("001-0001235")}))
                errores = v.ListaErrores()
            Case "DFAR"
                Dim v As New ProductosFarmacia(Conexion, Carpeta)
                validas = v.ListaProductos(Archivo({Dfar("001-0001234", campos), Dfar("001-0001235")}))
                errores = v.ListaErrores()
            Case Else
                Dim v As New ServicioOdontologico(Conexion, Carpeta)
                validas = v.ListaServicosOdontologicos(Archivo({Dden("001-0001234", campos), Dden("001-0001235")}))
                errores = v.ListaErrores()
        End Select

        Assert.Equal(esperados.Split(" "c), Codigos(errores))
        Assert.Equal(1, validas.Rows.Count)
    End Sub

    ''' <summary>
    ''' Mode 02: prepactado plus IGV equal to the total in cents, the send date kept apart from the
    ''' period start date.
    ''' </summary>
    <Fact>
    Public Sub UnaFacturaPrepactadaSumaEnCentimosYGuardaSuFechaDeEnvio()
        Dim v As New ValidarFactura(Conexion, Carpeta)
        ' Fields 15 and 18 (0.10 + 0.20) must equal field 19 (0.30). As doubles, 0.1 + 0.2 gives
        ' 0.30000000000000004, so this passes only when compared in cents.
        Dim facturas As DataTable = v.ListaFactura(Archivo({Dfac("001-0001234", New Dictionary(Of Integer, String) From {
            {12, "02"}, {14, "20261101"}, {15, "          0.10"}, {18, "          0.20"}, {19, "          0.30"}})}))

        Assert.Equal(1, v.PValidaFactura)
        ' D_FEC_ENVIO must keep field 1 as given, even though field 14 now holds a different date.
        Assert.Equal("20261201", facturas.Rows(0)("D_FEC_ENVIO"))
    End Sub

    <Fact>
    Public Sub ConReferenciaElIgvEnBlancoCuentaComoCero()
        Dim v As New ValidarFactura(Conexion, Carpeta)
        ' IGV in field 18 is blank and the total in field 19 equals field 15, so 100 + 0 = 100
        ' holds only if blank is read as 0. Field 20 "E" and field 21 give the reference.
        v.ListaFactura(Archivo({Dfac("001-0001234", New Dictionary(Of Integer, String) From {
            {18, ""}, {19, "        100.00"}, {20, "E"}, {21, "001-0000001"}})}))

        Assert.Equal(1, v.PValidaFactura)
    End Sub

    <Fact>
    Public Sub AdminErroresGuardaLosErroresDelLote()
        ' No connection or folder is needed. Rows keep the order of the EstructuraError calls,
        ' with the code in IDERROR and the text in DESCRIPCION.
        Dim e As New AdminErrores
        e.EstructuraError("01", "NO EXISTE TRAMA Factura (DFAC TXT).")
        e.EstructuraError("02", "LA TRAMA Factura NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DFAC TXT)")

        Dim t As DataTable = e.ListaErrores()
        Assert.Equal({"01", "02"}, t.Rows.Cast(Of DataRow).Select(Function(r) r("IDERROR").ToString).ToArray)
        Assert.Equal("NO EXISTE TRAMA Factura (DFAC TXT).", t.Rows(0)("DESCRIPCION"))
    End Sub
End Class
