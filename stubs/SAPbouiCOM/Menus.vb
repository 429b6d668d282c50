' Stand-in for the SAP Business One client's UI API: the client's menus, kept in memory.
Imports System.Xml

Namespace SAPbouiCOM

    Public Class MenuCreationParams
        Public Property Type As BoMenuType = BoMenuType.mt_STRING
        Public Property UniqueID As String = ""
        Public Property [String] As String = ""
        Public Property Image As String = ""
        Public Property Enabled As Boolean = True
        Public Property Checked As Boolean
        Public Property Position As Integer = -1
    End Class

    Public Class MenuItem
        Private ReadOnly mSub As Menus
        Friend Sub New(ByVal app As Application, ByVal uid As String, ByVal caption As String, ByVal type As BoMenuType, ByVal father As MenuItem, ByVal all As Dictionary(Of String, MenuItem))
            Me.UID = uid
            [String] = caption
            Me.Type = type
            Me.Father = father
            mSub = New Menus(app, Me, all)
        End Sub
        Public ReadOnly Property UID As String
        Public Property [String] As String
        Public ReadOnly Property Type As BoMenuType
        Public Property Enabled As Boolean = True
        Public Property Checked As Boolean
        Public Property Image As String = ""
        Friend ReadOnly Property Father As MenuItem
        Public ReadOnly Property SubMenus As Menus
            Get
                Return mSub
            End Get
        End Property
        ''' <summary>Clicks the menu, as the user would.</summary>
        Public Sub Activate()
            mSub.App.RaiseMenu(UID)
        End Sub
    End Class

    ''' <summary>A menu's submenus; the client's Menus reach every menu by UID.</summary>
    Public Class Menus
        Implements IEnumerable
        Private ReadOnly mApp As Application
        Private ReadOnly mOwner As MenuItem
        Private ReadOnly mList As New List(Of MenuItem)
        Private ReadOnly mAll As Dictionary(Of String, MenuItem)

        Friend Sub New(ByVal app As Application, ByVal owner As MenuItem, ByVal all As Dictionary(Of String, MenuItem))
            mApp = app
            mOwner = owner
            mAll = all
        End Sub

        ''' <summary>The client's own menus that add-ons hang theirs from.</summary>
        Friend Shared Function CreateClientMenus(ByVal app As Application) As Menus
            Dim root As New MenuItem(app, "", "", BoMenuType.mt_POPUP, Nothing, New Dictionary(Of String, MenuItem)(StringComparer.Ordinal))
            Dim top = root.SubMenus
            ' This stub creates only the Modules menu and five of its submenus, with fixed Spanish
            ' captions, while the real client has many more built-in menus. Here `Item` throws and
            ' `Exists` returns False for any other client menu UID, even one the real client has.
            Dim modules = top.AddNew("43520", "Módulos", BoMenuType.mt_POPUP, -1)
            For Each m In New String() {"1280=Datos", "43537=Finanzas", "43538=Compras", "43539=Ventas", "43540=Inventario"}
                modules.SubMenus.AddNew(m.Split("="c)(0), m.Split("="c)(1), BoMenuType.mt_POPUP, -1)
            Next
            Return top
        End Function

        Friend ReadOnly Property App As Application
            Get
                Return mApp
            End Get
        End Property

        Private ReadOnly Property All As Dictionary(Of String, MenuItem)
            Get
                Return mAll
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return If(mOwner.UID = "", All.Count, mList.Count)
            End Get
        End Property

        Public Function Item(ByVal Index As Object) As MenuItem
            If TypeOf Index Is String Then
                Dim m As MenuItem = Nothing
                If Not All.TryGetValue(CStr(Index), m) Then Throw New ArgumentException("Menu - Not found [" & CStr(Index) & "]")
                Return m
            End If
            Return mList(CInt(Index))
        End Function

        Public Function Exists(ByVal UniqueID As String) As Boolean
            Return All.ContainsKey(UniqueID)
        End Function

        Friend Function AddNew(ByVal uid As String, ByVal caption As String, ByVal type As BoMenuType, ByVal position As Integer) As MenuItem
            If All.ContainsKey(uid) Then Throw New ArgumentException("Menu - Already exists [" & uid & "]")
            Dim m As New MenuItem(mApp, uid, caption, type, mOwner, mAll)
            If position < 0 OrElse position >= mList.Count Then mList.Add(m) Else mList.Insert(position, m)
            All(uid) = m
            Return m
        End Function

        Public Function Add(ByVal UniqueID As String, ByVal [String] As String, ByVal Type As BoMenuType, ByVal Position As Integer) As MenuItem
            Return AddNew(UniqueID, [String], Type, Position)
        End Function

        Public Function AddEx(ByVal oCreationPackage As MenuCreationParams) As MenuItem
            Dim m = AddNew(oCreationPackage.UniqueID, oCreationPackage.String, oCreationPackage.Type, oCreationPackage.Position)
            m.Enabled = oCreationPackage.Enabled
            m.Checked = oCreationPackage.Checked
            m.Image = oCreationPackage.Image
            Return m
        End Function

        Public Sub RemoveEx(ByVal UniqueID As String)
            Dim m As MenuItem = Nothing
            If Not All.TryGetValue(UniqueID, m) Then Throw New ArgumentException("Menu - Not found [" & UniqueID & "]")
            Forget(m)
            m.Father.SubMenus.mList.Remove(m)
        End Sub

        Public Sub Remove(ByVal oMenuItem As MenuItem)
            RemoveEx(oMenuItem.UID)
        End Sub

        Private Sub Forget(ByVal m As MenuItem)
            All.Remove(m.UID)
            For Each c In m.SubMenus.mList
                Forget(c)
            Next
        End Sub

        ''' <summary>These menus in SAP's batch XML, as LoadBatchActions reads it.</summary>
        Public Function GetAsXML() As String
            Dim doc As New XmlDocument
            Dim app = doc.AppendChild(doc.CreateElement("Application"))
            app.AppendChild(ToXml(doc, mList))
            Return doc.OuterXml
        End Function

        Private Shared Function ToXml(ByVal doc As XmlDocument, ByVal list As List(Of MenuItem)) As XmlElement
            Dim menus = doc.CreateElement("Menus")
            Dim action = doc.CreateElement("action")
            action.SetAttribute("type", "add")
            menus.AppendChild(action)
            For i = 0 To list.Count - 1
                Dim m = list(i)
                Dim e = doc.CreateElement("Menu")
                e.SetAttribute("Checked", If(m.Checked, "1", "0"))
                e.SetAttribute("Enabled", If(m.Enabled, "1", "0"))
                e.SetAttribute("FatherUID", If(m.Father Is Nothing, "", m.Father.UID))
                e.SetAttribute("Position", i.ToString())
                e.SetAttribute("String", m.String)
                e.SetAttribute("Type", CInt(m.Type).ToString())
                e.SetAttribute("UniqueID", m.UID)
                e.SetAttribute("Image", m.Image)
                If m.SubMenus.mList.Count > 0 Then e.AppendChild(ToXml(doc, m.SubMenus.mList))
                action.AppendChild(e)
            Next
            Return menus
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function

        ''' <summary>The menu tree below this one, one line a menu, as "menus" prints it.</summary>
        Friend Function Describe(ByVal indent As String) As String
            Dim sb As New Text.StringBuilder
            For Each m In mList
                sb.AppendLine(indent & m.UID & " """ & m.String & """" & If(m.Type = BoMenuType.mt_POPUP, " >", "") & If(m.Enabled, "", " (disabled)"))
                sb.Append(m.SubMenus.Describe(indent & "  "))
            Next
            Return sb.ToString()
        End Function
    End Class

End Namespace
