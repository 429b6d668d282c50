' Builds and opens the auxiliary ledger filter form from the frmlibCXC.srf layout stored beside
' the executable, adapting it to the tipo code passed in. The XML is loaded as a batch action, and
' the form is then fetched by its unique id. Its data sources are created before any control binds
' to them, defaults are set, and fields are shown or hidden per tipo. Branch choices come from
' OBJSCORE for UsuarioSap. Any failure shows a message and leaves the form closed; the form is
' made visible only after every step succeeds.
Imports System.Xml
Imports SAPbouiCOM
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class Eventos

#Region "VARIABLES"

#End Region

    Private Sub Carga_AuxiliarC(ByVal tipo As String)

        Dim oXMLDoc As New XmlDocument
        ' Runs before the layout file is touched, so it happens even when the form later fails to
        ' load.
        Call Verifica_Configuracion()

        Dim oForm As SAPbouiCOM.Form = Nothing
        Try
            Dim sPath As String = System.Windows.Forms.Application.StartupPath & "\frmlibCXC.srf"
            ' A missing or malformed file throws here; the outer Catch handles it while oForm is
            ' still Nothing, so nothing is closed.
            oXMLDoc.Load(sPath)

            Dim strxml As String
            strxml = oXMLDoc.InnerXml

            Try
                ' If the batch load fails, the message is shown and no form is opened.
                App.LoadBatchActions(strxml)
                oXMLDoc.InnerXml = strxml
            Catch ex As Exception
                App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message)
                Exit Sub
            End Try

            oForm = App.Forms.Item("frmlibCXC")

            ' Each user data source must exist before SetBound names it below; the names match the
            ' item ids they back. cmbBran is created here but is not bound in this method.
            oForm.DataSources.UserDataSources.Add("chkhis", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("chkexcel", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("chkmone", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("txtdesde", SAPbouiCOM.BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("txthasta", SAPbouiCOM.BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("cmbBran", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("chkrut", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)

            Dim oEditD As SAPbouiCOM.EditText
            Dim oEditH As SAPbouiCOM.EditText
            Dim oEditCta As SAPbouiCOM.EditText
            Dim oEditCod As SAPbouiCOM.EditText


            oEditD = oForm.Items.Item("txtdesde").Specific
            oEditH = oForm.Items.Item("txthasta").Specific
            oEditCta = oForm.Items.Item("txtcta").Specific
            oEditCod = oForm.Items.Item("txtcod").Specific

            oEditD.DataBind.SetBound(True, "", "txtdesde")
            oEditH.DataBind.SetBound(True, "", "txthasta")

            ' Both dates start as today, written in the eight-digit year-month-day form that
            ' date-typed UI fields accept.
            oEditD.Value = Format(Today, "yyyyMMdd")
            oEditH.Value = Format(Today, "yyyyMMdd")


            Dim oCheck1 As SAPbouiCOM.CheckBox
            oCheck1 = oForm.Items.Item("chkmone").Specific
            oCheck1.DataBind.SetBound(True, "", "chkmone")
            ' With ValOn Y and ValOff N, the bound data source holds Y or N; of the four boxes,
            ' only chkhis starts checked.
            oCheck1.ValOff = "N"
            oCheck1.ValOn = "Y"
            oCheck1.Checked = False

            Dim oCheck2 As SAPbouiCOM.CheckBox
            oCheck2 = oForm.Items.Item("chkhis").Specific
            oCheck2.DataBind.SetBound(True, "", "chkhis")
            oCheck2.ValOff = "N"
            oCheck2.ValOn = "Y"
            oCheck2.Checked = True

            Dim oCheck3 As SAPbouiCOM.CheckBox
            oCheck3 = oForm.Items.Item("chkexcel").Specific
            oCheck3.DataBind.SetBound(True, "", "chkexcel")
            oCheck3.ValOff = "N"
            oCheck3.ValOn = "Y"
            oCheck3.Checked = False

            Dim oCheck4 As SAPbouiCOM.CheckBox
            oCheck4 = oForm.Items.Item("chkrut").Specific
            oCheck4.DataBind.SetBound(True, "", "chkrut")
            oCheck4.ValOff = "N"
            oCheck4.ValOn = "Y"
            oCheck4.Checked = False

            ' Hidden by default; only the CXR and PXR cases below show it again.
            oForm.Items.Item("chkrut").Visible = False

            Dim oPic1 As SAPbouiCOM.PictureBox

            oPic1 = oForm.Items.Item("lblexcel").Specific
            oPic1.Picture = System.Windows.Forms.Application.StartupPath & "\logoExcel.jpg"

            Dim oCombopor As SAPbouiCOM.ComboBox

            oCombopor = oForm.Items.Item("txtpor").Specific


            oCombopor.ValidValues.Add("C", "Contable")
            oCombopor.ValidValues.Add("D", "Documento")
            ' Preselects C, so the combo always has a value even if the user never touches it.
            oCombopor.Select("C", BoSearchKey.psk_ByValue)

            Dim oButton As SAPbouiCOM.Button

            oButton = oForm.Items.Item("cmdcta").Specific
            oButton.Image = System.Windows.Forms.Application.StartupPath & "\srch2.jpg"

            oButton = oForm.Items.Item("cmdcod").Specific
            oButton.Image = System.Windows.Forms.Application.StartupPath & "\srch2.jpg"

            ' CXC and PXC differ only in title. The RUT cases hide the account field and its
            ' search button, and MXC hides the code field and its button. An unmatched tipo keeps
            ' the title and visibility from the srf file.
            Select Case tipo

                Case "CXC"
                    oForm.Title = "Auxiliar Clientes por Código"
                    oForm.Items.Item("txtcta").Visible = True
                    oForm.Items.Item("lblcta").Visible = True
                    oForm.Items.Item("txtcod").Visible = True
                    oForm.Items.Item("lblcod").Visible = True

                Case "PXC"
                    oForm.Title = "Auxiliar Proveedores por Código"
                    oForm.Items.Item("txtcta").Visible = True
                    oForm.Items.Item("lblcta").Visible = True
                    oForm.Items.Item("txtcod").Visible = True
                    oForm.Items.Item("lblcod").Visible = True

                Case "CXR"
                    oForm.Items.Item("cmdcta").Visible = False
                    oForm.Items.Item("txtcta").Visible = False
                    oForm.Items.Item("lblcta").Visible = False
                    oForm.Items.Item("txtcod").Visible = True
                    oForm.Items.Item("lblcod").Visible = True
                    oForm.Items.Item("chkrut").Visible = True
                    oForm.Title = "Auxiliar Clientes por RUT"

                Case "PXR"
                    oForm.Title = "Auxiliar Proveedores por RUT"
                    oForm.Items.Item("cmdcta").Visible = False
                    oForm.Items.Item("txtcta").Visible = False
                    oForm.Items.Item("lblcta").Visible = False
                    oForm.Items.Item("txtcod").Visible = True
                    oForm.Items.Item("lblcod").Visible = True
                    oForm.Items.Item("chkrut").Visible = True

                Case "MXC"
                    oForm.Title = "Auxiliar Mayor por Cta."
                    oForm.Items.Item("txtcta").Visible = True
                    oForm.Items.Item("lblcta").Visible = True
                    oForm.Items.Item("txtcod").Visible = False
                    oForm.Items.Item("lblcod").Visible = False
                    oForm.Items.Item("cmdcod").Visible = False

            End Select


            Dim oCombo As SAPbouiCOM.ComboBox

            oCombo = oForm.Items.Item("cmbBran").Specific

            Dim oTable As New System.Data.DataTable

            ' The table is expected to have BPLId and NOMBRE columns, which become each entry's
            ' value and description.
            oTable = OBJSCORE.GetSucursalesUsuario(UsuarioSap)

            For i As Integer = 0 To oTable.Rows.Count - 1
                oCombo.ValidValues.Add(oTable.Rows(i).Item("BPLId").ToString, oTable.Rows(i).Item("NOMBRE").ToString)
            Next

            ' An empty table leaves the branch combo with no entries and no selection.
            If oTable.Rows.Count > 0 Then
                oCombo.Select(0, BoSearchKey.psk_Index)
            End If

            ' When branches are off, focus moves to the start date first, so neither branch item
            ' holds focus when it is hidden.
            If sBranchActivo <> "Y" Then
                oForm.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                oForm.Items.Item("txtSuc").Visible = False
                oForm.Items.Item("cmbBran").Visible = False
            End If


            ' Set after the visibility changes, so a hidden account or code field still carries
            ' this default text.
            oEditCta.String = "Todas"
            oEditCod.String = "Todos"

        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message)
            ' The form may already exist when a later step fails, so it is closed rather than left
            ' half set up.
            If oForm IsNot Nothing Then oForm.Close()
            Exit Sub
        End Try

        ' Reached only after the Try succeeds; focus goes to the start date just before the form
        ' is shown.
        oForm.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Visible = True


    End Sub

End Class
