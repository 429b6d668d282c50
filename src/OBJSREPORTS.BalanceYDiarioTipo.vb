' Turns a trial-balance DataTable and a journal DataTable into rows of a PlistView report, then
' either prints that list or exports it to Excel. Both methods read each row by column name,
' convert the amount text with Replace so that its "." becomes SepDecimal, and append detail rows
' tagged "1" in the first column. They also append total rows tagged "Z" whose amounts sit under
' the same columns as the details. Totals are kept in locals, so each call builds its report from
' scratch and shares no state with the other method.
Imports System.Data

Partial Public Class OBJSREPORTS

#Region "Reportes"


    ''' <summary>
    ''' Builds a balance report in two layouts picked by ltipo: "BA8" for eight amount columns and
    ''' "BA4" for four. The first seven table columns give the header text, and for BA8 so do
    ''' columns 7 to 10. The totals arrays are only sized for these two codes.
    ''' </summary>
    Public Sub Imprimir_balance(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As Icon, ByVal dtt As DataTable, ByVal borrador As Boolean, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal nro_dec As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim RR As DataRow
        Dim imprime_decimales As Boolean
        imprime_decimales = OBJSCOREREPORT.Imprime_decimales
        Dim Mi_List As New PlistView

        ' Headers are taken by position from dtt, while the cells below are filled by column name,
        ' so the table's column order must match the names used further down.
        Mi_List.Columns.Add(dtt.Columns(0).ColumnName, 15, HorizontalAlignment.Center)
        Mi_List.Columns.Add(dtt.Columns(1).ColumnName, 100, HorizontalAlignment.Left)
        Mi_List.Columns.Add(dtt.Columns(2).ColumnName, 110, HorizontalAlignment.Left)
        Mi_List.Columns.Add(dtt.Columns(3).ColumnName, 100, HorizontalAlignment.Right)
        Mi_List.Columns.Add(dtt.Columns(4).ColumnName, 100, HorizontalAlignment.Right)
        Mi_List.Columns.Add(dtt.Columns(5).ColumnName, 90, HorizontalAlignment.Right)
        Mi_List.Columns.Add(dtt.Columns(6).ColumnName, 90, HorizontalAlignment.Right)
        Dim Item As ListViewItem
        Dim b As String
        Dim c As String
        Dim xTotalD As Decimal
        Dim xTotalH As Decimal
        Dim DDebitos As String
        Dim ldebitos As Decimal

        Dim Titulo As String
        Dim Detalle As String
        Dim TotalD() As Decimal
        Dim TotalH() As Decimal
        Dim TotalActivos() As Decimal
        Dim TotalPasivos() As Decimal

        If ltipo = "BA8" Then
            Mi_List.Columns.Add(dtt.Columns(7).ColumnName, 90, HorizontalAlignment.Right)
            Mi_List.Columns.Add(dtt.Columns(8).ColumnName, 90, HorizontalAlignment.Right)
            Mi_List.Columns.Add(dtt.Columns(9).ColumnName, 90, HorizontalAlignment.Right)
            Mi_List.Columns.Add(dtt.Columns(10).ColumnName, 90, HorizontalAlignment.Right)

            ' Slots 0 to 7 hold the totals of table columns 3 to 10 (slot = column − 3), and the
            ' upper slots go unused.
            ReDim TotalD(10)
            ReDim TotalH(10)
        End If

        If ltipo = "BA4" Then
            ReDim TotalD(6)
            ReDim TotalH(6)
        End If


        b = "1"
        c = "1"
        ldebitos = 0
        xTotalH = 0
        ' This runs one step past the last row on purpose: the extra pass, where i equals
        ' Rows.Count, clears c and writes the total rows instead of reading a row.
        For i = 0 To dtt.Rows.Count
            If i = dtt.Rows.Count Then
                c = "0"
            End If
            If c <> "0" Then
                Item = Mi_List.Items.Add("1")
                'Columna Nivel
                'Columna Cuenta
                Item.SubItems.Add("[" & dtt.Rows(i).Item("Cuenta").ToString & "]")
                'Columna Nombre
                Item.SubItems.Add(dtt.Rows(i).Item("Nombre").ToString)

                DDebitos = dtt.Rows(i).Item("Débitos").ToString
                ' The amount text may carry "." as its decimal point. Swapping it for SepDecimal
                ' before CDec lets the conversion parse it under the current separator setting.
                ldebitos = CDec(Replace(DDebitos, ".", SepDecimal))
                Item.SubItems.Add(ldebitos)

                Item.SubItems.Add(Replace(dtt.Rows(i).Item("Créditos").ToString, ".", SepDecimal))
                Item.SubItems.Add(Replace(dtt.Rows(i).Item("Deudor").ToString, ".", SepDecimal))
                Item.SubItems.Add(Replace(dtt.Rows(i).Item("Acreedor").ToString, ".", SepDecimal))

                If ltipo = "BA8" Then
                    Item.SubItems.Add(Replace(dtt.Rows(i).Item("Activo").ToString, ".", SepDecimal))
                    Item.SubItems.Add(Replace(dtt.Rows(i).Item("Pasivo").ToString, ".", SepDecimal))
                    Item.SubItems.Add(Replace(dtt.Rows(i).Item("Perdida").ToString, ".", SepDecimal))
                    Item.SubItems.Add(Replace(dtt.Rows(i).Item("Ganancia").ToString, ".", SepDecimal))
                End If

                If ltipo = "BA8" Then
                    ' Adds every column from index 3 to the last one into the running totals,
                    ' unrounded. With 11 columns this covers Débitos through Ganancia.
                    For j = 3 To dtt.Columns.Count - 1
                        Dim Columna As String
                        Dim a As Double
                        Columna = dtt.Columns(j).ColumnName
                        a = CDbl(Replace(dtt.Rows(i).Item(Columna).ToString, ".", SepDecimal))
                        TotalD(j - 3) += a
                        TotalH(j - 3) += a
                    Next
                End If
                If ltipo = "BA4" Then
                    ' For BA4 the loop stops five columns before the end. With an 11-column table
                    ' that sums columns 3 to 6, which is four amounts.
                    For j = 3 To dtt.Columns.Count - 5
                        Dim Columna As String
                        Dim a As Double
                        Columna = dtt.Columns(j).ColumnName
                        a = CDbl(Replace(dtt.Rows(i).Item(Columna).ToString, ".", SepDecimal))

                        ' Each BA4 amount is rounded to nro_dec places before it is added, so the
                        ' totals match the sum of the rounded figures. For example, with nro_dec =
                        ' 0, the values 1.4 and 1.4 total 2 rather than 3.
                        a = Math.Round(CDec(a), nro_dec)
                        TotalD(j - 3) += a
                        TotalH(j - 3) += a
                    Next
                End If
            Else

                ' The BA8 footer has three rows: raw subtotals, a balancing "Utilidad/Perdida"
                ' row, and a grand total that includes that balancing.
                If ltipo = "BA8" Then
                    Item = Mi_List.Items.Add("Z")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add("Sub-Totales ")
                    Dim total As Object
                    total = dtt.Columns.Count

                    Item.SubItems.Add(TotalD(0))
                    Item.SubItems.Add(TotalD(1))
                    Item.SubItems.Add(TotalD(2))
                    Item.SubItems.Add(TotalD(3))
                    Item.SubItems.Add(TotalD(4))
                    Item.SubItems.Add(TotalD(5))
                    Item.SubItems.Add(TotalD(6))
                    Item.SubItems.Add(TotalD(7))

                    Item = Mi_List.Items.Add("Z")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add("Utilidad/Perdida")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")

                    Dim PerdidaP As Decimal
                    Dim GananciaP As Decimal
                    ' Slots 4/5 and 6/7 are the two pairs of columns 7/8 and 9/10. Each difference
                    ' is the amount needed to make its pair equal.
                    PerdidaP = TotalD(4) - TotalD(5)
                    GananciaP = TotalD(6) - TotalD(7)

                    ' Example: slot 4 = 500 and slot 5 = 300 give 200, which is written under
                    ' column 8 and added to slot 5, so both read 500. If the difference is −200,
                    ' then 200 goes under column 7 and into slot 4.
                    If PerdidaP > 0 Then
                        TotalD(5) += PerdidaP
                        Item.SubItems.Add(" ")
                        Item.SubItems.Add(PerdidaP)
                    Else
                        TotalD(4) += (PerdidaP * -1)
                        Item.SubItems.Add(PerdidaP * -1)
                        Item.SubItems.Add(" ")
                    End If


                    ' The same balancing is done for the second pair: a positive difference is
                    ' added to slot 7 and written in the last column, and otherwise its absolute
                    ' value goes to slot 6.
                    If GananciaP > 0 Then
                        TotalD(7) += GananciaP
                        Item.SubItems.Add(" ")
                        Item.SubItems.Add(GananciaP)
                    Else
                        Item.SubItems.Add(GananciaP * -1)
                        TotalD(6) += (GananciaP * -1)
                        Item.SubItems.Add(" ")
                    End If

                End If

                ' The grand-total row comes last. For BA8 it shows the totals after the balancing
                ' above, so each pair of columns reads the same.
                Item = Mi_List.Items.Add("Z")
                Item.SubItems.Add(" ")
                Item.SubItems.Add("Total General ")
                If ltipo = "BA8" Then
                    Item.SubItems.Add(TotalD(0))
                    Item.SubItems.Add(TotalD(1))
                    Item.SubItems.Add(TotalD(2))
                    Item.SubItems.Add(TotalD(3))
                    Item.SubItems.Add(TotalD(4))
                    Item.SubItems.Add(TotalD(5))
                    Item.SubItems.Add(TotalD(6))
                    Item.SubItems.Add(TotalD(7))

                    ' Clears the used totals after they are written. Exit For then ends the row
                    ' loop, so nothing more is added after the totals.
                    For j = 3 To dtt.Columns.Count - 1
                        Dim Columna As String
                        Dim a As Double
                        TotalD(j - 3) = Nothing
                    Next
                    Exit For
                Else
                    If ltipo = "BA4" Then
                        ' For BA4, the total row is filled and each slot is cleared in the same
                        ' pass, covering the same column range that was summed.
                        For j = 3 To dtt.Columns.Count - 5
                            Dim a As Double
                            a = TotalD(j - 3)
                            Item.SubItems.Add(TotalD(j - 3))
                            TotalD(j - 3) = Nothing
                        Next
                        Exit For
                    End If
                End If
            End If
            xTotalH = 0
        Next

        ' The finished list goes either to the balance print routine, with the titles and decimal
        ' count, or to Excel under the key "L" followed by ltipo.
        If Excel = False Then
            Mi_List.Print_Balance_Monedas(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else
            Cargar_a_Excel("L" & ltipo, Mi_List)
        End If
    End Sub

    ''' <summary>
    ''' Builds a journal report in which rows are grouped by the Comprobante value. Each group is
    ''' closed with its own debit/credit subtotal and a blank spacer row, and a grand total ends the
    ''' list.
    ''' </summary>
    Public Sub Imprimir_Diario_TIPO(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As Icon, ByVal dtt As DataTable, ByVal borrador As Boolean, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal nro_dec As Integer)

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim RR As DataRow
        Dim imprime_decimales As Boolean
        imprime_decimales = OBJSCOREREPORT.Imprime_decimales
        Dim Mi_List As New PlistView
        ' ******************************
        ' CREACION DE LAS COLUMNAS DEL REPORTE
        ' ******************************

        Mi_List.Columns.Add("Tipo", 20, HorizontalAlignment.Center)
        ' The list gets twelve columns. The first has the fixed header "Tipo", and the two columns
        ' taken from table positions 6 and 7 get fixed headers instead of the table's names.
        Mi_List.Columns.Add(dtt.Columns(0).ColumnName, 50, HorizontalAlignment.Left)
        Mi_List.Columns.Add(dtt.Columns(1).ColumnName, 100, HorizontalAlignment.Left)
        Mi_List.Columns.Add(dtt.Columns(2).ColumnName, 150, HorizontalAlignment.Left)
        Mi_List.Columns.Add(dtt.Columns(3).ColumnName, 70, HorizontalAlignment.Right)
        Mi_List.Columns.Add(dtt.Columns(4).ColumnName, 70, HorizontalAlignment.Right)
        Mi_List.Columns.Add(dtt.Columns(5).ColumnName, 150, HorizontalAlignment.Left)
        Mi_List.Columns.Add("     Rut", 80, HorizontalAlignment.Right)
        Mi_List.Columns.Add("  Docum.", 80, HorizontalAlignment.Right)
        Mi_List.Columns.Add(dtt.Columns(8).ColumnName, 80, HorizontalAlignment.Right)
        Mi_List.Columns.Add(dtt.Columns(9).ColumnName, 80, HorizontalAlignment.Right)
        Mi_List.Columns.Add(dtt.Columns(10).ColumnName, 80, HorizontalAlignment.Right)

        Dim Item As ListViewItem
        Dim b As String
        Dim c As String
        Dim xTotalD As Decimal
        Dim xTotalH As Decimal
        Dim TDHaber As Decimal
        Dim TDDebe As Decimal
        Dim TGHaber As Decimal
        Dim TGDebe As Decimal
        Dim DDebitos As String
        Dim DHaber As String
        Dim ldebitos As Decimal
        Dim LHaber As Decimal


        Dim Actext As String
        Dim Co As Integer
        Dim Haber As Double
        Dim Debe As Double
        Dim GLOSA As String
        Dim CODI As String
        Dim FECHA As String


        b = "1"
        c = "1"
        ldebitos = 0
        xTotalH = 0
        ' The first row's Comprobante starts the current group, so the table needs at least one
        ' row. Rows must also be sorted by Comprobante, or a group that appears in two separate
        ' runs gets two subtotals.
        Co = dtt.Rows(0).Item("Comprobante")

        For i = 0 To dtt.Rows.Count - 1
            If i = dtt.Rows.Count Then
                c = "0"
            End If
            ' Both amounts are parsed for every row, before the row is sorted into a branch, so
            ' the same Debe and Haber feed the group and grand totals in either branch.
            Debe = CDbl(Replace(dtt.Rows(i).Item("Débito").ToString, ".", SepDecimal))
            Haber = CDbl(Replace(dtt.Rows(i).Item("Crédito").ToString, ".", SepDecimal))

            If c <> "0" Then
                ' A row with the same Comprobante stays in the current group. Its amounts are
                ' added both to the group totals (TD) and to the grand totals (TG).
                If Co = dtt.Rows(i).Item("Comprobante") Then

                    Item = Mi_List.Items.Add("1")
                    Item.SubItems.Add(dtt.Rows(i).Item("fecha"))
                    Item.SubItems.Add("[" & dtt.Rows(i).Item("Cuenta").ToString & "]")
                    Item.SubItems.Add(dtt.Rows(i).Item("Nombre").ToString)
                    Item.SubItems.Add(dtt.Rows(i).Item("Folio"))
                    Item.SubItems.Add(dtt.Rows(i).Item("Comprobante"))
                    GLOSA = LTrim(RTrim(dtt.Rows(i).Item("Glosa").ToString))
                    Item.SubItems.Add(GLOSA.Trim)

                    Item.SubItems.Add(dtt.Rows(i).Item("Rut"))
                    Item.SubItems.Add(dtt.Rows(i).Item("BaseRef"))
                    Item.SubItems.Add(Debe)
                    Item.SubItems.Add(Haber)
                    Item.SubItems.Add(dtt.Rows(i).Item("Tipo"))
                    TDHaber += Haber
                    TDDebe += Debe
                    TGHaber += Haber
                    TGDebe += Debe
                Else
                    ' A change of Comprobante closes the previous group. The label goes in column
                    ' 8 and the totals in columns 9 and 10, the same positions as the detail
                    ' amounts.
                    Item = Mi_List.Items.Add("Z")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add(" ")
                    Item.SubItems.Add("Total Comprobante  ")
                    Item.SubItems.Add(TDDebe)
                    Item.SubItems.Add(TDHaber)
                    Item.SubItems.Add(" ")
                    ' The new group number is stored and the group totals are reset before the
                    ' current row is added. This way the row's amounts count toward its own group,
                    ' not the group just closed.
                    Co = dtt.Rows(i).Item("Comprobante")
                    TDDebe = 0
                    TDHaber = 0
                    ' An all-blank row separates groups. After it, the current row is written as
                    ' the first detail line of the new group.
                    Item = Mi_List.Items.Add("Z")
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
                    Item.SubItems.Add(" ")
                    Item = Mi_List.Items.Add("1")
                    Item.SubItems.Add(dtt.Rows(i).Item("fecha"))
                    Item.SubItems.Add("[" & dtt.Rows(i).Item("Cuenta").ToString & "]")
                    Item.SubItems.Add(dtt.Rows(i).Item("Nombre").ToString)
                    Item.SubItems.Add(dtt.Rows(i).Item("Folio"))
                    Item.SubItems.Add(dtt.Rows(i).Item("Comprobante"))
                    Item.SubItems.Add(dtt.Rows(i).Item("Glosa").ToString)
                    Item.SubItems.Add(dtt.Rows(i).Item("Rut"))
                    Item.SubItems.Add(dtt.Rows(i).Item("BaseRef"))
                    Item.SubItems.Add(Debe)
                    Item.SubItems.Add(Haber)
                    Item.SubItems.Add(dtt.Rows(i).Item("Tipo").ToString)
                    TDHaber += Haber
                    TDDebe += Debe
                    TGHaber += Haber
                    TGDebe += Debe

                End If

            End If
        Next

        ' The loop only closes a group when the next group starts, so the last group's subtotal
        ' has to be written here. Example: Comprobante values 5, 5, 7 give two details, subtotal
        ' 5, a spacer, one detail, and then this subtotal for 7.
        Item = Mi_List.Items.Add("Z")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add("Total Comprobante  ")
        Item.SubItems.Add(TDDebe)
        Item.SubItems.Add(TDHaber)
        Item.SubItems.Add(" ")

        ' The grand total adds up every row's amounts across all groups, since TG is never reset.
        Item = Mi_List.Items.Add("Z")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add(" ")
        Item.SubItems.Add("Total General ")
        Item.SubItems.Add(TGDebe)
        Item.SubItems.Add(TGHaber)
        Item.SubItems.Add(" ")

        ' The output goes to the journal print routine or to Excel, using the same "L"-prefixed
        ' key scheme as the balance report.
        If Excel = False Then
            Mi_List.Print_Diario_Monedas(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else
            Cargar_a_Excel("L" & ltipo, Mi_List)
        End If

    End Sub


#End Region
End Class
