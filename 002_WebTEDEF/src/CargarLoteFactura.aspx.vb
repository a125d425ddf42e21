Imports System.IO
Imports LogicaTEDEF.Procesos.Convenios.Busqueda
Imports System.Data
Imports LogicaTEDEF.Procesos

Imports LogicaTEDEF
Imports System.Configuration

Partial Public Class CargarLoteFactura
    Inherits System.Web.UI.Page

#Region "Variables"

    Public s_ruc As String
    Public s_ruta_lotes As String

#End Region

    ''' <summary>
    ''' Every request without a logged-in user id in session is sent to the login page, and passing
    ''' True to Redirect ends the response, so nothing below runs for it.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Session("nidusuario") Is Nothing OrElse Session("nidusuario").ToString.Trim = "" Then
            Response.Redirect("~/Login/Login.aspx", True)
        End If

        Dim s_conn As String = ConfigurationManager.ConnectionStrings("Oracle").ConnectionString
        Dim s_ruta_log As String = Server.MapPath("~/Archivos_Tedef\Log\")

        Dim obj_Liquidaciones As New LogicaTEDEF.Liquidaciones(s_conn, s_ruta_log)

        'Inicializamos Variables
        s_ruc = Session("vruc")
        ' The error label is cleared on every request, so a message shows only for the request
        ' that set it.
        lblError.Text = ""
        ' Page fields do not survive a postback, so the lot root folder is rebuilt here on every
        ' request; imgCarLot_Click reads it to build the Por_Procesar path.
        s_ruta_lotes = Server.MapPath("~/Archivos_Tedef")

        ' On the first load, the grid shows one blank row, and the section box is filled from
        ' whatever ramo the combo selects by default.
        If Not Page.IsPostBack Then
            CargarGrilla("")
            txtSeccion.Text = validar_ramo_seccion_Str(cboRamo.SelectedValue)
        End If

    End Sub

    ''' <summary>
    ''' Builds the table shape that gvError binds to, with the same column names that the error
    ''' query in CargarGrilla returns, so both sources bind the same way.
    ''' </summary>
    Public Function CrearDT(ByVal vacio As Boolean) As DataTable
        Dim dt As New DataTable
        Dim dw As DataRow

        dt.Columns.Add("FECHAREGISTRO", GetType(String))
        dt.Columns.Add("RUC", GetType(String))
        dt.Columns.Add("SEDE", GetType(String))
        dt.Columns.Add("TIPO_DOCPAGO", GetType(String))
        dt.Columns.Add("NRO_DOCPAGO", GetType(String))
        dt.Columns.Add("IDERROR", GetType(String))
        dt.Columns.Add("DESCRIPCION", GetType(String))
        dt.Columns.Add("OBSERVACIONES", GetType(String))
        dt.Columns.Add("LINEA_DE_DATOS", GetType(String))
        dt.Columns.Add("FILA", GetType(Integer))
        dt.Columns.Add("CAMPO", GetType(Integer))
        dt.Columns.Add("DATO", GetType(String))

        ' With vacio True, one empty row is added so the grid renders a visible blank line instead
        ' of nothing.
        If vacio = True Then
            dw = dt.NewRow
            dw("FECHAREGISTRO") = ""
            dw("RUC") = ""
            dw("SEDE") = ""
            dw("TIPO_DOCPAGO") = ""
            dw("NRO_DOCPAGO") = ""
            dw("IDERROR") = ""
            dw("DESCRIPCION") = ""
            dw("OBSERVACIONES") = ""
            dw("LINEA_DE_DATOS") = ""
            ' FILA and CAMPO are Integer columns and cannot take an empty string, so they get
            ' DBNull instead.
            dw("FILA") = DBNull.Value
            dw("CAMPO") = DBNull.Value
            dw("DATO") = ""
            'AÑADIENDO EL ROW AL DTBLANCO
            dt.Rows.Add(dw)
        End If

        Return dt


    End Function

    ''' <summary>
    ''' Binds gvError either to a blank placeholder (empty name) or to the error rows stored for the
    ''' current user's lot with that file name.
    ''' </summary>
    Protected Sub CargarGrilla(ByVal s_archivo As String)
        Dim dtErrores As DataTable

        If s_archivo = "" Then
            dtErrores = CrearDT(True)
        Else
            Dim s_conn As String = ConfigurationManager.ConnectionStrings("Oracle").ConnectionString
            Dim s_ruta_log As String = Server.MapPath("~/Archivos_Tedef\Log\")

            'hacer select con el último lote cargado por este usuario para ver si hubieron errores
            'utilizar la tabla T_WEB_LOTES_X_USUARIO_ERRORES
            Dim nidusuario As Long = CLng(Session("nidusuario"))
            Dim strsql As String = ""

            Dim obj_Liquidaciones As New LogicaTEDEF.Liquidaciones(s_conn, s_ruta_log)

            ' Joins the user's lot headers to their error rows on user id and header item, and
            ' keeps at most 20 rows through rownum. The user id comes through CLng and is
            ' concatenated as a number; single quotes in the file name are doubled so the literal
            ' stays closed, e.g. O'K.zip becomes 'O''K.zip'.
            strsql = "select TO_CHAR(D.DFECHA,'DD/MM/YYYY HH24:MI:SS') FECHAREGISTRO, D.RUC, D.SEDE " & _
                "     , D.TIPO_DOCPAGO, D.NRO_DOCPAGO " & _
                "     , (SELECT VCODIGOERROR FROM MT_WEB_ERRORES_VALIDACION WHERE NIDERROR=D.NIDERROR) IDERROR " & _
                "     , (SELECT 'TABLA: ' || VTABLA || ', CAMPO:' || NCAMPO || ', DESCRIPCION: ' || VDESCRIPCION FROM MT_WEB_ERRORES_VALIDACION WHERE NIDERROR=D.NIDERROR) DESCRIPCION " & _
                "     , D.OBSERVACIONES, D.LINEA_DE_DATOS, D.FILA, D.CAMPO, D.DATO " & _
                "from T_WEB_LOTES_X_USUARIO C, T_WEB_LOTES_X_USUARIO_ERRORES D " & _
                "where c.NIDUSUARIO = d.NIDUSUARIO and c.NITEM = d.NITEMCAB " & _
                "  and c.NIDUSUARIO=" & nidusuario & _
                "   and c.VNOMBREARCHIVO='" & s_archivo.Replace("'", "''") & "' and rownum<=20"

            dtErrores = obj_Liquidaciones.ListaDatos(strsql)
            ' An empty or missing result falls back to the blank one-row table, so the grid never
            ' binds to Nothing.
            If dtErrores Is Nothing OrElse dtErrores.Rows.Count = 0 Then
                dtErrores = CrearDT(True)
            End If
        End If
        gvError.DataSource = dtErrores
        gvError.DataBind()
    End Sub

    Protected Sub gvError_RowCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs)
        Dim gvrRow As GridViewRow = e.Row

        ' creates a row mouse over effect
        If (gvrRow.RowType = DataControlRowType.DataRow) Then
            ' The current background color is stored in a custom originalstyle property on the row
            ' element before it is turned gray, so onmouseout can put the exact previous color
            ' back.
            gvrRow.Attributes.Add("onmouseover", "this.originalstyle=this.style.backgroundColor;this.style.backgroundColor='#CFCFCF'")
            gvrRow.Attributes.Add("onmouseout", "this.style.backgroundColor=this.originalstyle;")
        End If
    End Sub

    ''' <summary>
    ''' Handles a lot file that already sits in Por_Procesar. It parses the file name, finds the
    ''' clinic, moves the file to Comprimidos and runs ValidaInserta. Only when validation passes
    ''' does it run Inserta. Validation errors are written to the per-user error tables, and
    ''' messages go to lblError and lblErrordos.
    ''' </summary>
    Protected Sub ProcesarArchivo(ByVal s_archivo As String)
        Dim obj_ValidaInserta_error As LogicaTEDEF.ValidaInserta = Nothing
        Dim obj_Inserta_error As LogicaTEDEF.Inserta = Nothing

        Dim lsError As String = ""

        Dim s_conn, s_conn_2, s_conn_vtime, s_conn_drptm As String

        s_conn = ConfigurationManager.ConnectionStrings("Oracle").ConnectionString
        s_conn_2 = ConfigurationManager.ConnectionStrings("Oracle_2").ConnectionString
        s_conn_vtime = ConfigurationManager.ConnectionStrings("OracleVTime").ConnectionString
        ' The Informix connection comes from AppSettings rather than ConnectionStrings; all four
        ' strings are passed on to the TEDEF logic objects.
        s_conn_drptm = ConfigurationManager.AppSettings("ConexionInformix").ToString()

        Dim s_ruta_log As String = Server.MapPath("~/Archivos_Tedef\Log\")
        Dim s_ruta_lotes As String = Server.MapPath("~/Archivos_Tedef")
        Dim objTedef As New LogicaTEDEF.Liquidaciones(s_conn, s_ruta_log)
        Dim objTexto As DataTable
        ' archivoMovido and archivoProcesado record how far the move got, so the Catch block knows
        ' whether a copy in Comprimidos must be removed.
        Dim archivoMovido As Boolean = False
        Dim archivoProcesado As Boolean = False
        ' This local s_ruc shadows the page field of the same name for the rest of the method.
        Dim s_nombre_clinica, s_nombre_archivo, s_ruc, s_id_clinica, s_nro_lote As String
        Dim nidlote_error As Integer
        Dim usuario As Long
        Dim obj_insertar As LogicaTEDEF.InsertarDatos
        Dim proc_beneficiario As Boolean

        Dim s_path_origen As IO.FileInfo = Nothing
        Dim dblLength As Double
        Try
            ' A name whose sede is not a number, or names no clinic, ends here with its message.
            objTexto = objTedef.ListaDatos("select nombreclinica from clinica where ruc = '" & Mid(s_archivo, 5, 11).Replace("'", "''") & "' and idclinica = " & Trim(CStr(CLng(Mid(s_archivo, 17, 5)))))

            ' Fixed positions in the name carry the data. For a name like
            ' XXXX12345678901_00001_0000001.zip, characters 5 to 15 give the RUC 12345678901, 17
            ' to 21 give the clinic id 00001 (CLng turns it into 1 for the query), and 23 to 29
            ' give the lot number 0000001.
            s_ruc = Mid(s_archivo, 5, 11)
            ' Rows(0) throws when no clinic matches, which sends control to the Catch with that
            ' exception's message.
            s_nombre_clinica = objTexto.Rows(0)(0).ToString
            s_id_clinica = Mid(s_archivo, 17, 5)
            s_nro_lote = Mid(s_archivo, 23, 7)
            s_nombre_archivo = s_archivo

            s_path_origen = New IO.FileInfo(s_ruta_lotes & "\Por_Procesar\" & s_nombre_archivo)
            ' The size is read before the file leaves Por_Procesar; it is later stored with the
            ' lot record.
            dblLength = s_path_origen.Length
            ' FileInfo.CopyTo with only a path throws if Comprimidos already holds that name.
            ' archivoMovido is then still False, so the Catch deletes nothing.
            s_path_origen.CopyTo(s_ruta_lotes & "\Comprimidos\" & s_nombre_archivo)
            archivoMovido = True
            s_path_origen.Delete()
            archivoProcesado = True

            obj_ValidaInserta_error = New LogicaTEDEF.ValidaInserta(s_conn, s_conn_2, s_conn_vtime, s_ruta_log, s_ruta_lotes)
            ' Any error table already on the new object is dropped, so tError after Insert
            ' reflects only this lot.
            If Not obj_ValidaInserta_error.tError Is Nothing Then
                obj_ValidaInserta_error.tError = Nothing
            End If
            ' Insert returns True when the lot passes validation; the selected ramo and the
            ' trimmed, upper-cased section are passed with it.
            proc_beneficiario = obj_ValidaInserta_error.Insert(s_nombre_clinica, s_nombre_archivo, s_conn_drptm, cboRamo.SelectedValue, txtSeccion.Text.Trim.ToUpper)

            'Si las validaciones del lote pasaron los controles del sistema se continua con la inserción de los datos del lote al servidor
            If proc_beneficiario = True Then
                'Moviendo el archivo procesado al servidor.

                s_path_origen = Nothing
                s_path_origen = New IO.FileInfo(s_ruta_lotes & "\Por_Procesar\" & s_nombre_archivo)
                s_path_origen.CopyTo(s_ruta_lotes & "\Comprimidos\" & s_nombre_archivo)
                archivoMovido = True
                s_path_origen.Delete()
                archivoProcesado = True


                ' The insert step runs only after a successful validation, and its own True or
                ' False result replaces proc_beneficiario.
                obj_Inserta_error = New LogicaTEDEF.Inserta(s_conn, s_conn_2, s_conn_vtime, s_ruta_log, s_ruta_lotes)
                proc_beneficiario = obj_Inserta_error.Insert(s_nombre_clinica, s_nombre_archivo, s_conn_drptm, True, cboRamo.SelectedValue, txtSeccion.Text.Trim.ToUpper)
                If proc_beneficiario = False Then
                    lsError = lsError + "No se pudo procesar el lote " + s_nombre_archivo + "<br/>"
                End If
            Else
                lsError = lsError + "No se pudo procesar el lote " + s_nombre_archivo + "<br/>"
            End If

            ' This check follows both branches, so validation errors are stored whether or not the
            ' insert ran.
            If Not obj_ValidaInserta_error.tError Is Nothing Then
                usuario = CLng(Session("nidusuario"))
                obj_insertar = New LogicaTEDEF.InsertarDatos(s_conn, s_conn_2, s_conn_vtime, s_ruta_log, s_ruta_lotes)
                ' A lot row is created for the user with the Comprimidos folder and the file size,
                ' and the id it returns ties each error row below to that lot.
                nidlote_error = obj_insertar.InsertaLotesxUsuario(usuario, s_nombre_archivo, s_ruta_lotes + "\Comprimidos\", dblLength, 0)
                Dim itemcab As Integer
                For Each drEachRow As DataRow In obj_ValidaInserta_error.tError.Rows
                    ' The OBSERVACIONES column of each error row is read as an integer and passed
                    ' on as the header item number.
                    itemcab = CInt(drEachRow("OBSERVACIONES"))
                    obj_insertar.InsertaLotesxUsuarioError(usuario, nidlote_error _
                                                , itemcab, CStr(drEachRow("c_nro_ruc_presta_servi")) _
                                                         , CStr(drEachRow("c_nro_sede_presta_servi")) _
                                                         , CStr(drEachRow("c_nro_tip_docpago")) _
                                                         , CStr(drEachRow("IDFACTURA")) _
                                                         , 0 _
                                                         , CStr(drEachRow("DESCRIPCION")) _
                                                         , CStr(drEachRow("LINEA_DE_DATOS")) _
                                                         , CInt(drEachRow("n9Digitos")) _
                                                         , CInt(drEachRow("iFila")) _
                                                         , CInt(drEachRow("iCampo")) _
                                                         , CStr(drEachRow("sDato")))
                Next
            End If
        Catch ex As Exception
            ' A copy left in Comprimidos while the lot is still in Por_Procesar is removed.
            If archivoProcesado = False Then
                If archivoMovido Then
                    Call IO.File.Delete(s_ruta_lotes & "\Comprimidos\" & s_nombre_archivo)
                End If
            End If
            ' On any exception the message replaces, rather than appends to, whatever lsError
            ' held.
            proc_beneficiario = False
            lsError = ex.Message
        Finally
            ' Only local references are released here; no Dispose or Close is called.
            If Not obj_ValidaInserta_error Is Nothing Then
                obj_ValidaInserta_error = Nothing
            End If
            If Not s_path_origen Is Nothing Then
                s_path_origen = Nothing
            End If
        End Try

        ' On full success lsError is empty, so the label is cleared.
        lblError.Text = lsError

        Try
            ' When validation failed, obj_Inserta_error is still Nothing, so this read throws and
            ' the Catch below leaves lblErrordos empty.
            If obj_Inserta_error.s_VariableMensaje <> "" Then
                Dim llNroIntentosError As Integer
                usuario = CLng(Session("nidusuario"))
                obj_insertar = New LogicaTEDEF.InsertarDatos(s_conn, s_conn_2, s_conn_vtime, s_ruta_log, s_ruta_lotes)
                ' A separate lot row is created to hold the insert step's message; its id links
                ' the single error row written below.
                llNroIntentosError = obj_insertar.InsertaLotesxUsuario(usuario _
                                                , s_nombre_archivo, s_ruta_lotes + "\Comprimidos\", dblLength, 0)
                lblErrordos.Text = obj_Inserta_error.s_VariableMensaje

                obj_insertar.InsertaLotesxUsuarioError(usuario _
                                                , llNroIntentosError, 140, usuario, "", "", "", "", lblErrordos.Text.ToString, "", 0, 0, 0, "")
            Else
                lblErrordos.Text = ""
            End If
        Catch ex As Exception
            lblErrordos.Text = ""
        End Try
        ' The alert is registered only when the last step that ran returned True and no exception
        ' occurred.
        If proc_beneficiario Then
            ScriptManager.RegisterStartupScript(Me, Me.GetType(), _
                "jsFin", "alert('Lote procesado satisfactoriamente');", True)
        End If

    End Sub

    ''' <summary>
    ''' Looks up the section that matches a ramo code. The first two characters of the stored
    ''' procedure's result are dropped and the rest is trimmed, e.g. "AB05 " becomes "05". A result
    ''' of "-1" or empty, or any exception, sets lblError and returns "".
    ''' </summary>
    Public Function validar_ramo_seccion_Str(ByVal s_cod_ramo As String) As String

        Dim s_conn As String = ConfigurationManager.ConnectionStrings("Oracle").ConnectionString
        Dim s_conn2 As String = ConfigurationManager.ConnectionStrings("Oracle_2").ConnectionString
        Dim s_conn3 As String = ConfigurationManager.ConnectionStrings("OracleVTime").ConnectionString
        Dim s_ruta_log As String = Server.MapPath("~/Archivos_Tedef\Log\")
        Dim s_ruta As String = Server.MapPath("~/Archivos_Tedef\")
        Dim sp_ins As LogicaTEDEF.InsertarDatos = Nothing

        Dim s_seccion As String = ""

        Try
            sp_ins = New LogicaTEDEF.InsertarDatos(s_conn, s_conn2, s_conn3, s_ruta_log, s_ruta)

            s_seccion = sp_ins.sp_Ramo_Seccion(s_cod_ramo)
            s_seccion = Trim(Mid(s_seccion, 3))
            If s_seccion = "-1" Or s_seccion = "" Then
                lblError.Text = "El Ramo indicado por el Usuario no tiene una equivalencia de Sección" +
                    "en la Base de Datos (tabla < ramo_seccion >). Corregir este dato y volver a intentar a procesar el(los) lote(lotes)."
                Return ""
            End If

            Return s_seccion

        Catch ex As Exception
            lblError.Text = "Problemas al validar equivalencia de Ramo - Sección en la Base de Datos (b)."
            Return ""
        Finally
            If Not sp_ins Is Nothing Then
                sp_ins = Nothing
            End If
        End Try
    End Function

    Protected Sub cboRamo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboRamo.SelectedIndexChanged
        ' Each ramo change posts back and refreshes the section box, which ProcesarArchivo later
        ' sends with the lot.
        txtSeccion.Text = validar_ramo_seccion_Str(cboRamo.SelectedValue)
    End Sub

    Protected Sub imgCarLot_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles imgCarLot.Click
        ' GetFileName keeps only the file name part, dropping any folder path the browser sent.
        Dim s_fileName As String = IO.Path.GetFileName(fileLote.FileName)
        Dim s_rutaTemp As String = Server.MapPath("~/TmpFiles\") + s_fileName
        Dim s_rutaDestinoDefinitiva As String = Me.s_ruta_lotes + "\Por_Procesar\" + s_fileName

        ' The RUC is taken from the same fixed positions ProcesarArchivo uses, so a name that
        ' fails this check never reaches that parsing.
        Dim s_ruc As String = Mid(s_fileName, 5, 11)

        lblErrordos.Text = ""

        ' EndsWith is compared on the lower-cased name, so .ZIP and .Zip pass as well.
        If Not s_fileName.ToLower.EndsWith(".zip") Then
            lblError.Text = "Solo se permite subir lotes comprimidos (.zip)"
            Exit Sub
        End If

        ' The upload is accepted only when the RUC in the name equals the RUC stored in session at
        ' Page_Load.
        If Not Me.s_ruc = s_ruc Then
            lblError.Text = "No se permite subir archivos de otra clinica"
            Exit Sub
        Else
            Dim s_conn As String = ConfigurationManager.ConnectionStrings("Oracle").ConnectionString
            Dim s_ruta_log As String = s_ruta_lotes + "\Log\"
            Dim obj_Liquidaciones As New LogicaTEDEF.Liquidaciones(s_conn, s_ruta_log)
            Dim excisteArchivo As DataTable
            Dim nExistente As Integer


            excisteArchivo = obj_Liquidaciones.ListaDatos("select count(1) total from archivosprocesados where nombrefile='" & s_fileName.Replace("'", "''") & "' ")
            nExistente = CInt(excisteArchivo.Rows(0)(0).ToString)

            If IO.Directory.Exists(Me.s_ruta_lotes) = False Then
                lblError.Text = "La ruta configurada para cargar los lotes en el servidor no existe"
                CargarGrilla("")
            End If

            Dim Result As Boolean = True
            Dim sError As String = ""
            Dim ex As Exception
            Dim nidlote As Integer

            Try
                ' The upload is saved to TmpFiles first and only then moved into Por_Procesar.
                fileLote.SaveAs(s_rutaTemp)
                ' File.Move throws if the destination exists, so an earlier file with the same
                ' name is deleted first, and the error records kept for that name are cleared with
                ' it.
                If IO.File.Exists(s_rutaDestinoDefinitiva) Then
                    IO.File.Delete(s_rutaDestinoDefinitiva)
                    nidlote = obj_Liquidaciones.EliminarLoteUsuarioErrores(s_ruc, s_fileName, 0)
                End If
                IO.File.Move(s_rutaTemp, s_rutaDestinoDefinitiva)
            Catch ex
                Result = False
                sError = ex.Message

            End Try

            ' On a failed save the grid is reset to blank. On success the lot is processed, then
            ' the grid is reloaded by file name to show any errors just stored for it.
            If Not Result Then
                lblError.Text = "No se pudo copiar el lote en la ruta configurada. Error:" & sError
                CargarGrilla("")
            Else
                ProcesarArchivo(s_fileName)
                CargarGrilla(s_fileName)
            End If
        End If


    End Sub


End Class
