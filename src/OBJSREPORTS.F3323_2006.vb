' Turns a per-taxpayer DataTable of VAT amounts into a printable grid and sends it to
' PlistView.Print. Each table row with a non-zero amount becomes one grid row, and running totals
' are kept as the rows are added. The shared OBJSCOREREPORT.Imprime_decimales switch decides
' whether money cells show zero or two decimals. After the data rows come a totals row and two
' rows holding the prior-year and next-year VAT strings supplied by the caller. The columns are
' declared before any rows are added, and each row adds 13 cells so that it lines up with the 13
' headers.
Imports System.Data
Imports System.Data.SqlClient

Imports System.Math
Partial Public Class OBJSREPORTS

    ''' <summary>
    ''' Builds and prints the report in one pass. dtt must expose rut, IVA_Compras,
    ''' Retencion_Compras, DocCompras, CreditoCompras, DocCreditoCompras, IVA_Ventas,
    ''' Retencion_Ventas, DocVentas, CreditoVentas and DocCreditoVtas. The values ltipo, icono,
    ''' borrador, empresa, the three titles and nro_dec go straight to Print.
    ''' </summary>
    Public Sub Imprimir_F3323_2006(ByVal ltipo As String, ByVal icono As System.Drawing.Icon, _
                              ByVal dtt As System.Data.DataTable, _
                              ByVal borrador As Boolean, ByVal empresa As String, _
                              ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, _
                              ByVal IVAanterior As String, ByVal IVAPosterior As String, ByVal nro_dec As Integer)

        Dim mfor As Integer
        Dim lin As ListViewItem
        ' Running counter written into the Sec column; it counts only printed rows, so skipped
        ' all-zero rows leave no gaps in the numbering.
        Dim sec As Integer = 0


        ' Read once at the start; False gives whole-number cells, and True gives two decimals for
        ' the money columns while document counts stay whole.
        Dim Imprime_decimales As Boolean
        Imprime_decimales = OBJSCOREREPORT.Imprime_decimales


        ' The money totals are Decimal, and the four document-count totals are Long because their
        ' source values are rounded to whole numbers before being added.
        Dim totalIvaVentas As Decimal
        totalIvaVentas = 0
        Dim totalIvaCompras As Decimal
        totalIvaCompras = 0
        Dim totalRetenidoVentas As Decimal
        totalRetenidoVentas = 0
        Dim totalRetenidoCompras As Decimal
        totalRetenidoCompras = 0
        Dim totalDocCompras As Long
        totalDocCompras = 0
        Dim totalDocVentas As Long
        totalDocVentas = 0
        Dim totalCreditoCompras As Decimal
        totalCreditoCompras = 0
        Dim totalCreditoVentas As Decimal
        totalCreditoVentas = 0
        Dim totalDocCreditoCompras As Long
        totalDocCreditoCompras = 0
        Dim totalDocCreditoVentas As Long
        totalDocCreditoVentas = 0


        'Declarar el listview
        Dim listview_imprimir As New PlistView
        ' Single-word headers start with a line break so that they sit on the second header line,
        ' level with the second half of the two-line headers.
        listview_imprimir.Columns.Add("" & vbCr & vbLf & "Nº", 15, HorizontalAlignment.Left)
        listview_imprimir.Columns.Add("" & vbCr & vbLf & "RUT", 90, HorizontalAlignment.Center)
        listview_imprimir.Columns.Add("" & vbCr & vbLf & "IVA Compras", 80, HorizontalAlignment.Right)
        listview_imprimir.Columns.Add("IVA Compras" & vbCr & vbLf & "Retenido", 80, HorizontalAlignment.Right)
        listview_imprimir.Columns.Add("Doctos" & vbCr & vbLf & "Recib.", 60, HorizontalAlignment.Right)
        listview_imprimir.Columns.Add("IVA N.Cred" & vbCr & vbLf & "Recibidas", 80, HorizontalAlignment.Right)
        listview_imprimir.Columns.Add("Cant.N.C." & vbCr & vbLf & "Recibidas", 60, HorizontalAlignment.Right)
        listview_imprimir.Columns.Add("" & vbCr & vbLf & "IVA Ventas", 80, HorizontalAlignment.Right)
        listview_imprimir.Columns.Add("IVA Ventas" & vbCr & vbLf & "No Retenido", 80, HorizontalAlignment.Right)
        listview_imprimir.Columns.Add("Doctos" & vbCr & vbLf & "Emitidos", 60, HorizontalAlignment.Right)
        listview_imprimir.Columns.Add("IVA N.C." & vbCr & vbLf & "Emitidas", 80, HorizontalAlignment.Right)
        listview_imprimir.Columns.Add("Cant.N.C." & vbCr & vbLf & "Emitidas", 60, HorizontalAlignment.Right)
        listview_imprimir.Columns.Add("" & vbCr & vbLf & "Sec", 30, HorizontalAlignment.Right)

        ' The upper bound is one past the last row, and the next line leaves the loop there, so
        ' only indexes 0 to Count-1 are read. An empty table skips the loop but still prints zero
        ' totals.
        For mfor = 0 To dtt.Rows.Count
            If mfor = dtt.Rows.Count Then Exit For
            ' A row is dropped only when all six amount columns are zero. The document-count
            ' columns are not checked, so a row with counts but no amounts is still omitted.
            If dtt.Rows(mfor).Item("Iva_Ventas") = 0 And _
               dtt.Rows(mfor).Item("IVA_Compras") = 0 And _
               dtt.Rows(mfor).Item("Retencion_Ventas") = 0 And _
               dtt.Rows(mfor).Item("Retencion_Compras") = 0 And _
               dtt.Rows(mfor).Item("CreditoVentas") = 0 And _
               dtt.Rows(mfor).Item("CreditoCompras") = 0 Then Continue For
            sec = sec + 1
            ' Data rows carry a blank first cell, while the summary rows below use "Z" and "X"
            ' there instead.
            lin = listview_imprimir.Items.Add(" ")
            lin.SubItems.Add(dtt.Rows(mfor).Item("rut").ToString)

            ' In this branch the "#,###" pattern prints nothing for zero. For example, a row with
            ' IVA_Compras 0 and IVA_Ventas 1234.4 shows an empty purchase cell and 1,234 for
            ' sales.
            If Imprime_decimales = False Then
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("IVA_Compras"), 0), "#,###").ToString)
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("Retencion_Compras"), 0), "#,###").ToString)
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("DocCompras"), 0), "#,###").ToString)
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("CreditoCompras"), 0), "#,###").ToString)
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("DocCreditoCompras"), 0), "#,###").ToString)
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("IVA_Ventas"), 0), "#,###").ToString)
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("Retencion_Ventas"), 0), "#,###").ToString)
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("DocVentas"), 0), "#,###").ToString)
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("CreditoVentas"), 0), "#,###").ToString)
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("DocCreditoVtas"), 0), "#,###").ToString)

                lin.SubItems.Add(Format(Math.Round(sec, 0), "#,##0").ToString)

                ' Totals add the already rounded values, so the totals row equals the sum of the
                ' printed cells. Math.Round rounds halves to even, so 2.5 becomes 2 and 3.5
                ' becomes 4.
                totalIvaVentas = totalIvaVentas + Math.Round(dtt.Rows(mfor).Item("IVA_Ventas"), 0)
                totalIvaCompras = totalIvaCompras + Math.Round(dtt.Rows(mfor).Item("IVA_Compras"), 0)
                totalRetenidoVentas = totalRetenidoVentas + Math.Round(dtt.Rows(mfor).Item("Retencion_Ventas"), 0)
                totalRetenidoCompras = totalRetenidoCompras + Math.Round(dtt.Rows(mfor).Item("Retencion_Compras"), 0)
                totalDocCompras = totalDocCompras + Math.Round(dtt.Rows(mfor).Item("DocCompras"), 0)
                totalDocVentas = totalDocVentas + Math.Round(dtt.Rows(mfor).Item("DocVentas"), 0)
                totalDocCreditoCompras = totalDocCreditoCompras + Math.Round(dtt.Rows(mfor).Item("DocCreditoCompras"), 0)
                totalDocCreditoVentas = totalDocCreditoVentas + Math.Round(dtt.Rows(mfor).Item("DocCreditoVtas"), 0)
                totalCreditoCompras = totalCreditoCompras + Math.Round(dtt.Rows(mfor).Item("CreditoCompras"), 0)
                totalCreditoVentas = totalCreditoVentas + Math.Round(dtt.Rows(mfor).Item("CreditoVentas"), 0)

            Else
                ' Money columns use "#,##0.00" here, which shows zero as 0.00 rather than a blank
                ' cell.
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("IVA_Compras"), 2), "#,##0.00").ToString)
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("Retencion_Compras"), 2), "#,##0.00").ToString)
                ' Document counts stay whole numbers and keep the "#,###" pattern, so a zero count
                ' is blank in both modes.
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("DocCompras"), 0), "#,###").ToString)
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("CreditoCompras"), 2), "#,##0.00").ToString)
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("DocCreditoCompras"), 0), "#,###").ToString)
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("IVA_Ventas"), 2), "#,##0.00").ToString)
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("Retencion_Ventas"), 2), "#,##0.00").ToString)
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("DocVentas"), 0), "#,###").ToString)
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("CreditoVentas"), 2), "#,##0.00").ToString)
                lin.SubItems.Add(Format(Math.Round(dtt.Rows(mfor).Item("DocCreditoVtas"), 0), "#,###").ToString)

                lin.SubItems.Add(Format(Math.Round(sec, 0), "#,##0").ToString)

                totalIvaVentas = totalIvaVentas + Math.Round(dtt.Rows(mfor).Item("IVA_Ventas"), 2)
                totalIvaCompras = totalIvaCompras + Math.Round(dtt.Rows(mfor).Item("IVA_Compras"), 2)
                totalRetenidoVentas = totalRetenidoVentas + Math.Round(dtt.Rows(mfor).Item("Retencion_Ventas"), 2)
                totalRetenidoCompras = totalRetenidoCompras + Math.Round(dtt.Rows(mfor).Item("Retencion_Compras"), 2)
                totalDocCompras = totalDocCompras + Math.Round(dtt.Rows(mfor).Item("DocCompras"), 0)
                totalDocVentas = totalDocVentas + Math.Round(dtt.Rows(mfor).Item("DocVentas"), 0)
                totalDocCreditoCompras = totalDocCreditoCompras + Math.Round(dtt.Rows(mfor).Item("DocCreditoCompras"), 0)
                totalDocCreditoVentas = totalDocCreditoVentas + Math.Round(dtt.Rows(mfor).Item("DocCreditoVtas"), 0)
                totalCreditoCompras = totalCreditoCompras + Math.Round(dtt.Rows(mfor).Item("CreditoCompras"), 2)
                totalCreditoVentas = totalCreditoVentas + Math.Round(dtt.Rows(mfor).Item("CreditoVentas"), 2)
            End If

        Next
        ' Reset so that the Sec cell of the three summary rows shows 0 instead of the last row
        ' number.
        sec = 0

        lin = listview_imprimir.Items.Add("Z")
        lin.SubItems.Add("Totales")
        If Imprime_decimales = False Then
            ' Totals use "#,##0", so a zero total prints 0 even though zero data cells above it
            ' are blank.
            lin.SubItems.Add(Format(totalIvaCompras, "#,##0"))
            lin.SubItems.Add(Format(totalRetenidoCompras, "#,##0"))
            lin.SubItems.Add(Format(totalDocCompras, "#,##0"))
            lin.SubItems.Add(Format(totalCreditoCompras, "#,##0"))
            lin.SubItems.Add(Format(totalDocCreditoCompras, "#,##0"))
            lin.SubItems.Add(Format(totalIvaVentas, "#,##0"))
            lin.SubItems.Add(Format(totalRetenidoVentas, "#,##0"))
            lin.SubItems.Add(Format(totalDocVentas, "#,##0"))
            lin.SubItems.Add(Format(totalCreditoVentas, "#,##0"))
            lin.SubItems.Add(Format(totalDocCreditoVentas, "#,##0"))
            lin.SubItems.Add(sec)
        Else
            lin.SubItems.Add(Format(totalIvaCompras, "#,##0.00"))
            lin.SubItems.Add(Format(totalRetenidoCompras, "#,##0.00"))
            lin.SubItems.Add(Format(totalDocCompras, "#,##0"))
            lin.SubItems.Add(Format(totalCreditoCompras, "#,##0.00"))
            lin.SubItems.Add(Format(totalDocCreditoCompras, "#,##0"))
            lin.SubItems.Add(Format(totalIvaVentas, "#,##0.00"))
            lin.SubItems.Add(Format(totalRetenidoVentas, "#,##0.00"))
            lin.SubItems.Add(Format(totalDocVentas, "#,##0"))
            lin.SubItems.Add(Format(totalCreditoVentas, "#,##0.00"))
            lin.SubItems.Add(Format(totalDocCreditoVentas, "#,##0"))
            lin.SubItems.Add(sec)
        End If

        lin = listview_imprimir.Items.Add("X")
        lin.SubItems.Add("IVA Año Ant.")
        ' The prior-year figure goes under the IVA Compras column. Val takes the leading number of
        ' the string and gives 0 for text that does not start with one. "#,##0" drops decimals
        ' whatever Imprime_decimales says.
        lin.SubItems.Add(Format(Val(IVAanterior), "#,##0"))
        ' Nine blank cells plus Sec fill the row out to the 13 columns.
        lin.SubItems.Add(" ")
        lin.SubItems.Add(" ")
        lin.SubItems.Add(" ")
        lin.SubItems.Add(" ")
        lin.SubItems.Add(" ")
        lin.SubItems.Add(" ")
        lin.SubItems.Add(" ")
        lin.SubItems.Add(" ")
        lin.SubItems.Add(" ")
        lin.SubItems.Add(sec)


        lin = listview_imprimir.Items.Add("X")
        lin.SubItems.Add("IVA Año Sig.")
        ' Same layout as the prior-year row; the next-year string is converted by Val and shown as
        ' a whole number under IVA Compras.
        lin.SubItems.Add(Format(Val(IVAPosterior), "#,##0"))
        lin.SubItems.Add(" ")
        lin.SubItems.Add(" ")
        lin.SubItems.Add(" ")
        lin.SubItems.Add(" ")
        lin.SubItems.Add(" ")
        lin.SubItems.Add(" ")
        lin.SubItems.Add(" ")
        lin.SubItems.Add(" ")
        lin.SubItems.Add(" ")
        lin.SubItems.Add(sec)
        ' nro_dec is handed to Print separately from Imprime_decimales, which has already fixed
        ' how the cells were formatted.
        listview_imprimir.Print(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, nro_dec)

    End Sub
End Class
