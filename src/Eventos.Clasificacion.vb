' Loads two SAP Business One maintenance forms from .srf XML files, binds their matrices to the
' user tables @ZCLA1 and @ZFOL1, and fills the rows from those tables; it also saves edited
' classification rows and handles the folio form's OK button. Both loaders share two fields with
' the handlers: modo ("A" when the table had no rows, "M" otherwise), which picks the status-bar
' wording, and Actualizo, which makes the first OK click save and the second close.
' Carga_Clasificacion must run before Actualiza_Clasificacion, because it adds the @ZCLA1 data
' source that the save looks up.
Imports System.Xml

Partial Public Class Eventos

    Private Sub Carga_Clasificacion()
        Dim oXmlDoc As New Xml.XmlDocument
        Dim sPath As [String]
        Dim ofrmLib As SAPbouiCOM.Form
        Dim oDeta As SAPbouiCOM.IEditText
        Dim oIndxBra As SAPbouiCOM.Column
        Dim oColm2 As SAPbouiCOM.Column
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oColumn As SAPbouiCOM.Column
        Dim oColumns As SAPbouiCOM.Columns
        Dim oRecordSet1 As SAPbobsCOM.Recordset
        Dim oEdt1 As SAPbouiCOM.EditText
        Dim oEdt2 As SAPbouiCOM.EditText
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim oCombo2 As SAPbouiCOM.ComboBox
        Dim MDataTable As DataTable
        Dim MutiDatSource As SAPbouiCOM.DBDataSource
        Dim sCode As String
        Dim sCant As String
        Dim sNombre As String
        Dim sql As String
        Dim SQLWhs As String
        Dim sIndLib As String
        Dim oCompany As SAPbobsCOM.Company = diCnn
        Dim VCol As SAPbouiCOM.Column
        Dim VColC As SAPbouiCOM.Columns
        Dim i As Integer
        Dim j As Integer
        Dim asCode As String
        Dim oButton As SAPbouiCOM.Button
        'Comienzo Rutina de carga'es una clase
        Try
            'Load the XML File
            sPath = System.Windows.Forms.Application.StartupPath & "\frmclamnt.srf"
            ' If the .srf file is missing or is not valid XML, Load throws, and the outer Catch
            ' shows the message and tries to close any frmclamnt already open; that Close is
            ' wrapped so its own failure is ignored.
            oXmlDoc.Load(sPath)
            Try
                'Load the form to the SBO application in one batch
                App.LoadBatchActions(oXmlDoc.InnerXml)
            Catch ex As Exception
                ' A failure inside LoadBatchActions returns silently, without the message the
                ' outer Catch would show.
                Return
            End Try
            ofrmLib = App.Forms.Item("frmclamnt")
        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message, 1, "Ok", "", "")
            Try
                App.Forms.Item("frmclamnt").Close()
            Catch
            End Try
            Return
        End Try
        'RESCATA VECTOR DESTINOS
        Try
            ' GetZCLA("") is used here only to test whether any rows exist; the matrix itself is
            ' filled from the DBDataSource further down.
            MDataTable = OBJSCORE.GetZCLA("")
        Catch ex As Exception
            App.MessageBox("No se pudo cargar Bodegas", 1, "Ok", "", "")
            Return
        End Try

        ' With no rows, modo becomes "A" and cmdOK is disabled, so nothing can be saved from this
        ' form.
        If MDataTable.Rows.Count = 0 Then
            modo = "A"
            App.MessageBox("No Existen Indicadores definidos", 1, "Ok", "", "")
            App.Forms.Item("frmclamnt").Items.Item("cmdOK").Enabled = False
            Return
        End If
        'Verifica si existe la Empresa la Carga.
        oRecordSet1 = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        'CONFIGURACION PAIS

        Select Case Generales.Motor
            ' The query text depends on the database engine: HANA needs quoted identifiers and the
            ' schema name from Generales.BaseHANA.
            Case "SQL"
                sql = " select U_Ind_BRV FROM [@ZCON1]"
            Case "HANA"
                sql = " Select ""U_Ind_BRV"" FROM """ & Generales.BaseHANA & """.""@ZCON1"""
        End Select

        oRecordSet1.DoQuery(sql)
        ' EoF and BoF both true means the query returned no row, so there is no local
        ' configuration to read.
        If oRecordSet1.EoF And oRecordSet1.BoF Then
            App.MessageBox("Configuracion local no ingresada", 1, "Ok", "", "")
            Consultas.LiberarObjetos(oRecordSet1)
            Exit Sub
        End If

        ' Only the first @ZCON1 row is read; its U_Ind_BRV value is the Code left out of the
        ' matrix below.
        sIndLib = oRecordSet1.Fields.Item("U_Ind_BRV").Value

        modo = "M"
        ' The data source must be added before the columns are bound to "@ZCLA1", and
        ' Actualiza_Clasificacion looks it up later under the same name.
        MutiDatSource = ofrmLib.DataSources.DBDataSources.Add("@ZCLA1")
        oMatrix = ofrmLib.Items.Item("mtx").Specific
        oColumns = oMatrix.Columns
        oColumn = oMatrix.Columns.Item("col1")
        oColumn.DataBind.SetBound(True, "@ZCLA1", "Code")
        oColumn = oMatrix.Columns.Item("col2")
        oColumn.DataBind.SetBound(True, "@ZCLA1", "name")
        oColm2 = oMatrix.Columns.Item("col3")
        oColm2.DataBind.SetBound(True, "@ZCLA1", "U_Libro")
        ' col3 stores the one-letter code (C, H or N) in U_Libro, while DisplayDesc shows the
        ' matching description to the user.
        oColm2.ValidValues.Add("C", "Libro de Compras")
        oColm2.ValidValues.Add("H", "Libro de Honorarios")
        oColm2.ValidValues.Add("N", "No Afecta Libro")
        oColm2.Editable = True
        oColm2.DisplayDesc = True

        oColumn = oColumns.Item("col4")
        oColumn.DataBind.SetBound(True, "@ZCLA1", "U_Clasif")
        oColumn.DisplayDesc = False
        oColumn.Editable = True
        ' Adds the values 1 to 99 with empty descriptions: i + 1 runs from 1 to 100 and the If
        ' drops 100, so at i = 98 it adds 99 and at i = 99 it adds nothing. DisplayDesc False
        ' shows the number itself.
        For i = 0 To 99
            If i + 1 < 100 Then oColumn.ValidValues.Add(i + 1, "")
        Next
        ' With bound columns, AddRow copies the record at the data source's current Offset into
        ' the new row, which is why Offset is set first. For example, with records A, BRV, C and
        ' sIndLib "BRV", the matrix ends with two rows, A and C.
        MutiDatSource.Query()
        For i = 0 To MutiDatSource.Size - 1
            MutiDatSource.Offset = i
            asCode = MutiDatSource.GetValue("Code", i).Trim
            If asCode = sIndLib Then
            Else
                oMatrix.AddRow(1)
            End If
        Next

        ' The caption and Actualizo = False put the form in its save-on-next-click state, the same
        ' two-step pattern that Admin_frmfolmnt uses.
        oButton = ofrmLib.Items.Item("cmdOK").Specific
        oButton.Caption = "Actualizar"
        Actualizo = False

        oMatrix.AutoResizeColumns()

        ofrmLib.Visible = True

    End Sub

    ''' <summary>
    ''' Reads each matrix row's code from col1 and its combo values from col3 and col4, calls
    ''' OBJSCORE.UpdateZCLA once per complete row, and sums the counts it returns. On the first
    ''' exception it stops and returns the total so far, so later rows are not sent.
    ''' </summary>
    Private Function Actualiza_Clasificacion(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim oOForm As SAPbouiCOM.Form = App.Forms.Item("frmclamnt")
        Dim oMatrix As SAPbouiCOM.Matrix
        oMatrix = oOForm.Items.Item("mtx").Specific
        ' DataSources.Item throws if Carga_Clasificacion has not added @ZCLA1 to this form.
        Dim oDBDSDetailH As SAPbouiCOM.DBDataSource = oOForm.DataSources.DBDataSources.Item("@ZCLA1")

        Dim oColm1 As SAPbouiCOM.Column
        Dim oColm2 As SAPbouiCOM.Column
        Dim oColm3 As SAPbouiCOM.Column
        Dim oColm4 As SAPbouiCOM.Column
        Dim oEdt1 As SAPbouiCOM.EditText
        Dim oEdt2 As SAPbouiCOM.EditText
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim oCombo2 As SAPbouiCOM.ComboBox
        Dim sCode As String
        Dim sName As String
        Dim sTip As String
        Dim sLibro As String
        Dim i As Integer
        Dim cant As Integer

        oColm1 = oMatrix.Columns.Item("col1")
        oColm2 = oMatrix.Columns.Item("col2")
        oColm3 = oMatrix.Columns.Item("col3")
        oColm4 = oMatrix.Columns.Item("col4")

        oColm1.DataBind.SetBound(True, "@ZCLA1", "Code")
        oColm2.DataBind.SetBound(True, "@ZCLA1", "name")
        oColm3.DataBind.SetBound(True, "@ZCLA1", "U_Libro")
        oColm4.DataBind.SetBound(True, "@ZCLA1", "U_Clasif")

        ' Matrix cells are 1-based, so row i is read as Cells.Item(i + 1).
        For i = 0 To oMatrix.RowCount - 1
            oEdt1 = oColm1.Cells.Item(i + 1).Specific
            oEdt2 = oColm2.Cells.Item(i + 1).Specific
            oCombo = oColm3.Cells.Item(i + 1).Specific
            oCombo2 = oColm4.Cells.Item(i + 1).Specific
            ' A row with no book or classification chosen has nothing to save.
            If oCombo.Selected Is Nothing Or oCombo2.Selected Is Nothing Then Continue For

            sCode = oEdt1.String
            sName = oEdt2.String
            sLibro = oCombo.Selected.Value
            ' sTip is one of the values 1 to 99 added by Carga_Clasificacion, so CInt succeeds;
            ' for example "7" becomes 7.
            sTip = oCombo2.Selected.Value

            Try
                cant = cant + OBJSCORE.UpdateZCLA(sCode, sLibro, CInt(sTip))
            Catch ex As Exception
                Return cant
            End Try

        Next

        Return cant

    End Function

    ''' <summary>
    ''' Handles the cmdOK click on frmfolmnt and acts only after the click has been processed. On
    ''' the first click (Actualizo False) it saves through Actualiza_Folios, reports the count, sets
    ''' Actualizo and changes the caption to "OK"; on the next click it resets the flag and closes
    ''' the form.
    ''' </summary>
    Private Sub Admin_frmfolmnt(ByVal FormUID As Object, ByVal pVal As Object, ByVal BubbleEvent As Object)

        'Sino viene de un Menu
        If (pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK) And (pVal.ItemUID = "cmdOK") And (pVal.Before_Action = False) Then
            frm = App.Forms.Item("frmfolmnt")
            If Actualizo = True Then
                Actualizo = False
                frm.Close()
            Else
                If Actualizo = False Then
                    Dim resultado As Integer

                    resultado = Actualiza_Folios(FormUID, pVal, BubbleEvent)
                    'Este mensaje se adapta a la accion de habia ejecutado
                    Select Case modo
                        Case "A"
                            App.StatusBar.SetText("(" & resultado & ") Registro(s) Insertado(s)", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                        Case "M"
                            App.StatusBar.SetText("(" & resultado & ") Registro(s) Actualizado(s)", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                    End Select
                    Actualizo = True

                    Dim oButton As SAPbouiCOM.Button
                    oButton = frm.Items.Item("cmdOK").Specific
                    oButton.Caption = "OK"
                End If
            End If
        End If
    End Sub

    Private Sub Carga_Folios()
        Dim oXmlDoc As New Xml.XmlDocument
        Dim sPath As [String]
        Dim ofrmLib As SAPbouiCOM.Form
        Dim oDeta As SAPbouiCOM.IEditText
        Dim oIndxBra As SAPbouiCOM.Column
        Dim oColm2 As SAPbouiCOM.Column
        Dim oColm3 As SAPbouiCOM.Column
        Dim oColm4 As SAPbouiCOM.Column
        Dim oColm5 As SAPbouiCOM.Column
        Dim oColm6 As SAPbouiCOM.Column
        Dim oColm7 As SAPbouiCOM.Column
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oColumn As SAPbouiCOM.Column
        Dim oColumns As SAPbouiCOM.Columns
        Dim oColumns1 As SAPbouiCOM.Column
        Dim oRecordSet1 As SAPbobsCOM.Recordset
        Dim oEdt1 As SAPbouiCOM.EditText
        Dim oEdt2 As SAPbouiCOM.EditText
        Dim oEdt3 As SAPbouiCOM.EditText
        Dim oEdt4 As SAPbouiCOM.EditText
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim oCombo2 As SAPbouiCOM.ComboBox
        Dim oCombo3 As SAPbouiCOM.ComboBox
        Dim MDataTable As DataTable
        Dim DataTable2 As DataTable
        Dim MutiDatSource As SAPbouiCOM.DBDataSource
        Dim dsXML As SAPbouiCOM.UserDataSources
        Dim sCode As String
        Dim sCuenta As String
        Dim sCantidad As String
        Dim sNombre As String
        Dim sCorre As String
        Dim sBodC As String
        Dim sBodN As String
        Dim sStatus As String
        Dim sModelo As String
        Dim oItem1 As SAPbouiCOM.Item
        Dim oItem2 As SAPbouiCOM.Item
        Dim oItem3 As SAPbouiCOM.Item
        Dim oItem4 As SAPbouiCOM.Item
        Dim oChkbx1 As SAPbouiCOM.CheckBox
        Dim oCompany As SAPbobsCOM.Company = diCnn
        Dim VCol As SAPbouiCOM.Column
        Dim VColC As SAPbouiCOM.Columns
        Dim i As Integer
        Dim j As Integer
        Dim oButton As SAPbouiCOM.Button
        'Comienzo Rutina de carga'es una clase
        Try
            'Load the XML File
            sPath = System.Windows.Forms.Application.StartupPath & "\frmfolmnt.srf"
            oXmlDoc.Load(sPath)
            Try
                'Load the form to the SBO application in one batch
                App.LoadBatchActions(oXmlDoc.InnerXml)
            Catch ex As Exception
                ' This Close sits outside a nested Try, so if it throws, the outer Catch shows the
                ' load-failure message and tries the Close again inside its own guard.
                App.Forms.Item("frmfolmnt").Close()
                Return
            End Try
            ofrmLib = App.Forms.Item("frmfolmnt")
        Catch ex As Exception
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message, 1, "Ok", "", "")
            Try
                App.Forms.Item("frmfolmnt").Close()
            Catch
            End Try
            Return
        End Try
        'RESCATA VECTOR DESTINOS
        Try
            ' As in Carga_Clasificacion, the result is used only to check whether any folios
            ' exist.
            MDataTable = OBJSCORE.GetZFOL("")
        Catch ex As Exception
            App.MessageBox("No se pudo cargar Códigos de Impuestos", 1, "Ok", "", "")
            Return
        End Try

        If MDataTable.Rows.Count = 0 Then
            modo = "A"
            App.MessageBox("No Existen Folios Definidos", 1, "Ok", "", "")
            App.Forms.Item("frmfolmnt").Items.Item("cmdOK").Enabled = False
            Return
        End If
        modo = "M"
        MutiDatSource = ofrmLib.DataSources.DBDataSources.Add("@ZFOL1")

        dsXML = ofrmLib.DataSources.UserDataSources
        oMatrix = ofrmLib.Items.Item("mtx").Specific
        oColumn = oMatrix.Columns.Item("col1")
        oColm2 = oMatrix.Columns.Item("col2")
        oColm3 = oMatrix.Columns.Item("col3")
        oColm4 = oMatrix.Columns.Item("col4")
        oColm5 = oMatrix.Columns.Item("col5")
        oColm6 = oMatrix.Columns.Item("col6")

        oColumn.DataBind.SetBound(True, "@ZFOL1", "U_Tipo")
        oColm2.DataBind.SetBound(True, "@ZFOL1", "U_Descrip")
        oColm3.DataBind.SetBound(True, "@ZFOL1", "U_SerName")
        oColm4.DataBind.SetBound(True, "@ZFOL1", "U_FolPref")


        ' col5 is bound to a 254-character user data source instead of a table field, so table
        ' binding never fills it; the loop below sets it row by row.
        dsXML.Add("col5", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
        oColm5.DataBind.SetBound(True, "", "col5")

        oColm6.DataBind.SetBound(True, "@ZFOL1", "U_Status")

        ' The OWHS rows become col5's valid values after a leading "-1" for "No Asignada": each
        ' WhsCode is listed with its name cut to 30 characters, or "--" when the name is null.
        DataTable2 = OBJSCORE.GetUnaTabla("OWHS", "")

        oColm5.ValidValues.Add("-1", "No Asignada")
        Dim txt As String
        For i = 0 To DataTable2.Rows.Count - 1
            If IsDBNull(DataTable2.Rows(i).Item("WhsNAme")) Then
                txt = "--"
            Else
                txt = Left(DataTable2.Rows(i).Item("WhsNAme"), 30)
            End If
            oColm5.ValidValues.Add(DataTable2.Rows(i).Item("WhsCode").ToString, txt)
        Next
        MutiDatSource.Query()
        For i = 0 To MutiDatSource.Size - 1
            MutiDatSource.Offset = i

            ' AddRow copies the bound @ZFOL1 fields at the current Offset. GetLineData then loads
            ' that row into the data sources, col5's single user value is overwritten with the
            ' warehouse, and SetLineData writes it back into the row; the user source holds only
            ' one value, so it must be set row by row.
            oMatrix.AddRow(1)

            Dim sTp As String
            sTp = MutiDatSource.GetValue("U_WhsCode", i).ToString.Trim()

            oMatrix.GetLineData((i + 1))

            ' A blank or whitespace U_WhsCode maps to "-1". Any other value is used, trimmed of
            ' its padding, as a WhsCode from the OWHS list.
            If sTp = "" Then
                dsXML.Item("col5").Value = "-1"
            Else
                dsXML.Item("col5").Value = sTp
            End If
            oMatrix.SetLineData(i + 1)


        Next
        oButton = ofrmLib.Items.Item("cmdOK").Specific
        oButton.Caption = "Actualizar"
        Actualizo = False

        oMatrix.AutoResizeColumns()

        ' The form is shown only after every row has been added and the columns have been resized.
        ofrmLib.Visible = True

    End Sub

End Class
