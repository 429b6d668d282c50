' Opens the tax-code maintenance form and writes its edits back. Carga_Asig_Impuestos first uses
' DI API user-field metadata to confirm that @ZTAX1 has the two fields the form needs. It then
' loads the form from frmtaxmnt.srf, fills matrix mtxtax from @ZTAX1 and sets the shared fields
' modo and Actualizo. Actualiza_Impuestos must run only after that load, because it fetches the
' same form and the @ZTAX1 data source by name. It checks every column name in the matrix with
' valida_nombre_columna before sending any row to OBJSCORE.UpdateTaxCodes, so one bad name stops
' all updates.
Imports System
Imports SAPbouiCOM
Imports System.Xml
Imports System.Windows.Forms

Partial Public Class Eventos

    ''' <summary>
    ''' Exits without opening anything if either field check fails. Each check shows its own
    ''' message, and the Credito check runs only after the F3323 field is found.
    ''' </summary>
    Private Sub Carga_Asig_Impuestos()

        Dim XMLDoc As New XmlDocument
        Dim sPath As String

        Dim oForm As SAPbouiCOM.Form
        Dim ot1 As SAPbouiCOM.IEditText

        Dim oColumn As SAPbouiCOM.Column
        Dim oColumn1 As SAPbouiCOM.Column
        Dim oColumn2 As SAPbouiCOM.Column
        Dim oColumn3 As SAPbouiCOM.Column
        Dim oColumn4 As SAPbouiCOM.Column
        Dim oColumn5 As SAPbouiCOM.Column
        Dim oColumn6 As SAPbouiCOM.Column
        Dim oColumn7 As SAPbouiCOM.Column
        Dim oColumn8 As SAPbouiCOM.Column

        Dim oEdit As SAPbouiCOM.EditText
        Dim oEdit1 As SAPbouiCOM.EditText
        Dim oEdit2 As SAPbouiCOM.EditText
        Dim oEdit3 As SAPbouiCOM.EditText
        Dim oEdit4 As SAPbouiCOM.EditText
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim oCombo1 As SAPbouiCOM.ComboBox
        Dim oCombo2 As SAPbouiCOM.ComboBox

        Dim Code As String
        Dim Name As String
        Dim Lg_Rate As String
        Dim YN_Lc_fg As String
        Dim YN_Lh_fg As String
        Dim YN_Lv_fg As String
        Dim LName As String
        Dim ValF3323 As String
        Dim ValCredito As String

        Dim oTable As System.Data.DataTable
        Dim oDB As SAPbouiCOM.DBDataSource
        Dim I As Integer
        Dim oMatrix As SAPbouiCOM.Matrix

        If verfica_campo_F3323() = False Then
            Exit Sub
        End If

        If verfica_campo_Credito() = False Then
            Exit Sub
        End If

        Try
            ' The screen definition is read from the program's startup folder; a missing or
            ' malformed file throws here and lands in the outer Catch, which shows the exception
            ' text and exits.
            sPath = System.Windows.Forms.Application.StartupPath & "\frmtaxmnt.srf"
            XMLDoc.Load(sPath)
            Try
                ' If the batch load fails, the form may exist half-built, so it is closed before
                ' leaving. If that Close itself throws because no form by that name exists, the
                ' exception goes to the outer Catch below.
                App.LoadBatchActions(XMLDoc.InnerXml)
            Catch exception As System.Exception
                App.Forms.Item("frmtaxmnt").Close()
                Exit Sub
            End Try
            oForm = App.Forms.Item("frmtaxmnt")
        Catch s_e As System.Exception
            App.MessageBox("No se pudo Cargar Formulario" + vbNewLine + vbNewLine + s_e.Message, 1, "Ok", "", "")
            ' Close is wrapped and its error ignored because the form may never have been created.
            Try
                App.Forms.Item("frmtaxmnt").Close()
            Catch
            End Try
            Exit Sub
        End Try

        '-- verificar si ya existen datos guardados
        Try
            ' The returned table is used only to count codes; the matrix rows come from the @ZTAX1
            ' data source queried below, not from this table.
            oTable = OBJSCORE.GetTaxCodes("")
        Catch s_e As System.Exception
            App.MessageBox("No se pudo cargar Códigos de Impuestos", 1, "Ok", "", "")
            App.Forms.Item("frmtaxmnt").Close()
            Exit Sub
        End Try

        ' modo records which branch ran. With no codes the OK button is disabled and no data
        ' source is added, and Visible is set only in the Else branch.
        If oTable.Rows.Count = 0 Then
            modo = "A"
            App.MessageBox("No Existen Códigos de Impuestos Definidos", 1, "Ok", "", "")
            App.Forms.Item("frmtaxmnt").Items.Item("cmdOK").Enabled = False
        Else
            '-- Agregar los datos a la matrix
            modo = "M"
            ' The data source is added here and later looked up by the same name in
            ' Actualiza_Impuestos, which finds it only if this branch has run.
            oDB = oForm.DataSources.DBDataSources.Add("@ZTAX1")
            oMatrix = oForm.Items.Item("mtxtax").Specific
            oColumn = oMatrix.Columns.Item("col1")
            oColumn1 = oMatrix.Columns.Item("col2")
            oColumn2 = oMatrix.Columns.Item("col3")
            oColumn3 = oMatrix.Columns.Item("col4")
            oColumn4 = oMatrix.Columns.Item("col5")
            oColumn5 = oMatrix.Columns.Item("col6")
            oColumn6 = oMatrix.Columns.Item("col7")
            oColumn7 = oMatrix.Columns.Item("col8")
            oColumn8 = oMatrix.Columns.Item("col9")

            ' Columns col4, col5, col6 and col9 become Y/N combo columns: the stored value is Y or
            ' N while DisplayDesc shows Si or No. Actualiza_Impuestos reads Selected.Value, so it
            ' sends Y or N.
            oColumn3.ValidValues.Add("Y", "Si")
            oColumn3.ValidValues.Add("N", "No")
            oColumn3.DisplayDesc = True

            oColumn4.ValidValues.Add("Y", "Si")
            oColumn4.ValidValues.Add("N", "No")
            oColumn4.DisplayDesc = True

            oColumn5.ValidValues.Add("Y", "Si")
            oColumn5.ValidValues.Add("N", "No")
            oColumn5.DisplayDesc = True

            oColumn8.ValidValues.Add("Y", "Si")
            oColumn8.ValidValues.Add("N", "No")
            oColumn8.DisplayDesc = True

            ' Actualiza_Impuestos repeats this binding and reads cells by the same column IDs, so
            ' the two column-to-field lists must stay in step.
            oColumn.DataBind.SetBound(True, "@ZTAX1", "Code")
            oColumn1.DataBind.SetBound(True, "@ZTAX1", "U_name")
            oColumn2.DataBind.SetBound(True, "@ZTAX1", "U_Rate")
            oColumn3.DataBind.SetBound(True, "@ZTAX1", "U_Lc_fg")
            oColumn4.DataBind.SetBound(True, "@ZTAX1", "U_Lh_fg")
            oColumn5.DataBind.SetBound(True, "@ZTAX1", "U_Lv_fg")
            oColumn6.DataBind.SetBound(True, "@ZTAX1", "U_Lname")
            oColumn7.DataBind.SetBound(True, "@ZTAX1", "U_F3323")
            oColumn8.DataBind.SetBound(True, "@ZTAX1", "U_Credito")

            ' Query with no conditions loads every @ZTAX1 record; LoadFromDataSource then creates
            ' one matrix row per record, so five records give rows 1 to 5.
            oDB.Query()

            oMatrix.LoadFromDataSource()
            oMatrix.AutoResizeColumns()

            oForm.Visible = True
            Dim Boton As SAPbouiCOM.Button
            Boton = oForm.Items.Item("cmdOK").Specific
            ' The OK button is relabelled and Actualizo reset to False each time the form opens
            ' with data.
            Boton.Caption = "Actualizar"
            Actualizo = False
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 when a column name fails validation, otherwise the sum of the UpdateTaxCodes
    ''' results. For example, rows returning 0, 0 and 2 give 2, and a matrix with no rows returns 0.
    ''' </summary>
    Private Function Actualiza_Impuestos(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer

        Dim oColumn As SAPbouiCOM.Column
        Dim oColumn1 As SAPbouiCOM.Column
        Dim oColumn2 As SAPbouiCOM.Column
        Dim oColumn3 As SAPbouiCOM.Column
        Dim oColumn4 As SAPbouiCOM.Column
        Dim oColumn5 As SAPbouiCOM.Column
        Dim oColumn6 As SAPbouiCOM.Column
        Dim oColumn7 As SAPbouiCOM.Column
        Dim oColumn8 As SAPbouiCOM.Column

        Dim oEdit As SAPbouiCOM.EditText
        Dim oEdit1 As SAPbouiCOM.EditText
        Dim oEdit2 As SAPbouiCOM.EditText
        Dim oEdit3 As SAPbouiCOM.EditText
        Dim oEdit4 As SAPbouiCOM.EditText
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim oCombo1 As SAPbouiCOM.ComboBox
        Dim oCombo2 As SAPbouiCOM.ComboBox
        Dim oCombo3 As SAPbouiCOM.ComboBox
        Dim Code As String
        Dim Name As String
        Dim Lg_Rate As String
        Dim YN_Lc_fg As String
        Dim YN_Lh_fg As String
        Dim YN_Lv_fg As String
        Dim Lname As String
        Dim ValF3323 As String
        Dim ValCredito As String

        Dim ErrCod As Integer

        Dim Contador As Integer
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix

        oForm = App.Forms.Item("frmtaxmnt")
        oMatrix = oForm.Items.Item("mtxtax").Specific

        '-- Agregar los datos a la matrix
        Dim oDB As SAPbouiCOM.DBDataSource
        oDB = oForm.DataSources.DBDataSources.Item("@ZTAX1")

        oColumn = oMatrix.Columns.Item("col1")
        oColumn1 = oMatrix.Columns.Item("col2")
        oColumn2 = oMatrix.Columns.Item("col3")
        oColumn3 = oMatrix.Columns.Item("col4")
        oColumn4 = oMatrix.Columns.Item("col5")
        oColumn5 = oMatrix.Columns.Item("col6")
        oColumn6 = oMatrix.Columns.Item("col7")
        oColumn7 = oMatrix.Columns.Item("col8")
        oColumn8 = oMatrix.Columns.Item("col9")

        oColumn.DataBind.SetBound(True, "@ZTAX1", "Code")
        oColumn1.DataBind.SetBound(True, "@ZTAX1", "U_name")
        oColumn2.DataBind.SetBound(True, "@ZTAX1", "U_Rate")
        oColumn3.DataBind.SetBound(True, "@ZTAX1", "U_Lc_fg")
        oColumn4.DataBind.SetBound(True, "@ZTAX1", "U_Lh_fg")
        oColumn5.DataBind.SetBound(True, "@ZTAX1", "U_Lv_fg")
        oColumn6.DataBind.SetBound(True, "@ZTAX1", "U_Lname")
        oColumn7.DataBind.SetBound(True, "@ZTAX1", "U_F3323")
        oColumn8.DataBind.SetBound(True, "@ZTAX1", "U_Credito")

        ' The first pass validates every U_Lname cell before any update, so a bad name on the last
        ' row still blocks all rows. Matrix cells are numbered from 1, hence Contador + 1.
        For Contador = 0 To oMatrix.RowCount - 1
            oEdit3 = oColumn6.Cells.Item(Contador + 1).Specific
            Lname = oEdit3.String
            If valida_nombre_columna(Lname) Then
                ErrCod = 0
            Else
                App.MessageBox("Nombre de columna : [" + Lname + "] no es Válido. Verifique...", 1, "Ok", "", "")
                ErrCod = -1
                Exit For
            End If
        Next

        ' ErrCod is -1 only when set by the loop above; otherwise it is 0 here, so the update sum
        ' starts from zero.
        If ErrCod = -1 Then
            Actualiza_Impuestos = ErrCod
            Exit Function
        End If

        For Contador = 0 To oMatrix.RowCount - 1

            oEdit = oColumn.Cells.Item(Contador + 1).Specific ' Taxcode
            oEdit1 = oColumn1.Cells.Item(Contador + 1).Specific 'Description
            oEdit2 = oColumn2.Cells.Item(Contador + 1).Specific 'Rate
            oCombo = oColumn3.Cells.Item(Contador + 1).Specific 'SL=R
            oCombo1 = oColumn4.Cells.Item(Contador + 1).Specific 'P&G=H
            oCombo2 = oColumn5.Cells.Item(Contador + 1).Specific 'B/S=V
            oEdit3 = oColumn6.Cells.Item(Contador + 1).Specific 'Columnname
            oEdit4 = oColumn7.Cells.Item(Contador + 1).Specific 'Valor F3323
            oCombo3 = oColumn8.Cells.Item(Contador + 1).Specific 'Credito

            ' Values come from the cells' displayed strings, not from oDB, so edits typed into the
            ' matrix are sent without flushing the data source first.
            Code = oEdit.String
            Name = oEdit1.String
            Lg_Rate = oEdit2.String
            YN_Lc_fg = oCombo.Selected.Value
            YN_Lh_fg = oCombo1.Selected.Value
            YN_Lv_fg = oCombo2.Selected.Value
            Lname = oEdit3.String
            ValF3323 = oEdit4.String
            ValCredito = oCombo3.Selected.Value

            Try
                ' The fifth argument is always the literal N. Each row's result is added into
                ' ErrCod, so the returned total reflects all rows sent.
                ErrCod = ErrCod + OBJSCORE.UpdateTaxCodes(Code, YN_Lc_fg, YN_Lh_fg, YN_Lv_fg, "N", Lname, ValF3323, ValCredito)
            Catch ex As System.Exception
                ' An exception stops the loop. Rows already sent stay sent, later rows are
                ' skipped, and the total so far is returned.
                Actualiza_Impuestos = ErrCod
                Exit Function
            End Try
        Next
        Actualiza_Impuestos = ErrCod
    End Function

    ''' <summary>
    ''' Returns False at the first listed character found anywhere in the name, the first one
    ''' included. An empty name contains none of them and returns True.
    ''' </summary>
    Private Function valida_nombre_columna(ByVal nombre As String) As Boolean

        ' Each call tests one character, so the order only decides which check returns first; the
        ' result is the same in any order. For example, IVA_19 returns True and IVA-19 returns
        ' False at the hyphen check. A name of Nothing throws at this first call instead of
        ' returning.
        If nombre.IndexOfAny(".") >= 0 Then Return False
        If nombre.IndexOfAny(",") >= 0 Then Return False
        If nombre.IndexOfAny(" ") >= 0 Then Return False
        If nombre.IndexOfAny("@") >= 0 Then Return False
        If nombre.IndexOfAny("%") >= 0 Then Return False
        If nombre.IndexOfAny("-") >= 0 Then Return False
        If nombre.IndexOfAny("'") >= 0 Then Return False
        If nombre.IndexOfAny("/") >= 0 Then Return False
        If nombre.IndexOfAny("!") >= 0 Then Return False
        If nombre.IndexOfAny("¡") >= 0 Then Return False
        If nombre.IndexOfAny("""") >= 0 Then Return False
        If nombre.IndexOfAny("?") >= 0 Then Return False
        If nombre.IndexOfAny("¿") >= 0 Then Return False
        If nombre.IndexOfAny("*") >= 0 Then Return False
        If nombre.IndexOfAny("+") >= 0 Then Return False
        If nombre.IndexOfAny("]") >= 0 Then Return False
        If nombre.IndexOfAny("[") >= 0 Then Return False
        If nombre.IndexOfAny("(") >= 0 Then Return False
        If nombre.IndexOfAny(")") >= 0 Then Return False
        If nombre.IndexOfAny("{") >= 0 Then Return False
        If nombre.IndexOfAny("}") >= 0 Then Return False
        If nombre.IndexOfAny("#") >= 0 Then Return False
        If nombre.IndexOfAny("=") >= 0 Then Return False
        If nombre.IndexOfAny(":") >= 0 Then Return False
        If nombre.IndexOfAny(";") >= 0 Then Return False
        If nombre.IndexOfAny("<") >= 0 Then Return False
        If nombre.IndexOfAny(">") >= 0 Then Return False

        Return True
    End Function
    Private Function verfica_campo_F3323() As Boolean
        Dim I, ErrCode As Integer

        I = 0
        With Eventos.diCnn
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
            oUserFieldsMD = .GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            Try
                ' Each metadata object is released before the next one, as the DI API takes no
                ' other metadata change while one is held.
                Consultas.LiberarObjetos(oUserFieldsMD)
                oUserFieldsMD = .GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                Exit Function
            End Try

            ' A fresh metadata object is taken for the lookup and is released on both branches
            ' before returning.
            Consultas.LiberarObjetos(oUserFieldsMD)
            oUserFieldsMD = .GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            If Not oUserFieldsMD.GetByKey("@ZTAX1", 8) Then

                Consultas.LiberarObjetos(oUserFieldsMD)
                App.MessageBox("No existe campo 'U_F3323' (ZTAX1)," + vbNewLine & " Ejecute opcion 'Crear y Verif. tablas'" + vbNewLine, 1, "Ok", "", "")
                Return False
            Else
                Consultas.LiberarObjetos(oUserFieldsMD)
                Return True
            End If
        End With
    End Function

    ''' <summary>
    ''' Follows the same steps as verfica_campo_F3323, but looks up field number 9 and names
    ''' U_Credito in its message. It also returns False through Exit Function when fetching the
    ''' metadata object throws.
    ''' </summary>
    Private Function verfica_campo_Credito() As Boolean
        Dim I, ErrCode As Integer

        I = 0
        With Eventos.diCnn
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
            oUserFieldsMD = .GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            Try
                Consultas.LiberarObjetos(oUserFieldsMD)
                oUserFieldsMD = .GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                Exit Function
            End Try

            Consultas.LiberarObjetos(oUserFieldsMD)
            oUserFieldsMD = .GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' The lookup object is released on both branches before the result is returned.
            If Not oUserFieldsMD.GetByKey("@ZTAX1", 9) Then

                Consultas.LiberarObjetos(oUserFieldsMD)
                App.MessageBox("No existe campo 'U_Credito' (ZTAX1)," + vbNewLine & " Ejecute opcion 'Crear y Verif. tablas'" + vbNewLine, 1, "Ok", "", "")
                Return False
            Else
                Consultas.LiberarObjetos(oUserFieldsMD)
                Return True
            End If
        End With
    End Function

End Class
