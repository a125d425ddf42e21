Imports System.Data.SqlClient
Imports System.IO
Imports System.DBNull


Public Class ServicioOdontologico
    Private connectionString As String
    ''' <summary>
    ''' ArrErr, ArrErrCampo and ArrErrDato are parallel: the same index in all three describes one
    ''' failed check (error code, field number, value seen). The check methods fill them, and
    ''' ValidarOdontologia empties them after a failing line.
    ''' </summary>
    Private ArrErr As New ArrayList
    Private ArrErrCampo As New ArrayList
    Private ArrErrDato As New ArrayList

    ''' <summary>
    ''' A new instance is assigned on every bExisteClinica call, so once per validated line.
    ''' </summary>
    Private oLiq As Liquidaciones

    Private pathLog As String
    Private nc_nro_ruc_presta_servi As String
    Private nc_nro_sede_presta_servi As String
    Private nc_nro_tip_docpago As String
    Private nc_nro_doc_pago As String
    Private nc_nro_correla_aten As String
    Private nc_nro_correla_serproc_aten As String
    Private nc_cod_pieza_dent As String
    Private nc_cod_super_denta As String
    Private nc_nro_recep_eps As String

    ''' <summary>
    ''' Set to 1 after a line that passed every check and to 0 otherwise; ListaServicosOdontologicos
    ''' also forces it to 0 when any line of the file failed or an exception occurred.
    ''' </summary>
    Private nValidaOdontologia As Integer
    Private nIDFACTURA As String
    Private nFECHAREGISTRO As String
    Private nIDERROR As String
    Private nDESCRIPCION As String
    Private nOBSERVACIONES As String

    ''' <summary>
    ''' Both tables start with no columns; EstructuraProductos and EstructuraError add the schema
    ''' when they write their first row, so a table that has never received a row has no columns
    ''' when returned.
    ''' </summary>
    Private TOdontologia As DataTable = New DataTable
    Private TError As DataTable = New DataTable

    ''' <summary>
    ''' pathLog is treated as a directory: the log methods append "\ServicioOdontologico.txt" to it.
    ''' </summary>
    Sub New(ByVal connectionString As String, ByVal pathLog As String)
        Me.connectionString = connectionString
        Me.pathLog = pathLog
    End Sub

    ''' <summary>
    ''' Each property is a plain get/set over its backing field; the check methods write them, so
    ''' after ValidarOdontologia they hold the values of the last line processed, whether valid or
    ''' not.
    ''' </summary>
    Property Pc_nro_ruc_presta_servi() As String
        Get
            Return nc_nro_ruc_presta_servi
        End Get
        Set(ByVal Value As String)
            nc_nro_ruc_presta_servi = Value
        End Set
    End Property

    Property Pc_nro_sede_presta_servi() As String
        Get
            Return nc_nro_sede_presta_servi
        End Get
        Set(ByVal Value As String)
            nc_nro_sede_presta_servi = Value
        End Set
    End Property

    Property Pc_nro_tip_docpago() As String
        Get
            Return nc_nro_tip_docpago
        End Get
        Set(ByVal Value As String)
            nc_nro_tip_docpago = Value
        End Set
    End Property

    Property Pc_nro_doc_pago() As String
        Get
            Return nc_nro_doc_pago
        End Get
        Set(ByVal Value As String)
            nc_nro_doc_pago = Value
        End Set
    End Property

    Property Pc_nro_correla_aten() As String
        Get
            Return nc_nro_correla_aten
        End Get
        Set(ByVal Value As String)
            nc_nro_correla_aten = Value
        End Set
    End Property

    Property Pc_nro_correla_serproc_aten() As String
        Get
            Return nc_nro_correla_serproc_aten
        End Get
        Set(ByVal Value As String)
            nc_nro_correla_serproc_aten = Value
        End Set
    End Property

    Property Pc_cod_pieza_dent() As String
        Get
            Return nc_cod_pieza_dent
        End Get
        Set(ByVal Value As String)
            nc_cod_pieza_dent = Value
        End Set
    End Property

    Property Pc_cod_super_denta() As String
        Get
            Return nc_cod_super_denta
        End Get
        Set(ByVal Value As String)
            nc_cod_super_denta = Value
        End Set
    End Property

    Property Pc_nro_recep_eps() As String
        Get
            Return nc_nro_recep_eps
        End Get
        Set(ByVal Value As String)
            nc_nro_recep_eps = Value
        End Set
    End Property


    Property PValidaOdontologia() As Integer
        Get
            Return nValidaOdontologia
        End Get
        Set(ByVal Value As Integer)
            nValidaOdontologia = Value
        End Set
    End Property

    Property pIdFactura() As String
        Get
            Return nIDFACTURA
        End Get
        Set(ByVal Value As String)
            nIDFACTURA = Value
        End Set
    End Property

    Property pFECHAREGISTRO() As String
        Get
            Return nFECHAREGISTRO
        End Get
        Set(ByVal Value As String)
            nFECHAREGISTRO = Value
        End Set
    End Property

    Property pIDERROR() As String
        Get
            Return nIDERROR
        End Get
        Set(ByVal Value As String)
            nIDERROR = Value
        End Set
    End Property

    Property pDESCRIPCION() As String
        Get
            Return nDESCRIPCION
        End Get
        Set(ByVal Value As String)
            nDESCRIPCION = Value
        End Set
    End Property

    Property pOBSERVACIONES() As String
        Get
            Return nOBSERVACIONES
        End Get
        Set(ByVal Value As String)
            nOBSERVACIONES = Value
        End Set
    End Property

    ''' <summary>
    ''' A value that is not 11 digits records error 131 against field iCampo.
    ''' </summary>
    Public Function RucEntidadFactura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        ' i counts non-digit characters and is only computed when the length is 11; a value of any
        ' other length fails through the length test below. Char.IsNumber also accepts non-ASCII
        ' numeric characters. Example: "2010012345X" gives i = 1 and error 131.
        Dim i As Integer = 0
        Dim cValor As String = ""
        Dim bRetorno As Boolean = False

        Try
            If Not (Valor Is Nothing) Or Not (Valor = "") Then

                If Len(Valor) = 11 Then

                    Dim carrVal() As Char

                    carrVal = Valor.ToCharArray()

                    For iTmp As Integer = 0 To carrVal.Length - 1
                        cValor = carrVal(iTmp)
                        If Not Char.IsNumber(cValor) Then i = i + 1
                    Next

                End If

            End If

            If i = 0 And Len(Valor) = 11 Then
                bRetorno = True
                ' The value is stored on both branches so that an error row can still show the RUC
                ' that was read.
                Pc_nro_ruc_presta_servi = Valor
            Else
                bRetorno = False
                Pc_nro_ruc_presta_servi = Valor
                Me.pDESCRIPCION = "Nº de Ruc No Valido"
                Me.pOBSERVACIONES = "Número de Ruc en blanco o Nulo "
                ArrErr.Add("131")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If

            Return bRetorno
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Passes only for exactly five numeric characters. Len returns 0 for Nothing, so a missing
    ''' value fails with 132. For example, "0001A" counts one non-digit and fails, while "00001"
    ''' passes.
    ''' </summary>
    Public Function SedeFActura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim bRetorno As Boolean = False
        Dim cValor As String
        Dim iNroDig As Integer = 0

        If Len(Valor) = 5 Then
            Dim carrVal() As Char

            carrVal = Valor.ToCharArray()

            For iTmp As Integer = 0 To carrVal.Length - 1
                cValor = carrVal(iTmp)
                If Not Char.IsNumber(cValor) Then iNroDig = iNroDig + 1
            Next

        End If

        If iNroDig > 0 Or Len(Valor) <> 5 Then
            bRetorno = False
            Pc_nro_sede_presta_servi = Valor
            Me.pDESCRIPCION = "Sede No Valido"
            Me.pOBSERVACIONES = "Número de Sede en blanco o Nulo "
            ArrErr.Add("132")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            bRetorno = True
            Pc_nro_sede_presta_servi = Valor
        End If

        Return bRetorno
    End Function

    ''' <summary>
    ''' Exact string comparison against "01" through "08" with no padding or trimming, so "1" or "
    ''' 1" fails with 134; the value is stored either way.
    ''' </summary>
    Public Function TipoDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim bRetorno As Boolean = False

        If Valor = "01" Or Valor = "02" Or Valor = "03" Or Valor = "04" Or Valor = "05" Or Valor = "06" Or Valor = "07" Or Valor = "08" Then
            bRetorno = True
            Pc_nro_tip_docpago = Valor
        Else
            bRetorno = False
            Pc_nro_tip_docpago = Valor
            Me.pDESCRIPCION = "Tipo Documento Pago No Valido"
            Me.pOBSERVACIONES = "Tipo Documento Pago No Valido"
            ArrErr.Add("134")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If

        Return bRetorno
    End Function

    ''' <summary>
    ''' The character scan runs only for 11-character values and ignores hyphens. Passing also
    ''' requires EsNumeroDocPago to return True, and that call is made for every length. On failure
    ''' the raw value is kept in Pc_nro_doc_pago; on success the normalized form replaces it.
    ''' </summary>
    Public Function NumeroDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim bRetorno As Boolean = False
        Dim cValor As String
        Dim iNroDig As Integer = 0
        Dim iPos As Integer
        Dim sParte1, sParte2 As String
        If Len(Valor) = 11 Then
            Dim carrVal() As Char

            carrVal = Valor.ToCharArray()

            For iTmp As Integer = 0 To carrVal.Length - 1
                cValor = carrVal(iTmp)

                'CUANDO ENCUENTRE EL '-' NO CONTARLO
                If cValor = "-" Then
                Else
                    If Not Char.IsNumber(cValor) Then iNroDig = iNroDig + 1
                End If
            Next
        End If

        If iNroDig > 0 Or Not EsNumeroDocPago(Valor) Then
            bRetorno = False
            Pc_nro_doc_pago = Valor
            Me.pDESCRIPCION = "Nº Documento Pago No Valido"
            Me.pOBSERVACIONES = "Nº Documento Pago No Valido"
            ArrErr.Add("135")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            bRetorno = True
            ' Both parts are parsed as numbers to drop leading zeros. "0001-000123" is stored as
            ' "1-123".
            iPos = InStr(Valor, "-")
            sParte1 = Int64.Parse(Mid(Valor, 1, iPos - 1))
            sParte2 = Int32.Parse(Mid(Valor, iPos + 1))
            Pc_nro_doc_pago = sParte1 & "-" & sParte2
        End If

        Return bRetorno
    End Function

    ''' <summary>
    ''' Accepts any value whose characters are all digits or spaces, with no length limit. The
    ''' caller trims the field, so an all-blank field arrives as "" and passes. "1 2" passes; "12A"
    ''' fails with 136. Valor must not be Nothing because ToCharArray is called on it directly.
    ''' </summary>
    Public Function CorrelativoAtencion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim bRetorno As Boolean = False
        Dim cValor As String
        Dim iNroDig As Integer = 0

        Dim carrVal() As Char

        carrVal = Valor.ToCharArray()

        For iTmp As Integer = 0 To carrVal.Length - 1
            cValor = carrVal(iTmp)
            If cValor = " " Then
            Else
                If Not Char.IsNumber(cValor) Then iNroDig = iNroDig + 1
            End If
        Next

        If iNroDig > 0 Then
            bRetorno = False
            Pc_nro_correla_aten = Valor
            Me.pDESCRIPCION = "Número Correlativo de Atención no Valido"
            Me.pOBSERVACIONES = "Número Correlativo de Atención no Valido"
            ArrErr.Add("136")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            bRetorno = True
            Pc_nro_correla_aten = Valor.ToString
        End If

        Return bRetorno
    End Function

    ''' <summary>
    ''' Same digit-or-space rule as CorrelativoAtencion, applied to the service correlative; a
    ''' failure records error 137 and keeps the raw value in Pc_nro_correla_serproc_aten.
    ''' </summary>
    Public Function CorrelativoServicios(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim bRetorno As Boolean = False
        Dim cValor As String
        Dim iNroDig As Integer = 0

        Dim carrVal() As Char

        carrVal = Valor.ToCharArray()

        For iTmp As Integer = 0 To carrVal.Length - 1
            cValor = carrVal(iTmp)
            If cValor = " " Then
            Else
                If Not Char.IsNumber(cValor) Then iNroDig = iNroDig + 1
            End If
        Next

        If iNroDig > 0 Then
            bRetorno = False
            Pc_nro_correla_serproc_aten = Valor
            Me.pDESCRIPCION = "Número Correlativo de Servicios no Valido"
            Me.pOBSERVACIONES = "Número Correlativo de Servicios no Valido"
            ArrErr.Add("137")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            bRetorno = True
            Pc_nro_correla_serproc_aten = Valor.ToString
        End If

        Return bRetorno
    End Function

    ''' <summary>
    ''' Only checks that the value is non-empty, so any characters, letters included, pass. It
    ''' writes the backing field directly instead of going through the property. The error code
    ''' string is "DDEN  138", unlike the bare numbers of the other checks, and it reaches the error
    ''' row unchanged.
    ''' </summary>
    Public Function CodigoPiezaDental(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim bRetorno As Boolean = False

        If Len(Valor) > 0 Then
            bRetorno = True
            nc_cod_pieza_dent = Valor
        Else
            bRetorno = False
            nc_cod_pieza_dent = Valor
            Me.pDESCRIPCION = "Codigo Pieza Dental No Valido"
            Me.pOBSERVACIONES = "Codigo Pieza Dental No Valido"
            ArrErr.Add("DDEN  138")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If

        Return bRetorno
    End Function

    ''' <summary>
    ''' Case-sensitive comparison against seven single letters; "m" or a blank fails with 139.
    ''' </summary>
    Public Function SuperficieDental(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim bRetorno As Boolean = False

        If Valor = "M" Or Valor = "L" Or Valor = "D" Or Valor = "V" Or Valor = "O" Or Valor = "I" Or Valor = "P" Then
            bRetorno = True
            nc_cod_super_denta = Valor
        Else
            bRetorno = False
            nc_cod_super_denta = Valor
            Me.pDESCRIPCION = "Superficie Dental No Valido"
            Me.pOBSERVACIONES = "Superficie Dental No Valido"
            ArrErr.Add("139")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If

        Return bRetorno
    End Function

    ''' <summary>
    ''' Every check runs even after an earlier one fails, so one line can produce several error
    ''' rows. i ends equal to the number of entries pushed onto ArrErr for this line, and the
    ''' function returns True only when i is 0.
    ''' </summary>
    Public Function ValidarOdontologia(ByVal Linea As String, ByVal iFila As Integer) As Boolean
        Dim oWrite As System.IO.StreamWriter
        Try
            Dim i As Integer = 0
            Dim cRucEntidadFactura As String
            Dim cSedeFactura As String

            Dim val As String = ""

            'RucEntidadFactura
            cRucEntidadFactura = ""
            cSedeFactura = ""
            ' The layout is 1-based: RUC 1–11, sede 12–16, document type 17–18, document number
            ' 19–29, attention correlative 30–34, service correlative 35–37, tooth 38–39, surface
            ' 40. Mid returns "" for positions past the end, so a short line yields empty fields
            ' that fail their checks instead of throwing.
            val = Mid(Linea, 1, 11)
            cRucEntidadFactura = val
            If (Not Me.RucEntidadFactura(val, 1)) Then i += 1


            'SedeFactura
            val = Mid(Linea, 12, 5)
            cSedeFactura = val
            ' The clinic lookup that follows uses the RUC and sede text as read, even if either
            ' one failed its format check, and reports its failure against field 2.
            If (Not Me.SedeFActura(val, 2)) Then i += 1

            'validar Clinica Hospital
            If (Not Me.bExisteClinica(cRucEntidadFactura, cSedeFactura)) Then i += 1

            'TipoDocPago
            val = Mid(Linea, 17, 2)
            If (Not Me.TipoDocPago(val, 3)) Then i += 1

            'NumeroDocPago
            val = Mid(Linea, 19, 11)
            If (Not Me.NumeroDocPago(val, 4)) Then i += 1


            'CorrelativoAtencion
            val = Trim(Mid(Linea, 30, 5))
            ' Trim removes the padding, so "   12" becomes "12", and the trimmed text is what is
            ' stored in the product row.
            If (Not Me.CorrelativoAtencion(val, 5)) Then i += 1

            'CorrelativoServicios
            val = Trim(Mid(Linea, 35, 3))
            If (Not Me.CorrelativoServicios(val, 6)) Then i += 1

            'CodigoPiezaDental
            val = Mid(Linea, 38, 2)
            If (Not Me.CodigoPiezaDental(val, 7)) Then i += 1


            'SuperficieDental
            val = Mid(Linea, 40, 1)
            If (Not Me.SuperficieDental(val, 8)) Then i += 1


            ' On success the row gets the normalized document number, "000" as c_nro_recep_eps,
            ' and an idFactura built by concatenating RUC, sede, type and normalized number. For
            ' example, "20100123456" + "00001" + "01" + "1-123" gives "2010012345600001011-123".
            If i = 0 Then
                'Estructurar el Producto
                EstructuraProductos(Me.Pc_nro_ruc_presta_servi, Me.Pc_nro_sede_presta_servi, Me.Pc_nro_tip_docpago, Me.Pc_nro_doc_pago, Me.Pc_nro_correla_aten, Me.Pc_nro_correla_serproc_aten, Me.Pc_cod_pieza_dent, Me.Pc_cod_super_denta, "000", Me.Pc_nro_ruc_presta_servi & Me.Pc_nro_sede_presta_servi & Me.Pc_nro_tip_docpago & Me.Pc_nro_doc_pago)
                Me.PValidaOdontologia = 1
            Else
                ' Error rows for a line are numbered 1, 2, … in the IDERROR column, and the error
                ' code itself goes into OBSERVACIONES. The attention correlative goes through Val,
                ' which gives 0 for empty text, into C_NRO_CORRE_PRESTA. The description is
                ' whatever pDESCRIPCION holds after all checks ran, and the timestamp is the
                ' current local time.
                For iTmp As Integer = 0 To ArrErr.Count - 1
                    EstructuraError(iTmp + 1, Me.Pc_nro_ruc_presta_servi, Me.Pc_nro_sede_presta_servi, Me.Pc_nro_tip_docpago, Me.Pc_nro_doc_pago.ToString, Format(Now, "dd/MM/yyyy HH:mm:ss"), Me.pDESCRIPCION, ArrErr(iTmp).ToString, CInt(Conversion.Val(Me.Pc_nro_correla_aten)), 0, Linea, 0, iFila, ArrErrCampo(iTmp), ArrErrDato(iTmp))
                Next

                Me.PValidaOdontologia = 0
                ' Clearing here keeps the three lists empty at the start of the next line; a
                ' passing line adds nothing to them, so no clear is needed on that branch.
                ArrErr.Clear()
                ArrErrCampo.Clear()
                ArrErrDato.Clear()
            End If
            Return i = 0


        Catch ex As Exception
            ' Appends to the log file, creating it if absent, and then rethrows so the caller
            ' still sees the failure.
            oWrite = New System.IO.StreamWriter(pathLog & "\ServicioOdontologico.txt", True)
            oWrite.WriteLine("ValidarOdontologia - Error: " & ex.Message)
            oWrite.Close()
            oWrite = Nothing

            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' Returns the accumulated error table itself, not a copy; it has no columns if no line on this
    ''' instance has failed.
    ''' </summary>
    Public Function ListaErrores() As DataTable
        Return TError
    End Function

    ''' <summary>
    ''' iTmp numbers the lines from 1 and is passed on as the row number stored in error rows. The
    ''' returned table holds only lines that passed every check.
    ''' </summary>
    Public Function ListaServicosOdontologicos(ByVal ruta As String) As DataTable
        Dim odrr As StreamReader
        Dim linea As String
        Dim result As Boolean = True
        Dim iTmp As Integer
        odrr = Nothing
        iTmp = 0
        Try
            linea = ""
            odrr = System.IO.File.OpenText(ruta)
            ' End of file is detected by ReadLine returning Nothing, which leads to the Exit While
            ' below.
            While odrr.Peek() - 1
                linea = odrr.ReadLine()
                If Not (linea Is Nothing) Then
                    iTmp = iTmp + 1
                    ValidarOdontologia(linea, iTmp)
                    If (Me.PValidaOdontologia = 0) Then

                        result = False

                    End If
                Else

                    Exit While
                End If

            End While

            ' Without this, PValidaOdontologia would reflect only the last line, and a valid final
            ' line would hide earlier failures from the caller.
            If Not (result) Then

                Me.PValidaOdontologia = 0
            End If
            Return TOdontologia


        Catch ex As Exception

            Me.PValidaOdontologia = 0
            Dim oWrite As System.IO.StreamWriter
            ' The same log file as ValidarOdontologia, so both methods' messages end up in one
            ' file; the exception is rethrown after logging.
            oWrite = New System.IO.StreamWriter(Me.pathLog & "\ServicioOdontologico.txt", True)
            oWrite.WriteLine("ListaServiciosOdontologicos - Error: " + ex.Message)
            oWrite.Close()
            oWrite = Nothing

            Throw ex

        Finally
            ' Runs on both normal return and exception, so the file handle is released either way.
            If odrr IsNot Nothing Then odrr.Close()
        End Try

    End Function

    ''' <summary>
    ''' Every column is a string and each argument goes through ToString, so no argument may be
    ''' Nothing. Rows are only added, never replaced, so repeated files keep accumulating in the
    ''' same table.
    ''' </summary>
    Public Sub EstructuraProductos(ByVal c_nro_ruc_presta_servi As String, ByVal c_nro_sede_presta_servi As String, ByVal c_nro_tip_docpago As String, ByVal c_nro_doc_pago As String, ByVal c_nro_correla_aten As String, ByVal c_nro_correla_serproc_aten As String, ByVal c_cod_pieza_dent As String, ByVal c_cod_super_denta As String, ByVal c_nro_recep_eps As String, ByVal idFactura As String)
        Try
            Dim myRow As DataRow

            ' The schema is created once, on the first row; later calls only add rows.
            If TOdontologia.Columns.Count = 0 Then
                TOdontologia.Columns.Add("c_nro_ruc_presta_servi", GetType(String))
                TOdontologia.Columns.Add("c_nro_sede_presta_servi", GetType(String))
                TOdontologia.Columns.Add("c_nro_tip_docpago", GetType(String))
                TOdontologia.Columns.Add("c_nro_doc_pago", GetType(String))
                TOdontologia.Columns.Add("c_nro_correla_aten", GetType(String))
                TOdontologia.Columns.Add("c_nro_correla_serproc_aten", GetType(String))
                TOdontologia.Columns.Add("c_cod_pieza_dent", GetType(String))
                TOdontologia.Columns.Add("c_cod_super_denta", GetType(String))
                TOdontologia.Columns.Add("c_nro_recep_eps", GetType(String))
                TOdontologia.Columns.Add("idFactura", GetType(String))

            End If

            myRow = TOdontologia.NewRow

            myRow("c_nro_ruc_presta_servi") = c_nro_ruc_presta_servi.ToString
            myRow("c_nro_sede_presta_servi") = c_nro_sede_presta_servi.ToString
            myRow("c_nro_tip_docpago") = c_nro_tip_docpago.ToString
            myRow("c_nro_doc_pago") = c_nro_doc_pago.ToString
            myRow("c_nro_correla_aten") = c_nro_correla_aten.ToString
            myRow("c_nro_correla_serproc_aten") = c_nro_correla_serproc_aten.ToString
            myRow("c_cod_pieza_dent") = c_cod_pieza_dent.ToString
            myRow("c_cod_super_denta") = c_cod_super_denta.ToString
            myRow("c_nro_recep_eps") = c_nro_recep_eps.ToString
            myRow("idFactura") = idFactura.ToString

            TOdontologia.Rows.Add(myRow)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Builds one row per failed check. C_NRO_CORRE_PRESTA, C_NRO_CORRE_ATE, n9Digitos, iFila and
    ''' iCampo are Integer columns. The two correlatives are assigned as strings, and the DataRow
    ''' converts them back to the Integer column type.
    ''' </summary>
    Public Sub EstructuraError(ByVal IDERROR As String, ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal C_NRO_TIP_DOCPAGO As String, ByVal IDFACTURA As String, ByVal FECHAREGISTRO As String,
                               ByVal DESCRIPCION As String, ByVal OBSERVACIONES As String, ByVal C_NRO_CORRE_PRESTA As Integer, ByVal C_NRO_CORRE_ATE As Integer, ByVal sLinea As String, ByVal n9Digitos As Integer, ByVal iFila As Integer, ByVal iCampo As Integer, ByVal sDato As String)
        Try
            Dim myRow As DataRow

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

            ' Column order in the table, starting with FECHAREGISTRO, differs from the parameter
            ' order, so consumers should address columns by name.
            myRow = TError.NewRow

            myRow("IDERROR") = IDERROR.ToString
            myRow("C_NRO_RUC_PRESTA_SERVI") = C_NRO_RUC_PRESTA_SERVI.ToString
            myRow("C_NRO_SEDE_PRESTA_SERVI") = C_NRO_SEDE_PRESTA_SERVI.ToString
            myRow("C_NRO_TIP_DOCPAGO") = C_NRO_TIP_DOCPAGO.ToString
            myRow("IDFACTURA") = IDFACTURA.ToString
            myRow("FECHAREGISTRO") = FECHAREGISTRO.ToString
            myRow("DESCRIPCION") = DESCRIPCION.ToString
            myRow("OBSERVACIONES") = OBSERVACIONES.ToString
            myRow("C_NRO_CORRE_PRESTA") = C_NRO_CORRE_PRESTA.ToString
            myRow("C_NRO_CORRE_ATE") = C_NRO_CORRE_ATE.ToString
            myRow("LINEA_DE_DATOS") = sLinea
            myRow("n9Digitos") = n9Digitos
            myRow("iFila") = iFila
            myRow("iCampo") = iCampo
            myRow("sDato") = sDato

            TError.Rows.Add(myRow)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Delegates the lookup to a new Liquidaciones built from this instance's connection string and
    ''' log path, and the function name holds its result. When the clinic is not found, it records
    ''' error 133 against field 2 with data such as "RUC=|20100123456|, Sede=|00001|", where the
    ''' pipes make leading or trailing spaces visible. Description and observation get the same
    ''' text.
    ''' </summary>
    Public Function bExisteClinica(ByVal cRuc As String, ByVal cSede As String) As Boolean
        oLiq = New Liquidaciones(Me.connectionString, Me.pathLog)
        bExisteClinica = oLiq.bExisteClinica(cRuc, cSede)
        If Not bExisteClinica Then
            Me.pDESCRIPCION = "La Clínica no esta registrada en la Base de Datos. " & "RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
            Me.pOBSERVACIONES = "La Clínica no esta registrada en la Base de Datos. " & "RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
            ArrErr.Add("133")
            ArrErrCampo.Add(2)
            ArrErrDato.Add("RUC=|" & cRuc & "|, Sede=|" & cSede & "|")
        End If

    End Function




End Class
