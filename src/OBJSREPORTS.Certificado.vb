' Builds yearly withholding certificates for fee payments. The retention rows are grouped by RUT,
' and each person gets twelve month lines plus a totals line. Each month's gross and retention
' amounts are also scaled by an inflation factor taken from a second table. The configuration row
' is read first because it supplies the starting certificate number, and it is written back at the
' end with the next free number. When numbers are generated, each person's unadjusted monthly
' amounts and totals are inserted into ZHON, which can first be cleared for the year and branch.
' The filled list is then printed, after the user confirms if numbers were generated.
Imports SAPbobsCOM
Imports System.Text 'libreria para el manejo de textos
Imports System.IO  'libreria para manejar archivos.
Imports sap_framework.SAP_conexion
Imports System.Data.SqlClient

Partial Public Class OBJSREPORTS

#Region "Certificados"

    ''' <summary>
    ''' Genera Certificado en Pdf
    ''' </summary>
    ''' <param name="tipoSoc">Tipo Sociedad Libro de Retenciones</param>
    ''' <param name="ano">Año de Consulta Certificado</param>
    ''' <param name="dttIPC">Tabla con Información de Inflación</param>
    ''' <param name="dtt">Tabla con datos de Retención</param>
    ''' <param name="DropTabla">Indicador de borrado antes de Inserción de Datos en ZHON</param>
    ''' <param name="GeneraCert">Indicador de Generación Nro de Certificado Automático</param>
    ''' <param name="tipo">Tipo Certificado</param>
    ''' <param name="icono">Logo</param>
    ''' <param name="Pantalla">Indicador de Impresión en pantalla</param>
    Public Sub Imprimir_Certificado(ByVal tipoSoc As String, ByVal ano As String, ByVal dttIPC As DataTable, ByVal dtt As DataTable _
                                  , ByVal DropTabla As Boolean, ByVal GeneraCert As Boolean, ByVal tipo As String, ByVal icono As Icon _
                                  , ByVal Pantalla As Boolean, ByVal Empresa As String, RutEmpresa As String, Direccion As String _
                                  , ByVal Comuna As String, ByVal Ciudad As String, Giro As String, Fecha As String, Representante As String _
                                  , RutRep As String, ByVal nro_dec As Integer)
        ' Read once, so the whole run uses one rounding mode for the adjusted columns.
        Dim imprime_decimales As Boolean = OBJSCOREREPORT.Imprime_decimales
        ' Collects the lines of every certificate in a single list. Each line repeats the RUT,
        ' name and certificate number in its last three columns, so lines of different people stay
        ' distinguishable.
        Dim lista1 As New PlistView
        Dim dts_Config As DataTable
        Dim r As ListViewItem
        Dim l_Rut As String
        Dim l_Nombre As String
        ' l_bto and l_ret always hold whole amounts, rounded from the table's text values as shown
        ' below.
        Dim l_bto As Int64
        Dim l_ret As Int64
        Dim DIPC As Decimal
        Dim BtoIPC As Decimal
        Dim RetIPC As Decimal
        Dim Mes_ant As Integer
        Dim d_mes As String
        Dim fin As Integer
        Dim y_result As DialogResult
        Dim indicador As Boolean
        Dim fil_a_imp As Integer
        Dim TotBto As Decimal = 0
        Dim TotRet As Decimal = 0
        Dim TotBtoIPC As Decimal = 0
        Dim TotRetIPC As Decimal = 0
        Dim resp As Integer
        Dim l_cert As Integer
        Dim mm As String
        Dim coma As Array
        Dim cod_ip As Integer
        ' Month slots are used only when GeneraCert is set. They hold unadjusted whole amounts and
        ' are zeroed after each person's insert, so a month without rows reaches ZHON as 0.
        Dim BtoIPC01 As Decimal = 0
        Dim BtoIPC02 As Decimal = 0
        Dim BtoIPC03 As Decimal = 0
        Dim BtoIPC04 As Decimal = 0
        Dim BtoIPC05 As Decimal = 0
        Dim BtoIPC06 As Decimal = 0
        Dim BtoIPC07 As Decimal = 0
        Dim BtoIPC08 As Decimal = 0
        Dim BtoIPC09 As Decimal = 0
        Dim BtoIPC10 As Decimal = 0
        Dim BtoIPC11 As Decimal = 0
        Dim BtoIPC12 As Decimal = 0
        Dim RetIPC01 As Decimal = 0
        Dim RetIPC02 As Decimal = 0
        Dim RetIPC03 As Decimal = 0
        Dim RetIPC04 As Decimal = 0
        Dim RetIPC05 As Decimal = 0
        Dim RetIPC06 As Decimal = 0
        Dim RetIPC07 As Decimal = 0
        Dim RetIPC08 As Decimal = 0
        Dim RetIPC09 As Decimal = 0
        Dim RetIPC10 As Decimal = 0
        Dim RetIPC11 As Decimal = 0
        Dim RetIPC12 As Decimal = 0
        ' Row index that drives the main loop; it is stepped back once each time a person is
        ' closed.
        Dim cont_cert As Integer = 0
        ' Counts closed certificates, whether or not they were inserted into the database.
        Dim cont_cert_ins As Integer = 0
        Dim rut_ant As String
        Dim l_Cont As Integer

        ' ----------------------------------------------------------------------
        ' Traer Configuración
        ' ----------------------------------------------------------------------
        Try
            ' Row 0 of this table supplies the starting certificate number and the values passed
            ' back to UpdateConfig at the end. Any failure here ends the run before anything is
            ' deleted, inserted or printed.
            dts_Config = OBJSCOREREPORT.GetConfig("1")
        Catch ex As Exception
            MessageBox.Show("No se pudo Rescatar Configuración", "en @ZCON1...", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        ' ----------------------------------------------------------------------
        ' Es para eliminar todos los detalles de la impresion Zhon al inicio del ciclo
        ' ----------------------------------------------------------------------
        If DropTabla Then
            ' The filter is built for the database engine: bare column names for SQL,
            ' double-quoted identifiers otherwise. ano and Branch are appended directly into the
            ' condition text.
            If Generales.Motor = "SQL" Then
                indicador = OBJSCOREREPORT.DeleteZHON(" U_ano = " & ano & " And U_BPLId = " & Branch)
            Else
                indicador = OBJSCOREREPORT.DeleteZHON(" ""U_ano"" = " & ano & " And ""U_BPLId"" = " & Branch)
            End If
            ' A failed delete ends the run before any row is inserted or any certificate number is
            ' consumed.
            If indicador = False Then
                MessageBox.Show("No se pudo Inicializar Tabla Certificados ZHON", "Verifique...", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If
        TotBto = 0
        TotRet = 0
        TotBtoIPC = 0
        TotRetIPC = 0
        ' The first row seeds the current name and RUT. An empty dtt raises an error here, so at
        ' least one row is required.
        l_Nombre = dtt.Rows(0)("Descripcion").ToString
        ' ----------------------------------------------------------------------
        ' El certificado es autoincrementable a partir del siguiente registrado en la configuración.
        ' ----------------------------------------------------------------------
        If GeneraCert Then
            ' With GeneraCert, numbering continues from U_Sig_Cert and grows by one per
            ' certificate. Otherwise each row's own Certif column supplies the number.
            l_cert = dts_Config.Rows(0)("U_Sig_Cert")
        End If
        ' Mes_ant is the first month not yet written for the current person; months between it and
        ' the next data month get zero lines.
        Mes_ant = 1
        l_Rut = dtt.Rows(0)("rut").ToString
        ' The nine columns are period, gross, retention, factor, adjusted gross, adjusted
        ' retention, RUT, name and certificate. Every line added below fills them in that order.
        lista1.Columns.Add(vbCrLf & "Periodo" & vbCrLf & "   (1)", 70, HorizontalAlignment.Left)
        lista1.Columns.Add(vbCrLf & "Monto_Bruto" & vbCrLf & "Honorario (2)", 80, HorizontalAlignment.Right)
        lista1.Columns.Add(vbCrLf & "Retención de " & vbCrLf & "Impuesto (3)", 80, HorizontalAlignment.Right)
        lista1.Columns.Add(vbCrLf & "Factor de" & vbCrLf & "IPC (4)", 80, HorizontalAlignment.Right)
        lista1.Columns.Add("Honorario_Bruto" & vbCrLf & "Actualizado" & vbCrLf & "(2)*(4)=(5)", 80, HorizontalAlignment.Right)
        lista1.Columns.Add("Retención de " & vbCrLf & "Imp.(3)*(4)=(6)" & vbCrLf & "Actualizada", 80, HorizontalAlignment.Right)
        lista1.Columns.Add("RUT", 80, HorizontalAlignment.Left)
        lista1.Columns.Add("NOMBRE", 160, HorizontalAlignment.Left)
        lista1.Columns.Add("CERTIF", 160, HorizontalAlignment.Left)
        ' The loop runs one step past the last row, and that extra step uses a sentinel RUT that
        ' matches nobody, forcing the last person's certificate to close. dtt must be ordered by
        ' RUT and, within each RUT, by month, because any change of RUT closes a certificate.
        For cont_cert = 0 To dtt.Rows.Count
            If cont_cert = dtt.Rows.Count Then
                rut_ant = "9999999999-9"
            Else
                rut_ant = dtt.Rows(cont_cert)("rut").ToString
            End If
            ' For the same person, this row's month is added after filling any gap. A different
            ' RUT, or the sentinel, closes the current certificate in the Else branch.
            If l_Rut = rut_ant Then
                l_Nombre = dtt.Rows(cont_cert)("Descripcion").ToString
                If GeneraCert = False Then
                    l_cert = dtt.Rows(cont_cert)("Certif")
                End If

                d_mes = Replace(dtt.Rows(cont_cert)("MES").ToString, ".", SepDecimal)
                fin = CInt(d_mes)
                ' Gap fill example: with rows for months 3 and 5 and Mes_ant at 1, this adds
                ' January and February here, then April on the next row. Gap lines carry zero
                ' amounts but still show that month's factor.
                For l_Cont = Mes_ant To fin - 1
                    d_mes = l_Cont
                    r = lista1.Items.Add(Rescata_Mes(l_Cont))
                    r.SubItems.Add(0)
                    r.SubItems.Add(0)
                    ' The month's percentage becomes a multiplier: 1.8 gives a factor of 1.018.
                    r.SubItems.Add(1 + (rescata_factor_mes(dttIPC, l_Cont) / 100))
                    r.SubItems.Add(0)
                    r.SubItems.Add(0)
                    r.SubItems.Add(l_Rut)
                    r.SubItems.Add(l_Nombre)
                    r.SubItems.Add(l_cert)
                Next
                d_mes = Replace(dtt.Rows(cont_cert)("MES").ToString, ".", SepDecimal)
                fin = CInt(d_mes)
                r = lista1.Items.Add(Rescata_Mes(fin))
                d_mes = Replace(dtt.Rows(cont_cert)("BRUTO").ToString, ".", SepDecimal)
                ' The value is rounded to two decimals, then Convert.ToInt64 rounds it to a whole
                ' number with ties to even. For example, 123456.5 gives 123456 and 123457.5 gives
                ' 123458. The text's "." is first replaced by SepDecimal before conversion.
                l_bto = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                r.SubItems.Add(l_bto)
                d_mes = Replace(dtt.Rows(cont_cert)("RETENCION").ToString, ".", SepDecimal)
                l_ret = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                r.SubItems.Add(l_ret)
                ' The month's percentage is normalised the same way before it is parsed.
                d_mes = rescata_factor_mes(dttIPC, fin)
                DIPC = CType(Replace(d_mes, ".", SepDecimal), Decimal)
                r.SubItems.Add(1 + (DIPC / 100))
                ' imprime_decimales selects between whole-unit output and four decimals for the
                ' adjusted amounts.
                If Not imprime_decimales Then
                    BtoIPC = Math.Round(((1 + (DIPC / 100)) * l_bto), 2)
                    If DIPC <> 0 Then
                        ' With whole amounts and a nonzero factor, adding 0.5 with the amount's sign
                        ' and keeping the text before the decimal separator rounds half away from
                        ' zero. Example: 123457 * 1.018 =
                        ' 125679.226, rounded to 125679.23, plus 0.5 gives 125679.73, kept as
                        ' 125679. If the text has no separator, the value falls back to
                        ' Math.Round, which rounds .5 to the even integer. With a factor of 1 the
                        ' amount is already whole and is left as is.
                        BtoIPC = BtoIPC + Math.Sign(BtoIPC) * 0.5D
                        Dim cad_store As String = BtoIPC
                        coma = cad_store.Split(CType(SepDecimal, Char))
                        If coma.Length > 1 Then
                            BtoIPC = coma(0)
                        Else
                            BtoIPC = Math.Round(BtoIPC, 0)
                        End If
                    End If
                Else
                    BtoIPC = Math.Round(((1 + (DIPC / 100)) * l_bto), 4)
                End If
                ' The adjusted totals add the rounded line values, so they equal the sum of the
                ' printed adjusted lines.
                TotBtoIPC = TotBtoIPC + BtoIPC
                r.SubItems.Add(BtoIPC)
                ' Retention follows the same rounding rule as the gross amount above.
                If Not imprime_decimales Then
                    RetIPC = Math.Round(((1 + (DIPC / 100)) * l_ret), 2)
                    If DIPC <> 0 Then
                        RetIPC = RetIPC + Math.Sign(RetIPC) * 0.5D
                        Dim cad_store As String = RetIPC
                        coma = cad_store.Split(CType(SepDecimal, Char))
                        If coma.Length > 1 Then
                            RetIPC = coma(0)
                        Else
                            RetIPC = Math.Round(RetIPC, 0)
                        End If
                    End If
                Else
                    RetIPC = Math.Round(((1 + (DIPC / 100)) * l_ret), 4)
                End If
                TotRetIPC = TotRetIPC + RetIPC
                r.SubItems.Add(RetIPC)
                r.SubItems.Add(l_Rut)
                r.SubItems.Add(l_Nombre)
                r.SubItems.Add(l_cert)
                d_mes = Replace(dtt.Rows(cont_cert)("MES").ToString, ".", SepDecimal)
                fin = CInt(d_mes)

                ' The next gap fill starts after this month. If a RUT has two rows for the same
                ' month, no gap line is added, both lines are kept and both count in the totals.
                Mes_ant = fin + 1
                ' The whole amounts are recomputed from the row. TotBto and TotRet add these
                ' unadjusted values, unlike the adjusted totals above.
                d_mes = Replace(dtt.Rows(cont_cert)("BRUTO"), ".", SepDecimal)
                l_bto = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                d_mes = Replace(dtt.Rows(cont_cert)("RETENCION"), ".", SepDecimal)
                l_ret = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                TotBto = TotBto + CType(l_bto, Decimal)
                TotRet = TotRet + CType(l_ret, Decimal)
                cod_ip = CInt(Replace(dtt.Rows(cont_cert)("MES").ToString, ".", SepDecimal))
                mm = CStr(cod_ip)
                ' The month is padded to two digits to pick its slot, so 3 becomes "03". A month
                ' outside 1 to 12 matches no case and is not stored in any slot.
                mm = Right("00" & mm, 2)
                ' ----------------------------------------------------------------------------
                ' Traspaso de Datos a tabla ZHON (Si se generan certificados)
                ' ----------------------------------------------------------------------------
                If GeneraCert Then
                    Select Case mm
                        Case "01"
                            d_mes = Replace(dtt.Rows(cont_cert)("BRUTO"), ".", SepDecimal)
                            l_bto = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            d_mes = Replace(dtt.Rows(cont_cert)("RETENCION"), ".", SepDecimal)
                            l_ret = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            BtoIPC01 = CType(l_bto, Decimal)
                            RetIPC01 = CType(l_ret, Decimal)
                        Case "02"
                            d_mes = Replace(dtt.Rows(cont_cert)("BRUTO"), ".", SepDecimal)
                            l_bto = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            d_mes = Replace(dtt.Rows(cont_cert)("RETENCION"), ".", SepDecimal)
                            l_ret = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            BtoIPC02 = CType(l_bto, Decimal)
                            RetIPC02 = CType(l_ret, Decimal)
                        Case "03"
                            d_mes = Replace(dtt.Rows(cont_cert)("BRUTO"), ".", SepDecimal)
                            l_bto = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            d_mes = Replace(dtt.Rows(cont_cert)("RETENCION"), ".", SepDecimal)
                            l_ret = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            BtoIPC03 = CType(l_bto, Decimal)
                            RetIPC03 = CType(l_ret, Decimal)
                        Case "04"
                            d_mes = Replace(dtt.Rows(cont_cert)("BRUTO"), ".", SepDecimal)
                            l_bto = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            d_mes = Replace(dtt.Rows(cont_cert)("RETENCION"), ".", SepDecimal)
                            l_ret = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            BtoIPC04 = CType(l_bto, Decimal)
                            RetIPC04 = CType(l_ret, Decimal)
                        Case "05"
                            d_mes = Replace(dtt.Rows(cont_cert)("BRUTO"), ".", SepDecimal)
                            l_bto = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            d_mes = Replace(dtt.Rows(cont_cert)("RETENCION"), ".", SepDecimal)
                            l_ret = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            BtoIPC05 = CType(l_bto, Decimal)
                            RetIPC05 = CType(l_ret, Decimal)
                        Case "06"
                            d_mes = Replace(dtt.Rows(cont_cert)("BRUTO"), ".", SepDecimal)
                            l_bto = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            d_mes = Replace(dtt.Rows(cont_cert)("RETENCION"), ".", SepDecimal)
                            l_ret = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            BtoIPC06 = CType(l_bto, Decimal)
                            RetIPC06 = CType(l_ret, Decimal)
                        Case "07"
                            d_mes = Replace(dtt.Rows(cont_cert)("BRUTO"), ".", SepDecimal)
                            l_bto = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            d_mes = Replace(dtt.Rows(cont_cert)("RETENCION"), ".", SepDecimal)
                            l_ret = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            BtoIPC07 = CType(l_bto, Decimal)
                            RetIPC07 = CType(l_ret, Decimal)
                        Case "08"
                            d_mes = Replace(dtt.Rows(cont_cert)("BRUTO"), ".", SepDecimal)
                            l_bto = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            d_mes = Replace(dtt.Rows(cont_cert)("RETENCION"), ".", SepDecimal)
                            l_ret = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            BtoIPC08 = CType(l_bto, Decimal)
                            RetIPC08 = CType(l_ret, Decimal)
                        Case "09"
                            d_mes = Replace(dtt.Rows(cont_cert)("BRUTO"), ".", SepDecimal)
                            l_bto = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            d_mes = Replace(dtt.Rows(cont_cert)("RETENCION"), ".", SepDecimal)
                            l_ret = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            BtoIPC09 = CType(l_bto, Decimal)
                            RetIPC09 = CType(l_ret, Decimal)
                        Case "10"
                            ' The values parsed directly here are replaced by the rounded whole
                            ' amounts a few lines later, so the slot ends up as in the other
                            ' months.
                            BtoIPC10 = CType(dtt.Rows(cont_cert)("BRUTO").ToString, Decimal)
                            RetIPC10 = CType(dtt.Rows(cont_cert)("RETENCION").ToString, Decimal)
                            d_mes = Replace(dtt.Rows(cont_cert)("BRUTO"), ".", SepDecimal)
                            l_bto = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            d_mes = Replace(dtt.Rows(cont_cert)("RETENCION"), ".", SepDecimal)
                            l_ret = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            BtoIPC10 = CType(l_bto, Decimal)
                            RetIPC10 = CType(l_ret, Decimal)
                        Case "11"
                            BtoIPC11 = CType(dtt.Rows(cont_cert)("BRUTO").ToString, Decimal)
                            RetIPC11 = CType(dtt.Rows(cont_cert)("RETENCION").ToString, Decimal)
                            d_mes = Replace(dtt.Rows(cont_cert)("BRUTO"), ".", SepDecimal)
                            l_bto = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            d_mes = Replace(dtt.Rows(cont_cert)("RETENCION"), ".", SepDecimal)
                            l_ret = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            BtoIPC11 = CType(l_bto, Decimal)
                            RetIPC11 = CType(l_ret, Decimal)
                        Case "12"
                            BtoIPC12 = CType(dtt.Rows(cont_cert)("BRUTO").ToString, Decimal)
                            RetIPC12 = CType(dtt.Rows(cont_cert)("RETENCION").ToString, Decimal)
                            d_mes = Replace(dtt.Rows(cont_cert)("BRUTO"), ".", SepDecimal)
                            l_bto = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            d_mes = Replace(dtt.Rows(cont_cert)("RETENCION"), ".", SepDecimal)
                            l_ret = Convert.ToInt64(Math.Round(CDec(d_mes.ToString), 2))
                            BtoIPC12 = CType(l_bto, Decimal)
                            RetIPC12 = CType(l_ret, Decimal)
                    End Select
                End If
                ' ----------------------------------------------------------------------------
            Else
                ' Closing a certificate: the remaining months up to December get zero lines, so
                ' each certificate with months in order has twelve month lines. If the last data
                ' month was December, this loop adds nothing.
                For l_Cont = Mes_ant To 12
                    r = lista1.Items.Add(Rescata_Mes(l_Cont))
                    r.SubItems.Add(0)
                    r.SubItems.Add(0)
                    r.SubItems.Add(1 + (rescata_factor_mes(dttIPC, l_Cont) / 100))
                    r.SubItems.Add(0)
                    r.SubItems.Add(0)
                    r.SubItems.Add(l_Rut)
                    r.SubItems.Add(l_Nombre)
                    r.SubItems.Add(l_cert)
                Next
                ' The totals line leaves the factor column blank. Its gross and retention totals
                ' are unadjusted, while the two adjusted columns sum the rounded adjusted values.
                r = lista1.Items.Add("Totales")
                r.SubItems.Add(TotBto)
                r.SubItems.Add(TotRet)
                r.SubItems.Add(" ")
                r.SubItems.Add(TotBtoIPC)
                r.SubItems.Add(TotRetIPC)
                r.SubItems.Add(l_Rut)
                r.SubItems.Add(l_Nombre)
                r.SubItems.Add(l_cert)
                ' InsertZHON's return value is added to fil_a_imp, which is reported as the count
                ' stored in the database. The monthly slots and totals sent are unadjusted.
                If GeneraCert Then
                    fil_a_imp = fil_a_imp + OBJSCOREREPORT.InsertZHON(CInt(ano), _
                                                            l_Rut, _
                                                            l_Nombre, _
                                                            BtoIPC01, _
                                                            RetIPC01, _
                                                            BtoIPC02, _
                                                            RetIPC02, _
                                                            BtoIPC03, _
                                                            RetIPC03, _
                                                            BtoIPC04, _
                                                            RetIPC04, _
                                                            BtoIPC05, _
                                                            RetIPC05, _
                                                            BtoIPC06, _
                                                            RetIPC06, _
                                                            BtoIPC07, _
                                                            RetIPC07, _
                                                            BtoIPC08, _
                                                            RetIPC08, _
                                                            BtoIPC09, _
                                                            RetIPC09, _
                                                            BtoIPC10, _
                                                            RetIPC10, _
                                                            BtoIPC11, _
                                                            RetIPC11, _
                                                            BtoIPC12, _
                                                            RetIPC12, _
                                                            TotBto, _
                                                            TotRet, _
                                                            l_cert)
                End If
                cont_cert_ins = cont_cert_ins + 1
                ' The RUT that opened this branch becomes the current person; for the sentinel it
                ' no longer matters because the loop ends.
                l_Rut = rut_ant
                ' Moves to the next number. Without GeneraCert, this value is replaced by the next
                ' row's Certif anyway.
                l_cert = l_cert + 1
                ' All slots and totals are reset so the next person starts from zero.
                BtoIPC01 = 0
                RetIPC01 = 0
                BtoIPC02 = 0
                RetIPC02 = 0
                BtoIPC03 = 0
                RetIPC03 = 0
                BtoIPC04 = 0
                RetIPC04 = 0
                BtoIPC05 = 0
                RetIPC05 = 0
                BtoIPC06 = 0
                RetIPC06 = 0
                BtoIPC07 = 0
                RetIPC07 = 0
                BtoIPC08 = 0
                RetIPC08 = 0
                BtoIPC09 = 0
                RetIPC09 = 0
                BtoIPC10 = 0
                RetIPC10 = 0
                BtoIPC11 = 0
                RetIPC11 = 0
                BtoIPC12 = 0
                RetIPC12 = 0
                TotBto = 0
                TotRet = 0
                TotBtoIPC = 0
                TotRetIPC = 0
                ' Steps back so the For increment lands on the same row again, which is then
                ' handled as the first row of the new person. For example, with person A in rows 0
                ' to 2 and B in row 3, A closes at index 3, the index drops to 2, and the next
                ' pass reads row 3 as B.
                cont_cert = cont_cert - 1
                Mes_ant = 1
                ' Sentinel reached, so every person has been closed. This step never reads dtt,
                ' which has no row at index Rows.Count.
                If rut_ant = "9999999999-9" Then Exit For
            End If
        Next
        ' l_cert now holds the number after the last one assigned and is passed as the third
        ' argument. The other arguments are the configuration row's own values, written back.
        If GeneraCert = True Then
            resp = OBJSCOREREPORT.UpdateConfig("1", _
                                dts_Config.Rows(0)("U_WHType"), _
                                l_cert, _
                                dts_Config.Rows(0)("U_Ind_Nulo"), _
                                dts_Config.Rows(0)("U_Ind_Ndeb"), _
                                dts_Config.Rows(0)("U_ShowDec"), _
                                dts_Config.Rows(0)("U_ShowInd"), _
                                dts_Config.Rows(0)("U_Ind_NDE"), _
                                dts_Config.Rows(0)("U_Ind_NCE"), _
                                dts_Config.Rows(0)("U_LibExx"))
            ' A result of 0 is treated as failure and only reported; the run still goes on to the
            ' print question.
            If resp = 0 Then
                MessageBox.Show("No se Pudo Actualizar Configuración", "EN ZCLA...", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            ' The two counts come from different sources: fil_a_imp adds InsertZHON's results,
            ' while cont_cert_ins counts closed certificates, so they can differ.
            y_result = MessageBox.Show("Se han Generado (" & CStr(fil_a_imp) & ") Certificados en la Base De Datos" & vbCrLf & _
                        " y  (" & CStr(cont_cert_ins) & ") Certificados para Impresión." & vbCrLf & vbCrLf & _
                        "¿ Desea Imprimirlos ?", "Generación Certificados", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        Else
            ' When no numbers were generated, there is no question and the list is printed
            ' directly.
            y_result = Windows.Forms.DialogResult.Yes
        End If
        ' All certificates go to one print call, with "CER" as the name argument and 1 in the
        ' position after Giro.
        Dim nombre_pdf As String = "CER"
        If y_result = Windows.Forms.DialogResult.Yes Then
            lista1.Print_Certificado(tipoSoc, ano, nombre_pdf, icono, Pantalla, Empresa, RutEmpresa, Direccion, Comuna, Ciudad, Giro, 1, Fecha, Representante, RutRep, nro_dec)
        End If
    End Sub
#End Region
End Class
