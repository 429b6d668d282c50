' Exports a list view's column headers and rows to a semicolon-separated CSV file in the
' configured spreadsheet folder, with a progress form during the export and a result dialog
' afterwards. Each cell is handled according to its column header: known date columns go through
' date conversion, and headers with amount-like prefixes or numeric text go through decimal
' conversion. Other text is written as is, with square brackets removed when gral_Diario is "Y". A
' second routine writes the same headers, styled, into row 1 of a late-bound spreadsheet sheet.
Imports SapBusinessOneSdk
Imports SAPbobsCOM
Imports System.Windows.Forms
Imports SAPbouiCOM
Imports Microsoft.Office.Interop
Imports System.Math
Partial Public Class OBJSREPORTS

    ' The client the add-on connected to, which the spreadsheet export relieves every 2000 rows.
    Private Property App1 As SAPbouiCOM.Application = Eventos.App1

    ''' <summary>
    ''' ltipo becomes part of the file name. Every row of listado becomes one line, with one field
    ''' per column in column order, so each line has the same field count as the header line. Any
    ''' unexpected exception ends in a message box instead of propagating to the caller.
    ''' </summary>
    Private Sub Cargar_a_CSV(ByVal ltipo As String, ByVal listado As PlistView)
        Try
            Dim k As Integer = 1
            Dim ai As Integer

            Dim m As Integer = 1
            Dim dato1 As String
            Dim pPATHSALIDA As String
            Dim pArchivoFlujo As String
            Dim ptexto As String

            Dim pfecha As Date
            Dim pdbl As Decimal
            Dim l_row1 As Integer
            Dim pcteas As Single
            Dim OBJSFILESYSTEM As New Scripting.FileSystemObject()

            Dim BarraEstado As New frmBarraEst
            Try
                ' If looking up the folder throws, or it returns an empty string, the export falls
                ' back to the root of drive C.
                pPATHSALIDA = OBJSCOREREPORT.GetExcelPath()
            Catch
                pPATHSALIDA = "C:\"
            End Try
            If pPATHSALIDA = "" Then pPATHSALIDA = "C:\"

            Dim txtSalida As Scripting.TextStream
            Try
                ' Month, day, hour, minute and second are zero-padded; for example, 3 March at
                ' 9:05:07 gives "0303090507.CSV".
                pArchivoFlujo = System.Windows.Forms.SystemInformation.UserName & "_" & ltipo & "_" & Strings.Right("0" & Now.Month, 2) & Strings.Right("0" & Now.Day, 2) & Now.ToString("HHmmss") & ".CSV"
                ' The folder and file name are joined directly, so the folder value has to end
                ' with a backslash, as the fallback does.
                pPATHSALIDA = pPATHSALIDA & pArchivoFlujo
                txtSalida = OBJSFILESYSTEM.CreateTextFile(pPATHSALIDA)
            Catch Err As Exception
                ' When the file cannot be created, the method returns before the progress form is
                ' shown, so nothing needs closing.
                MessageBox.Show("Error al asignar nombre de archivo CSV : " & vbCrLf _
                                & vbCrLf & Err.Message)
                Exit Sub
            End Try

            pcteas = "1.0"
            ' The bar advances once per row, so it reaches this maximum on the last row.
            BarraEstado.pbestado.Maximum = listado.Items.Count
            BarraEstado.lblestado.Text = "Generando Planilla.... Por Favor Espere !!"
            BarraEstado.Show()
            ' Lets the progress form paint before the loop keeps the UI thread busy.
            System.Windows.Forms.Application.DoEvents()
            dato1 = ""

            ' Header line: trimmed, upper-cased column texts separated by semicolons, with no
            ' separator before the first field.
            For ai = 0 To listado.Columns.Count - 1
                If ai > 0 Then
                    dato1 &= ";"
                End If
                dato1 &= listado.Columns(ai).Text.ToUpper.Trim.ToUpper
            Next
            txtSalida.WriteLine(dato1)
            For l_row1 = 0 To listado.Items.Count - 1
                ' Index 0 is excluded by the second test, so the pauses fall at indexes 2000, 4000
                ' and so on. Each pause waits six seconds and then clears queued timer messages in
                ' the client.
                If (l_row1) Mod 2000 = 0 And l_row1 > 1 Then
                    System.Threading.Thread.Sleep(6000)
                    Eventos.App1.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                End If
                dato1 = ""
                BarraEstado.pbestado.Value += 1
                System.Windows.Forms.Application.DoEvents()
                For ai = 0 To listado.Columns.Count - 1
                    If ai <> 0 Then
                        dato1 &= ";"
                    End If
                    Try
                        ' Header matching uses the same trimmed, upper-cased text written to the
                        ' header line.
                        Select Case listado.Columns(ai).Text.ToUpper.Trim.ToUpper
                            Case "FECHA", "FECHADOC", "FECHACONT", "CREATEDATE", "TAXDATE", "REFDATE", "VCTO", "RANGO_HASTA"
                                ' A value that is not a valid date throws here and is caught by
                                ' the outer handler, which writes the raw text instead.
                                pfecha = CDate(listado.Items(l_row1).SubItems.Item(ai).Text)
                                dato1 = dato1 & pfecha
                            Case Else
                                ' Matching uses only the first five characters. For example,
                                ' "MONTO NETO" becomes "MONTO" and matches. Shorter entries such
                                ' as "IVA" or "W1" match only when the whole header is exactly
                                ' that text, because "IVA 19%" becomes "IVA 1".
                                Select Case Strings.Left(listado.Columns(ai).Text.ToUpper.Trim.ToUpper, 5)
                                    Case "IVA", "DÉBIT", "CRÉDI", "MONTO", "SALDO", "SDO V", "AFECT", "NO_AF", "EXENT", "RETEN", "TOTAL", "COSTO", "CSTO", "DOCTO", "NÚMER", "DEUDO", "ACREE", "ACTIV", "PASIV", "PERDI", "GANAN", "BRUTO", "RET_H", "W1"
                                        Try
                                            ' Text that CDec cannot parse goes to the handler
                                            ' below and is written unchanged.
                                            pdbl = CDec(listado.Items(l_row1).SubItems.Item(ai).Text)
                                            dato1 = CDbl(dato1) + Convert.ToDouble(pdbl)
                                        Catch ex As Exception
                                            dato1 &= listado.Items(l_row1).SubItems.Item(ai).Text.ToString
                                        End Try
                                    Case Else
                                        Try
                                            ' For unlisted headers, only text that IsNumeric
                                            ' accepts takes the numeric path.
                                            If IsNumeric(listado.Items(l_row1).SubItems.Item(ai).Text) Then
                                                pdbl = CDec(listado.Items(l_row1).SubItems.Item(ai).Text)
                                                dato1 = CDbl(dato1) + Convert.ToDouble(pdbl)
                                            Else
                                                ptexto = listado.Items(l_row1).SubItems.Item(ai).Text.ToString
                                                ' In journal mode, square brackets are removed from
                                                ' text fields, so "[A1]" is written as "A1".
                                                If gral_Diario = "Y" Then
                                                    ptexto = Replace(ptexto, "[", "")
                                                    ptexto = Replace(ptexto, "]", "")
                                                End If
                                                dato1 &= ptexto
                                            End If
                                        Catch ex As Exception
                                            ptexto = listado.Items(l_row1).SubItems.Item(ai).Text.ToString
                                            If gral_Diario = "Y" Then
                                                ptexto = Replace(ptexto, "[", "")
                                                ptexto = Replace(ptexto, "]", "")
                                            End If
                                            dato1 &= ptexto
                                        End Try

                                End Select

                        End Select
                    Catch ex As Exception
                        ' This is the fallback for any failure in the cell handling above: the raw
                        ' cell text is used, after the same bracket removal.
                        ptexto = listado.Items(l_row1).SubItems.Item(ai).Text.ToString
                        If gral_Diario = "Y" Then
                            ptexto = Replace(ptexto, "[", "")
                            ptexto = Replace(ptexto, "]", "")
                        End If
                        dato1 &= ptexto
                    End Try

                Next
                txtSalida.WriteLine(dato1)
                m = m + 1
            Next

            ' The file and the progress form are closed before the result dialog is built.
            txtSalida.Close()
            BarraEstado.Close()
            Dim msg_err As String = ""
            Dim lfrmMsgBox As New frmMessageBox
            Try
                txtSalida.Close()
                System.Windows.Forms.Application.DoEvents()
                lfrmMsgBox.txttexto.Text = "Generación Existosa de Planilla CSV" & vbCrLf & vbCrLf
                lfrmMsgBox.txttexto.Text &= " Archivo : [" & pArchivoFlujo & "]" & vbCrLf & vbCrLf
                lfrmMsgBox.txttexto.Text &= " Generado en Carpeta :" & vbCrLf & vbCrLf
                lfrmMsgBox.txttexto.Text &= pPATHSALIDA & vbCrLf
                lfrmMsgBox.txttexto.SelectionStart = lfrmMsgBox.txttexto.Text.Length
                lfrmMsgBox.txttexto.ScrollToCaret()
                System.Windows.Forms.Application.DoEvents()
            Catch er As Exception
                lfrmMsgBox.txttexto.Text = "ERROR al generar CSV" & vbCrLf & vbCrLf
                lfrmMsgBox.txttexto.Text &= " Archivo : [" & pArchivoFlujo & "]" & vbCrLf & vbCrLf
                lfrmMsgBox.txttexto.Text &= " En Carpeta :" & vbCrLf & vbCrLf
                lfrmMsgBox.txttexto.Text &= pPATHSALIDA & vbCrLf & vbCrLf
                lfrmMsgBox.txttexto.Text &= "ERROR : " & vbCrLf
                lfrmMsgBox.txttexto.Text &= er.Message & vbCrLf
                lfrmMsgBox.txttexto.SelectionStart = lfrmMsgBox.txttexto.Text.Length
                lfrmMsgBox.txttexto.ScrollToCaret()
                System.Windows.Forms.Application.DoEvents()

            Finally
                ' The Finally block shows the modal result dialog on both the success path and the
                ' error path, then disposes it.
                BarraEstado = Nothing
                GC.Collect()
                lfrmMsgBox.ShowDialog()
                System.Windows.Forms.Application.DoEvents()
                lfrmMsgBox.Dispose()
                System.Windows.Forms.Application.DoEvents()
            End Try

            System.Windows.Forms.Application.DoEvents()
        Catch Err As Exception
            MessageBox.Show("Error al Tratar de Crear planilla Excel : " & vbCrLf _
                            & vbCrLf & Err.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The sheet is late-bound through Object, so Cells and its formatting members are resolved at
    ''' run time. For each list column, in order, it sets alignment, fill colour and pattern, then
    ''' the header text, on row 1, using 1-based column indexes.
    ''' </summary>
    Private Sub Imprimir_Titulos_Excel(ByVal xlsheet As Object, ByVal listado As PlistView)
        Dim i As Integer
        For i = 0 To listado.Columns.Count - 1
            xlsheet.Cells(1, i + 1).HorizontalAlignment = -4108
            xlsheet.Cells(1, i + 1).Interior.ColorIndex = 37
            xlsheet.Cells(1, i + 1).Interior.Pattern = 1
            xlsheet.Cells(1, i + 1) = listado.Columns(i).Text
        Next
    End Sub
End Class
