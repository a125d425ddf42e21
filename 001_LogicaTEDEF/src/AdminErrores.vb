''' <summary>
''' Collects the lot-level errors (a missing or misnamed file) of one zip. Inserta.setErrores reads
''' the live table, writes its rows to the error file and clears it.
''' </summary>
Public Class AdminErrores
    Private TError As New DataTable

    Public Sub New()
        TError.Columns.Add("IDERROR", GetType(String))
        TError.Columns.Add("DESCRIPCION", GetType(String))
    End Sub

    Public Sub EstructuraError(ByVal IDERROR As String, ByVal DESCRIPCION As String)
        Dim fila As DataRow = TError.NewRow
        fila("IDERROR") = IDERROR
        fila("DESCRIPCION") = DESCRIPCION
        TError.Rows.Add(fila)
    End Sub

    ''' <summary>
    ''' Returns the live table, not a copy.
    ''' </summary>
    Public Function ListaErrores() As DataTable
        Return TError
    End Function
End Class
