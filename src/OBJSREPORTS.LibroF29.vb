' Builds the F29 or H62 book report from a table with one row per document, then prints it or
' sends it to Excel. Imprimir_Libro_F29 turns each document into a PlistView line. At the same
' time it adds that document's amounts into a per-classification row of a private DataTable, so a
' subtotal line can be written whenever PCLASIF changes. A sentinel pass after the last document
' writes the final subtotal, a summary line per classification and a grand-total line, all read
' from that DataTable. getfechaddmmaaa formats each document's FECHA for display. Rows should
' arrive ordered by PCLASIF, because a class that reappears after a different one opens a second
' group.
Imports System.Data.SqlClient
Imports System.DateTime

Partial Public Class OBJSREPORTS

    ''' <summary>
    ''' Text shorter than nine characters is split by position into year (characters 1-4), month
    ''' (5-6) and day (7-8); longer text is handed to CDate. The result is day-month-year joined by
    ''' hyphens, and text CDate cannot read throws.
    ''' </summary>
    Private Function getfechaddmmaaa(ByVal fecha1 As String) As String
        Dim lfecha As Date
        Dim dia As String
        Dim mes As String
        Dim ano As String

        If fecha1.Length < 9 Then
            lfecha = CDate(Mid(fecha1, 1, 4) & "/" & Mid(fecha1, 5, 2) & "/" & Mid(fecha1, 7, 2))
        Else
            lfecha = CDate(fecha1)
        End If
        ano = lfecha.Year
        mes = lfecha.Month
        ' Pads to two digits: month 3 becomes "003" and Right keeps "03". The year is not padded.
        mes = Right("00" & mes, 2)
        dia = lfecha.Day
        dia = Right("00" & dia, 2)
        Return dia & "-" & mes & "-" & ano
    End Function
    ''' <summary>
    ''' Excel picks the output target, and ltipo picks the amount-column layout; only "F29" and
    ''' "H62" add any. nro_dec is the rounding scale used when decimals are shown. dtt must hold at
    ''' least one row, because row 0 seeds the first group.
    ''' </summary>
    Public Sub Imprimir_Libro_F29(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As Drawing.Icon, ByVal dtt As DataTable, ByVal borrador As Boolean, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal nro_dec As Integer)

        Dim totaldoc As Decimal
        Dim lv As New PlistView
        Dim i As Int32, k As Int32, j As Int32, l As Int32

        Dim dval As Double, dval2 As Double
        Dim nombre_col As String, fecha As String, svalor0 As String
        Dim valor As Decimal
        Dim Imprime_decimales As Boolean
        ' When this is false, every amount is rounded to whole units and nro_dec is ignored.
        Imprime_decimales = OBJSCOREREPORT.Imprime_decimales

        Dim dt As New DataTable
        Dim dc As New DataColumn
        Dim dw As DataRow
        Dim descripcion, svalor3 As String
        Dim valor3 As Decimal
        valor3 = 0
        Dim neto As String = 0
        Dim no_afecto As String = 0


        ' dt holds one accumulator row per classification and, at the end, the grand total. Its
        ' first three columns are class, name and document count, and every column from index 3 on
        ' is an amount; the subtotal loops depend on that layout.
        dc.ColumnName = dtt.Columns("pclasif").ColumnName
        dc.DataType = System.Type.GetType("System.Int64")
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.ColumnName = dtt.Columns("NAME").ColumnName
        dc.DataType = System.Type.GetType("System.String")
        dt.Columns.Add(dc)


        dc = New DataColumn
        dc.ColumnName = "Docums"
        dc.DataType = System.Type.GetType("System.Int64")
        dt.Columns.Add(dc)


        ' The first seven list columns mirror dtt columns 0 to 6, and the amount columns follow.
        ' Summary lines must therefore add exactly seven leading cells before their amounts to
        ' stay aligned.
        lv.Columns.Add("CL", 18, HorizontalAlignment.Center)
        lv.Columns.Add("TP", 18, HorizontalAlignment.Center)
        lv.Columns.Add(dtt.Columns(2).ColumnName, 50, HorizontalAlignment.Right)
        lv.Columns.Add(dtt.Columns(3).ColumnName, 58, HorizontalAlignment.Right)
        lv.Columns.Add(dtt.Columns(4).ColumnName, 56, HorizontalAlignment.Center)
        lv.Columns.Add(dtt.Columns(5).ColumnName, 64, HorizontalAlignment.Left)
        lv.Columns.Add(dtt.Columns(6).ColumnName, 164, HorizontalAlignment.Left)

        Select Case ltipo
            Case "F29"
                ' F29 takes amount columns from index 7 up to the seventh-from-last, leaving the
                ' final six out of both the list and the totals. H62 stops at the fifth-from-last.
                ' The row loop reuses the same bounds, so values line up with these headers.
                For k = 7 To dtt.Columns.Count - 7
                    ' NETO is shown under the heading AFECTO because its printed value is NETO
                    ' minus NO_AFECTO.
                    If dtt.Columns(k).ColumnName = "NETO" And (ltipo = "COM" Or ltipo = "F29") Then
                        lv.Columns.Add("AFECTO", 65, HorizontalAlignment.Right)
                    Else
                        lv.Columns.Add(dtt.Columns(k).ColumnName, 65, HorizontalAlignment.Right)
                    End If

                    dc = New DataColumn
                    dc.ColumnName = dtt.Columns(k).ColumnName
                    dc.DataType = System.Type.GetType("System.Decimal")
                    dt.Columns.Add(dc)

                Next
            Case "H62"
                For k = 7 To dtt.Columns.Count - 5
                    lv.Columns.Add(dtt.Columns(k).ColumnName, 65, HorizontalAlignment.Right)

                    dc = New DataColumn
                    dc.ColumnName = dtt.Columns(k).ColumnName
                    dc.DataType = System.Type.GetType("System.Decimal")
                    dt.Columns.Add(dc)
                Next
        End Select


        Dim pclasif, lmay As Int32
        Dim nom_pclasif As String
        ' pclasif holds the class being accumulated, and lmay holds the class of the row being
        ' read.
        pclasif = dtt.Rows(0)("PCLASIF")
        lmay = dtt.Rows(0)("PCLASIF")
        nom_pclasif = dtt.Rows(0)("NAME").ToString
        dw = dt.NewRow
        dw("PCLASIF") = dtt.Rows(0)("PCLASIF")
        dw("NAME") = dtt.Rows(0)("NAME").ToString
        ' Docums and every amount start at zero, so the additions below never meet DBNull.
        For l = 2 To dt.Columns.Count - 1
            dw(l) = 0
        Next
        dt.Rows.Add(dw)

        Dim lvs As System.Windows.Forms.ListViewItem
        Dim kk As Integer
        ' The loop runs one step past the last row. When k equals Rows.Count, lmay is set to 999
        ' to force the closing subtotal and the grand totals.
        For k = 0 To dtt.Rows.Count

            If k = dtt.Rows.Count Then
                lmay = 999
            Else
                lmay = dtt.Rows(k)("PCLASIF")
                ' kk points at the newest dt row, which is the current group's accumulator.
                kk = dt.Rows.Count - 1
            End If

            If pclasif = lmay Then
                dt.Rows(kk)("Docums") = dt.Rows(kk)("Docums") + 1
                totaldoc = totaldoc + 1

                If Not Excel Then
                    ' For printing, the description is cut to 28 characters and put in proper
                    ' case; Excel gets the full trimmed text.
                    descripcion = StrConv(Mid(dtt.Rows(k)("descripcion").ToString, 1, 28), vbProperCase)
                Else
                    descripcion = dtt.Rows(k)("descripcion").ToString.Trim
                End If
                lvs = lv.Items.Add(dtt.Rows(k)("PCLASIF").ToString)
                lvs.SubItems.Add(dtt.Rows(k)("TIPO").ToString)
                lvs.SubItems.Add(dtt.Rows(k)("DOCUM").ToString)
                lvs.SubItems.Add(dtt.Rows(k)("NUMERO").ToString)
                fecha = getfechaddmmaaa(dtt.Rows(k)("FECHA").ToString)
                lvs.SubItems.Add(fecha)
                lvs.SubItems.Add(dtt.Rows(k)("RUT").ToString)
                lvs.SubItems.Add(descripcion)
                Select Case ltipo
                    Case "F29"

                        For j = 7 To dtt.Columns.Count - 7
                            nombre_col = dtt.Columns(j).ColumnName
                            ' The value is read as text, with "." swapped for the configured
                            ' decimal separator before CDec converts it.
                            svalor3 = Replace(dtt.Rows(k)(nombre_col).ToString, ".", Eventos.SepDecimal)
                            If Not Imprime_decimales Then
                                valor3 = System.Math.Round(CDec(svalor3.ToString), 0)
                            Else
                                valor3 = System.Math.Round(CDec(svalor3.ToString), nro_dec)
                            End If
                            ' For F29 the NETO cell becomes NETO minus NO_AFECTO, each rounded
                            ' first; for example, NETO 1000 and NO_AFECTO 200 give 800. A zero
                            ' NETO gives 0.
                            If (ltipo = "COM" Or ltipo = "F29") And (nombre_col = "NETO") Then
                                svalor3 = Replace(dtt.Rows(k)("NETO").ToString, ".", Eventos.SepDecimal)
                                no_afecto = Replace(dtt.Rows(k)("NO_AFECTO").ToString, ".", Eventos.SepDecimal)
                                If dtt.Rows(k)("NETO") = 0 Then
                                    valor3 = 0
                                Else
                                    If Not Imprime_decimales Then
                                        valor3 = System.Math.Round(CDec(svalor3.ToString), 0) _
                                     - System.Math.Round(CDec(no_afecto.ToString), 0)
                                    Else
                                        valor3 = System.Math.Round(CDec(svalor3.ToString), nro_dec) _
                                     - System.Math.Round(CDec(no_afecto.ToString), nro_dec)
                                    End If

                                End If
                            End If
                            lvs.SubItems.Add(CStr(valor3))
                            ' The rounded value shown on the line is what enters the group total,
                            ' so a subtotal equals the sum of its printed lines.
                            dt.Rows(kk)(nombre_col) = dt.Rows(kk)(nombre_col) + valor3
                        Next

                    Case "H62"
                        For j = 7 To dtt.Columns.Count - 5
                            nombre_col = dtt.Columns(j).ColumnName
                            svalor3 = Replace(dtt.Rows(k)(nombre_col).ToString, ".", Eventos.SepDecimal)
                            If Not Imprime_decimales Then
                                valor3 = System.Math.Round(CDec(svalor3.ToString), 0)
                            Else
                                valor3 = System.Math.Round(CDec(svalor3.ToString), nro_dec)
                            End If

                            lvs.SubItems.Add(CStr(valor3))
                            dt.Rows(kk)(nombre_col) = dt.Rows(kk)(nombre_col) + valor3
                        Next

                End Select

            Else
                ' On a real row with a new class, the accumulator for the new class is opened
                ' first. The subtotal line is then written for the previous class, which now sits
                ' at kk - 1.
                If lmay <> 999 Then
                    dw = dt.NewRow
                    dw("PCLASIF") = dtt.Rows(k)("PCLASIF").ToString
                    dw("NAME") = dtt.Rows(k)("NAME").ToString
                    For l = 2 To dt.Columns.Count - 1
                        dw(l) = 0
                    Next

                    dt.Rows.Add(dw)
                    kk = dt.Rows.Count - 1
                    lvs = lv.Items.Add(" ")
                    lvs.SubItems.Add(" ")
                    lvs.SubItems.Add(" ")
                    lvs.SubItems.Add("Total : ")
                    lvs.SubItems.Add("[" & dt.Rows(kk - 1)("docums") & "]")
                    ' Class 0 is labelled REZAGADOS and named Facturas Rezagadas.
                    If dt.Rows(kk - 1)("PCLASIF") = 0 Then
                        lvs.SubItems.Add("REZAGADOS")
                        nom_pclasif = "Facturas Rezagadas"
                    Else
                        lvs.SubItems.Add(" Documentos")
                    End If
                    lvs.SubItems.Add(nom_pclasif)
                    ' Starting at index 3 skips class, name and Docums, so only amounts follow the
                    ' seven leading cells.
                    For l = 3 To dt.Columns.Count - 1
                        lvs.SubItems.Add(dt.Rows(kk - 1)(l))
                    Next
                End If

                If lmay <> 999 Then
                    ' nom_pclasif follows the new class so its later subtotal line carries the
                    ' right name.
                    pclasif = lmay
                    nom_pclasif = dtt.Rows(k)("NAME").ToString
                    If pclasif = 0 Then
                        nom_pclasif = "Facturas Rezagadas"
                    End If
                End If
                ' On the sentinel pass, the last group is still at kk because no new row was
                ' opened. It gets its subtotal, then the summary block and the grand total follow.
                If lmay = 999 Then
                    lvs = lv.Items.Add(" ")
                    lvs.SubItems.Add(" ")
                    lvs.SubItems.Add("[" & dt.Rows(kk)("PCLASIF") & "]")
                    lvs.SubItems.Add("Total : ")
                    lvs.SubItems.Add("[" & dt.Rows(kk)("docums") & "]")
                    If dt.Rows(kk)("PCLASIF") = 0 Then
                        lvs.SubItems.Add("REZAGADOS")
                    Else
                        lvs.SubItems.Add(" Documentos")
                    End If
                    lvs.SubItems.Add(nom_pclasif)
                    For l = 3 To dt.Columns.Count - 1
                        lvs.SubItems.Add(dt.Rows(kk)(l))
                    Next


                    ' The grand-total row is appended after all class rows with class 999. The
                    ' loop below adds each class row into it from Docums onward.
                    dw = dt.NewRow
                    dw("PCLASIF") = 999
                    dw("NAME") = "TOTALES GENERALES"
                    For l = 2 To dt.Columns.Count - 1
                        dw(l) = 0
                    Next

                    dt.Rows.Add(dw)
                    j = dt.Rows.Count - 1

                    For i = 0 To dt.Rows.Count - 2
                        ' Each summary line starts with Z in its first cell.
                        lvs = lv.Items.Add("Z")
                        lvs.SubItems.Add(" ")
                        lvs.SubItems.Add("[" & dt.Rows(i)("PCLASIF") & "]")
                        lvs.SubItems.Add("Total : ")
                        lvs.SubItems.Add("[" & Format(dt.Rows(i)("docums"), "#,##0") & "]")
                        If dt.Rows(i)("PCLASIF") = 0 Then
                            lvs.SubItems.Add("REZAGADOS")
                        Else
                            lvs.SubItems.Add(" Documentos")
                        End If
                        lvs.SubItems.Add(dt.Rows(i)("NAME"))
                        dt.Rows(j)("docums") = dt.Rows(j)("docums") + dt.Rows(i)("docums")
                        For l = 3 To dt.Columns.Count - 1
                            lvs.SubItems.Add(dt.Rows(i)(l))
                            dt.Rows(j)(l) = dt.Rows(j)(l) + dt.Rows(i)(l)
                        Next
                    Next

                    lvs = lv.Items.Add("Z")
                    lvs.SubItems.Add(" ")
                    lvs.SubItems.Add(" ")
                    lvs.SubItems.Add("Total : ")
                    ' After the For loop, i equals dt.Rows.Count - 1, the grand-total row at j, so
                    ' these cells show the totals. With three classes, for example, dt has four
                    ' rows and i ends at 3.
                    lvs.SubItems.Add("[" & Format(dt.Rows(i)("docums"), "#,##0") & "]")
                    lvs.SubItems.Add(" Documentos")
                    lvs.SubItems.Add(dt.Rows(i)("NAME"))
                    For l = 3 To dt.Columns.Count - 1
                        lvs.SubItems.Add(dt.Rows(i)(l))
                    Next

                    Exit For
                Else
                    ' Stepping back makes the next pass reread this row. Its class now equals
                    ' pclasif, so the row is listed and added to the new group instead of being
                    ' skipped.
                    k = k - 1
                End If
            End If
        Next

        ' The print path passes the list, titles and decimal count to Print29. The Excel path
        ' passes the list under "L" plus the layout code, such as "LF29".
        If Not Excel Then
            lv.Print29(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else

            Cargar_a_Excel("L" & ltipo, lv)
        End If

    End Sub

End Class
