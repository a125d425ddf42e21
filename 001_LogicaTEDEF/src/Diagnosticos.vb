' Validates fixed-width diagnosis records read line by line from a text file. Each valid line
' becomes a row of a diagnosis table, and each failed field check becomes a row of an error table.
' ListaDiagnostico hands every line to ValidarDiagnostico, which cuts it into eight fields, runs
' one check per field plus a clinic lookup through Liquidaciones, and counts failures. Each check
' stores its value in a property and, on failure, appends to three parallel lists.
' ValidarDiagnostico turns those lists into error rows and then clears them.
Imports System.IO

Public Class Diagnosticos
    Private connectionString As String
    Private pathLog As String
    ''' <summary>
    ''' ArrErr, ArrErrCampo and ArrErrDato are parallel lists: index i in each holds the error code,
    ''' field number and raw value of one failed check on the current line. Every failing check adds
    ''' to all three together, so their counts stay equal.
    ''' </summary>
    Dim ArrErr As New ArrayList
    Dim ArrErrCampo As New ArrayList
    Dim ArrErrDato As New ArrayList
    ''' <summary>
    ''' Replaced by a new Liquidaciones instance on each bExisteClinica call.
    ''' </summary>
    Dim oLiq As Liquidaciones

    ''' <summary>
    ''' Only stores the connection string and log folder; the lists and tables start empty and are
    ''' filled as lines are validated.
    ''' </summary>
    Sub New(ByVal connectionString As String, ByVal pathLog As String)
        Me.connectionString = connectionString
        Me.pathLog = pathLog
    End Sub

    ''' <summary>
    ''' Each p property below holds one field of the line being validated, set by its check whether
    ''' the value passed or not, so after a line they reflect that line.
    ''' </summary>
    Dim nRucFactura As String
    Public Property pRucFactura() As String
        Get
            Return nRucFactura
        End Get
        Set(ByVal value As String)
            nRucFactura = value
        End Set
    End Property

    Dim nSedeFactura As String
    Public Property pSedeFactura() As String
        Get
            Return nSedeFactura
        End Get
        Set(ByVal value As String)
            nSedeFactura = value
        End Set
    End Property

    Dim nTipoDocPago As String
    Public Property pTipoDocPago() As String
        Get
            Return nTipoDocPago
        End Get
        Set(ByVal value As String)
            nTipoDocPago = value
        End Set
    End Property

    Dim nDocPago As String
    Public Property pDocPago() As String
        Get
            Return nDocPago
        End Get
        Set(ByVal value As String)
            nDocPago = value
        End Set
    End Property

    Dim nCorreAtencion As String
    Public Property pCorreAtencion() As String
        Get
            Return nCorreAtencion
        End Get
        Set(ByVal value As String)
            nCorreAtencion = value
        End Set
    End Property

    Dim nCodigoEnfermedad As String
    Public Property pCodigoEnfermedad() As String
        Get
            Return nCodigoEnfermedad
        End Get
        Set(ByVal value As String)
            nCodigoEnfermedad = value
        End Set
    End Property

    Dim nTipoDiagnostico As String
    Public Property pTipoDiagnostico() As String
        Get
            Return nTipoDiagnostico
        End Get
        Set(ByVal value As String)
            nTipoDiagnostico = value
        End Set
    End Property

    Dim nCalificaDiag As String
    Public Property pCalificaDiag() As String
        Get
            Return nCalificaDiag
        End Get
        Set(ByVal value As String)
            nCalificaDiag = value
        End Set
    End Property

    Dim nNumeroRecepion As String
    Public Property pNumeroRecepion() As String
        Get
            Return nNumeroRecepion
        End Get
        Set(ByVal value As String)
            nNumeroRecepion = value
        End Set
    End Property

    ''' <summary>
    ''' Set to 1 after a line passes every check and 0 after any failure; ListaDiagnostico then
    ''' folds the results of all lines into it.
    ''' </summary>
    Dim nValidaDiagnostico As Int32
    Public Property pValidaDiagnostico() As Int32
        Get
            Return nValidaDiagnostico
        End Get
        Set(ByVal value As Int32)
            nValidaDiagnostico = value
        End Set
    End Property

    Dim nIDFACTURA As String
    Public Property pIdFactura() As String
        Get
            Return nIDFACTURA
        End Get
        Set(ByVal value As String)
            nIDFACTURA = value
        End Set
    End Property

    Dim nFECHAREGISTRO As String
    Public Property pFECHAREGISTRO() As String
        Get
            Return nFECHAREGISTRO
        End Get
        Set(ByVal value As String)
            nFECHAREGISTRO = value
        End Set
    End Property

    Dim nIDERROR As String
    Public Property pIDERROR() As String
        Get
            Return nIDERROR
        End Get
        Set(ByVal value As String)
            nIDERROR = value
        End Set
    End Property

    ''' <summary>
    ''' pDESCRIPCION and pOBSERVACIONES hold the texts of the most recent failing check, overwritten
    ''' by each later failure.
    ''' </summary>
    Dim nDESCRIPCION As String
    Public Property pDESCRIPCION() As String
        Get
            Return nDESCRIPCION
        End Get
        Set(ByVal value As String)
            nDESCRIPCION = value
        End Set
    End Property

    Dim nOBSERVACIONES As String
    Public Property pOBSERVACIONES() As String
        Get
            Return nOBSERVACIONES
        End Get
        Set(ByVal value As String)
            nOBSERVACIONES = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts exactly 11 characters that all pass Char.IsNumber. The value goes into pRucFactura
    ''' either way, and a failure records code 87 under the given field number. Example: a
    ''' 10-character value skips the digit scan, leaving contador at 0, but still fails the length
    ''' test below.
    ''' </summary>
    Public Function RucEntidadFactura(ByVal Valor As String, ByVal iCampo As Int32) As Boolean
        Dim c As String
        Dim contador As Int32 = 0
        c = ""
        Dim resultado As Boolean = False
        Try
            ' A Nothing value skips the scan; Len of Nothing is 0, so it then falls into the
            ' failure branch.
            If Not Valor Is Nothing Or Valor <> "" Then
                If Len(Valor) = 11 Then
                    For Each c In Valor.ToCharArray
                        If Char.IsNumber(c) = False Then
                            contador += 1
                        End If
                    Next
                End If
            End If
            ' Length is tested again here because contador also stays 0 when the scan was skipped.
            If contador = 0 And Len(Valor) = 11 Then
                resultado = True
                pRucFactura = Valor
            Else
                pRucFactura = Valor
                pDESCRIPCION = "Diagnosticos = Número de Ruc No Valido"
                pOBSERVACIONES = "Diagnosticos = El Valor consignado no pertenece al rango numerico [0-9] o la longitud es menor a 11 caracteres"
                ArrErr.Add("87")
                ArrErrCampo.Add(iCampo)
                ArrErrDato.Add(Valor)
                resultado = False
            End If
            Return resultado
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as the RUC check, with a required length of 5 and error code 88. It has no Try
    ''' block, so exceptions reach the caller directly.
    ''' </summary>
    Public Function SedeFActura(ByVal Valor As String, ByVal iCampo As Int32) As Boolean
        Dim c As String
        Dim resultado As Boolean = False
        Dim contador As Int32 = 0
        If Len(Valor) = 5 Then
            For Each c In Valor.ToCharArray
                If Char.IsNumber(c) = False Then
                    contador += 1
                End If
            Next
        End If
        If contador > 0 Or Len(Valor) <> 5 Then
            resultado = False
            pSedeFactura = Valor
            pDESCRIPCION = "Diagnosticos = Sede del Facturador no Valido"
            pOBSERVACIONES = "Diagnosticos = Sede del Facturador no Valido"
            ArrErr.Add("88")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            resultado = True
            pSedeFactura = Valor
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Only the exact two-character codes "01" through "08" pass; "1" or " 1" records code 90.
    ''' </summary>
    Public Function ValTipoDocPago(ByVal Valor As String, ByVal iCampo As Int32) As Boolean
        Dim Resultado As Boolean = False
        If Valor = "01" Or Valor = "02" Or Valor = "03" _
            Or Valor = "04" Or Valor = "05" Or Valor = "06" Or Valor = "07" Or Valor = "08" Then
            Resultado = True
            pTipoDocPago = Valor
        Else
            Resultado = False
            pTipoDocPago = Valor
            pDESCRIPCION = "Diagnosticos = Documento Pago No Valido"
            pOBSERVACIONES = "Diagnosticos = El Valor consigando es diferente a ['01','02','03','04','05','06','07','08']"
            ArrErr.Add("90")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return Resultado
    End Function

    ''' <summary>
    ''' An 11-character value is scanned with dashes ignored and every other character required to
    ''' be numeric. Any other length leaves contador at 0, so only EsNumeroDocPago decides. On
    ''' success the stored number drops leading zeros from both parts.
    ''' </summary>
    Public Function ValNumeroDocPago(ByVal Valor As String, ByVal iCampo As Int32) As Boolean
        Dim c As String
        Dim x As Int32
        Dim resultado As Boolean = False
        Dim contador As Int32 = 0
        Dim serie As String
        Dim correlativo As String

        If Len(Valor) = 11 Then
            For Each c In Valor.ToCharArray
                If c = "-" Then
                Else
                    If Char.IsNumber(c) = False Then
                        contador += 1
                    End If
                End If
            Next
        End If
        ' Either a non-numeric character or a False from EsNumeroDocPago records code 91, and
        ' pDocPago keeps the raw value.
        If contador > 0 Or Not EsNumeroDocPago(Valor) Then
            resultado = False
            pDocPago = Valor
            pDESCRIPCION = "Diagnosticos = Número Documento Pago No Valido"
            pOBSERVACIONES = "Diagnosticos = El Valor consigando está fuera del rango numerico [0-9] o el cuarto caracter es diferente de '-' "
            ArrErr.Add("91")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            resultado = True
            ' Example: "001-0001234" gives serie "1" and correlativo "1234", so pDocPago becomes
            ' "1-1234".
            x = InStr(Valor, "-")   'Devuelve la primera posicion de la cadena buscada
            serie = CStr((Long.Parse(Mid(Valor, 1, x - 1))))
            correlativo = CStr(Int32.Parse(Mid(Valor, x + 1)))
            pDocPago = serie & "-" & correlativo
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Requires at least one character, all of them numeric. cRes turns True on the first digit, so
    ''' an empty string fails. "00012" passes; "12   " fails because of the spaces. A failure
    ''' records code 93's neighbour, code 92.
    ''' </summary>
    Public Function CorrelativoAtencion(ByVal Valor As String, ByVal iCampo As Int32) As Boolean
        Dim c As String
        Dim resultado As Boolean = False
        Dim contador As Int32 = 0
        Dim cRes As Boolean = False
        For Each c In Valor.ToCharArray
            If Char.IsNumber(c) = False Then
                contador += 1
            Else
                cRes = True
            End If
        Next
        If contador > 0 Or cRes = False Then
            resultado = False
            pCorreAtencion = Valor
            pDESCRIPCION = "Diagnosticos = Número Correlativo de Atención no Valido"
            pOBSERVACIONES = "Diagnosticos = El Valor consigando está fuera del rango numerico [0-9]"
            ArrErr.Add("92")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            resultado = True
            pCorreAtencion = Valor.ToString
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Only an empty or Nothing value is rejected, with code 93; any non-empty text, even seven
    ''' spaces, passes.
    ''' </summary>
    Public Function CodigoEnfermedad(ByVal Valor As String, ByVal iCampo As Int32) As Boolean
        Dim resultado As Boolean = False
        If Len(Valor) <= 0 Then
            resultado = False
            pCodigoEnfermedad = Valor
            pDESCRIPCION = "Diagnosticos = Codigo de Enfermedad no Valido"
            pOBSERVACIONES = "Diagnosticos = El Valor consigando no se encuentra registrado en la tabla de enferemdades segun el CIE 10"
            ArrErr.Add("93")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        Else
            resultado = True
            pCodigoEnfermedad = Valor.ToString
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Accepts "P", "D" or an empty string, so a line cut off before position 42 passes this check.
    ''' Any other value records code 94.
    ''' </summary>
    Public Function TipoDiagnostico(ByVal Valor As String, ByVal iCampo As Int32) As Boolean
        Dim resultado As Boolean = False
        If Valor = "P" Or Valor = "D" Or Valor = "" Then
            resultado = True
            pTipoDiagnostico = Valor
        Else
            resultado = False
            pTipoDiagnostico = Valor
            pDESCRIPCION = "Tipo de Diagnostico No Valido"
            pOBSERVACIONES = "Diagnosticos = El Valor consigando es diferente de ['P','D']"
            ArrErr.Add("94")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Only "1" or "2" pass; an empty value, from a line shorter than 43 characters, records code
    ''' 95.
    ''' </summary>
    Public Function CalificacionDiagnostico(ByVal Valor As String, ByVal iCampo As Int32) As Boolean
        Dim resultado As Boolean = False
        If Valor = "1" Or Valor = "2" Then
            resultado = True
            pCalificaDiag = Valor
        Else
            resultado = False
            pCalificaDiag = Valor
            pDESCRIPCION = "Diagnosticos = Calificación de Diagnostico no Valido"
            pOBSERVACIONES = "Diagnosticos = El Valor consigando es diferente de ['1','2']"
            ArrErr.Add("95")
            ArrErrCampo.Add(iCampo)
            ArrErrDato.Add(Valor)
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Line layout by 1-based Mid positions: RUC 1-11, sede 12-16, payment document type 17-18,
    ''' document number 19-29, attention number 30-34, disease code 35-41, diagnosis type 42, rating
    ''' 43, reception number 44-57. Every check runs even after earlier failures, so one line can
    ''' yield several error rows. Mid returns a shorter or empty string when the line ends early,
    ''' and the checks then reject it.
    ''' </summary>
    Public Function ValidarDiagnostico(ByVal linea As String, ByVal iFila As Int32) As Boolean
        Try
            Dim MiTexto As String
            Dim ContadorError As Int32 = 0
            Dim i As Int32 = 0
            Dim rucf As String = ""
            Dim sedef As String = ""

            ' rucf and sedef keep the raw field text for the clinic lookup below, which runs even
            ' when those fields already failed their own checks.
            MiTexto = Mid(linea, 1, 11)
            rucf = MiTexto
            If Not RucEntidadFactura(MiTexto, 1) Then
                ContadorError = ContadorError + 1
            End If

            MiTexto = Mid(linea, 12, 5)
            sedef = MiTexto
            If Not SedeFActura(MiTexto, 2) Then
                ContadorError = ContadorError + 1
            End If

            'Verificamos que exista la Clínica en la BD (En cualquier situación distinta de Baja siempre debe estar).
            If Not bExisteClinica(rucf, sedef, connectionString) Then
                ContadorError = ContadorError + 1
            End If

            MiTexto = Mid(linea, 17, 2)
            If Not ValTipoDocPago(MiTexto, 3) Then
                ContadorError = ContadorError + 1
            End If

            MiTexto = Mid(linea, 19, 11)
            If Not ValNumeroDocPago(MiTexto, 4) Then
                ContadorError = ContadorError + 1
            End If

            MiTexto = Mid(linea, 30, 5)
            If Not CorrelativoAtencion(MiTexto, 5) Then
                ContadorError = ContadorError + 1
            End If

            MiTexto = Mid(linea, 35, 7)
            If Not CodigoEnfermedad(MiTexto, 6) Then
                ContadorError = ContadorError + 1
            End If

            MiTexto = Mid(linea, 42, 1)
            If Not TipoDiagnostico(MiTexto, 7) Then
                ContadorError = ContadorError + 1
            End If

            MiTexto = Mid(linea, 43, 1)
            If Not CalificacionDiagnostico(MiTexto, 8) Then
                ContadorError = ContadorError + 1
            End If

            If ContadorError = 0 Then 'Sin Errores 
                ' On a clean line the stored property values, not the raw text, fill the diagnosis
                ' row, so the document number appears normalized, for example "1-1234". The last
                ' argument is a key that joins RUC, sede, type and that number, for example 11
                ' digits + 5 digits + "01" + "1-1234".
                EstructuraDiagnosticos(pRucFactura.ToString, pSedeFactura, pTipoDocPago, pDocPago, pCorreAtencion, pCodigoEnfermedad, pTipoDiagnostico, pCalificaDiag, Mid(linea, 44, 14), pRucFactura.ToString + pSedeFactura + pTipoDocPago + pDocPago)
                pValidaDiagnostico = 1
            Else                'Con Error
                For i = 0 To ArrErr.Count - 1
                    ' IDERROR is the 1-based position of the error within this line. Every row of
                    ' the line gets the description set by the last failing check, and each row's
                    ' own error code goes into the OBSERVACIONES argument. Val turns an attention
                    ' number such as "00012" into 12, and one that is blank or not a number into 0.
                    EstructuraError(i + 1, pRucFactura, pSedeFactura, pTipoDocPago, pDocPago.ToString, Format(Now(), "dd/MM/yyyy HH:mm:ss"), pDESCRIPCION, ArrErr(i).ToString, CInt(Val(pCorreAtencion)), 0, linea, 0, iFila, ArrErrCampo(i), ArrErrDato(i))
                Next i
                pValidaDiagnostico = 0
                ' The lists are cleared only here, after their rows are written, so the next line
                ' starts with no leftover errors. A clean line never adds to them.
                ArrErr.Clear()
                ArrErrCampo.Clear()
                ArrErrDato.Clear()
            End If

        Catch ex As Exception
            ' Appends the message to Diagnosticos.txt in the log folder, then rethrows so the
            ' caller still sees the failure.
            Dim sw As New StreamWriter(pathLog & "\Diagnosticos.txt", True)
            sw.WriteLine("ValidarDiagnostico - Error:" & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the shared error table itself, holding rows from every line this instance has
    ''' validated so far. It has no columns until the first error is recorded.
    ''' </summary>
    Public Function ListaErrores() As DataTable
        Return TError
    End Function

    ''' <summary>
    ''' Both tables live as long as the instance and are never cleared here, so validating a second
    ''' file adds to the rows of the first.
    ''' </summary>
    Dim TDiagnostico As New DataTable
    Dim TError As New DataTable

    ''' <summary>
    ''' Creates the ten text columns on the first call, then appends one row per valid line.
    ''' c_nro_recep_eps receives the 14 characters from position 44 unchecked.
    ''' </summary>
    Public Sub EstructuraDiagnosticos(ByVal c_nro_ruc_presta_servi As String, ByVal c_nro_sede_presta_servi As String, ByVal c_nro_tip_docpago As String, ByVal c_nro_doc_pago As String, ByVal c_cod_corre_atencion As String, ByVal c_cod_enfermdad As String, ByVal c_cod_tipo_diagnostico As String, ByVal c_nro_clasi_diagno As String, ByVal c_nro_recep_eps As String, ByVal idFactura As String)
        Try
            If TDiagnostico.Columns.Count = 0 Then
                TDiagnostico.Columns.Add("c_nro_ruc_presta_servi", GetType(String))
                TDiagnostico.Columns.Add("c_nro_sede_presta_servi", GetType(String))
                TDiagnostico.Columns.Add("c_nro_tip_docpago", GetType(String))
                TDiagnostico.Columns.Add("c_nro_doc_pago", GetType(String))
                TDiagnostico.Columns.Add("c_cod_corre_atencion", GetType(String))
                TDiagnostico.Columns.Add("c_cod_enfermdad", GetType(String))
                TDiagnostico.Columns.Add("c_cod_tipo_diagnostico", GetType(String))
                TDiagnostico.Columns.Add("c_nro_clasi_diagno", GetType(String))
                TDiagnostico.Columns.Add("c_nro_recep_eps", GetType(String))
                TDiagnostico.Columns.Add("idFactura", GetType(String))
            End If

            Dim row As DataRow = Nothing
            row = TDiagnostico.NewRow
            row("c_nro_ruc_presta_servi") = c_nro_ruc_presta_servi.ToString
            row("c_nro_sede_presta_servi") = c_nro_sede_presta_servi.ToString
            row("c_nro_tip_docpago") = c_nro_tip_docpago.ToString
            row("c_nro_doc_pago") = c_nro_doc_pago.ToString
            row("c_cod_corre_atencion") = c_cod_corre_atencion.ToString
            row("c_cod_enfermdad") = c_cod_enfermdad.ToString
            row("c_cod_tipo_diagnostico") = c_cod_tipo_diagnostico.ToString
            row("c_nro_clasi_diagno") = c_nro_clasi_diagno.ToString
            row("c_nro_recep_eps") = c_nro_recep_eps.ToString
            row("idFactura") = idFactura.ToString
            TDiagnostico.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Creates the fifteen columns on first use and appends one row per recorded error. Values are
    ''' matched by column name, so the column order may differ from the parameter order. The two
    ''' Int32 attention columns are given strings, which the DataRow converts back to integers.
    ''' </summary>
    Public Sub EstructuraError(ByVal IDERROR As String, ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal C_NRO_TIP_DOCPAGO As String, ByVal IDFACTURA As String, ByVal FECHAREGISTRO As String, ByVal DESCRIPCION As String, ByVal OBSERVACIONES As String, ByVal C_NRO_CORRE_PRESTA As Int32, ByVal C_NRO_CORRE_ATE As Int32, ByVal sLinea As String, ByVal n9Digitos As Integer, ByVal iFila As Int32, ByVal iCampo As Int32, ByVal sDato As String)
        Try
            If TError.Columns.Count = 0 Then
                TError.Columns.Add("FECHAREGISTRO", GetType(String))
                TError.Columns.Add("C_NRO_RUC_PRESTA_SERVI", GetType(String))
                TError.Columns.Add("C_NRO_SEDE_PRESTA_SERVI", GetType(String))
                TError.Columns.Add("C_NRO_TIP_DOCPAGO", GetType(String))
                TError.Columns.Add("IDFACTURA", GetType(String))
                TError.Columns.Add("C_NRO_CORRE_PRESTA", GetType(Int32))
                TError.Columns.Add("C_NRO_CORRE_ATE", GetType(Int32))
                TError.Columns.Add("IDERROR", GetType(String))
                TError.Columns.Add("DESCRIPCION", GetType(String))
                TError.Columns.Add("OBSERVACIONES", GetType(String))
                TError.Columns.Add("LINEA_DE_DATOS", GetType(String))
                TError.Columns.Add("n9Digitos", GetType(Int32))
                TError.Columns.Add("iFila", GetType(Int32))
                TError.Columns.Add("iCampo", GetType(Int32))
                TError.Columns.Add("sDato", GetType(String))
            End If

            Dim row As DataRow = Nothing
            row = TError.NewRow
            row("IDERROR") = IDERROR.ToString
            row("C_NRO_RUC_PRESTA_SERVI") = C_NRO_RUC_PRESTA_SERVI.ToString
            row("C_NRO_SEDE_PRESTA_SERVI") = C_NRO_SEDE_PRESTA_SERVI.ToString
            row("C_NRO_TIP_DOCPAGO") = C_NRO_TIP_DOCPAGO.ToString
            row("IDFACTURA") = IDFACTURA.ToString
            row("FECHAREGISTRO") = FECHAREGISTRO.ToString
            row("DESCRIPCION") = DESCRIPCION.ToString
            row("OBSERVACIONES") = OBSERVACIONES.ToString
            row("C_NRO_CORRE_PRESTA") = C_NRO_CORRE_PRESTA.ToString
            row("C_NRO_CORRE_ATE") = C_NRO_CORRE_ATE.ToString
            row("LINEA_DE_DATOS") = sLinea
            row("n9Digitos") = n9Digitos
            row("iFila") = iFila
            row("iCampo") = iCampo
            row("sDato") = sDato
            TError.Rows.Add(row)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Validates each line of the file at ruta, numbering lines from 1 for the iFila column.
    ''' Afterwards pValidaDiagnostico is 1 for an empty file or when every line passed, and 0 if any
    ''' line failed. The returned table holds only valid lines; failed lines are in ListaErrores.
    ''' The reader is closed in Finally on every path.
    ''' </summary>
    Public Function ListaDiagnostico(ByVal ruta As String) As DataTable
        Dim sr As StreamReader = Nothing
        Dim i As Int32 = 0
        Dim linetxt As String = ""
        Dim regestado As Boolean = True
        Dim contadorReg As Int32 = 0

        Try
            sr = File.OpenText(ruta)
            Do While sr.Peek - 1 <> 0
                linetxt = sr.ReadLine

                ' ReadLine returns Nothing at end of file, which ends the loop.
                If Not linetxt Is Nothing Then  'SI encontre datos
                    ' contadorReg and i both count lines read; contadorReg is passed on as the row
                    ' number.
                    contadorReg += 1
                    ValidarDiagnostico(linetxt, contadorReg)
                    i = i + 1
                    If pValidaDiagnostico = 0 Then
                        regestado = False
                    End If
                Else
                    Exit Do
                End If
            Loop
            If i = 0 Then              'No encontro registros validos
                pValidaDiagnostico = 1
            Else
                ' regestado stays True only if no line left pValidaDiagnostico at 0. In that case
                ' the 1 set by the last line is kept.
                If regestado = False Then 'hubo error en algun registro
                    pValidaDiagnostico = 0
                End If
            End If
            Return TDiagnostico
        Catch ex As Exception
            ' Any read or validation exception marks the whole file as failed before logging and
            ' rethrowing.
            pValidaDiagnostico = 0

            Dim sw As New StreamWriter(pathLog & "\Diagnosticos.txt", True)
            sw.WriteLine("ListaDiagnostico - Error: " & ex.Message)
            sw.Close()
            sw = Nothing
            Throw ex
        Finally
            If sr IsNot Nothing Then sr.Close()
        End Try
    End Function

    ''' <summary>
    ''' Asks Liquidaciones whether the RUC and sede pair is registered, and returns the answer
    ''' through the function name. A missing clinic records code 89 against field 2, stores both
    ''' values in the data, and overwrites both description texts.
    ''' </summary>
    Public Function bExisteClinica(ByVal cRuc As String, ByVal cSede As String, ByVal connectionString As String) As Boolean
        oLiq = New Liquidaciones(connectionString, pathLog)
        bExisteClinica = oLiq.bExisteClinica(cRuc, cSede)
        If Not bExisteClinica Then
            pDESCRIPCION = "La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
            pOBSERVACIONES = "La Clínica no esta registrada en la Base de Datos. RUC=|" & cRuc & "|, Sede=|" & cSede & "|"
            ArrErr.Add("89")
            ArrErrCampo.Add(2)
            ArrErrDato.Add("RUC=|" & cRuc & "|, Sede=|" & cSede & "|")
        End If
    End Function

End Class
