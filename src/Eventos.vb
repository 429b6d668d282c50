' Starts a Business One UI add-on and keeps it running. Main builds an instance and calls Inicio,
' which connects to the client and the DI company, stores server, database and credential details
' in shared fields, picks SQL Server or HANA access objects and loads menu options. Main then
' reads an export path and decimal settings before it enters a message loop. Client application
' events start a prebuilt thread that runs Finish, and Application.Exit in Finish ends that loop.
' Print requests from listed forms are cancelled, and a connection form's handler saves engine
' settings or disconnects the add-on when no configuration is stored.
Partial Public Class Eventos
    ''' <summary>
    ''' Late-bound access object set by Inicio from RCLASS.RetornaClase, so its members are resolved
    ''' at run time and a missing member fails only when it is called.
    ''' </summary>
    Public Shared OBJSCORE As Object
    Private Shared xClassDB As RCLASS

    Public Shared OBJSCOREVERIF As Object
    Public Shared OBJSCOREREPORT As Object
    Private Shared OBJSCORESBO As VERIFICACATALOGO_SBO

    Public Shared oRss3 As SAPbobsCOM.Recordset

    Public Shared gLigrosFull As Boolean = False
    Public Shared gKardexIFRS As Boolean = False
    Public Shared gLicNumero As String = ""
    Public Shared gLicNombre As String = ""
    Public Shared gLicRut As String = ""
    Public Shared gLicDireccion As String = ""
    Public Shared gLicVecto As String = ""
    Public Shared bProcessADOActive As Boolean = False
    Public Shared ws_paso As Integer = 0
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses on App_AppEvent and App_PrintEvent bind when
    ''' Inicio assigns it; being an instance field, only the instance that ran Inicio receives those
    ''' events.
    ''' </summary>
    Private WithEvents App As SAPbouiCOM.Application
    ''' <summary>
    ''' Shared copy of App, set by Inicio only after a successful connection; Main tests it for
    ''' Nothing to decide whether to start the message loop.
    ''' </summary>
    Public Shared App1 As SAPbouiCOM.Application
    Public Shared AddFilter As AddOnEventFilter
    Public Shared SBO As SAPbouiCOM.SboGuiApi
    Private modo As String
    Public Shared objMemoryControl As New MemoryControl
    Public Shared strConnect As String

    Public Shared cnn As System.Data.SqlClient.SqlConnection
    Public Shared cnnH As System.Data.Odbc.OdbcConnection
    ''' <summary>
    ''' DI API company taken from AddOnConnect; its DbServerType decides between the HANA and SQL
    ''' Server paths in Inicio.
    ''' </summary>
    Public Shared diCnn As SAPbobsCOM.Company
    Public Shared oRecordSet As SAPbobsCOM.Recordset
    Public Shared BaseDato As String
    Public Shared Servidor As String
    Public Shared Usuario As String = "SapLlUser"
    Public Shared password As String = "<DB_PASSWORD>"
    Public Shared UserHANA As String = "SYSTEM"
    Public Shared PassHANA As String = "<HANA_PASSWORD>"
    Public Shared str_instal_id As String = ""
    Public Shared gral_MainCurncy As String
    Public Shared SepDecimalB1, SepDecimal As String
    Public Shared gral_pricesys As String
    Public Shared gral_CompnyName, gral_RevOffice, gral_manager, gral_SysCurrncy As String
    Public Shared UsuarioSap As String
    Public Shared Permiso As Boolean = False
    Public Shared Branch As String
    Public Shared BranchNombre As String
    Public Shared flag_branch As String
    Public Shared DocVinculados As Boolean
    Public Shared uso_cuenta_ampliada As String
    Public Shared arr_cuenta_ampliada As System.Array
    Private modulo As String
    Public Shared k_hilo As Integer
    Public base_adm As String
    Public Shared gral_Diario As String = "N"
    Public Shared flag_consol_rut As String = "N"
    Private Actualizo As Boolean = False
    Private dttSALDO As DataTable
    Private dttLicencia As New DataTable
    Public Shared ResultDt_XML As String
    Public Shared sBranchActivo As String
    Public Shared StrPathBit As String
    Public Shared ProcessADOThread As System.Threading.Thread
    Public Shared threadADO_FormUID As String
    Public Shared dba_user, dba_pwd, dba_server, dba_base As String

    Public Version_SQL As Integer
    Public Version_SQL_2000 As String
    Public Shared GetfileThread As System.Threading.Thread
    Public Shared Tipo As String
    Private Crear As Boolean = False
    Private CostoPorBodega As Boolean
    Private SEQ As Long = 0
    Private SyCuenta As String
    Private hasta As Date
    Private sDevuelve As String
    Private ValorBusqueda As String
    Private Formulario As String
    Private CampoOrigen As String
    Private CampoDestino As String
    Private DescripCta As String
    Private NACIONALES As Long
    Private IMPORTADAS As Long
    Private MIXTOS As Long
    Private TrnType_N As Short
    Private TrnType_I As Short
    Private sw_modif As Boolean
    Private sw_error As Boolean = False
    Private trunco As Boolean = False
    Private sw_ano As Boolean
    Private form_actual As String
    Private sw_resp As Integer = 1
    Private sw_saldo_error As Boolean = False
    Private sw_frmmntcor As Boolean = False
    Private str_item As String
    Private Fg_indicador As Boolean
    Public DttAsigSii As DataTable
    Public FlagSalida As Boolean = False
    Public sMsgCompras As String = ""
    Public sMsgVentas As String = ""
    Public sTipoMoneda As String = ""
    Public error_conexion As Integer
    Private Costo_corr_nac As Decimal
    Private Costo_corr_imp As Decimal
    Private costo_pgm As Decimal
    Private costo_pgm_corr As Decimal
    Private costo_pt As Decimal
    Private costo_pt_c As Decimal
    Private costo As Decimal = 0
    Private costo_unit As Decimal
    Private costo_tot As Decimal
    Private costo_unit_c As Decimal
    Private costo_tot_c As Decimal

#Region "Main()"
    ''' <summary>
    ''' A single-threaded apartment is required by the COM UI objects and by Windows Forms message
    ''' boxes.
    ''' </summary>
    <STAThread()>
    Public Shared Sub Main()
        Try
            ' Inicio must run first because it sets OBJSCOREREPORT, which is read just below.
            Dim MyLibros As New Eventos
            MyLibros.Inicio()

            ' If Inicio could not connect, OBJSCOREREPORT is Nothing and the late-bound call
            ' throws, so the path falls back to C:\; an empty result is replaced the same way
            ' below.
            Try
                StrPathBit = OBJSCOREREPORT.GetExcelPath
            Catch ex As Exception
                StrPathBit = "C:\"
            End Try

            If StrPathBit = "" Then
                StrPathBit = "C:\"
            End If

            MyLibros.Config_Decimales()
            MyLibros.GetDocVinculados()

        Catch ex As Exception
            ' Any failure in these steps is only reported; the message loop below still starts if
            ' App1 was set.
            MessageBox.Show("Se ha producido un error de Inicio." & vbCrLf & ex.ToString, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' With no form passed, Run keeps a message loop alive so the client's UI events reach this
        ' add-on. It does not run when the add-on could not connect; otherwise the process ends
        ' only through Application.Exit or End.
        If App1 IsNot Nothing Then
            System.Windows.Forms.Application.Run()
        End If
    End Sub
#End Region


#Region "Inicio()"
    ''' <summary>
    ''' Connects to the client and fills the shared connection state; every step after the
    ''' connection test runs only when AddOnConnect reports a connection, otherwise App1 stays
    ''' Nothing.
    ''' </summary>
    Public Sub Inicio()
        dttSALDO = New DataTable
        Dim sID, sAux As String
        Dim conectaADDON As AddOnConnect
        Dim nArgs As Integer
        Dim nTipoConexion As Integer = 1
        nArgs = Environment.GetCommandLineArgs().Length
        conectaADDON = New AddOnConnect(nTipoConexion) 'connection from dll
        If conectaADDON.isConnected = True Then
            App = conectaADDON.Application
            AddFilter = New AddOnEventFilter
            ' The event filter limits which UI events the client forwards to this add-on.
            App.SetFilter(AddFilter.oEvents)

            Servidor = App.Company.ServerName
            BaseDato = App.Company.DatabaseName
            sID = App.Company.SystemId
            str_instal_id = App.Company.InstallationId
            str_instal_id = App.Company.SystemId

            dba_server = App.Company.ServerName
            dba_base = App.Company.DatabaseName

            diCnn = New SAPbobsCOM.Company
            diCnn = conectaADDON.Company
            ' Database credentials from the DI connection are kept in the shared dba_ fields
            ' beside the server and database name captured above.
            dba_user = diCnn.DbUserName
            dba_pwd = diCnn.DbPassword

            ' For HANA, Generales.Motor becomes HANA and the company schema name is stored; for
            ' any other server Motor is not set here.
            If diCnn.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then
                Generales.Motor = "HANA"
                Generales.BaseHANA = diCnn.CompanyDB
            End If

            App1 = App
            UsuarioSap = App.Company.UserName.ToString()
            xClassDB = New RCLASS()
            If diCnn.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then
                OBJSCORE = New OBJSCORE_HANA()
            Else
                OBJSCORE = New OBJSCORE_SQL()
            End If

            OBJSCORE = xClassDB.RetornaClase()
            OBJSCOREVERIF = xClassDB.RetornaClase_Verifica()
            OBJSCOREREPORT = xClassDB.RetornaClase_Reports()

            OBJSCORESBO = New VERIFICACATALOGO_SBO()

            ' Menu options are read from XML first and added directly only when that fails; if
            ' both fail, End stops the process at once and Main's remaining steps never run.
            If Not Leer_Opciones_Desde_XML() Then
                If Not Agregar_Opciones_Menu() Then
                    End
                End If
            Else
                Crear_Permiso_Opciones()
            End If
        Else
            MessageBox.Show("No fue posible conectar este Add-On")
        End If
    End Sub
#End Region

#Region "Eventos()"

    Public Version As String = ": 920.104.33"
    Public FechaRelease As String = ": 28-Nov-2022"

    ''' <summary>
    ''' Only builds the Finish thread without starting it; because myNewThread is Shared, each new
    ''' Eventos replaces the thread that App_AppEvent will start.
    ''' </summary>
    Public Sub New()
        Try
            myNewThread = New System.Threading.Thread(AddressOf Finish)
        Catch ex As Exception
            MessageBox.Show("Error en thread de Inicio" & vbCrLf & ex.Message)
            Application.Exit()
        End Try
    End Sub
#End Region

#Region "Finish()"
    Private Shared myNewThread As System.Threading.Thread

    ''' <summary>
    ''' The short sleep and forced collection run before Application.Exit, which ends the
    ''' Application.Run loop in Main so the process can finish; if exiting throws, End terminates
    ''' the process directly.
    ''' </summary>
    Public Sub Finish()
        Try
            System.Threading.Thread.Sleep(100)
            System.GC.Collect()
            Application.Exit()
        Catch ex As Exception
            MessageBox.Show("No fue posible Bajar Addon. Verifique Administrador de Tareas")
            End
        End Try
    End Sub
#End Region

#Region "Crear_Permiso_Opciones()"
    Public Sub Crear_Permiso_Opciones()
    End Sub
#End Region

#Region "Admin_ftmConnectAddOn"
    Dim frm As SAPbouiCOM.Form
    ''' <summary>
    ''' Reacts to items on frmConnectAddOn, acting on each event only after the client has processed
    ''' it (Before_Action False).
    ''' </summary>
    Private Sub Admin_ftmConnectAddOn(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByVal BubbleEvent As Boolean)
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_COMBO_SELECT And pVal.ItemUID = "cbxMotor" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmConnectAddOn")
            frm.Freeze(True)
            Dim cbxMotor As SAPbouiCOM.ComboBox = frm.Items.Item("cbxMotor").Specific
            ' Any engine choice other than the exact text MSSQL Server is treated as HANA.
            If cbxMotor.Value = "MSSQL Server" Then
                Generales.Motor = "SQL"
            Else
                Generales.Motor = "HANA"
            End If
            ' For SQL Server the server, user and password fields and items 9, 10 and 11 are
            ' hidden; for HANA they are shown. Freeze around the changes avoids a redraw after
            ' each one.
            If Generales.Motor = "SQL" Then
                frm.Items.Item("txtServer").Visible = False
                frm.Items.Item("txtUser").Visible = False
                frm.Items.Item("txtPass").Visible = False
                frm.Items.Item("9").Visible = False
                frm.Items.Item("10").Visible = False
                frm.Items.Item("11").Visible = False
            Else
                frm.Items.Item("txtServer").Visible = True
                frm.Items.Item("txtUser").Visible = True
                frm.Items.Item("txtPass").Visible = True
                frm.Items.Item("9").Visible = True
                frm.Items.Item("10").Visible = True
                frm.Items.Item("11").Visible = True
            End If
            frm.Freeze(False)
        End If

        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "btnOK" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmConnectAddOn")
            Dim cbxMotor As SAPbouiCOM.ComboBox = frm.Items.Item("cbxMotor").Specific
            Dim txtServer As SAPbouiCOM.EditText = frm.Items.Item("txtServer").Specific
            Dim txtUser As SAPbouiCOM.EditText = frm.Items.Item("txtUser").Specific
            Dim txtPass As SAPbouiCOM.EditText = frm.Items.Item("txtPass").Specific
            Dim btnOK As SAPbouiCOM.Button = frm.Items.Item("btnOK").Specific

            ' A button already captioned OK means the settings were saved, so a click then only
            ' closes the form.
            If btnOK.Caption <> "OK" Then
                ' AndAlso stops at the first call that returns False, so later values, including
                ' IsConfigured = "Y", are not written.
                If ParamHANA.SetHanaParam("DBServerType", IIf(cbxMotor.Value = "MSSQL Server", "6", "9")) AndAlso _
                   ParamHANA.SetHanaParam("ServerHANA", txtServer.String.ToString) AndAlso _
                   ParamHANA.SetHanaParam("UserHANA", txtUser.String.ToString) AndAlso _
                   ParamHANA.SetHanaParam("PassHANA", txtPass.String.ToString) AndAlso _
                   ParamHANA.SetHanaParam("IsConfigured", "Y") Then

                    ' The OK caption is set only after every parameter was written, so a later
                    ' click skips saving.
                    btnOK.Caption = "OK"
                    App.MessageBox("Configuración de conexión guardada correctamente.")

                    Try
                        Dim MyLibros As New Eventos
                    Catch ex As Exception
                        MessageBox.Show("Se ha producido un Error de Inicio." & vbCrLf & ex.ToString, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End
                    End Try
                Else
                    ' On a failed save the form is closed and the add-on disconnected; Exit Sub
                    ' avoids closing the form a second time at the end of this block.
                    App.MessageBox("No fue posible guardar la configuración de conexión del AddOn. El AddOn se desconectará.")
                    App.Forms.Item("frmConnectAddOn").Close()
                    DesconectarAddOn()
                    Exit Sub
                End If
            End If
            App.Forms.Item("frmConnectAddOn").Close()
        End If

        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And pVal.ItemUID = "btnSalir" And pVal.Before_Action = False Then
            App.Forms.Item("frmConnectAddOn").Close()
        End If

        ' Every close of the form, including through Salir or OK, reaches this check; unless
        ' IsConfigured is stored as Y, the add-on is disconnected.
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE And pVal.Before_Action = False Then
            '-- valida si existe la conexion guardada, sino existe, desactiva addon
            If ParamHANA.GetHanaParam("IsConfigured", "N") = "N" Then
                App.MessageBox("Debe configurar la conexión antes de utilizar el AddOn. El AddOn se desconectará.")
                DesconectarAddOn()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the MyMenu01 entry, ignoring any error from the removal, then calls Finish on the
    ''' current thread rather than through myNewThread.
    ''' </summary>
    Private Sub DesconectarAddOn()
        Try
            Dim oMenus As SAPbouiCOM.Menus = App.Menus
            oMenus.RemoveEx("MyMenu01")
        Catch ex As Exception
        End Try

        Finish()
    End Sub
#End Region

#Region "App_AppEvent"
    ''' <summary>
    ''' Company change, language change and shutdown all end the add-on by starting the Finish
    ''' thread.
    ''' </summary>
    Private Sub App_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes) Handles App.AppEvent
        Select Case EventType
            Case SAPbouiCOM.BoAppEventTypes.aet_CompanyChanged
                myNewThread.Start()

            Case SAPbouiCOM.BoAppEventTypes.aet_LanguageChanged
                myNewThread.Start()

            ' End terminates the process right after the thread is started, without waiting for
            ' Finish.
            Case SAPbouiCOM.BoAppEventTypes.aet_ShutDown
                myNewThread.Start()
                End
            ' After a server termination the menu options are loaded again as in Inicio; the
            ' add-on exits only if both XML loading and direct menu creation fail.
            Case SAPbouiCOM.BoAppEventTypes.aet_ServerTerminition
                If Not Leer_Opciones_Desde_XML() Then
                    If Not Agregar_Opciones_Menu() Then
                        myNewThread.Start()
                    End If
                End If
        End Select
    End Sub
#End Region

#Region "App_PrintEvent"
    ''' <summary>
    ''' Before the client prints, setting BubbleEvent to False cancels printing for the listed
    ''' forms; other forms and the after-action phase are left alone.
    ''' </summary>
    Private Sub App_PrintEvent(ByRef eventInfo As SAPbouiCOM.PrintEventInfo, ByRef BubbleEvent As Boolean) Handles App.PrintEvent
        If eventInfo.BeforeAction = True Then
            Select Case (eventInfo.FormUID)
                Case "frmsrch", "frmConfig", "frmtaxmnt", "frmbodmnt", "frmfolmnt", "frmclamnt", "frmnulmnt", "frmdsfmnt", "frmIPCmnt", "frmlibro", "frmbalance", "frmbalancexx", "frmlibbod", "frmlibmay", "frmlibkar", "frmlib3323", "frmlibfol", "frmlibcer", "frmlibcon", "frmlibCXC", "frmlibCLB", "frmlibmnt", "frmlibPRT", "frmsplash", "frmcarpro", "frmcormp", "frmcorpt", "frmfacmnt", "frmlstfac", "frmmntcor", "frmlstcor", "frmlstcbe", "frmactcor", "frmlstinc", "frmlstcom", "frmlstord", "frmAcercade", "frmcorcta", "20700"
                    BubbleEvent = False
            End Select
        End If
    End Sub
#End Region

End Class
