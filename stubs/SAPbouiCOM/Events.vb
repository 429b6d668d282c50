' Stand-in for the SAP Business One client's UI API: the event objects it hands the add-on, and the
' event filters the add-on sets.
Namespace SAPbouiCOM

    Public Class ItemEvent
        Implements IChooseFromListEvent
        Private ReadOnly mForm As Form
        Friend Sub New(ByVal form As Form, ByVal type As BoEventTypes, ByVal before As Boolean, ByVal itemUID As String, ByVal colUID As String, ByVal row As Integer, ByVal itemChanged As Boolean)
            mForm = form
            EventType = type
            BeforeAction = before
            Me.ItemUID = itemUID
            Me.ColUID = colUID
            Me.Row = row
            Me.ItemChanged = itemChanged
        End Sub
        Public ReadOnly Property EventType As BoEventTypes
        Public ReadOnly Property BeforeAction As Boolean
        Public ReadOnly Property Before_Action As Boolean
            Get
                Return BeforeAction
            End Get
        End Property
        Public ReadOnly Property ItemUID As String
        Public ReadOnly Property ColUID As String
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property ItemChanged As Boolean
        ''' <summary>
        ''' InnerEvent and CharPressed are never set, so they always read False and 0. The client
        ''' gives the pressed key's code in CharPressed on key events.
        ''' </summary>
        Public ReadOnly Property InnerEvent As Boolean
        Public ReadOnly Property CharPressed As Integer
        Public ReadOnly Property FormUID As String
            Get
                Return mForm.UniqueID
            End Get
        End Property
        Public ReadOnly Property FormType As Integer
            Get
                Dim n As Integer
                Integer.TryParse(mForm.TypeEx, n)
                Return n
            End Get
        End Property
        Public ReadOnly Property FormTypeEx As String
            Get
                Return mForm.TypeEx
            End Get
        End Property
        Public ReadOnly Property FormMode As Integer
            Get
                Return mForm.Mode
            End Get
        End Property
        ''' <summary>
        ''' Neither property is ever set: ChooseFromListUID stays empty and SelectedObjects stays
        ''' Nothing. The client passes the list's UID and the chosen rows on choose-from-list
        ''' events.
        ''' </summary>
        Public ReadOnly Property ChooseFromListUID As String = "" Implements IChooseFromListEvent.ChooseFromListUID
        Public ReadOnly Property SelectedObjects As DataTable Implements IChooseFromListEvent.SelectedObjects
        Public ReadOnly Property ActionSuccess As Boolean
            Get
                ' This stub always returns True. The client reports whether the action succeeded.
                Return True
            End Get
        End Property
    End Class

    Public Interface IChooseFromListEvent
        ReadOnly Property ChooseFromListUID As String
        ReadOnly Property SelectedObjects As DataTable
    End Interface

    Public Class MenuEvent
        Friend Sub New(ByVal uid As String, ByVal before As Boolean)
            MenuUID = uid
            BeforeAction = before
        End Sub
        Public ReadOnly Property MenuUID As String
        Public ReadOnly Property BeforeAction As Boolean
        Public ReadOnly Property InnerEvent As Boolean
    End Class

    Public Class ContextMenuInfo
        Friend Sub New(ByVal formUID As String, ByVal itemUID As String, ByVal colUID As String, ByVal row As Integer, ByVal before As Boolean)
            Me.FormUID = formUID
            Me.ItemUID = itemUID
            Me.ColUID = colUID
            Me.Row = row
            BeforeAction = before
        End Sub
        Public ReadOnly Property FormUID As String
        Public ReadOnly Property ItemUID As String
        Public ReadOnly Property ColUID As String
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property BeforeAction As Boolean
        Public ReadOnly Property EventType As BoEventTypes
            Get
                Return BoEventTypes.et_RIGHT_CLICK
            End Get
        End Property
    End Class

    Public Class BusinessObjectInfo
        Public Property FormUID As String = ""
        Public Property FormTypeEx As String = ""
        Public Property BeforeAction As Boolean
        Public Property EventType As BoEventTypes
        Public Property ObjectKey As String = ""
        Public Property Type As String = ""
    End Class

    Public Class PrintEventInfo
        Public Property FormUID As String = ""
        Public Property BeforeAction As Boolean
        Public Property EventType As BoEventTypes
    End Class

    Public Class ReportDataInfo
        Public Property FormUID As String = ""
        Public Property BeforeAction As Boolean
        Public Property EventType As BoEventTypes
    End Class

    Public Class EventFilter
        Private ReadOnly mForms As New List(Of String)
        Friend Sub New(ByVal type As BoEventTypes)
            EventType = type
        End Sub
        Public ReadOnly Property EventType As BoEventTypes
        Public Sub AddEx(ByVal FormType As String)
            mForms.Add(FormType)
        End Sub
        Friend Function Allows(ByVal formType As String) As Boolean
            Return mForms.Count = 0 OrElse mForms.Contains(formType)
        End Function
    End Class

    ''' <summary>The event types, and for each the form types, the client delivers to the add-on.</summary>
    Public Class EventFilters
        Private ReadOnly mFilters As New List(Of EventFilter)
        Public Function Add(ByVal EventType As BoEventTypes) As EventFilter
            Dim f As New EventFilter(EventType)
            mFilters.Add(f)
            Return f
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return mFilters.Count
            End Get
        End Property
        Public Function Item(ByVal Index As Integer) As EventFilter
            Return mFilters(Index)
        End Function
        Friend Function Allows(ByVal type As BoEventTypes, ByVal formType As String) As Boolean
            For Each f In mFilters
                If f.EventType = BoEventTypes.et_ALL_EVENTS OrElse f.EventType = type Then
                    If f.Allows(formType) Then Return True
                End If
            Next
            Return False
        End Function
    End Class

End Namespace
