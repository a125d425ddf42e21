Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Uploading and processing a lot on Procesos/CargarLoteFactura.aspx, through the started program
''' over HTTP, checking what the stand-in database holds afterwards.
''' </summary>
Public Class CargaLoteTests
    ''' <summary>
    ''' Logs in with Ruc and a fixed password and hands back the same Navegador, so later requests
    ''' carry that session.
    ''' </summary>
    Private Shared Function Entrar() As Navegador
        Dim n As New Navegador
        n.Ingresar(Ruc, "clave123")
        Return n
    End Function

    Private Shared Function Cuenta(ByVal tabla As String, ByVal doc As String) As Long
        ' The table name is concatenated into the SQL because identifiers cannot be parameters;
        ' only the RUC and the document number are sent as @p0 and @p1.
        Return CLng(Valor("select count(*) from " & tabla & " where c_nro_ruc_presta_servi = @p0 and c_nro_doc_pago = @p1", Ruc, doc))
    End Function

    <Fact>
    Public Sub UnLoteValidoSeCargaEnTodasLasTablas()
        Dim lote As String = NuevoLote()
        Dim n As Navegador = Entrar()
        n.SubirLote(NombreZip(lote), Zip(lote, Archivos("001-" & lote)))

        Assert.Contains("alert('Lote procesado satisfactoriamente')", n.Html)
        ' The stored document number drops the leading zeros of both parts, so lot "00000042",
        ' sent as "001-00000042", is looked up as "1-42".
        Dim doc As String = "1-" & CLng(lote)
        Assert.Equal(1L, Cuenta("cot_tedef_factura", doc))
        Assert.Equal(1L, Cuenta("detalle_factura", doc))
        Assert.Equal("7|194302|1", Valor("select seccion || '|' || nro_poliza || '|' || nro_certificado from detalle_factura where c_nro_doc_pago = @p0", doc))
        Assert.Equal(1L, Cuenta("productos_farmacia", doc))
        Assert.Equal(1L, Cuenta("diagnostico", doc))
        Assert.Equal(1L, Cuenta("procedimientos_servicios", doc))
        ' These interface tables key the document by the lot number alone, without the series, so
        ' "00000042" is looked up as "42".
        Assert.Equal(1L, CLng(Valor("select count(*) from intrfaz_coa_tedef where ruc = @p0 and nmro_dcmnto = @p1 and seccion = 7", Ruc, CStr(CLng(lote)))))
        Assert.Equal(1L, CLng(Valor("select count(*) from insunix_documento where ruc = @p0 and nmro_dcmnto = @p1", Ruc, CStr(CLng(lote)))))
        ' After success the processed-file row holds estado "1"; a rejected lot leaves "2", and a
        ' lot from another clinic leaves no row at all.
        Assert.Equal("1", Valor("select vc_estado from archivosprocesados where nombrefile = @p0", NombreZip(lote)))
    End Sub

    <Fact>
    Public Sub UnLoteConErroresNoSeCargaYCorregidoSeVuelveASubir()
        Dim lote As String = NuevoLote()
        Dim doc As String = "001-" & lote
        Dim contenido As Dictionary(Of String, String) = Archivos(doc)
        ' Field 20 of DATE is replaced with eight digits that do not form a valid AAAAMMDD date
        ' (month 13), so only that check fails.
        contenido("DATE") = Date_(doc, New Dictionary(Of Integer, String) From {{20, "20261332"}})
        Dim n As Navegador = Entrar()
        n.SubirLote(NombreZip(lote), Zip(lote, contenido))

        Assert.Contains("No se pudo procesar el lote " & NombreZip(lote), n.Html)
        ' The page HTML-encodes the message, so the accented letter in Prestación arrives as
        ' &#243;.
        Assert.Contains("TABLA: DATE, CAMPO:20, DESCRIPCION: La Fecha de Inicio de la Prestaci&#243;n no corresponde al Formato AAAAMMDD", n.Html)
        Assert.Equal(0L, Cuenta("cot_tedef_factura", "1-" & CLng(lote)))
        ' Joins each error to its upload header by user and item and keeps only error 48 for this
        ' file name; the same query is run again after the corrected upload.
        Dim errores As String = "select count(*) from t_web_lotes_x_usuario_errores e join t_web_lotes_x_usuario c on c.nidusuario = e.nidusuario and c.nitem = e.nitemcab where c.vnombrearchivo = @p0 and e.niderror = 48"
        Assert.Equal(1L, CLng(Valor(errores, NombreZip(lote))))
        ' The error folder is named after the zip without its extension, and exactly one file is
        ' expected in it.
        Dim carpeta As String = Path.Combine(Navegador.Raiz, "Archivos_Tedef", "Errores", NombreZip(lote).Replace(".zip", ""))
        Assert.Single(Directory.GetFiles(carpeta))

        ' The corrected lot is sent under the same zip name, which checks that a failed name can
        ' be reused and that its old error rows are removed.
        n.SubirLote(NombreZip(lote), Zip(lote, Archivos(doc)))

        Assert.Contains("alert('Lote procesado satisfactoriamente')", n.Html)
        Assert.Equal(0L, CLng(Valor(errores, NombreZip(lote))))
        Assert.Equal(1L, Cuenta("cot_tedef_factura", "1-" & CLng(lote)))
    End Sub

    <Theory>
    <InlineData("DSER", "", "144")>
    <InlineData("DFAR", "DFAR_20100000001_00001_0000000_20000101.txt", "147")>
    Public Sub UnLoteSinUnArchivoOConUnArchivoMalNombradoSeRechaza(ByVal tipo As String, ByVal otroNombre As String, ByVal codigo As String)
        Dim lote As String = NuevoLote()
        Dim contenido As Dictionary(Of String, String) = Archivos("001-" & lote)
        ' The content is copied under the wrong name before the original entry is removed; in the
        ' other order it would be lost. With an empty name the file is simply missing.
        If otroNombre <> "" Then contenido(otroNombre) = contenido(tipo)
        contenido.Remove(tipo)
        Dim n As Navegador = Entrar()
        n.SubirLote(NombreZip(lote), Zip(lote, contenido))

        Assert.Contains("<td>" & codigo & "</td><td>TABLA: LOTE, CAMPO:0, DESCRIPCION: ", n.Html)
        Assert.Equal(0L, Cuenta("cot_tedef_factura", "1-" & CLng(lote)))
        Assert.Equal("2", Valor("select vc_estado from archivosprocesados where nombrefile = @p0", NombreZip(lote)))
    End Sub

    <Fact>
    Public Sub UnLoteDeOtraClinicaSeRechaza()
        Dim lote As String = NuevoLote()
        Dim n As Navegador = Entrar()
        ' NombreZip gets a different RUC from the logged-in one, so the lot is refused before
        ' anything is recorded, and Valor returns Nothing because the query finds no row.
        n.SubirLote(NombreZip(lote, "20100000002"), Zip(lote, Archivos("001-" & lote)))

        Assert.Contains("No se permite subir archivos de otra clinica", n.Html)
        Assert.Null(Valor("select vc_estado from archivosprocesados where nombrefile = @p0", NombreZip(lote, "20100000002")))
    End Sub

    <Fact>
    Public Sub ConOtroRamoLaCargaSeDeshaceYSeMuestraElMensajeDelRamo()
        Dim lote As String = NuevoLote()
        Dim n As Navegador = Entrar()
        ' The third argument picks ramo 10, while the lot's data leads to ramo 23, so the load
        ' must be undone: no rows remain in either the header or the detail table.
        n.SubirLote(NombreZip(lote), Zip(lote, Archivos("001-" & lote)), "10")

        Assert.Contains("devuelve el Ramo <23> el cual es diferente al que Usted indica", n.Html)
        Assert.DoesNotContain("Lote procesado satisfactoriamente", n.Html)
        Assert.Equal(0L, Cuenta("cot_tedef_factura", "1-" & CLng(lote)))
        Assert.Equal(0L, Cuenta("detalle_factura", "1-" & CLng(lote)))
    End Sub

    <Fact>
    Public Sub ElegirUnRamoMuestraSuSeccionOElMensajeSiNoTiene()
        Dim n As Navegador = Entrar()
        n.Abrir("/Procesos/CargarLoteFactura.aspx")
        Assert.Equal("7", n.Caja("ctl00$cphPrincipal$txtSeccion"))
        n.ElegirRamo("10")
        Assert.Equal("3", n.Caja("ctl00$cphPrincipal$txtSeccion"))

        ' The ramo 66 mapping is deleted with RETURNING so the finally block can put the same
        ' section back; other tests must not run meanwhile, which the assembly-wide setting that
        ' disables parallel tests ensures.
        Dim seccion As Object = Valor("delete from ramo_seccion where ramo = 66 returning seccion")
        Try
            n.ElegirRamo("66")
            Assert.Equal("", n.Caja("ctl00$cphPrincipal$txtSeccion"))
            Assert.Contains("(tabla < ramo_seccion >)", n.Html)
        Finally
            Valor("insert into ramo_seccion values (66, @p0)", seccion)
        End Try
    End Sub

    <Fact>
    Public Sub SinSesionLaCargaNoCorre()
        Dim conSesion As Navegador = Entrar()
        conSesion.Abrir("/Procesos/CargarLoteFactura.aspx")
        ' A Navegador built with False, given the logged-in page's Html and Direccion, posts the
        ' same form without that session.
        Dim sinSesion As New Navegador(False) With {.Html = conSesion.Html, .Direccion = conSesion.Direccion}
        Dim r = sinSesion.EnviarArchivo(New Dictionary(Of String, String) From {{"ctl00$cphPrincipal$imgCarLot.x", "5"}, {"ctl00$cphPrincipal$imgCarLot.y", "5"}},
                                        "ctl00$cphPrincipal$fileLote", "TED_", {1})

        ' The upload must be answered with a redirect, and the one-byte file must not appear in
        ' Por_Procesar.
        Assert.Equal(HttpStatusCode.Found, r.StatusCode)
        Assert.False(File.Exists(Path.Combine(Navegador.Raiz, "Archivos_Tedef", "Por_Procesar", "TED_")))
    End Sub

    <Fact>
    Public Sub SoloSeSubenLotesZipYLasCarpetasDeLotesNoSeSirven()
        Dim nombre As String = NombreZip(NuevoLote()).Replace(".zip", ".aspx")
        Dim n As Navegador = Entrar()
        ' An .aspx file holding page markup is sent in place of a zip; it must be refused and not
        ' saved.
        n.SubirLote(nombre, Text.Encoding.UTF8.GetBytes("<%@ Page Language=""VB"" %>hola"))

        Assert.Contains("Solo se permite subir lotes comprimidos (.zip)", n.Html)
        Assert.False(File.Exists(Path.Combine(Navegador.Raiz, "Archivos_Tedef", "Por_Procesar", nombre)))
        ' The file is written straight into the Log folder, and an anonymous request for it must
        ' not get an OK answer.
        File.WriteAllText(Path.Combine(Navegador.Raiz, "Archivos_Tedef", "Log", "prueba.txt"), "hola")
        Assert.NotEqual(HttpStatusCode.OK, New Navegador(False).Abrir("/Archivos_Tedef/Log/prueba.txt").StatusCode)
    End Sub

    <Fact>
    Public Sub UnLoteDeSedeNoNumericaMuestraElError()
        Dim lote As String = NuevoLote()
        Dim n As Navegador = Entrar()
        ' The sede in the zip name is replaced with a non-numeric value; the page must still
        ' answer 200, show that value and not report success.
        Dim r = n.SubirLote(NombreZip(lote).Replace("_" & Sede & "_", "_0000A_"), Zip(lote, Archivos("001-" & lote)))

        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        Assert.Contains("0000A", n.Html)
        Assert.DoesNotContain("Lote procesado satisfactoriamente", n.Html)
    End Sub
End Class
