' Builds SQL text against the HANA schema named in Generales.BaseHANA and runs it to check a
' year's inventory and tax data. Three functions return DataTables: item codes and warehouse codes
' whose stock account fields are blank, and the distinct base currencies of the year's movements.
' Each of those catches a failure, shows a message box and returns an empty table. Two functions
' sum tax columns of LIBRO_COMPRAS, chosen through GetTaxCode_nuevo, over a date range split by a
' cutoff date, using the class-level oRss recordset and releasing it before returning.
Imports SAPbobsCOM
Partial Public Class OBJSCORE_HANA

    Public Function GetNivelItems_ampliada(ByVal ano As Integer) As DataTable
        Dim sQuery As String = "" & _
                        " SELECT a.""ItemCode""" & _
                        " FROM """ + Generales.BaseHANA + """.""@ZCIN1"" c, """ + Generales.BaseHANA + """.""OITM"" a, """ + Generales.BaseHANA + """.""OITW"" b " & _
                        " WHERE ( c.""U_Qty"" > 0 AND c.""U_Year"" = " & ano & " AND c.""U_ItemCode"" = a.""ItemCode""  AND a.""InvntItem"" = 'Y' AND a.""ItemCode"" = b.""ItemCode"" AND a.""GLMethod"" = 'L') " & _
                        " AND (IFNULL(b.""BalInvntAc"", '') = '' OR IFNULL(b.""StokRvlAct"", '') = '' " & _
                        " OR IFNULL(b.""StkOffsAct"", '') = '') " & _
                        " GROUP BY a.""ItemCode"" "
        ' Stays an empty table if the query throws, so callers see zero rows rather than an
        ' exception.
        Dim oDatTableTempCostos As New DataTable
        Try
            oDatTableTempCostos = DoQueryResultDT(sQuery)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetNivelItems")
        End Try

        Return oDatTableTempCostos
    End Function
    ''' <summary>
    ''' Same check as the item-level query, but for items with GL method 'W'. The blank-account test
    ''' is applied to the OWHS row, and only warehouses holding stock of such an item (OnHand above
    ''' zero) are listed, once each.
    ''' </summary>
    Public Function GetNivelBodega(ByVal ano As Integer) As DataTable
        Dim sQuery As String = "" & _
                        " SELECT d.""WhsCode""" & _
                        " FROM """ + Generales.BaseHANA + """.""@ZCIN1"" c, """ + Generales.BaseHANA + """.""OITM"" a, """ + Generales.BaseHANA + """.""OITW"" b , """ + Generales.BaseHANA + """.""OWHS"" d " & _
                        " WHERE ( c.""U_Qty"" > 0 AND c.""U_Year"" = " & ano & " AND c.""U_ItemCode"" = a.""ItemCode""  AND a.""InvntItem"" = 'Y' AND a.""GLMethod"" = 'W' AND a.""ItemCode"" = b.""ItemCode"" " & _
                        " AND b.""WhsCode"" = d.""WhsCode"" AND b.""OnHand"" > 0 ) AND (IFNULL(d.""BalInvntAc"", '') = '' OR " & _
                        " IFNULL(d.""StokRvlAct"", '') = '' OR IFNULL(d.""StkOffsAct"", '') = '')  " & _
                        " GROUP BY d.""WhsCode""  "
        Dim oDatTableTempCostos As New DataTable
        Try
            oDatTableTempCostos = DoQueryResultDT(sQuery)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetNivelBodega")
        End Try

        Return oDatTableTempCostos
    End Function

    ''' <summary>
    ''' Lists each distinct BaseCurr of OINM_EXX rows whose DocDate falls in the given year, limited
    ''' to transaction types 18, 20 and 69 and to rows whose CardCode matches a business partner in
    ''' OCRD.
    ''' </summary>
    Public Function GetVerificaMoneda_SYS(ByVal ano As Integer) As DataTable
        Dim sQuery As String = "" & _
                                    " SELECT a.""BaseCurr""" & _
                              " FROM """ + Generales.BaseHANA + """.""OINM_EXX"" a INNER JOIN """ + Generales.BaseHANA + """.""OCRD"" b " & _
                              " ON a.""CardCode"" = b.""CardCode"" WHERE YEAR(""DocDate"") = " & ano & " AND ""TransType"" in (18,20,69) GROUP BY ""BaseCurr"" "

        Dim oDatTableTempCostos As New DataTable
        Try
            oDatTableTempCostos = DoQueryResultDT(sQuery)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetVerificaMoneda_SYS")
        End Try
        Return oDatTableTempCostos
    End Function

    ''' <summary>
    ''' Sums the tax columns named by the tax codes of ICF over LIBRO_COMPRAS rows with FECHACON
    ''' between desde and hasta and FECHA before the cutoff. desde, hasta and FECHA are inserted
    ''' into the SQL unchanged, so each must already be a valid SQL date literal.
    ''' </summary>
    Public Function GetIVAComprasAñoAnterior_AGRUPADO(ByVal ICF As String, ByVal desde As String, ByVal hasta As String, ByVal FECHA As String) As Decimal
        Dim IVAC As String

        Dim TempVALIDA, iva1, iva2, iva3, iva4, iva5, iva6 As String
        Dim dtTaxCode As New DataTable
        Dim sQuery As String, ind As String = GetINdicadorNulo(), i As Integer
        ' The filter actually passed to GetTaxCode_nuevo is the second assignment, which uses the
        ' alias a.
        Dim cad As String = " AND ""U_Lc_fg"" = 'Y'"
        cad = " AND a.""U_Lc_fg"" = 'Y'  "

        If ICF <> "" Then
            dtTaxCode = GetTaxCode_nuevo(ICF, cad)
            ' With no tax codes, IVAC stays empty and SUM(0) is selected instead.
            If dtTaxCode.Rows.Count <> 0 Then
                ' Each row supplies U_Lname, or Code when U_Lname is blank, as a column expression
                ' to be wrapped in SUM.
                For i = 0 To dtTaxCode.Rows.Count - 1
                    If Trim(dtTaxCode.Rows(i)("U_Lname").ToString) <> "" Then
                        TempVALIDA = Trim(dtTaxCode.Rows(i)("U_Lname").ToString)
                    Else
                        TempVALIDA = Trim(dtTaxCode.Rows(i)("Code").ToString)
                    End If
                    Select Case i
                        Case 0
                            iva1 = TempVALIDA
                        Case 1
                            iva2 = TempVALIDA
                        Case 2
                            iva3 = TempVALIDA
                        Case 3
                            iva4 = TempVALIDA
                        Case 4
                            iva5 = TempVALIDA
                        Case 5
                            iva6 = TempVALIDA
                        ' From the seventh code on, names are chained onto iva6. For example, with
                        ' codes A to G, iva6 becomes "F) + SUM(G".
                        Case Else
                            iva6 = iva6 & ") + SUM(" & TempVALIDA
                    End Select

                Next
                dtTaxCode.Clear()
                ' The pieces open with "(SUM(" and join with ") + SUM(", and the closing "))" ends
                ' both the last SUM and the outer bracket. For example, codes A and B give (SUM(A)
                ' + SUM(B)) AS IVA.
                If iva1 <> "" Then
                    IVAC = IVAC & "  (SUM(" & iva1
                End If
                If iva2 <> "" Then
                    IVAC = IVAC & ") + SUM(" & iva2
                End If
                If iva3 <> "" Then
                    IVAC = IVAC & ") + SUM(" & iva3
                End If
                If iva4 <> "" Then
                    IVAC = IVAC & ") + SUM(" & iva4
                End If
                If iva5 <> "" Then
                    IVAC = IVAC & ") + SUM(" & iva5
                End If
                If iva6 <> "" Then
                    IVAC = IVAC & ") + SUM(" & iva6
                End If
                IVAC = IVAC & ")) AS IVA"
            Else
                TempVALIDA = ""
            End If
        End If

        If IVAC = "" Then IVAC = " SUM(0) AS IVA"
        ' Rows whose CLASIF equals the indicator from GetINdicadorNulo are excluded. The explicit
        ' IS NULL test keeps rows with no CLASIF, which the <> comparison alone would drop. Single
        ' quotes in the indicator are doubled for the literal.
        sQuery = ("SELECT " & IVAC & " FROM """ & Generales.BaseHANA + """.""LIBRO_COMPRAS"" WHERE ""FECHACON"" BETWEEN " & desde & " AND " & hasta & " AND ""FECHA"" < " & FECHA & " AND (""CLASIF"" <> '" & Replace(ind, "'", "''") & "' OR ""CLASIF"" IS NULL) ")

        oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        Dim iva As Decimal
        ' The sum passes through Val into a Long, so the returned Decimal carries no fractional
        ' part. It stays 0 if the query fails.
        Dim TempValor As Long
        Try
            oRss.DoQuery(sQuery)
            iva = oRss.Fields.Item("IVA").Value
            TempValor = Val(iva)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetIVAComprasAñoAnterior_AGRUPADO")
        End Try
        ' Runs after the Try block, so the recordset is released whether or not the query
        ' succeeded.
        Consultas.LiberarObjetos(oRss)
        Return TempValor
    End Function

    ''' <summary>
    ''' Builds the same SUM expression as the function above, but with the date roles swapped. It
    ''' selects rows whose FECHA lies between desde and hasta and whose FECHACON is after the
    ''' cutoff. These are the ones posted later than the period they belong to.
    ''' </summary>
    Public Function GetIVAComprasAñoPosterior_AGRUPADO(ByVal ICF As String, ByVal desde As String, ByVal hasta As String, ByVal FECHA As String) As Decimal
        Dim IVAC As String

        Dim TempVALIDA, iva1, iva2, iva3, iva4, iva5, iva6 As String
        Dim dtTaxCode As New DataTable
        Dim sQuery As String, ind As String = GetINdicadorNulo(), i As Integer
        Dim cad As String = " AND ""U_Lc_fg"" = 'Y'"
        cad = " AND a.""U_Lc_fg"" = 'Y'  "

        If ICF <> "" Then
            dtTaxCode = GetTaxCode_nuevo(ICF, cad)
            If dtTaxCode.Rows.Count <> 0 Then
                For i = 0 To dtTaxCode.Rows.Count - 1
                    If Trim(dtTaxCode.Rows(i)("U_Lname").ToString) <> "" Then
                        TempVALIDA = Trim(dtTaxCode.Rows(i)("U_Lname").ToString)
                    Else
                        TempVALIDA = Trim(dtTaxCode.Rows(i)("Code").ToString)
                    End If
                    Select Case i
                        Case 0
                            iva1 = TempVALIDA
                        Case 1
                            iva2 = TempVALIDA
                        Case 2
                            iva3 = TempVALIDA
                        Case 3
                            iva4 = TempVALIDA
                        Case 4
                            iva5 = TempVALIDA
                        Case 5
                            iva6 = TempVALIDA
                        Case Else
                            iva6 = iva6 & ") + SUM(" & TempVALIDA
                    End Select

                Next
                dtTaxCode.Clear()
                If iva1 <> "" Then
                    IVAC = IVAC & "  (SUM(" & iva1
                End If
                If iva2 <> "" Then
                    IVAC = IVAC & ") + SUM(" & iva2
                End If
                If iva3 <> "" Then
                    IVAC = IVAC & ") + SUM(" & iva3
                End If
                If iva4 <> "" Then
                    IVAC = IVAC & ") + SUM(" & iva4
                End If
                If iva5 <> "" Then
                    IVAC = IVAC & ") + SUM(" & iva5
                End If
                If iva6 <> "" Then
                    IVAC = IVAC & ") + SUM(" & iva6
                End If
                IVAC = IVAC & "))AS IVA"
            Else
                TempVALIDA = ""
            End If
        End If

        If IVAC = "" Then IVAC = " SUM(0) AS IVA"
        ' The CLASIF filter and quote doubling match the function above. Only the date columns and
        ' the comparison direction differ.
        sQuery = ("SELECT " & IVAC & " FROM """ & Generales.BaseHANA + """.""LIBRO_COMPRAS""" & " WHERE ""FECHA"" BETWEEN " & desde & " AND " & hasta & " AND ""FECHACON"" > " & FECHA & " AND (""CLASIF"" <> '" & Replace(ind, "'", "''") & "' OR ""CLASIF"" IS NULL)")

        oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        Dim iva As Decimal
        Dim TempValor As Long
        Try
            oRss.DoQuery(sQuery)
            iva = oRss.Fields.Item("IVA").Value
            ' Returns 0 if the query or the conversion throws, after the message box is shown.
            TempValor = Val(iva)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " GetIVAComprasAñoAnterior_AGRUPADO")
        End Try
        Consultas.LiberarObjetos(oRss)
        Return TempValor
    End Function


End Class
