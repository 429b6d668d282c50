' Moves the rows of the grid "mtx" on form frmmnt3327 to and from a semicolon-separated text file
' with 29 columns. GrabaArchivo3327 writes a header line and then one line per grid row.
' LeeArchivo3327 clears the grid, skips the first line and adds one grid row per remaining line.
' Both methods reach each row through the form's user data sources, with file columns 1 to 29
' matching sources V_28 down to V_0, so a file written by one can be read by the other.
Imports System.IO
Imports Scripting
Imports SAPbouiCOM
Partial Public Class Eventos
    ''' <summary>
    ''' Returns True when every row was written; on any exception it shows the message and returns
    ''' False, and the lines already written stay in the file.
    ''' </summary>
    Private Function GrabaArchivo3327(ByVal sPath As String) As Boolean
        Dim correcto As Boolean = True
        Dim objFSO As New Scripting.FileSystemObject
        Dim objFile As Scripting.TextStream = Nothing
        Dim oForm As SAPbouiCOM.Form
        Dim oMtx As SAPbouiCOM.Matrix
        Dim oDS As SAPbouiCOM.UserDataSources
        Dim dRow As Integer = 0
        Dim sLinea = ""
        oForm = App.Forms.Item("frmmnt3327")
        oDS = oForm.DataSources.UserDataSources
        oMtx = oForm.Items.Item("mtx").Specific
        Try
            ' The second argument overwrites an existing file at sPath, and the third False
            ' creates it as ASCII rather than Unicode.
            objFile = objFSO.CreateTextFile(sPath, True, False)
            oForm = App.Forms.Item("frmmnt3327")
            oMtx = oForm.Items.Item("mtx").Specific
            ' The header holds exactly 29 labels, which matches the 29-field check in
            ' LeeArchivo3327, so this line passes that check and is then skipped as the header.
            sLinea = "Tipo Doc;" _
                    & "Folio;" _
                    & "Rut Contraparte;" _
                    & "Tasa Impuesto;" _
                    & "Razón Social Contraparte;" _
                    & "Tipo Impuesto[1=IVA:2=LEY 18211];" _
                    & "Fecha Emisión;" _
                    & "Anulado[A];" _
                    & "Monto Exento;" _
                    & "Monto Neto;" _
                    & "Monto IVA (Recuperable);" _
                    & "Cod IVA no Rec;" _
                    & "Monto IVA no Rec;" _
                    & "IVA Uso Común;" _
                    & "Cod Otro Imp (Con Crédito);" _
                    & "Tasa Otro Imp (Con Crédito);" _
                    & "Monto Otro Imp (Con Crédito);" _
                    & "Monto Otro Imp Sin Crédito;" _
                    & "Monto Activo Fijo;" _
                    & "Monto IVA Activo Fijo;" _
                    & "IVA No Retenido;" _
                    & "Tabacos - Puros;" _
                    & "Tabacos - Cigarrillos;" _
                    & "Tabacos - Elaborados;" _
                    & "Impuesto a Vehiculos Automóviles;" _
                    & "Codigo sucursal SII;" _
                    & "Numero Interno;" _
                    & "Emisor/Receptor;" _
                    & "Monto Total"
            objFile.WriteLine(sLinea)
            ' Matrix rows are 1-based; with RowCount 0 only the header is written.
            For dRow = 1 To oMtx.RowCount
                ' GetLineData copies the row's cell values into the bound user data sources, which
                ' is why oDS is read in the next step and not the matrix cells.
                oMtx.GetLineData(dRow)

                ' Sources are read in descending order, V_28 first and V_0 last. Values are joined
                ' without quoting, so a value that contains ";" adds a field and makes that line
                ' fail the 29-field check on reading.
                sLinea = oDS.Item("V_28").Value & ";" _
                    & oDS.Item("V_27").Value & ";" _
                    & oDS.Item("V_26").Value & ";" _
                    & oDS.Item("V_25").Value & ";" _
                    & oDS.Item("V_24").Value & ";" _
                    & oDS.Item("V_23").Value & ";" _
                    & oDS.Item("V_22").Value & ";" _
                    & oDS.Item("V_21").Value & ";" _
                    & oDS.Item("V_20").Value & ";" _
                    & oDS.Item("V_19").Value & ";" _
                    & oDS.Item("V_18").Value & ";" _
                    & oDS.Item("V_17").Value & ";" _
                    & oDS.Item("V_16").Value & ";" _
                    & oDS.Item("V_15").Value & ";" _
                    & oDS.Item("V_14").Value & ";" _
                    & oDS.Item("V_13").Value & ";" _
                    & oDS.Item("V_12").Value & ";" _
                    & oDS.Item("V_11").Value & ";" _
                    & oDS.Item("V_10").Value & ";" _
                    & oDS.Item("V_9").Value & ";" _
                    & oDS.Item("V_8").Value & ";" _
                    & oDS.Item("V_7").Value & ";" _
                    & oDS.Item("V_6").Value & ";" _
                    & oDS.Item("V_5").Value & ";" _
                    & oDS.Item("V_4").Value & ";" _
                    & oDS.Item("V_3").Value & ";" _
                    & oDS.Item("V_2").Value & ";" _
                    & oDS.Item("V_1").Value & ";" _
                    & oDS.Item("V_0").Value

                objFile.WriteLine(sLinea)

            Next dRow


        Catch ex As Exception
            ' Errors are reported to the user here rather than rethrown, so callers only see the
            ' Boolean result.
            App.MessageBox(ex.Message)
            correcto = False
        Finally
            If objFile IsNot Nothing Then objFile.Close()
        End Try
        Return correcto
    End Function
    ''' <summary>
    ''' Returns False on the first line whose split does not give exactly 29 fields, or on any
    ''' exception. Rows added before that point stay in the grid.
    ''' </summary>
    Private Function LeeArchivo3327(ByVal sPath As String) As Boolean
        Dim correcto As Boolean = True
        ' The reader is created before the Try, so a failure while opening sPath reaches the
        ' caller instead of the message box below. Encoding.Default is the system ANSI code page.
        Dim objFile As New System.IO.StreamReader(sPath, System.Text.Encoding.Default)
        Dim sLinea As String = ""
        Dim aLinea() As String
        Dim iC As Integer = 0
        Dim iFila As Integer = 0
        Dim oForm As SAPbouiCOM.Form = App.Forms.Item("frmmnt3327")
        Dim oDS As SAPbouiCOM.UserDataSources = oForm.DataSources.UserDataSources
        Dim oMtx As SAPbouiCOM.Matrix = oForm.Items.Item("mtx").Specific

        ' The grid is emptied first, so a load replaces the previous contents, even when the load
        ' later fails.
        oMtx.Clear()
        Try
            ' iFila counts only data rows and so stays in step with the matrix row index. iC
            ' counts every line read, including the header.
            iFila = 1
            Do
                sLinea = objFile.ReadLine()
                If sLinea IsNot Nothing Then
                    aLinea = sLinea.Split(";"c)
                    ' An empty line splits into one field and also stops the load here.
                    If aLinea.Length <> 29 Then
                        correcto = False
                        Exit Do
                    End If
                    ' iC is 0 only on the first line, so the header is checked for 29 fields but
                    ' never added. With a header and two data lines, grid rows 1 and 2 are filled.
                    If iC > 0 Then
                        Dim sLn As String = iFila.ToString()
                        Dim sCod1 As String = aLinea.GetValue(0) : Dim sCod2 As String = aLinea.GetValue(1) : Dim sCod3 As String = aLinea.GetValue(2) : Dim sCod4 As String = aLinea.GetValue(3) : Dim sCod5 As String = aLinea.GetValue(4)
                        Dim sCod6 As String = aLinea.GetValue(5) : Dim sCod7 As String = aLinea.GetValue(6) : Dim sCod8 As String = aLinea.GetValue(7) : Dim sCod9 As String = aLinea.GetValue(8) : Dim sCod10 As String = aLinea.GetValue(9)
                        Dim sCod11 As String = aLinea.GetValue(10) : Dim sCod12 As String = aLinea.GetValue(11) : Dim sCod13 As String = aLinea.GetValue(12) : Dim sCod14 As String = aLinea.GetValue(13) : Dim sCod15 As String = aLinea.GetValue(14)
                        Dim sCod16 As String = aLinea.GetValue(15) : Dim sCod17 As String = aLinea.GetValue(16) : Dim sCod18 As String = aLinea.GetValue(17) : Dim sCod19 As String = aLinea.GetValue(18) : Dim sCod20 As String = aLinea.GetValue(19)
                        Dim sCod21 As String = aLinea.GetValue(20) : Dim sCod22 As String = aLinea.GetValue(21) : Dim sCod23 As String = aLinea.GetValue(22) : Dim sCod24 As String = aLinea.GetValue(23) : Dim sCod25 As String = aLinea.GetValue(24)
                        Dim sCod26 As String = aLinea.GetValue(25) : Dim sCod27 As String = aLinea.GetValue(26) : Dim sCod28 As String = aLinea.GetValue(27) : Dim sCod29 As String = aLinea.GetValue(28)

                        ' The new row is loaded into the data sources, the sources are overwritten
                        ' with the file values, and then the row is written back.
                        oMtx.AddRow()
                        oMtx.GetLineData(iFila)
                        oDS.Item("V_28").Value = sCod1 : oDS.Item("V_27").Value = sCod2 : oDS.Item("V_26").Value = sCod3 : oDS.Item("V_25").Value = sCod4 : oDS.Item("V_24").Value = sCod5
                        oDS.Item("V_23").Value = sCod6 : oDS.Item("V_22").Value = sCod7 : oDS.Item("V_21").Value = sCod8 : oDS.Item("V_20").Value = sCod9 : oDS.Item("V_19").Value = sCod10
                        oDS.Item("V_18").Value = sCod11 : oDS.Item("V_17").Value = sCod12 : oDS.Item("V_16").Value = sCod13 : oDS.Item("V_15").Value = sCod14 : oDS.Item("V_14").Value = sCod15
                        oDS.Item("V_13").Value = sCod16 : oDS.Item("V_12").Value = sCod17 : oDS.Item("V_11").Value = sCod18 : oDS.Item("V_10").Value = sCod19 : oDS.Item("V_9").Value = sCod20
                        oDS.Item("V_8").Value = sCod21 : oDS.Item("V_7").Value = sCod22 : oDS.Item("V_6").Value = sCod23 : oDS.Item("V_5").Value = sCod24 : oDS.Item("V_4").Value = sCod25
                        oDS.Item("V_3").Value = sCod26 : oDS.Item("V_2").Value = sCod27 : oDS.Item("V_1").Value = sCod28 : oDS.Item("V_0").Value = sCod29
                        ' V_0_0 takes the 1-based row number and is not part of the file, so
                        ' GrabaArchivo3327 never writes it.
                        oDS.Item("V_0_0").Value = sLn
                        ' Without SetLineData, the values set on oDS would not reach the grid row.
                        oMtx.SetLineData(iFila)
                        iFila += 1
                    End If
                    iC += 1
                End If
            Loop Until sLinea Is Nothing
        Catch ex As Exception
            App.MessageBox(ex.Message)
            correcto = False
        Finally
            ' Runs on success, on a field-count stop and on an exception, so the file is always
            ' released once it has been opened.
            objFile.Close()
        End Try

        Return correcto
    End Function
End Class
