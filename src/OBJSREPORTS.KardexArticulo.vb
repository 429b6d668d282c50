' Builds a per-article stock ledger from a DataTable of movements, with a running quantity,
' running value and average cost, and then prints it or exports it to Excel.
' Imprimir_Kardex_Articulo walks the rows in order and treats each run of consecutive rows with
' the same Articulo as one group. Each group gets an opening "SI" line, one "M" line per movement
' and a closing "SF" line, which is written when the next article starts. After the loop the
' closing amounts of all groups are summed into a "Total General" line, and the finished PlistView
' goes either to Print_Balance or to Cargar_a_Excel.
Imports SAP_Libros_50.Eventos

Partial Public Class OBJSREPORTS

    ''' <summary>
    ''' Expects dtt to hold at least one row, with columns named Bodega, Articulo, Descripcion,
    ''' tipo, Cantidad, TransValue, Costo, Precio, Glosa, Desc_Trans, Docum, FecCreac and FechaDoc,
    ''' plus columns at positions 1, 2, 7, 8 and 11 that supply some headers.
    ''' </summary>
    Public Sub Imprimir_Kardex_Articulo(ByVal Excel As Boolean,
                                       ByVal txtbodega As String,
                                       ByVal ltipo As String,
                                       ByVal icono As Drawing.Icon,
                                       ByVal dtt As DataTable,
                                       ByVal borrador As Boolean,
                                       ByVal empresa As String,
                                       ByVal titulo1 As String,
                                       ByVal titulo2 As String,
                                       ByVal titulo3 As String,
                                       ByVal CostoporBodega As Boolean,
                                       ByVal fecha_ini As String,
                                       ByVal nro_dec As Integer)

        Dim PlistView As New PlistView
        Dim i, ubica, ubic1 As Integer
        Dim x1 As System.Windows.Forms.ListViewItem
        Dim tot_can As Decimal, monto_acu As Decimal
        Dim valor_op As Long
        Dim cant As Decimal
        Dim BDonde = False
        If txtbodega = "" Or txtbodega = "Todas" Then
            BDonde = True
        Else
            BDonde = False
        End If
        ' Fourteen columns are defined. Every line added below supplies its own text plus exactly
        ' 13 subitems to fill them, so adding or removing a column means changing every row block
        ' in this method.
        PlistView.Columns.Add("Tip", 15, HorizontalAlignment.Left)
        PlistView.Columns.Add("Bod", 25, HorizontalAlignment.Center)
        ' These headers come from dtt columns by position (1, 2, 7, 8 and 11), so reordering the
        ' query's columns changes the header text without any error.
        PlistView.Columns.Add(dtt.Columns.Item(1).ColumnName, 70, HorizontalAlignment.Left)
        PlistView.Columns.Add(dtt.Columns.Item(2).ColumnName, 120, HorizontalAlignment.Left)

        PlistView.Columns.Add("Tp", 20, HorizontalAlignment.Center)
        PlistView.Columns.Add(dtt.Columns.Item(7).ColumnName, 50, HorizontalAlignment.Right)
        PlistView.Columns.Add("Fec. Trx", 70, HorizontalAlignment.Right)
        PlistView.Columns.Add(dtt.Columns.Item(8).ColumnName, 70, HorizontalAlignment.Right)

        PlistView.Columns.Add(dtt.Columns.Item(11).ColumnName, 100, HorizontalAlignment.Left)
        PlistView.Columns.Add("Cant", 55, HorizontalAlignment.Right)
        PlistView.Columns.Add("Costo Unit", 70, HorizontalAlignment.Right)
        PlistView.Columns.Add("Monto Tran", 80, HorizontalAlignment.Right)

        PlistView.Columns.Add("Saldo Unid", 70, HorizontalAlignment.Right)
        PlistView.Columns.Add("Costo Prom", 90, HorizontalAlignment.Right)
        Dim valor = "1"
        Dim MCostoTran As Decimal
        Dim valor_sf As String = "SI"

        Dim sbod As String
        Dim sart As String
        Dim costoprom As Double
        Dim Montofin As Decimal
        Dim Txfecha As String

        Dim UltimaMHora As Long = 0
        Dim TiempoDecActual As Long = 0
        ' Reading row 0 seeds the current article, and an empty table raises an exception here.
        sbod = dtt.Rows(0).Item("Bodega")
        sart = dtt.Rows(0).Item("Articulo")
        For i = 0 To dtt.Rows.Count - 1
            If i = dtt.Rows.Count Then
                valor_sf = "0"
            End If
            If valor_sf <> "0" Then
                ' Groups break only when Articulo changes, so Bodega changes within one article
                ' share a single running balance. Rows of one article must also be contiguous,
                ' because an article that reappears later starts a new group with fresh balances.
                If sart = dtt.Rows(i).Item("Articulo") Then
                    ' An "SI" row is the opening balance. Its quantity seeds the running quantity
                    ' (tot_can) and its value seeds the running amount (monto_acu). For example, 40
                    ' units worth 1000 give an average cost of 25.
                    If dtt.Rows(i).Item("tipo") = "SI" Then
                        ' Each numeric field is turned into text, its "." is replaced by
                        ' Eventos.SepDecimal, and only then is it implicitly converted to Decimal.
                        cant = Replace(dtt.Rows(i).Item("Cantidad").ToString(), ".", Eventos.SepDecimal)
                        tot_can = Replace(dtt.Rows(i).Item("Cantidad"), ".", Eventos.SepDecimal)
                        monto_acu = Replace(dtt.Rows(i).Item("TransValue"), ".", Eventos.SepDecimal)
                        costoprom = monto_acu
                        ' A zero or negative opening quantity shows an average cost of 0 instead
                        ' of dividing by it.
                        If cant > 0 Then
                            costoprom = costoprom / cant
                        Else
                            costoprom = 0
                        End If
                        x1 = PlistView.Items.Add("SI")
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(dtt.Rows(i).Item("Articulo").ToString())
                        x1.SubItems.Add(dtt.Rows(i).Item("Descripcion").ToString())
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(dtt.Rows(i).Item("Glosa").ToString())
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(" ")
                        ' On opening lines the value goes under "Monto Tran", the quantity under
                        ' "Saldo Unid" and the average under "Costo Prom".
                        x1.SubItems.Add(monto_acu)
                        x1.SubItems.Add(cant)
                        x1.SubItems.Add(costoprom)
                    Else
                        ' When the very first row of the table is not an opening balance, a zero
                        ' "Saldo Inicial" line is written first. Later articles without an "SI"
                        ' row are handled in the article-change branch below.
                        If i = 0 And dtt.Rows(i).Item("tipo") <> "SI" Then
                            cant = 0 : tot_can = 0 : monto_acu = 0
                            costoprom = 0
                            x1 = PlistView.Items.Add("SI")
                            x1.SubItems.Add(" ")
                            x1.SubItems.Add(dtt.Rows(i).Item("Articulo").ToString())
                            x1.SubItems.Add(dtt.Rows(i).Item("Descripcion").ToString())
                            x1.SubItems.Add(" ")
                            x1.SubItems.Add(" ")
                            x1.SubItems.Add(" ")
                            x1.SubItems.Add(" ")
                            x1.SubItems.Add("Saldo Inicial")
                            x1.SubItems.Add(" ")
                            x1.SubItems.Add(" ")
                            x1.SubItems.Add(monto_acu)
                            x1.SubItems.Add(0)
                            x1.SubItems.Add(costoprom)
                            sart = dtt.Rows(i).Item("Articulo")
                        End If
                        ' The running quantity grows by the row's signed Cantidad. The row's own
                        ' quantity is shown under "Cant" and the running total under "Saldo Unid".
                        tot_can = tot_can + Replace(dtt.Rows(i).Item("Cantidad").ToString(), ".", Eventos.SepDecimal)
                        x1 = PlistView.Items.Add("M")
                        x1.SubItems.Add(dtt.Rows(i).Item("Bodega").ToString())
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(dtt.Rows(i).Item("Desc_Trans").ToString())
                        x1.SubItems.Add(dtt.Rows(i).Item("tipo").ToString())
                        x1.SubItems.Add(dtt.Rows(i).Item("Docum").ToString())
                        Txfecha = getfechaddmmaaa(dtt.Rows(i).Item("FecCreac").ToString())
                        x1.SubItems.Add(Txfecha)
                        Txfecha = getfechaddmmaaa(dtt.Rows(i).Item("FechaDoc").ToString())
                        x1.SubItems.Add(Txfecha)
                        x1.SubItems.Add(dtt.Rows(i).Item("Glosa").ToString())

                        x1.SubItems.Add(Replace(dtt.Rows(i).Item("Cantidad").ToString(), ".", Eventos.SepDecimal))

                        ' For sales with zero cost and zero quantity, the unit-cost column shows
                        ' Precio instead. This only changes what is displayed, because the totals
                        ' are built from TransValue alone.
                        If (dtt.Rows(i).Item("tipo").ToString = "V") And (dtt.Rows(i).Item("Costo") = 0) And (dtt.Rows(i).Item("Cantidad") = 0) Then
                            x1.SubItems.Add(Replace(dtt.Rows(i).Item("Precio").ToString(), ".", Eventos.SepDecimal))
                        Else
                            x1.SubItems.Add(Replace(dtt.Rows(i).Item("Costo").ToString(), ".", Eventos.SepDecimal))
                        End If

                        ' Every branch adds the same TransValue, so the movement type changes
                        ' nothing here. Editing one Case alters the display only for that type.
                        Select Case dtt.Rows(i).Item("tipo").ToString
                            Case "L" ' Liquidacion
                                x1.SubItems.Add(Replace(dtt.Rows(i).Item("TransValue").ToString(), ".", Eventos.SepDecimal))

                            Case "C" ' Compras
                                x1.SubItems.Add(Replace(dtt.Rows(i).Item("TransValue").ToString(), ".", Eventos.SepDecimal))

                            Case "V" ' Ventas
                                x1.SubItems.Add(Replace(dtt.Rows(i).Item("TransValue").ToString(), ".", Eventos.SepDecimal))

                            Case Else
                                x1.SubItems.Add(Replace(dtt.Rows(i).Item("TransValue").ToString(), ".", Eventos.SepDecimal))
                        End Select

                        x1.SubItems.Add(tot_can)
                        MCostoTran = Replace(dtt.Rows(i).Item("TransValue").ToString(), ".", Eventos.SepDecimal)
                        ' Each movement's value is rounded to whole units before it is
                        ' accumulated, and Math.Round rounds halves to even. A TransValue of 12.5
                        ' therefore adds 12, while 13.5 adds 14.
                        monto_acu += Math.Round(MCostoTran, 0)
                        ' Example: an opening of 40 units worth 1000, followed by a movement of 10
                        ' units with TransValue 300, gives tot_can 50 and monto_acu 1300, so the
                        ' average is 26. When the quantity falls to 0 or below, the average shows
                        ' 0, but monto_acu keeps any leftover value.
                        If tot_can > 0 Then
                            costoprom = monto_acu / tot_can
                        Else
                            costoprom = 0
                        End If
                        x1.SubItems.Add(costoprom)
                    End If
                Else
                    ' The current row belongs to a new article, so the previous group is closed
                    ' first with its accumulated value, quantity and average. Only then is the
                    ' current row used to open the next group.
                    x1 = PlistView.Items.Add("SF")
                    x1.SubItems.Add(" ")
                    x1.SubItems.Add(" ")
                    x1.SubItems.Add(" ")
                    x1.SubItems.Add(" ")
                    x1.SubItems.Add(" ")
                    x1.SubItems.Add(" ")
                    x1.SubItems.Add(" ")
                    x1.SubItems.Add("Saldo Final ")
                    x1.SubItems.Add(" ")
                    x1.SubItems.Add(" ")
                    x1.SubItems.Add(monto_acu)
                    x1.SubItems.Add(tot_can)
                    If tot_can > 0 Then
                        costoprom = monto_acu / tot_can
                        x1.SubItems.Add(costoprom)
                    Else
                        x1.SubItems.Add(0)
                    End If

                    ' Each closed group's value is added to the grand total that appears on the
                    ' final "Total General" line.
                    Montofin = Montofin + monto_acu
                    ' When the new article starts with an "SI" row, that row only seeds the
                    ' balances. No movement line is written for it.
                    If dtt.Rows(i).Item("tipo").ToString = "SI" Then
                        cant = Replace(dtt.Rows(i).Item("Cantidad").ToString(), ".", Eventos.SepDecimal)
                        tot_can = Replace(dtt.Rows(i).Item("Cantidad").ToString(), ".", Eventos.SepDecimal)
                        sart = dtt.Rows(i).Item("Articulo")
                        monto_acu = Replace(dtt.Rows(i).Item("TransValue").ToString(), ".", Eventos.SepDecimal)
                        x1 = PlistView.Items.Add("SI")
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(dtt.Rows(i).Item("Articulo").ToString())
                        x1.SubItems.Add(dtt.Rows(i).Item("Descripcion").ToString())
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(dtt.Rows(i).Item("Glosa").ToString())
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(monto_acu)
                        x1.SubItems.Add(cant)
                        If cant > 0 Then
                            costoprom = monto_acu / cant
                        Else
                            costoprom = 0
                        End If
                        x1.SubItems.Add(costoprom)
                        sart = dtt.Rows(i).Item("Articulo")
                        sbod = dtt.Rows(i).Item("Bodega")
                    Else
                        ' When the new article has no "SI" row, the balances start at zero. A
                        ' synthetic "Saldo Inicial" line is written, and the current row is then
                        ' posted as the group's first movement.
                        cant = 0 : tot_can = 0 : monto_acu = 0
                        x1 = PlistView.Items.Add("SI")
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(dtt.Rows(i).Item("Articulo").ToString())
                        x1.SubItems.Add(dtt.Rows(i).Item("Descripcion").ToString())
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add("Saldo Inicial")
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(monto_acu)
                        x1.SubItems.Add(cant)
                        If cant > 0 Then
                            costoprom = monto_acu / cant
                        Else
                            costoprom = 0
                        End If
                        x1.SubItems.Add(costoprom)
                        sart = dtt.Rows(i).Item("Articulo")
                        sbod = dtt.Rows(i).Item("Bodega")
                        tot_can = tot_can + dtt.Rows(i).Item("Cantidad")
                        x1 = PlistView.Items.Add("M")
                        x1.SubItems.Add(dtt.Rows(i).Item("Bodega").ToString())
                        x1.SubItems.Add(" ")
                        x1.SubItems.Add(dtt.Rows(i).Item("Desc_Trans").ToString())
                        x1.SubItems.Add(dtt.Rows(i).Item("tipo").ToString())
                        x1.SubItems.Add(dtt.Rows(i).Item("Docum").ToString())
                        Txfecha = getfechaddmmaaa(dtt.Rows(i).Item("FecCreac").ToString())
                        x1.SubItems.Add(Txfecha)
                        Txfecha = getfechaddmmaaa(dtt.Rows(i).Item("FechaDoc").ToString())
                        x1.SubItems.Add(Txfecha)

                        x1.SubItems.Add(dtt.Rows(i).Item("Glosa").ToString())

                        x1.SubItems.Add(dtt.Rows(i).Item("Cantidad").ToString())
                        If (dtt.Rows(i).Item("tipo").ToString = "V") And (dtt.Rows(i).Item("Costo") = 0) And (dtt.Rows(i).Item("Cantidad") = 0) Then
                            x1.SubItems.Add(Replace(dtt.Rows(i).Item("Precio").ToString(), ".", Eventos.SepDecimal))
                        Else
                            x1.SubItems.Add(Replace(dtt.Rows(i).Item("Costo").ToString(), ".", Eventos.SepDecimal))
                        End If

                        Select Case dtt.Rows(i).Item("tipo").ToString
                            Case "L" ' Liquidacion
                                x1.SubItems.Add(Replace(dtt.Rows(i).Item("TransValue").ToString(), ".", Eventos.SepDecimal))

                            Case "C" ' Compras
                                x1.SubItems.Add(Replace(dtt.Rows(i).Item("TransValue").ToString(), ".", Eventos.SepDecimal))

                            Case "V" ' Ventas
                                x1.SubItems.Add(Replace(dtt.Rows(i).Item("TransValue").ToString(), ".", Eventos.SepDecimal))

                            Case Else
                                x1.SubItems.Add(Replace(dtt.Rows(i).Item("TransValue").ToString(), ".", Eventos.SepDecimal))
                        End Select

                        x1.SubItems.Add(tot_can)
                        MCostoTran = Replace(dtt.Rows(i).Item("TransValue").ToString(), ".", Eventos.SepDecimal)
                        monto_acu += Math.Round(MCostoTran, 0)

                        If tot_can > 0 Then
                            costoprom = monto_acu / tot_can
                        Else
                            costoprom = 0
                        End If
                        x1.SubItems.Add(costoprom)
                    End If

                End If
            End If
        Next
        ' The loop closes a group only when a different article appears, so the last group is
        ' closed here.
        x1 = PlistView.Items.Add("SF")
        x1.SubItems.Add(" ")
        x1.SubItems.Add(" ")
        x1.SubItems.Add(" ")
        x1.SubItems.Add(" ")
        x1.SubItems.Add(" ")
        x1.SubItems.Add(" ")
        x1.SubItems.Add(" ")
        x1.SubItems.Add("Saldo Final ")
        x1.SubItems.Add(" ")
        x1.SubItems.Add(" ")
        x1.SubItems.Add(monto_acu)
        x1.SubItems.Add(tot_can)
        If tot_can > 0 Then
            ' Unlike the closing lines written inside the loop, this last average is rounded to 2
            ' decimals.
            x1.SubItems.Add(Math.Round(monto_acu / tot_can, 2))
        Else
            x1.SubItems.Add(0)
        End If
        Montofin = Montofin + monto_acu
        ' The "Z" line carries only the sum of all groups' closing values, placed under "Monto
        ' Tran". Its quantity and average columns stay blank.
        x1 = PlistView.Items.Add("Z")
        x1.SubItems.Add(" ")
        x1.SubItems.Add(" ")
        x1.SubItems.Add(" ")
        x1.SubItems.Add(" ")
        x1.SubItems.Add(" ")
        x1.SubItems.Add(" ")
        x1.SubItems.Add(" ")
        x1.SubItems.Add("Total General ")
        x1.SubItems.Add(" ")
        x1.SubItems.Add(" ")
        x1.SubItems.Add(Montofin)
        x1.SubItems.Add(" ")
        x1.SubItems.Add(" ")
        ' The print path passes the titles and nro_dec to Print_Balance. The Excel path passes
        ' only a name built from ltipo together with the filled PlistView.
        If Excel = False Then
            PlistView.Print_Balance(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else
            Cargar_a_Excel("L" & ltipo & "XA", PlistView)
        End If

    End Sub

End Class
