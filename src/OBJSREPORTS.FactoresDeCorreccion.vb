' Builds two reports on a PlistView grid and then either prints each through Print_COR or hands it
' to Cargar_a_Excel, depending on the Excel flag. The first report walks production-order
' component rows. Each time the order number changes it writes a header block for the order, then
' one line per component with its original and corrected cost, then closing total and unit-cost
' lines. The second report lists one line per row with currency, situation code and label, and
' factor. In both reports the first column holds a short tag ("0" to "5" or "Z") that marks the
' kind of line.
Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Public Class OBJSREPORTS

    ''' <summary>
    ''' Expects dtt sorted by Ow_Docnum, because a new order block starts whenever that value
    ''' differs from the previous row's. TotArtic totals the original cost and Tot_Articulo the
    ''' corrected cost, each per order. On an empty table the loop never runs, but the closing total
    ''' and unit-cost lines are still added, with an empty item code and zero totals.
    ''' </summary>
    Public Sub Correc_Productos_En_OrdenProduc(Excel As Boolean, ltipo _
         As String, dtt As DataTable, empresa As String, titulo1 As String, titulo2 As String, titulo3 As String, sucursal As String, nro_dec As Integer)

        Dim Plista As New PlistView

        ' Every item added below carries a tag plus eight subitems, so its values line up under
        ' these nine columns.
        With Plista
            .Columns.Add("Tip", 15, HorizontalAlignment.Left)
            .Columns.Add("Articulo", 70, HorizontalAlignment.Left)
            .Columns.Add("Descripcion", 120, HorizontalAlignment.Left)
            .Columns.Add("O", 10, HorizontalAlignment.Right)
            .Columns.Add("Cantidad", 55, HorizontalAlignment.Right)
            .Columns.Add("Costo Unit", 70, HorizontalAlignment.Right)
            .Columns.Add("Costo Total", 70, HorizontalAlignment.Right)
            .Columns.Add("Costo Corr.", 70, HorizontalAlignment.Right)
            .Columns.Add("Csto Tot Corr.", 70, HorizontalAlignment.Right)

        Dim u, correc As Integer
        Dim a, b As Long
        Dim c As Decimal
        Dim oItem As ListViewItem
        Dim TipoPrint, TipoPrint_Ant As String
        TipoPrint = "1"
        TipoPrint_Ant = "1"
        Dim d, e, TotArtic, Tot_Articulo As Decimal
        Dim Tot_Cantid, TOT_Bolante, Factor_C As Decimal

        Dim DE_Docnum As String
        Dim Docnumero As Long = 0
        Dim Docnumero_Ant As Long = 0
        Dim Cantidad, Costo_Cab, Costo_Det, Fecha, Docentry_Ant As Decimal
        Dim DE_ItemCode As String
        Dim Warehouse As String
        Dim Item_Name_Ant, Item_Name As String
        Dim Fechadad As String
        Dim nro_orden As Integer
        Dim ItemCode_Ant As String = ""
        Dim Costo, Costo_CORR, Factor, Dif_Costos As Double
        Dim FechaCierre As String
        Dim Pic1 As System.Drawing.Icon
        Dim Con_Color As Boolean

        ' Each row is one component of an order, and the order's own fields (number, close date,
        ' product, completed quantity) are read from that same row.
        For i = 0 To dtt.Rows.Count - 1

            ' The first row opens the first order's header. This also sets nro_orden, so the
            ' change test below is false for that row.
            If i = 0 Then
                nro_orden = CInt(dtt.Rows(i).Item("Ow_Docnum"))
                FechaCierre = getfechaddmmaaa(dtt.Rows(i).Item("Ow_CloseDate").ToString)
                ItemCode_Ant = dtt.Rows(i).Item("Ow_ItemCode")
                Item_Name_Ant = Mid(dtt.Rows(i).Item("Ord_ItemName"), 1, 35)
                ' Tot_Cantid keeps the order's completed quantity until the next order break and
                ' is the divisor for the unit-cost line.
                Tot_Cantid = dtt.Rows(i).Item("Ow_CmpltQty").ToString
                Tot_Cantid = Format(Tot_Cantid, "#,##0.00")

                ' The header block is five labelled lines (order, close date, product code, name,
                ' quantity) followed by a blank spacer line, all with empty cost columns.
                oItem = .Items.Add("0")
                oItem.SubItems.Add("Orden Produc.")
                oItem.SubItems.Add(" : " & nro_orden)
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")

                oItem = .Items.Add("1")
                oItem.SubItems.Add("Fecha Orden Prod.")
                oItem.SubItems.Add(" : " & FechaCierre.ToString)
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")

                oItem = .Items.Add("2")
                oItem.SubItems.Add("Producto ")
                oItem.SubItems.Add(" : " & ItemCode_Ant)
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")

                oItem = .Items.Add("3")
                oItem.SubItems.Add("Nombre ")
                oItem.SubItems.Add(" : " & Item_Name_Ant)
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")

                oItem = .Items.Add("4")
                oItem.SubItems.Add("Orden Qty ")
                oItem.SubItems.Add(" : " & Tot_Cantid)
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")

                oItem = .Items.Add("0")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")

            End If

            If nro_orden <> dtt.Rows(i).Item("Ow_Docnum") Then

                ' Total line for the order just finished: TotArtic lands under "Costo Total" and
                ' Tot_Articulo under "Csto Tot Corr.", and the code goes in the Descripcion
                ' column.
                oItem = .Items.Add("Z")
                oItem.SubItems.Add(" Total Articulo ")
                oItem.SubItems.Add(" : " & ItemCode_Ant)
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(Format(TotArtic, "#,##0.00"))
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(Format(Tot_Articulo, "#,##0.00"))

                ' Unit cost is total divided by completed quantity, for example 1,500 / 12 =
                ' 125.00. If the quantity is zero, no division happens and the unit-cost line
                ' repeats the totals.
                If Tot_Cantid <> 0 Then
                    TotArtic = TotArtic / Tot_Cantid
                    Tot_Articulo = Tot_Articulo / Tot_Cantid
                End If

                oItem = .Items.Add("Z")
                oItem.SubItems.Add(" Costo Unitario ")
                oItem.SubItems.Add(" : " & ItemCode_Ant)
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(Format(TotArtic, "#,##0.00"))
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(Format(Tot_Articulo, "#,##0.00"))

                ' The totals are cleared only after both summary lines are written and before this
                ' row's own component is added further down, so this row counts toward the new
                ' order.
                TotArtic = 0
                Tot_Articulo = 0

                oItem = .Items.Add("0")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")

                ' Switch the remembered order fields to the current row so the header below and
                ' the next summary describe the new order.
                ItemCode_Ant = dtt.Rows(i).Item("Ow_ItemCode")
                nro_orden = CInt(dtt.Rows(i).Item("Ow_Docnum"))
                FechaCierre = getfechaddmmaaa(dtt.Rows(i).Item("Ow_CloseDate").ToString)

                ItemCode_Ant = dtt.Rows(i).Item("Ow_ItemCode")
                Item_Name_Ant = Mid(dtt.Rows(i).Item("Ord_ItemName"), 1, 35)
                Tot_Cantid = dtt.Rows(i).Item("Ow_CmpltQty").ToString
                Tot_Cantid = Format(Tot_Cantid, "#,##0.00")

                oItem = .Items.Add("0")
                oItem.SubItems.Add("Orden Produc.")
                oItem.SubItems.Add(" : " & nro_orden)
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")

                oItem = .Items.Add("1")
                oItem.SubItems.Add("Fecha Orden Prod.")
                oItem.SubItems.Add(" : " & FechaCierre)
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")

                oItem = .Items.Add("2")
                oItem.SubItems.Add("Producto ")
                oItem.SubItems.Add(" : " & ItemCode_Ant)
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")

                oItem = .Items.Add("3")
                oItem.SubItems.Add("Nombre ")
                oItem.SubItems.Add(" : " & Item_Name_Ant)
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")

                oItem = .Items.Add("4")
                oItem.SubItems.Add("Orden Qty ")
                oItem.SubItems.Add(" : " & Tot_Cantid)
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")

                oItem = .Items.Add("0")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")
                oItem.SubItems.Add(" ")

            End If

            ' A null cost becomes zero, so the component still prints with a zero cost instead of
            ' failing the decimal conversion.
            If IsDBNull(dtt.Rows(i).Item("Costo")) Then
                Costo = 0.0
            Else
                Costo = CDec(dtt.Rows(i).Item("Costo").ToString)
            End If
            ' The corrected unit cost gets the same null-to-zero treatment and fills the "Costo
            ' Corr." column.
            If IsDBNull(dtt.Rows(i).Item("C_UntCst")) Then
                Costo_CORR = 0.0
            Else
                Costo_CORR = CDec(dtt.Rows(i).Item("C_UntCst").ToString)
            End If


            oItem = .Items.Add("5")
            ' Issued quantity is used when nonzero. Otherwise the planned quantity is used, so a
            ' component with nothing issued yet and 8 planned shows 8.
            Cantidad = CDec(dtt.Rows(i).Item("IssuedQty").ToString)
            If Cantidad = 0 Then Cantidad = CDec(dtt.Rows(i).Item("PlannedQty").ToString)
            oItem.SubItems.Add(dtt.Rows(i).Item("ItemCode").ToString)
            oItem.SubItems.Add(Mid(dtt.Rows(i).Item("Item_Name").ToString, 1, 30))
            oItem.SubItems.Add(dtt.Rows(i).Item("Origen").ToString)

            oItem.SubItems.Add(Format(Cantidad, "#,##0.00"))
            oItem.SubItems.Add(Format(Costo, "#,##0.00"))
            ' The original line cost is rounded to whole units before it is added to TotArtic, for
            ' example 3 × 12.345 = 37.035 becomes 37. Decimal rounding here sends midpoints to the
            ' even value, so 2.5 becomes 2.
            Costo_Cab = Cantidad * Costo
            Costo_Cab = System.Math.Round(Costo_Cab, 0)
            TotArtic = TotArtic + Costo_Cab
            oItem.SubItems.Add(Costo_Cab)

            Dif_Costos = Costo_CORR - Costo
            oItem.SubItems.Add(Format(Costo_CORR, "#,##0.00"))
            ' The corrected line cost is not rounded, so the two totals can differ by rounding
            ' even when both unit costs are equal.
            Costo_Cab = Cantidad * Costo_CORR
            Tot_Articulo = Tot_Articulo + Costo_Cab
            oItem.SubItems.Add(Costo_Cab)

            DE_ItemCode = dtt.Rows(i).Item("ItemCode").ToString
            Warehouse = dtt.Rows(i).Item("Warehouse").ToString
        Next

        ' Closes the last order after the loop, because only a change of order number writes a
        ' summary inside the loop. These totals are added without the #,##0.00 format that the
        ' in-loop totals use.
        oItem = .Items.Add("Z")
        oItem.SubItems.Add(" Total Articulo ")
        oItem.SubItems.Add(" : " & ItemCode_Ant)
        oItem.SubItems.Add(" ")
        oItem.SubItems.Add(" ")
        oItem.SubItems.Add(" ")
        oItem.SubItems.Add(TotArtic)
        oItem.SubItems.Add(" ")
        oItem.SubItems.Add(Tot_Articulo)

        ' Same zero-quantity guard as at an order break. If the quantity is 0, the unit-cost line
        ' shows the undivided totals.
        If Tot_Cantid <> 0 Then
            TotArtic = TotArtic / Tot_Cantid
            Tot_Articulo = Tot_Articulo / Tot_Cantid
        End If

        oItem = .Items.Add("Z")
        oItem.SubItems.Add(" Costo Unitario ")
        oItem.SubItems.Add(" : " & ItemCode_Ant)
        oItem.SubItems.Add(" ")
        oItem.SubItems.Add(" ")
        oItem.SubItems.Add(" ")
        oItem.SubItems.Add(Format(TotArtic, "#,##0.00"))
        oItem.SubItems.Add(" ")
        oItem.SubItems.Add(Format(Tot_Articulo, "#,##0.00"))

        ' The color flag is passed as True for this report. Pic1 is never assigned, so Print_COR
        ' receives Nothing as the icon.
        Con_Color = True

        ' The grid is either printed or exported, never both. The export name is built from ltipo,
        ' so ltipo "7" gives "L7_XB".
        If Not Excel Then
            '---------Para Imprimir desde el xBook  ---------------------------

            'Mandas Imprimir
            Plista.Print_COR(ltipo, Pic1, Con_Color, empresa, _
                             titulo1, titulo2, titulo3, sucursal, nro_dec)

        Else
            'Mandas Enviar a Exel
            Cargar_a_Excel("L" & ltipo & "_XB", Plista)

        End If

        End With

    End Sub

    ''' <summary>
    ''' Builds one grid line per row of dtt, each tagged "1", with currency, situation and factor,
    ''' then prints it with the caller's icon or exports it to Excel.
    ''' </summary>
    Public Sub Imprimir_Factores_de_Correccion(Excel As Boolean, ltipo As String, icono As System.Drawing.Icon, dtt As DataTable, empresa As String, titulo1 As String, titulo2 As String, titulo3 As String, sucursal As String, nro_dec As Integer)

        Dim Plista As New PlistView

        With Plista

            ' Four columns: the tag, then the three values each row supplies.
            .Columns.Add("Tip", 15, HorizontalAlignment.Left)
            .Columns.Add("Moneda", 50, HorizontalAlignment.Center)
            .Columns.Add("Situacion", 70, HorizontalAlignment.Left)
            .Columns.Add("Factor", 50, HorizontalAlignment.Center)

        Dim u, correc As Integer
        Dim a, b As Long
        Dim c As Decimal
        Dim oItem As ListViewItem
        Dim TipoPrint, TipoPrint_Ant As String
        TipoPrint = "1"
        TipoPrint_Ant = "1"
        Dim d, e As Decimal
        Dim Tot_Cantid, Factor_C As Decimal
        Dim Situac As String
        Dim Situac_C As String

        ' An empty table produces an empty list, which is still printed or exported.
        For i = 0 To dtt.Rows.Count - 1
            oItem = .Items.Add("1")
            oItem.SubItems.Add(dtt.Rows(i).Item("U_Moneda").ToString)
            Situac = dtt.Rows(i).Item("U_Situac").ToString
            ' Only codes "1" and "2" have their own labels. Any other value, for example "3" or an
            ' empty string, gets the second-semester label.
            If dtt.Rows(i).Item("U_Situac") = "1" Then
                Situac_C = "Sin compras en el periodo"
            Else
                If dtt.Rows(i).Item("U_Situac") = "2" Then
                    Situac_C = "Con compras en el 1er Semestre"
                Else
                    Situac_C = "Con compras en el 2do. Semestre"
                End If
            End If
            ' The raw code is shown before its label, for example "2 : Con compras en el 1er
            ' Semestre".
            oItem.SubItems.Add(Situac & " : " & Situac_C)
            ' The factor passes through its string form into a decimal, so the conversion follows
            ' the current culture's number format.
            oItem.SubItems.Add(CDec(dtt.Rows(i).Item("U_Factor").ToString))

        Next

        ' Unlike the first report, this one passes the caller's icon and prints with the color
        ' flag off.
        If Not Excel Then
            '---------Para Imprimir desde el xBook  ---------------------------

            'Mandas Imprimir
            Plista.Print_COR(ltipo, icono, False, empresa, titulo1, titulo2, titulo3, sucursal, nro_dec)

        Else
            'Mandas Enviar a Exel
            Cargar_a_Excel("L" & ltipo & "_XB", Plista)

        End If

        End With

    End Sub


End Class
