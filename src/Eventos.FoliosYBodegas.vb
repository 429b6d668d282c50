' Maintains folio ranges, warehouses and taxes through SAPbouiCOM forms, reading and writing their
' matrix rows through OBJSCORE. Carga_Bodegas builds the warehouse form from its .srf file and
' binds its matrix to the @ZWHS1 table. The cmdOK click handlers then save the rows back. Each
' save walks the matrix row by row, hands the cell strings to an OBJSCORE update method and adds
' up the counts it returns. The handlers share the class-level frm, modo and Actualizo fields:
' modo, set when the form loads, chooses the "inserted" or "updated" status text, and Actualizo
' makes cmdOK save on one click and close the form on the next.
Imports System.Xml
Imports System.IO
Imports System.Data.SqlClient
Imports System.Threading

Partial Public Class Eventos

#Region "Variables Generales"

#End Region


    ''' <summary>
    ''' Returns the sum of the values UpdatezZFOL returns for the rows of the "mtx" matrix on
    ''' frmfolmnt, kept in the function-name variable, which starts at 0. For example, if three rows
    ''' each return 1 the result is 3, but if the second call throws, the loop stops there and 1 is
    ''' returned.
    ''' </summary>
    Private Function Actualiza_Folios(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim i As Integer
        Dim oForm As SAPbouiCOM.Form
        Dim mtx As SAPbouiCOM.Matrix
        Dim col_Ser As SAPbouiCOM.Column
        Dim col_Name As SAPbouiCOM.Column
        Dim col_Init As SAPbouiCOM.Column
        Dim col_Fin As SAPbouiCOM.Column
        Dim col_Tipo As SAPbouiCOM.Column
        Dim col_Sug As SAPbouiCOM.Column
        Dim oEditSer As SAPbouiCOM.EditText
        Dim oEditName As SAPbouiCOM.EditText
        Dim oEditInit As SAPbouiCOM.EditText
        Dim oEditFin As SAPbouiCOM.EditText
        Dim oCmbTipo As SAPbouiCOM.ComboBox
        Dim oEditSug As SAPbouiCOM.EditText

        Dim Series, Name, Init, Fin, Tipo, Sug As String
        oForm = App.Forms.Item("frmfolmnt")
        mtx = oForm.Items.Item("mtx").Specific


        col_Ser = mtx.Columns.Item("col1")
        col_Name = mtx.Columns.Item("col2")
        col_Init = mtx.Columns.Item("col3")
        col_Fin = mtx.Columns.Item("col4")
        col_Tipo = mtx.Columns.Item("col5")
        col_Sug = mtx.Columns.Item("col6")


        ' Matrix cells are 1-based, so the 0-based counter is offset by one; an empty matrix skips
        ' the loop and returns 0.
        For i = 0 To mtx.RowCount - 1
            oEditSer = col_Ser.Cells.Item(i + 1).Specific
            oEditName = col_Name.Cells.Item(i + 1).Specific
            oEditInit = col_Init.Cells.Item(i + 1).Specific
            oEditFin = col_Fin.Cells.Item(i + 1).Specific
            oCmbTipo = col_Tipo.Cells.Item(i + 1).Specific
            oEditSug = col_Sug.Cells.Item(i + 1).Specific

            Series = oEditSer.String
            Name = oEditName.String
            Init = oEditInit.String
            Fin = oEditFin.String

            ' A selection value of "-1" is sent as an empty Tipo; any other selected value is
            ' passed on as it is.
            If oCmbTipo.Selected.Value = "-1" Then
                Tipo = ""
            Else
                Tipo = oCmbTipo.Selected.Value
            End If

            Sug = oEditSug.String

            Try
                ' On an exception the rows after the failing one are not sent, and the caller only
                ' receives the count so far, with no message.
                Actualiza_Folios += OBJSCORE.UpdatezZFOL(Series, Init, Fin, Tipo, Sug)
            Catch ex As Exception
                Return Actualiza_Folios
            End Try

        Next

        Return Actualiza_Folios
    End Function

    ''' <summary>
    ''' The parameters are untyped, so pVal is used late-bound; only the after-action click of cmdOK
    ''' is handled.
    ''' </summary>
    Private Sub Admin_frmbodmnt(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And
            pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then


            frm = App.Forms.Item("frmbodmnt")

            ' True means the previous click already saved, so this click clears the flag and
            ' closes the form, leaving the next load to start in save state again.
            If Actualizo = True Then
                Actualizo = False
                frm.Close()
            Else
                If Actualizo = False Then
                    Dim mtx As SAPbouiCOM.Matrix
                    Dim i As Integer
                    i = Actualiza_Bodegas(FormUID, pVal, BubbleEvent)

                    ' modo comes from Carga_Bodegas: "A" when GetBodegas returned no rows, "M"
                    ' otherwise; any other value shows no status text.
                    Select Case modo
                        Case "A"
                            App.StatusBar.SetText("(" & i & ") Registro(s) Insertado(s)", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                        Case "M"
                            App.StatusBar.SetText("(" & i & ") Registro(s) Actualizado(s)", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                    End Select

                    ' Setting the flag and relabelling the button to "OK" makes the next cmdOK
                    ' click close the form instead of saving again.
                    Actualizo = True

                    Dim bt As SAPbouiCOM.Button
                    bt = frm.Items.Item("cmdOK").Specific
                    bt.Caption = "OK"
                Else
                End If
            End If
        Else
        End If
    End Sub

    Private Sub Carga_Bodegas()
        Dim XmlDoc As XmlDocument = New XmlDocument
        Dim Path As String
        Dim frm As SAPbouiCOM.Form
        Dim FormUID As String

        Try
            ' The form layout is read from frmbodmnt.srf in the application's startup folder, and
            ' LoadBatchActions creates the form from that XML.
            Path = System.Windows.Forms.Application.StartupPath & "\frmbodmnt.srf"
            XmlDoc.Load(Path)
            Try
                App.LoadBatchActions(XmlDoc.InnerXml)
            Catch ex As Exception
                ' If the batch load fails, the frmbodmnt form is closed and loading stops.
                frm = App.Forms.Item("frmbodmnt")
                App.Forms.Item("frmbodmnt").Close()
                Exit Sub
            End Try
            frm = App.Forms.Item("frmbodmnt")
        Catch ex As Exception
            ' The close is wrapped in an empty Catch, so a failing close is ignored after the
            ' message.
            App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message, 1, "Ok")
            Try
                App.Forms.Item("frmbodmnt").Close()
            Catch
            End Try
            Exit Sub
        End Try

        Dim Bodegas As System.Data.DataTable

        Try
            ' The row count of this table only decides the mode; the matrix itself is filled from
            ' the @ZWHS1 query further down.
            Bodegas = OBJSCORE.GetBodegas("")
        Catch
            App.MessageBox("No se pudo cargar Bodegas", 1, "Ok")
            Exit Sub
        End Try

        If Bodegas.Rows.Count = 0 Then

            ' With no warehouses the form is set to insert mode and cmdOK is disabled, so nothing
            ' can be saved.
            modo = "A"
            App.MessageBox("No Existen Bodegas definidas", 1, "Ok")
            App.Forms.Item("frmbodmnt").Items.Item("cmdOK").Enabled = False

        Else

            modo = "M"

            ' Binding each column to a field of @ZWHS1 lets LoadFromDataSource fill the matrix
            ' from Code, name, U_KardexFg and U_LvBodFg.
            Dim Dbs_Bodegas As SAPbouiCOM.DBDataSource = frm.DataSources.DBDataSources.Add("@ZWHS1")
            Dim mtx As SAPbouiCOM.Matrix = frm.Items.Item("mtx").Specific
            Dim col_Ser As SAPbouiCOM.Column = mtx.Columns.Item("col1")
            Dim col_Name As SAPbouiCOM.Column = mtx.Columns.Item("col2")
            Dim col_Kardex As SAPbouiCOM.Column = mtx.Columns.Item("col3")
            Dim col_LibCom As SAPbouiCOM.Column = mtx.Columns.Item("col4")

            col_Ser.DataBind.SetBound(True, "@ZWHS1", "Code")
            col_Name.DataBind.SetBound(True, "@ZWHS1", "name")
            col_Kardex.DataBind.SetBound(True, "@ZWHS1", "U_KardexFg")
            col_LibCom.DataBind.SetBound(True, "@ZWHS1", "U_LvBodFg")

            ' The flags are shown as Si/No because DisplayDesc is set, while the cell value stays
            ' Y or N, which Actualiza_Bodegas reads.
            col_Kardex.ValidValues.Add("Y", "Si")
            col_Kardex.ValidValues.Add("N", "No")
            col_Kardex.DisplayDesc = True

            col_LibCom.ValidValues.Add("Y", "Si")
            col_LibCom.ValidValues.Add("N", "No")
            col_LibCom.DisplayDesc = True

            ' Query with no conditions loads every row of @ZWHS1 into the data source before the
            ' matrix is filled.
            Dbs_Bodegas.Query()
            mtx.LoadFromDataSource()

            Dim bt As SAPbouiCOM.Button
            bt = frm.Items.Item("cmdOK").Specific
            ' The "Actualizar" caption and a false Actualizo put cmdOK in save state for
            ' Admin_frmbodmnt.
            bt.Caption = "Actualizar"
            Actualizo = False
            mtx.AutoResizeColumns()

            frm.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Sends each warehouse row's Code and its two Y/N flags to UpdateBodegas and returns the
    ''' summed results; as in Actualiza_Folios, the first exception ends the loop and returns the
    ''' partial sum.
    ''' </summary>
    Private Function Actualiza_Bodegas(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer

        Dim i As Integer

        Dim frmwhs As SAPbouiCOM.Form
        Dim mtx As SAPbouiCOM.Matrix
        Dim col_Ser As SAPbouiCOM.Column
        Dim col_Name As SAPbouiCOM.Column
        Dim col_Kardex As SAPbouiCOM.Column
        Dim col_LibCom As SAPbouiCOM.Column
        Dim oEditSer As SAPbouiCOM.EditText
        Dim oEditName As SAPbouiCOM.EditText
        Dim oCmbKardex As SAPbouiCOM.ComboBox
        Dim oCmbLibCom As SAPbouiCOM.ComboBox
        Dim Series, Name, Kardex, LibCom As String
        frmwhs = App.Forms.Item("frmbodmnt")
        mtx = frmwhs.Items.Item("mtx").Specific

        Dim Dbs_Bodegas As SAPbouiCOM.DBDataSource = frmwhs.DataSources.DBDataSources.Item("@ZWHS1")

        col_Ser = mtx.Columns.Item("col1")
        col_Name = mtx.Columns.Item("col2")
        col_Kardex = mtx.Columns.Item("col3")
        col_LibCom = mtx.Columns.Item("col4")

        ' Repeats the bindings made in Carga_Bodegas on the data source that Carga_Bodegas added
        ' to the form.
        col_Ser.DataBind.SetBound(True, "@ZWHS1", "Code")
        col_Name.DataBind.SetBound(True, "@ZWHS1", "name")
        col_Kardex.DataBind.SetBound(True, "@ZWHS1", "U_KardexFg")
        col_LibCom.DataBind.SetBound(True, "@ZWHS1", "U_LvBodFg")

        For i = 0 To mtx.RowCount - 1
            oEditSer = col_Ser.Cells.Item(i + 1).Specific
            oEditName = col_Name.Cells.Item(i + 1).Specific
            oCmbKardex = col_Kardex.Cells.Item(i + 1).Specific
            oCmbLibCom = col_LibCom.Cells.Item(i + 1).Specific
            Series = oEditSer.String
            Name = oEditName.String
            ' Selected.Value yields the stored Y or N code, not the Si/No description.
            Kardex = oCmbKardex.Selected.Value
            LibCom = oCmbLibCom.Selected.Value

            Try
                Actualiza_Bodegas += OBJSCORE.UpdateBodegas(Series, Kardex, LibCom)
            Catch ex As Exception
                Return Actualiza_Bodegas
            End Try
        Next

        Return Actualiza_Bodegas

    End Function

    ''' <summary>
    ''' Handles cmdOK on the tax form with the same save-then-close pattern; when at least one row
    ''' was saved, it also runs OBJSCORE.crea_vistas.
    ''' </summary>
    Private Sub Admin_frmtaxmnt(ByVal FormUID, ByVal pVal, ByVal BubbleEvent)
        If pVal.EventType = SAPbouiCOM.BoEventTypes.et_CLICK And
            pVal.ItemUID = "cmdOK" And pVal.Before_Action = False Then
            frm = App.Forms.Item("frmtaxmnt")

            If Actualizo = True Then
                Actualizo = False
                frm.Close()
            Else
                If Actualizo = False Then
                    Dim mtx As SAPbouiCOM.Matrix
                    Dim i As Integer

                    Try
                        i = Actualiza_Impuestos(FormUID, pVal, BubbleEvent)
                        If i > 0 Then

                            Try

                                ' The form UID and the active flag are shared fields through which
                                ' ProcesaStatusParalelo receives its state; that thread runs in an
                                ' STA apartment and is started before crea_vistas runs on this
                                ' thread.
                                threadADO_FormUID = frm.UniqueID

                                bProcessADOActive = True
                                ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)
                                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                                ProcessADOThread.Start()

                                OBJSCORE.crea_vistas()

                                ' The flag is cleared after crea_vistas returns, and in the Catch
                                ' below if it throws.
                                bProcessADOActive = False


                            Catch ex As Exception
                                ' A crea_vistas failure is swallowed here, so the save is still
                                ' reported as successful.
                                bProcessADOActive = False
                            End Try
                        End If
                    Catch ex As Exception
                        ' Reached only when Actualiza_Impuestos throws; Actualizo stays False and
                        ' no status text appears, so the next click tries to save again.
                        App.MessageBox("No se pudo Actualizar Vistas", 1, "Ok")
                        Actualizo = False
                        Exit Sub
                    End Try

                    Select Case modo
                        Case "A"
                            App.StatusBar.SetText("(" & i & ") Registro(s) Insertado(s)", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                        Case "M"
                            App.StatusBar.SetText("(" & i & ") Registro(s) Actualizado(s)", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                    End Select

                    ' From here on the next cmdOK click closes the tax form.
                    Actualizo = True

                    Dim bt As SAPbouiCOM.Button
                    bt = frm.Items.Item("cmdOK").Specific
                    bt.Caption = "OK"
                Else
                End If
            End If
        Else
        End If
    End Sub

End Class
