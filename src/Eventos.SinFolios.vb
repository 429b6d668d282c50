' Opens and drives an SAP Business One form that lists documents for a chosen type and date range
' and lets the user set prefix, folio and classification on them. Carga_Sin_Folios loads the form
' layout from a .srf file next to the executable, registers the user data sources, fills the
' combos and binds the controls. Carga_Buscar asks OBJSCORE.GetSinFolios for rows and appends them
' to the matrix through the shared user data sources col1 to col10. Actualizar_Sin_Folios reads
' the matrix back row by row and sends each row that has both a prefix and a folio to
' OBJSCORE.UpdateFoliosConBO. Both later functions find the form by the unique ID "frmdsfmnt", so
' Carga_Sin_Folios must have opened it first.
Imports System.Xml
Imports System.Data.SqlClient
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Threading.Thread

Partial Public Class Eventos

    Private Sub Carga_Sin_Folios()
        Dim oXMLDocumento As New XmlDocument
        Dim RUTA_SRF As String
        Dim oForm As SAPbouiCOM.Form
       
        Try
            RUTA_SRF = System.Windows.Forms.Application.StartupPath & "\frmdsfmnt.srf"

            oXMLDocumento.Load(RUTA_SRF)
            Try
                ' Any failure while loading the layout ends the method silently, with no message
                ' box, unlike the outer handler below.
                App.LoadBatchActions(oXMLDocumento.InnerXml)
            Catch ex As Exception
                Exit Sub
            End Try

            ' This ID must match the form uid in the .srf file, and Carga_Buscar and
            ' Actualizar_Sin_Folios look the form up by the same string.
            oForm = App.Forms.Item("frmdsfmnt")
            ' The data sources must exist before the SetBound calls below refer to them by name,
            ' and Carga_Buscar writes each result row into them.
            oForm.DataSources.UserDataSources.Add("txtdesde", BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("txthasta", BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("col1", BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("col2", BoDataType.dt_SHORT_NUMBER, 254)
            oForm.DataSources.UserDataSources.Add("col3", BoDataType.dt_SHORT_NUMBER, 254)
            oForm.DataSources.UserDataSources.Add("col4", BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("col5", BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("col6", BoDataType.dt_LONG_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("col7", BoDataType.dt_SUM, 254)
            oForm.DataSources.UserDataSources.Add("col8", BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("col9", BoDataType.dt_SHORT_NUMBER, 254)
            oForm.DataSources.UserDataSources.Add("col10", BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("chkbox", BoDataType.dt_SHORT_TEXT, 254)


        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message, 1, "Ok", "", "")
            ' oForm is still Nothing if the failure happens before the form lookup, so Close is
            ' attempted only once the form was obtained.
            If oForm IsNot Nothing Then oForm.Close()
            Exit Sub
        End Try
        ' From here on the code runs outside any handler, so an exception propagates to the
        ' caller.
        Dim cmbtipo As SAPbouiCOM.ComboBox

        cmbtipo = oForm.Items.Item("cmbtipo").Specific
        cmbtipo.ValidValues.Add("1", "Factura Anticipo Deudor")
        cmbtipo.ValidValues.Add("2", "Factura Acreedor")
        cmbtipo.ValidValues.Add("3", "Factura Anticipo Acreedor")
        cmbtipo.ValidValues.Add("4", "Nota Crédito Acreedor")
        cmbtipo.ValidValues.Add("5", "Honorarios Acreedor")
        ' A default selection makes sure cmbtipo.Selected is not Nothing when the first search
        ' reads its value.
        cmbtipo.Select("1", BoSearchKey.psk_ByValue)
        

        Dim txtDesde As EditText = oForm.Items.Item("txtdesde").Specific
        txtDesde.DataBind.SetBound(True, "", "txtdesde")
        ' SAP date fields take their value as yyyyMMdd, and both bounds start at today, so the
        ' first search covers a single day.
        txtDesde.Value = Format(Today, "yyyyMMdd")

        Dim txtHasta As EditText = oForm.Items.Item("txthasta").Specific
        txtHasta.DataBind.SetBound(True, "", "txthasta")
        txtHasta.Value = Format(Today, "yyyyMMdd")

        Dim Matriz As Matrix = oForm.Items.Item("mtx").Specific
        Dim Cols1, Cols2, Cols3, Cols4, Cols5, Cols6, Cols7, Cols8, Cols9, Cols10 As SAPbouiCOM.Column

        Cols1 = Matriz.Columns.Item("col1")
        Cols2 = Matriz.Columns.Item("col2")
        Cols3 = Matriz.Columns.Item("col3")
        Cols4 = Matriz.Columns.Item("col4")
        Cols5 = Matriz.Columns.Item("col5")
        Cols6 = Matriz.Columns.Item("col6")
        Cols7 = Matriz.Columns.Item("col7")
        Cols8 = Matriz.Columns.Item("col8")
        Cols9 = Matriz.Columns.Item("col9")
        Cols10 = Matriz.Columns.Item("col10")
      
        Cols1.DataBind.SetBound(True, "", "col1")
        Cols2.DataBind.SetBound(True, "", "col2")
        Cols3.DataBind.SetBound(True, "", "col3")
        Cols4.DataBind.SetBound(True, "", "col4")
        Cols5.DataBind.SetBound(True, "", "col5")
        Cols6.DataBind.SetBound(True, "", "col6")
        Cols7.DataBind.SetBound(True, "", "col7")
        Cols8.DataBind.SetBound(True, "", "col8")
        Cols9.DataBind.SetBound(True, "", "col9")
        Cols10.DataBind.SetBound(True, "", "col10")

        ' The cells show the classification Name and not its Code.
        Cols10.DisplayDesc = True

        Dim DT As Data.DataTable
        DT = OBJSCORE.GetZCLA("")


        ' With no classifications the column is read-only and gets no valid values at all.
        If DT.Rows.Count = 0 Then
            Matriz.Columns.Item("col10").Editable = False
        Else
            ' "##" marks no classification: Carga_Buscar puts it in place of a blank CLASIF, and
            ' Actualizar_Sin_Folios turns it back into an empty string.
            Cols10.ValidValues.Add("##", "Sin Indicador")
            For i As Integer = 0 To DT.Rows.Count - 1
                Cols10.ValidValues.Add(DT.Rows(i).Item("Code"), DT.Rows(i).Item("Name"))
            Next
        End If


        Dim chksin As SAPbouiCOM.CheckBox = oForm.Items.Item("chksin").Specific
        chksin.DataBind.SetBound(True, "", "chkbox")
        ' The checkbox stores "Y" or "N" in the chkbox data source, while Carga_Buscar reads its
        ' Checked property.
        chksin.ValOff = "N"
        chksin.ValOn = "Y"

        Dim oBtn As SAPbouiCOM.Button

        oBtn = oForm.Items.Item("cmdOK").Specific
        oBtn.Caption = "Actualizar"


        oForm.Visible = True
    End Sub


    ''' <summary>
    ''' Returns 0 when nothing is found; when rows are added it ends without a Return, so it also
    ''' yields the default 0.
    ''' </summary>
    Private Function Carga_Buscar(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer

        Dim oForm As SAPbouiCOM.Form
        oForm = App.Forms.Item("frmdsfmnt")

        Dim Cols1, Cols2, Cols3, Cols4, Cols5, Cols6, Cols7, Cols8, Cols9, Cols10 As SAPbouiCOM.Column


        Dim cmbtipo As SAPbouiCOM.ComboBox = oForm.Items.Item("cmbtipo").Specific

        Dim txtDesde As EditText = oForm.Items.Item("txtdesde").Specific
        Dim txtHasta As EditText = oForm.Items.Item("txthasta").Specific

        Dim chksin As SAPbouiCOM.CheckBox = oForm.Items.Item("chksin").Specific
        Dim tipo As String
        Dim desde As String
        Dim hasta As String
        Dim ch As Boolean

        tipo = cmbtipo.Selected.Value
        desde = txtDesde.String
        hasta = txtHasta.String
        ch = chksin.Checked

        Dim Matriz As Matrix = oForm.Items.Item("mtx").Specific

        ' Results of an earlier search are dropped, so repeated searches do not pile up rows.
        Matriz.Clear()

        Cols1 = Matriz.Columns.Item("col1")
        Cols2 = Matriz.Columns.Item("col2")
        Cols3 = Matriz.Columns.Item("col3")
        Cols4 = Matriz.Columns.Item("col4")
        Cols5 = Matriz.Columns.Item("col5")
        Cols6 = Matriz.Columns.Item("col6")
        Cols7 = Matriz.Columns.Item("col7")
        Cols8 = Matriz.Columns.Item("col8")
        Cols9 = Matriz.Columns.Item("col9")
        Cols10 = Matriz.Columns.Item("col10")

        Dim dt As Data.DataTable
        ' The dates are read through the String property, in display form, and converted by
        ' Getfecha before the query.
        dt = OBJSCORE.GetSinFolios(tipo, ch, OBJSCORE.Getfecha(desde), OBJSCORE.Getfecha(hasta))
        If dt.Rows.Count <> 0 Then
            ' Freezing stops the form from redrawing after each added row.
            oForm.Freeze(True)
            For i As Integer = 0 To dt.Rows.Count - 1
                ' Each row is staged in the user data sources and then copied into the matrix by
                ' AddRow; because the matrix was cleared, rows land at positions 1 to n.
                oForm.DataSources.UserDataSources.Item("col1").Value = dt.Rows(i).Item("TIPO").ToString
                oForm.DataSources.UserDataSources.Item("col2").Value = dt.Rows(i).Item("DOCUM").ToString
                oForm.DataSources.UserDataSources.Item("col3").Value = dt.Rows(i).Item("DocEntry").ToString
                oForm.DataSources.UserDataSources.Item("col4").Value = CStr(dt.Rows(i).Item("FECHA"))
                oForm.DataSources.UserDataSources.Item("col5").Value = dt.Rows(i).Item("RUT").ToString
                oForm.DataSources.UserDataSources.Item("col6").Value = dt.Rows(i).Item("DESCRIPCION").ToString
                oForm.DataSources.UserDataSources.Item("col7").Value = Edita_Monto(CDec(dt.Rows(i).Item("TOTAL")))
                oForm.DataSources.UserDataSources.Item("col8").Value = dt.Rows(i).Item("PREFIJO").ToString
                oForm.DataSources.UserDataSources.Item("col9").Value = dt.Rows(i).Item("FOLIO").ToString
                ' A blank or whitespace-only CLASIF, for example "  ", becomes "##", so the cell
                ' shows the "Sin Indicador" choice.
                If Trim(dt.Rows(i).Item("CLASIF").ToString) = "" Then dt.Rows(i).Item("CLASIF") = "##"
                oForm.DataSources.UserDataSources.Item("col10").Value = dt.Rows(i).Item("CLASIF").ToString
                Matriz.AddRow(1, i + 1)

            Next
            oForm.Freeze(False)


        Else
            App.MessageBox("No existen Registros para rango especificado", 1, "Ok", "", "")
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns the sum of the values that UpdateFoliosConBO gives back for the rows it processed;
    ''' rows that are skipped or throw add nothing.
    ''' </summary>
    Private Function Actualizar_Sin_Folios(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim oForm As SAPbouiCOM.Form
        Dim Cols1, Cols2, Cols3, Cols4, Cols5, Cols6, Cols7, Cols8, Cols9, Cols10 As SAPbouiCOM.Column

        oForm = App.Forms.Item("frmdsfmnt")
        Dim Matriz As Matrix = oForm.Items.Item("mtx").Specific
        Dim cmbtipo As SAPbouiCOM.ComboBox = oForm.Items.Item("cmbtipo").Specific

        Dim tipo As String = cmbtipo.Selected.Value

        Cols1 = Matriz.Columns.Item("col1")
        Cols2 = Matriz.Columns.Item("col2")
        Cols3 = Matriz.Columns.Item("col3")
        Cols4 = Matriz.Columns.Item("col4")
        Cols5 = Matriz.Columns.Item("col5")
        Cols6 = Matriz.Columns.Item("col6")
        Cols7 = Matriz.Columns.Item("col7")
        Cols8 = Matriz.Columns.Item("col8")
        Cols9 = Matriz.Columns.Item("col9")
        Cols10 = Matriz.Columns.Item("col10")

        Dim tp As String
        Dim numero, prefijo, Folios, Clasif As String
        Dim cant, contador As Integer

        Dim oTxtbox As EditText
        Dim oTxtbox8 As EditText
        Dim oTxtbox9 As EditText
        Dim oCmbBox10 As SAPbouiCOM.ComboBox
        cant = 0

        ' Matrix cells are 1-based, so with RowCount 3 the loop reads cells 1, 2 and 3.
        For g As Integer = 0 To Matriz.RowCount - 1
            oTxtbox = Cols3.Cells.Item(g + 1).Specific
            oTxtbox = Cols3.Cells.Item(g + 1).Specific
            ' numero is the DocEntry shown in col3, and it identifies the document to update.
            numero = oTxtbox.String

            oTxtbox8 = Cols8.Cells.Item(g + 1).Specific
            prefijo = oTxtbox8.String

            oTxtbox9 = Cols9.Cells.Item(g + 1).Specific
            Folios = oTxtbox9.String

            oCmbBox10 = Cols10.Cells.Item(g + 1).Specific
            ' Selected is Nothing when no value has been chosen in the cell, and this is read as
            ' no classification.
            Clasif = If(oCmbBox10.Selected Is Nothing, "", oCmbBox10.Selected.Value)
            If Clasif = "##" Then Clasif = ""

            ' A row is sent only when both prefix and folio are non-blank; for example, prefix "A"
            ' with an empty folio is skipped.
            If Trim(prefijo) <> "" And Trim(Folios) <> "" Then
                Try
                    ' A row whose update throws, including when DocEntry or folio is not an
                    ' integer, adds nothing to the count, and a message is shown.
                    cant += OBJSCORE.UpdateFoliosConBO(tipo, CInt(numero), prefijo, CInt(Folios), Clasif)

                Catch ex As Exception
                    cant += 0
                    App.MessageBox("No se pudo actualizar el documento " & numero & vbNewLine & vbNewLine & ex.Message, 1, "Ok", "", "")
                End Try

            End If
        Next
        ' The matrix is emptied after the update, so the user must search again to see the current
        ' state.
        Matriz.Clear()

        Return cant

    End Function

End Class
