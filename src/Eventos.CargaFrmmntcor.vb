' Builds and opens the short-movements form by loading its layout from frmmntcor.srf in the
' startup folder. It then adds user data sources for the form's fields and binds the existing edit
' and combo boxes to them. It also creates three tab folders whose panes hold the cost,
' foreign-purchase and domestic-purchase fields. Static labels are created in code, while the
' input fields, link buttons and search buttons come from the .srf and are only moved, sized and
' assigned to a pane. The shared gral_pricesys setting decides whether the warehouse field can be
' used, and the form is shown only at the end, on pane 1.
Imports System.Data
Imports System.Data.OleDb
Imports System.Xml

Partial Public Class Eventos


#Region "Carga formulario de Movimientos Cortos"
    ''' <summary>
    ''' Runs as one pass: load the XML form, add the data sources, bind and lay out the items, apply
    ''' the warehouse setting, then show the form. Any exception inside the main Try shows a message
    ''' box, closes the form if it was already obtained, and returns. A failure of LoadBatchActions
    ''' alone returns with no message.
    ''' </summary>
    Private Sub Carga_frmmntcor(ByVal tipo As String)

        Dim DocumentoXML As New Xml.XmlDocument
        Dim ArchivoXML As String
        Dim FRMXML As String
        Dim Forma As SAPbouiCOM.Form

        Try
            ' The .srf file must sit next to the executable; if it is missing, Load throws and the
            ' outer Catch reports the error before any form exists.
            ArchivoXML = Application.StartupPath & "\frmmntcor.srf"
            DocumentoXML.Load(ArchivoXML)
            Try
                ' LoadBatchActions builds the form from the raw XML. If this fails, the method
                ' returns at once, with no message and no form to close.
                App.LoadBatchActions(DocumentoXML.InnerXml)
            Catch ex As Exception
                Exit Sub
            End Try
            ' Looks the form up by the UID that the .srf has just created, so this string must
            ' match the form uid inside the file. If the lookup throws, Forma is still Nothing and
            ' the outer Catch skips Close.
            Forma = App.Forms.Item("frmmntcor")

            ' Every user data source must exist before an item can be bound to it with SetBound
            ' below. Each name is added once per form, so a second Add of the same name throws
            ' into the outer Catch. The BoDataType chosen here decides how SAP formats and
            ' validates each bound field.
            With Forma.DataSources.UserDataSources
                .Add("txtano", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 4)
                .Add("txtitem", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 20)
                .Add("txtbodega", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 8)
                .Add("txtsdounid", SAPbouiCOM.BoDataType.dt_QUANTITY, 254)
                .Add("txtorigen", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 20)
                .Add("txtestado", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
                .Add("txtcstouni", SAPbouiCOM.BoDataType.dt_PRICE, 254)
                .Add("txttotcsto", SAPbouiCOM.BoDataType.dt_SUM, 254)
                .Add("txtdisctb", SAPbouiCOM.BoDataType.dt_SUM, 254)
                .Add("txtcstunco", SAPbouiCOM.BoDataType.dt_PRICE, 254)
                ' This source is spelled with a capital T; the SetBound call for item txttotcstc
                ' uses this exact spelling, not the lowercase item UID.
                .Add("txtTotcstc", SAPbouiCOM.BoDataType.dt_SUM, 254)
                .Add("txtdescitm", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("txtdescbod", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("lblremisi", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("txtremisi", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 254)
                .Add("lblqtyrem", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("txtqtyrem", SAPbouiCOM.BoDataType.dt_QUANTITY, 254)
                .Add("lblcosrem", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("txtcosrem", SAPbouiCOM.BoDataType.dt_PRICE, 254)
                .Add("lbltotrem", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("txttotrem", SAPbouiCOM.BoDataType.dt_SUM, 254)
                .Add("lblprcimp", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("txtprcimp", SAPbouiCOM.BoDataType.dt_PERCENT, 254)
                .Add("lblmonimp", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("txtmonimp", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
                .Add("lblfeccom", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("txtfeccom", SAPbouiCOM.BoDataType.dt_DATE, 254)
                .Add("lblsituac", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("txtsituac", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 20)
                .Add("txtdocentN", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 254)
                .Add("txtdocentI", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 254)
                .Add("lblremnac", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("txtremnac", SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, 254)
                .Add("lblqtynac", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("txtqtynac", SAPbouiCOM.BoDataType.dt_QUANTITY, 254)
                .Add("lblcosnac", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("txtcosnac", SAPbouiCOM.BoDataType.dt_PRICE, 254)
                .Add("lbltotnac", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("txttotnac", SAPbouiCOM.BoDataType.dt_SUM, 254)
                .Add("lblprcnac", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("txtprcnac", SAPbouiCOM.BoDataType.dt_PERCENT, 254)
                .Add("lblmonnac", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("txtmonnac", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
                .Add("lblfecnac", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("txtfecnac", SAPbouiCOM.BoDataType.dt_DATE, 254)
                .Add("lblsitnac", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
                .Add("txtsitnac", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 20)
            End With

            ' Specific returns the typed control behind each generic Item. The assignment succeeds
            ' only if the item in the .srf really is the type declared here (EditText or
            ' ComboBox).
            Dim txtano As SAPbouiCOM.EditText
            txtano = Forma.Items.Item("txtano").Specific
            Dim txtitem As SAPbouiCOM.EditText
            txtitem = Forma.Items.Item("txtitem").Specific
            Dim txtbodega As SAPbouiCOM.EditText
            txtbodega = Forma.Items.Item("txtbodega").Specific
            Dim txtsdounid As SAPbouiCOM.EditText
            txtsdounid = Forma.Items.Item("txtsdounid").Specific
            Dim txtorigen As SAPbouiCOM.ComboBox
            txtorigen = Forma.Items.Item("txtorigen").Specific
            ' txtorigen_eti wraps the same item as txtorigen, so both variables act on one combo
            ' box.
            Dim txtorigen_eti As SAPbouiCOM.ComboBox
            txtorigen_eti = Forma.Items.Item("txtorigen").Specific
            Dim txtestado As SAPbouiCOM.EditText
            txtestado = Forma.Items.Item("txtestado").Specific
            Dim txtdescitm As SAPbouiCOM.EditText
            txtdescitm = Forma.Items.Item("txtdescitm").Specific
            Dim txtdescbod As SAPbouiCOM.EditText
            txtdescbod = Forma.Items.Item("txtdescbod").Specific

            ' SetBound(True, "", name) with an empty table name ties the item to the user data
            ' source of that name, not to a database table.
            txtdescitm.DataBind.SetBound(True, "", "txtdescitm")
            txtdescbod.DataBind.SetBound(True, "", "txtdescbod")

            txtano.DataBind.SetBound(True, "", "txtano")
            ' The year field defaults to the previous calendar year: Today.Year minus 1, written
            ' as a string into the bound data source.
            txtano.String = Today.Year - 1
            txtitem.DataBind.SetBound(True, "", "txtitem")
            txtbodega.DataBind.SetBound(True, "", "txtbodega")
            txtsdounid.DataBind.SetBound(True, "", "txtsdounid")
            txtorigen.DataBind.SetBound(True, "", "txtorigen")
            txtestado.DataBind.SetBound(True, "", "txtestado")

            ' The combo is filled only after it is bound. Select by value then writes "N" into the
            ' txtorigen data source, so origin starts as Nacional. Adding the same value twice
            ' would throw.
            txtorigen_eti.ValidValues.Add("N", "N: Nacional")
            txtorigen_eti.ValidValues.Add("I", "I: Importado")
            txtorigen_eti.ValidValues.Add("L", "L: Mano de Obra")
            txtorigen_eti.ValidValues.Add("P", "P: Producido")
            txtorigen_eti.Select("N", SAPbouiCOM.BoSearchKey.psk_ByValue)

            ' Reads the estado field right after binding: the field is locked only when it already
            ' holds "P" and is editable for any other value, including an empty one.
            Dim cstato As String
            cstato = txtestado.String
            If cstato = "P" Then
                Forma.Items.Item("txtestado").Enabled = False
            Else
                Forma.Items.Item("txtestado").Enabled = True
            End If

            ' FolderDS1 is added in its own Try, so a failure here shows a message but does not
            ' stop the form from loading.
            Try
                Forma.DataSources.UserDataSources.Add("FolderDS1", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 1)
            Catch ex As Exception
                App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message, 1, "Ok", "", "")
            End Try
            Dim item As SAPbouiCOM.Item
            Dim folder As SAPbouiCOM.Folder
            Dim i As Integer

            ' Creates three folder items, Folder1 to Folder3. Their UIDs matter because each
            ' folder after the first is grouped with the previous one by name.
            For i = 1 To 3
                item = Forma.Items.Add("Folder" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_FOLDER)

                ' The folders start at Left 0, 100 and 200 but are each 150 wide, so each tab
                ' overlaps the next by 50 pixels.
                item.Left = (i - 1) * 100
                item.Width = 150
                item.Top = 120
                item.Height = 19

                folder = item.Specific

                If i = 1 Then
                    folder.Caption = "Costos"
                End If
                If i = 2 Then
                    folder.Caption = "Compra Extranjera"
                End If
                If i = 3 Then
                    folder.Caption = "Compra Nacional"
                End If

                ' All three folders bind to the single FolderDS1 source, which is what lets them
                ' behave as one option group of tabs.
                folder.DataBind.SetBound(True, "", "FolderDS1")

                ' Folder1 is selected first, then Folder2 groups with Folder1 and Folder3 with
                ' Folder2. This chains the three into one tab set, and it only works because the
                ' earlier folder already exists.
                If i = 1 Then
                    folder.Select()
                Else
                    folder.GroupWith("Folder" & CType(i - 1, String))
                End If
            Next

            ' After For i = 1 To 3 ends, i holds 4, so this label and every label added below gets
            ' "4" appended to its UID, for example lblcstuni4. Setting FromPane and ToPane both to
            ' 1 shows the item only while the form is on pane 1.
            item = Forma.Items.Add("lblcstuni" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 1
            item.Height = 14
            item.Left = 11
            item.Width = 80
            item.Top = 149
            item.FromPane = 1
            Dim lblcstuni As SAPbouiCOM.StaticText
            lblcstuni = item.Specific
            lblcstuni.Caption = "Costo Unit"
            ' txtcstouni already exists in the .srf and is only moved onto pane 1. Its Top of 149
            ' matches the label's row, and its Left of 96 puts it just right of the 80-wide label
            ' starting at 11.
            Forma.Items.Item("txtcstouni").FromPane = 1
            Forma.Items.Item("txtcstouni").Left = 96
            Forma.Items.Item("txtcstouni").Height = 14
            Forma.Items.Item("txtcstouni").Width = 120
            Forma.Items.Item("txtcstouni").Top = 149
            Forma.Items.Item("txtcstouni").ToPane = 1
            Dim txtcstouni As SAPbouiCOM.EditText
            txtcstouni = Forma.Items.Item("txtcstouni").Specific
            txtcstouni.DataBind.SetBound(True, "", "txtcstouni")

            ' Pane 1 lays its left column out in rows at Top 149, 179 and 210, with labels near
            ' Left 11 to 14 and fields at about 96.
            item = Forma.Items.Add("lbtotcsto" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 1
            item.Height = 14
            item.Left = 14
            item.Width = 80
            item.Top = 179
            item.FromPane = 1
            Dim lbltotcsto As SAPbouiCOM.StaticText
            lbltotcsto = item.Specific
            lbltotcsto.Caption = "Total Costo"
            Forma.Items.Item("txttotcsto").FromPane = 1
            Forma.Items.Item("txttotcsto").Left = 96
            Forma.Items.Item("txttotcsto").Height = 14
            Forma.Items.Item("txttotcsto").Width = 120
            Forma.Items.Item("txttotcsto").Top = 179
            Forma.Items.Item("txttotcsto").ToPane = 1
            Dim txttotcsto As SAPbouiCOM.EditText
            txttotcsto = Forma.Items.Item("txttotcsto").Specific
            txttotcsto.DataBind.SetBound(True, "", "txttotcsto")

            ' The label UID built here is lbdstctbl4, while the field it captions is txtdisctb;
            ' the two are linked only by position, not by name.
            item = Forma.Items.Add("lbdstctbl" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 1
            item.Height = 14
            item.Left = 14
            item.Width = 80
            item.Top = 210
            item.FromPane = 1
            Dim lbldistbl As SAPbouiCOM.StaticText
            lbldistbl = item.Specific
            lbldistbl.Caption = "Distrib. Contable"
            Forma.Items.Item("txtdisctb").FromPane = 1
            Forma.Items.Item("txtdisctb").Left = 95
            Forma.Items.Item("txtdisctb").Height = 14
            Forma.Items.Item("txtdisctb").Width = 120
            Forma.Items.Item("txtdisctb").Top = 210
            Forma.Items.Item("txtdisctb").ToPane = 1
            Dim txtdisctb As SAPbouiCOM.EditText
            txtdisctb = Forma.Items.Item("txtdisctb").Specific
            txtdisctb.DataBind.SetBound(True, "", "txtdisctb")

            ' The right column of pane 1 starts at Left 257 for labels and about 364 for fields,
            ' on the same row tops as the left column.
            item = Forma.Items.Add("lblcstcor" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 1
            item.Height = 14
            item.Left = 257
            item.Width = 100
            item.Top = 150
            item.FromPane = 1
            Dim lblcstcor As SAPbouiCOM.StaticText
            lblcstcor = item.Specific
            lblcstcor.Caption = "Costo Unit. Corregido"
            Forma.Items.Item("txtcstunco").FromPane = 1
            Forma.Items.Item("txtcstunco").Left = 364
            Forma.Items.Item("txtcstunco").Height = 14
            Forma.Items.Item("txtcstunco").Width = 120
            Forma.Items.Item("txtcstunco").Top = 150
            Forma.Items.Item("txtcstunco").ToPane = 1
            Dim txtcstunco As SAPbouiCOM.EditText
            txtcstunco = Forma.Items.Item("txtcstunco").Specific
            txtcstunco.DataBind.SetBound(True, "", "txtcstunco")

            item = Forma.Items.Add("lblcstoc1" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 1
            item.Height = 14
            item.Left = 257
            item.Width = 105
            item.Top = 179
            item.FromPane = 1
            Dim lblcstoc1 As SAPbouiCOM.StaticText
            lblcstoc1 = item.Specific
            lblcstoc1.Caption = "Total Costo Corregido"
            Forma.Items.Item("txttotcstc").FromPane = 1
            Forma.Items.Item("txttotcstc").Left = 365
            Forma.Items.Item("txttotcstc").Height = 14
            Forma.Items.Item("txttotcstc").Width = 120
            Forma.Items.Item("txttotcstc").Top = 179
            Forma.Items.Item("txttotcstc").ToPane = 1
            ' The txttotcsto variable is reused here to hold the txttotcstc item before it is
            ' bound to the data source named txtTotcstc.
            txttotcsto = Forma.Items.Item("txttotcstc").Specific
            txttotcsto.DataBind.SetBound(True, "", "txtTotcstc")

            ' The UID becomes lblremisi4, so this static text is a different item from the
            ' lblremisi user data source added above. Its caption is set directly and does not
            ' come from that source.
            item = Forma.Items.Add("lblremisi" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 2
            item.Height = 14
            item.Left = 11
            item.Width = 60
            item.Top = 149
            item.FromPane = 2
            Dim lblremisi As SAPbouiCOM.StaticText
            lblremisi = item.Specific
            lblremisi.Caption = "No.Remision"
            Forma.Items.Item("txtremisi").FromPane = 2
            Forma.Items.Item("txtremisi").Left = 96
            Forma.Items.Item("txtremisi").Height = 14
            Forma.Items.Item("txtremisi").Width = 120
            Forma.Items.Item("txtremisi").Top = 149
            Forma.Items.Item("txtremisi").ToPane = 2

            Dim txtremisi As SAPbouiCOM.EditText
            txtremisi = Forma.Items.Item("txtremisi").Specific
            txtremisi.DataBind.SetBound(True, "", "txtremisi")


            ' The entry-document number on pane 2 is disabled but kept visible at Top 270, below
            ' the four label rows. It holds the value that the link button opens.
            Forma.Items.Item("txtdocentI").FromPane = 2
            Forma.Items.Item("txtdocentI").Left = 365
            Forma.Items.Item("txtdocentI").Height = 14
            Forma.Items.Item("txtdocentI").Width = 80
            Forma.Items.Item("txtdocentI").Top = 270
            Forma.Items.Item("txtdocentI").ToPane = 2
            Forma.Items.Item("txtdocentI").Enabled = False
            Forma.Items.Item("txtdocentI").Visible = True
            Dim txtdocentI As SAPbouiCOM.EditText
            txtdocentI = Forma.Items.Item("txtdocentI").Specific
            txtdocentI.DataBind.SetBound(True, "", "txtdocentI")

            ' The link arrow sits at Left 80, width 15, ending at 95, just before txtremisi at 96
            ' on the same row at Top 149.
            Forma.Items.Item("lnk_remimp").FromPane = 2
            Forma.Items.Item("lnk_remimp").Left = 80
            Forma.Items.Item("lnk_remimp").Height = 14
            Forma.Items.Item("lnk_remimp").Width = 15
            Forma.Items.Item("lnk_remimp").Top = 149
            Forma.Items.Item("lnk_remimp").ToPane = 2
            ' LinkTo points the arrow at txtdocentI, so the link follows the number stored in that
            ' field, not the one in txtremisi.
            Forma.Items.Item("lnk_remimp").LinkTo = "txtdocentI"

            item = Forma.Items.Add("lbqtyrem" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 2
            item.Height = 14
            item.Left = 14
            item.Width = 80
            item.Top = 179
            item.FromPane = 2
            Dim lblqtyrem As SAPbouiCOM.StaticText
            lblqtyrem = item.Specific
            lblqtyrem.Caption = "Cant. Remisión"
            Forma.Items.Item("txtqtyrem").FromPane = 2
            Forma.Items.Item("txtqtyrem").Left = 96
            Forma.Items.Item("txtqtyrem").Height = 14
            Forma.Items.Item("txtqtyrem").Width = 120
            Forma.Items.Item("txtqtyrem").Top = 179
            Forma.Items.Item("txtqtyrem").ToPane = 2
            Dim txtqtyrem As SAPbouiCOM.EditText
            txtqtyrem = Forma.Items.Item("txtqtyrem").Specific
            txtqtyrem.DataBind.SetBound(True, "", "txtqtyrem")

            item = Forma.Items.Add("lblcosrem" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 2
            item.Height = 14
            item.Left = 14
            item.Width = 80
            item.Top = 209
            item.FromPane = 2
            Dim lblcosrem As SAPbouiCOM.StaticText
            lblcosrem = item.Specific
            lblcosrem.Caption = "Costo Unit. Remision"
            Forma.Items.Item("txtcosrem").FromPane = 2
            Forma.Items.Item("txtcosrem").Left = 96
            Forma.Items.Item("txtcosrem").Height = 14
            Forma.Items.Item("txtcosrem").Width = 120
            Forma.Items.Item("txtcosrem").Top = 209
            Forma.Items.Item("txtcosrem").ToPane = 2
            Dim txtcosrem As SAPbouiCOM.EditText
            txtcosrem = Forma.Items.Item("txtcosrem").Specific
            txtcosrem.DataBind.SetBound(True, "", "txtcosrem")


            item = Forma.Items.Add("lbltotrem" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 2
            item.Height = 14
            item.Left = 14
            item.Width = 80
            item.Top = 240
            item.FromPane = 2
            Dim lbltotrem As SAPbouiCOM.StaticText
            lbltotrem = item.Specific
            lbltotrem.Caption = "Costo Total Remision"
            Forma.Items.Item("txttotrem").FromPane = 2
            Forma.Items.Item("txttotrem").Left = 96
            Forma.Items.Item("txttotrem").Height = 14
            Forma.Items.Item("txttotrem").Width = 120
            Forma.Items.Item("txttotrem").Top = 240
            Forma.Items.Item("txttotrem").ToPane = 2
            Dim txttotrem As SAPbouiCOM.EditText
            txttotrem = Forma.Items.Item("txttotrem").Specific
            txttotrem.DataBind.SetBound(True, "", "txttotrem")

            ' The right column of pane 2 repeats the pane 1 grid: labels at Left 257 and fields at
            ' 365, on rows 150, 180, 210 and 240.
            item = Forma.Items.Add("lblprcimp" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 2
            item.Height = 14
            item.Left = 257
            item.Width = 100
            item.Top = 150
            item.FromPane = 2
            Dim lblpctimp As SAPbouiCOM.StaticText
            lblpctimp = item.Specific
            lblpctimp.Caption = "Porcentaje Importado"
            Forma.Items.Item("txtprcimp").FromPane = 2
            Forma.Items.Item("txtprcimp").Left = 365
            Forma.Items.Item("txtprcimp").Height = 14
            Forma.Items.Item("txtprcimp").Width = 120
            Forma.Items.Item("txtprcimp").Top = 150
            Forma.Items.Item("txtprcimp").ToPane = 2
            Dim txtprcimp As SAPbouiCOM.EditText
            txtprcimp = Forma.Items.Item("txtprcimp").Specific
            txtprcimp.DataBind.SetBound(True, "", "txtprcimp")

            item = Forma.Items.Add("lblmonimp" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 2
            item.Height = 14
            item.Left = 257
            item.Width = 100
            item.Top = 180
            item.FromPane = 2
            Dim lblmonimp As SAPbouiCOM.StaticText
            lblmonimp = item.Specific
            lblmonimp.Caption = "Moneda Importación"
            Forma.Items.Item("txtmonimp").FromPane = 2
            Forma.Items.Item("txtmonimp").Left = 365
            Forma.Items.Item("txtmonimp").Height = 14
            ' The currency field is only 28 wide (365 to 393) to leave room for the cmdmone search
            ' button placed at Left 394.
            Forma.Items.Item("txtmonimp").Width = 28
            Forma.Items.Item("txtmonimp").Top = 180
            Forma.Items.Item("txtmonimp").ToPane = 2
            Dim txtmonimp As SAPbouiCOM.EditText
            txtmonimp = Forma.Items.Item("txtmonimp").Specific
            txtmonimp.DataBind.SetBound(True, "", "txtmonimp")


            item = Forma.Items.Add("lblfecomp" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 2
            item.Height = 14
            item.Left = 257
            item.Width = 100
            item.Top = 210
            item.FromPane = 2
            Dim lblfeccom As SAPbouiCOM.StaticText
            lblfeccom = item.Specific
            lblfeccom.Caption = "Fecha de Compra"
            Forma.Items.Item("txtfeccom").FromPane = 2
            Forma.Items.Item("txtfeccom").Left = 365
            Forma.Items.Item("txtfeccom").Height = 14
            Forma.Items.Item("txtfeccom").Width = 80
            Forma.Items.Item("txtfeccom").Top = 210
            Forma.Items.Item("txtfeccom").ToPane = 2
            Dim txtfeccom As SAPbouiCOM.EditText
            txtfeccom = Forma.Items.Item("txtfeccom").Specific
            txtfeccom.DataBind.SetBound(True, "", "txtfeccom")

            item = Forma.Items.Add("lblsitua" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 2
            item.Height = 14
            item.Left = 257
            item.Width = 100
            item.Top = 240
            item.FromPane = 2
            Dim lblsitua As SAPbouiCOM.StaticText
            lblsitua = item.Specific
            lblsitua.Caption = "Situación"
            Forma.Items.Item("txtsituac").FromPane = 2
            Forma.Items.Item("txtsituac").Left = 365
            Forma.Items.Item("txtsituac").Height = 14
            Forma.Items.Item("txtsituac").Width = 120
            Forma.Items.Item("txtsituac").Top = 240
            Forma.Items.Item("txtsituac").ToPane = 2
            ' txtsituac and ctssituac both wrap the same combo item. It is bound first, then
            ' filled with three codes, and Select writes "1" into the txtsituac data source as the
            ' default.
            Dim txtsituac As SAPbouiCOM.ComboBox
            txtsituac = Forma.Items.Item("txtsituac").Specific
            txtsituac.DataBind.SetBound(True, "", "txtsituac")
            Dim ctssituac As SAPbouiCOM.ComboBox
            ctssituac = Forma.Items.Item("txtsituac").Specific
            ctssituac.ValidValues.Add("1", "1: Sin Compras en el Periodo")
            ctssituac.ValidValues.Add("2", "2: Compras en 1er Semestre")
            ctssituac.ValidValues.Add("3", "3: Compras en Segundo Semestre")
            ctssituac.Select("1", SAPbouiCOM.BoSearchKey.psk_ByValue)

            ' Pane 3 mirrors the pane 2 layout for domestic purchases, using the nac-suffixed
            ' items, labels and data sources.
            item = Forma.Items.Add("lblremnac" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 3
            item.Height = 14
            item.Left = 11
            item.Width = 65
            item.Top = 149
            item.FromPane = 3
            Dim lblremnac As SAPbouiCOM.StaticText
            lblremnac = item.Specific
            lblremnac.Caption = "Nro.Remision"
            Forma.Items.Item("txtremnac").FromPane = 3
            Forma.Items.Item("txtremnac").Left = 96
            Forma.Items.Item("txtremnac").Height = 14
            Forma.Items.Item("txtremnac").Width = 120
            Forma.Items.Item("txtremnac").Top = 149
            Forma.Items.Item("txtremnac").ToPane = 3

            Dim txtremnac As SAPbouiCOM.EditText
            txtremnac = Forma.Items.Item("txtremnac").Specific
            txtremnac.DataBind.SetBound(True, "", "txtremnac")

            ' On pane 3 the disabled entry-document field sits at Top 255, while its pane 2
            ' counterpart sits at Top 270.
            Forma.Items.Item("txtdocentN").FromPane = 3
            Forma.Items.Item("txtdocentN").Left = 365
            Forma.Items.Item("txtdocentN").Height = 14
            Forma.Items.Item("txtdocentN").Width = 80
            Forma.Items.Item("txtdocentN").Top = 255
            Forma.Items.Item("txtdocentN").ToPane = 3
            Forma.Items.Item("txtdocentN").Enabled = False
            Forma.Items.Item("txtdocentN").Visible = True
            Dim txtdocentN As SAPbouiCOM.EditText
            txtdocentN = Forma.Items.Item("txtdocentN").Specific
            txtdocentN.DataBind.SetBound(True, "", "txtdocentN")

            ' Like lnk_remimp on pane 2, this arrow sits just left of the remission number but
            ' follows the value in txtdocentN, set through LinkTo.
            Forma.Items.Item("lnk_remnac").FromPane = 3
            Forma.Items.Item("lnk_remnac").Left = 80
            Forma.Items.Item("lnk_remnac").Height = 14
            Forma.Items.Item("lnk_remnac").Width = 15
            Forma.Items.Item("lnk_remnac").Top = 149
            Forma.Items.Item("lnk_remnac").ToPane = 3
            Forma.Items.Item("lnk_remnac").LinkTo = "txtdocentN"


            item = Forma.Items.Add("lblqtynac" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 3
            item.Height = 14
            item.Left = 14
            item.Width = 80
            item.Top = 179
            item.FromPane = 3
            Dim lblqtynac As SAPbouiCOM.StaticText
            lblqtynac = item.Specific
            lblqtynac.Caption = "Cant. Remisión"
            Forma.Items.Item("txtqtynac").FromPane = 3
            Forma.Items.Item("txtqtynac").Left = 96
            Forma.Items.Item("txtqtynac").Height = 14
            Forma.Items.Item("txtqtynac").Width = 120
            Forma.Items.Item("txtqtynac").Top = 179
            Forma.Items.Item("txtqtynac").ToPane = 3
            Dim txtqtynac As SAPbouiCOM.EditText
            txtqtynac = Forma.Items.Item("txtqtynac").Specific
            txtqtynac.DataBind.SetBound(True, "", "txtqtynac")

            item = Forma.Items.Add("lblcosnac" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 3
            item.Height = 14
            item.Left = 14
            item.Width = 80
            item.Top = 209
            item.FromPane = 3
            Dim lblcosnac As SAPbouiCOM.StaticText
            lblcosnac = item.Specific
            lblcosnac.Caption = "Costo Unit. Remision"
            Forma.Items.Item("txtcosnac").FromPane = 3
            Forma.Items.Item("txtcosnac").Left = 96
            Forma.Items.Item("txtcosnac").Height = 14
            Forma.Items.Item("txtcosnac").Width = 120
            Forma.Items.Item("txtcosnac").Top = 209
            Forma.Items.Item("txtcosnac").ToPane = 3
            Dim txtcosnac As SAPbouiCOM.EditText
            txtcosnac = Forma.Items.Item("txtcosnac").Specific
            txtcosnac.DataBind.SetBound(True, "", "txtcosnac")

            item = Forma.Items.Add("lbltotnac" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 3
            item.Height = 14
            item.Left = 14
            item.Width = 80
            item.Top = 240
            item.FromPane = 3
            Dim lbltotnac As SAPbouiCOM.StaticText
            lbltotnac = item.Specific
            lbltotnac.Caption = "Costo Total Remision"
            Forma.Items.Item("txttotnac").FromPane = 3
            Forma.Items.Item("txttotnac").Left = 96
            Forma.Items.Item("txttotnac").Height = 14
            Forma.Items.Item("txttotnac").Width = 120
            Forma.Items.Item("txttotnac").Top = 240
            Forma.Items.Item("txttotnac").ToPane = 3
            Dim txttotnac As SAPbouiCOM.EditText
            txttotnac = Forma.Items.Item("txttotnac").Specific
            txttotnac.DataBind.SetBound(True, "", "txttotnac")

            item = Forma.Items.Add("lblprcnac" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 3
            item.Height = 14
            item.Left = 257
            item.Width = 100
            item.Top = 150
            item.FromPane = 3
            Dim lblprcnac As SAPbouiCOM.StaticText
            lblprcnac = item.Specific
            lblprcnac.Caption = "Porcentaje Nacional"
            Forma.Items.Item("txtprcnac").FromPane = 3
            Forma.Items.Item("txtprcnac").Left = 365
            Forma.Items.Item("txtprcnac").Height = 14
            Forma.Items.Item("txtprcnac").Width = 120
            Forma.Items.Item("txtprcnac").Top = 150
            Forma.Items.Item("txtprcnac").ToPane = 3
            Dim txtprcnac As SAPbouiCOM.EditText
            txtprcnac = Forma.Items.Item("txtprcnac").Specific
            txtprcnac.DataBind.SetBound(True, "", "txtprcnac")

            item = Forma.Items.Add("lblmonnac" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 3
            item.Height = 14
            item.Left = 257
            item.Width = 100
            item.Top = 180
            item.FromPane = 3
            Dim lblmonnac As SAPbouiCOM.StaticText
            lblmonnac = item.Specific
            lblmonnac.Caption = "Moneda Nacional"
            Forma.Items.Item("txtmonnac").FromPane = 3
            Forma.Items.Item("txtmonnac").Left = 365
            Forma.Items.Item("txtmonnac").Height = 14
            Forma.Items.Item("txtmonnac").Width = 28
            Forma.Items.Item("txtmonnac").Top = 180
            Forma.Items.Item("txtmonnac").ToPane = 3
            Dim txtmonnac As SAPbouiCOM.EditText
            txtmonnac = Forma.Items.Item("txtmonnac").Specific
            txtmonnac.DataBind.SetBound(True, "", "txtmonnac")

            item = Forma.Items.Add("lblfecnac" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 3
            item.Height = 14
            item.Left = 257
            item.Width = 100
            item.Top = 210
            item.FromPane = 3
            Dim lblfecnac As SAPbouiCOM.StaticText
            lblfecnac = item.Specific
            lblfecnac.Caption = "Fecha de Compra"
            Forma.Items.Item("txtfecnac").FromPane = 3
            Forma.Items.Item("txtfecnac").Left = 365
            Forma.Items.Item("txtfecnac").Height = 14
            Forma.Items.Item("txtfecnac").Width = 80
            Forma.Items.Item("txtfecnac").Top = 210
            Forma.Items.Item("txtfecnac").ToPane = 3
            Dim txtfecnac As SAPbouiCOM.EditText
            txtfecnac = Forma.Items.Item("txtfecnac").Specific
            txtfecnac.DataBind.SetBound(True, "", "txtfecnac")

            item = Forma.Items.Add("lblsitnac" & CType(i, String), SAPbouiCOM.BoFormItemTypes.it_STATIC)
            item.ToPane = 3
            item.Height = 14
            item.Left = 257
            item.Width = 100
            item.Top = 240
            item.FromPane = 3
            Dim lblsitnac As SAPbouiCOM.StaticText
            lblsitnac = item.Specific
            lblsitnac.Caption = "Situación"
            Forma.Items.Item("txtsitnac").FromPane = 3
            Forma.Items.Item("txtsitnac").Left = 365
            Forma.Items.Item("txtsitnac").Height = 14
            Forma.Items.Item("txtsitnac").Width = 120
            Forma.Items.Item("txtsitnac").Top = 240
            Forma.Items.Item("txtsitnac").ToPane = 3
            Dim txtsitnac As SAPbouiCOM.ComboBox
            txtsitnac = Forma.Items.Item("txtsitnac").Specific
            txtsitnac.DataBind.SetBound(True, "", "txtsitnac")
            ' Same item as txtsitnac. The three situation codes match those on pane 2, and Select
            ' sets "1" as the starting value in the txtsitnac data source.
            Dim ctssitnac As SAPbouiCOM.ComboBox
            ctssitnac = Forma.Items.Item("txtsitnac").Specific
            ctssitnac.ValidValues.Add("1", "1: Sin Compras en el Periodo")
            ctssitnac.ValidValues.Add("2", "2: Compras en 1er Semestre")
            ctssitnac.ValidValues.Add("3", "3: Compras en Segundo Semestre")
            ctssitnac.Select("1", SAPbouiCOM.BoSearchKey.psk_ByValue)

            Dim Dt_carlis As New DataTable
            Dim stSQL As String
            Dim tienda As String

            ' tienda only copies the shared company name here; it is not read again in this
            ' method.
            tienda = gral_CompnyName

            ' The result is stored in CostoPorBodega rather than a local, so the per-warehouse
            ' cost mode outlives this call. Only the exact value "Y" turns it on; any other value,
            ' empty included, turns it off.
            If gral_pricesys = "Y" Then
                CostoPorBodega = True
            Else
                CostoPorBodega = False
            End If

            ' Without per-warehouse costing, both the warehouse field and its search button are
            ' disabled, so no warehouse can be entered.
            If CostoPorBodega = False Then
                Forma.Items.Item("txtbodega").Enabled = False
                Forma.Items.Item("cmdbodega").Enabled = False
            Else
                Dim cmdbodsensi As SAPbouiCOM.Button
                cmdbodsensi = Forma.Items.Item("cmdbodega").Specific
                ' With per-warehouse costing, the warehouse field is cleared and its button gets
                ' the search image from the startup folder. If srch2.jpg is missing, the outer
                ' Catch handles the error.
                txtbodega.String = ""
                cmdbodsensi.Image = Application.StartupPath & "\srch2.jpg"
            End If

            Dim btnitemsensi As SAPbouiCOM.Button
            btnitemsensi = Forma.Items.Item("cmditem").Specific
            btnitemsensi.Image = Application.StartupPath & "\srch2.jpg"

            ' The import currency search button goes onto pane 2 at Left 394, which is 365 + 28 +
            ' 1, right after txtmonimp. Its Top of 179 is one above the field's 180, and at height
            ' 17 it spans that row.
            Forma.Items.Item("cmdmone").FromPane = 2
            Forma.Items.Item("cmdmone").Left = 394
            Forma.Items.Item("cmdmone").Height = 17
            Forma.Items.Item("cmdmone").Width = 14
            Forma.Items.Item("cmdmone").Top = 179
            Forma.Items.Item("cmdmone").ToPane = 2
            Dim btnmonesensi As SAPbouiCOM.Button
            btnmonesensi = Forma.Items.Item("cmdmone").Specific
            btnmonesensi.Image = Application.StartupPath & "\srch2.jpg"

            ' Same placement on pane 3, next to txtmonnac, so each currency field has its own
            ' search button on its own pane.
            Forma.Items.Item("cmdmonn").FromPane = 3
            Forma.Items.Item("cmdmonn").Left = 394
            Forma.Items.Item("cmdmonn").Height = 17
            Forma.Items.Item("cmdmonn").Width = 14
            Forma.Items.Item("cmdmonn").Top = 179
            Forma.Items.Item("cmdmonn").ToPane = 3
            Dim btnmonnsensi As SAPbouiCOM.Button
            btnmonnsensi = Forma.Items.Item("cmdmonn").Specific
            btnmonnsensi.Image = Application.StartupPath & "\srch2.jpg"

            Dim btneliminar As SAPbouiCOM.Button
            ' cmdElim is placed at pane level 0 below the folder area at Top 292. It is then
            ' disabled and hidden, so the form opens without a delete button.
            Forma.Items.Item("cmdElim").FromPane = 0
            Forma.Items.Item("cmdElim").Left = 17
            Forma.Items.Item("cmdElim").Height = 19
            Forma.Items.Item("cmdElim").Width = 65
            Forma.Items.Item("cmdElim").Top = 292
            Forma.Items.Item("cmdElim").ToPane = 0

            btneliminar = Forma.Items.Item("cmdElim").Specific
            Forma.Items.Item("cmdElim").Enabled = False
            Forma.Items.Item("cmdElim").Visible = False

        Catch ex As Exception
            ' Reports the failure, closes the half-built form only if the lookup had already found
            ' it, and leaves before the code below can touch Forma.
            App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message, 1, "Ok", "", "")
            If Forma IsNot Nothing Then Forma.Close()
            Exit Sub
        End Try

        ' Runs only when the Try block succeeded, so Forma is known to be set here. The .srf's
        ' cmdOK button is relabelled "Crear", so the form opens in create mode.
        Dim btncrear As SAPbouiCOM.Button
        btncrear = Forma.Items.Item("cmdOK").Specific
        btncrear.Caption = "Crear"

        ' Setting PaneLevel to 1 matches the Folder1 selection made in the loop, so the Costos
        ' fields show first. The form is refreshed and made visible only after all items are
        ' placed and bound.
        Forma.PaneLevel = 1
        Forma.Refresh()
        Forma.Visible = True
    End Sub

#End Region

End Class
