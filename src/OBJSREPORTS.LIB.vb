' Builds an account-by-account ledger listing from the rows of a DataTable, then prints it or
' sends it to Excel. Imprimir_LIB walks the rows in order and compares each row's trimmed U_Cuenta
' with the account currently open. When the account changes, it closes the previous block with a
' totals row and opens a new one. Rows whose U_PkgID is "GL" supply the account heading and the
' balance that the block subtotal is checked against; rows of any other package add to the
' subtotals. Every line is added to a PlistView whose first column carries a marker ("L" for a
' blank line, "Z" for a totals line, " " for a detail line), and the finished list goes to
' Print_LIB or Cargar_a_Excel.
Imports System.Data
Imports System.Data.SqlClient
Partial Public Class OBJSREPORTS
    'Facil y complejo 
    Sub Imprimir_LIB(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As System.Drawing.Icon, _
                    ByVal dtt As DataTable, ByVal borrador As Boolean, ByVal empresa As String, ByVal titulo1 As String, _
                    ByVal titulo2 As String, ByVal titulo3 As String, ByVal nro_dec As Integer)
        Dim dtt1 As DataTable
        Dim nombre As String
        Dim imprime_decimales As Boolean = OBJSCOREREPORT.Imprime_decimales
        Dim i As Integer
        Dim j As Integer
        Dim keyc As Integer
        Dim Saldofinal As Decimal
        Dim CardCode As String
        Dim SubTotalDB As Decimal
        Dim SubTotalCR As Decimal
        Dim TotalDebit As Decimal
        Dim TotalCredit As Decimal
        Dim TotalDebitp As Decimal
        Dim TotalCreditp As Decimal
        Dim entro As Integer
        Dim Item As ListViewItem
        Dim dquery As String
        Dim entro2 As String = "1"
        Dim entro2a As String = "1"
        Dim entro2b As String
        Dim entro3 As String
        ' TotalDebitpa and TotalCreditpa add up every row, while TotalDebita and TotalCredita add
        ' up only the non-GL rows. Their difference, shown in the Saldo Final line, is therefore
        ' the sum of the GL rows alone.
        Dim TotalDebita As Decimal = 0
        Dim TotalCredita As Decimal = 0
        Dim TotalDebitpa As Decimal = 0
        Dim TotalCreditpa As Decimal = 0
        Dim SaldoTotal As Decimal = 0
        ' The starting account comes from row 0, so dtt must hold at least one row. Only the
        ' previous account is remembered, so each account's rows must be contiguous; an account
        ' split across the table produces one block per run.
        Dim cuenta As String = Trim(dtt.Rows(0)("U_Cuenta").ToString)
        Dim Saldoinicial As Decimal = 0
        Dim nombre_cuenta As String
        ' Is True while the open block has non-GL detail lines whose "Totales" line has not been
        ' written yet. It decides whether a totals line is emitted and whether a separator goes
        ' before a non-GL row.
        Dim transupc As Boolean = False
        Dim Rows As String
        Dim strFecha As String
        '
        Dim Objl As PlistView
        Objl = New PlistView()
        '
        Objl.Columns.Add(vbCrLf & "Tip", 20, HorizontalAlignment.Center)
        Objl.Columns.Add(vbCrLf & "Código Cuenta", 120, HorizontalAlignment.Center)
        Objl.Columns.Add("Descripción Cta./" + vbCrLf & "Bod-Artículo/RUT", 180, HorizontalAlignment.Left)
        Objl.Columns.Add("Número/" + vbCrLf & "Saldo", 80, HorizontalAlignment.Right)
        Objl.Columns.Add("Docto/" + vbCrLf & "C.Unit", 70, HorizontalAlignment.Right)
        Objl.Columns.Add(vbCrLf & "Pkg", 40, HorizontalAlignment.Center)
        Objl.Columns.Add(vbCrLf & "Tipo Reg", 77, HorizontalAlignment.Center)
        Objl.Columns.Add(vbCrLf & "Fecha", 70, HorizontalAlignment.Center)
        Objl.Columns.Add(vbCrLf & "Débito", 80, HorizontalAlignment.Right)
        Objl.Columns.Add(vbCrLf & "Crédito", 80, HorizontalAlignment.Right)
        Objl.Columns.Add(vbCrLf & "Saldo", 80, HorizontalAlignment.Right)

        entro = 0

        ' A blank leading line with an empty marker is placed before any account block.
        Item = Objl.Items.Add("")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        ' The loop runs one step past the last row. The pass with i = Count reads no row; it
        ' writes the closing totals and then leaves through Exit For.
        For i = 0 To dtt.Rows.Count
            If i = dtt.Rows.Count Then
                entro2a = "0"
            End If
            If entro2a <> "0" Then
                'limpio saldos de totales    
                TotalDebitpa = TotalDebitpa + dtt.Rows(i)("U_GLDbAmt")
                TotalCreditpa = TotalCreditpa + dtt.Rows(i)("U_GLCrAmt")
                If dtt.Rows(i)("U_PkgID").ToString <> "GL" Then
                    TotalDebita = TotalDebita + dtt.Rows(i)("U_GLDbAmt")
                    TotalCredita = TotalCredita + dtt.Rows(i)("U_GLCrAmt")
                End If
                ' The first row always takes this branch, because cuenta was initialised from row
                ' 0. Its heading therefore comes from here rather than from the account-change
                ' branch.
                If cuenta = Trim(dtt.Rows(i)("U_Cuenta")).ToString Then

                    If dtt.Rows(i)("U_PkgID").ToString <> "GL" Then
                        'llamada de formularios
                        If transupc = False Then
                            Item = Objl.Items.Add("L")
                            Item.SubItems.Add(" ")
                            Item.SubItems.Add(" ")
                            Item.SubItems.Add(" ")
                            Item.SubItems.Add(" ")
                            Item.SubItems.Add(" ")
                            Item.SubItems.Add(" ")
                            Item.SubItems.Add(" ")
                            Item.SubItems.Add(" ")
                            Item.SubItems.Add(" ")
                            Item.SubItems.Add(" ")
                        End If
                        transupc = True
                        'END formularios
                        nombre_cuenta = ""


                    Else
                        'llamada de formularios
                        Item = Objl.Items.Add("L")
                        ' A GL row within the current account starts a fresh heading: a blank
                        ' line, then the account name looked up for this row.
                        Item.SubItems.Add(" ")
                        Item.SubItems.Add(" ")
                        Item.SubItems.Add(" ")
                        Item.SubItems.Add(" ")
                        Item.SubItems.Add(" ")
                        Item.SubItems.Add(" ")
                        Item.SubItems.Add(" ")
                        Item.SubItems.Add(" ")
                        Item.SubItems.Add(" ")
                        Item.SubItems.Add(" ")
                        ' The account name is looked up again for each GL row, and the Excel flag
                        ' is passed along. Only GL lines display nombre_cuenta; non-GL rows in
                        ' this branch clear it.
                        nombre_cuenta = OBJSCOREREPORT.GetNombreCuenta(dtt.Rows(i)("U_Cuenta").ToString, Excel)
                        'END formularios
                    End If
                    'agregando codigo
                    Item = Objl.Items.Add(" ")

                    ' Column 1 shows "[account]" only on GL lines. Their U_GlBalAmt becomes
                    ' Saldoinicial, the balance the block's debit-minus-credit subtotal is
                    ' compared with when the block closes.
                    Select Case dtt.Rows(i)("U_PkgID").ToString
                        Case "GL"
                            Item.SubItems.Add("[" + dtt.Rows(i)("U_Cuenta").ToString + "]")
                            Saldoinicial = dtt.Rows(i)("U_GlBalAmt")
                        Case Else
                            Item.SubItems.Add(" ")
                    End Select
                    'descripcion
                    Select Case dtt.Rows(i)("U_PkgID").ToString
                        Case "GL"
                            Item.SubItems.Add(nombre_cuenta)
                        Case "IM"
                            ' For IM, the description is the warehouse, a dash, and at most the
                            ' first 20 characters of the item code. For example, a 25-character
                            ' item code keeps only its first 20.
                            Item.SubItems.Add(Trim(dtt.Rows(i)("U_IM_Whs") & "-" & Left(dtt.Rows(i)("U_itemcode"), 20)).ToString)
                        Case "LB"
                            'este dato no viene
                            Item.SubItems.Add(Trim(dtt.Rows(i)("U_Refer").ToString))
                        Case Else
                            Item.SubItems.Add(Trim(dtt.Rows(i)("U_CardCode")).ToString)
                    End Select

                    Select Case dtt.Rows(i)("U_PkgID").ToString
                        Case "GL"
                            Item.SubItems.Add(" ")
                        Case "IM"
                            ' IM rows show U_IM_Saldo with four decimals, so 1234.5 becomes
                            ' "1,234.5000". Other non-GL rows show U_DocNum as plain text.
                            Item.SubItems.Add(Format(dtt.Rows(i)("U_IM_Saldo"), "#,##0.0000").ToString)
                        Case Else
                            Item.SubItems.Add(dtt.Rows(i)("U_DocNum").ToString)
                    End Select

                    '
                    Select Case dtt.Rows(i)("U_PkgID").ToString
                        Case "GL"
                            Item.SubItems.Add(dtt.Rows(i)("U_DocNum").ToString)
                        Case "IM"
                            ' IM rows show the average cost with two decimals. Other non-GL rows
                            ' prefer U_FolioNum and fall back to U_DocNum when the folio is 0.
                            Item.SubItems.Add(Format(dtt.Rows(i)("U_IMAvgCst"), "#,##0.00").ToString)
                        Case Else
                            If dtt.Rows(i)("U_FolioNum") = 0 Then
                                Item.SubItems.Add(dtt.Rows(i)("U_DocNum").ToString)
                            Else
                                Item.SubItems.Add(dtt.Rows(i)("U_FolioNum").ToString)
                            End If
                    End Select
                    ' acumulador

                    Item.SubItems.Add(dtt.Rows(i)("U_PkgID").ToString)
                    ' Document type text is cut to 11 characters so it fits the "Tipo Reg" column.
                    Item.SubItems.Add(Left(dtt.Rows(i)("U_DocType").ToString, 11))

                    ' The raw date text is reformatted by getfechaddmmaaa before display.
                    strFecha = getfechaddmmaaa(dtt.Rows(i)("U_DocDate").ToString)
                    Item.SubItems.Add(strFecha)

                    ' Amounts go through CDec of their text form, so each amount column must hold
                    ' numeric text. A DBNull value becomes an empty string, which CDec cannot
                    ' convert.
                    Item.SubItems.Add(CDec(dtt.Rows(i)("U_GlDbAmt").ToString))
                    Item.SubItems.Add(CDec(dtt.Rows(i)("U_GlCrAmt").ToString))
                    Item.SubItems.Add(CDec(dtt.Rows(i)("U_GlBalAmt").ToString))

                    ' GL amounts are displayed but not summed. The block subtotal therefore covers
                    ' only the movements, which can then be checked against the GL balance.
                    If dtt.Rows(i)("U_PkgID").ToString <> "GL" Then
                        '    
                        SubTotalCR = SubTotalCR + CDec(dtt.Rows(i)("U_GlCrAmt").ToString)
                        SubTotalDB = SubTotalDB + CDec(dtt.Rows(i)("U_GlDbAmt").ToString)
                        TotalCredit = TotalCredit + CDec(dtt.Rows(i)("U_GlCrAmt").ToString)
                        TotalDebit = TotalDebit + CDec(dtt.Rows(i)("U_GlDbAmt").ToString)
                    Else


                    End If
                Else
                    ' On an account change, the previous block gets a "Totales" line only if it
                    ' contained non-GL rows. A block holding only GL rows closes without one.
                    If transupc = True Then
                        'aqui pinto
                        Item = Objl.Items.Add("Z")
                        Item.SubItems.Add("Totales")
                        ' The "(*)" flag appears only when borrador is True and the balances
                        ' disagree. Example: Saldoinicial 1000, SubTotalDB 800, SubTotalCR 100
                        ' gives 700, which is not 1000, so the label is "Saldo Calculado (*)".
                        If Saldoinicial <> SubTotalDB - SubTotalCR And borrador <> False Then
                            Item.SubItems.Add("Saldo Calculado (*)")
                        Else
                            Item.SubItems.Add("Saldo Calculado")
                        End If

                        Item.SubItems.Add(" ")
                        Item.SubItems.Add(" ")
                        Item.SubItems.Add(" ")
                        Item.SubItems.Add(" ")
                        Item.SubItems.Add(" ")
                        ' The debit and credit subtotals and their difference land in the Débito,
                        ' Crédito and Saldo columns.
                        Item.SubItems.Add(SubTotalDB)
                        Item.SubItems.Add(SubTotalCR)
                        Item.SubItems.Add(SubTotalDB - SubTotalCR)
                        transupc = False
                    End If
                    ' The block subtotals are reset here before cuenta moves to the new account,
                    ' so they never carry over between accounts.
                    SubTotalDB = 0
                    SubTotalCR = 0
                    cuenta = Trim(dtt.Rows(i)("U_Cuenta").ToString)
                    'llamada de formularios
                    Item = Objl.Items.Add("L")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    nombre_cuenta = OBJSCOREREPORT.GetNombreCuenta(dtt.Rows(i)("U_Cuenta").ToString, Excel)
                    'END formularios


                    Item = Objl.Items.Add(" ")
                    Select Case dtt.Rows(i)("U_PkgID").ToString
                        Case "GL"
                            Item.SubItems.Add("[" + dtt.Rows(i)("U_Cuenta").ToString + "]")
                            Saldoinicial = dtt.Rows(i)("U_GLBalAmt")
                        Case Else
                            Item.SubItems.Add(" ")
                    End Select

                    Select Case dtt.Rows(i)("U_PkgID").ToString
                        Case "GL"
                            Item.SubItems.Add(nombre_cuenta)
                        Case "IM"
                            Item.SubItems.Add(Trim(dtt.Rows(i)("U_IM_Whs") & "-" & Left(dtt.Rows(i)("U_itemcode"), 20)).ToString)
                        Case "LB"
                            Item.SubItems.Add(Trim(dtt.Rows(i)("U_Refer").ToString))
                        Case Else
                            Item.SubItems.Add(dtt.Rows(i)("U_CardCode").ToString)
                    End Select
                    Select Case dtt.Rows(i)("U_PkgID").ToString
                        Case "GL"
                            Item.SubItems.Add(" ")
                        Case "IM"
                            Item.SubItems.Add(Format(dtt.Rows(i)("U_IM_Saldo"), "#,##0.0000").ToString)
                        Case Else
                            Item.SubItems.Add(Format(dtt.Rows(i)("U_DocNum"), "###").ToString)
                    End Select

                    Select Case dtt.Rows(i)("U_PkgID").ToString
                        Case "GL"
                            Item.SubItems.Add(Format(dtt.Rows(i)("U_DocNum"), "###").ToString)
                        Case "IM"
                            Item.SubItems.Add(Format(dtt.Rows(i)("U_IMAvgCst"), "#,##0.00").ToString)
                        Case Else
                            If dtt.Rows(i)("U_FolioNum") = 0 Then
                                Item.SubItems.Add(Format(dtt.Rows(i)("U_DocNum"), "###").ToString)
                            Else
                                Item.SubItems.Add(Format(dtt.Rows(i)("U_FolioNum"), "###").ToString)
                            End If
                    End Select

                    Item.SubItems.Add(dtt.Rows(i)("U_PkgID").ToString)
                    Item.SubItems.Add(Left(dtt.Rows(i)("U_DocType").ToString, 11))

                    strFecha = getfechaddmmaaa(dtt.Rows(i)("U_DocDate").ToString)
                    Item.SubItems.Add(strFecha)


                    Item.SubItems.Add(CDec(dtt.Rows(i)("U_GlDbAmt").ToString))
                    Item.SubItems.Add(CDec(dtt.Rows(i)("U_GlCrAmt").ToString))
                    Item.SubItems.Add(CDec(dtt.Rows(i)("U_GlBalAmt").ToString))
                    '    
                    If dtt.Rows(i)("U_PkgID").ToString <> "GL" Then
                        ' Only a non-GL row marks the block as open. A GL row that starts a block
                        ' leaves transupc False, so the next non-GL row of that account gets the
                        ' separator from the same-account branch.
                        transupc = True
                        SubTotalCR = SubTotalCR + CDec(dtt.Rows(i)("U_GlCrAmt").ToString)
                        SubTotalDB = SubTotalDB + CDec(dtt.Rows(i)("U_GlDbAmt").ToString)
                        TotalCredit = TotalCredit + CDec(dtt.Rows(i)("U_GlCrAmt").ToString)
                        TotalDebit = TotalDebit + CDec(dtt.Rows(i)("U_GlDbAmt").ToString)
                    Else

                    End If
                End If
            Else
                ' The final pass closes the last block the same way as an account change, then
                ' adds a blank line before the grand total.
                If transupc = True Then
                    Item = Objl.Items.Add("Z")
                    Item.SubItems.Add("Totales")
                    If Saldoinicial <> SubTotalDB - SubTotalCR And borrador <> False Then
                        Item.SubItems.Add("Saldo Calculado (*)")
                    Else
                        Item.SubItems.Add("Saldo Calculado")
                    End If
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(SubTotalDB)
                    Item.SubItems.Add(SubTotalCR)
                    Item.SubItems.Add(SubTotalDB - SubTotalCR)

                    'agrego linea en blanco
                    Item = Objl.Items.Add("L")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    transupc = False
                End If
                ' "Saldo Final" sits in the Tipo Reg column, followed by the GL-only sums.
                ' Example: a GL row with debit 500 and an IM row with debit 200 and credit 50 give
                ' debits 700 − 200 = 500, credits 50 − 50 = 0, and saldo 500.
                Item = Objl.Items.Add("Z")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(" ")
                Item.SubItems.Add("Saldo Final")
                Item.SubItems.Add(" ")
                Item.SubItems.Add(TotalDebitpa - TotalDebita)
                Item.SubItems.Add(TotalCreditpa - TotalCredita)
                Item.SubItems.Add(TotalDebitpa - TotalDebita - (TotalCreditpa - TotalCredita))

                ' The subtotals are cleared before Exit For ends the loop on this extra pass.
                SubTotalDB = 0
                SubTotalCR = 0
                Exit For
            End If
        Next

        ' Only one output path runs. Excel sends the list to Cargar_a_Excel under "INF" plus
        ' ltipo; otherwise Print_LIB receives the titles, the draft flag and the decimal count.
        If Not Excel Then
            Objl.Print_LIB(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else
            Call Cargar_a_Excel("INF" + ltipo, Objl)
        End If
        '
    End Sub
End Class
