Imports System.IO.Compression

''' <summary>
''' Builds the fixed-width lines of a lot (one invoice of the seed clinic 20100000001, sede 00001)
''' and the zip that holds them.
''' </summary>
Public Module Tramas
    Public Const Ruc As String = "20100000001"
    Public Const Sede As String = "00001"

    Private ReadOnly azar As New Random

    ''' <summary>
    ''' A lot number and an invoice series that no earlier run has used, so a test can be run
    ''' again against the same started program.
    ''' </summary>
    Public Function NuevoLote() As String
        Return azar.Next(1000000, 9999999).ToString
    End Function

    Public Function NombreZip(ByVal lote As String, Optional ByVal ruc As String = Ruc) As String
        Return "TED_" & ruc & "_" & Sede & "_" & lote & "_" & Date.Today.ToString("yyyyMMdd") & ".zip"
    End Function

    Public Function NombreTrama(ByVal tipo As String, ByVal lote As String) As String
        Return tipo & "_" & Ruc & "_" & Sede & "_" & lote & "_" & Date.Today.ToString("yyyyMMdd") & ".txt"
    End Function

    ''' <summary>
    ''' Joins (value, length) pairs, each value padded with spaces to its length.
    ''' </summary>
    Public Function Linea(ParamArray campos As Object()) As String
        Dim s As New Text.StringBuilder
        For i As Integer = 0 To campos.Length - 1 Step 2
            s.Append(CStr(campos(i)).PadRight(CInt(campos(i + 1))))
        Next
        Return s.ToString
    End Function

    ''' <summary>
    ''' A DFAC line; campos replaces the fields given by number (1 to 22).
    ''' </summary>
    Public Function Dfac(ByVal doc As String, Optional ByVal campos As Dictionary(Of Integer, String) = Nothing) As String
        Return Reemplazar(New List(Of Object) From {"20261201", 8, "101500", 6, "01", 2, "0000001", 7, "LP", 2, Ruc, 11, Sede, 5, "01", 2, doc, 11, "T", 1,
                     "20261130", 8, "01", 2, "00001", 5, "", 8, "", 14, "01", 2, "        100.00", 14, "         18.00", 14,
                     "        118.00", 14, "N", 1, "", 11, "N", 1}, campos)
    End Function

    ''' <summary>
    ''' A DATE line; campos replaces the fields given by number (1 to 48).
    ''' </summary>
    Public Function Date_(ByVal doc As String, Optional ByVal campos As Dictionary(Of Integer, String) = Nothing) As String
        Dim f As New List(Of Object) From {
            Ruc, 11, Sede, 5, "01", 2, doc, 11, "00001", 5, "01", 2, "A000012345", 10, "1", 1, "HC00001234", 10,
            "01", 2, "AUT000000012345", 15, "", 2, "", 15, "", 15, "01", 2, "01", 2, "1", 1, "1", 1, "100101", 6,
            "20261201", 8, "093000", 6, "01", 2, "CMP0012345", 10, "001", 3, "", 11, "", 8, "", 1, "", 8, "", 8, "", 1,
            "", 3, "        100.00", 14, "          0.00", 14, "        100.00", 14, "", 11, "", 5, "", 2, "", 11, "", 5,
            "", 14, "PEREZ", 20, "GOMEZ", 20, "JUAN", 20, "1", 1, "19800101", 8, "M", 1, "01", 2, "", 14}
        Return Reemplazar(f, campos)
    End Function

    Public Function Dfar(ByVal doc As String, Optional ByVal campos As Dictionary(Of Integer, String) = Nothing) As String
        Return Reemplazar(New List(Of Object) From {Ruc, 11, Sede, 5, "01", 2, doc, 11, "00001", 5, "001", 3, "M", 1, "PRD00000001", 11, "2", 7,
                     "         10.00", 14, "         20.00", 14, "         20.00", 14, "          0.00", 14, "A09", 7, Ruc, 11, "A", 1}, campos)
    End Function

    Public Function Ddia(ByVal doc As String, Optional ByVal campos As Dictionary(Of Integer, String) = Nothing) As String
        Return Reemplazar(New List(Of Object) From {Ruc, 11, Sede, 5, "01", 2, doc, 11, "00001", 5, "A09", 7, "P", 1, "1", 1, "", 14}, campos)
    End Function

    Public Function Dden(ByVal doc As String, Optional ByVal campos As Dictionary(Of Integer, String) = Nothing) As String
        Return Reemplazar(New List(Of Object) From {Ruc, 11, Sede, 5, "01", 2, doc, 11, "00001", 5, "001", 3, "18", 2, "O", 1}, campos)
    End Function

    ''' <summary>
    ''' A DSER line; campos replaces the fields given by number (1 to 28).
    ''' </summary>
    Public Function Dser(ByVal doc As String, Optional ByVal campos As Dictionary(Of Integer, String) = Nothing) As String
        Dim f As New List(Of Object) From {
            Ruc, 11, Sede, 5, "01", 2, doc, 11, "00001", 5, "001", 3, "1", 1, "CPT99213", 11, "01", 2, "CMP0012345", 10,
            "20261201", 8, "01", 2, "AUT000000012345", 15, "1", 7, "         50.00", 14, "         50.00", 14,
            "         50.00", 14, "          0.00", 14, "", 1, "A09", 7, "", 2, "", 11, "", 11, "", 14, "", 14, "", 2, "", 2, "", 14}
        Return Reemplazar(f, campos)
    End Function

    Private Function Reemplazar(ByVal f As List(Of Object), ByVal campos As Dictionary(Of Integer, String)) As String
        If campos IsNot Nothing Then
            For Each c In campos
                f((c.Key - 1) * 2) = c.Value
            Next
        End If
        Return Linea(f.ToArray)
    End Function

    ''' <summary>
    ''' The five required files of one invoice, by type (DFAC, DATE, DFAR, DDIA, DSER).
    ''' </summary>
    Public Function Archivos(ByVal doc As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"DFAC", Dfac(doc)}, {"DATE", Date_(doc)}, {"DFAR", Dfar(doc)}, {"DDIA", Ddia(doc)}, {"DSER", Dser(doc)}}
    End Function

    ''' <summary>
    ''' The zip of a lot: each file named as the lot's files are (TIPO_RUC_SEDE_LOTE_FECHA.txt) unless
    ''' its key is already a file name.
    ''' </summary>
    Public Function Zip(ByVal lote As String, ByVal archivos As Dictionary(Of String, String)) As Byte()
        Using m As New IO.MemoryStream
            Using z As New ZipArchive(m, ZipArchiveMode.Create)
                For Each a In archivos
                    Using w As New IO.StreamWriter(z.CreateEntry(If(a.Key.EndsWith(".txt"), a.Key, NombreTrama(a.Key, lote))).Open())
                        w.Write(a.Value & vbCrLf)
                    End Using
                Next
            End Using
            Return m.ToArray
        End Using
    End Function
End Module
