' Opens a report window on its own thread, carrying connection settings, report parameters and
' data tables that callers assign beforehand. OpenReport starts a single-threaded apartment (STA)
' thread, which runs ReportTread and then SetReport. SetReport builds frmReport with this instance
' and shows it modally. The report data therefore reaches the form only through this object, so
' every property must be set before OpenReport is called.
Imports System.Threading

Public Class Report

#Region "Variables"

    ''' <summary>
    ''' Shared by all Report instances, so each OpenReport call replaces this reference and only the
    ''' latest thread stays reachable here.
    ''' </summary>
    Shared tReportThread As Thread

    Public Property dtt As DataTable
    Public Property dttSALDO As DataTable
    Public Property dttIPC As DataTable

#End Region

#Region "Properties"

    Public Property Server As String
    Public Property Database As String

    Public Property ltipo As String
    Public Property excelflag As String
    Public Property boleta As String
    Public Property empresa As String
    Public Property sucursal As String
    Public Property borrador As String

    Public Property titulo1 As String
    Public Property titulo2 As String
    Public Property titulo3 As String
    Public Property tipo_inf As String
    Public Property nro_dec As Int32
    Public Property Moneda As String
    Public Property TipoInf As String

    Public Property IVAant As String
    Public Property IVAPost As String
    Public Property Historico As String
    Public Property Version_bd As String
    Public Property ano As String
    Public Property desde As String
    Public Property hasta As String
    Public Property rut As String
    Public Property rute As String
    Public Property rutr As String
    Public Property name As String
    Public Property dir As String
    Public Property com As String
    Public Property ciu As String
    Public Property giro As String
    Public Property rep As String
    Public Property tit As String
    Public Property pan As String
    Public Property rec As String
    Public Property por As String
    Public Property tiposoc As String
    Public Property fecha As String
    Public Property gen As String
    Public Property LCostoPorBodega As String
    Public Property lconcorreccion As String
    Public Property lbodega As String
    Public Property fechaini As String
    Public Property CostoPorBodega As String

#End Region

#Region "Methods"

    Public Sub OpenReport()
        ' Create a new instance of thread and start a new MAIN form
        Try
            tReportThread = New Thread(AddressOf ReportTread)
            ' Windows Forms dialogs need an STA thread, and the apartment must be set before
            ' Start.
            tReportThread.SetApartmentState(ApartmentState.STA)
            tReportThread.Name = "SAP_Libros_50.exe"
            tReportThread.Priority = ThreadPriority.BelowNormal
            tReportThread.Start()
        Catch ex As Exception
            ' A failure while creating or starting the thread shows the error and then shuts down
            ' the whole application, not just this report.
            MessageBox.Show("Error en Thread de Reporte" & vbNewLine & ex.Message)
            Application.Exit()
        End Try
    End Sub

    Private Sub ReportTread()
        SetReport()
    End Sub

    Private Sub SetReport()
        ' The form receives this instance, so property values assigned after OpenReport may not be
        ' seen.
        Dim MainForm As Form = New frmReport(Me)
        MainForm.Text = titulo1
        ' ShowDialog blocks this worker thread until the form closes, and the thread ends once
        ' Dispose returns.
        MainForm.ShowDialog()
        MainForm.Dispose()
    End Sub

#End Region

End Class
