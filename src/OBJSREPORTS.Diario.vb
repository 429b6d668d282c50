' Turns a journal DataTable into a report list whose detail rows are grouped by voucher number,
' with a subtotal after each voucher and a grand total at the end. Imprimir_Diario fills a
' PlistView in row order, keeping running debit and credit sums both per voucher and overall. It
' then hands the finished list either to the list's Print_Balance_Monedas for printing or to
' Cargar_a_Excel for export. Grouping only merges consecutive rows, so the table is expected to
' arrive ordered by Comprobante.
Imports System.Data.OleDb
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Partial Public Class OBJSREPORTS


    ''' <summary>
    ''' Excel chooses export over printing; ltipo goes to the printer as is and is prefixed with "L"
    ''' for the export. dtt must hold at least one row, because the first voucher number is read
    ''' from Rows(0) before the loop.
    ''' </summary>
    Public Sub Imprimir_Diario(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As System.Drawing.Icon, ByVal dtt As DataTable _
                               , ByVal borrador As Boolean _
                               , ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String _
                               , ByVal titulo3 As String, ByVal nro_dec As Integer)
        Dim imprime_decimales As Boolean = OBJSCOREREPORT.Imprime_decimales
        Dim list As New PlistView
        ' The first column holds a row marker: "1" for a journal line, "Z" for subtotal, total and
        ' spacer rows. Headers for the other eight come from dtt's first eight columns by
        ' position, while cell values are read by name below, so they line up only when those
        ' columns are fecha, Cuenta, Nombre, Serie, Comprobante, Glosa, Débito, Crédito in that
        ' order.
        list.Columns.Add("Tipo", 20, HorizontalAlignment.Center)
        list.Columns.Add(dtt.Columns(0).ColumnName, 50, HorizontalAlignment.Left)
        list.Columns.Add(dtt.Columns(1).ColumnName, 100, HorizontalAlignment.Left)
        list.Columns.Add(dtt.Columns(2).ColumnName, 150, HorizontalAlignment.Left)
        list.Columns.Add(dtt.Columns(3).ColumnName, 70, HorizontalAlignment.Right)
        list.Columns.Add(dtt.Columns(4).ColumnName, 70, HorizontalAlignment.Right)
        list.Columns.Add(dtt.Columns(5).ColumnName, 150, HorizontalAlignment.Left)
        list.Columns.Add(dtt.Columns(6).ColumnName, 80, HorizontalAlignment.Right)
        list.Columns.Add(dtt.Columns(7).ColumnName, 80, HorizontalAlignment.Right)

        Dim z, z1, z2 As Integer
        Dim fintotalhaber, fintotaldebe, fintotalhabercomp, fintotaldebecomp As Decimal
        Dim li As ListViewItem
        Dim serie As String = "1"
        Dim fin As String = "1"
        Dim ftotal As Decimal = 0
        Dim ftotal1 As Decimal = 0
        Dim glosa As String
        ' Seeds the current voucher with the first row's number, so the first row never triggers a
        ' subtotal.
        Dim numcompro As Integer = dtt.Rows(0).Item("Comprobante")
        Dim debe, haber As System.Double
        Dim r As String
        For z = 0 To dtt.Rows.Count - 1
            If z = dtt.Rows.Count Then
                fin = "0"
            End If
            ' Dots in the amount text are replaced by Eventos.SepDecimal before the implicit
            ' conversion to Double.
            debe = Replace(dtt.Rows(z).Item("Débito").ToString, ".", Eventos.SepDecimal)
            haber = Replace(dtt.Rows(z).Item("Crédito").ToString, ".", Eventos.SepDecimal)
            If fin <> "0" Then
                ' Same voucher as the previous row: add the line and accumulate it into both the
                ' voucher sums and the overall sums.
                If numcompro = dtt.Rows(z).Item("Comprobante") Then
                    li = list.Items.Add("1")
                    li.SubItems.Add(dtt.Rows(z).Item("fecha"))
                    li.SubItems.Add("[" & dtt.Rows(z).Item("Cuenta").ToString & "]")
                    li.SubItems.Add(dtt.Rows(z).Item("Nombre").ToString)
                    li.SubItems.Add(dtt.Rows(z).Item("Serie"))
                    li.SubItems.Add(dtt.Rows(z).Item("Comprobante"))
                    glosa = LTrim(RTrim(dtt.Rows(z).Item("Glosa").ToString))
                    li.SubItems.Add(glosa.Trim)
                    li.SubItems.Add(debe)
                    li.SubItems.Add(haber)
                    fintotalhabercomp = fintotalhabercomp + haber

                    fintotaldebecomp = fintotaldebecomp + debe
                    fintotalhaber = fintotalhaber + haber

                    fintotaldebe = fintotaldebe + debe

                Else
                    ' Voucher changed: close the previous one with its subtotal row, reset the
                    ' per-voucher sums, add a blank spacer row, then record this row as the first
                    ' line of the new voucher. Example: vouchers 5, 5, 7 give line, line, subtotal
                    ' of 5, spacer, line, and the code after the loop adds the subtotal of 7.
                    li = list.Items.Add("Z")
                    li.SubItems.Add(" ")
                    li.SubItems.Add(" ")
                    li.SubItems.Add(" ")
                    li.SubItems.Add(" ")
                    li.SubItems.Add(" ")
                    li.SubItems.Add("Total Comprobante  ")
                    li.SubItems.Add(fintotaldebecomp)
                    li.SubItems.Add(fintotalhabercomp)
                    numcompro = dtt.Rows(z).Item("Comprobante")

                    fintotaldebecomp = 0
                    fintotalhabercomp = 0
                    li = list.Items.Add("Z")
                    li.SubItems.Add(" ")
                    li.SubItems.Add(" ")
                    li.SubItems.Add(" ")
                    li.SubItems.Add(" ")
                    li.SubItems.Add(" ")
                    li.SubItems.Add(" ")
                    li.SubItems.Add(" ")
                    li.SubItems.Add(" ")

                    li = list.Items.Add("1")
                    li.SubItems.Add(dtt.Rows(z).Item("fecha"))
                    li.SubItems.Add("[" & dtt.Rows(z).Item("Cuenta").ToString & "]")
                    li.SubItems.Add(dtt.Rows(z).Item("Nombre").ToString)
                    li.SubItems.Add(dtt.Rows(z).Item("Serie"))
                    li.SubItems.Add(dtt.Rows(z).Item("Comprobante"))
                    li.SubItems.Add(dtt.Rows(z).Item("Glosa").ToString)
                    li.SubItems.Add(debe)
                    li.SubItems.Add(haber)

                    fintotalhabercomp = fintotalhabercomp + haber

                    fintotaldebecomp = fintotaldebecomp + debe
                    fintotalhaber = fintotalhaber + haber

                    fintotaldebe = fintotaldebe + debe

                End If
            End If
        Next
        ' The last voucher never meets a change inside the loop, so its subtotal is written here,
        ' followed by the grand total of all rows.
        li = list.Items.Add("Z")
        li.SubItems.Add(" ")
        li.SubItems.Add(" ")
        li.SubItems.Add(" ")
        li.SubItems.Add(" ")
        li.SubItems.Add(" ")
        li.SubItems.Add("Total Comprobante  ")
        li.SubItems.Add(fintotaldebecomp)
        li.SubItems.Add(fintotalhabercomp)
        li = list.Items.Add("Z")
        li.SubItems.Add(" ")
        li.SubItems.Add(" ")
        li.SubItems.Add(" ")
        li.SubItems.Add(" ")
        li.SubItems.Add(" ")
        li.SubItems.Add("Total General ")
        li.SubItems.Add(fintotaldebe)
        li.SubItems.Add(fintotalhaber)
        ' Both branches receive the same finished rows, totals included, as subitem text.
        If Not Excel Then
            list.Print_Balance_Monedas(ltipo, icono, borrador, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else
            Cargar_a_Excel("L" & ltipo, list)
        End If
    End Sub
End Class
