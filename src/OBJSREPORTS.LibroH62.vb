' Turns a detail DataTable of documents, sorted so that rows with the same CLASIF are adjacent,
' into a grouped "H62" book listing. The source is walked once, and each row becomes a detail line
' in a PlistView. A second table, dtt2, holds one accumulator row per CLASIF group with its
' document count and its rounded amount sums. When the group changes, a subtotal line is emitted.
' A final pass past the last row emits the last subtotal, a summary line per group and a grand
' total. The finished list is then either printed or sent to Excel.
Imports System.Data.SqlClient
Imports System.Threading.Thread
Imports System.Data.Odbc

Partial Public Class OBJSREPORTS
    ''' <summary>
    ''' The Excel flag picks the output and also how descriptions are shaped. ltipo must be "H62"
    ''' for any amount columns to appear. nro_dec is the number of decimals used only when
    ''' OBJSCOREREPORT.Imprime_decimales is true; otherwise amounts are rounded to whole numbers.
    ''' </summary>
    Public Sub Imprimir_Libro_H62(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As Icon, ByVal dtt As DataTable, ByVal borrador As Boolean, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal nro_dec As Integer)
        Dim imprime_decimales As Boolean = OBJSCOREREPORT.Imprime_decimales
        Dim primera_col As Integer
        ' Accumulator layout is CLASIF, NAME, Docums, then one Decimal column per amount column
        ' with the same name as in dtt, so sums can be added by column name and read back by index
        ' from 3 on.
        Dim dtt2 As New DataTable
        Dim dcc As New DataColumn
        Dim drr As DataRow
        Dim descripcion As String
        Dim fecha As String
        Dim fila_grupo As Integer
        Dim col_ini As Integer
        Dim col_fin As Integer

        Dim lst As New PlistView

        Try
            ' The new column takes the source table's own spelling of the name.
            dcc.ColumnName = dtt.Columns("clasif").ColumnName
        Catch exa As Exception
            dcc.ColumnName = dtt.Columns("CLASIF").ColumnName
        End Try

        dcc.DataType = System.Type.GetType("System.Int64")
        dtt2.Columns.Add(dcc)
        dcc = New DataColumn
        dcc.ColumnName = dtt.Columns("NAME").ColumnName
        dcc.DataType = System.Type.GetType("System.String")
        dtt2.Columns.Add(dcc)
        dcc = New DataColumn
        dcc.ColumnName = "Docums"
        dcc.DataType = System.Type.GetType("System.Int64")
        dtt2.Columns.Add(dcc)

        lst.Columns.Add("CL", 18, HorizontalAlignment.Center)
        lst.Columns.Add("TP", 18, HorizontalAlignment.Center)
        lst.Columns.Add(dtt.Columns(1).ColumnName, 50, HorizontalAlignment.Right)
        lst.Columns.Add(dtt.Columns(2).ColumnName, 58, HorizontalAlignment.Right)
        lst.Columns.Add(dtt.Columns(3).ColumnName, 56, HorizontalAlignment.Center)
        lst.Columns.Add(dtt.Columns(4).ColumnName, 64, HorizontalAlignment.Left)
        lst.Columns.Add(dtt.Columns(5).ColumnName, 164, HorizontalAlignment.Left)

        ' Amount columns start at index 6 under either engine, right after the five fixed detail
        ' columns.
        If Motor = "HANA" Then
            primera_col = 6
        Else
            primera_col = 6
        End If

        Select Case ltipo
            Case "H62"
                col_ini = primera_col
                ' The last four source columns are left out of the amount range; for example, with
                ' 14 columns the amounts are indices 6 to 9.
                col_fin = dtt.Columns.Count - 5
                For x As Integer = col_ini To col_fin
                    lst.Columns.Add(dtt.Columns(x).ColumnName, 65, HorizontalAlignment.Right)
                    dcc = New DataColumn
                    dcc.ColumnName = dtt.Columns(x).ColumnName
                    dcc.DataType = System.Type.GetType("System.Decimal")
                    dtt2.Columns.Add(dcc)
                Next
        End Select

        Dim vclasif1, vclasif2 As Integer
        Dim vname1, vname2 As String
        Dim totaldoc As Decimal
        Dim valor As String
        ' Expects at least one row; Rows(0) seeds both the current group and the first accumulator
        ' row.
        vclasif1 = dtt.Rows(0)("CLASIF")
        vclasif2 = dtt.Rows(0)("CLASIF")
        vname1 = dtt.Rows(0)("NAME").ToString
        vname2 = 0
        valor = 0

        '---comienza con su vuelta

        drr = dtt2.NewRow
        drr("CLASIF") = dtt.Rows(0)("CLASIF")
        drr("NAME") = dtt.Rows(0)("NAME").ToString

        ' Docums and the sums start at zero, so the += updates below add to a number rather than
        ' to DBNull.
        For x As Integer = 2 To dtt2.Columns.Count - 1
            drr(x) = 0
        Next
        dtt2.Rows.Add(drr)

        Dim controla_vuelta As Integer = dtt.Rows.Count
        ' Runs one step past the last row; that extra pass (x = Count) is the end marker that
        ' triggers the closing totals.
        For x As Integer = 0 To controla_vuelta


            ' On the end pass the comparison value is 99, so the else branch runs and closes
            ' everything.
            If x = dtt.Rows.Count Then
                vclasif2 = 99
            Else
                vclasif2 = dtt.Rows(x)("CLASIF")
                ' fila_grupo is set only for real rows. On the end pass it still points at the
                ' last group.
                fila_grupo = dtt2.Rows.Count - 1
            End If

            ' Same group: count the document, add a detail line, and add each rounded amount into
            ' the group's accumulator row.
            If vclasif1 = vclasif2 Then
                dtt2.Rows(fila_grupo)("Docums") += 1
                totaldoc = totaldoc + 1

                If Excel = False Then
                    ' For print, the description is cut to 28 characters and put in proper case to
                    ' fit its column; Excel gets the full trimmed text.
                    descripcion = StrConv(Mid(dtt.Rows(x)("descripcion").ToString, 1, 28), VbStrConv.ProperCase)
                Else
                    descripcion = dtt.Rows(x)("descripcion").ToString.Trim
                End If

                Dim lst1 As ListViewItem
                lst1 = lst.Items.Add(dtt.Rows(x)("clasif").ToString)
                lst1.SubItems.Add(dtt.Rows(x)("tipo").ToString)
                lst1.SubItems.Add(dtt.Rows(x)("Docum").ToString)
                lst1.SubItems.Add(dtt.Rows(x)("Numero").ToString)
                fecha = getfechaddmmaaa(dtt.Rows(x)("fecha").ToString())
                lst1.SubItems.Add(fecha)
                lst1.SubItems.Add(dtt.Rows(x)("RUT").ToString)
                lst1.SubItems.Add(descripcion)

                Select Case ltipo

                    Case "H62"
                        For y As Integer = primera_col To dtt.Columns.Count - 5
                            Dim columa As String
                            columa = dtt.Columns(y).ColumnName


                            ' Each period is replaced with SepDecimal before CType parses the text
                            ' as Decimal.
                            valor = Replace(dtt.Rows(x)(columa).ToString, ".", SepDecimal)

                            ' The sums add the rounded values, so subtotals match the shown
                            ' figures; for example, 10.4 + 10.4 shows 10 and 10 and totals 20, not
                            ' 21.
                            If imprime_decimales = False Then
                                lst1.SubItems.Add(Math.Round(CType((valor.ToString), Decimal), 0))
                                dtt2.Rows(fila_grupo)(columa) += Math.Round(CType((valor.ToString), Decimal), 0)
                            Else
                                lst1.SubItems.Add(Math.Round(CType((valor.ToString), Decimal), nro_dec))
                                dtt2.Rows(fila_grupo)(columa) += Math.Round(CType((valor.ToString), Decimal), nro_dec)
                            End If

                        Next

                End Select

            Else
                ' A real group change: open the accumulator row for the new CLASIF, then emit the
                ' subtotal of the group that just closed.
                If vclasif2 <> 99 Then
                    drr = dtt2.NewRow
                    drr("CLASIF") = dtt.Rows(x)("CLASIF").ToString
                    drr("NAME") = dtt.Rows(x)("NAME").ToString
                    For y As Integer = 2 To dtt2.Columns.Count - 1
                        drr(y) = 0
                    Next
                    dtt2.Rows.Add(drr)

                    fila_grupo = dtt2.Rows.Count - 1

                    Dim lst1 As ListViewItem
                    lst1 = lst.Items.Add(" ")
                    lst1.SubItems.Add(" ")
                    lst1.SubItems.Add(" ")
                    lst1.SubItems.Add("Total : ")
                    ' A new group row was just appended, so fila_grupo - 1 is the group that just
                    ' closed.
                    lst1.SubItems.Add("[" & dtt2.Rows(fila_grupo - 1)("docums") & "]")

                    ' Groups with a CLASIF above 50 are labelled REZAGADOS in their total lines.
                    If dtt2.Rows(fila_grupo - 1)("Clasif") > 50 Then
                        lst1.SubItems.Add("REZAGADOS")
                    Else
                        lst1.SubItems.Add(" Documentos")
                    End If
                    lst1.SubItems.Add(vname1)


                    ' Starts at 3 to skip CLASIF, NAME and Docums; the count was already shown in
                    ' brackets.
                    For y As Integer = 3 To dtt2.Columns.Count - 1
                        lst1.SubItems.Add(dtt2.Rows(fila_grupo - 1)(y))
                    Next

                End If

                If vclasif2 <> 99 Then
                    vclasif1 = vclasif2
                    vname1 = dtt.Rows(x)("NAME").ToString
                End If


                ' End pass: emit the last group's subtotal, append a "TOTALES GENERALES" row, then
                ' list every group again with its totals.
                If vclasif2 = 99 Then
                    Dim lst1 As ListViewItem
                    lst1 = lst.Items.Add(" ")
                    lst1.SubItems.Add(" ")
                    lst1.SubItems.Add(" ")
                    lst1.SubItems.Add("Total : ")
                    lst1.SubItems.Add("[" & dtt2.Rows(fila_grupo)("docums") & "]")

                    If dtt2.Rows(fila_grupo)("Clasif") > 50 Then
                        lst1.SubItems.Add("REZAGADOS")
                    Else
                        lst1.SubItems.Add(" Documentos")
                    End If
                    lst1.SubItems.Add(vname1)


                    For y As Integer = 3 To dtt2.Columns.Count - 1
                        lst1.SubItems.Add(dtt2.Rows(fila_grupo)(y))
                    Next

                    Dim ultimo_Reg As Integer
                    drr = dtt2.NewRow
                    drr("CLASIF") = 99
                    drr("NAME") = "TOTALES GENERALES"
                    For y As Integer = 2 To dtt2.Columns.Count - 1
                        drr(y) = 0
                    Next
                    dtt2.Rows.Add(drr)

                    ultimo_Reg = dtt2.Rows.Count - 1
                    ' Stops at Count - 2 so the totals row is not added into itself; each group
                    ' line starts with "Z", and its count and sums are added to the grand total.
                    For z As Integer = 0 To dtt2.Rows.Count - 2

                        lst1 = lst.Items.Add("Z")
                        lst1.SubItems.Add(" ")
                        lst1.SubItems.Add(" ")
                        lst1.SubItems.Add("Total : ")
                        lst1.SubItems.Add("[" & Format(dtt2.Rows(z)("docums"), "#,##0") & "]")
                        If dtt2.Rows(z)("Clasif") > 50 Then
                            lst1.SubItems.Add("REZAGADOS")
                        Else
                            lst1.SubItems.Add(" Documentos")
                        End If
                        lst1.SubItems.Add(dtt2.Rows(z)("NAME"))
                        dtt2.Rows(ultimo_Reg)("docums") += dtt2.Rows(z)("docums")

                        For y As Integer = 3 To dtt2.Columns.Count - 1
                            lst1.SubItems.Add(dtt2.Rows(z)(y))
                            dtt2.Rows(ultimo_Reg)(y) += dtt2.Rows(z)(y)
                        Next
                    Next

                    lst1 = lst.Items.Add("Z")
                    lst1.SubItems.Add(" ")
                    lst1.SubItems.Add(" ")
                    lst1.SubItems.Add("Total : ")
                    lst1.SubItems.Add("[" & Format(dtt2.Rows(ultimo_Reg)("docums"), "#,##0") & "]")

                    lst1.SubItems.Add(" Documentos")
                    lst1.SubItems.Add(dtt2.Rows(ultimo_Reg)("NAME"))
                    For y As Integer = 3 To dtt2.Columns.Count - 1
                        lst1.SubItems.Add(dtt2.Rows(ultimo_Reg)(y))
                    Next

                    ' Leaves the loop once the grand total line has been added, so the x - 1 step
                    ' below never runs on the end pass.
                    Exit For


                End If

                ' The row that opened the new group has not been counted yet, so x steps back and
                ' the For's increment reads it again, this time as a member of the new group.
                x = x - 1
            End If

        Next


        ' Print29 gets the decimal count for layout; the Excel export is named "L" plus ltipo, for
        ' example "LH62".
        If Excel = False Then
            lst.Print29(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else
            Cargar_a_Excel("L" & ltipo, lst)
        End If


    End Sub

End Class
