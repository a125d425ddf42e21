' Wraps a set of Oracle stored procedures that check document data, each exposed as one function
' that returns the procedure's single output value. The constructor builds the Enterprise Library
' database object kept in db, and every function uses it, so an instance is only usable when
' construction succeeded. Each function takes the same path: get a stored procedure command, bind
' the inputs by name, add one output parameter, run it with ExecuteNonQuery and read that output
' back. Database errors are not handled here but passed on to the caller.
Imports System.Data.OracleClient
Imports Microsoft.Practices.EnterpriseLibrary.Data.Oracle
Imports Microsoft.Practices.EnterpriseLibrary.Data
Public Class ValidaDRALARIA

    ''' <summary>
    ''' Set once in the constructor and shared by every call below. It is public, so a caller who
    ''' replaces it changes which database all later calls reach.
    ''' </summary>
    Public db As Microsoft.Practices.EnterpriseLibrary.Data.Database

    '--- OBTENGO CADENA DE CONEXION AL ABRIR OBJETO
    Public Sub New(ByVal connectionString As String, ByVal pathLog As String)

        ' If OracleDatabase cannot be created, the message is appended to InsertarDatos.txt in
        ' pathLog, which is created if absent, and the error is rethrown.
        Dim sw As IO.StreamWriter
        Try
            db = New OracleDatabase(connectionString)
        Catch ex As Exception
            sw = New IO.StreamWriter(pathLog & "\InsertarDatos.txt", True)
            sw.WriteLine("Surgieron errores al intentar conectarse a la Base de Datos <ValidaDRALARIA.Oracle>." & ex.Message)
            sw.Close()
            sw = Nothing
            ' Plain Throw keeps the original exception, so the caller sees the same failure that
            ' was written to the log, and no instance is returned.
            Throw
        End Try

    End Sub

    Public Function VariableSalidaString(ByVal x As String) As String

        Try
            Dim DBCmd As OracleClient.OracleCommand
            ' The procedure is called with no inputs. Its one output is bound as a string of size
            ' 11, so the value read back holds at most 11 characters and is returned unchanged.
            DBCmd = db.GetStoredProcCommand("Prueba")
            db.AddOutParameter(DBCmd, "xruc", DbType.String, 11)
            db.ExecuteNonQuery(DBCmd)
            Dim valor As String
            valor = db.GetParameterValue(DBCmd, "xruc")
            Return valor
        Catch ex As Exception
            Throw ex
        End Try


    End Function


    '------------------------------
    'VALIDACION DE CORRENTISTAas
    '------------------------------
    Public Function ValidaCorrentista(ByVal xpcompania As Integer, ByVal xpcorrentista As String, _
                                    ByVal xpmensaje As Integer) As Integer
        Try
            Dim DBCmd As OracleClient.OracleCommand
            DBCmd = db.GetStoredProcCommand("BTSPRCVALCOR001")
            db.AddInParameter(DBCmd, "xpcompania", DbType.Int32, xpcompania)
            db.AddInParameter(DBCmd, "xpcorrentista", DbType.String, xpcorrentista)
            ' The caller's xpmensaje is used only as the size argument of the output parameter.
            ' The value returned comes from the procedure, not from this argument.
            db.AddOutParameter(DBCmd, "xpmensaje", DbType.Int32, xpmensaje)
            db.ExecuteNonQuery(DBCmd)
            Dim valor As Integer
            ' GetParameterValue returns Object, and this assignment converts it to Integer. A null
            ' output (DBNull) therefore throws instead of giving 0.
            valor = db.GetParameterValue(DBCmd, "xpmensaje")
            Return valor

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    '------------------------------
    'VALIDACION DE FECHAS
    '------------------------------
    Public Function ValidaFechas(ByVal xpcompania As Integer, ByVal xptpo_dcmnto As String, _
                                ByVal xpcorrentista As String, ByVal xpfcha_emision As DateTime, _
                                ByVal pfcha_rcpcion As DateTime, ByVal xpfcha_trmte As DateTime, _
                                ByVal xpfcha_vncmnto As DateTime, ByVal xpfcha_atrzcion As DateTime, _
                                ByVal xpmenaje As String) As Integer

        Try
            Dim DBCmd As OracleClient.OracleCommand
            DBCmd = db.GetStoredProcCommand("BTSPRCVALFEC001")
            db.AddInParameter(DBCmd, "xpcompania", DbType.UInt32, xpcompania)
            db.AddInParameter(DBCmd, "xptpo_dcmnto", DbType.String, xptpo_dcmnto)
            db.AddInParameter(DBCmd, "xpcorrentista", DbType.String, xpcorrentista)
            ' The procedure sees the vp-prefixed names bound here, not the xp names of the VB
            ' arguments, so these strings must match its parameter list.
            db.AddInParameter(DBCmd, "vpfcha_emision", DbType.Date, xpfcha_emision)
            db.AddInParameter(DBCmd, "vpfcha_rcpcion", DbType.Date, pfcha_rcpcion)
            db.AddInParameter(DBCmd, "vpfcha_trmte", DbType.Date, xpfcha_trmte)
            db.AddInParameter(DBCmd, "vpfcha_vncmnto", DbType.Date, xpfcha_vncmnto)
            db.AddInParameter(DBCmd, "vpfcha_atrzcion", DbType.Date, xpfcha_atrzcion)
            ' The result comes back as text of up to 20 characters. The assignment to an Integer
            ' then converts it, so a numeric text such as "1" yields 1, while any non-numeric text
            ' throws.
            db.AddOutParameter(DBCmd, "xpmenaje", DbType.String, 20)
            db.ExecuteNonQuery(DBCmd)
            Dim valor As Integer
            valor = db.GetParameterValue(DBCmd, "xpmenaje")
            Return valor

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    '-------------------------------------
    'VALIDACION DE CALCULOS DE DOCUMENTO
    '-------------------------------------
    Public Function ValidaDocumento(ByVal xpvlor_cmpra As Double, ByVal xpigv As Double, _
                                    ByVal xpttal_dcmnto As Double, ByVal xpmensaje As String) As Integer
        Try
            Dim DBCmd As OracleClient.OracleCommand
            ' The three amounts are sent as they are, with no check in this code. Any comparison
            ' between purchase value, tax and total happens in the procedure.
            DBCmd = db.GetStoredProcCommand("BTSPRCVALMON001")
            db.AddInParameter(DBCmd, "xpvlor_cmpra", DbType.Double, xpvlor_cmpra)
            db.AddInParameter(DBCmd, "xpigv", DbType.Double, xpigv)
            db.AddInParameter(DBCmd, "xpttal_dcmnto", DbType.Double, xpttal_dcmnto)
            ' As with the date check, the output is text of up to 20 characters that must convert
            ' to an Integer when it is read back.
            db.AddOutParameter(DBCmd, "xpmensaje", DbType.String, 20)
            db.ExecuteNonQuery(DBCmd)
            Dim valor As Integer
            valor = db.GetParameterValue(DBCmd, "xpmensaje")
            Return valor
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    '---------------------------------------
    'VALIDACION DE DOCUMENTOS DUPLICADOS
    '---------------------------------------
    Public Function ValidaDocumentoDuplicado(ByVal xpcompania As Integer, ByVal xpcdgo_crrntsta As String, _
                                            ByVal xptpo_dcmnto As String, ByVal xpnmro_srie As Integer, _
                                            ByVal xpnumero As Integer, ByVal xpmensaje As Integer) As Integer
        Try
            Dim DBCmd As OracleClient.OracleCommand
            ' A document is identified here by company, correntista code, document type, series
            ' and number. The procedure's integer output is the whole result.
            DBCmd = db.GetStoredProcCommand("BTSPRCDOCDUP001")
            db.AddInParameter(DBCmd, "xpcompania", DbType.Int32, xpcompania)
            db.AddInParameter(DBCmd, "xpcdgo_crrntsta", DbType.String, xpcdgo_crrntsta)
            db.AddInParameter(DBCmd, "xptpo_dcmnto", DbType.String, xptpo_dcmnto)
            db.AddInParameter(DBCmd, "xpnmro_srie", DbType.Int32, xpnmro_srie)
            db.AddInParameter(DBCmd, "xpnumero", DbType.Int32, xpnumero)
            ' As in the correntista check, the caller's xpmensaje serves only as the size argument
            ' of the output parameter.
            db.AddOutParameter(DBCmd, "xpmensaje", DbType.Int32, xpmensaje)
            db.ExecuteNonQuery(DBCmd)
            Dim valor As Integer
            valor = db.GetParameterValue(DBCmd, "xpmensaje")
            Return valor
        Catch ex As Exception
            Throw ex
        End Try


    End Function

    '-------------------------------------
    'VALIDACION DE MODALIDAD DE PAGO
    '-------------------------------------
    Public Function ValidaModPago(ByVal xpcompania As Integer, ByVal xpcondicion As Integer, _
                                    ByVal xpmdldad_pgo As String, ByVal xpmensaje As String) As Integer
        Try
            Dim DBCmd As OracleClient.OracleCommand
            ' The condition and payment mode are checked for the given company. The answer comes
            ' back as text and is converted to Integer when it is read.
            DBCmd = db.GetStoredProcCommand("BTSPRCCAMOBL001")
            db.AddInParameter(DBCmd, "xpcompania", DbType.Int32, xpcompania)
            db.AddInParameter(DBCmd, "xpcondicion", DbType.Int32, xpcondicion)
            db.AddInParameter(DBCmd, "xpmdldad_pgo", DbType.String, xpmdldad_pgo)
            db.AddOutParameter(DBCmd, "xpmensaje", DbType.String, 20)
            db.ExecuteNonQuery(DBCmd)
            Dim valor As Integer
            valor = db.GetParameterValue(DBCmd, "xpmensaje")
            Return valor
        Catch ex As Exception
            Throw ex
        End Try


    End Function

    '---------------------------------------------
    'VALIDACION DE FACTURA REFERENCIADA
    '---------------------------------------------
    Public Function ValidaFacturaReferenciada(ByVal xpcompania As Integer, ByVal xpcdgo_crrntsta As String, _
                                            ByVal xptpo_dcmnto As String, ByVal xpnmro_srie As Integer, _
                                            ByVal xpnumero As Integer, ByVal xpmensaje As Integer) As Integer

        Try
            Dim DBCmd As OracleClient.OracleCommand
            ' The inputs are the same five keys as in the duplicate check, but they are sent to a
            ' different procedure.
            DBCmd = db.GetStoredProcCommand("BTSPRCCAVALNC001")
            db.AddInParameter(DBCmd, "xpcompania", DbType.Int32, xpcompania)
            db.AddInParameter(DBCmd, "xpcdgo_crrntsta", DbType.String, xpcdgo_crrntsta)
            db.AddInParameter(DBCmd, "xptpo_dcmnto", DbType.String, xptpo_dcmnto)
            db.AddInParameter(DBCmd, "xpnmro_srie", DbType.Int32, xpnmro_srie)
            db.AddInParameter(DBCmd, "xpnumero", DbType.Int32, xpnumero)
            ' The size is fixed at 1 here, so unlike in the duplicate check the caller's xpmensaje
            ' plays no part in the call.
            db.AddOutParameter(DBCmd, "xpmensaje", DbType.Int32, 1)
            db.ExecuteNonQuery(DBCmd)
            Dim valor As Integer
            valor = db.GetParameterValue(DBCmd, "xpmensaje")
            Return valor

        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class
