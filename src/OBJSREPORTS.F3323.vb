' Prints an IVA summary per RUT, with one row per DataTable row and a final totals row. The six
' columns are defined first, so each row adds its first-column text and then exactly five
' subitems. The shared Imprime_decimales flag picks whole-number or two-decimal rounding for both
' the rows and the totals. The filled list then prints itself.
Imports System.Drawing.Printing
Imports System.Data.SqlClient
Imports System.Object
Partial Public Class OBJSREPORTS


    Public Sub Imprimir_F3323(ByVal ltipo As String, ByVal icono As System.Drawing.Icon, ByVal dtt As DataTable, ByVal borrador As Boolean, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal nro_dec As Integer)
        Dim imprime_decimales As Boolean
        ' Read once, so the rows and the totals use the same precision.
        imprime_decimales = OBJSCOREREPORT.Imprime_decimales
        Dim p As New PlistView
        p.Columns.Add(vbCrLf + "Nº", 20, HorizontalAlignment.Left)
        p.Columns.Add(vbCrLf + "RUT", 60, HorizontalAlignment.Center)
        p.Columns.Add("I.V.A." + vbCrLf + "Débito", 80, HorizontalAlignment.Right)
        p.Columns.Add("Retención." + vbCrLf + "IVA Débito", 80, HorizontalAlignment.Right)
        p.Columns.Add("I.V.A." + vbCrLf + "Crébito", 80, HorizontalAlignment.Right)
        p.Columns.Add("Retención" + vbCrLf + "IVA Crébito", 80, HorizontalAlignment.Right)

        Dim pp, i, j As Integer
        Dim li As ListViewItem


        Dim tot1, tot2, tot3, tot4 As Decimal
        tot1 = 0
        tot2 = 0
        tot3 = 0
        tot4 = 0


        For i = 0 To dtt.Rows.Count
            ' The loop bound is Count, and this exit stops before reading past the last row. An
            ' empty table prints only the totals row.
            If i = dtt.Rows.Count Then Exit For
            ' Rows whose four amounts are all zero are left out of both the report and the totals.
            If dtt.Rows(i).Item("IVA_Ventas") = 0 And dtt.Rows(i).Item("IVA_Compras") = 0 And _
            dtt.Rows(i).Item("Retencion_Ventas") = 0 And dtt.Rows(i).Item("Retencion_compras") = 0 Then Continue For
            li = p.Items.Add(" ")
            li.SubItems.Add(dtt.Rows(i).Item("rut").ToString)
            If imprime_decimales = False Then
                ' With "#,###" a zero amount prints as an empty cell, while 1234.6 prints as
                ' "1,235". The totals row uses "#,##0" and shows "0" instead.
                li.SubItems.Add(Format(Math.Round(dtt.Rows(i).Item("IVA_Ventas"), 0), "#,###").ToString)
                li.SubItems.Add(Format(Math.Round(dtt.Rows(i).Item("Retencion_Ventas"), 0), "#,###").ToString)
                li.SubItems.Add(Format(Math.Round(dtt.Rows(i).Item("IVA_Compras"), 0), "#,###").ToString)
                li.SubItems.Add(Format(Math.Round(dtt.Rows(i).Item("Retencion_Compras"), 0), "#,###").ToString)
                ' Totals add the rounded values so they match the printed cells. Two rows of 0.4
                ' each print blank and total 0, not 1.
                tot1 += Math.Round(dtt.Rows(i).Item("IVA_Ventas"), 0)
                tot2 += Math.Round(dtt.Rows(i).Item("IVA_Compras"), 0)
                tot3 += Math.Round(dtt.Rows(i).Item("Retencion_Ventas"), 0)
                tot4 += Math.Round(dtt.Rows(i).Item("Retencion_Compras"), 0)
            Else
                li.SubItems.Add(Format(Math.Round(dtt.Rows(i).Item("IVA_Ventas"), 2), "#,##0.00").ToString)
                li.SubItems.Add(Format(Math.Round(dtt.Rows(i).Item("Retencion_Ventas"), 2), "#,##0.00").ToString)
                li.SubItems.Add(Format(Math.Round(dtt.Rows(i).Item("IVA_Compras"), 2), "#,##0.00").ToString)
                li.SubItems.Add(Format(Math.Round(dtt.Rows(i).Item("Retencion_Compras"), 2), "#,##0.00").ToString)
                tot1 += Math.Round(dtt.Rows(i).Item("IVA_Ventas"), 2)
                tot2 += Math.Round(dtt.Rows(i).Item("IVA_Compras"), 2)
                tot3 += Math.Round(dtt.Rows(i).Item("Retencion_Ventas"), 2)
                tot4 += Math.Round(dtt.Rows(i).Item("Retencion_Compras"), 2)
            End If
        Next

        li = p.Items.Add("Z")
        li.SubItems.Add("Totales")
        If imprime_decimales = False Then
            ' The order tot1, tot3, tot2, tot4 follows the columns: debit IVA, debit retention,
            ' credit IVA, credit retention.
            li.SubItems.Add(Format(tot1, "#,##0"))
            li.SubItems.Add(Format(tot3, "#,##0"))
            li.SubItems.Add(Format(tot2, "#,##0"))
            li.SubItems.Add(Format(tot4, "#,##0"))
        Else
            li.SubItems.Add(Format(tot1, "#,##0.00"))
            li.SubItems.Add(Format(tot3, "#,##0.00"))
            li.SubItems.Add(Format(tot2, "#,##0.00"))
            li.SubItems.Add(Format(tot4, "#,##0.00"))

        End If
        ' nro_dec only reaches Print; cell formatting here depends on imprime_decimales alone.
        p.Print(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, nro_dec)
    End Sub
End Class
