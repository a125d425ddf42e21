Imports LogicaTEDEF

''' <summary>
''' The library's public calls that no page makes, against the stand-in database: each checks the
''' answer the stand-in computed from the data the test put in.
''' </summary>
Public Class LibreriaTests
    ''' <summary>
    ''' Both test classes use this same temp folder. CreateDirectory returns the existing folder
    ''' when it is already there.
    ''' </summary>
    Private Shared ReadOnly Carpeta As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "tedef-pruebas")).FullName

    ''' <summary>
    ''' Puts in one invoice of the seed clinic with a new number, its lot 0000001 of type 01, and
    ''' returns the normalized number.
    ''' </summary>
    Private Shared Function NuevaFactura() As String
        ' The '1-' plus seven digits form is what the readers make of a '001-' document with
        ' leading zeros dropped (see UnaLineaDeDetalleValidaQuedaConSuIdFactura).
        Dim doc As String = "1-" & NuevoLote()
        ' Lot type, lot, document type and payment mechanism are fixed, so calls that must reach
        ' this row pass '01', '0000001' and '01'.
        Valor("insert into cot_tedef_factura (c_nro_tipo_lote, c_nro_lote, c_nro_ruc_presta_servi, c_nro_sede_presta_servi, c_nro_tip_docpago, c_nro_doc_pago, c_nro_mecapago) values ('01', '0000001', @p0, @p1, '01', @p2, '01')", Ruc, Sede, doc)
        Return doc
    End Function

    <Fact>
    Public Sub LasListasDeLiquidacionesLeenSusTablas()
        Dim l As New Liquidaciones(Conexion, Carpeta)

        Dim clinicas As DataTable = l.ListaClinica()
        ' Rows are compared in the order the query returns them, as IDCLINICA|NOMBRECLINICA.
        Assert.Equal({"1|Clinica San Borja", "2|Clinica Miraflores"}, clinicas.Rows.Cast(Of DataRow).Select(Function(r) r("IDCLINICA").ToString & "|" & r("NOMBRECLINICA").ToString).ToArray)
        Dim tipos As DataTable = l.ListaTipoDocumento()
        ' Sorted before comparing, so only the set of codes is checked, not the order of the rows.
        Assert.Equal({"01", "02", "03", "04", "05", "06", "07", "08"}, tipos.Rows.Cast(Of DataRow).Select(Function(r) r("IDNRODOC").ToString).OrderBy(Function(t) t).ToArray)
        ' ListaDetalles runs the select text it is given; the column is then read by its
        ' upper-case name RUC.
        Dim detalles As DataTable = l.ListaDetalles("select ruc, nombreclinica from clinica where idclinica = 2")
        Assert.Equal("20100000002", detalles.Rows(0)("RUC"))
    End Sub

    <Fact>
    Public Sub ActualizaFacturaEInsertaRutaGuardanLoQueReciben()
        Dim doc As String = NuevaFactura()
        Dim l As New Liquidaciones(Conexion, Carpeta)

        ' All key values match the row NuevaFactura inserted, so state 3 and its observation are
        ' expected to be written.
        l.ActualizaFactura(3, "Observada por auditoria", "01", "0000001", Ruc, Sede, "01", doc)
        Assert.Equal("3|Observada por auditoria", Valor("select i_nro_estado || '|' || c_observacion from cot_tedef_factura where c_nro_doc_pago = @p0", doc))
        ' Same document but lot 0000002 matches no row, so the earlier state 3 must remain.
        l.ActualizaFactura(4, "Otro lote", "01", "0000002", Ruc, Sede, "01", doc)
        Assert.Equal(3, Valor("select i_nro_estado from cot_tedef_factura where c_nro_doc_pago = @p0", doc))

        ' A random folder name makes the lookup by carpeta find only the row just inserted, whose
        ' idruta must equal the returned id.
        Dim carpetaLote As String = "Lotes\" & NuevoLote()
        Dim id As Integer = l.InsertaRuta("Lotes de la sede 1", carpetaLote, 0)
        Assert.Equal("Lotes de la sede 1|" & id, Valor("select descripcion || '|' || idruta from rutas where carpeta = @p0", carpetaLote))
    End Sub

    <Fact>
    Public Sub LlenaCerosYAgrupaDataTableNoPierdenDatos()
        Dim datos As New InsertarDatos(Conexion, Conexion, Conexion, Carpeta, Carpeta)
        ' A number with more digits than the width is expected back whole, not cut to five digits.
        Assert.Equal("123456", datos.LlenaCeros(123456, 5))

        Dim t As New DataTable
        t.Columns.Add("idFactura")
        For Each id As String In {"B", "12", "A"}
            t.Rows.Add(id)
        Next
        ' Rows put in as B, 12, A must come back as 12, A, B: ordered by text, with digits before
        ' letters.
        Assert.Equal({"12", "A", "B"}, datos.AgrupaDataTable(t).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString).ToArray)
    End Sub

    <Fact>
    Public Sub ElMecanismoDePagoSeGuardaEnSuFactura()
        Dim doc As String = NuevaFactura()
        ' A second invoice of the same clinic shows that only the row of the given document
        ' changes.
        Dim otra As String = NuevaFactura()

        Call New ValidarFactura(Conexion, Carpeta).insertaMecanismoPagoFactura(Ruc, Sede, "01", doc, "05")

        Assert.Equal("05", Valor("select c_nro_mecapago from cot_tedef_factura where c_nro_doc_pago = @p0", doc))
        Assert.Equal("01", Valor("select c_nro_mecapago from cot_tedef_factura where c_nro_doc_pago = @p0", otra))
    End Sub

    <Fact>
    Public Sub ErroresSeccionYServiciosOdontologicosDeUnaFactura()
        Dim doc As String = NuevaFactura()
        ' Same key layout the readers give idFactura: RUC, sede, document type '01' and the
        ' normalized document.
        Dim idFactura As String = Ruc & Sede & "01" & doc
        Dim datos As New InsertarDatos(Conexion, Conexion, Conexion, Carpeta, Carpeta)

        datos.InsertaErrores(Ruc, Sede, "01", idFactura, "15/12/2026", "Fecha no valida", "48", "lote.zip", 2, 0, 2, 4, "")
        datos.InsertaErrores(Ruc, Sede, "01", idFactura, "15/12/2026", "Fecha no valida", "49", "lote.zip", 2, 0, 2, 4, "")
        ' Two rows were stored under this key. Passing 2 as the first number after the key counts
        ' both; passing 3 finds none.
        Assert.Equal(2, datos.ValidaExisteError(Ruc, Sede, "01", idFactura, 2, 0, 0))
        Assert.Equal(0, datos.ValidaExisteError(Ruc, Sede, "01", idFactura, 3, 0, 0))

        ' With no detail row, the part after the pipe is empty; after a detail with section '9' is
        ' inserted, the result becomes "0|9".
        Assert.Equal("0|", datos.getSeccion(Ruc, Sede, "01", doc))
        Valor("insert into detalle_factura (c_nro_ruc_presta_servi, c_nro_sede_presta_servi, c_nro_tip_docpago, c_nro_doc_pago, i_nro_correla_presta, seccion) values (@p0, @p1, '01', @p2, 1, '9')", Ruc, Sede, doc)
        Assert.Equal("0|9", datos.getSeccion(Ruc, Sede, "01", doc))

        Dim ruta As String = IO.Path.Combine(Carpeta, Guid.NewGuid().ToString & ".txt")
        ' One line with the same fields and widths as Tramas.Dden. Its document is '001-' plus the
        ' invoice's digits, so the reader normalizes it back to doc.
        IO.File.WriteAllText(ruta, Linea(Ruc, 11, Sede, 5, "01", 2, "001-" & doc.Substring(2), 11, "00001", 5, "001", 3, "18", 2, "O", 1) & vbCrLf)
        Dim odontologia As DataTable = New ServicioOdontologico(Conexion, Carpeta).ListaServicosOdontologicos(ruta)
        Call New Inserta(Conexion, Conexion, Conexion, Carpeta, Carpeta).IngresaServiciosOdontologicos(odontologia, idFactura, datos)
        ' The fields 00001, 18 and O of the line are expected back, with the correlative stored as
        ' 1.
        Assert.Equal("1|18|O", Valor("select c_nro_correla_aten || '|' || c_cod_pieza_dent || '|' || c_cod_super_denta from servicios_odontologicos where c_nro_doc_pago = @p0", doc))
    End Sub

    <Fact>
    Public Sub LasValidacionesDelDocumentoDelProveedor()
        Dim v As New ValidaDRALARIA(Conexion, Carpeta)

        ' With an empty argument, the seed clinic's RUC is expected back.
        Assert.Equal("20100000001", v.VariableSalidaString(""))
        ' 0 for a RUC found as correntista, 1 for one that is not.
        Assert.Equal(0, v.ValidaCorrentista(1, "20100000002", 0))
        Assert.Equal(1, v.ValidaCorrentista(1, "20999999999", 0))

        ' The first call has consistent dates and gets 0. Each of the next three changes one date
        ' argument (the fourth, fifth, then seventh) and gets 1.
        Assert.Equal(0, v.ValidaFechas(1, "1", Ruc, #11/30/2026#, #12/1/2026#, #12/2/2026#, #12/31/2026#, #11/29/2026#, ""))
        Assert.Equal(1, v.ValidaFechas(1, "1", Ruc, #12/2/2026#, #12/1/2026#, #12/2/2026#, #12/31/2026#, #11/29/2026#, ""))
        Assert.Equal(1, v.ValidaFechas(1, "1", Ruc, #11/30/2026#, #12/3/2026#, #12/2/2026#, #12/31/2026#, #11/29/2026#, ""))
        Assert.Equal(1, v.ValidaFechas(1, "1", Ruc, #11/30/2026#, #12/1/2026#, #12/2/2026#, #11/1/2026#, #11/29/2026#, ""))

        ' The exact sum 100.1 + 18.02 = 118.12 is accepted, while 100 + 18 against 118.01, one
        ' cent off, is rejected.
        Assert.Equal(0, v.ValidaDocumento(100.1, 18.02, 118.12, ""))
        Assert.Equal(1, v.ValidaDocumento(100, 18, 118.01, ""))

        Assert.Equal(0, v.ValidaModPago(1, 102, "CONTADO", ""))
        ' A payment mode of only a blank counts as missing.
        Assert.Equal(1, v.ValidaModPago(1, 102, " ", ""))

        Dim numero As Integer = CInt(NuevoLote())
        ' Before the document is in intrfaz_coa_tedef it is not a duplicate but fails the
        ' reference check; after the insert the two answers swap.
        Assert.Equal(0, v.ValidaDocumentoDuplicado(1, Ruc, "1", 7, numero, 0))
        Assert.Equal(1, v.ValidaFacturaReferenciada(1, Ruc, "1", 7, numero, 0))
        Valor("insert into intrfaz_coa_tedef (compania, ruc, tpo_dcmnto, serie, nmro_dcmnto) values (1, @p0, '1', '7', @p1)", Ruc, CStr(numero))
        Assert.Equal(1, v.ValidaDocumentoDuplicado(1, Ruc, "1", 7, numero, 0))
        Assert.Equal(0, v.ValidaFacturaReferenciada(1, Ruc, "1", 7, numero, 0))
    End Sub
End Class
