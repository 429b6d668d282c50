' Stand-in for the SAP Business One client's UI API: forms, their items and the item specifics.
' Everything keeps its values in memory, so what the add-on sets can be shown and read back.
Imports System.Globalization

Namespace SAPbouiCOM

    Public Class Forms
        Implements IEnumerable
        Private ReadOnly mApp As Application
        Private ReadOnly mList As New List(Of Form)
        Friend Sub New(ByVal app As Application)
            mApp = app
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property
        Public Function Item(ByVal Index As Object) As Form
            If TypeOf Index Is String Then
                Dim f = Find(CStr(Index))
                If f Is Nothing Then Throw New ArgumentException("Form - Invalid Form [" & CStr(Index) & "]")
                Return f
            End If
            Return mList(CInt(Index))
        End Function
        Public ReadOnly Property ActiveForm As Form
            Get
                If mList.Count = 0 Then Throw New InvalidOperationException("Form - No active form")
                Return mList(mList.Count - 1)
            End Get
        End Property
        Public Function GetForm(ByVal Type As Object, ByVal Count As Integer) As Form
            Dim n As Integer = 0
            For Each f In mList
                If f.TypeEx = CStr(Type) Then
                    n += 1
                    If n = Count Then Return f
                End If
            Next
            Throw New ArgumentException("Form - Invalid Form type [" & CStr(Type) & "]")
        End Function
        Public Function Add(ByVal UniqueID As String, Optional ByVal FormType As Object = Nothing, Optional ByVal Count As Integer = 0) As Form
            Dim f As New Form(mApp, UniqueID, If(FormType Is Nothing, UniqueID, CStr(FormType)))
            Insert(f)
            Return f
        End Function
        Friend Function Find(ByVal uid As String) As Form
            Return mList.Find(Function(x) String.Equals(x.UniqueID, uid, StringComparison.OrdinalIgnoreCase))
        End Function
        Friend Sub Insert(ByVal f As Form)
            If Find(f.UniqueID) IsNot Nothing Then Throw New ArgumentException("Form - Already exists [" & f.UniqueID & "]")
            mList.Add(f)
        End Sub
        Friend Sub Remove(ByVal f As Form)
            mList.Remove(f)
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Form
        Private ReadOnly mApp As Application
        Private ReadOnly mItems As Items
        Private ReadOnly mDataSources As New DataSources
        Private ReadOnly mCfls As New ChooseFromListCollection
        Private mClosing As Boolean
        Private mFrozen As Integer

        Friend Sub New(ByVal app As Application, ByVal uid As String, ByVal type As String)
            mApp = app
            UniqueID = uid
            TypeEx = type
            mItems = New Items(Me)
        End Sub

        Friend ReadOnly Property App As Application
            Get
                Return mApp
            End Get
        End Property
        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property TypeEx As String
        Public ReadOnly Property Type As Integer
            Get
                Dim n As Integer
                Integer.TryParse(TypeEx, n)
                Return n
            End Get
        End Property
        Public Property Title As String = ""
        Public Property Visible As Boolean = True
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property ClientWidth As Integer
        Public Property ClientHeight As Integer
        Public Property PaneLevel As Integer = 1
        Public Property Mode As BoFormMode = BoFormMode.fm_OK_MODE
        Public Property State As BoFormStateEnum = BoFormStateEnum.fs_Restore
        Public Property DefButton As String = ""
        Public Property AutoManaged As Boolean
        Public Property SupportedModes As Integer = -1
        Public ReadOnly Property Selected As Boolean
            Get
                Return mApp.Forms.Count > 0 AndAlso mApp.Forms.ActiveForm Is Me
            End Get
        End Property
        Public ReadOnly Property Items As Items
            Get
                Return mItems
            End Get
        End Property
        Public ReadOnly Property DataSources As DataSources
            Get
                Return mDataSources
            End Get
        End Property
        Public ReadOnly Property ChooseFromLists As ChooseFromListCollection
            Get
                Return mCfls
            End Get
        End Property
        ''' <summary>
        ''' Freeze only keeps a nesting count that nothing in this stub reads, so drawing and events
        ''' carry on as usual, unlike the client, which stops redrawing the form while it is frozen.
        ''' </summary>
        Public Sub Freeze(ByVal newVal As Boolean)
            mFrozen += If(newVal, 1, -1)
        End Sub
        ''' <summary>
        ''' Refresh does nothing here, unlike the client, which redraws the form.
        ''' </summary>
        Public Sub Refresh()
        End Sub
        ''' <summary>
        ''' Update does nothing here, unlike the client, which applies the changes made to the form
        ''' and redraws it.
        ''' </summary>
        Public Sub Update()
        End Sub
        Public Sub [Select]()
            mApp.Forms.Remove(Me)
            mApp.Forms.Insert(Me)
        End Sub
        Public Sub Resize(ByVal lWidth As Integer, ByVal lHeight As Integer)
            Width += lWidth
            Height += lHeight
        End Sub
        ''' <summary>
        ''' The menu flag is ignored here, so no menu is enabled or disabled, unlike the client.
        ''' </summary>
        Public Sub EnableMenu(ByVal MenuUID As String, ByVal EnableFlag As Boolean)
        End Sub

        ''' <summary>Closes the form, raising et_FORM_CLOSE before and after as the client does.</summary>
        Public Sub Close()
            If mClosing OrElse mApp.Forms.Find(UniqueID) IsNot Me Then Return
            mClosing = True
            Try
                Dim closed As Boolean = mApp.RaiseItem(Me, BoEventTypes.et_FORM_CLOSE, action:=Sub() mApp.Forms.Remove(Me))
                If closed Then Console.Out.WriteLine("[form] closed " & UniqueID)
            Finally
                mClosing = False
            End Try
        End Sub

        ''' <summary>The form with its items and values, as "show FORM" prints it.</summary>
        Friend Function Describe() As String
            Dim sb As New Text.StringBuilder
            sb.AppendLine("form " & UniqueID & " """ & Title & """" & If(Visible, "", " (hidden)"))
            For Each it As Item In mItems
                sb.AppendLine("  " & it.Describe())
            Next
            Return sb.ToString().TrimEnd()
        End Function
    End Class

    Public Class Items
        Implements IEnumerable
        Private ReadOnly mForm As Form
        Private ReadOnly mList As New List(Of Item)
        Friend Sub New(ByVal form As Form)
            mForm = form
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property
        Public Function Item(ByVal Index As Object) As Item
            If TypeOf Index Is String Then
                Dim it = Find(CStr(Index))
                If it Is Nothing Then Throw New ArgumentException("Item - Invalid item [" & CStr(Index) & "] on form " & mForm.UniqueID)
                Return it
            End If
            Return mList(CInt(Index))
        End Function
        Public Function Add(ByVal UniqueID As String, ByVal Type As BoFormItemTypes) As Item
            If Find(UniqueID) IsNot Nothing Then Throw New ArgumentException("Item - Already exists [" & UniqueID & "]")
            Dim it As New Item(mForm, UniqueID, Type)
            mList.Add(it)
            Return it
        End Function
        Friend Function Find(ByVal uid As String) As Item
            Return mList.Find(Function(x) x.UniqueID = uid)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function
    End Class

    Public Class Item
        Private ReadOnly mForm As Form
        Private ReadOnly mSpecific As Object

        Friend Sub New(ByVal form As Form, ByVal uid As String, ByVal type As BoFormItemTypes)
            mForm = form
            UniqueID = uid
            Me.Type = type
            Select Case type
                Case BoFormItemTypes.it_EDIT, BoFormItemTypes.it_EXTEDIT : mSpecific = New EditText(Me)
                Case BoFormItemTypes.it_STATIC : mSpecific = New StaticText(Me)
                Case BoFormItemTypes.it_BUTTON : mSpecific = New Button(Me)
                Case BoFormItemTypes.it_COMBO_BOX : mSpecific = New ComboBox(Me)
                Case BoFormItemTypes.it_BUTTON_COMBO : mSpecific = New ButtonCombo(Me)
                Case BoFormItemTypes.it_CHECK_BOX : mSpecific = New CheckBox(Me)
                Case BoFormItemTypes.it_OPTION_BUTTON : mSpecific = New OptionBtn(Me)
                Case BoFormItemTypes.it_MATRIX : mSpecific = New Matrix(Me)
                Case BoFormItemTypes.it_GRID : mSpecific = New Grid(Me)
                Case BoFormItemTypes.it_PICTURE : mSpecific = New PictureBox(Me)
                Case BoFormItemTypes.it_FOLDER : mSpecific = New Folder(Me)
                Case BoFormItemTypes.it_LINKED_BUTTON : mSpecific = New LinkedButton(Me)
                Case Else : mSpecific = New StaticText(Me)
            End Select
        End Sub

        Friend ReadOnly Property Form As Form
            Get
                Return mForm
            End Get
        End Property
        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property Type As BoFormItemTypes
        Public ReadOnly Property Specific As Object
            Get
                Return mSpecific
            End Get
        End Property
        Public Property Visible As Boolean = True
        Public Property Enabled As Boolean = True
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property FromPane As Integer
        Public Property ToPane As Integer
        Public Property LinkTo As String = ""
        Public Property Description As String = ""
        Public Property AffectsFormMode As Boolean = True
        Public Property DisplayDesc As Boolean
        Public Property TextStyle As Integer
        Public Property FontSize As Integer
        Public Property ForeColor As Integer
        Public Property BackColor As Integer
        Public Property RightJustified As Boolean
        Public Property AutoManaged As Boolean

        ''' <summary>Presses the item, as a click of the user would.</summary>
        Public Sub Click(Optional ByVal ClickType As BoCellClickType = BoCellClickType.ct_Regular)
            ' ClickType is ignored here, so a double click or a collapse click presses the item
            ' just like a regular click.
            Commands.Press(mForm, Me)
        End Sub

        ''' <summary>
        ''' The attribute and levels are ignored here, so an auto-managed item does not change its
        ''' state with the form mode, unlike in the client.
        ''' </summary>
        Public Sub SetAutoManagedAttribute(ByVal Attribute As Integer, ByVal AfLevel As Integer, ByVal EditLevel As Integer)
        End Sub

        Friend Function Describe() As String
            Dim d = TryCast(mSpecific, IDescribed)
            Dim text = If(d Is Nothing, "", d.Describe())
            Return UniqueID & " [" & Type.ToString().Substring(3).ToLowerInvariant() & "]" & If(text = "", "", " " & text) & If(Visible, "", " (hidden)") & If(Enabled, "", " (disabled)")
        End Function
    End Class

    Friend Interface IDescribed
        Function Describe() As String
    End Interface

    ''' <summary>Where an item or matrix cell keeps its value: its own, or the data source it is bound to.</summary>
    Public Class DataBind
        Private mOwn As String = ""
        Private mForm As Form
        Friend Sub New(ByVal form As Form)
            mForm = form
        End Sub
        Public Property DataBound As Boolean
        Public Property TableName As String = ""
        Public Property [Alias] As String = ""
        Public Sub SetBound(ByVal Bound As Boolean, Optional ByVal TableName As String = "", Optional ByVal [Alias] As String = "")
            DataBound = Bound
            Me.TableName = If(TableName, "")
            Me.Alias = If([Alias], "")
        End Sub
        Public Sub UnBind()
            DataBound = False
        End Sub
        Friend ReadOnly Property DataType As BoDataType
            Get
                If DataBound AndAlso TableName = "" Then
                    Dim u = mForm.DataSources.UserDataSources.Find(Me.Alias)
                    If u IsNot Nothing Then Return u.DataType
                End If
                Return BoDataType.dt_LONG_TEXT
            End Get
        End Property
        Friend Property Value(Optional ByVal row As Integer = -1) As String
            Get
                If DataBound Then
                    If TableName = "" Then
                        Dim u = mForm.DataSources.UserDataSources.Find(Me.Alias)
                        If u IsNot Nothing Then Return u.ValueEx
                    Else
                        Dim d = mForm.DataSources.DBDataSources.Find(TableName)
                        If d IsNot Nothing Then Return d.GetValue(Me.Alias, If(row < 0, d.Offset, row))
                    End If
                End If
                Return mOwn
            End Get
            Set(ByVal v As String)
                If DataBound Then
                    If TableName = "" Then
                        Dim u = mForm.DataSources.UserDataSources.Find(Me.Alias)
                        If u IsNot Nothing Then
                            u.ValueEx = v
                            Return
                        End If
                    Else
                        Dim d = mForm.DataSources.DBDataSources.Find(TableName)
                        If d IsNot Nothing AndAlso d.Size > 0 Then
                            d.SetValue(Me.Alias, If(row < 0, d.Offset, row), v)
                            Return
                        End If
                    End If
                End If
                mOwn = If(v, "")
            End Set
        End Property
    End Class

    ''' <summary>Base of the specifics that hold a value.</summary>
    Public MustInherit Class ValueItem
        Implements IDescribed
        Protected ReadOnly mItem As Item
        Private ReadOnly mBind As DataBind
        Protected Sub New(ByVal item As Item)
            mItem = item
            mBind = New DataBind(If(item Is Nothing, Nothing, item.Form))
        End Sub
        Public ReadOnly Property Item As Item
            Get
                Return mItem
            End Get
        End Property
        Public ReadOnly Property DataBind As DataBind
            Get
                Return mBind
            End Get
        End Property
        Friend Overridable Property Raw As String
            Get
                Return mBind.Value
            End Get
            Set(ByVal v As String)
                mBind.Value = v
            End Set
        End Property
        Public Overridable Function Describe() As String Implements IDescribed.Describe
            Return "= """ & Raw & """"
        End Function
    End Class

    Public Interface IEditText
        Property Value As String
        Property [String] As String
    End Interface

    Public Class EditText
        Inherits ValueItem
        Implements IEditText
        Friend Sub New(ByVal item As Item)
            MyBase.New(item)
        End Sub
        Public Property Value As String Implements IEditText.Value
            Get
                Return Raw
            End Get
            Set(ByVal v As String)
                Raw = Cells.ToStored(DataBind.DataType, v)
            End Set
        End Property
        ''' <summary>The text as the user sees it: dates in the user's date format.</summary>
        Public Property [String] As String Implements IEditText.String
            Get
                Return Cells.ToShown(DataBind.DataType, Raw)
            End Get
            Set(ByVal v As String)
                Raw = Cells.ToStored(DataBind.DataType, v)
            End Set
        End Property
        Public Property ChooseFromListUID As String = ""
        Public Property ChooseFromListAlias As String = ""
        Public Property IsPassword As Boolean
        Public Property TabOrder As Integer
        Public Property SuppressZeros As Boolean
        Public Property ScrollBars As Integer
        ''' <summary>
        ''' Active does nothing here, unlike the client, which moves the focus to the edit text.
        ''' </summary>
        Public Sub Active()
        End Sub
    End Class

    Public Interface IStaticText
        Property Caption As String
        ReadOnly Property Item As Item
    End Interface

    Public Class StaticText
        Implements IStaticText, IDescribed
        Private ReadOnly mItem As Item
        Friend Sub New(ByVal item As Item)
            mItem = item
        End Sub
        Public ReadOnly Property Item As Item Implements IStaticText.Item
            Get
                Return mItem
            End Get
        End Property
        Public Property Caption As String = "" Implements IStaticText.Caption
        Public Function Describe() As String Implements IDescribed.Describe
            Return If(Caption = "", "", """" & Caption & """")
        End Function
    End Class

    Public Class Button
        Implements IDescribed
        Private ReadOnly mItem As Item
        Friend Sub New(ByVal item As Item)
            mItem = item
        End Sub
        Public ReadOnly Property Item As Item
            Get
                Return mItem
            End Get
        End Property
        Public Property Caption As String = ""
        Public Property Image As String = ""
        Public Property Type As Integer
        Public Property ChooseFromListUID As String = ""
        Public Function Describe() As String Implements IDescribed.Describe
            Return If(Caption = "", "", """" & Caption & """")
        End Function
    End Class

    Public Class PictureBox
        Implements IDescribed
        Private ReadOnly mItem As Item
        Friend Sub New(ByVal item As Item)
            mItem = item
        End Sub
        Public Property Picture As String = ""
        Public Function Describe() As String Implements IDescribed.Describe
            Return ""
        End Function
    End Class

    Public Class Folder
        Implements IDescribed
        Private ReadOnly mItem As Item
        Friend Sub New(ByVal item As Item)
            mItem = item
        End Sub
        Public Property Caption As String = ""
        Public Property Pane As Integer
        Public Property ValOn As String = ""
        Public Property ValOff As String = ""
        Public ReadOnly Property DataBind As New DataBind(Nothing)
        ''' <summary>
        ''' GroupWith does nothing here, so selecting one folder does not clear the others of its
        ''' group, unlike in the client.
        ''' </summary>
        Public Sub GroupWith(ByVal FolderUID As String)
        End Sub
        Public Sub [Select]()
            mItem.Form.PaneLevel = Pane
        End Sub
        Public Function Describe() As String Implements IDescribed.Describe
            Return If(Caption = "", "", """" & Caption & """")
        End Function
    End Class

    Public Class LinkedButton
        Implements IDescribed
        Friend Sub New(ByVal item As Item)
        End Sub
        Public Property LinkedObject As BoLinkedObject
        Public Property LinkedObjectType As String = ""
        Public Function Describe() As String Implements IDescribed.Describe
            Return ""
        End Function
    End Class

    Public Class CheckBox
        Inherits ValueItem
        Friend Sub New(ByVal item As Item)
            MyBase.New(item)
        End Sub
        Public Property Caption As String = ""
        Public Property ValOn As String = "Y"
        Public Property ValOff As String = "N"
        Public Property Checked As Boolean
            Get
                Return Raw = ValOn AndAlso ValOn <> ""
            End Get
            Set(ByVal v As Boolean)
                Raw = If(v, ValOn, ValOff)
            End Set
        End Property
        Public Overrides Function Describe() As String
            Return If(Caption = "", "", """" & Caption & """ ") & If(Checked, "[x]", "[ ]")
        End Function
    End Class

    Public Class OptionBtn
        Inherits ValueItem
        Friend Sub New(ByVal item As Item)
            MyBase.New(item)
        End Sub
        Friend Property GroupLeader As String = ""
        Public Property Caption As String = ""
        Public Property ValOn As String = ""
        Public Property ValOff As String = ""
        ''' <summary>Option buttons of one group share their data source; each is on when it holds its own ValOn.</summary>
        Public Property Selected As Boolean
            Get
                If DataBind.DataBound Then Return Raw = ValOn
                Return Raw = "1"
            End Get
            Set(ByVal v As Boolean)
                If DataBind.DataBound Then
                    If v Then Raw = ValOn
                Else
                    If v Then
                        For Each o In Group()
                            o.Raw = "0"
                        Next
                    End If
                    Raw = If(v, "1", "0")
                End If
            End Set
        End Property
        Public Sub GroupWith(ByVal OptionUID As String)
            GroupLeader = OptionUID
        End Sub
        Friend Function Group() As List(Of OptionBtn)
            Dim result As New List(Of OptionBtn)
            Dim mine = Leader(Me)
            For Each it As Item In mItem.Form.Items
                Dim o = TryCast(it.Specific, OptionBtn)
                If o IsNot Nothing AndAlso Leader(o) = mine Then result.Add(o)
            Next
            Return result
        End Function
        Private Function Leader(ByVal o As OptionBtn) As String
            Dim uid = o.Item.UniqueID
            Dim seen As New HashSet(Of String)
            Do
                Dim it = mItem.Form.Items.Find(uid)
                Dim ob = If(it Is Nothing, Nothing, TryCast(it.Specific, OptionBtn))
                If ob Is Nothing OrElse ob.GroupLeader = "" OrElse Not seen.Add(uid) Then Return uid
                uid = ob.GroupLeader
            Loop
        End Function
        Public Overrides Function Describe() As String
            Return If(Caption = "", "", """" & Caption & """ ") & If(Selected, "(o)", "( )")
        End Function
    End Class

    Public Class ValidValue
        Friend Sub New(ByVal value As String, ByVal description As String)
            Me.Value = value
            Me.Description = description
        End Sub
        Public ReadOnly Property Value As String
        Public ReadOnly Property Description As String
    End Class

    Public Class ValidValues
        Implements IEnumerable
        Private ReadOnly mList As New List(Of ValidValue)
        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property
        Public Function Item(ByVal Index As Object) As ValidValue
            If TypeOf Index Is String Then
                Dim v = Find(CStr(Index))
                If v Is Nothing Then Throw New ArgumentException("ValidValues - Invalid value [" & CStr(Index) & "]")
                Return v
            End If
            Return mList(CInt(Index))
        End Function
        Public Function Add(ByVal Value As String, ByVal Description As String) As ValidValue
            If Find(Value) IsNot Nothing Then Throw New ArgumentException("ValidValues - Value already exists [" & Value & "]")
            Dim v As New ValidValue(Value, Description)
            mList.Add(v)
            Return v
        End Function
        Public Sub Remove(ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
            Dim v = Locate(Index, SearchKey)
            If v IsNot Nothing Then mList.Remove(v)
        End Sub
        Friend Function Find(ByVal value As String) As ValidValue
            Return mList.Find(Function(x) x.Value = value)
        End Function
        Friend Function Locate(ByVal index As Object, ByVal key As BoSearchKey) As ValidValue
            Select Case key
                Case BoSearchKey.psk_Index
                    Dim i As Integer = CInt(index)
                    Return If(i >= 0 AndAlso i < mList.Count, mList(i), Nothing)
                Case BoSearchKey.psk_ByDescription
                    Return mList.Find(Function(x) x.Description = CStr(index))
                Case Else
                    Return Find(CStr(index))
            End Select
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function
        Friend Function Describe() As String
            Return String.Join(", ", mList.Select(Function(v) v.Value & If(v.Description <> "" AndAlso v.Description <> v.Value, "=" & v.Description, "")))
        End Function
    End Class

    Public Class ComboBox
        Inherits ValueItem
        Friend Sub New(ByVal item As Item)
            MyBase.New(item)
        End Sub
        Public ReadOnly Property ValidValues As New ValidValues
        Public Property TabOrder As Integer
        Public Property ExpandType As Integer
        Public Property Active As Boolean
        Public ReadOnly Property Value As String
            Get
                Return Raw
            End Get
        End Property
        Public ReadOnly Property Selected As ValidValue
            Get
                Return ValidValues.Find(Raw)
            End Get
        End Property
        Public Sub [Select](ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
            Dim v = ValidValues.Locate(Index, SearchKey)
            If v Is Nothing Then Throw New ArgumentException("ComboBox - Value not found [" & CStr(Index) & "] in " & mItem.UniqueID)
            Raw = v.Value
        End Sub
        Public Overrides Function Describe() As String
            Return "= """ & Raw & """ {" & ValidValues.Describe() & "}"
        End Function
    End Class

    Public Class ButtonCombo
        Inherits ComboBox
        Friend Sub New(ByVal item As Item)
            MyBase.New(item)
        End Sub
        Public Property Caption As String = ""
    End Class

    ''' <summary>How a cell's text is stored and shown: dates as yyyyMMdd, shown in the user's date format.</summary>
    Friend Module Cells
        Public Function ToStored(ByVal type As BoDataType, ByVal text As String) As String
            If text Is Nothing Then Return ""
            If type = BoDataType.dt_DATE AndAlso text <> "" Then
                Dim d As Date
                If Date.TryParseExact(text, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) OrElse Date.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then
                    Return d.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
                End If
            End If
            Return text
        End Function
        Public Function ToShown(ByVal type As BoDataType, ByVal stored As String) As String
            Dim d As Date
            ' Dates are always shown as dd/MM/yyyy here, whatever the user's date format is. The
            ' client shows them in the format set for the user. For example, a stored 20240315 is
            ' shown as 15/03/2024.
            If type = BoDataType.dt_DATE AndAlso Date.TryParseExact(stored, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                Return d.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
            End If
            Return If(stored, "")
        End Function
    End Module

End Namespace
