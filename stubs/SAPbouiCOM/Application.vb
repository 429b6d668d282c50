' Stand-in for the SAP Business One client (SAPbouiCOM.Application): no window of its own. A person
' types one command a line on standard input; each is carried out on the add-on's UI thread and
' finished before the next line is read. The end of input is the client shutting down.
Imports System.IO
Imports System.Threading

Namespace SAPbouiCOM

    Public Delegate Sub _IApplicationEvents_ItemEventEventHandler(ByVal FormUID As String, ByRef pVal As ItemEvent, ByRef BubbleEvent As Boolean)
    Public Delegate Sub _IApplicationEvents_MenuEventEventHandler(ByRef pVal As MenuEvent, ByRef BubbleEvent As Boolean)
    Public Delegate Sub _IApplicationEvents_AppEventEventHandler(ByVal EventType As BoAppEventTypes)
    Public Delegate Sub _IApplicationEvents_RightClickEventEventHandler(ByRef eventInfo As ContextMenuInfo, ByRef BubbleEvent As Boolean)
    Public Delegate Sub _IApplicationEvents_FormDataEventEventHandler(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
    Public Delegate Sub _IApplicationEvents_PrintEventEventHandler(ByRef eventInfo As PrintEventInfo, ByRef BubbleEvent As Boolean)
    Public Delegate Sub _IApplicationEvents_ReportDataEventEventHandler(ByRef eventInfo As ReportDataInfo, ByRef BubbleEvent As Boolean)

    Public Class SboGuiApi
        Private mConnected As Boolean

        ''' <summary>The connection string the client hands the add-on on its command line.</summary>
        Public Sub Connect(ByVal ConnectionString As String)
            ' Only an empty string is rejected here and any other text counts as connected,
            ' whereas the real SboGuiApi.Connect attaches to a running client that matches the
            ' connection string and fails when none does.
            If String.IsNullOrEmpty(ConnectionString) Then
                Throw New ArgumentException("Connection - Could not find SBO that match the connection string [66000-85]")
            End If
            mConnected = True
        End Sub

        ''' <summary>
        ''' AddonIdentifier is ignored in this stub, and every call hands back the same shared
        ''' Application; the real client uses the identifier to identify the add-on.
        ''' </summary>
        Public Function GetApplication(Optional ByVal AddonIdentifier As Integer = -1) As Application
            If Not mConnected Then Throw New InvalidOperationException("Connection - Not connected")
            Return Application.Current
        End Function
    End Class

    ''' <summary>The client's company as the UI API shows it.</summary>
    Public Class Company
        Private mDI As SAPbobsCOM.Company

        Public ReadOnly Property ServerName As String
            Get
                Return DI().Server
            End Get
        End Property
        Public ReadOnly Property DatabaseName As String
            Get
                Return DI().CompanyDB
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return DI().CompanyName
            End Get
        End Property
        Public ReadOnly Property UserName As String
            Get
                Return DI().UserName
            End Get
        End Property
        Public ReadOnly Property SystemId As String
            Get
                ' This comes from an environment variable with a fixed fallback, not from the
                ' client's own installation as in the real Company object; the same holds for
                ' InstallationId below.
                Return If(Environment.GetEnvironmentVariable("SBO_SYSTEMID"), "0000000000")
            End Get
        End Property
        Public ReadOnly Property InstallationId As String
            Get
                Return If(Environment.GetEnvironmentVariable("SBO_INSTALLATIONID"), "0000000000")
            End Get
        End Property

        ''' <summary>The DI company of this client, connected (single sign-on).</summary>
        Public Function GetDICompany() As Object
            Return DI()
        End Function

        Private Function DI() As SAPbobsCOM.Company
            If mDI Is Nothing Then
                mDI = New SAPbobsCOM.Company()
                mDI.Connect()
            End If
            Return mDI
        End Function
    End Class

    Public Class ProgressBar
        Private mValue As Integer
        Private mText As String
        Friend Sub New(ByVal text As String, ByVal maximum As Integer)
            mText = text
            Me.Maximum = maximum
            Console.Out.WriteLine("[progress] " & text)
        End Sub
        Public Property Maximum As Integer
        Public Property Value As Integer
            Get
                Return mValue
            End Get
            Set(ByVal v As Integer)
                mValue = v
            End Set
        End Property
        Public Property Text As String
            Get
                Return mText
            End Get
            Set(ByVal v As String)
                mText = v
            End Set
        End Property
        Public Sub [Stop]()
            Console.Out.WriteLine("[progress] " & mText & " " & mValue & "/" & Maximum)
        End Sub
    End Class

    Public Class StatusBar
        ''' <summary>
        ''' Seconds is ignored and the text goes only to standard output, while the real status bar
        ''' shows the message inside the client for the chosen length of time.
        ''' </summary>
        Public Sub SetText(ByVal Text As String, Optional ByVal Seconds As BoMessageTime = BoMessageTime.bmt_Short, Optional ByVal Type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Warning)
            Console.Out.WriteLine("[status " & Type.ToString().Substring(4) & "] " & Text)
        End Sub
        ''' <summary>
        ''' Stoppable is ignored, so the user can never stop this bar, unlike a stoppable progress
        ''' bar in the real client.
        ''' </summary>
        Public Function CreateProgressBar(ByVal Text As String, ByVal Maximum As Integer, ByVal Stoppable As Boolean) As ProgressBar
            Return New ProgressBar(Text, Maximum)
        End Function
    End Class

    Public Class Application
        Private Shared mCurrent As Application

        Public Event ItemEvent As _IApplicationEvents_ItemEventEventHandler
        Public Event MenuEvent As _IApplicationEvents_MenuEventEventHandler
        Public Event AppEvent As _IApplicationEvents_AppEventEventHandler
        Public Event RightClickEvent As _IApplicationEvents_RightClickEventEventHandler
        Public Event FormDataEvent As _IApplicationEvents_FormDataEventEventHandler
        Public Event PrintEvent As _IApplicationEvents_PrintEventEventHandler
        Public Event ReportDataEvent As _IApplicationEvents_ReportDataEventEventHandler

        Private ReadOnly mForms As New Forms(Me)
        Private ReadOnly mMenus As Menus
        Private ReadOnly mStatusBar As New StatusBar
        Private ReadOnly mCompany As New Company
        Private mFilter As EventFilters
        Private mLastBatch As String = "<result/>"
        Private mInput As TextReader = Console.In
        Private mUi As System.Windows.Forms.Control
        Private mStarted As Boolean
        Private mContextMenu As ContextMenuInfo

        Friend Shared ReadOnly Property Current As Application
            Get
                If mCurrent Is Nothing Then mCurrent = New Application()
                Return mCurrent
            End Get
        End Property

        Private Sub New()
            mMenus = Menus.CreateClientMenus(Me)
            ' The typed commands are read once the add-on's message loop runs.
            AddHandler System.Windows.Forms.Application.Idle, AddressOf StartCommands
        End Sub

        Public ReadOnly Property Forms As Forms
            Get
                Return mForms
            End Get
        End Property
        Public ReadOnly Property Menus As Menus
            Get
                Return mMenus
            End Get
        End Property
        Public ReadOnly Property StatusBar As StatusBar
            Get
                Return mStatusBar
            End Get
        End Property
        Public ReadOnly Property Company As Company
            Get
                Return mCompany
            End Get
        End Property

        ''' <summary>Where the client reads its typed lines and message box answers.</summary>
        Public Property Input As TextReader
            Get
                Return mInput
            End Get
            Set(ByVal value As TextReader)
                mInput = value
            End Set
        End Property

        Public Sub SetFilter(ByVal Filters As EventFilters)
            mFilter = Filters
        End Sub

        ''' <summary>
        ''' The body is empty, so no message is removed, whereas the real client removes queued
        ''' windows messages of the given type.
        ''' </summary>
        Public Sub RemoveWindowsMessage(ByVal MessageType As BoWindowsMessageType, ByVal RemoveAll As Boolean)
        End Sub

        Public Function CreateObject(ByVal ObjectType As BoCreatableObjectType) As Object
            Select Case ObjectType
                Case BoCreatableObjectType.cot_MenuCreationParams : Return New MenuCreationParams()
                Case BoCreatableObjectType.cot_ChooseFromListCreationParams : Return New ChooseFromListCreationParams()
                Case BoCreatableObjectType.cot_Conditions : Return New Conditions()
                ' Only these three object types can be created; any other type throws here, while
                ' the real client also creates others, such as form creation parameters.
                Case Else : Throw New ArgumentException("CreateObject - object type not supported: " & ObjectType.ToString())
            End Select
        End Function

        ''' <summary>Prints the text and buttons and takes the answer from the next input line.</summary>
        Public Function MessageBox(ByVal Text As String, Optional ByVal DefaultBtn As Integer = 1, Optional ByVal Btn1Caption As String = "Ok", Optional ByVal Btn2Caption As String = "", Optional ByVal Btn3Caption As String = "") As Integer
            Dim buttons As New List(Of String)
            For Each b In New String() {Btn1Caption, Btn2Caption, Btn3Caption}
                If Not String.IsNullOrEmpty(b) Then buttons.Add(b)
            Next
            Console.Out.WriteLine("[message] " & Text)
            Dim shown As New List(Of String)
            For i = 0 To buttons.Count - 1
                shown.Add((i + 1) & "=" & buttons(i) & If(i + 1 = DefaultBtn, "*", ""))
            Next
            Console.Out.WriteLine("[buttons] " & String.Join(" ", shown))
            Console.Out.Flush()
            Dim answer As String = ReadLine()
            Dim n As Integer
            If answer IsNot Nothing AndAlso Integer.TryParse(answer.Trim(), n) AndAlso n >= 1 AndAlso n <= buttons.Count Then
                Return n
            End If
            Return If(DefaultBtn >= 1 AndAlso DefaultBtn <= Math.Max(buttons.Count, 1), DefaultBtn, 1)
        End Function

        Public Sub SetStatusBarMessage(ByVal Text As String, Optional ByVal Seconds As BoMessageTime = BoMessageTime.bmt_Medium, Optional ByVal IsError As Boolean = True)
            mStatusBar.SetText(Text, Seconds, If(IsError, BoStatusBarMessageType.smt_Error, BoStatusBarMessageType.smt_Warning))
        End Sub

        Public Sub LoadBatchActions(ByRef Actions As String)
            mLastBatch = BatchActions.Load(Me, Actions)
        End Sub

        Public Function GetLastBatchResults() As String
            Return mLastBatch
        End Function

        Private Function ReadLine() As String
            SyncLock mInput
                Return mInput.ReadLine()
            End SyncLock
        End Function

#Region "Raising the client's events"
        Friend Function Delivered(ByVal type As BoEventTypes, ByVal formType As String) As Boolean
            Return mFilter Is Nothing OrElse mFilter.Allows(type, formType)
        End Function

        ''' <summary>Before-action, then after-action unless a handler set BubbleEvent to False.</summary>
        Friend Function RaiseItem(ByVal form As Form, ByVal type As BoEventTypes, Optional ByVal itemUID As String = "", Optional ByVal colUID As String = "", Optional ByVal row As Integer = -1, Optional ByVal action As Action = Nothing, Optional ByVal itemChanged As Boolean = False) As Boolean
            Dim bubble As Boolean = True
            If Delivered(type, form.TypeEx) Then
                Dim ev As New ItemEvent(form, type, True, itemUID, colUID, row, itemChanged)
                RaiseEvent ItemEvent(form.UniqueID, ev, bubble)
            End If
            If Not bubble Then Return False
            If action IsNot Nothing Then action()
            If Delivered(type, form.TypeEx) Then
                Dim ev As New ItemEvent(form, type, False, itemUID, colUID, row, itemChanged)
                Dim ignored As Boolean = True
                RaiseEvent ItemEvent(form.UniqueID, ev, ignored)
            End If
            Return True
        End Function

        Friend Sub RaiseMenu(ByVal uid As String)
            Dim bubble As Boolean = True
            Dim ev As New MenuEvent(uid, True)
            RaiseEvent MenuEvent(ev, bubble)
            If Not bubble Then Return
            Dim after As New MenuEvent(uid, False)
            bubble = True
            RaiseEvent MenuEvent(after, bubble)
        End Sub

        ''' <summary>The before-action event; the context menu then stays open until the next command.</summary>
        Friend Sub RaiseRightClick(ByVal form As Form, ByVal itemUID As String, ByVal colUID As String, ByVal row As Integer)
            Dim bubble As Boolean = True
            Dim info As New ContextMenuInfo(form.UniqueID, itemUID, colUID, row, True)
            RaiseEvent RightClickEvent(info, bubble)
            If Not bubble Then Return
            mContextMenu = New ContextMenuInfo(form.UniqueID, itemUID, colUID, row, False)
        End Sub

        ''' <summary>The open context menu closes: the after-action event of its right click.</summary>
        Friend Sub CloseContextMenu()
            Dim after = mContextMenu
            mContextMenu = Nothing
            If after Is Nothing Then Return
            Dim bubble As Boolean = True
            RaiseEvent RightClickEvent(after, bubble)
        End Sub

        Friend Sub RaiseApp(ByVal type As BoAppEventTypes)
            RaiseEvent AppEvent(type)
        End Sub
#End Region

#Region "Typed commands"
        Private Sub StartCommands(ByVal sender As Object, ByVal e As EventArgs)
            RemoveHandler System.Windows.Forms.Application.Idle, AddressOf StartCommands
            If mStarted Then Return
            mStarted = True
            mUi = New System.Windows.Forms.Control()
            mUi.CreateControl()
            Dim h = mUi.Handle
            Dim reader As New Thread(AddressOf ReadCommands)
            reader.IsBackground = True
            reader.Start()
        End Sub

        Private Sub ReadCommands()
            Console.Out.WriteLine("[client] ready")
            Console.Out.Flush()
            Do
                Dim line As String = ReadLine()
                If line Is Nothing Then Exit Do
                Dim quit As Boolean = False
                mUi.Invoke(New Action(Sub() quit = Not Execute(line)))
                If quit Then Exit Do
            Loop
            mUi.Invoke(New Action(Sub() Shutdown()))
        End Sub

        ''' <summary>The client shutting down (aet_ShutDown).</summary>
        Public Sub Shutdown()
            Console.Out.WriteLine("[client] shutdown")
            Console.Out.Flush()
            RaiseApp(BoAppEventTypes.aet_ShutDown)
        End Sub

        ''' <summary>Carries out one typed command; False for quit.</summary>
        Public Function Execute(ByVal line As String) As Boolean
            Try
                Return Commands.Run(Me, line)
            Catch ex As Exception
                Console.Out.WriteLine("[error] " & ex.Message)
                Return True
            Finally
                Console.Out.Flush()
            End Try
        End Function
#End Region
    End Class

End Namespace
