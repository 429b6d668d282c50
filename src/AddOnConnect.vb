''' <summary>
''' Connects the add-on to the SAP Business One client that started it (UI API) and to that client's
''' company (DI API). The client passes the connection string as the first command-line argument.
''' </summary>
Public Class AddOnConnect
    ''' <summary>Used when the add-on is started by hand, without the client's connection string.</summary>
    Private Const ConexionDesarrollo As String = "SBO-DESARROLLO"

    Public isConnected As Boolean = False
    Public Application As SAPbouiCOM.Application
    Public Company As SAPbobsCOM.Company

    ''' <summary>
    ''' nTipoConexion 1: the DI company is the one the client is logged on to (single sign-on).
    ''' </summary>
    Public Sub New(ByVal nTipoConexion As Integer)
        Dim sArgs() As String = Environment.GetCommandLineArgs()
        Dim sConexion As String = IIf(sArgs.Length > 1, sArgs(1), ConexionDesarrollo)
        Try
            Dim oGuiApi As New SAPbouiCOM.SboGuiApi
            oGuiApi.Connect(sConexion)
            Application = oGuiApi.GetApplication()
            Company = Application.Company.GetDICompany()
            isConnected = True
        Catch ex As Exception
            isConnected = False
        End Try
    End Sub
End Class
