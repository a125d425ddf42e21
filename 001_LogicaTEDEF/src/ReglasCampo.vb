Imports System.Globalization

''' <summary>
''' The field rules that the detail (DATE) and procedure (DSER) validators share, as the other
''' validators write them, and the rows they add to their tables. A rule only answers whether the
''' value passes; the validator records the error.
''' </summary>
Friend Module ReglasCampo

    Friend Function EnBlanco(ByVal Valor As String) As Boolean
        Return Trim(Valor) = ""
    End Function

    ''' <summary>
    ''' Only digits, at least one.
    ''' </summary>
    Friend Function EsDigitos(ByVal Valor As String) As Boolean
        If Len(Valor) = 0 Then Return False
        For Each v As Char In Valor
            If Not Char.IsNumber(v) Then Return False
        Next
        Return True
    End Function

    Friend Function EsRuc(ByVal Valor As String) As Boolean
        Return Len(Valor) = 11 AndAlso EsDigitos(Valor)
    End Function

    Friend Function EsSede(ByVal Valor As String) As Boolean
        Return Len(Valor) = 5 AndAlso EsDigitos(Valor)
    End Function

    ''' <summary>
    ''' Exactly two characters from "01" to "08".
    ''' </summary>
    Friend Function EsTipoDocPago(ByVal Valor As String) As Boolean
        Return Valor = "01" Or Valor = "02" Or Valor = "03" Or Valor = "04" Or Valor = "05" Or Valor = "06" Or Valor = "07" Or Valor = "08"
    End Function

    ''' <summary>
    ''' Eleven characters: digits, a '-' and digits, as "001-0001234".
    ''' </summary>
    Friend Function EsNumeroDocPago(ByVal Valor As String) As Boolean
        Dim n As Integer = InStr(Valor, "-")
        Return Len(Valor) = 11 AndAlso n > 1 AndAlso EsDigitos(Mid(Valor, 1, n - 1)) AndAlso EsDigitos(Mid(Valor, n + 1))
    End Function

    ''' <summary>
    ''' Drops the leading zeros of both halves and keeps the hyphen: "001-0001234" gives "1-1234".
    ''' </summary>
    Friend Function NumeroDocPagoNormalizado(ByVal Valor As String) As String
        Dim n As Integer = InStr(Valor, "-")
        Return Long.Parse(Mid(Valor, 1, n - 1)) & "-" & Long.Parse(Mid(Valor, n + 1))
    End Function

    ''' <summary>
    ''' A date that exists, written AAAAMMDD.
    ''' </summary>
    Friend Function EsFecha(ByVal Valor As String) As Boolean
        Return Date.TryParseExact(Valor, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, Nothing)
    End Function

    ''' <summary>
    ''' A time written HHMMSS, hours 00 to 23.
    ''' </summary>
    Friend Function EsHora(ByVal Valor As String) As Boolean
        Return Date.TryParseExact(Valor, "HHmmss", CultureInfo.InvariantCulture, DateTimeStyles.None, Nothing)
    End Function

    ''' <summary>
    ''' An amount: digits, with spaces allowed, the point third from the end and two digits after it,
    ''' as "        123.45"; or blank.
    ''' </summary>
    Friend Function EsMonto(ByVal Valor As String) As Boolean
        If EnBlanco(Valor) Then Return True
        If Len(Valor) < 3 OrElse Valor.Substring(Len(Valor) - 3, 1) <> "." OrElse Not EsDigitos(Valor.Substring(Len(Valor) - 2)) Then Return False
        For Each v As Char In Valor.Substring(0, Len(Valor) - 3)
            If v <> " " AndAlso Not Char.IsNumber(v) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' A quantity as the pharmacy file writes it: digits, points and spaces.
    ''' </summary>
    Friend Function EsCantidad(ByVal Valor As String) As Boolean
        For Each v As Char In Valor
            If v <> "." AndAlso v <> " " AndAlso Not Char.IsNumber(v) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Adds one accepted line: the columns are created with the first row, every value is text.
    ''' </summary>
    Friend Sub AgregarFila(ByVal tabla As DataTable, ByVal columnas As String(), ByVal valores As String(), ByVal idFactura As String)
        If tabla.Columns.Count = 0 Then
            For Each c As String In columnas
                tabla.Columns.Add(c, GetType(String))
            Next
            tabla.Columns.Add("idFactura", GetType(String))
        End If
        Dim fila As DataRow = tabla.NewRow
        For i As Integer = 0 To columnas.Length - 1
            fila(i) = valores(i)
        Next
        fila("idFactura") = idFactura
        tabla.Rows.Add(fila)
    End Sub

    ''' <summary>
    ''' Adds one error row with the columns that every validator's error table has.
    ''' </summary>
    Friend Sub AgregarError(ByVal TError As DataTable, ByVal IDERROR As String, ByVal C_NRO_RUC_PRESTA_SERVI As String, ByVal C_NRO_SEDE_PRESTA_SERVI As String, ByVal C_NRO_TIP_DOCPAGO As String, ByVal IDFACTURA As String, ByVal FECHAREGISTRO As String, ByVal DESCRIPCION As String, ByVal OBSERVACIONES As String, ByVal C_NRO_CORRE_PRESTA As Integer, ByVal C_NRO_CORRE_ATE As Integer, ByVal sLinea As String, ByVal n9Digitos As Integer, ByVal iFila As Integer, ByVal iCampo As Integer, ByVal sDato As String)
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
        Dim fila As DataRow = TError.NewRow
        fila("IDERROR") = IDERROR
        fila("C_NRO_RUC_PRESTA_SERVI") = C_NRO_RUC_PRESTA_SERVI
        fila("C_NRO_SEDE_PRESTA_SERVI") = C_NRO_SEDE_PRESTA_SERVI
        fila("C_NRO_TIP_DOCPAGO") = C_NRO_TIP_DOCPAGO
        fila("IDFACTURA") = IDFACTURA
        fila("FECHAREGISTRO") = FECHAREGISTRO
        fila("DESCRIPCION") = DESCRIPCION
        fila("OBSERVACIONES") = OBSERVACIONES
        fila("C_NRO_CORRE_PRESTA") = C_NRO_CORRE_PRESTA
        fila("C_NRO_CORRE_ATE") = C_NRO_CORRE_ATE
        fila("LINEA_DE_DATOS") = sLinea
        fila("n9Digitos") = n9Digitos
        fila("iFila") = iFila
        fila("iCampo") = iCampo
        fila("sDato") = sDato
        TError.Rows.Add(fila)
    End Sub

End Module
