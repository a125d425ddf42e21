''' <summary>
''' Holds one stateless helper that turns a month number into its name through a single Select Case.
''' </summary>
Public Class Util


    ''' <summary>
    ''' Returns the Spanish month name for 1 to 12. Any other number returns an empty string.
    ''' </summary>
    Public Function sMesNombre(ByVal nMesNumero As Integer) As String
        ' There is no Case Else, so a number such as 0 or 13 leaves this starting value unchanged.
        Dim cMes As String = ""


        Select Case nMesNumero
            Case 1
                cMes = "Enero"

            Case 2
                cMes = "Febrero"

            Case 3
                cMes = "Marzo"

            Case 4
                cMes = "Abril"

            Case 5
                cMes = "Mayo"

            Case 6
                cMes = "Junio"

            Case 7
                cMes = "Julio"

            Case 8
                cMes = "Agosto"

            Case 9
                ' Callers get the spelling "Setiembre" for 9, not "Septiembre".
                cMes = "Setiembre"

            Case 10
                cMes = "Octubre"

            Case 11
                cMes = "Noviembre"

            Case 12
                cMes = "Diciembre"

        End Select

        Return cMes
    End Function

End Class
