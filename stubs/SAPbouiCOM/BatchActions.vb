' Stand-in for the SAP Business One client's UI API: reads SAP's batch XML (forms with items, data
' sources, valid values and matrix columns; menus) as LoadBatchActions receives it.
Imports System.Xml

Namespace SAPbouiCOM

    Friend Module BatchActions

        Public Function Load(ByVal app As Application, ByVal xml As String) As String
            Dim doc As New XmlDocument With {.XmlResolver = Nothing}
            doc.LoadXml(xml)
            Dim added As New List(Of String)
            ' Only forms under add actions are read; form update or remove actions are skipped
            ' without error, whereas the real client applies them.
            For Each f As XmlElement In doc.SelectNodes("/Application/forms/action[@type='add']/form")
                added.Add(AddForm(app, f))
            Next
            Dim top = doc.SelectSingleNode("/Application/Menus")
            If top IsNot Nothing Then AddMenus(app, top, Nothing)
            Return "<result>" & String.Join("", added.Select(Function(u) "<form uid=""" & u & """/>")) & "</result>"
        End Function

        Private Function Attr(ByVal e As XmlElement, ByVal name As String, Optional ByVal def As String = "") As String
            Return If(e.HasAttribute(name), e.GetAttribute(name), def)
        End Function

        Private Function Num(ByVal e As XmlElement, ByVal name As String, Optional ByVal def As Integer = 0) As Integer
            Dim n As Integer
            Return If(Integer.TryParse(Attr(e, name), n), n, def)
        End Function

        Private Function AddForm(ByVal app As Application, ByVal f As XmlElement) As String
            Dim uid = Attr(f, "uid")
            Dim form As New Form(app, uid, Attr(f, "FormType", uid))
            form.Title = Attr(f, "title")
            form.Left = Num(f, "left")
            form.Top = Num(f, "top")
            form.Width = Num(f, "width")
            form.Height = Num(f, "height")
            form.Visible = Attr(f, "visible", "1") <> "0"
            For Each d As XmlElement In f.SelectNodes("datasources/dbdatasources/action[@type='add']/datasource")
                form.DataSources.DBDataSources.Add(Attr(d, "tablename"))
            Next
            For Each d As XmlElement In f.SelectNodes("datasources/userdatasources/action[@type='add']/datasource")
                form.DataSources.UserDataSources.Add(Attr(d, "uid"), CType(Num(d, "type", CInt(BoDataType.dt_SHORT_TEXT)), BoDataType), Num(d, "size"))
            Next
            For Each i As XmlElement In f.SelectNodes("items/action[@type='add']/item")
                AddItem(form, i)
            Next
            app.Forms.Insert(form)
            app.RaiseItem(form, BoEventTypes.et_FORM_LOAD)
            Return uid
        End Function

        Private Sub AddItem(ByVal form As Form, ByVal i As XmlElement)
            Dim it = form.Items.Add(Attr(i, "uid"), CType(Num(i, "type", CInt(BoFormItemTypes.it_STATIC)), BoFormItemTypes))
            it.Left = Num(i, "left")
            it.Top = Num(i, "top")
            it.Width = Num(i, "width")
            it.Height = Num(i, "height")
            it.Visible = Attr(i, "visible", "1") <> "0"
            it.Enabled = Attr(i, "enabled", "1") <> "0"
            it.FromPane = Num(i, "from_pane")
            it.ToPane = Num(i, "to_pane")
            it.LinkTo = Attr(i, "linkto")
            it.Description = Attr(i, "description")
            Dim s = TryCast(i.SelectSingleNode("specific"), XmlElement)
            If s Is Nothing Then Return
            Dim caption = Attr(s, "caption")
            Select Case True
                Case TypeOf it.Specific Is Button : CType(it.Specific, Button).Caption = caption
                Case TypeOf it.Specific Is StaticText : CType(it.Specific, StaticText).Caption = caption
                Case TypeOf it.Specific Is Folder : CType(it.Specific, Folder).Caption = caption
                Case TypeOf it.Specific Is PictureBox : CType(it.Specific, PictureBox).Picture = Attr(s, "picture")
                Case TypeOf it.Specific Is CheckBox
                    Dim c = CType(it.Specific, CheckBox)
                    c.Caption = caption
                    c.ValOn = Attr(s, "val_on", "Y")
                    c.ValOff = Attr(s, "val_off", "N")
                Case TypeOf it.Specific Is OptionBtn
                    Dim o = CType(it.Specific, OptionBtn)
                    o.Caption = caption
                    o.ValOn = Attr(s, "val_on")
                    o.ValOff = Attr(s, "val_off")
                    If s.HasAttribute("GroupWith") Then o.GroupWith(Attr(s, "GroupWith"))
                Case TypeOf it.Specific Is ComboBox
                    AddValues(CType(it.Specific, ComboBox).ValidValues, s)
                Case TypeOf it.Specific Is Matrix
                    Dim m = CType(it.Specific, Matrix)
                    For Each c As XmlElement In s.SelectNodes("columns/action[@type='add']/column")
                        Dim col = m.Columns.Add(Attr(c, "uid"), CType(Num(c, "type", CInt(BoFormItemTypes.it_EDIT)), BoFormItemTypes))
                        col.TitleObject.Caption = Attr(c, "title")
                        col.Description = Attr(c, "description")
                        col.Width = Num(c, "width")
                        col.Editable = Attr(c, "editable", "1") <> "0"
                        col.Visible = Attr(c, "visible", "1") <> "0"
                        col.ValOn = Attr(c, "val_on", "Y")
                        col.ValOff = Attr(c, "val_off", "N")
                        AddValues(col.ValidValues, c)
                        Bind(col.DataBind, c)
                    Next
                    Return
            End Select
            Dim v = TryCast(it.Specific, ValueItem)
            If v IsNot Nothing Then Bind(v.DataBind, s)
        End Sub

        Private Sub AddValues(ByVal values As ValidValues, ByVal parent As XmlElement)
            For Each v As XmlElement In parent.SelectNodes("ValidValues/action[@type='add']/ValidValue")
                values.Add(Attr(v, "value"), Attr(v, "description"))
            Next
        End Sub

        Private Sub Bind(ByVal bind As DataBind, ByVal parent As XmlElement)
            Dim b = TryCast(parent.SelectSingleNode("databind"), XmlElement)
            If b IsNot Nothing AndAlso Attr(b, "databound") = "1" Then bind.SetBound(True, Attr(b, "table"), Attr(b, "alias"))
        End Sub

        Private Sub AddMenus(ByVal app As Application, ByVal menus As XmlNode, ByVal father As MenuItem)
            For Each m As XmlElement In menus.SelectNodes("action[@type='add']/Menu")
                Dim fatherUID = Attr(m, "FatherUID")
                Dim parent As Menus = If(father IsNot Nothing, father.SubMenus, app.Menus.Item(fatherUID).SubMenus)
                Dim p As New MenuCreationParams With {
                    .UniqueID = Attr(m, "UniqueID"), .String = Attr(m, "String"),
                    .Type = CType(Num(m, "Type", CInt(BoMenuType.mt_STRING)), BoMenuType),
                    .Enabled = Attr(m, "Enabled", "1") <> "0", .Checked = Attr(m, "Checked", "0") = "1",
                    .Image = Attr(m, "Image"), .Position = Num(m, "Position", -1)}
                Dim item = parent.AddEx(p)
                Dim children = m.SelectSingleNode("Menus")
                If children IsNot Nothing Then AddMenus(app, children, item)
            Next
            For Each m As XmlElement In menus.SelectNodes("action[@type='remove']/Menu")
                app.Menus.RemoveEx(Attr(m, "UniqueID"))
            Next
        End Sub

    End Module

End Namespace
