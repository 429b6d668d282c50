' Fills the matrix "mtx" on the open form "frmlibmnt" from a DataTable, building its columns from
' a module code of "LB", "IM" or "AU". Each case adds edit columns, binds each one to a form user
' data source named after the code and column, then moves every table row into those data sources
' and from them into a matrix line. An optional status-bar progress bar advances once per row. The
' "cmdnew" and "cmddelete" buttons are hidden first and shown again, with the matrix enabled, only
' when no exception occurs and the code is not "AU". Any exception stops the bar and is reported
' in a message box.
Partial Public Class Eventos

    ''' <summary>
    ''' Expects the form "frmlibmnt" to be open with the items "mtx", "cmdnew" and "cmddelete", and
    ''' with user data sources named "LBcol1" to "LBcol6", "IMcol1" to "IMcol6" or "AUcol1" to
    ''' "AUcol7" for the chosen code. The form and item lookups run before the Try, so a missing one
    ''' raises to the caller.
    ''' </summary>
    Private Sub CreaGrilla(ByVal dttana As DataTable, ByVal modulo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)

        Dim pro As SAPbouiCOM.ProgressBar = Nothing
        Dim dttotal As New DataTable
        Dim fMain As SAPbouiCOM.Form
        Dim mMain As SAPbouiCOM.Matrix
        ' Row count used as the progress bar maximum; each case adds one to the bar per table row,
        ' so the bar reaches its maximum after the last row.
        Dim rows As Integer = dttana.Rows.Count
        Dim contad As Integer

        ' An empty table gets no progress bar, which is why every later use of pro checks for
        ' Nothing.
        If dttana.Rows.Count <> 0 Then
            ' If the bar cannot be created, the exception is swallowed and pro stays Nothing, so
            ' the grid is still filled without a bar.
            Try
                ' The bar's maximum is the row count; for 10 rows it is 10, with the
                ' value starting at 0.
                pro = App.StatusBar.CreateProgressBar("Espere...", rows, True)
                pro.Text = "Espere ..."
                pro.Value = 0
            Catch ex As Exception

            End Try
        End If

        fMain = App.Forms.Item("frmlibmnt")
        mMain = fMain.Items.Item("mtx").Specific
        Dim btnnew As SAPbouiCOM.Button = DirectCast(fMain.Items.Item("cmdnew").Specific, SAPbouiCOM.Button)
        Dim btndelete As SAPbouiCOM.Button = DirectCast(fMain.Items.Item("cmddelete").Specific, SAPbouiCOM.Button)
        ' The buttons are hidden before the fill so that they stay hidden if any step below
        ' throws; only the final branch after the Select shows them again.
        fMain.Items.Item("cmddelete").Visible = False
        fMain.Items.Item("cmdnew").Visible = False
        Try

            ' A code other than "LB", "IM" or "AU" adds no columns and no rows, yet still reaches
            ' the visibility step below, which shows the matrix and both buttons.
            Select Case modulo

                Case "LB"
                    Dim cSTR1 As SAPbouiCOM.Column
                    ' Column ids "col1" to "col6" follow display order; the captions and widths
                    ' only affect presentation.
                    cSTR1 = mMain.Columns.Add("col1", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR1.TitleObject.Caption = "Tipo Item"
                    cSTR1.Width = 60
                    cSTR1.Editable = True
                    cSTR1.RightJustified = False
                    Dim cSTR2 As SAPbouiCOM.Column
                    cSTR2 = mMain.Columns.Add("col2", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR2.TitleObject.Caption = "Fecha"

                    cSTR2.Width = 65
                    cSTR2.Editable = True

                    Dim cSTR3 As SAPbouiCOM.Column
                    cSTR3 = mMain.Columns.Add("col3", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR3.TitleObject.Caption = "Número"
                    cSTR3.Width = 50
                    cSTR3.Editable = True

                    Dim cSTR4 As SAPbouiCOM.Column
                    cSTR4 = mMain.Columns.Add("col4", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR4.TitleObject.Caption = "Rut"
                    cSTR4.Width = 70
                    cSTR4.Editable = True
                    Dim cSTR5 As SAPbouiCOM.Column
                    cSTR5 = mMain.Columns.Add("col5", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR5.TitleObject.Caption = "Monto"
                    cSTR5.Width = 90
                    cSTR5.RightJustified = True
                    cSTR5.Editable = True
                    Dim cSTR6 As SAPbouiCOM.Column
                    cSTR6 = mMain.Columns.Add("col6", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR6.TitleObject.Caption = "Referencia"
                    cSTR6.Width = 145
                    cSTR6.Editable = True

                    ' Clears any existing lines before binding and adding rows, so lines from an
                    ' earlier fill are not kept.
                    mMain.Clear()

                    ' Binding each column to its user data source is what lets GetLineData and
                    ' SetLineData move values between a matrix line and the "LBcol" sources.
                    cSTR1.DataBind.SetBound(True, "", "LBcol1")
                    cSTR2.DataBind.SetBound(True, "", "LBcol2")
                    cSTR3.DataBind.SetBound(True, "", "LBcol3")
                    cSTR4.DataBind.SetBound(True, "", "LBcol4")
                    cSTR5.DataBind.SetBound(True, "", "LBcol5")
                    cSTR6.DataBind.SetBound(True, "", "LBcol6")

                    ' An empty table still gets one blank line, so the user can type a first
                    ' entry; the fill loop below is skipped in that case.
                    If dttana.Rows.Count = 0 Then
                        mMain.AddRow(1)
                    Else
                        mMain.AddRow(dttana.Rows.Count)
                    End If
                    If dttana.Rows.Count <> 0 Then
                        For i = 0 To dttana.Rows.Count - 1
                            mMain.GetLineData(i + 1)
                            fMain.DataSources.UserDataSources.Item("LBcol1").Value = dttana.Rows(i)("U_DocType").ToString
                            ' The date and amount are assigned as objects without ToString, so
                            ' VB's implicit conversion to the data source's string Value applies.
                            fMain.DataSources.UserDataSources.Item("LBcol2").Value = dttana.Rows(i)("U_DocDate")
                            fMain.DataSources.UserDataSources.Item("LBcol3").Value = dttana.Rows(i)("U_FolioNum").ToString
                            fMain.DataSources.UserDataSources.Item("LBcol4").Value = dttana.Rows(i)("U_CardCode").ToString
                            fMain.DataSources.UserDataSources.Item("LBcol5").Value = dttana.Rows(i)("U_GLBalAmt")
                            fMain.DataSources.UserDataSources.Item("LBcol6").Value = dttana.Rows(i)("U_Refer").ToString
                            mMain.SetLineData(i + 1)

                            If pro IsNot Nothing Then pro.Value = pro.Value + 1

                        Next
                        If pro IsNot Nothing Then pro.Stop()

                        ' Clearing pro after Stop makes the check after the Select skip a second
                        ' Stop.
                        pro = Nothing
                        GC.Collect()
                    End If
                Case "IM"
                    ' The matrix is cleared here, before the columns are added, and again after
                    ' binding.
                    mMain.Clear()

                    Dim cSTR1 As SAPbouiCOM.Column
                    cSTR1 = mMain.Columns.Add("col1", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR1.TitleObject.Caption = "Bodega"
                    cSTR1.Width = 45
                    cSTR1.Editable = True
                    Dim cSTR2 As SAPbouiCOM.Column
                    cSTR2 = mMain.Columns.Add("col2", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR2.TitleObject.Caption = "Artículo"
                    cSTR2.Width = 100
                    cSTR2.Editable = True

                    Dim cSTR3 As SAPbouiCOM.Column
                    cSTR3 = mMain.Columns.Add("col3", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR3.TitleObject.Caption = "Unidades"
                    cSTR3.RightJustified = True
                    cSTR3.Width = 80
                    cSTR3.Editable = True
                    Dim cSTR4 As SAPbouiCOM.Column
                    cSTR4 = mMain.Columns.Add("col4", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR4.TitleObject.Caption = "Costo Unit"
                    cSTR4.Width = 90
                    cSTR4.RightJustified = True
                    cSTR4.Editable = True
                    Dim cSTR5 As SAPbouiCOM.Column
                    cSTR5 = mMain.Columns.Add("col5", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR5.TitleObject.Caption = "Saldo Contable"
                    cSTR5.Width = 100
                    cSTR5.RightJustified = True
                    cSTR5.Editable = True
                    Dim cSTR6 As SAPbouiCOM.Column
                    cSTR6 = mMain.Columns.Add("col6", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR6.TitleObject.Caption = "Referencia"
                    cSTR6.Width = 120
                    cSTR6.RightJustified = False
                    cSTR6.Editable = True

                    cSTR1.DataBind.SetBound(True, "", "IMcol1")
                    cSTR2.DataBind.SetBound(True, "", "IMcol2")
                    cSTR3.DataBind.SetBound(True, "", "IMcol3")
                    cSTR4.DataBind.SetBound(True, "", "IMcol4")
                    cSTR5.DataBind.SetBound(True, "", "IMcol5")
                    cSTR6.DataBind.SetBound(True, "", "IMcol6")
                    mMain.Clear()

                    ' Unlike "LB", there is no branch for an empty table; the row count is passed
                    ' to AddRow as it is.
                    mMain.AddRow(dttana.Rows.Count)
                    For i = 0 To dttana.Rows.Count - 1
                        mMain.GetLineData(i + 1)
                        fMain.DataSources.UserDataSources.Item("IMcol1").Value = dttana.Rows(i)("U_IM_Whs").ToString
                        fMain.DataSources.UserDataSources.Item("IMcol2").Value = dttana.Rows(i)("U_ItemCode").ToString
                        ' The three numeric fields, units, unit cost and ledger balance, go
                        ' through Edita_Monto before display, while the text fields use ToString.
                        fMain.DataSources.UserDataSources.Item("IMcol3").Value = Edita_Monto(dttana.Rows(i)("U_IM_Saldo"))
                        fMain.DataSources.UserDataSources.Item("IMcol4").Value = Edita_Monto(dttana.Rows(i)("U_IMAvgCst"))
                        fMain.DataSources.UserDataSources.Item("IMcol5").Value = Edita_Monto(dttana.Rows(i)("U_GLBalAmt"))
                        fMain.DataSources.UserDataSources.Item("IMcol6").Value = dttana.Rows(i)("U_Refer").ToString
                        mMain.SetLineData(i + 1)

                        If pro IsNot Nothing Then pro.Value = pro.Value + 1

                    Next
                    If pro IsNot Nothing Then
                        pro.Stop()
                    End If

                    pro = Nothing
                    GC.Collect()
                ' These columns never set Editable, and the matrix is disabled after the Select
                ' for this code, so this view is read-only.
                Case "AU"

                    Dim cSTR1 As SAPbouiCOM.Column
                    cSTR1 = mMain.Columns.Add("col1", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR1.TitleObject.Caption = "Docum"
                    cSTR1.Width = 50
                    cSTR1.RightJustified = True
                    Dim cSTR2 As SAPbouiCOM.Column
                    cSTR2 = mMain.Columns.Add("col2", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR2.TitleObject.Caption = "Tipo Doc"
                    cSTR2.Width = 65

                    Dim cSTR3 As SAPbouiCOM.Column
                    cSTR3 = mMain.Columns.Add("col3", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR3.TitleObject.Caption = "Fecha"
                    cSTR3.Width = 55

                    ' The variable numbering does not follow column order: cSTR8 is the fourth
                    ' column, "col4" with the caption "Folio", and it is bound to "AUcol4".
                    Dim cSTR8 As SAPbouiCOM.Column
                    cSTR8 = mMain.Columns.Add("col4", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR8.TitleObject.Caption = "Folio"
                    cSTR8.Width = 50
                    cSTR8.RightJustified = True
                    Dim cSTR4 As SAPbouiCOM.Column
                    cSTR4 = mMain.Columns.Add("col5", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR4.TitleObject.Caption = "Rut"
                    cSTR4.Width = 70
                    Dim cSTR5 As SAPbouiCOM.Column
                    cSTR5 = mMain.Columns.Add("col6", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR5.TitleObject.Caption = "Monto"
                    cSTR5.Width = 90
                    cSTR5.RightJustified = True
                    Dim cSTR6 As SAPbouiCOM.Column
                    cSTR6 = mMain.Columns.Add("col7", SAPbouiCOM.BoFormItemTypes.it_EDIT)
                    cSTR6.TitleObject.Caption = "Referencia"
                    cSTR6.Width = 150

                    cSTR1.DataBind.SetBound(True, "", "AUcol1")
                    cSTR2.DataBind.SetBound(True, "", "AUcol2")
                    cSTR3.DataBind.SetBound(True, "", "AUcol3")
                    cSTR8.DataBind.SetBound(True, "", "AUcol4")
                    cSTR4.DataBind.SetBound(True, "", "AUcol5")
                    cSTR5.DataBind.SetBound(True, "", "AUcol6")
                    cSTR6.DataBind.SetBound(True, "", "AUcol7")
                    mMain.Clear()
                    ' Unlike the other cases, rows are not preallocated. Each table row is written
                    ' into the data sources first and then appended as a new line, so an empty
                    ' table leaves the matrix with no lines.
                    For i = 0 To dttana.Rows.Count - 1

                        fMain.DataSources.UserDataSources.Item("AUcol1").Value = dttana.Rows(i)("U_DocNum").ToString
                        fMain.DataSources.UserDataSources.Item("AUcol2").Value = dttana.Rows(i)("U_DocType").ToString
                        fMain.DataSources.UserDataSources.Item("AUcol3").Value = dttana.Rows(i)("U_DocDate")

                        fMain.DataSources.UserDataSources.Item("AUcol4").Value = dttana.Rows(i)("U_FolioNum").ToString
                        fMain.DataSources.UserDataSources.Item("AUcol5").Value = dttana.Rows(i)("U_CardCode").ToString
                        fMain.DataSources.UserDataSources.Item("AUcol6").Value = dttana.Rows(i)("U_GlBalAmt")
                        fMain.DataSources.UserDataSources.Item("AUcol7").Value = dttana.Rows(i)("U_Refer").ToString

                        ' The appended line takes its values from the bound "AUcol" data sources
                        ' just set above.
                        mMain.AddRow(1)

                        If pro IsNot Nothing Then
                            ' The counter is the zero-based row index, so for 10 rows the last
                            ' update reads "(9) registros de un total de 10".
                            pro.Text = "(" & i & ") registros de un total de " & dttana.Rows.Count
                            pro.Value = pro.Value + 1
                        End If

                    Next
                    If pro IsNot Nothing Then
                        pro.Stop()
                    End If

                    pro = Nothing
                    GC.Collect()
            End Select
            ' Stops a bar still running after the Select. With the three known codes, pro is
            ' already Nothing here, so this only acts for an unmatched code with a non-empty
            ' table.
            If pro IsNot Nothing Then
                pro.Stop()
                pro = Nothing
            End If
            fMain.Items.Item("mtx").Visible = True
            ' "AU" data is shown disabled and without the new and delete buttons, while every
            ' other code leaves the matrix editable with both buttons visible.
            If modulo = "AU" Then
                fMain.Items.Item("mtx").Enabled = False
                fMain.Items.Item("cmddelete").Visible = False
                fMain.Items.Item("cmdnew").Visible = False
            Else
                fMain.Items.Item("mtx").Enabled = True
                fMain.Items.Item("cmddelete").Visible = True
                fMain.Items.Item("cmdnew").Visible = True
            End If
        Catch ex As Exception
            ' On failure the bar is stopped so it does not stay on the status bar. The buttons
            ' remain hidden, because they were hidden before the Try.
            If pro IsNot Nothing Then
                pro.Stop()
            End If

            pro = Nothing
            GC.Collect()
            ' The message box offers the single "Ok" button, which is also the default button 1.
            App.MessageBox("Error : " & vbCrLf & ex.Message, 1, "Ok", "", "")
        End Try
    End Sub
End Class
