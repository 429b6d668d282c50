' Copies every row and column of a PlistView into a new Excel workbook through late-bound COM
' automation, choosing how to type each cell from its column header, and saves it as an .xls file
' in the folder returned by OBJSCOREREPORT.GetExcelPath. When Excel cannot be started, the same
' arguments go to Cargar_a_CSV instead. The method builds the workbook and calls
' Imprimir_Titulos_Excel for the header row of each sheet. It fills data rows beneath that row and
' starts a new sheet after 65000 rows, then saves, closes Excel and shows the outcome in a
' frmMessageBox. The shared flag gral_Diario decides whether square brackets are stripped from
' text cells.
Imports System.IO
Imports System.Globalization
Imports System.Threading
Imports System.Data.OleDb

Partial Public Class OBJSREPORTS


    ''' <summary>
    ''' ltipo is used only in the file name, while listado supplies both the headers that pick each
    ''' cell's handling and the cell text. Failures are reported in message boxes, not thrown, so
    ''' every Exit Sub before SaveAs returns to the caller without writing a file.
    ''' </summary>
    Private Sub Cargar_a_Excel(ByVal ltipo As String, ByVal listado As PlistView)
        Dim xlApp, xlWorkBook, xlWorkSheet As Object
        Dim i, j, k, li_hoja_nueva, li_fila_nueva As Integer
        Dim bartit As frmBarraEst
        Dim p_data As DataTable
        Dim create_file_gen As String
        Dim nombre_excel As String
        Dim lipos_excel As Single
        Dim mensaje As String
        Dim texto As String
        Dim ldemonto As Decimal
        Dim dfecha As Date

        Dim mform As frmMessageBox
        Dim bErrClose As String
        Dim sPath As String
        Dim sArchivo As String
        Dim xlColumna As Image
        Dim sNombreArchivo As String
        ' Kept so the Finally block can put the thread culture back after the en-US switch made
        ' further down.
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture

        Try
            ' Launch Excel and open file
            Try
                ' If no Excel automation object can be created, the whole export goes to
                ' Cargar_a_CSV with the same arguments and nothing below runs.
                xlApp = CreateObject("Excel.Application")
            Catch ex As Exception
                Cargar_a_CSV(ltipo, listado)
                Exit Sub
            End Try

            li_fila_nueva = 1

            li_hoja_nueva = 1


            bartit = New frmBarraEst
            Try
                ' Month and day are padded to two digits but hour, minute and second are not. For
                ' example, March 5 at 9:07:03 gives "03", "05", "9", "7", "3", which makes a name
                ' ending "_0305973.xls".
                nombre_excel = SystemInformation.UserName & "_" & ltipo & "_" & Right("0" & Now().Month, 2) & Right("0" & Now().Day, 2) & Now.Hour & Now.Minute & Now.Second & ".xls"
            Catch ex As Exception
                MessageBox.Show("Error al asignar nombre de archivo Excel : " & vbNewLine & vbNewLine & ex.Message)
                Exit Sub
            End Try

            lipos_excel = "1.0"

            Try
                ' The folder is joined to the file name with no separator in SaveAs, so the
                ' returned path needs its trailing backslash. An exception or an empty result
                ' falls back to "C:\".
                create_file_gen = OBJSCOREREPORT.GetExcelPath()

            Catch
                create_file_gen = "C:\"
            End Try
            If create_file_gen = "" Then
                create_file_gen = "C:\"

            End If
            Try

                ' The workbook, sheets and SaveAs below all work on the instance created here.
                xlApp = CreateObject("Excel.Application")


                Try
                    xlApp.DisplayFullScreen = False
                Catch ex As Exception
                    ' Switches the thread culture to en-US and retries. The change stays on the
                    ' thread until Excel is closed below, so the date and decimal conversions below
                    ' then parse text by en-US rules.
                    System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
                    xlApp.DisplayFullScreen = False

                End Try
                xlWorkBook = xlApp.Workbooks.Add()

                ' Row 1 of each sheet is left for the titles. Data goes to li_fila_nueva + 1, so
                ' the first data row lands on row 2. With the counter at 1 the sheet is named
                ' "Pag1".
                xlWorkSheet = xlWorkBook.Worksheets(li_hoja_nueva)
                xlWorkSheet.Activate()
                xlWorkSheet.Name = "Pag" & Format(li_hoja_nueva, "##")

                ' The bar advances one step per list row, so its maximum is the item count.
                bartit.pbestado.Maximum = listado.Items.Count
                bartit.lblestado.Text = "Generando Planilla.... Por Favor Espere !!"
                bartit.Show()
                Application.DoEvents()


            Catch ex As Exception
                MessageBox.Show("Error al Tratar de Crear planilla : " & vbNewLine & vbNewLine & ex.Message)
                Exit Sub
            End Try
            Try
                Imprimir_Titulos_Excel(xlWorkSheet, listado)
            Catch ex As Exception
                MessageBox.Show("Error al Tratar de Crear Títulos de planilla : " & vbNewLine & vbNewLine & ex.Message)
                Exit Sub
            End Try


            xlApp.DisplayFullScreen = False

            'primer loop for que recorre la matriz
            For i = 0 To listado.Items.Count - 1
                'solo se saca de acá la mano de la pantalla
                If (i Mod 2000 = 0) And (i > 1) Then
                    System.Threading.Thread.Sleep(6000)
                    App1.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                End If
                'mostramos el avance de la carga en la barra de estado
                bartit.pbestado.Value += 1
                Application.DoEvents()
                For j = 0 To listado.Columns.Count - 1
                    Try
                        ' Headers are matched upper-case and trimmed. Date names must match
                        ' exactly, while the nested Selects below test only a prefix of the
                        ' header.
                        Select Case listado.Columns(j).Text.ToUpper.Trim.ToUpper
                            Case "FECHA", "FECHADOC", "FECHACONT", "CREATEDATE", "TAXDATE", "REFDATE", "VCTO", "RANGO_HASTA"
                                Try
                                    ' The implicit String-to-Date conversion follows the thread
                                    ' culture, which may be en-US after the switch above. Text
                                    ' that does not parse as a date jumps to the Catch and is
                                    ' written as text.
                                    dfecha = listado.Items(i).SubItems(j).Text
                                    xlWorkSheet.cells(li_fila_nueva + 1, j + 1).Font.ColorIndex = 1
                                    xlWorkSheet.cells(li_fila_nueva + 1, j + 1).numberformat = "dd/MM/yyyy;@"
                                    xlWorkSheet.Cells(li_fila_nueva + 1, j + 1).Value = dfecha
                                Catch ex As Exception
                                    ' The fallback removes dots and commas, so "1.234,5" is stored
                                    ' as "12345". Brackets are removed as well only when
                                    ' gral_Diario is "Y".
                                    If gral_Diario = "Y" Then
                                        texto = listado.Items(i).SubItems(j).Text.ToString
                                        texto = Replace(texto, "[", "")
                                        texto = Replace(texto, "]", "")
                                        texto = Replace(texto, ".", "")
                                        texto = Replace(texto, ",", "")
                                        xlWorkSheet.Cells(li_fila_nueva + 1, j + 1).Value = texto
                                    Else
                                        texto = listado.Items(i).SubItems(j).Text.ToString

                                        texto = Replace(texto, ".", "")
                                        texto = Replace(texto, ",", "")
                                        xlWorkSheet.Cells(li_fila_nueva + 1, j + 1).Value = texto
                                    End If
                                End Try
                            Case Else
                                ' Only the first five characters are compared. "MONTO NETO"
                                ' matches "MONTO", but a short entry such as "IVA" matches only a
                                ' header that is exactly "IVA", because "IVA 19%" gives "IVA 1".
                                Select Case Left(listado.Columns(j).Text.ToUpper.Trim.ToUpper, 5)
                                    Case "IVA", "DÉBIT", "CRÉDI", "MONTO", "SALDO", "SDO V", "AFECT", "NO_AF", _
                                         "EXENT", "RETEN", "TOTAL", "COSTO", "CSTO", "DOCTO", "NÚMER", "DEUDO", _
                                         "ACREE", "ACTIV", "PASIV", "PERDI", "GANAN", "BRUTO", "RET_H", "W1"
                                        Try
                                            ' The conversion to Decimal follows the thread
                                            ' culture. Text that does not convert is written
                                            ' unchanged by the Catch.
                                            ldemonto = listado.Items(i).SubItems(j).Text
                                            xlWorkSheet.Cells(li_fila_nueva + 1, j + 1).Value = ldemonto
                                        Catch ex As Exception
                                            xlWorkSheet.Cells(li_fila_nueva + 1, j + 1).Value = listado.Items(i).SubItems(j).Text.ToString
                                        End Try
                                    Case Else
                                        ' Eleven characters are compared, so "OW_ITEMCODE" works
                                        ' as a prefix while "ARTICULO" and "U_ITEMCODE" match only
                                        ' exact headers.
                                        Select Case Left(listado.Columns(j).Text.ToUpper.Trim.ToUpper, 11)
                                            Case "ARTICULO", "U_ITEMCODE", "OW_ITEMCODE" 'ITEM CODE
                                                If IsNumeric(listado.Items(i).SubItems(j).Text) Then
                                                    ' The leading apostrophe makes Excel store a numeric
                                                    ' code as text, so "00123" keeps its zeros.
                                                    xlWorkSheet.Cells(li_fila_nueva + 1, j + 1).Value = "'" & listado.Items(i).SubItems(j).Text.ToString
                                                Else
                                                    If gral_Diario = "Y" Then
                                                        texto = listado.Items(i).SubItems(j).Text.ToString
                                                        texto = Replace(texto, "[", "")
                                                        texto = Replace(texto, "]", "")
                                                        xlWorkSheet.Cells(li_fila_nueva + 1, j + 1).Value = texto
                                                    Else
                                                        xlWorkSheet.Cells(li_fila_nueva + 1, j + 1).Value = listado.Items(i).SubItems(j).Text.ToString
                                                    End If
                                                End If
                                            Case Else
                                                If listado.Items(i).SubItems(j).Text.ToUpper.Trim.ToUpper = "TOTAL :" Then
                                                    texto = ""
                                                End If
                                                Try
                                                    ' Numeric text becomes a Decimal cell, and a
                                                    ' conversion failure still ends in the raw text
                                                    ' through the Catch.
                                                    If IsNumeric(listado.Items(i).SubItems(j).Text) Then
                                                        ldemonto = listado.Items(i).SubItems(j).Text
                                                        xlWorkSheet.Cells(li_fila_nueva + 1, j + 1).Value = ldemonto
                                                    Else
                                                        If gral_Diario = "Y" Then
                                                            texto = listado.Items(i).SubItems(j).Text.ToString
                                                            texto = Replace(texto, "[", "")
                                                            texto = Replace(texto, "]", "")
                                                            xlWorkSheet.Cells(li_fila_nueva + 1, j + 1).Value = texto
                                                        Else
                                                            xlWorkSheet.Cells(li_fila_nueva + 1, j + 1).Value = listado.Items(i).SubItems(j).Text.ToString
                                                        End If
                                                    End If
                                                Catch ex As Exception
                                                    xlWorkSheet.Cells(li_fila_nueva + 1, j + 1).Value = listado.Items(i).SubItems(j).Text.ToString
                                                End Try
                                        End Select

                                End Select

                        End Select
                    Catch ex As Exception
                        ' Any error left over for a cell shows its row and column indices, writes
                        ' the text as it stands, and moves on to the next column.
                        MessageBox.Show("i = " & i & " j: " & j & vbNewLine & vbNewLine & ex.Message)
                        If gral_Diario = "Y" Then
                            texto = listado.Items(i).SubItems(j).Text.ToString
                            texto = Replace(texto, "[", "")
                            texto = Replace(texto, "]", "")
                            xlWorkSheet.Cells(li_fila_nueva + 1, j + 1).Value = texto
                        Else
                            xlWorkSheet.Cells(li_fila_nueva + 1, j + 1).Value = listado.Items(i).SubItems(j).Text.ToString
                        End If
                        Continue For
                    End Try
                Next
                'fin segundo loop recorre columnas
                li_fila_nueva = li_fila_nueva + 1
                ' The counter starts at 1, so each sheet receives data rows 2 to 65001, which is
                ' 65000 rows under the title row, before a new sheet starts with the counter back
                ' at 1.
                If li_fila_nueva > 65000 Then
                    xlWorkSheet.Cells.EntireColumn.AutoFit()
                    li_hoja_nueva = li_hoja_nueva + 1
                    ' The new sheet is inserted right after the current one, so its position
                    ' equals the incremented sheet counter used on the next line.
                    xlWorkBook.Worksheets.Add(After:=xlWorkSheet)
                    xlWorkSheet = xlWorkBook.Worksheets(li_hoja_nueva)
                    xlWorkSheet.Activate()
                    xlWorkSheet.Name = "Pag" & Format(li_hoja_nueva, "##")
                    Imprimir_Titulos_Excel(xlWorkSheet, listado)
                    li_fila_nueva = 1
                End If
            Next
            'fin primer loop recorre filas

            xlWorkSheet.Cells.EntireColumn.AutoFit()

            xlApp.DisplayFullScreen = False
            bartit.Close()

            mensaje = ""

            mform = New frmMessageBox

            Try
                ' The full path is the folder string followed directly by the generated name.
                xlWorkBook.SaveAs(create_file_gen & nombre_excel)
                Application.DoEvents()
                mform.txttexto.Text = "Generación Existosa de Planilla" & vbNewLine & vbNewLine
                mform.txttexto.Text &= " Archivo : " & "[" & nombre_excel & "]" & vbNewLine & vbNewLine & " Generado en Carpeta :" & vbNewLine & vbNewLine
                mform.txttexto.Text &= create_file_gen & vbNewLine
                ' The caret is moved to the end so the folder line shows when the message is long.
                mform.txttexto.SelectionStart = mform.txttexto.Text.Length
                mform.txttexto.ScrollToCaret()
                Application.DoEvents()


            Catch ex As Exception
                mform.txttexto.Text = "ERROR al generar planilla" & vbNewLine & vbNewLine
                mform.txttexto.Text &= " Archivo : " & "[" & nombre_excel & "]" & vbNewLine & vbNewLine & " En Carpeta :" & vbNewLine & vbNewLine
                mform.txttexto.Text &= create_file_gen & vbNewLine & vbNewLine & "ERROR : " & vbNewLine
                mform.txttexto.Text &= ex.Message & vbNewLine

                mform.txttexto.SelectionStart = mform.txttexto.Text.Length
                mform.txttexto.ScrollToCaret()
                Application.DoEvents()
            Finally
                'release all the object
                bartit = Nothing
                ' Runs whether or not SaveAs succeeded. Excel is closed without saving again and
                ' quit before the result dialog is shown, and the thread gets its culture back.
                xlWorkBook.close(False)
                xlApp.Quit()
                Thread.CurrentThread.CurrentCulture = cultura
                xlWorkSheet = Nothing
                xlWorkBook = Nothing
                xlApp = Nothing
                ' The three references are cleared before GC.Collect so their runtime wrappers can
                ' be collected.
                GC.Collect()
                ' The result dialog is modal and is disposed as soon as the user closes it.
                mform.ShowDialog()
                Application.DoEvents()
                mform.Dispose()
                Application.DoEvents()

            End Try

            Application.DoEvents()
        Catch ex As Exception
            ' This catches errors the inner blocks do not handle, such as a failure during sheet
            ' rollover, title printing on a new sheet or AutoFit.
            MessageBox.Show("Error al Tratar de Crear planilla Excel : " & vbNewLine & vbNewLine & ex.Message)
            Exit Sub
        End Try

    End Sub

End Class
