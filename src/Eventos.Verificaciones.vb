' Resets maintenance forms to their starting state, shows startup error messages by code, loads
' decimal separators and company settings into shared fields, checks that configuration rows
' exist, and merges balance rows into report tables in a set order. The methods share class-level
' state: Actualizo, modo and modulo track the edit mode of the open form, while SepDecimal,
' SepDecimalB1 and the gral_ fields hold company settings. Config_Decimales must run before
' Edita_Monto, because Edita_Monto splits and rejoins amounts using the two separators it sets.
' IncorporaSaldosC and IncorporaSaldosC_analiticos both read the shared dttSALDO table and differ
' only in their sort keys.
Partial Public Class Eventos

    ''' <summary>
    ''' The form is fetched by FormUID, but the branch is chosen by pVal.FormUID. The frmnulmnt and
    ''' frmlibmnt cases exit early. Every other UID, listed or not, runs the common tail, so that
    ''' form must contain cmdOK and txtano items. BubbleEvent is never changed.
    ''' </summary>
    Private Sub Resetea_Formulario(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim formulario As SAPbouiCOM.Form
        formulario = App.Forms.Item(FormUID)

        Select Case pVal.FormUID
            Case "frmnulmnt"
                formulario = App.Forms.Item(FormUID)
                Dim cmbOrigen As SAPbouiCOM.ComboBox
                cmbOrigen = DirectCast(formulario.Items.Item("cmborigen").Specific, SAPbouiCOM.ComboBox)
                Dim xDato As SAPbouiCOM.UserDataSources = formulario.DataSources.UserDataSources
                ' Defaults are written through the user data sources, so the bound controls show
                ' them. Origin goes back to "V", type to "1", and the observation to the fixed
                ' marker text.
                xDato.Item("cmborigen").Value = "V"
                xDato.Item("cmbtipo").Value = "1"
                xDato.Item("txtnumero").Value = ""
                xDato.Item("txtfecha").Value = ""
                xDato.Item("txtobserv").Value = "** N U L A **"

                xDato.Item("cmbindic").Value = ""
                xDato.Item("cmbprefijo").Value = ""

                ' Focus starts on the origin combo. Exit Sub skips the common tail, so this form's
                ' cmdOK caption and the Actualizo and modo flags keep their current values.
                cmbOrigen.Active = True
                Exit Sub
            Case "frmIPCmnt"
                formulario.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            Case "frmfacmnt"
                formulario = App.Forms.Item(FormUID)
                Dim xDato As SAPbouiCOM.UserDataSources = formulario.DataSources.UserDataSources
                xDato.Item("txtmoneda").Value = ""
                ' The factor is cleared with the number 0, unlike the text fields around it, which
                ' get empty strings.
                xDato.Item("txtfactor").Value = 0
                xDato.Item("txtdesc").Value = ""
                formulario.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            Case "frmmntcor"
                ' The form goes back to its first pane before the year field takes focus.
                formulario.PaneLevel = 1
                formulario.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            Case "frmcarpro"
                formulario.Items.Item("txtdesde").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            Case "frmlibmnt"
                Dim EditBox1 As SAPbouiCOM.EditText
                EditBox1 = DirectCast(formulario.Items.Item("txtano").Specific, SAPbouiCOM.EditText)
                ' The year defaults to the one before the current calendar year.
                EditBox1.String = Today.Year - 1

                Dim Matrix0 As SAPbouiCOM.Matrix
                Matrix0 = DirectCast(formulario.Items.Item("mtx").Specific, SAPbouiCOM.Matrix)
                Matrix0.Clear()

                ' Columns col1 to col6 are always removed, but col7 only when modulo is "AU". This
                ' check must stay before modulo is cleared further down.
                Matrix0.Columns.Remove("col1")
                Matrix0.Columns.Remove("col2")
                Matrix0.Columns.Remove("col3")
                Matrix0.Columns.Remove("col4")
                Matrix0.Columns.Remove("col5")
                Matrix0.Columns.Remove("col6")
                If modulo = "AU" Then
                    Matrix0.Columns.Remove("col7")
                End If
                ' The matrix and edit buttons are hidden and account entry is enabled again, so
                ' the form returns to its query-entry layout.
                formulario.Items.Item("mtx").Visible = False
                formulario.Items.Item("cmdnew").Visible = False
                formulario.Items.Item("cmddelete").Visible = False
                formulario.Items.Item("cmdver").Enabled = True
                formulario.Items.Item("txtcta").Enabled = True
                formulario.Items.Item("cmdcta").Visible = True
                formulario.DataSources.UserDataSources.Item("txtcta").Value = ""
                formulario.DataSources.UserDataSources.Item("txtdes").Value = ""
                formulario.Items.Item("cmddelete").Visible = False

                Dim oEditBox As SAPbouiCOM.EditText
                oEditBox = DirectCast(formulario.Items.Item("txtsala").Specific, SAPbouiCOM.EditText)
                oEditBox.String = ""

                Dim oEditBox2 As SAPbouiCOM.EditText
                oEditBox2 = DirectCast(formulario.Items.Item("txtsalc").Specific, SAPbouiCOM.EditText)
                oEditBox2.String = ""

                ' The shared flags are cleared, modulo included, so the col7 check above sees an
                ' empty module on the next reset unless modulo is set again first.
                Actualizo = False
                modo = ""
                modulo = ""

                formulario.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                Exit Sub
        End Select

        ' Common tail for forms that did not exit: the main button goes back to "Crear" and the
        ' mode flags are reset.
        Dim boton As SAPbouiCOM.Button
        boton = DirectCast(formulario.Items.Item("cmdOK").Specific, SAPbouiCOM.Button)
        boton.Caption = "Crear"
        Actualizo = False
        modo = ""
        formulario.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

    End Sub

    ''' <summary>
    ''' Maps a numeric error code to a message box with one "Ok" button. Codes 1 to 31 each name the
    ''' table or view that failed, with the same number shown in brackets. Any other code, zero or
    ''' negative included, shows the general module-initialisation error.
    ''' </summary>
    Private Sub despliega_mensaje(ByVal Numerror As Integer)
        Select Case Numerror
            Case 1
                App.MessageBox("(1) Error al crear tabla @ZHON1", 1, "Ok")
            Case 2
                App.MessageBox("(2) Error al crear tabla @ZIPC1", 1, "Ok")
            Case 3
                App.MessageBox("(3) Error al crear tabla @ZCLA1", 1, "Ok")
            Case 4
                App.MessageBox("(4) Error al poblar tabla @ZCLA1", 1, "Ok")
            Case 5
                App.MessageBox("(5) Error al Actualizar tabla @ZCLA1", 1, "Ok")
            Case 6
                App.MessageBox("(6) Error al crear tabla @ZWHS1", 1, "Ok")
            Case 7
                App.MessageBox("(7) Error al poblar tabla @ZWHS1", 1, "Ok")
            Case 8
                App.MessageBox("(8) Error al Actualizar tabla @ZWHS1", 1, "Ok")
            Case 9
                App.MessageBox("(9) Error al crear tabla @ZFOL1", 1, "Ok")
            Case 10
                App.MessageBox("(10) Error al poblar tabla @ZFOL1", 1, "Ok")
            Case 11
                App.MessageBox("(11) Error al Actualizar tabla @ZFOL1", 1, "Ok")
            Case 12
                App.MessageBox("(12) Error al crear tabla @ZTAX1", 1, "Ok")
            Case 13
                App.MessageBox("(13) Error al poblar tabla @ZTAX1", 1, "Ok")
            Case 14
                App.MessageBox("(14) Error al Actualizar tabla @ZTAX1", 1, "Ok")
            Case 15
                App.MessageBox("(15) Error al crear tabla @ZNUL1", 1, "Ok")
            Case 16
                App.MessageBox("(16) Error al crear tabla @ZCON1", 1, "Ok")
            Case 17
                App.MessageBox("(17) Error al crear Vista Certificados", 1, "Ok")
            Case 18
                App.MessageBox("(18) Error al crear Vista Libro Boletas", 1, "Ok")
            Case 19
                App.MessageBox("(19) Error al crear Vista Libro Ventas", 1, "Ok")
            Case 20
                App.MessageBox("(20) Error al crear Vista Libro Compras", 1, "Ok")
            Case 21
                App.MessageBox("(21) Error al crear Vista Libro Honorarios", 1, "Ok")
            Case 22
                App.MessageBox("(22) Error al crear Vista Comprobantes", 1, "Ok")
            Case 23
                App.MessageBox("(23) Error al crear Vista Balances", 1, "Ok")
            Case 24
                App.MessageBox("(24) Error al crear Vista Kardex", 1, "Ok")
            Case 25
                App.MessageBox("(25) Error al crear Tabla @ZLIB1", 1, "Ok")
            Case 26
                App.MessageBox("(26) Error al crear Vista Analisis", 1, "Ok")
            Case 27
                App.MessageBox("(27) Error al crear Tabla @ZSCH1", 1, "Ok")
            Case 28
                App.MessageBox("(28) Error al crear Vista AROPNFIL_V1", 1, "Ok")
            Case 29
                App.MessageBox("(29) Error al crear Vista APOPNFIL_V1", 1, "Ok")
            Case 30
                App.MessageBox("(30) Error al actualizar Busquedas en @ZSCH1", 1, "Ok")
            Case 31
                App.MessageBox("(31) Error al crear Vista GLANATRX_V1", 1, "Ok")
            Case Else
                App.MessageBox("Error Inicializar el Modulo", 1, "Ok")
        End Select

    End Sub

    ''' <summary>
    ''' Turns an amount from the runtime format into the company format. Valor is converted with the
    ''' current culture, split on SepDecimal, and rejoined with SepDecimalB1. For example, with
    ''' SepDecimal "." and SepDecimalB1 ",", 1234.5 becomes "1234.5", then parts "1234" and "5",
    ''' then "1234,5".
    ''' </summary>
    Private Function Edita_Monto(ByVal Valor As Decimal) As String
        Dim partes() As String = Valor.ToString.Split(SepDecimal)
        Dim entero, decimales As String
        ' When the string has no fractional part, this Replace result is returned instead. Valor
        ' is implicitly converted to a string here.
        Dim resultado As String = Replace(Valor, SepDecimal, SepDecimalB1)
        If partes.Length > 1 Then
            entero = partes(0)
            decimales = partes(1)
            Return entero & SepDecimalB1 & decimales
        Else
            Return resultado
        End If
    End Function

    Private Sub Config_Decimales()
        Dim cmpy As New DataTable
        Dim fecha As String = Today.Year
        Dim i As Integer

        Dim valor As String
        Dim str As System.Array
        ' Finds the runtime decimal separator by storing 1.5 in a String. Under a comma culture
        ' this gives "1,5", and splitting on "." yields one part, so SepDecimal becomes ",". Under
        ' a dot culture it gives "1.5", two parts, so SepDecimal becomes ".".
        valor = 1.5
        str = valor.ToString.Split(".")   ' coma es el separador que deseas
        If str.Length > 1 Then
            SepDecimal = "."
        Else
            SepDecimal = ","
        End If

        ' Company settings come from the first returned row, and SepDecimalB1 takes the company's
        ' Decsep. With no rows, the fallbacks are a comma separator, extended accounts "N", price
        ' system "N" and empty strings.
        cmpy = Consultas.GetCompanyName("")
        If cmpy.Rows.Count <> 0 Then
            SepDecimalB1 = cmpy.Rows(0)("Decsep").ToString
            uso_cuenta_ampliada = cmpy.Rows(0)("NewAcctDe").ToString
            gral_MainCurncy = cmpy.Rows(0)("MainCurncy").ToString
            gral_pricesys = cmpy.Rows(0)("PriceSys").ToString
            gral_CompnyName = cmpy.Rows(0)("CompnyName").ToString
            gral_RevOffice = cmpy.Rows(0)("RevOffice").ToString
            gral_manager = cmpy.Rows(0)("Manager").ToString
            gral_SysCurrncy = cmpy.Rows(0)("SysCurrncy").ToString
        Else
            SepDecimalB1 = ","
            uso_cuenta_ampliada = "N"
            gral_MainCurncy = ""
            gral_pricesys = "N"
            gral_CompnyName = ""
            gral_RevOffice = ""
            gral_manager = ""
            gral_SysCurrncy = ""
        End If
        ResultDt_XML = "N"
        ' The IFRS kardex type and multi-branch flag are read once here and kept in shared fields.
        gKardexIFRS = OBJSCORE.GetSiTipoKardexEsIFRS
        sBranchActivo = OBJSCORE.GetMultiBranchActivo

        Dim j As Integer = 0
        ' Holds three slots, indices 0 to 2. Only rows with DmcId 1, 2 or 3 are stored, in the
        ' order the query returns them. Unfilled slots stay 0, so if only DmcId 2 comes back the
        ' array is {2, 0, 0}.
        arr_cuenta_ampliada = New Integer(2) {}
        If uso_cuenta_ampliada = "Y" Then
            cmpy = Consultas.GetPrioridad_Cuentas_ampliada("")
            If cmpy.Rows.Count <> 0 Then
                For i = 0 To cmpy.Rows.Count - 1
                    If cmpy.Rows(i)("DmcId").ToString = 1 Or cmpy.Rows(i)("DmcId").ToString = 2 Or cmpy.Rows(i)("DmcId").ToString = 3 Then
                        arr_cuenta_ampliada(j) = cmpy.Rows(i)("DmcId").ToString
                        j = j + 1
                    End If
                Next
            End If
        End If

    End Sub


    ''' <summary>
    ''' Row "1" of the configuration must exist. If it is missing, the user is warned, gral_Diario
    ''' is set to "N" and False is returned. Otherwise gral_Diario takes U_LibExx.
    ''' </summary>
    Private Function Verifica_Configuracion() As Boolean
        Dim cmpy As New DataTable

        cmpy = OBJSCORE.GetConfig("1")
        If cmpy.Rows.Count = 0 Then
            App.MessageBox("Falta Configuración. Verifique ...", 1, "Ok", "", "")
            gral_Diario = "N"
            Return False
        End If
        gral_Diario = cmpy.Rows(0)("U_LibExx").ToString
        Return True

    End Function

    ''' <summary>
    ''' Uses the same query, messages and gral_Diario side effect as Verifica_Configuracion, for the
    ''' books forms.
    ''' </summary>
    Private Function Verifica_Configuracion_LIBROS() As Boolean
        Dim cmpy As New DataTable

        cmpy = OBJSCORE.GetConfig("1")
        If cmpy.Rows.Count = 0 Then
            App.MessageBox("Falta Configuración. Verifique ...", 1, "Ok", "", "")
            gral_Diario = "N"
            Return False
        End If
        gral_Diario = cmpy.Rows(0)("U_LibExx").ToString
        Return True

    End Function
    ''' <summary>
    ''' The result is stored in the shared DocVinculados field. The function itself returns Nothing,
    ''' so callers must read the field.
    ''' </summary>
    Public Function GetDocVinculados()
        DocVinculados = OBJSCORE.GetDocVinculados
        Return Nothing
    End Function
    Private Function Verifica_super_usuario(ByVal UsuarioSap As String) As Boolean

        Return OBJSCORE.superusuario(UsuarioSap)

    End Function
    ''' <summary>
    ''' Returns True only when GetZCLA returns at least one row.
    ''' </summary>
    Private Function Verifica_ZCLA() As Boolean

        Dim dt_resultado As DataTable

        dt_resultado = OBJSCORE.GetZCLA("")
        If dt_resultado.Rows.Count = 0 Then
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Appends every dttSALDO row to dtt by column position, so dttSALDO's columns must line up
    ''' with dtt's first columns. It then returns a new table with the same schema, in FormatCode,
    ''' CardCode, DocNum, Taxdate, DocDuedate order. The passed dtt is changed too: it gains the
    ''' rows and a sort on its DefaultView.
    ''' </summary>
    Private Function IncorporaSaldosC(ByVal dtt As DataTable) As DataTable

        Dim jA, jB As Integer
        Dim dttSALDOaux As New DataTable


        'Insertar saldos
        If dttSALDO.Rows.Count > 0 Then
            For jA = 0 To dttSALDO.Rows.Count - 1
                Dim dww As DataRow = dtt.NewRow
                For jB = 0 To dttSALDO.Columns.Count - 1
                    dww(jB) = dttSALDO.Rows(jA)(jB)
                Next
                dtt.Rows.Add(dww)
            Next
        End If
        'ordenar por cta
        Dim dw As DataView


        dw = dtt.DefaultView
        dw.Sort = "FormatCode,CardCode, DocNum, Taxdate, DocDuedate"
        ' Copy brings over both the schema and the rows. The rows are cleared next so they can be
        ' re-added in the view's sorted order.
        dttSALDOaux = dtt.Copy

        dttSALDOaux.Rows.Clear()
        For jA = 0 To dw.Count - 1
            Dim dwa As DataRow = dttSALDOaux.NewRow
            For jB = 0 To dttSALDOaux.Columns.Count - 1
                dwa(jB) = dw(jA)(jB)
            Next
            dttSALDOaux.Rows.Add(dwa)
        Next
        ' AcceptChanges marks every copied row as unchanged, so the result holds no pending
        ' additions.
        dttSALDOaux.AcceptChanges()
        Return dttSALDOaux

    End Function
    ''' <summary>
    ''' Works like IncorporaSaldosC, but sorts Taxdate before DocNum. For example, with DocNum 10
    ''' dated earlier than DocNum 9 for the same card, 10 comes first here while IncorporaSaldosC
    ''' lists 9 first.
    ''' </summary>
    Private Function IncorporaSaldosC_analiticos(ByVal dtt As DataTable) As DataTable

        Dim jA, jB As Integer
        Dim dttSALDOaux As New DataTable


        'Insertar saldos
        If dttSALDO.Rows.Count > 0 Then
            For jA = 0 To dttSALDO.Rows.Count - 1
                Dim dww As DataRow = dtt.NewRow
                For jB = 0 To dttSALDO.Columns.Count - 1
                    dww(jB) = dttSALDO.Rows(jA)(jB)
                Next
                dtt.Rows.Add(dww)
            Next
        End If
        'ordenar por cta
        Dim dw As DataView


        dw = dtt.DefaultView
        dw.Sort = "FormatCode,CardCode,Taxdate,DocNum, DocDuedate"
        dttSALDOaux = dtt.Copy

        dttSALDOaux.Rows.Clear()
        For jA = 0 To dw.Count - 1
            Dim dwa As DataRow = dttSALDOaux.NewRow
            For jB = 0 To dttSALDOaux.Columns.Count - 1
                dwa(jB) = dw(jA)(jB)
            Next
            dttSALDOaux.Rows.Add(dwa)
        Next
        dttSALDOaux.AcceptChanges()
        Return dttSALDOaux

    End Function

End Class
