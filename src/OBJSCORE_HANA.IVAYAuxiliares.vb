Imports System.Data.Odbc
Imports System.Data.SqlClient

Partial Public Class OBJSCORE_HANA

#Region "SY"

    Public Function GetVentas3328_SY(ByVal IDF As String, ByVal IDFret As String, ByVal ICF As String, ByVal ICFret As String, ByVal tipofecha As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String,
                                     ByVal FECHA As String) As DataTable
        Dim Tabla As New DataTable
        ' Rows whose CLASIF equals this indicator are left out of the regular and regular-summary
        ' branches. IFNULL makes a null CLASIF compare as an empty string, so those rows stay in
        ' unless the indicator is also empty.
        Dim indicadornulo As String = GetINdicadorNulo()

        Dim total As DataTable
        ' Each row of total supplies, in its first item, one column name to be summed in the
        ' summary branches. UNION needs every branch to give the same number of columns in the
        ' same order. So the fixed literals plus one SUM per row here must line up with a.*,
        ' CODSII and dias of the detail branches.
        total = GetColumnasTotVista3328_SY()
        Dim SQl As String

        Dim oComando As New System.Data.Odbc.OdbcCommand

        ' The CLASIF-to-CODSII mapping uses a LEFT JOIN limited to U_TIPO 'V', so sales rows with
        ' no mapping still appear, with an empty CODSII. DAYS_BETWEEN gives the day gap from
        ' document date to accounting date, e.g. FECHA 2024-03-01 and FECHACON 2024-03-05 give 4.
        SQl = " SELECT a.*, IFNULL(b.""U_CODSII"", '') ""CODSII"" , DAYS_BETWEEN( a.""FECHA"" , a.""FECHACON"" ) dias " _
        & " FROM """ & BaseHANA & """.""LIBRO_VENTAS_SY"" a" &
        " LEFT JOIN """ & BaseHANA & """.""@ZOIDCSII"" b ON a.""CLASIF"" = b.""U_INDICADOR"" AND b.""U_TIPO"" = 'V' " &
        " WHERE ( ""FOLIO"" IS NOT NULL ) AND "

        ' tipofecha "E" bounds the range on the document date FECHA. Any other value bounds it on
        ' the accounting date FECHACON.
        If tipofecha = "E" Then
            SQl &= " a.""FECHA"" BETWEEN " & desde & " AND " & hasta
        Else
            SQl &= " a.""FECHACON"" BETWEEN " & desde & " AND " & hasta
        End If

        ' Types '6' and '7' are kept out of the detail branches because they reappear as summary
        ' rows further down. The @ZNUL1 branch that follows always filters on FECHA, whatever
        ' tipofecha is.
        SQl &= " AND (a.""TIPO"" <> '6' AND a.""TIPO"" <> '7')" &
            " AND A.""DOCUM"" > 0" &
            " AND IFNULL(a.""CLASIF"", '') <> '" & indicadornulo & "' "

        'incluye los anulados SIN NUMERO DE FACTURA
        SQl &= " UNION " _
        & " SELECT a.*, IFNULL(b.""U_CODSII"", '') ""CODSII"" , DAYS_BETWEEN( a.""FECHA"" , a.""FECHACON"" ) dias  " _
        & " FROM """ & BaseHANA & """.""LIBRO_VENTAS_SY"" a" &
        " LEFT JOIN """ & BaseHANA & """.""@ZOIDCSII"" b ON a.""CLASIF"" = b.""U_INDICADOR"" AND b.""U_TIPO"" = 'V'  " &
        " JOIN """ & BaseHANA & """.""@ZNUL1"" AS Z ON a.""NUMERO"" = Z.""U_NUMERO"" AND a.""TIPO"" = Z.""U_TIPO"" AND IFNULL(Z.""U_NUMERO"", 0) > 0 " &
        " WHERE a.""FECHA"" BETWEEN " & desde & " AND " & hasta _
        & " AND (a.""TIPO"" <> '6' AND a.""TIPO"" <> '7') "

        'Agrega linea de resumen de Boletas
        SQl &= " UNION " _
            & " SELECT ""TIPO"",0,0," & hasta & ",'', " _
            & " CASE ""TIPO"" " _
            & " WHEN '6' THEN '** RESUMEN BOLETAS IVA_AFECTO **' " _
            & " WHEN '7' THEN '** RESUMEN BOLETAS IVA_EXENTO **' " _
            & " ELSE '' END, "

        ' The summary row starts with TIPO, two zeros, hasta as its date, an empty text and a
        ' label chosen by type. Then comes one SUM(ABS(column)) per row of total. With ABS,
        ' negative amounts add as positive, e.g. -100 and 50 sum to 150.
        For i As Integer = 0 To total.Rows.Count - 1 Step 1
            SQl &= " SUM(ABS(""" & total.Rows(i).Item(0) & """)), "
        Next

        ' Trailing columns mirror CLASIF, the date, CODSII and dias of the detail rows. dias is
        ' fixed at 0 because a summary has no single document date pair.
        SQl &= " '',""CLASIF""," & hasta & ",""CODSII"",0 " _
            & " FROM " _
            & " ( " _
            & " SELECT a.*, IFNULL(b.""U_CODSII"", '') ""CODSII"" , DAYS_BETWEEN( a.""FECHA"" , a.""FECHACON"" ) dias " _
        & " FROM """ & BaseHANA & """.""LIBRO_VENTAS_SY"" a LEFT JOIN """ & BaseHANA & """.""@ZOIDCSII"" b ON a.""CLASIF"" = b.""U_INDICADOR"" AND b.""U_TIPO"" = 'V' " &
        " WHERE ( ""FOLIO"" IS NOT NULL ) AND "

        ' Repeats the same date choice as the first branch, so the summary covers exactly the
        ' foliated boletas that the detail branch would have listed.
        If tipofecha = "E" Then
            SQl &= " a.""FECHA"" BETWEEN " & desde & " AND " & hasta
        Else
            SQl &= " a.""FECHACON"" BETWEEN " & desde & " AND " & hasta
        End If

        ' Only types '6' and '7' feed this summary, with the same DOCUM and null-indicator filters
        ' as the detail branch.
        SQl &= " AND (a.""TIPO"" IN ('6','7'))" &
               " AND A.""DOCUM"" > 0" &
               " AND IFNULL(a.""CLASIF"", '') <> '" & indicadornulo & "' "

        ' Grouping by TIPO, CLASIF and CODSII gives one summary line per type and classification
        ' combination, not one per type.
        SQl &= " ) X " _
             & " GROUP BY ""TIPO"",""CLASIF"",""CODSII"" "

        SQl &= " UNION " _
            & " SELECT ""TIPO"",0,0," & hasta & ",'', " _
            & " CASE ""TIPO"" " _
            & " WHEN '6' THEN '** RESUMEN BOLETAS NULAS IVA_AFECTO **' " _
            & " WHEN '7' THEN '** RESUMEN BOLETAS NULAS IVA_EXENTO **' " _
            & " ELSE '' END, "

        ' Second summary block, for boletas listed in @ZNUL1. It is built with the same column
        ' layout as the first, so UNION accepts it.
        For i As Integer = 0 To total.Rows.Count - 1 Step 1
            SQl &= " SUM(ABS(""" & total.Rows(i).Item(0) & """)), "
        Next

        ' This inner query joins @ZNUL1 and filters only on FECHA, matching the second detail
        ' branch rather than the tipofecha choice.
        SQl &= " '',""CLASIF""," & hasta & ",""CODSII"",0 " _
            & " FROM " _
            & " ( " _
            & " SELECT a.*, IFNULL(b.""U_CODSII"", '') ""CODSII"" , DAYS_BETWEEN( a.""FECHA"" , a.""FECHACON"" ) dias  " _
        & " FROM """ & BaseHANA & """.""LIBRO_VENTAS_SY"" a LEFT JOIN """ & BaseHANA & """.""@ZOIDCSII"" b ON a.""CLASIF"" = b.""U_INDICADOR"" AND b.""U_TIPO"" = 'V'  " &
        " JOIN """ & BaseHANA & """.""@ZNUL1"" AS Z ON a.""NUMERO"" = Z.""U_NUMERO"" AND a.""TIPO"" = Z.""U_TIPO"" AND IFNULL(z.""U_NUMERO"", 0) > 0 " _
        & " WHERE a.""FECHA"" BETWEEN " & desde & " AND " & hasta _
        & " AND (a.""TIPO"" in ('6','7')) "
        ' All branches are joined with UNION, not UNION ALL, so rows that come out identical from
        ' two branches are returned only once.
        SQl &= " ) X " _
            & " GROUP BY ""TIPO"",""CLASIF"",""CODSII"" "

        ' On failure the error is shown in a message box, and the empty DataTable created at the
        ' start is returned.
        Try
            Tabla = DoQueryResultDT(SQl)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetVentas3328_SY")
        End Try
        Return Tabla
    End Function

    ''' <summary>
    ''' Sums one tax column of LIBRO_COMPRAS for purchases booked (FECHACON) inside the range but
    ''' dated (FECHA) before the FECHA argument. For example, an invoice dated in December and
    ''' booked in January counts toward a January range when FECHA is the range start.
    ''' </summary>
    Public Function GetIVAComprasAñoAnterior(ByVal ICF As String, ByVal desde As String, ByVal hasta As String, ByVal FECHA As String) As Decimal
        Dim CValue As String
        Dim oRecordset1 As New DataTable
        Dim sql As String
        Dim IVA As Decimal
        Dim aux As Long
        Dim indicadornulo As String = GetINdicadorNulo()

        ' The column to sum is GetTaxCode's U_lname when that lookup returns a non-blank value,
        ' otherwise ICF itself in upper case. Either way it is placed into the SQL as a bare
        ' column expression.
        If ICF <> "" Then
            oRecordset1 = GetTaxCode(ICF)

            If (oRecordset1.Rows.Count <> 0) AndAlso (Trim(oRecordset1.Rows(0).Item("U_lname").ToString()) <> "") Then
                CValue = Trim(oRecordset1.Rows(0).Item("U_lname").ToString())
            Else
                CValue = ICF.ToUpper
            End If
            oRecordset1.Clear()
        Else
            ' With ICF empty, the SELECT becomes SUM() with no argument. The query then fails
            ' inside the Try, and the function returns 0.
            CValue = ""
        End If

        sql = "SELECT SUM(" & CValue & ") AS ""IVA""" _
            & " FROM """ & BaseHANA & """.""LIBRO_COMPRAS""" _
            & " WHERE ""FECHACON"" BETWEEN " & desde & " AND " & hasta _
            & " AND ""FECHA"" < " & FECHA &
            " AND (""CLASIF"" <> '" & indicadornulo & "' OR ""CLASIF"" IS NULL) "
        ' Unlike the DataTable helpers, this reads through a DI API recordset taken from diCnn
        ' into the shared oRss field. That field is released after each call, so every call must
        ' request a fresh one first.
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(sql)
            ' The Decimal passes through Val into the Long aux, so the returned IVA is rounded to
            ' a whole number. If the query throws, aux stays 0.
            IVA = oRss.Fields.Item("IVA").Value
            aux = Val(IVA)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetIVAComprasAñoAnterior")
        End Try
        LiberarObjetos(oRss)
        Return aux
    End Function

    ''' <summary>
    ''' Mirror of the previous function. It sums the tax column for purchases dated (FECHA) inside
    ''' the range but booked (FECHACON) after the FECHA argument, i.e. documents of this period
    ''' accounted in a later one.
    ''' </summary>
    Public Function GetIVAComprasAñoPosterior(ByVal ICF As String, ByVal desde As String, ByVal hasta As String, ByVal FECHA As String) As Decimal
        Dim CValue As String
        Dim oRecordset1 As New DataTable
        Dim sql As String
        Dim IVA As Decimal
        Dim aux As Long
        Dim indicadornulo As String = GetINdicadorNulo()

        If ICF <> "" Then
            oRecordset1 = GetTaxCode(ICF)

            If (oRecordset1.Rows.Count <> 0) AndAlso (Trim(oRecordset1.Rows(0).Item("U_lname").ToString()) <> "") Then
                CValue = Trim(oRecordset1.Rows(0).Item("U_lname").ToString())
            Else
                CValue = ICF.ToUpper
            End If
            oRecordset1.Clear()
        Else
            CValue = ""
        End If

        ' Same column resolution and null-indicator rule as the previous function. Only the date
        ' roles are swapped.
        sql = "SELECT SUM(" & CValue & ") AS ""IVA""" _
            & " FROM """ & BaseHANA & """.""LIBRO_COMPRAS""" _
            & " WHERE ""FECHA"" BETWEEN " & desde & " AND " & hasta _
            & " AND ""FECHACON"" > " & FECHA &
            " AND (""CLASIF"" <> '" & indicadornulo & "' OR ""CLASIF"" IS NULL)"
        oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(sql)
            IVA = oRss.Fields.Item("IVA").Value
            aux = Val(IVA)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " update_status_i")
        End Try
        LiberarObjetos(oRss)
        Return aux
    End Function

    ''' <summary>
    ''' Returns one opening-balance row per account, summing Debit, Credit and DocTotal of
    ''' GLANATRX_V1 entries dated strictly before al. The remaining columns are literals: RefDate is
    ''' al, and TaxDate and Duedate are 1900-01-01.
    ''' </summary>
    Function GetSaldosGLANATRX(ByVal criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal al As String, ByVal condicion As String) As DataTable
        Dim SQlDocs As String
        Dim desde As String = "'1900-01-01'"
        'Aplica a Saldo Inicial
        Select Case criterio
            Case "D" 'TAXDATE
                SQlDocs = "SELECT 0 AS ""IntrnMatch"", NULL AS ""MthDate"", 0 AS ""TransType""" _
                  & ",0 AS ""FolioNum"",' ' AS ""FolioPref"", " & al & " AS ""RefDate"", " & desde & " AS ""TaxDate"", " & desde & " AS ""Duedate"", 0 AS ""TransID"", ""Account"" AS ""Account"", ""FormatCode"" AS ""FormatCode""," _
                  & " ""AcctName"" AS ""AcctName"", " _
                  & "'Saldo Inicial' AS ""Memo""," _
                  & "0 AS MontoDoc, " _
                  & "SUM(""Debit"") AS ""Debit"", SUM(""Credit"") AS ""Credit"", SUM(""DocTotal"") AS ""DocTotal"", 0 AS ""SysTotal"", 0 AS ""FcTotal"", ' ' AS FCcurrency, 0 AS ""BaseRef"", 0 AS ""CreatedBy"", ' ' AS ""CardCode""," _
                  & " ' ' AS ""LicTradNum"", ' ' AS ""CardName"" FROM """ & BaseHANA & """.""GLANATRX_V1"" WHERE ""TaxDate"" < " & al
            Case "C" 'REFDATE
                SQlDocs = "SELECT 0 AS ""IntrnMatch"", NULL AS ""MthDate"", 0 AS ""TransType""" _
                   & ",0 AS ""FolioNum"",' ' AS ""FolioPref"", " & al & " AS ""RefDate"", " & desde & " AS ""TaxDate"", " & desde & " AS ""Duedate"", 0 AS ""TransID"", ""Account"" AS ""Account"", ""FormatCode"" AS ""FormatCode""," _
                   & " ""AcctName"" AS ""AcctName"", " _
                   & "'Saldo Inicial' AS ""Memo""," _
                  & "0 AS MontoDoc, " _
                  & "SUM(""Debit"") AS ""Debit"", SUM(""Credit"") AS ""Credit"", SUM(""DocTotal"") AS ""DocTotal"", 0 AS ""SysTotal"", 0 AS ""FcTotal"", ' ' AS FCcurrency, 0 AS ""BaseRef"", 0 AS ""CreatedBy"", ' ' AS ""CardCode""," _
                  & " ' ' AS ""LicTradNum"", ' ' AS ""CardName"" FROM """ & BaseHANA & """.""GLANATRX_V1"" WHERE ""RefDate"" < " & al
        End Select

        ' Account and free-condition filters apply only when Informe is "GL". Cuenta is quoted
        ' with its apostrophes doubled. condicion is appended raw after AND, so it must be a
        ' complete SQL predicate.
        Select Case Informe
            Case "GL"
                If Cuenta <> "" Then
                    SQlDocs &= " AND ""FormatCode"" = '" & Replace(Cuenta, "'", "''") & "'"
                End If

                If condicion <> "" Then
                    SQlDocs = SQlDocs & " AND " & condicion
                End If

        End Select

        ' Grouping by Account, FormatCode and AcctName collapses all prior movements of an account
        ' into its single balance row.
        SQlDocs &= "GROUP BY ""Account"", ""FormatCode"", ""AcctName"""


        Dim dtLib As New DataTable
        Try
            dtLib = DoQueryResultDT(SQlDocs)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetSaldosGLANATRX")
        End Try
        Return dtLib
    End Function


    ''' <summary>
    ''' Returns the detail rows of GLANATRX_V1 in the range, using the same "D"/"C" date choice and
    ''' "GL" filters as the balance query. BETWEEN includes both ends while the balance uses strict
    ''' &lt; al. So with al equal to desde, a movement on that day is counted only once, in the
    ''' detail.
    ''' </summary>
    Function GetGLANATRX(ByVal criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String) As DataTable
        Dim SQlDocs As String
        Select Case criterio
            Case "D"
                SQlDocs = "SELECT * FROM """ & BaseHANA & """.""GLANATRX_V1"" WHERE ""TaxDate"" BETWEEN " & desde & " AND " & hasta
            Case "C"
                SQlDocs = "SELECT * FROM """ & BaseHANA & """.""GLANATRX_V1"" WHERE ""RefDate"" BETWEEN " & desde & " AND " & hasta
        End Select

        Select Case Informe
            Case "GL"

                If Cuenta <> "" Then
                    SQlDocs &= " AND ""FormatCode"" = '" & Replace(Cuenta, "'", "''") & "'"
                End If

                If condicion <> "" Then
                    SQlDocs = SQlDocs & " AND " & condicion
                End If

        End Select
        Dim dtLib As New DataTable
        Try
            dtLib = DoQueryResultDT(SQlDocs)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetGLANATRX")
        End Try
        Return dtLib
    End Function

    ''' <summary>
    ''' Builds the opening balance of APOPNFIL_V1 before al, with zero-total groups dropped by
    ''' HAVING. For example, an invoice of 1000 and a payment of -1000 before al leave no row. "AR"
    ''' keeps one row per card code and account. "ARR1" and "ARR2" blank the card columns and group
    ''' by account and Lictradnum, so card codes sharing a tax id merge into one balance.
    ''' </summary>
    Public Function GetSaldoAPOPNFIL(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String, ByVal al As String, ByVal condicion As String) As DataTable
        Dim SQl As String


        Dim desde As String = "'1900-01-01'"
        'Aplica a Saldo Inicial
        Select Case Informe
            Case "AR"
                SQl = "SELECT 'AP' AS Modulo, 'aSaldo' AS ""TIPO"", 0 AS ""IntrnMatch"", 0 AS ""TransType"", 0 AS ""TransId"", 0 AS ""DocNum"", 0 AS ""CreatedBy"", '  ' AS ""FolioPref"", 0 AS ""FolioNum"", " _
                & desde & " AS ""TaxDate"", " _
                & desde & " AS ""DocDueDate"", " _
                & "0 AS dias_Pago, 0 AS dias_doc, '' AS Edad, " _
                & """Cardcode"", " _
                & """CardName"" AS ""CardName"", " _
                & "0 AS ""GroupCode"", '' AS GroupName, 'Saldo Inicial' AS ""Memo"", 0 AS MontoDoc," _
                & " SUM(""DocTotal"") AS ""DocTotal"", 0 AS ""SysTotal""," _
                & " 0 AS ""FcTotal"", 0 AS FCTotal_ME," _
                & " '' AS ""DocCur"", '' AS ""MainCurncy"", '' AS ""SysCurrncy""," _
                & " 0 AS ""DocRate""," _
                & " ""FormatCode"", ""AcctName"" AS ""AcctName"", " & al & " AS ""RefDate"" , ' ' AS ""LicTradNum""" _
                & " FROM """ & BaseHANA & """.""APOPNFIL_V1""" _
                & " WHERE "

                ' In "AR", only "D" and "C" add a date bound.
                Select Case Criterio
                    Case "D" 'TAXDATE
                        SQl &= " ""TaxDate"" < " & al
                    Case "C" 'REFDATE
                        SQl &= " ""RefDate"" < " & al
                End Select

                ' Cuenta narrows to one account, and rut here matches Cardcode. Both have
                ' apostrophes doubled.
                If Cuenta <> "" Then
                    SQl &= " AND ""FormatCode"" = '" & Replace(Cuenta, "'", "''") & "'"
                End If

                If rut <> "" Then
                    SQl &= " AND ""Cardcode"" = '" & Replace(rut, "'", "''") & "'"
                End If

                If condicion <> "" Then
                    SQl &= " AND " & condicion
                End If

                SQl &= "GROUP BY ""FormatCode"", ""Cardcode"", ""CardName"", ""AcctName"", ""Lictradnum"" HAVING SUM(""DocTotal"") <> 0"

            Case "ARR1"
                SQl = "SELECT 'AP' AS Modulo, 'aSaldo' AS ""TIPO"", 0 AS ""IntrnMatch"", 0 AS ""TransType"", 0 AS ""TransId"", 0 AS ""DocNum"", 0 AS ""CreatedBy"", '  ' AS ""FolioPref"", 0 AS ""FolioNum"", " _
                  & desde & " AS ""TaxDate"", " _
                  & desde & " AS ""DocDueDate"", " _
                  & "0 AS dias_Pago, 0 AS dias_doc, '' AS Edad, " _
                  & "' ' AS ""Cardcode"", " _
                  & "' ' AS ""CardName"", " _
                  & "0 AS ""GroupCode"", '' AS GroupName, 'Saldo Inicial' AS ""Memo"", 0 AS MontoDoc," _
                  & " SUM(""DocTotal"") AS ""DocTotal"", 0 AS ""SysTotal""," _
                  & " 0 AS ""FcTotal"", 0 AS FCTotal_ME," _
                  & " '' AS ""DocCur"", '' AS ""MainCurncy"", '' AS ""SysCurrncy""," _
                  & " 0 AS ""DocRate""," _
                  & " ""FormatCode"", ""AcctName"" AS ""AcctName"", " & al & " AS ""RefDate"", ""Lictradnum"" AS ""LicTradNum""" _
                  & " FROM """ & BaseHANA & """.""APOPNFIL_V1""" _
                  & " WHERE "


                ' IIf chooses TaxDate for "D" and RefDate for any other value, unlike the Select
                ' Case used for "AR".
                SQl &= IIf(Criterio = "D", " ""TaxDate"" < " & al, " ""RefDate"" < " & al)

                ' In the ARR variants rut is matched against Lictradnum, the tax id, rather than
                ' Cardcode.
                If rut <> "" Then
                    SQl &= " AND ""Lictradnum"" = '" & Replace(rut, "'", "''") & "'"
                End If

                If condicion <> "" Then
                    ' condicion is appended as is, with no AND added, so for "ARR1" it must carry
                    ' its own leading connective.
                    SQl &= condicion
                End If

                SQl &= "GROUP BY ""FormatCode"", ""AcctName"", ""Lictradnum"" HAVING SUM(""DocTotal"") <> 0"

            Case "ARR2"
                SQl = "SELECT 'AP' AS Modulo, 'aSaldo' AS ""TIPO"", 0 AS ""IntrnMatch"", 0 AS ""TransType"", 0 AS ""TransId"", 0 AS ""DocNum"", 0 AS ""CreatedBy"", '  ' AS ""FolioPref"", 0 AS ""FolioNum"", " _
                  & desde & " AS ""TaxDate"", " _
                  & desde & " AS ""DocDueDate"", " _
                  & "0 AS dias_Pago, 0 AS dias_doc, '' AS Edad, " _
                  & "' ' AS ""CardCode"", " _
                  & "' ' AS ""CardName"", " _
                  & "0 AS ""GroupCode"", '' AS GroupName, 'Saldo Inicial' AS ""Memo"", 0 AS MontoDoc," _
                  & " SUM(""DocTotal"") AS ""DocTotal"", 0 AS ""SysTotal""," _
                  & " 0 AS ""FcTotal"", 0 AS FCTotal_ME," _
                  & " '' AS ""DocCur"", '' AS ""MainCurncy"", '' AS ""SysCurrncy""," _
                  & " 0 AS ""DocRate""," _
                  & " ""FormatCode"", ""AcctName"" AS ""AcctName"", " & al & " AS ""RefDate"", ""Lictradnum"" AS ""LicTradNum""" _
                  & " FROM """ & BaseHANA & """.""APOPNFIL_V1""" _
                  & " WHERE "


                SQl &= IIf(Criterio = "D", " ""TaxDate"" < " & al, " ""RefDate"" < " & al)

                If rut <> "" Then
                    SQl &= " AND ""Lictradnum"" = '" & Replace(rut, "'", "''") & "'"
                End If

                If condicion <> "" Then
                    ' For "ARR2" the condition gets an AND prefix, so it is passed as a bare
                    ' predicate, as in "AR".
                    SQl &= " AND " & condicion
                End If

                SQl &= "GROUP BY ""FormatCode"", ""AcctName"", ""Lictradnum"" HAVING SUM(""DocTotal"") <> 0"
        End Select

        Dim dtLib As New DataTable
        Try
            dtLib = DoQueryResultDT(SQl)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetSaldoAPOPNFIL")
        End Try
        Return dtLib
    End Function

    ''' <summary>
    ''' Detail counterpart of GetSaldoAPOPNFIL. It selects all APOPNFIL_V1 rows with the chosen date
    ''' inside desde..hasta, applying the same per-variant filters: Cardcode for "AR", Lictradnum
    ''' for "ARR1" and "ARR2".
    ''' </summary>
    Function GetAPOPNFIL(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String) As DataTable
        Dim SQl As String = "SELECT * FROM """ & BaseHANA & """.""APOPNFIL_V1"" " _
            & "WHERE "

        Select Case Criterio
            Case "D" 'TAXDATE
                SQl &= " ""TaxDate"" BETWEEN " & desde & " AND " & hasta

            Case "C" 'REFDATE
                SQl &= " ""RefDate"" BETWEEN " & desde & " AND " & hasta
        End Select

        Select Case Informe
            Case "AR"
                If Cuenta <> "" Then
                    SQl &= " AND ""FormatCode"" = '" & Replace(Cuenta, "'", "''") & "'"
                End If
                If rut <> "" Then
                    SQl &= " AND ""Cardcode"" = '" & Replace(rut, "'", "''") & "'"
                End If
                If condicion <> "" Then SQl = SQl & " AND " & condicion

            Case "ARR1"
                If rut <> "" Then
                    SQl &= " AND ""Lictradnum"" = '" & Replace(rut, "'", "''") & "'"
                End If
                ' As in the balance query, "ARR1" appends condicion without an AND, so the same
                ' condition string works for both calls.
                If condicion <> "" Then SQl = SQl & condicion
            Case "ARR2"
                If rut <> "" Then
                    SQl &= " AND ""Lictradnum"" = '" & Replace(rut, "'", "''") & "'"
                End If
                If condicion <> "" Then SQl = SQl & " AND " & condicion
        End Select

        Dim dtLib As New DataTable
        Try
            dtLib = DoQueryResultDT(SQl)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetAPOPNFIL")
        End Try
        Return dtLib
    End Function

    ''' <summary>
    ''' Calls the HANA procedure SBO_SP_AROPNFIL_HISTORICO with 'S' and three quoted low/high
    ''' ranges, for account, card code and tax id, plus desde and hasta. A single value is expressed
    ''' by passing it as both bounds. Results are read through DoQueryResultDT1 instead of
    ''' DoQueryResultDT.
    ''' </summary>
    Function GetAPOPNFIL_V2007_HISTORICO(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String, ByVal decimales As Boolean, ByVal Historico As String, ByVal hasta1 As String) As DataTable
        Dim SQl As String
        Dim condi As Integer = 1

        Dim Cuentamenor As String = Cuenta
        Dim Cuentamayor As String = Cuenta

        Dim rut2menor As String
        Dim rut2mayor As String
        Dim lic2menor As String
        Dim lic2mayor As String
        ' A given Cuenta fixes both account bounds to that one account. Otherwise the bounds come
        ' from GetCuenta_v2007 with condi 1 and are quoted without doubling apostrophes.
        If Cuenta <> "" Then
            Cuentamenor = "'" & Replace(Cuenta, "'", "''") & "'"
            Cuentamayor = "'" & Replace(Cuenta, "'", "''") & "'"
        Else
            Cuentamayor = "'" & GetCuenta_v2007("ctamayor", condi, "") & "'"
            Cuentamenor = "'" & GetCuenta_v2007("ctamenor", condi, "") & "'"
        End If

        ' Card-code and tax-id ranges default to the bounds that GetCuenta_v2007 returns. Only the
        ' one matching Informe is narrowed to rut below.
        rut2menor = "'" & GetCuenta_v2007("Rutmenor", condi, "") & "'"
        rut2mayor = "'" & GetCuenta_v2007("Rutmayor", condi, "") & "'"
        lic2menor = "'" & GetCuenta_v2007("Licmenor", condi, "") & "'"
        lic2mayor = "'" & GetCuenta_v2007("Licmayor", condi, "") & "'"
        ' "AP" treats rut as a card code, and "APR1" and "APR2" treat it as a tax id. Any other
        ' Informe keeps the full default ranges.
        Select Case Informe
            Case "AP"
                If rut <> "" Then
                    rut2menor = "'" & Replace(rut, "'", "''") & "'"
                    rut2mayor = "'" & Replace(rut, "'", "''") & "'"
                End If
            Case "APR1", "APR2"
                If rut <> "" Then
                    lic2menor = "'" & Replace(rut, "'", "''") & "'"
                    lic2mayor = "'" & Replace(rut, "'", "''") & "'"
                End If
        End Select


        hasta1 = Replace(hasta1, "/", "-")

        ' The argument order must match the procedure's parameter list, because values are passed
        ' by position. desde and hasta must already be quoted date literals.
        SQl = " CALL """ & BaseHANA & """.""SBO_SP_AROPNFIL_HISTORICO"" ('S'," & Cuentamenor & "," & Cuentamayor & "," & desde & "," & hasta & "," & rut2menor & "," & rut2mayor & "," & lic2menor & "," & lic2mayor & ")"

        Dim dtLib As New DataTable
        Try
            dtLib = DoQueryResultDT1(SQl)
        Catch ex As Exception
            ' A failure is reported in a message box, and an empty table is returned.
            MessageBox.Show(ex.Message & " GetAPOPNFIL_V2007_HISTORICO")
        End Try
        Return dtLib
    End Function

#End Region

End Class
