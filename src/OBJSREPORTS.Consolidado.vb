' Builds a consolidated yearly withholding report, with one row per record of dtt and a closing
' totals row, then sends it either to Excel or to print. Imprimir_Consolidado adjusts each of
' twelve monthly amounts by the matching monthly percentage factor in the first row of dttIPC,
' then sums them. The module-level switches come from shared helpers:
' OBJSCOREREPORT.Imprime_decimales picks 0 or 2 decimals, and SepDecimal replaces the stored
' period before numeric conversion. The grid is a PlistView, and its column count must match the
' subitems added per row, since each row adds four subitems after its number.
Partial Public Class OBJSREPORTS


    Public Sub Imprimir_Consolidado(ByVal excel As String, ByVal ano As String, ByVal dttIPC As DataTable, ByVal dtt As DataTable, ByVal tipo As String, ByVal icono As Drawing.Icon, ByVal Borrador As Boolean, Empresa As String, nro_dec As Integer)
        Dim Importe As Object
        ' One flag drives both the rounding precision of each monthly adjustment and the display
        ' format of the rows and totals.
        Dim imprime_decimales As Boolean = OBJSCOREREPORT.Imprime_decimales()

        Dim oLista As New PlistView


        Dim r, c, x As Integer


        Dim ftasa As Decimal = dttIPC.Rows(0).Item("U_FacAnual")
        If ftasa <= 0 Then
            ftasa = 0
        End If

        ' These five column headers fix the shape of every row; each row below adds exactly four
        ' subitems after the item text.
        oLista.Columns.Add(vbCrLf & "Nro", 60, HorizontalAlignment.Center)
        oLista.Columns.Add("R.U.T." & vbCrLf & "Receptor", 80, HorizontalAlignment.Center)
        oLista.Columns.Add("Monto Retenido" & vbCrLf & "Anual", 90, HorizontalAlignment.Right)
        oLista.Columns.Add("Monto Retenido" & vbCrLf & "Actual", 90, HorizontalAlignment.Right)
        oLista.Columns.Add("Número de" & vbCrLf & "Certificado", 60, HorizontalAlignment.Center)


        Dim oLista1 As ListViewItem
        ' These hold one record's monthly adjusted amounts and are overwritten on every pass,
        ' since each branch assigns either a value or zero.
        Dim re01, re02, re03, re04, re05, re06, re07, re08, re09, re10, re11, re12, re_total As Decimal

        Dim Total_Monto As Decimal = 0
        Dim Total_Mont_Aux As Decimal = 0

        Dim Monto_Reten As Decimal = 0
        Dim Numero_Cert As Integer = 0

        Dim numdec As Integer = 0
        If imprime_decimales = False Then
            numdec = 0
        Else
            numdec = 2
        End If

        ' The range runs to Rows.Count inclusive, and the check below leaves the loop at that
        ' index, so only rows 0 through Count-1 are read; an empty dtt yields only the totals row.
        For r = 0 To dtt.Rows.Count

            If r = dtt.Rows.Count Then
                Exit For
            End If

            ' The text is compared with 0 through late-bound Object conversion, so an empty or
            ' zero amount skips the factor lookup and leaves the month at zero.
            Importe = Replace(dtt.Rows(r).Item("U_Reten_01").ToString, ".", SepDecimal)
            If Importe <> 0 Then
                ' The amount is multiplied by one plus the month's percentage, for example 1000
                ' with U_Facmen1 = 2.5 gives 1000 × 1.025 = 1025, rounded to numdec places, so
                ' 1025 with decimals off.
                re01 = CDec(Replace(dtt.Rows(r).Item("U_Reten_01").ToString, ".", SepDecimal)) * (1 + (CDec(Replace(dttIPC.Rows(0).Item("U_Facmen1").ToString, ".", SepDecimal)) / 100))
                re01 = Math.Round(re01, numdec)
            Else
                re01 = 0
            End If

            Importe = Replace(dtt.Rows(r).Item("U_Reten_02").ToString, ".", SepDecimal)
            If Importe <> 0 Then
                re02 = CDec(Replace(dtt.Rows(r).Item("U_Reten_02").ToString, ".", SepDecimal)) * (1 + (CDec(Replace(dttIPC.Rows(0).Item("U_Facmen2").ToString, ".", SepDecimal)) / 100))
                re02 = Math.Round(re02, numdec)
            Else
                re02 = 0
            End If

            Importe = Replace(dtt.Rows(r).Item("U_Reten_03").ToString, ".", SepDecimal)
            If Importe <> 0 Then
                re03 = CDec(Replace(dtt.Rows(r).Item("U_Reten_03").ToString, ".", SepDecimal)) * (1 + (CDec(Replace(dttIPC.Rows(0).Item("U_Facmen3").ToString, ".", SepDecimal)) / 100))
                re03 = Math.Round(re03, numdec)
            Else
                re03 = 0
            End If

            Importe = Replace(dtt.Rows(r).Item("U_Reten_04").ToString, ".", SepDecimal)
            If Importe <> 0 Then
                re04 = CDec(Replace(dtt.Rows(r).Item("U_Reten_04").ToString, ".", SepDecimal)) * (1 + (CDec(Replace(dttIPC.Rows(0).Item("U_Facmen4").ToString, ".", SepDecimal)) / 100))
                re04 = Math.Round(re04, numdec)
            Else
                re04 = 0
            End If

            Importe = Replace(dtt.Rows(r).Item("U_Reten_05").ToString, ".", SepDecimal)
            If Importe <> 0 Then
                re05 = CDec(Replace(dtt.Rows(r).Item("U_Reten_05").ToString, ".", SepDecimal)) * (1 + (CDec(Replace(dttIPC.Rows(0).Item("U_Facmen5").ToString, ".", SepDecimal)) / 100))
                re05 = Math.Round(re05, numdec)
            Else
                re05 = 0
            End If

            Importe = Replace(dtt.Rows(r).Item("U_Reten_06").ToString, ".", SepDecimal)
            If Importe <> 0 Then
                re06 = CDec(Replace(dtt.Rows(r).Item("U_Reten_06").ToString, ".", SepDecimal)) * (1 + (CDec(Replace(dttIPC.Rows(0).Item("U_Facmen6").ToString, ".", SepDecimal)) / 100))
                re06 = Math.Round(re06, numdec)
            Else
                re06 = 0
            End If

            Importe = Replace(dtt.Rows(r).Item("U_Reten_07").ToString, ".", SepDecimal)
            If Importe <> 0 Then
                re07 = CDec(Replace(dtt.Rows(r).Item("U_Reten_07").ToString, ".", SepDecimal)) * (1 + (CDec(Replace(dttIPC.Rows(0).Item("U_Facmen7").ToString, ".", SepDecimal)) / 100))
                re07 = Math.Round(re07, numdec)
            Else
                re07 = 0
            End If

            Importe = Replace(dtt.Rows(r).Item("U_Reten_08").ToString, ".", SepDecimal)
            If Importe <> 0 Then
                re08 = CDec(Replace(dtt.Rows(r).Item("U_Reten_08").ToString, ".", SepDecimal)) * (1 + (CDec(Replace(dttIPC.Rows(0).Item("U_Facmen8").ToString, ".", SepDecimal)) / 100))
                re08 = Math.Round(re08, numdec)
            Else
                re08 = 0
            End If

            Importe = Replace(dtt.Rows(r).Item("U_Reten_09").ToString, ".", SepDecimal)
            If Importe <> 0 Then
                re09 = CDec(Replace(dtt.Rows(r).Item("U_Reten_09").ToString, ".", SepDecimal)) * (1 + (CDec(Replace(dttIPC.Rows(0).Item("U_Facmen9").ToString, ".", SepDecimal)) / 100))
                re09 = Math.Round(re09, numdec)
            Else
                re09 = 0
            End If

            Importe = Replace(dtt.Rows(r).Item("U_Reten_10").ToString, ".", SepDecimal)
            If Importe <> 0 Then
                re10 = CDec(Replace(dtt.Rows(r).Item("U_Reten_10").ToString, ".", SepDecimal)) * (1 + (CDec(Replace(dttIPC.Rows(0).Item("U_Facmen10").ToString, ".", SepDecimal)) / 100))
                re10 = Math.Round(re10, numdec)
            Else
                re10 = 0
            End If

            Importe = Replace(dtt.Rows(r).Item("U_Reten_11").ToString, ".", SepDecimal)
            If Importe <> 0 Then
                re11 = CDec(Replace(dtt.Rows(r).Item("U_Reten_11").ToString, ".", SepDecimal)) * (1 + (CDec(Replace(dttIPC.Rows(0).Item("U_Facmen11").ToString, ".", SepDecimal)) / 100))
                re11 = Math.Round(re11, numdec)
            Else
                re11 = 0
            End If

            Importe = Replace(dtt.Rows(r).Item("U_Reten_12").ToString, ".", SepDecimal)
            If Importe <> 0 Then
                re12 = CDec(Replace(dtt.Rows(r).Item("U_Reten_12").ToString, ".", SepDecimal)) * (1 + (CDec(Replace(dttIPC.Rows(0).Item("U_Facmen12").ToString, ".", SepDecimal)) / 100))
                re12 = Math.Round(re12, numdec)
            Else
                re12 = 0
            End If

            ' This sum of the twelve already-rounded months is shown in the "Actual" column and
            ' feeds Total_Mont_Aux.
            re_total = re01 + re02 + re03 + re04 + re05 + re06 + re07 + re08 + re09 + re10 + re11 + re12

            ' Row numbers start at 1, while r stays zero-based for indexing dtt.
            oLista1 = oLista.Items.Add(r + 1)
            oLista1.SubItems.Add(dtt.Rows(r).Item("U_rut").ToString)


            Dim monto_actual As String
            monto_actual = dtt.Rows(r).Item("U_Reten_Ac").ToString

            ' The period is replaced with SepDecimal before CDec, so the string assigned just
            ' above is discarded.
            monto_actual = Replace(dtt.Rows(r).Item("U_Reten_Ac").ToString, ".", SepDecimal)


            Monto_Reten = CDec(monto_actual)
            ' The certificate value is converted implicitly to Integer, so a non-numeric or empty
            ' U_Certif raises a conversion error here.
            Numero_Cert = dtt.Rows(r).Item("U_Certif")

            If imprime_decimales = False Then

                oLista1.SubItems.Add(Format(Math.Round(Monto_Reten, 0), "#,##0").ToString)
                oLista1.SubItems.Add(Format(Math.Round(re_total, 0), "#,##0"))
                oLista1.SubItems.Add(Numero_Cert)

                ' Totals accumulate the rounded values, so the footer equals the sum of the
                ' figures shown in the rows rather than of unrounded amounts.
                Total_Monto = Total_Monto + Math.Round(Monto_Reten, 0)
                Total_Mont_Aux = Total_Mont_Aux + Math.Round(re_total, 0)
            Else
                oLista1.SubItems.Add(Format(Math.Round(Monto_Reten, 2), "#,##0.00").ToString)
                oLista1.SubItems.Add(Format(Math.Round(re_total, 2), "#,##0.00"))
                oLista1.SubItems.Add(Numero_Cert)

                Total_Monto = Total_Monto + Math.Round(Monto_Reten, 2)
                Total_Mont_Aux = Total_Mont_Aux + Math.Round(re_total, 2)

            End If


        Next

        ' A fixed "Z" marks the totals row in the number column in place of a row count.
        oLista1 = oLista.Items.Add("Z")
        oLista1.SubItems.Add("Totales")

        If imprime_decimales = False Then

            oLista1.SubItems.Add(Format(Total_Monto, "#,##0"))
            oLista1.SubItems.Add(Format(Total_Mont_Aux, "#,##0"))


        Else
            oLista1.SubItems.Add(Format(Total_Monto, "#,##0.00"))
            oLista1.SubItems.Add(Format(Total_Mont_Aux, "#,##0.00"))

        End If

        ' A blank last cell keeps the totals row the same width as the data rows, since the
        ' certificate column has no total.
        oLista1.SubItems.Add(" ")

        Dim Libro = "CER"


        ' The excel string is converted implicitly to Boolean, so it must hold a value such as
        ' "True" or "False". When true, the grid goes to Excel under the name "CONSOCER" and
        ' printing is skipped.
        If excel Then
            Cargar_a_Excel("CONSO" & Libro, oLista)
            Exit Sub
        End If

        ' When not exporting, the grid is printed with the company and a title that appends the
        ' year, and nro_dec is passed on independently of the numdec used for the amounts above.
        oLista.Print_Balance(Libro, icono, Borrador, Empresa, "CONSOLIDADO DE HONORARIOS " & ano, " ", " ", nro_dec)

    End Sub

End Class
