Partial Public Class Eventos

#Region "Componente"

    ''' <summary>
    ''' Saves the year's index values from the form and returns the insert or update result; only 1
    ''' clears the fields.
    ''' </summary>
    Private Function Actualizar_IPC(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        ' The form is looked up by the event's FormUID, so the item and data-source ids below must
        ' exist on whichever form raised the event.
        Dim oForm As SAPbouiCOM.Form
        oForm = App.Forms.Item(FormUID)
        Dim oDS_PC As Object
        Dim oAno, oEne, oLstYr, oFeb, oMar, oAbr, oMay, oJun, oJul, oAgo, oSep, oOct, oNov, oDic, oAn, oS1, oS2 As SAPbouiCOM.EditText
        Dim Ano, Ene, lstyr, Feb, Mar, Abr, May, Jun, Jul, Ago, Sep, Oct, Nov, Dic, Anual, S1, S2 As String
        oDS_PC = oForm.DataSources.UserDataSources

        oAno = oForm.Items.Item("txtano").Specific
        Ano = oAno.String
        oAno = oForm.Items.Item("txtano").Specific
        oEne = oForm.Items.Item("txtene").Specific
        oEne = oForm.Items.Item("txtene").Specific
        oFeb = oForm.Items.Item("txtfeb").Specific
        oMar = oForm.Items.Item("txtmar").Specific
        oAbr = oForm.Items.Item("txtabr").Specific
        oMay = oForm.Items.Item("txtmay").Specific
        oJun = oForm.Items.Item("txtjun").Specific
        oJul = oForm.Items.Item("txtjul").Specific
        oAgo = oForm.Items.Item("txtago").Specific
        oSep = oForm.Items.Item("txtsep").Specific
        oOct = oForm.Items.Item("txtoct").Specific
        oNov = oForm.Items.Item("txtnov").Specific
        oDic = oForm.Items.Item("txtdic").Specific
        oAn = oForm.Items.Item("txtanual").Specific
        oS1 = oForm.Items.Item("txt1sem").Specific
        oS2 = oForm.Items.Item("txt2sem").Specific
        oLstYr = oForm.Items.Item("txtlstyr").Specific
        Ene = Replace(oEne.String, ",", ".")
        ' Every value passed to the save is read through ValueEx of the user data sources keyed by
        ' the same ids as the items. The edit-text references are used only to zero the fields
        ' after a successful save.
        Ene = oDS_PC.Item("txtene").Valueex
        Feb = oDS_PC.Item("txtfeb").Valueex
        Mar = oDS_PC.Item("txtmar").Valueex
        Abr = oDS_PC.Item("txtabr").Valueex
        May = oDS_PC.Item("txtmay").Valueex
        Jun = oDS_PC.Item("txtjun").Valueex
        Jul = oDS_PC.Item("txtjul").Valueex
        Ago = oDS_PC.Item("txtago").Valueex
        Sep = oDS_PC.Item("txtsep").Valueex
        Oct = oDS_PC.Item("txtoct").Valueex
        Nov = oDS_PC.Item("txtnov").Valueex
        Dic = oDS_PC.Item("txtdic").Valueex
        Anual = oDS_PC.Item("txtanual").Valueex
        S1 = oDS_PC.Item("txt1sem").Valueex
        S2 = oDS_PC.Item("txt2sem").Valueex
        lstyr = oDS_PC.Item("txtlstyr").Valueex
        ' The year alone comes from the edit text's displayed String rather than from a data
        ' source.
        Ano = oAno.String

        Dim res As Integer
        ' The shared modo flag picks the operation: "M" updates the year's row, and any other
        ' value inserts a new one.
        If modo = "M" Then
            ' CInt throws if the year field is empty or not numeric, so nothing is saved.
            res = OBJSCORE.UpdateZIPC(CInt(Ano), Anual, S1, S2, lstyr, Ene, Feb, Mar, Abr, May, Jun, Jul, Ago, Sep, Oct, Nov, Dic)
        Else
            ' Both calls take the same arguments in the same order: year, annual, the two
            ' semesters, previous year, then January through December.
            res = OBJSCORE.InsertZIPC(CInt(Ano), Anual, S1, S2, lstyr, Ene, Feb, Mar, Abr, May, Jun, Jul, Ago, Sep, Oct, Nov, Dic)
        End If

        ' On any other result the entered values stay on screen.
        If res = 1 Then
            ' Sixteen fields are reset to "0": the twelve months, annual, both semesters and
            ' previous year. The year field is left as it is.
            oEne.String = "0"
            oFeb.String = "0"
            oMar.String = "0"
            oAbr.String = "0"
            oMay.String = "0"
            oJun.String = "0"
            oJul.String = "0"
            oAgo.String = "0"
            oSep.String = "0"
            oOct.String = "0"
            oNov.String = "0"
            oDic.String = "0"
            oAn.String = "0"
            oS1.String = "0"
            oS2.String = "0"
            oLstYr.String = "0"
        End If

        ' The caller gets the raw result from UpdateZIPC or InsertZIPC, so it can tell success (1)
        ' from other outcomes.
        Return res

    End Function


    ''' <summary>
    ''' Only reacts after a press (Before_Action False). A new search re-arms cmdOK as "Actualizar".
    ''' </summary>
    Private Sub Admin_frmdstmnt(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)

        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "cmdbuscar" And pVal.Before_Action = False Then
            ' The shared frm field is set to the fixed form "frmdsfmnt", whatever FormUID the
            ' event carried.
            frm = App.Forms.Item("frmdsfmnt")

            ' The button stays disabled while Carga_Buscar runs.
            frm.Items.Item("cmdbuscar").Enabled = False
            Dim resultado As Integer
            resultado = Carga_Buscar(FormUID, pVal, BubbleEvent)

            ' If Carga_Buscar throws, this line is not reached and the search button remains
            ' disabled.
            frm.Items.Item("cmdbuscar").Enabled = True

            Dim boton As SAPbouiCOM.Button
            boton = frm.Items.Item("cmdOK").Specific
            boton.Caption = "Actualizar"
            ' Each search resets a two-step cycle on cmdOK: the first press updates the documents,
            ' and the second press closes the form.
            Actualizo = False

        ElseIf Actualizo = False And pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmdsfmnt")
            Dim resultado As Integer

            ' The returned count is only reported. Nothing here checks it for zero or failure.
            resultado = Actualizar_Sin_Folios(FormUID, pVal, BubbleEvent)

            ' For example, 3 updated documents show "(3) Registro(s) Actualizado(s)".
            App.StatusBar.SetText("(" & resultado & ") Registro(s) Actualizado(s)", 5, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            ' Clicking txtdesde moves focus back to the start of the search criteria.
            frm.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

            ' Setting the flag sends the next cmdOK press to the close branch below instead of
            ' running the update again.
            Actualizo = True

            Dim boton As SAPbouiCOM.Button
            boton = frm.Items.Item("cmdOK").Specific
            boton.Caption = "OK"

        ElseIf Actualizo = True And pVal.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED And pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
            ' The flag is cleared before Close, so the next time the form is used, cmdOK starts in
            ' update mode again.
            Actualizo = False
            App.Forms.Item("frmdsfmnt").Close()

        End If


    End Sub
#End Region
End Class
