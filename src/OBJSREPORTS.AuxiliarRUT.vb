Partial Public Class OBJSREPORTS

#Region "Auxiliar por Rut"
    ''' <summary>
    ''' Builds the auxiliary ledger grouped by tax ID (Lictradnum) and then by account (FormatCode)
    ''' for databases before the 2007 version, and prints it or exports it to a spreadsheet. dtt
    ''' must arrive sorted by Lictradnum and FormatCode. An "aSaldo" row is the opening balance of
    ''' its tax ID when it is the first row of the group. Totals add Doctotal (local amount).
    ''' </summary>
    Public Sub Imprimir_Auxiliar_RUT(ByVal Excel As Boolean, ByVal ltipo As String, ByVal icono As System.Drawing.Icon, ByVal dtt As DataTable, ByVal empresa As String, ByVal titulo1 As String, ByVal titulo2 As String, ByVal titulo3 As String, ByVal historico As Boolean, ByVal Version_BD_2007 As String, ByVal nro_dec As Integer)

        Dim plist As New PlistView
        ' Same fourteen columns as the account auxiliary; totals land under "Monto Local".
        plist.Columns.Add(vbCrLf + "T", 10, HorizontalAlignment.Left)
        plist.Columns.Add(vbCrLf + "Fecha", 50, HorizontalAlignment.Left)
        plist.Columns.Add(vbCrLf + "Tipo", 87, HorizontalAlignment.Left)
        plist.Columns.Add(vbCrLf + "Glosa", 150, HorizontalAlignment.Left)
        plist.Columns.Add(vbCrLf + "Combte.", 40, HorizontalAlignment.Left)
        plist.Columns.Add(vbCrLf + "Núm", 40, HorizontalAlignment.Right)
        plist.Columns.Add(vbCrLf + "Folio", 50, HorizontalAlignment.Right)
        plist.Columns.Add(vbCrLf + "Vcto", 50, HorizontalAlignment.Center)
        plist.Columns.Add("Dias" + vbCrLf + "Pag", 25, HorizontalAlignment.Right)
        plist.Columns.Add("Dias" + vbCrLf + "Doc", 25, HorizontalAlignment.Right)
        plist.Columns.Add(vbCrLf + "Mon", 25, HorizontalAlignment.Center)
        plist.Columns.Add("Monto" + vbCrLf + "Docto", 65, HorizontalAlignment.Right)
        plist.Columns.Add("Monto" + vbCrLf + "Local", 65, HorizontalAlignment.Right)
        plist.Columns.Add(vbCrLf + "Tasa", 50, HorizontalAlignment.Right)

        Dim itm As ListViewItem
        Dim ln As Integer
        Dim lrut_ant As String = ""
        Dim lcta_ant As String = ""
        Dim ldato As String
        Dim lmonto As Decimal
        Dim Total_cta As Decimal = 0
        Dim Total_rut As Decimal = 0
        Dim Total_gen As Decimal = 0
        Dim lhay_datos As Boolean = False

        For ln = 0 To dtt.Rows.Count - 1
            lhay_datos = True

            If lrut_ant <> Trim(dtt.Rows(ln).Item("Lictradnum").ToString) Then
                ' The previous account is closed before the previous tax ID.
                If lrut_ant <> "" Then
                    Linea_Auxiliar_RUT(plist, " ", "", "", "", Nothing)
                    Linea_Auxiliar_RUT(plist, "ZC", "Totales ", "Cuenta : ", "[" & lcta_ant & "]", Total_cta)
                    Linea_Auxiliar_RUT(plist, " ", "", "", "", Nothing)
                    Linea_Auxiliar_RUT(plist, "ZR", "Totales ", "Rut : ", lrut_ant, Total_rut)
                    Total_cta = 0
                    Total_rut = 0
                End If

                Linea_Auxiliar_RUT(plist, " ", "", "", "", Nothing)
                If dtt.Rows(ln).Item("Tipo").ToString = "aSaldo" And Not IsDBNull(dtt.Rows(ln).Item("Doctotal")) Then
                    lmonto = CDec(Replace(dtt.Rows(ln).Item("Doctotal").ToString, ".", Eventos.SepDecimal))
                Else
                    lmonto = 0
                End If
                itm = Linea_Auxiliar_RUT(plist, "TR", "Rut : ", dtt.Rows(ln).Item("Lictradnum").ToString, Mid(dtt.Rows(ln).Item("Cardname").ToString, 1, 25), lmonto)
                itm.SubItems(11).Text = "Saldo Inicial"
                Total_cta += lmonto
                Total_rut += lmonto
                Total_gen += lmonto

                lrut_ant = Trim(dtt.Rows(ln).Item("Lictradnum").ToString)
                ' Forces the account header for the first account of every tax ID.
                lcta_ant = ""
            End If

            If lcta_ant <> Trim(dtt.Rows(ln).Item("FormatCode").ToString) Then
                If lcta_ant <> "" Then
                    Linea_Auxiliar_RUT(plist, " ", "", "", "", Nothing)
                    Linea_Auxiliar_RUT(plist, "ZC", "Totales ", "Cuenta : ", "[" & lcta_ant & "]", Total_cta)
                    Total_cta = 0
                End If
                Linea_Auxiliar_RUT(plist, " ", "", "", "", Nothing)
                Linea_Auxiliar_RUT(plist, "TC", "Cuenta : ", "[" & dtt.Rows(ln).Item("FormatCode").ToString & "]", dtt.Rows(ln).Item("AcctName").ToString, Nothing)
                Linea_Auxiliar_RUT(plist, " ", "", "", "", Nothing)
                lcta_ant = Trim(dtt.Rows(ln).Item("FormatCode").ToString)
            End If

            ' Opening balance rows are never listed as movements.
            If dtt.Rows(ln).Item("Tipo").ToString <> "aSaldo" Then
                itm = plist.Items.Add("M")
                ldato = getfechaddmmaaa(dtt.Rows(ln).Item("TaxDate").ToString)
                itm.SubItems.Add(ldato)
                itm.SubItems.Add(Trim(dtt.Rows(ln).Item("Tipo").ToString))
                itm.SubItems.Add(Mid(Trim(dtt.Rows(ln).Item("memo").ToString), 1, 30))
                itm.SubItems.Add(dtt.Rows(ln).Item("TransId").ToString)
                itm.SubItems.Add(dtt.Rows(ln).Item("Docnum").ToString)
                itm.SubItems.Add(dtt.Rows(ln).Item("Folionum").ToString)
                ldato = getfechaddmmaaa(dtt.Rows(ln).Item("DocDueDate").ToString)
                itm.SubItems.Add(ldato)
                itm.SubItems.Add(dtt.Rows(ln).Item("Dias_pago").ToString)
                itm.SubItems.Add(dtt.Rows(ln).Item("Dias_doc").ToString)
                itm.SubItems.Add(Trim(dtt.Rows(ln).Item("Doccur").ToString))

                If IsDBNull(dtt.Rows(ln).Item("FCTotal")) Then
                    lmonto = 0
                Else
                    lmonto = CDec(Replace(dtt.Rows(ln).Item("FCTotal").ToString, ".", Eventos.SepDecimal))
                End If
                itm.SubItems.Add(lmonto)

                ' Only Doctotal is added to the totals.
                If IsDBNull(dtt.Rows(ln).Item("Doctotal")) Then
                    lmonto = 0
                Else
                    lmonto = CDec(Replace(dtt.Rows(ln).Item("Doctotal").ToString, ".", Eventos.SepDecimal))
                End If
                itm.SubItems.Add(lmonto)
                Total_cta += lmonto
                Total_rut += lmonto
                Total_gen += lmonto

                If IsDBNull(dtt.Rows(ln).Item("Docrate")) Then
                    lmonto = 0
                Else
                    lmonto = CDec(Replace(dtt.Rows(ln).Item("Docrate").ToString, ".", Eventos.SepDecimal))
                End If
                itm.SubItems.Add(lmonto)
            End If
        Next

        ' The last account and tax ID meet no break inside the loop.
        If lhay_datos Then
            Linea_Auxiliar_RUT(plist, " ", "", "", "", Nothing)
            Linea_Auxiliar_RUT(plist, "ZC", "Totales ", "Cuenta : ", "[" & lcta_ant & "]", Total_cta)
            Linea_Auxiliar_RUT(plist, " ", "", "", "", Nothing)
            Linea_Auxiliar_RUT(plist, "ZR", "Totales ", "Rut : ", lrut_ant, Total_rut)
            Linea_Auxiliar_RUT(plist, " ", "", "", "", Nothing)
            Linea_Auxiliar_RUT(plist, "ZG", "Total", "General", "", Total_gen)
        End If

        If Not Excel Then
            plist.Print_AUX(ltipo, icono, True, empresa, titulo1, titulo2, titulo3, nro_dec)
        Else
            Try
                Cargar_a_Excel(ltipo & "AUXCOD", plist)
            Catch ex As Exception
                MessageBox.Show(ex.ToString & " " & Chr(13) & Chr(10) & Chr(13) & Chr(10) & ex.StackTrace, "Error al Generar Planilla", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds a header, total or blank row of the tax ID auxiliary: the row kind, three text cells
    ''' and, unless monto is Nothing, the amount under "Monto Local". The other cells are blank.
    ''' </summary>
    Private Function Linea_Auxiliar_RUT(ByVal plist As PlistView, ByVal tipo As String, ByVal texto1 As String, ByVal texto2 As String, ByVal texto3 As String, ByVal monto As Object) As ListViewItem
        Dim itm As ListViewItem = plist.Items.Add(tipo)
        Dim k As Integer
        itm.SubItems.Add(If(texto1 = "", " ", texto1))
        itm.SubItems.Add(If(texto2 = "", " ", texto2))
        itm.SubItems.Add(If(texto3 = "", " ", texto3))
        For k = 4 To 11
            itm.SubItems.Add(" ")
        Next
        If monto Is Nothing Then
            itm.SubItems.Add(" ")
        Else
            itm.SubItems.Add(CDec(monto))
        End If
        itm.SubItems.Add(" ")
        Return itm
    End Function
#End Region

#Region "Certificados"
    ''' <summary>
    ''' Month name shown in the certificate lines; 1 is "Enero". A value outside 1 to 12 gives an
    ''' empty string.
    ''' </summary>
    Private Function Rescata_Mes(ByVal mes As Integer) As String
        Select Case mes
            Case 1 : Return "Enero"
            Case 2 : Return "Febrero"
            Case 3 : Return "Marzo"
            Case 4 : Return "Abril"
            Case 5 : Return "Mayo"
            Case 6 : Return "Junio"
            Case 7 : Return "Julio"
            Case 8 : Return "Agosto"
            Case 9 : Return "Septiembre"
            Case 10 : Return "Octubre"
            Case 11 : Return "Noviembre"
            Case 12 : Return "Diciembre"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns the IPC percentage of month mes (column U_FacMen1 to U_FacMen12 of the first row of
    ''' dttIPC, written with "." decimals). A missing table, row or month gives 0.
    ''' </summary>
    Private Function rescata_factor_mes(ByVal dttIPC As DataTable, ByVal mes As Integer) As Decimal
        If dttIPC Is Nothing OrElse dttIPC.Rows.Count = 0 Then Return 0
        If mes < 1 Or mes > 12 Then Return 0
        If Not dttIPC.Columns.Contains("U_FacMen" & mes) Then Return 0
        If IsDBNull(dttIPC.Rows(0).Item("U_FacMen" & mes)) Then Return 0
        Dim valor As String = Trim(dttIPC.Rows(0).Item("U_FacMen" & mes).ToString)
        If valor = "" Then Return 0
        Return CDec(Replace(valor, ".", Eventos.SepDecimal))
    End Function
#End Region

End Class
