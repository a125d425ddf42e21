' Makes two kinds of Oracle call through the Enterprise Library data block, each building a new
' database object from the connection string it receives.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Oracle
Imports System.Data.Common
Imports System.Data.OracleClient

Public Class General
    ''' <summary>
    ''' Calls the VALIDAR_LOGIN stored procedure with the user and password and returns the integer
    ''' the procedure writes to p_nresultado. The procedure decides what that number means.
    ''' </summary>
    Public Function ValidarLogin(ByVal usuario As String, ByVal password As String, ByVal csOracle As String) As Integer
        Try
            Dim resultado As Integer = 0
            Dim bd As Database = New OracleDatabase(csOracle)
            Dim cmd As OracleCommand = bd.GetStoredProcCommand("VALIDAR_LOGIN")

            bd.AddInParameter(cmd, "p_vusuario", DbType.String, usuario)
            bd.AddInParameter(cmd, "p_vpassword", DbType.String, password)
            bd.AddOutParameter(cmd, "p_nresultado", DbType.Int32, resultado)

            bd.ExecuteNonQuery(cmd)
            resultado = CInt(bd.GetParameterValue(cmd, "p_nresultado"))
            Return resultado
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Runs the SQL text exactly as given and returns the first table of the result.
    ''' </summary>
    Public Function ListaDatos(ByVal csOracle As String, ByVal SQl As String) As DataTable
        Try

            Dim dt As New DataTable
            Dim bd As Database = New OracleDatabase(csOracle)
            Dim cmd As OracleCommand = bd.GetSqlStringCommand(SQl)
            dt = bd.ExecuteDataSet(cmd).Tables(0)
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
