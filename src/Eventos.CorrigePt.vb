' Builds and drives a SAP Business One form titled "Corrige Prod. Terminados" that edits rows of
' the ZCIN1 table through the OBJSCORE helper. Carga_pantalla_corrigePt creates the form from an
' .srf XML file, binds the year field and fills the branch combo. Valida_frmmntcor_datos checks
' the item and warehouse codes against OITM and OWHS. Actualizar_frmmntcor then reads every field
' from the form's user data sources and updates, deletes or inserts a row according to the
' class-level modo flag. Limpia_formulario_frmmntcor resets the fields while keeping year and
' warehouse, and the sw_error and sw_modif flags are shared with the rest of the class.
Imports System.Xml
Imports SAPbouiCOM
Partial Public Class Eventos
#Region "Declaraciones"
#End Region

#Region "Funciones usadas en este Modulo"
    Private Sub Carga_pantalla_corrigePt(ByVal tipo As String)
        ' ********************************************************************************
        ' Function   : Carga_pantalla_corrigePt()
        ' Descripcion: Esta funcion crea la pantalla de forma dinamica
        ' ********************************************************************************
        Dim oXmlDoc As New XmlDocument
        Dim oForm As SAPbouiCOM.Form
        Try
            Dim sPath As String
            ' The .srf definition is read from the application's startup folder; if it is missing,
            ' Load throws and the outer Catch shows the message and closes the form.
            sPath = System.Windows.Forms.Application.StartupPath & "\frmcorpt.srf"
            oXmlDoc.Load(sPath)
            Try
                ' If the batch load throws, the method returns without any message and the form is
                ' never shown.
                App.LoadBatchActions(oXmlDoc.InnerXml)
            Catch ex As System.Exception
                Exit Sub
            End Try
            ' The UID "frmcorpt" must match the form UID declared inside the .srf file, or Item
            ' throws.
            oForm = App.Forms.Item("frmcorpt")

            ' The year field gets a 254-character user data source and is bound to it, so later
            ' code can read the year through UserDataSources ("txtano").
            oForm.DataSources.UserDataSources.Add("txtano", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            Dim oEdit As SAPbouiCOM.EditText
            oEdit = oForm.Items.Item("txtano").Specific
            oEdit.DataBind.SetBound(True, "", "txtano")

            oForm.Title = "Corrige Prod. Terminados"

            'Codigo para sacar las sucursales del usuario.
            Dim oCmbSuc As SAPbouiCOM.ComboBox = oForm.Items.Item("cmbranch").Specific
            Dim oDS As New System.Data.DataTable
            Dim intI As Integer
            ' Each returned row must carry BPLId and NOMBRE columns: BPLId becomes the combo value
            ' and NOMBRE its description.
            oDS = OBJSCORE.GetSucursalesUsuario(UsuarioSap)

            For intI = 0 To oDS.Rows.Count - 1
                oCmbSuc.ValidValues.Add(oDS.Rows(intI).Item("BPLId").ToString, oDS.Rows(intI).Item("NOMBRE").ToString)
            Next intI

            ' The first branch is preselected only when the list is not empty, because selecting
            ' index 0 in an empty combo would fail.
            If oDS.Rows.Count > 0 Then oCmbSuc.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            oForm.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            ' Branch controls stay visible only when sBranchActivo is exactly "Y"; any other value
            ' hides both the label and the combo.
            If sBranchActivo <> "Y" Then
                oForm.Items.Item("txtSuc").Visible = False
                oForm.Items.Item("cmbranch").Visible = False
            End If
        Catch exc As Exception
            App.MessageBox("No se pudo Cargar Formulario" + vbNewLine + vbNewLine + exc.Message)
            Try
                ' Closing a form that was never created throws, and the empty Catch ignores that
                ' so the error message stays the only feedback.
                App.Forms.Item("frmcorpt").Close()
            Catch
            End Try
            Exit Sub
        End Try
        ' Focus and visibility are set only on the success path, after all items are configured.
        oForm.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        oForm.Visible = True

    End Sub

    ''' <summary>
    ''' The Boolean sw_error is returned through an implicit conversion to String, so callers
    ''' receive "True" when any lookup failed and "False" otherwise.
    ''' </summary>
    Private Function Valida_frmmntcor_datos(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As String

        Dim oForm As SAPbouiCOM.Form
        Dim sMsg As String = "Registros Actualizados"
        Dim oEdit As SAPbouiCOM.EditText

        Dim oEditanocog As SAPbouiCOM.EditText
        Dim vanocg As String
        Dim oEditcodite As SAPbouiCOM.EditText
        Dim vaitemcode As String
        Dim oEditbodega As SAPbouiCOM.EditText
        Dim vawarehouse As String

        oForm = App.Forms.Item(FormUID)
        oEditanocog = oForm.Items.Item("txtano").Specific
        vanocg = oEditanocog.String
        oEditcodite = oForm.Items.Item("txtitem").Specific
        vaitemcode = oEditcodite.String
        oEditbodega = oForm.Items.Item("txtbodega").Specific
        vawarehouse = oEditbodega.String

        ' Both shared flags are cleared first, so an error left over from an earlier validation
        ' does not persist.
        sw_modif = False
        sw_error = False

        oEditcodite = oForm.Items.Item("txtitem").Specific
        Dim oEditnomite As SAPbouiCOM.EditText
        oEditnomite = oForm.Items.Item("txtdescitm").Specific

        vaitemcode = oEditcodite.String
        ' Single quotes are doubled so an apostrophe in the code stays inside the SQL string
        ' literal.
        vaitemcode = Replace(vaitemcode, "'", "''")
        Dim oButdest As SAPbouiCOM.Button
        Dim odt As System.Data.DataTable
        ' When Motor is "SQL", the column name is used bare; for any other engine it is wrapped in
        ' double quotes as a quoted identifier.
        If Generales.Motor = "SQL" Then
            odt = OBJSCORE.GetUnaTabla("OITM", "ItemCode = '" & vaitemcode & "'")
        Else
            odt = OBJSCORE.GetUnaTabla("OITM", """ItemCode"" = '" & vaitemcode & "'")
        End If
        If odt.Rows.Count <> 0 Then
            ' On a match, the item description field is filled from ItemName.
            oEditnomite.String = odt.Rows(0).Item("ItemName")
            odt.Clear()
        Else
            App.MessageBox("Item no existe en Base de Datos")
            sw_error = True
        End If

        oEditbodega = oForm.Items.Item("txtbodega").Specific
        Dim oEditnombodeg As SAPbouiCOM.EditText
        oEditnombodeg = oForm.Items.Item("txtdescbod").Specific
        vawarehouse = oEditbodega.String
        vawarehouse = Replace(vawarehouse, "'", "''")
        ' The warehouse query always runs, but its result is checked only when CostoPorBodega is
        ' True; otherwise an unknown warehouse passes validation.
        If Generales.Motor = "SQL" Then
            odt = OBJSCORE.GetUnaTabla("OWHS", "WhsCode = '" & vawarehouse & "'")
        Else
            odt = OBJSCORE.GetUnaTabla("OWHS", """WhsCode"" = '" & vawarehouse & "'")
        End If
        If CostoPorBodega = True Then
            If odt.Rows.Count <> 0 Then
                oEditnombodeg.String = odt.Rows(0).Item("WhsName")
                odt.Clear()
            Else
                App.MessageBox("Bodega no existe en Base de Datos")
                sw_error = True
            End If
        End If

        Return sw_error
    End Function

    ''' <summary>
    ''' Returns whatever integer the chosen OBJSCORE update, delete or insert call returns.
    ''' </summary>
    Private Function Actualizar_frmmntcor(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer

        Dim oForm As SAPbouiCOM.Form
        Dim vanocg As String
        Dim vaitemcode As String
        Dim vawarehouse As String
        Dim vaorigen As String
        Dim vaestado As String
        Dim vadocentI As String
        Dim vamoneda As String
        Dim vasdounid As String
        Dim vacstouni As String
        Dim vatotcsto As String
        Dim vadisctb As String
        Dim vacstunco As String
        Dim vatotcstc As String
        Dim string_formateado As String
        Dim vaqtyrem As String
        Dim vacosrem As String
        Dim vatotrem As String
        Dim vaprcimp As String
        Dim vafeccom As String
        Dim vasituac As String
        Dim varemnac As String
        Dim vaqtynac As String
        Dim vacosnac As String
        Dim vatotnac As String
        Dim vaprcnac As String
        Dim vamonnac As String
        Dim vafecnac As String
        Dim vasitnac As String

        oForm = App.Forms.Item(FormUID)
        Dim odbds As SAPbouiCOM.UserDataSources
        odbds = oForm.DataSources.UserDataSources

        vanocg = odbds.Item("txtano").ValueEx
        vaitemcode = odbds.Item("txtitem").Value
        vawarehouse = odbds.Item("txtbodega").Value
        vaorigen = odbds.Item("txtorigen").Value
        vaestado = odbds.Item("txtestado").Value
        vadocentI = odbds.Item("txtremisi").ValueEx
        vamoneda = odbds.Item("txtmonimp").Value
        ' Val parses the text with '.' as the decimal point into a Double, and assigning that to a
        ' String formats it with the current culture, which the Replace then turns into the
        ' database's separator. For example, "12.5" gives 12.5 and then "12,5" under a comma
        ' culture, which becomes "12.5" when SepDecimal is "," and SepDecimalB1 is ".".
        string_formateado = Val(odbds.Item("txtsdounid").ValueEx)
        vasdounid = Replace(string_formateado, SepDecimal, SepDecimalB1)
        string_formateado = Val(odbds.Item("txtcstouni").ValueEx)
        vacstouni = Replace(string_formateado, SepDecimal, SepDecimalB1)
        string_formateado = Val(odbds.Item("txttotcsto").ValueEx)
        vatotcsto = Replace(string_formateado, SepDecimal, SepDecimalB1)
        string_formateado = Val(odbds.Item("txtdisctb").ValueEx)
        vadisctb = Replace(string_formateado, SepDecimal, SepDecimalB1)
        string_formateado = Val(odbds.Item("txtcstunco").ValueEx)
        vacstunco = Replace(string_formateado, SepDecimal, SepDecimalB1)
        string_formateado = Val(odbds.Item("txtTotcstc").ValueEx)
        vatotcstc = Replace(string_formateado, SepDecimal, SepDecimalB1)
        string_formateado = Val(odbds.Item("txtqtyrem").ValueEx)
        vaqtyrem = Replace(string_formateado, SepDecimal, SepDecimalB1)
        string_formateado = Val(odbds.Item("txtcosrem").ValueEx)
        vacosrem = Replace(string_formateado, SepDecimal, SepDecimalB1)
        string_formateado = Val(odbds.Item("txttotrem").ValueEx)
        vatotrem = Replace(string_formateado, SepDecimal, SepDecimalB1)
        string_formateado = Val(odbds.Item("txtprcimp").ValueEx)
        vaprcimp = Replace(string_formateado, SepDecimal, SepDecimalB1)
        vafeccom = odbds.Item("txtfeccom").Value

        vasituac = odbds.Item("txtsituac").Value

        varemnac = odbds.Item("txtremnac").ValueEx
        string_formateado = Val(odbds.Item("txtqtynac").ValueEx)
        vaqtynac = Replace(string_formateado, SepDecimal, SepDecimalB1)
        string_formateado = Val(odbds.Item("txtcosnac").ValueEx)
        vacosnac = Replace(string_formateado, SepDecimal, SepDecimalB1)
        string_formateado = Val(odbds.Item("txttotnac").ValueEx)
        vatotnac = Replace(string_formateado, SepDecimal, SepDecimalB1)
        string_formateado = Val(odbds.Item("txtprcnac").ValueEx)
        vaprcnac = Replace(string_formateado, SepDecimal, SepDecimalB1)
        vamonnac = odbds.Item("txtmonnac").Value
        vafecnac = odbds.Item("txtfecnac").Value
        ' When no "txtsitnac" data source exists, Item throws and the situation defaults to "1".
        Try
            vasitnac = odbds.Item("txtsitnac").ValueEx
        Catch
            vasitnac = "1"
        End Try
        Dim vafechanac As String
        Dim vafechacom As String
        Dim vacero As Integer = 0
        ' An empty date becomes an ODBC date literal for the last day of the form's year, so a
        ' year Y gives {d'Y-12-31'}; CInt throws if the year field is not numeric.
        If vafecnac = "" Then
            vafechanac = "{d'" + CInt(vanocg).ToString() + "-12-31'}"
        Else
            vafechanac = OBJSCORE.Getfecha(vafecnac)
        End If

        If vafeccom = "" Then
            vafechacom = "{d'" + CInt(vanocg).ToString() + "-12-31'}"
        Else
            vafechacom = OBJSCORE.Getfecha(vafeccom)
        End If

        ' Only text fields are escaped here; numeric fields already went through Val and cannot
        ' contain quotes.
        vaitemcode = Replace(vaitemcode, "'", "''")
        vawarehouse = Replace(vawarehouse, "'", "''")
        vaorigen = Replace(vaorigen, "'", "''")
        vaestado = Replace(vaestado, "'", "''")
        vamoneda = Replace(vamoneda, "'", "''")
        vasituac = Replace(vasituac, "'", "''")
        vamonnac = Replace(vamonnac, "'", "''")
        vasitnac = Replace(vasitnac, "'", "''")

        ' modo "M" updates and "X" deletes by item, warehouse and year; any other value inserts
        ' and also passes Version. The update and insert calls pass 0 as the second argument, and
        ' CInt on the year, txtremnac and txtremisi requires those fields to hold whole numbers.
        If modo = "M" Then
            Actualizar_frmmntcor = OBJSCORE.UpdateZCIN1(CInt(vanocg), vacero, vaitemcode, vawarehouse, vasdounid, vacstouni, vatotcsto, vaorigen, CInt(varemnac), vafechanac, vamonnac, vaqtynac, vacosnac, vaprcnac, vasitnac, CInt(vadocentI), vafechacom, vamoneda, vaqtyrem, vacosrem, vaprcimp, vasituac, vacstunco, vatotcstc, vadisctb, vaestado)
        ElseIf modo = "X" Then
            Actualizar_frmmntcor = OBJSCORE.DeleteZCIN1(vaitemcode, vawarehouse, CInt(vanocg))
        Else
            Actualizar_frmmntcor = OBJSCORE.InsertZCIN1(CInt(vanocg), vacero, vaitemcode, vawarehouse, vasdounid, vacstouni, vatotcsto, vaorigen, CInt(varemnac), vafechanac, vamonnac, vaqtynac, vacosnac, vaprcnac, vasitnac, CInt(vadocentI), vafechacom, vamoneda, vaqtyrem, vacosrem, vaprcimp, vasituac, vacstunco, vatotcstc, vadisctb, vaestado, Version)

        End If

    End Function

    ''' <summary>
    ''' Resets the entry fields to their defaults for a new record, leaving the year and warehouse
    ''' as they are; it returns no value.
    ''' </summary>
    Private Function Limpia_formulario_frmmntcor(ByVal FormUID) As Object
        Dim oForm As SAPbouiCOM.Form
        Dim oEdit As SAPbouiCOM.EditText
        Dim vano As Integer
        Dim vabodega As String
        oForm = App.Forms.Item(FormUID)
        Dim odbds As SAPbouiCOM.UserDataSources
        odbds = oForm.DataSources.UserDataSources

        ' The year is read so it can form the default dates below in day/month/year text.
        vano = odbds.Item("txtano").ValueEx
        vabodega = odbds.Item("txtbodega").Value
        ' Quantities, costs and document numbers go back to zero, origin to "N", and both
        ' situations to "1".
        odbds.Item("txtsdounid").ValueEx = 0
        odbds.Item("txtorigen").Value = "N"
        odbds.Item("txtestado").Value = " "
        odbds.Item("txtcstouni").ValueEx = 0
        odbds.Item("txttotcsto").ValueEx = 0
        odbds.Item("txtdisctb").ValueEx = 0
        odbds.Item("txtcstunco").ValueEx = 0
        odbds.Item("txtTotcstc").ValueEx = 0
        odbds.Item("txtremisi").ValueEx = 0
        odbds.Item("txtqtyrem").ValueEx = 0
        odbds.Item("txtcosrem").ValueEx = 0
        odbds.Item("txttotrem").ValueEx = 0
        odbds.Item("txtprcimp").ValueEx = 0
        odbds.Item("txtmonimp").ValueEx = 0
        odbds.Item("txtdocentI").ValueEx = 0
        ' Both dates default to 31 December of the form's year, the same day Actualizar_frmmntcor
        ' uses when a date field is empty.
        odbds.Item("txtfeccom").Value = "31/12/" & vano
        odbds.Item("txtsituac").Value = "1"
        odbds.Item("txtremnac").ValueEx = 0
        odbds.Item("txtqtynac").ValueEx = 0
        odbds.Item("txtcosnac").ValueEx = 0
        odbds.Item("txttotnac").ValueEx = 0

        odbds.Item("txtprcnac").ValueEx = 0
        odbds.Item("txtmonnac").Value = " "
        odbds.Item("txtfecnac").Value = "31/12/" & vano
        odbds.Item("txtsitnac").Value = "1"
        odbds.Item("txtdocentN").ValueEx = 0
    End Function
#End Region


End Class
