' Validates a fixed-width text file of pharmacy product lines and splits it into a table of
' accepted rows and a table of error rows. ListaProductos reads the file and hands each line to
' ValidarProductosFarmacia, which cuts the line at fixed positions into sixteen fields and passes
' each one to its own field validator. Each validator stores its value in a per-line field. On
' failure it also appends an error code, field number and offending text to three parallel lists
' and sets the description properties. A clinic lookup through Liquidaciones and a diagnosis
' lookup through an Oracle stored procedure add database checks. A clean line becomes one
' TProductos row, while a failing line becomes one TError row per recorded error, after which the
' lists are emptied. Both tables keep growing for the life of the instance.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Oracle
Imports System.Data.OracleClient

Public Class ProductosFarmacia
    ''' <summary>
    ''' ArrErr, ArrErrCampo and ArrErrDato are parallel lists: index k in each holds the error code,
    ''' the field number and the offending text of one failure on the current line. Validators
    ''' append to them, and ValidarProductosFarmacia reads them by index and empties them once the
    ''' line's error rows are written.
    ''' </summary>
    Private ArrErr As New ArrayList
    Private ArrErrCampo As New ArrayList
    Private ArrErrDato As New ArrayList
    ''' <summary>
    ''' Used only for the clinic existence check in bExisteClinica, and built in the constructor
    ''' from the same connection string as db.
    ''' </summary>
    Private oLiq As Liquidaciones
    ''' <summary>
    ''' Folder that receives the append-mode log files InsertarDatos.txt and ProductosFarmacia.txt.
    ''' </summary>
    Private pathLog As String
    ''' <summary>
    ''' Oracle database used by ValidaDiagnostico to run the diagnosis lookup procedure.
    ''' </summary>
    Public db As Database = Nothing

    ''' <summary>
    ''' These fields hold the current line's values. Every validator assigns its field on both
    ''' outcomes, so after ValidarProductosFarmacia runs they all describe that line and none keeps
    ''' a value from an earlier one. NumeroDocPago stores a normalized form rather than the raw
    ''' text.
    ''' </summary>
    Private nc_nro_ruc_presta_servi As String
    Private nc_nro_sede_presta_servi As String
    Private nc_nro_tip_docpago As String
    Private nc_nro_doc_pago As String
    Private nc_nro_correla_presta As String
    Private nc_cod_correla_produc As String
    Private nc_cod_tipo_prod As String
    Private nc_cod_producto As String
    Private ni_cant_prod As String
    Private nf_monto_unit As String
    Private nf_cod_pago_prod As String
    Private nf_monto_cubre_prod_farma As String
    Private nf_monto_nocubre_prod_farma As String
    Private nc_cod_diagnostico As String
    Private nc_nro_ruc_farma As String
    Private nc_prod_exclu_igv As String
    ''' <summary>
    ''' No validator in this class assigns this field; the accepted row gets the literal "0000" for
    ''' that column instead.
    ''' </summary>
    Private nc_nro_recep_eps As String

    ''' <summary>
    ''' Holds 1 after a line or file passed validation and 0 after a failure. ListaProductos
    ''' combines the per-line values into a file-level result.
    ''' </summary>
    Private nValidaProductos As Integer
    Private nIDFACTURA As String
    Private nFECHAREGISTRO As String
    Private nIDERROR As String
    ''' <summary>
    ''' nDESCRIPCION and nOBSERVACIONES hold the message of the most recent failing check. They are
    ''' not reset between lines, so they only describe the current line when that line has errors.
    ''' </summary>
    Private nDESCRIPCION As String
    Private nOBSERVACIONES As String

    ''' <summary>
    ''' Accepted rows and error rows. Columns are added by EstructuraProductos and EstructuraError
    ''' on first use, and rows are never removed, so both tables accumulate across every line and
    ''' file processed by this instance.
    ''' </summary>
    Private TProductos As New DataTable
    Private TError As New DataTable

    ''' <summary>
    ''' A connection failure is logged to InsertarDatos.txt and rethrown.
    ''' </summary>
    Sub New(ByVal connectionString As String, ByVal pathLog As String)
        Me.pathLog = pathLog
        Try
            db = New OracleDatabase(connectionString)
            oLiq = New Liquidaciones(connectionString, pathLog)
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("Surgieron errores al intentar conectarse a la Base de Datos <ProductosFarmacia.Oracle>." & ex.Message)
            sw.Close()
            sw = Nothing
            Throw
        End Try
    End Sub
    Public Property Pc_nro_ruc_presta_servi() As String
        Get
            Return nc_nro_ruc_presta_servi
        End Get
        Set(ByVal Value As String)
            nc_nro_ruc_presta_servi = Value
        End Set
    End Property
    Public Property Pc_nro_sede_presta_servi() As String
        Get
            Return nc_nro_sede_presta_servi
        End Get
        Set(ByVal Value As String)
            nc_nro_sede_presta_servi = Value
        End Set
    End Property
    Public Property Pc_nro_tip_docpago() As String
        Get
            Return nc_nro_tip_docpago
        End Get
        Set(ByVal Value As String)
            nc_nro_tip_docpago = Value
        End Set
    End Property
    Public Property Pc_nro_doc_pago() As String
        Get
            Return nc_nro_doc_pago
        End Get
        Set(ByVal Value As String)
            nc_nro_doc_pago = Value
        End Set
    End Property
    Public Property Pc_nro_correla_presta() As String
        Get
            Return nc_nro_correla_presta
        End Get
        Set(ByVal Value As String)
            nc_nro_correla_presta = Value
        End Set
    End Property
    Public Property Pc_cod_correla_produc() As String
        Get
            Return nc_cod_correla_produc
        End Get
        Set(ByVal Value As String)
            nc_cod_correla_produc = Value
        End Set
    End Property
    Public Property Pc_cod_tipo_prod() As String
        Get
            Return nc_cod_tipo_prod
        End Get
        Set(ByVal Value As String)
            nc_cod_tipo_prod = Value
        End Set
    End Property
    Public Property Pc_cod_producto() As String
        Get
            Return nc_cod_producto
        End Get
        Set(ByVal Value As String)
            nc_cod_producto = Value
        End Set
    End Property
    Public Property Pi_cant_prod() As String
        Get
            Return ni_cant_prod
        End Get
        Set(ByVal Value As String)
            ni_cant_prod = Value
        End Set
    End Property
    Public Property Pf_monto_unit() As String
        Get
            Return nf_monto_unit
        End Get
        Set(ByVal Value As String)
            nf_monto_unit = Value
        End Set
    End Property
    Public Property Pf_cod_pago_prod() As String
        Get
            Return nf_cod_pago_prod
        End Get
        Set(ByVal Value As String)
            nf_cod_pago_prod = Value
        End Set
    End Property
    Public Property Pf_monto_cubre_prod_farma() As String
        Get
            Return nf_monto_cubre_prod_farma
        End Get
        Set(ByVal Value As String)
            nf_monto_cubre_prod_farma = Value
        End Set
    End Property
    Public Property Pf_monto_nocubre_prod_farma() As String
        Get
            Return nf_monto_nocubre_prod_farma
        End Get
        Set(ByVal Value As String)
            nf_monto_nocubre_prod_farma = Value
        End Set
    End Property
    Public Property Pc_cod_diagnostico() As String
        Get
            Return nc_cod_diagnostico
        End Get
        Set(ByVal Value As String)
            nc_cod_diagnostico = Value
        End Set
    End Property
    Public Property Pc_nro_ruc_farma() As String
        Get
            Return nc_nro_ruc_farma
        End Get
        Set(ByVal Value As String)
            nc_nro_ruc_farma = Value
        End Set
    End Property
    Public Property Pc_prod_exclu_igv() As String
        Get
            Return nc_prod_exclu_igv
        End Get
        Set(ByVal Value As String)
            nc_prod_exclu_igv = Value
        End Set
    End Property
    Public Property Pc_nro_recep_eps() As String
        Get
            Return nc_nro_recep_eps
        End Get
        Set(ByVal Value As String)
            nc_nro_recep_eps = Value
        End Set
    End Property

    Public Property PValidaProductos() As Integer
        Get
            Return nValidaProductos
        End Get
        Set(ByVal Value As Integer)
            nValidaProductos = Value
        End Set
    End Property
    Public Property pIdFactura() As String
        Get
            Return nIDFACTURA
        End Get
        Set(ByVal Value As String)
            nIDFACTURA = Value
        End Set
    End Property
    Public Property pFECHAREGISTRO() As String
        Get
            Return nFECHAREGISTRO
        End Get
        Set(ByVal Value As String)
            nFECHAREGISTRO = Value
        End Set
    End Property
    Public Property pIDERROR() As String
        Get
            Return nIDERROR
        End Get
        Set(ByVal Value As String)
            nIDERROR = Value
        End Set
    End Property
    Public Property pDESCRIPCION() As String
        Get
            Return nDESCRIPCION
        End Get
        Set(ByVal Value As String)
            nDESCRIPCION = Value
        End Set
    End Property
    Public Property pOBSERVACIONES() As String
        Get
            Return nOBSERVACIONES
        End Get
        Set(ByVal Value As String)
            nOBSERVACIONES = Value
        End Set
    End Property

    ''' <summary>
    ''' Field 1 accepts only an 11-character value made entirely of numeric characters, e.g.
    ''' "20123456789". "2012345678A" or a 10-digit value fails with code 70. The value is stored
    ''' either way, so error rows can still show it. Char.IsNumber accepts any Unicode numeric
    ''' character, not just 0-9.
    ''' </summary>
    Function RucEntidadFactura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim i As Integer = 0
        Dim v As String = ""
        Dim xRetorno As Boolean = False
        '02
        Try
            ' Nothing and "" compare equal in VB, so a Nothing value skips the scan and then fails
            ' the length test below, since Len(Nothing) is 0.
            If Not (Valor Is Nothing) Or Not (Valor = "") Then
                If (Len(Valor) = 11) Then
                    For Each v In Valor.ToCharArray
                        If Not Char.IsNumber(CChar(v)) Then
                            i += 1
                        End If
                    Next
                End If
            End If
            If i = 0 And Len(Valor) = 11 Then
                xRetorno = True
                Pc_nro_ruc_presta_servi = Valor
            Else
                Pc_nro_ruc_presta_servi = Valor
                pDESCRIPCION = "Número de Ruc no Valido"
                pOBSERVACIONES = "Número de Ruc no Valido"
                ArrErr.Add("70")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
                xRetorno = False
            End If
            Return xRetorno
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Field 2 is valid only when it has exactly five numeric characters, e.g. "00001"; anything
    ''' else records code 71. A wrong length fails even though no character was scanned, because the
    ''' decision tests the length again.
    ''' </summary>
    Function SedeFActura(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim v As String = ""
        Dim i As Integer
        Dim xRetorno As Boolean = False
        '03
        i = 0
        If Len(Valor) = 5 Then
            For Each v In Valor.ToCharArray
                If Not Char.IsNumber(CChar(v)) Then
                    i += 1
                End If
            Next
        End If
        If i > 0 Or Len(Valor) <> 5 Then
            xRetorno = False
            Pc_nro_sede_presta_servi = Valor
            pDESCRIPCION = "Sede No Valido"
            pOBSERVACIONES = "Sede No Valido"
            ArrErr.Add("71")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            xRetorno = True
            Pc_nro_sede_presta_servi = Valor
        End If
        Return xRetorno

    End Function
    ''' <summary>
    ''' Field 3 accepts only the eight two-character codes "01" through "08"; "1" or "09" records
    ''' code 73.
    ''' </summary>
    Function TipoDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        '04
        Dim xRetorno As Boolean = False
        If Valor = "01" Or Valor = "02" Or Valor = "03" Or Valor = "04" Or Valor = "05" Or Valor = "06" Or Valor = "07" Or Valor = "08" Then
            xRetorno = True
            Pc_nro_tip_docpago = Valor
        Else
            xRetorno = False
            Pc_nro_tip_docpago = Valor
            pDESCRIPCION = "Tipo Documento Pago No Valido"
            pOBSERVACIONES = "Tipo Documento Pago No Valido"
            ArrErr.Add("73")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return xRetorno
    End Function
    ''' <summary>
    ''' Field 4: an 11-character value is scanned for characters that are neither digits nor
    ''' hyphens. The value fails with code 74 if any are found or if EsNumeroDocPago rejects it. On
    ''' success the stored form is normalized, and that form becomes part of the idFactura key built
    ''' in ValidarProductosFarmacia.
    ''' </summary>
    Function NumeroDocPago(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim xRetorno As Boolean = False
        Dim i As Integer = 0
        Dim v As String = ""
        '05
        If Len(Valor) = 11 Then
            For Each v In Valor.ToCharArray
                If Not (v = "-") Then
                    If Not Char.IsNumber(CChar(v)) Then
                        i += 1
                    End If
                End If
            Next
        End If
        ' A value of any length other than 11 skips the scan above, so EsNumeroDocPago alone
        ' decides it.
        If i > 0 Or Not EsNumeroDocPago(Valor) Then
            xRetorno = False
            Pc_nro_doc_pago = Valor
            pDESCRIPCION = "Número Documento Pago No Valido"
            pOBSERVACIONES = "Número Documento Pago No Valido"
            ArrErr.Add("74")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            xRetorno = True
            Dim n As Integer
            Dim Uno As String
            Dim Dos As String
            ' Parsing both halves drops leading zeros but keeps the hyphen, so "0001-000123" is
            ' stored as "1-123".
            n = InStr(Valor, "-")
            ' Mid splits the value around the first hyphen found by InStr. A Parse failure here
            ' throws instead of returning False, and the exception leaves through
            ' ValidarProductosFarmacia's log-and-rethrow.
            Uno = Int64.Parse(Mid(Valor, 1, n - 1))
            Dos = Int32.Parse(Mid(Valor, n + 1))
            Pc_nro_doc_pago = Uno & "-" & Dos
        End If
        Return xRetorno
    End Function
    ''' <summary>
    ''' Field 5 is the five characters from position 30 and is stored unchanged on success, e.g.
    ''' "00012". The caller does not trim it, so a padded value such as "12   " records code 75.
    ''' </summary>
    Function CorrelativoPrestacion(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim Valido As Boolean
        Dim v As String = ""
        Dim i As Integer = 0
        Dim xRetorno As Boolean = False
        '06
        Valido = False
        ' Rejects a value with any character that is not a digit, and an empty one.
        For Each v In Valor.ToCharArray
            If Not Char.IsNumber(CChar(v)) Then
                i += 1
            Else
                ' Valido turns True at the first digit. It only decides the empty case, because
                ' any non-digit already fails through i.
                Valido = True
            End If
        Next
        If i > 0 Or Valido = False Then
            xRetorno = False
            Pc_nro_correla_presta = Valor
            pDESCRIPCION = "Correlativo de Prestación No Valido"
            pOBSERVACIONES = "Correlativo de Prestación No pertenece al rango númerico [0-9]"
            ArrErr.Add("75")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            xRetorno = True
            Pc_nro_correla_presta = Valor.ToString
        End If
        Return xRetorno
    End Function
    ''' <summary>
    ''' Field 6 is trimmed by the caller. Any non-numeric character records code 76, but an empty
    ''' value passes because the loop never runs.
    ''' </summary>
    Function CorrelativoProductos(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim v As String = ""
        Dim i As Integer = 0
        Dim xRetorno As Boolean = False
        '07
        For Each v In Valor.ToCharArray
            If Not Char.IsNumber(CChar(v)) Then
                i += 1
            End If
        Next
        If i > 0 Then
            xRetorno = False
            Me.nc_cod_correla_produc = Valor
            pDESCRIPCION = "Correlativo de Producto No Valido"
            pOBSERVACIONES = "Correlativo de Producto No pertenece ala rango númerico [0-9]"
            ArrErr.Add("76")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            xRetorno = True
            Me.nc_cod_correla_produc = Valor.ToString
        End If
        Return xRetorno
    End Function
    ''' <summary>
    ''' Field 7 is a single character that must be "C", "I", "M" or "R"; anything else, including a
    ''' blank, records code 77.
    ''' </summary>
    Function TipoProducto(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        '08
        Dim xRetorno As Boolean = False
        If Valor = "C" Or Valor = "I" Or Valor = "M" Or Valor = "R" Then
            xRetorno = True
            Pc_cod_tipo_prod = Valor
        Else
            xRetorno = False
            Pc_cod_tipo_prod = Valor
            pDESCRIPCION = "Tipo de Producto de farmacia no valido"
            pOBSERVACIONES = "Tipo de Producto de farmacia no valido"
            ArrErr.Add("77")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return xRetorno
    End Function
    ''' <summary>
    ''' Field 8 is checked only for emptiness. The 11-character slice from position 39 is not empty
    ''' on a full-length line, even when it is all spaces, so code 78 appears only when the line
    ''' ends before position 39.
    ''' </summary>
    Function CodProducto(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        '09
        Dim xRetorno As Boolean = False
        If Len(Valor) > 0 Then
            xRetorno = True
            Pc_cod_producto = Valor
        Else
            xRetorno = False
            Pc_cod_producto = Valor
            pDESCRIPCION = "Codigo de Producto Farmacia No Valido"
            pOBSERVACIONES = "Codigo de Producto no pertenece a la tabla ProductosFarmacia"
            ArrErr.Add("78")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return xRetorno
    End Function
    ''' <summary>
    ''' Field 9 accepts digits, periods and spaces in any order and any number, so "   12.5", an
    ''' all-blank slice and an empty value all pass. Any other character records code 79.
    ''' </summary>
    Function CantidadProducto(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim v As String = ""
        Dim i As Integer = 0
        Dim xRetorno As Boolean = False
        '10
        For Each v In Valor.ToCharArray
            If v = "." Then
            ElseIf v = " " Then
            Else
                If Not Char.IsNumber(CChar(v)) Then
                    i += 1
                End If
            End If
        Next
        If i > 0 Then
            xRetorno = False
            Pi_cant_prod = Valor
            pDESCRIPCION = "Cantidad de Pruducto no Valido"
            pOBSERVACIONES = "Cantidad de Pruducto no se encuentra dentro el rango numerico de [0-9]"
            ArrErr.Add("79")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            xRetorno = True
            Pi_cant_prod = Valor.ToString
        End If
        Return xRetorno
    End Function
    ''' <summary>
    ''' Field 10 is 14 characters from position 57. Digits, periods and spaces may appear anywhere,
    ''' but the third character from the end must be a period and the last two must be numeric. For
    ''' example, "00000000125.50" passes, while "000000001255.0" fails with code 80 because its
    ''' third-from-last character is "5".
    ''' </summary>
    Function MontoUnitario(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim xRetorno As Boolean = False
            Dim i As Integer = 0
            Dim v As String = ""

            For Each v In Valor.ToCharArray
                If v = "." Then
                ElseIf v = " " Then
                Else
                    If Not Char.IsNumber(CChar(v)) Then
                        i += 1
                    End If
                End If
            Next
            ' A value shorter than three characters makes Substring throw
            ' ArgumentOutOfRangeException, which is rethrown rather than reported as code 80.
            If Not Valor.Substring(Len(Valor) - 3, 1) = "." Then
                i += 1
            End If
            Dim Decimales = Valor.Substring(Len(Valor) - 2, 2)
            ' This loop skips periods, so only spaces or other non-numeric characters in the last
            ' two positions add to i. A trailing space, as in "  125.50 ", is therefore counted
            ' because it moves the decimals.
            For Each v In Decimales
                If Not v = "." Then
                    If Not Char.IsNumber(CChar(v)) Then
                        i += 1
                    End If

                End If
            Next
            If i > 0 Then
                xRetorno = False
                Pf_monto_unit = Valor
                pDESCRIPCION = "Monto Unitario  No Valido"
                pOBSERVACIONES = "Monto Unitario no se encuentra dentro el rango numerico de [0-9]"
                ArrErr.Add("80")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            Else
                xRetorno = True
                Pf_monto_unit = Valor
            End If
            Return xRetorno
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Field 11, from position 71, follows the same format rules as MontoUnitario and records code
    ''' 81. It needs digits, periods or spaces, a period third from the end, and numeric last two
    ''' characters.
    ''' </summary>
    Function CodPagoProducto(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim xRetorno As Boolean = False
            Dim i As Integer = 0
            Dim v As String = ""

            For Each v In Valor.ToCharArray
                If v = "." Then
                ElseIf v = " " Then
                Else
                    If Not Char.IsNumber(CChar(v)) Then
                        i += 1
                    End If
                End If
            Next
            If Not Valor.Substring(Len(Valor) - 3, 1) = "." Then
                i += 1
            End If
            Dim Decimales = Valor.Substring(Len(Valor) - 2, 2)
            For Each v In Decimales
                If Not v = "." Then
                    If Not Char.IsNumber(CChar(v)) Then
                        i += 1
                    End If
                End If
            Next
            If i > 0 Then
                xRetorno = False
                Pf_cod_pago_prod = Valor
                pDESCRIPCION = "Cod Pago No Valido"
                pOBSERVACIONES = "CodPago no se encuentra dentro el rango numerico de [0-9]"
                ArrErr.Add("81")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            Else
                xRetorno = True
                Pf_cod_pago_prod = Valor
            End If
            Return xRetorno
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    'Campos 12
    Function MontoCubreProductosFarmacia(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim xRetorno As Boolean = False
            Dim i As Integer = 0
            Dim v As String = ""
            For Each v In Valor.ToCharArray
                If v = "." Then
                ElseIf v = " " Then
                ElseIf v = "-" Then
                Else
                    If Not Char.IsNumber(CChar(v)) Then
                        i += 1
                    End If
                End If
            Next
            If Not Valor.Substring(Len(Valor) - 3, 1) = "." Then
                i += 1
            End If
            Dim Decimales = Valor.Substring(Len(Valor) - 2, 2)
            For Each v In Decimales
                If Not v = "." Then
                    If Not Char.IsNumber(CChar(v)) Then
                        i += 1
                    End If

                End If
            Next
            If i > 0 Then
                xRetorno = False
                Pf_monto_cubre_prod_farma = Valor
                pDESCRIPCION = "Monto Cubierto No Valido. Monto=|" & Valor & "|"
                pOBSERVACIONES = "Monto Cubierto  se encuentra fuera del rango numerico de [0-9]. Monto=|" & Valor & "|"
                ArrErr.Add("82")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add("Monto=|" & Valor & "|")
            Else
                xRetorno = True
                Pf_monto_cubre_prod_farma = Valor
            End If
            Return xRetorno
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ' Campos 13
    Function MontoNoCubreProductosFarmacia(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Try
            Dim xRetorno As Boolean = False
            Dim i As Integer = 0
            Dim v As String = ""
            If Not Trim(Valor) Is Nothing Or Not Trim(Valor) = " " Then
                For Each v In Valor.ToCharArray
                    If Not v = "." Then
                        If Not v = " " Then
                            If Not Char.IsNumber(CChar(v)) Then
                                i += 1
                            End If
                        End If
                    End If
                Next
                ' Blank values reach this test too. With a 14-space slice the character three from
                ' the end is a space, so no error is counted.
                If Not Valor.Substring(Len(Valor) - 3, 1) = "." Then
                    If Not Valor.Substring(Len(Valor) - 3, 1) = " " Then
                        i += 1
                    End If
                End If
                If Not (LTrim(RTrim(Valor)) = "") Then
                    Dim Decimales = Valor.Substring(Len(Valor) - 2, 2)
                    For Each v In Decimales
                        If Not v = "." Then
                            If Not v = " " Then
                                If Not Char.IsNumber(CChar(v)) Then
                                    i += 1
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            If i > 0 Then
                xRetorno = False
                Pf_monto_nocubre_prod_farma = Valor
                pDESCRIPCION = "Monto No Cubierto No Valido"
                pOBSERVACIONES = "Monto No Cubierto se encuentra fuera del rango numerico de [0-9]"
                ArrErr.Add("83")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            Else
                xRetorno = True
                Pf_monto_nocubre_prod_farma = Valor
            End If
            Return xRetorno
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Runs the stored procedure VEXISTE_DIAGNOSTICO with the trimmed code and returns the integer
    ''' it writes to its xsalida output parameter; DiagnosticoAsociado treats 1 as found. The
    ''' xsalida argument sits where Enterprise Library's AddOutParameter takes the parameter size,
    ''' so it does not seed the result. Any failure is appended to ProductosFarmacia.txt and
    ''' rethrown, which aborts the whole file in ListaProductos.
    ''' </summary>
    Function ValidaDiagnostico(ByVal xcod_diagnostico As String, ByVal xsalida As Integer) As Integer
        Try
            Dim cm As OracleCommand = db.GetStoredProcCommand("VEXISTE_DIAGNOSTICO")
            db.AddInParameter(cm, "xcod_diagnostico", DbType.String, Trim(xcod_diagnostico))
            db.AddOutParameter(cm, "xsalida", DbType.Int32, xsalida)
            db.ExecuteNonQuery(cm)
            Dim n As Integer = db.GetParameterValue(cm, "xsalida")
            Return n
        Catch ex As Exception
            Dim sw As New System.IO.StreamWriter(pathLog & "\ProductosFarmacia.txt", True)
            sw.WriteLine("ValidaDiagnostico - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Field 14 is trimmed by the caller. An empty code is accepted without a database call.
    ''' Otherwise it is valid only when ValidaDiagnostico returns exactly 1, and any other return
    ''' records code 84.
    ''' </summary>
    Function DiagnosticoAsociado(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim xRetorno As Boolean = False
        If Len(Valor) > 0 Then
            If ValidaDiagnostico(Valor, 0) = 1 Then
                xRetorno = True
                Pc_cod_diagnostico = Valor
            Else
                xRetorno = False
                Pc_cod_diagnostico = Valor
                pDESCRIPCION = "Diagnostico Asociado No Valido"
                pOBSERVACIONES = "Diagnostico Asociado No se encuentra registrada en la tabla Diagnosticos"
                ArrErr.Add("84")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If
        Else
            xRetorno = True
            Pc_cod_diagnostico = Valor
        End If
        Return xRetorno
    End Function
    ''' <summary>
    ''' Field 15, from position 120, is scanned only when it is exactly 11 characters long, and
    ''' spaces are skipped in the scan. A non-numeric character in an 11-character value records
    ''' code 85. An all-blank value passes, and so does one of another length, such as one cut short
    ''' by the end of the line.
    ''' </summary>
    Function RucDispenzador(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        Dim i As Integer = 0
        Dim v As String = ""
        Dim xRetorno As Boolean = False
        '30
        Try
            If Not Valor Is Nothing Then
                ' The length is turned into text, trimmed and converted to Double before being
                ' compared to 11. The outcome is the same as comparing Len(Valor) directly.
                If CType(LTrim(RTrim(CStr(Len(Valor)))), Double) = 11 Then
                    For Each v In Valor.ToCharArray
                        If Not (v = " ") Then
                            If Not Char.IsNumber(CChar(v)) Then
                                i += 1
                            End If
                        End If
                    Next
                End If
            End If
            If i = 0 Then
                xRetorno = True
                Pc_nro_ruc_farma = Valor
            Else
                xRetorno = False
                Pc_nro_ruc_farma = Valor
                pDESCRIPCION = "Número Ruc No Valido"
                pOBSERVACIONES = "Número de Ruc no Valido"
                ArrErr.Add("85")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
            End If
            Return xRetorno
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Field 16 is the single character at position 131. Only "A" or "D" is accepted, and a blank
    ''' or missing character records code 86.
    ''' </summary>
    Function ExeptoIgv(ByVal Valor As String, ByVal iCampo As Integer) As Boolean
        '31
        Dim xRetorno As Boolean = False
        If Valor = "A" Or Valor = "D" Then
            xRetorno = True
            Pc_prod_exclu_igv = Valor
        Else
            xRetorno = False
            Pc_prod_exclu_igv = Valor
            Me.pDESCRIPCION = "Excluye Igv No Valido"
            Me.pOBSERVACIONES = "Excluye Igv No Valido"
            ArrErr.Add("86")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return xRetorno
    End Function

    ''' <summary>
    ''' Splits one fixed-width line into sixteen fields and runs every check without stopping at the
    ''' first failure, so every problem on the line is recorded. iFila is the 1-based line number
    ''' used in the error rows. Returns True and adds one TProductos row when nothing failed;
    ''' otherwise it adds one TError row per recorded error.
    ''' </summary>
    Function ValidarProductosFarmacia(ByVal Linea As String, ByVal iFila As Integer) As Boolean
        Try
            Dim SwErr As Integer = 0
            Dim sRuc As String = ""
            Dim sSede As String = ""
            Dim i As Integer = 0
            Dim IdFactura As String = ""

            '15-07-2007
            IdFactura = Mid(Linea, 1, 11)
            sRuc = IdFactura
            If RucEntidadFactura(IdFactura, 1) = False Then SwErr += 1
            IdFactura = Mid(Linea, 12, 5)
            sSede = IdFactura
            If SedeFActura(IdFactura, 2) = False Then SwErr += 1

            '11/07/07
            If bExisteClinica(sRuc, sSede) = False Then SwErr += 1

            IdFactura = Mid(Linea, 17, 2)
            If TipoDocPago(IdFactura, 3) = False Then SwErr += 1
            IdFactura = Mid(Linea, 19, 11)
            If NumeroDocPago(IdFactura, 4) = False Then SwErr += 1
            IdFactura = Mid(Linea, 30, 5)
            If CorrelativoPrestacion(IdFactura, 5) = False Then SwErr += 1
            IdFactura = Trim(Mid(Linea, 35, 3))
            If CorrelativoProductos(IdFactura, 6) = False Then SwErr += 1
            IdFactura = Mid(Linea, 38, 1)
            If TipoProducto(IdFactura, 7) = False Then SwErr += 1

            IdFactura = Mid(Linea, 39, 11)
            If CodProducto(IdFactura, 8) = False Then SwErr += 1
            IdFactura = Mid(Linea, 50, 7)
            If CantidadProducto(IdFactura, 9) = False Then SwErr += 1
            IdFactura = Mid(Linea, 57, 14)
            If MontoUnitario(IdFactura, 10) = False Then SwErr += 1

            IdFactura = Mid(Linea, 71, 14)
            If CodPagoProducto(IdFactura, 11) = False Then SwErr += 1
            IdFactura = Mid(Linea, 85, 14)
            If MontoCubreProductosFarmacia(IdFactura, 12) = False Then SwErr += 1
            IdFactura = Mid(Linea, 99, 14)
            If MontoNoCubreProductosFarmacia(IdFactura, 13) = False Then SwErr += 1
            IdFactura = Trim(Mid(Linea, 113, 7))
            If DiagnosticoAsociado(IdFactura, 14) = False Then SwErr += 1
            IdFactura = Mid(Linea, 120, 11)
            If RucDispenzador(IdFactura, 15) = False Then SwErr += 1
            IdFactura = Mid(Linea, 131, 1)
            If ExeptoIgv(IdFactura, 16) = False Then SwErr += 1

            If SwErr = 0 Then
                ' On success, the receipt column gets the literal "0000". idFactura is the
                ' concatenation of RUC, sede, document type and normalized document number, e.g.
                ' "20123456789" & "00001" & "01" & "1-123" gives "2012345678900001011-123".
                EstructuraProductos(Me.nc_nro_ruc_presta_servi, Me.nc_nro_sede_presta_servi, Me.nc_nro_tip_docpago, Me.nc_nro_doc_pago, Me.nc_nro_correla_presta, Me.nc_cod_correla_produc, Me.nc_cod_tipo_prod, Me.nc_cod_producto, Me.ni_cant_prod, Me.nf_monto_unit, Me.nf_cod_pago_prod, Me.nf_monto_cubre_prod_farma, Me.nf_monto_nocubre_prod_farma, Me.nc_cod_diagnostico, Me.nc_nro_ruc_farma, Me.nc_prod_exclu_igv, "0000", Me.nc_nro_ruc_presta_servi & Me.nc_nro_sede_presta_servi & Me.nc_nro_tip_docpago & Me.nc_nro_doc_pago)
                PValidaProductos = 1
            Else
                ' Each error row takes its code, field number and data from the same index of the
                ' three lists. Its IDERROR is the 1-based position within this line, so numbering
                ' restarts at "1" for every line. Sequences that are not fully numeric are
                ' converted through Val, e.g. "12A" gives 12 and a blank gives 0.
                For i = 0 To ArrErr.Count - 1
                    EstructuraError(CStr(i + 1), _
                                    Me.nc_nro_ruc_presta_servi, _
                                    Me.nc_nro_sede_presta_servi, _
                                    Me.nc_nro_tip_docpago, _
                                    Me.nc_nro_doc_pago.ToString, _
                                    Format(Now, "dd/MM/yyyy HH:mm:ss"), _
                                    pDESCRIPCION, ArrErr.Item(i).ToString, _
                                    CInt(Val(Me.nc_nro_correla_presta)), _
                                    CInt(Val(Me.nc_cod_correla_produc)), _
                                    Linea, 0, iFila, _
                                    ArrErrCampo.Item(i), _
                                    ArrErrDato.Item(i))
                Next
                PValidaProductos = 0
                ' Clearing here keeps the lists empty at the start of the next line. On the
                ' success path they are already empty, because every failed check adds an entry
                ' and increments SwErr.
                ArrErr.Clear()
                ArrErrCampo.Clear()
                ArrErrDato.Clear()
            End If
            Return SwErr = 0
        Catch ex As Exception
            ' Any exception from a validator, the clinic lookup or the diagnosis procedure is
            ' logged under this method's name and rethrown to ListaProductos.
            Dim sw As New System.IO.StreamWriter(pathLog & "\ProductosFarmacia.txt", True)
            sw.WriteLine("ValidarProductosFarmacia - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the shared error table, which has no columns until the first error row has been
    ''' written.
    ''' </summary>
    Public Function ListaErrores() As DataTable
        Return TError
    End Function

    ''' <summary>
    ''' Validates every line of the text file at ruta and returns the accepted-row table; rejected
    ''' lines are read through ListaErrores. PValidaProductos ends as 1 for an empty file or when
    ''' every line passed. It ends as 0 when any line failed or an exception occurred.
    ''' </summary>
    Public Function ListaProductos(ByVal ruta As String) As DataTable
        Dim SwOK As Boolean = True
        Dim sr As System.IO.StreamReader = Nothing
        Dim lLP As Integer = 0
        Try
            Dim linea As String = ""
            Dim n As Integer = 0
            sr = System.IO.File.OpenText(ruta)
            ' ReadLine returning Nothing at the end of the file is what exits this loop, through
            ' the Exit While below.
            While sr.Peek - 1 <> 0
                linea = sr.ReadLine()
                If Not linea Is Nothing Then
                    ' lLP counts lines from 1 and becomes the iFila of any error rows for that
                    ' line.
                    lLP += 1
                    ValidarProductosFarmacia(linea, lLP)
                    n += 1
                    ' Each line overwrites PValidaProductos, so SwOK remembers whether any earlier
                    ' line failed, and the flag is restored to 0 after the loop.
                    If PValidaProductos = 0 Then
                        SwOK = False
                    End If
                Else
                    Exit While
                End If
            End While
            If n = 0 Then
                PValidaProductos = 1
            Else
                If SwOK = False Then
                    PValidaProductos = 0
                End If
            End If
            ' Rows added by earlier calls on this instance are still in the returned table.
            Return TProductos
        Catch ex As Exception
            PValidaProductos = 0
            Dim sw As New System.IO.StreamWriter(pathLog & "\ProductosFarmacia.txt", True)
            sw.WriteLine("ListaProductos - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        Finally
            ' The reader is closed on both success and failure, after the catch block has logged
            ' and rethrown.
            If sr IsNot Nothing Then sr.Close()
        End Try
    End Function


    ''' <summary>
    ''' Appends one accepted row whose eighteen string columns are created on the first call.
    ''' ValidarProductosFarmacia passes the stored field values in this parameter order, ending with
    ''' the "0000" receipt value and the composed idFactura.
    ''' </summary>
    Sub EstructuraProductos( _
                            ByVal c_nro_ruc_presta_servi As String, _
                            ByVal c_nro_sede_presta_servi As String, _
                            ByVal c_nro_tip_docpago As String, _
                            ByVal c_nro_doc_pago As String, _
                            ByVal c_nro_correla_presta As String, _
                            ByVal c_cod_correla_produc As String, _
                            ByVal c_cod_tipo_prod As String, _
                            ByVal c_cod_producto As String, _
                            ByVal i_cant_prod As String, _
                            ByVal f_monto_unit As String, _
                            ByVal f_cod_pago_prod As String, _
                            ByVal f_monto_cubre_prod_farma As String, _
                            ByVal f_monto_nocubre_prod_farma As String, _
                            ByVal c_cod_diagnostico As String, _
                            ByVal c_nro_ruc_farma As String, _
                            ByVal c_prod_exclu_igv As String, _
                            ByVal c_nro_recep_eps As String, _
                            ByVal idFactura As String)
        Try
            If TProductos.Columns.Count = 0 Then
                TProductos.Columns.Add("c_nro_ruc_presta_servi", GetType(String))
                TProductos.Columns.Add("c_nro_sede_presta_servi", GetType(String))
                TProductos.Columns.Add("c_nro_tip_docpago", GetType(String))
                TProductos.Columns.Add("c_nro_doc_pago", GetType(String))
                TProductos.Columns.Add("c_nro_correla_presta", GetType(String))
                TProductos.Columns.Add("c_cod_correla_produc", GetType(String))
                TProductos.Columns.Add("c_cod_tipo_prod", GetType(String))
                TProductos.Columns.Add("c_cod_producto", GetType(String))
                TProductos.Columns.Add("i_cant_prod", GetType(String))
                TProductos.Columns.Add("f_monto_unit", GetType(String))
                TProductos.Columns.Add("f_cod_pago_prod", GetType(String))
                TProductos.Columns.Add("f_monto_cubre_prod_farma", GetType(String))
                TProductos.Columns.Add("f_monto_nocubre_prod_farma", GetType(String))
                TProductos.Columns.Add("c_cod_diagnostico", GetType(String))
                TProductos.Columns.Add("c_nro_ruc_farma", GetType(String))
                TProductos.Columns.Add("c_prod_exclu_igv", GetType(String))
                TProductos.Columns.Add("c_nro_recep_eps", GetType(String))
                TProductos.Columns.Add("idFactura", GetType(String))
            End If
            Dim R As DataRow = TProductos.NewRow
            R("c_nro_ruc_presta_servi") = c_nro_ruc_presta_servi.ToString
            R("c_nro_sede_presta_servi") = c_nro_sede_presta_servi.ToString
            R("c_nro_tip_docpago") = c_nro_tip_docpago.ToString
            R("c_nro_doc_pago") = c_nro_doc_pago.ToString
            R("c_nro_correla_presta") = c_nro_correla_presta.ToString
            R("c_cod_correla_produc") = c_cod_correla_produc.ToString
            R("c_cod_tipo_prod") = c_cod_tipo_prod.ToString
            R("c_cod_producto") = c_cod_producto.ToString
            R("i_cant_prod") = i_cant_prod.ToString
            R("f_monto_unit") = f_monto_unit.ToString
            R("f_cod_pago_prod") = f_cod_pago_prod.ToString
            R("f_monto_cubre_prod_farma") = f_monto_cubre_prod_farma.ToString
            R("f_monto_nocubre_prod_farma") = f_monto_nocubre_prod_farma.ToString
            R("c_cod_diagnostico") = c_cod_diagnostico.ToString
            R("c_nro_ruc_farma") = c_nro_ruc_farma.ToString
            R("c_prod_exclu_igv") = c_prod_exclu_igv.ToString
            R("c_nro_recep_eps") = c_nro_recep_eps.ToString
            R("idFactura") = idFactura.ToString
            TProductos.Rows.Add(R)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Appends one error row whose fifteen columns are created on the first call. The two sequence
    ''' numbers and the line, field and digit counters go into Integer columns, while FECHAREGISTRO
    ''' arrives as a preformatted "dd/MM/yyyy HH:mm:ss" string. The caller passes the error code as
    ''' OBSERVACIONES and the full source line as LINEA_DE_DATOS.
    ''' </summary>
    Sub EstructuraError(ByVal IDERROR As String, _
                        ByVal C_NRO_RUC_PRESTA_SERVI As String, _
                        ByVal C_NRO_SEDE_PRESTA_SERVI As String, _
                        ByVal C_NRO_TIP_DOCPAGO As String, _
                        ByVal IDFACTURA As String, _
                        ByVal FECHAREGISTRO As String, _
                        ByVal DESCRIPCION As String, _
                        ByVal OBSERVACIONES As String, _
                        ByVal C_NRO_CORRE_PRESTA As Integer, _
                        ByVal C_NRO_CORRE_ATE As Integer, _
                        ByVal sLinea As String, _
                        ByVal n9Digitos As Integer, _
                        ByVal iFila As Integer, _
                        ByVal iCampo As Integer, _
                        ByVal sDato As String)
        Try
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
            Dim oNewError As DataRow
            oNewError = TError.NewRow
            oNewError("IDERROR") = IDERROR.ToString
            oNewError("C_NRO_RUC_PRESTA_SERVI") = C_NRO_RUC_PRESTA_SERVI.ToString
            oNewError("C_NRO_SEDE_PRESTA_SERVI") = C_NRO_SEDE_PRESTA_SERVI.ToString
            oNewError("C_NRO_TIP_DOCPAGO") = C_NRO_TIP_DOCPAGO.ToString
            oNewError("IDFACTURA") = IDFACTURA.ToString
            oNewError("FECHAREGISTRO") = FECHAREGISTRO.ToString
            oNewError("DESCRIPCION") = DESCRIPCION.ToString
            oNewError("OBSERVACIONES") = OBSERVACIONES.ToString
            oNewError("C_NRO_CORRE_PRESTA") = C_NRO_CORRE_PRESTA.ToString
            oNewError("C_NRO_CORRE_ATE") = C_NRO_CORRE_ATE.ToString
            oNewError("LINEA_DE_DATOS") = sLinea
            oNewError("n9Digitos") = n9Digitos
            oNewError("iFila") = iFila
            oNewError("iCampo") = iCampo
            oNewError("sDato") = sDato
            TError.Rows.Add(oNewError)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    '11/07/07
    Function bExisteClinica(ByVal cRuc As String, ByVal cSede As String) As Boolean
        ' Delegates the lookup to Liquidaciones. A missing clinic records code 72 against field 2,
        ' and the messages and stored data carry both RUC and sede between vertical bars so the
        ' pair can be identified.
        Dim xRetorno As Boolean = oLiq.bExisteClinica(cRuc, cSede)
        If xRetorno = False Then
            pDESCRIPCION = "La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
            pOBSERVACIONES = "La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
            ArrErr.Add("72")
            ArrErrCampo.Add(2)
            ArrErrDato.Add("DFAR  . RUC=|" & cRuc & "|, Sede=|" & cSede & "|")
        End If
        Return xRetorno
    End Function

End Class
