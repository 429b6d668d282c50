Imports SAPbobsCOM
Imports SAPbobsCOM.BoObjectTypes

Partial Public Class OBJSCORE_SQL

    ''' <summary>
    ''' Builds one SQL text over the Kardex source and returns its rows. The first part is an
    ''' opening-balance ("SI") aggregate of rows dated before desde. UNION ALL appends the movement
    ''' rows between desde and hasta, with the same warehouse, item and group filters on both parts.
    ''' desde and hasta go into the SQL unchanged, so they must already be SQL date expressions.
    ''' Mid(desde, 4, 10) skips a three-character prefix, as in an ODBC {d'...'} literal. A failing
    ''' query yields a message box and an empty DataTable, but the date conversion runs outside the
    ''' Try, so a bad date throws to the caller.
    ''' </summary>
    Function GetKardex(desde As String, hasta As String, Bodega As String, Articulo As String, CostoPorBodega As Boolean, Grupo As String, fecctble As String) As DataTable

        Dim fechadesde As String = Mid(desde, 4, 10)
        Dim afecha As Date
        ' The String-to-Date conversion uses the current culture. The day before desde, formatted
        ' by Getfecha, becomes FechaCOnt and FecCreac of the SI row, so that row is dated just
        ' ahead of every movement in the period.
        afecha = fechadesde

        afecha = afecha.AddDays(-1)

        Dim primerdiames As String = Getfecha(afecha)


        Dim query As String

        Dim SaldoInicialBodega As String
        Dim SaldoInicial As String
        Dim InvTransaction As String
        Dim Aitm As String
        Dim aBodega As String
        Dim aGrupo As String
        Dim Ordenamiento As String

        Dim sCondicionWhereSI As String
        Dim sCondicionWhereFecha As String

        ' fecctble = "Y" bases both the before-desde cut and the period range on fechacont; any
        ' other value uses CreateDate. BETWEEN is inclusive, so a row dated exactly desde falls in
        ' the period, not in the opening balance.
        If fecctble = "Y" Then
            sCondicionWhereSI = " fechacont < " & desde & ""
            sCondicionWhereFecha = " fechacont BETWEEN " & desde & " and " & hasta & ""
        Else
            sCondicionWhereSI = " CreateDate < " & desde & ""
            sCondicionWhereFecha = " CreateDate BETWEEN " & desde & " and " & hasta & ""
        End If


        ' Cross-warehouse opening balance: Bodega is the literal 'SI' and grouping is by Articulo
        ' and Descripcion only. Cantidad, Precio and TransValue are summed, while Saldo and Costo
        ' are averages of Balance and CalcPrice; two earlier rows with Balance 10 and 30 give
        ' Saldo 20, not 40. The 20 columns line up by position with the movement SELECT, as UNION
        ' ALL requires.
        SaldoInicial = "Select  'SI' as Bodega,Articulo,Descripcion,0 as Numero,0 TipoTrans,'SI' as Tipo,'Saldo Inicial' as Desc_Trans, 0 as Docum," & desde & " as FechaDoc, " & primerdiames & " as FechaCOnt,  AVG(Balance) as Saldo, 'Saldo inicial al " & Mid(fechadesde, 1, 10) & "' as Glosa,  sum(Cantidad) as Cantidad, sum(precio) as Precio, AVG(CalcPrice) as Costo, sum(TransValue)  AS TransValue, 0 AS Balance, 0 AS CalcPrice, " & primerdiames & " as FecCreac, 0 as TransNum  from Kardex WHERE" & sCondicionWhereSI

        ' Same shape but keeping the real Bodega, so the later GROUP BY yields one SI row per
        ' warehouse and item instead of one per item.
        SaldoInicialBodega = "Select  Bodega,Articulo,Descripcion,0 as Numero,0 TipoTrans,'SI' as Tipo,'Saldo Inicial' as Desc_Trans, 0 as Docum," & desde & " as FechaDoc, " & primerdiames & " as FechaCOnt,  AVG(Balance) as Saldo, 'Saldo inicial al " & Mid(fechadesde, 1, 10) & "' as Glosa,  sum(Cantidad) as Cantidad, sum(precio) as Precio, AVG(CalcPrice) as Costo, sum(TransValue)  AS TransValue, 0 AS Balance, 0 AS CalcPrice,  " & primerdiames & " as FecCreac, 0 as TransNum   from Kardex WHERE" & sCondicionWhereSI

        ' Movement rows keep their own Balance and CalcPrice, whereas the SI row sets both to 0
        ' and carries its figures in Saldo and Costo. Result column names come from the first
        ' SELECT, so Cost appears as Costo and CreateDate as FecCreac.
        InvTransaction = " UNION ALL Select Bodega,Articulo,Descripcion, Numero,TIpoTrans,Tipo,Desc_Trans,Docum,FechaDoc,FechaCOnt,saldo,Glosa,Cantidad,Precio,Cost as Costo, TransValue, Balance, CalcPrice, CreateDate as FecCreac, TransNum from Kardex WHERE " & sCondicionWhereFecha

        ' Doubling apostrophes lets an item code containing one sit inside the SQL literal; Grupo
        ' and Bodega get the same below. An empty Articulo stays empty, so the emptiness tests
        ' further down are unaffected.
        Articulo = Replace(Articulo, "'", "''")
        Aitm = "  and Articulo = '" & Articulo & "'"
        Dim CampoAgrupar As String = " "
        If fecctble = "Y" Then
            Ordenamiento = " ORDER BY Bodega,Articulo, FechaCOnt, TransNum"
        Else
            Ordenamiento = " ORDER BY Bodega,Articulo, TransNum, FechaDoc"
        End If

        aGrupo = "  and itmsgrpcod = '" & Replace(Grupo, "'", "''") & "' "
        aBodega = "  and bodega = '" & Replace(Bodega, "'", "''") & "' "


        ' The ordering set in each branch replaces the earlier one. With CostoPorBodega the sort
        ' starts at Bodega, so each warehouse's SI row heads its own movements; without it the
        ' sort starts at Articulo, so the single SI row sits among that item's movements from all
        ' warehouses. The SI row has TransNum 0 and a FechaCOnt one day before desde, so it sorts
        ' first within its item under either ordering when movement TransNum values are positive.
        If CostoPorBodega = True Then
            query = SaldoInicialBodega
            If fecctble = "Y" Then
                Ordenamiento = " ORDER BY Bodega,Articulo, FechaCOnt, TransNum"

            Else
                Ordenamiento = " ORDER BY Bodega,Articulo, TransNum, FechaDoc"
            End If
            CampoAgrupar = " group by bodega, Articulo,Descripcion"
        Else
            query = SaldoInicial
            If fecctble = "Y" Then
                Ordenamiento = " ORDER BY Articulo, FechaCOnt, TransNum"
            Else

                Ordenamiento = " ORDER BY Articulo, TransNum, FechaDoc"

            End If

            CampoAgrupar = " group by Articulo,Descripcion"
        End If


        ' The eight If blocks cover each empty/non-empty combination of Bodega, Articulo and Grupo
        ' exactly once, so exactly one completes the query. Each filter is inserted twice: before
        ' CampoAgrupar, narrowing the rows the SI aggregate reads, and after the movement WHERE,
        ' narrowing the period rows. For example, Bodega "01" alone gives "... WHERE fechacont <
        ' desde and bodega = '01' group by ... UNION ALL ... BETWEEN ... and bodega = '01' ORDER
        ' BY ...".
        If Bodega = "" And Articulo = "" And Grupo = "" Then
            query = query & CampoAgrupar & InvTransaction & Ordenamiento
        End If

        'By item
        If Bodega = "" And Articulo <> "" And Grupo = "" Then
            query = query & Aitm & CampoAgrupar & InvTransaction & Aitm & Ordenamiento

        End If
        'By item grupo
        If Bodega = "" And Articulo <> "" And Grupo <> "" Then
            query = query & Aitm & aGrupo & CampoAgrupar & InvTransaction & Aitm & aGrupo & Ordenamiento

        End If

        'By  grupo
        If Bodega = "" And Articulo = "" And Grupo <> "" Then
            query = query & aGrupo & CampoAgrupar & InvTransaction & aGrupo & Ordenamiento

        End If

        'By  bodega
        If Bodega <> "" And Articulo = "" And Grupo = "" Then
            query = query & aBodega & CampoAgrupar & InvTransaction & aBodega & Ordenamiento

        End If
        'By item & bodega
        If Bodega <> "" And Articulo <> "" And Grupo = "" Then
            query = query & Aitm & aBodega & CampoAgrupar & InvTransaction & Aitm & aBodega & Ordenamiento

        End If

        'By item, bodega y grupo
        If Bodega <> "" And Articulo <> "" And Grupo <> "" Then
            query = query & Aitm & aBodega & aGrupo & CampoAgrupar & InvTransaction & Aitm & aBodega & aGrupo & Ordenamiento

        End If
        'By  bodega y grupo
        If Bodega <> "" And Articulo = "" And Grupo <> "" Then
            query = query & aBodega & aGrupo & CampoAgrupar & InvTransaction & aBodega & aGrupo & Ordenamiento

        End If

        ' ACTUALIZAR_TABLA_BRANCH runs before the query executes, as in every method here; keep it
        ' ahead of the query call.
        ACTUALIZAR_TABLA_BRANCH()

        Dim oDT As DataTable
        oDT = New DataTable

        ' On any exception the message names this method and the pre-created empty DataTable is
        ' returned. Callers therefore always get a table and cannot tell a failure from an empty
        ' result by type.
        Try

            oDT = DoQueryResultDT(query)

        Catch ex As Exception

            MessageBox.Show(ex.Message & " GetKardex")
        End Try

        GetKardex = oDT

    End Function

    ''' <summary>
    ''' Returns one opening-balance row per Account, FormatCode and Acctname from GLANATRX_V1,
    ''' summing MontoDoc, Debit, Credit and DOctotal over rows dated before al. criterio "D"
    ''' compares Taxdate and "C" compares Refdate. All other columns are constants, with Refdate set
    ''' to al and Taxdate and Duedate to a fixed date literal.
    ''' </summary>
    Function GetSaldosGLANATRX_V2007(criterio As String, Informe As String, Cuenta As String, al As String, condicion As String) As DataTable

        Dim query As String
        Dim nulldate As String = "{d'1900-01-01'}"

        Select Case criterio
            Case "D"
                query = "Select 0 as IntrnMatch, NULL as MthDate, 0 as Transtype,0 as Folionum,' ' as FolioPref, " & al & " as Refdate, " & nulldate & " as Taxdate, " _
                     & nulldate & " as Duedate, 0 as TransID, Account as Account, FormatCode as FormatCode, Acctname as Acctname, " _
                     & "'Saldo Inicial' as memo, sum(MontoDoc) AS MontoDoc, sum(Debit) as Debit, sum(credit) as Credit,  sum(DOctotal) as Doctotal, " _
                     & "0 as SYSTotal, 0 as FCTotal, ' ' as FCcurrency, 0 as BaseRef, 0 as Createdby, ' ' as CardCode, ' ' as Lictradnum, ' ' as Cardname, " _
                     & " 0 as BalDueDeb, 0 as BalDueCred, 0 as BalFcDeb, 0 as BalFcCred " _
                     & "from GLANATRX_V1 WHERE  Taxdate < " & al & ""

            Case "C"

                query = "Select 0 as IntrnMatch, NULL as MthDate, 0 as Transtype,0 as Folionum,' ' as FolioPref, " & al & " as Refdate, " & nulldate & " as Taxdate, " _
                     & nulldate & " as Duedate, 0 as TransID, Account as Account, FormatCode as FormatCode, Acctname as Acctname, " _
                     & "'Saldo Inicial' as memo, sum(MontoDoc) AS MontoDoc, sum(Debit) as Debit, sum(credit) as Credit,  sum(DOctotal) as Doctotal, " _
                     & "0 as SYSTotal, 0 as FCTotal, ' ' as FCcurrency, 0 as BaseRef, 0 as Createdby, ' ' as CardCode, ' ' as Lictradnum, ' ' as Cardname, " _
                     & " 0 as BalDueDeb, 0 as BalDueCred, 0 as BalFcDeb, 0 as BalFcCred " _
                     & "from GLANATRX_V1 WHERE  Refdate < " & al & ""

        End Select

        Select Case Informe

            ' Only Informe "GL" adds filters. Cuenta narrows to one FormatCode with apostrophes
            ' doubled. condicion is appended verbatim as an AND predicate, so it must be valid SQL
            ' over GLANATRX_V1 columns.
            Case "GL"

                If Cuenta <> "" Then query = query & " And FormatCode = '" & Replace(Cuenta, "'", "''") & "'"
                If condicion <> "" Then query = query & " AND " & condicion

        End Select

        ' The filters sit in the WHERE, so they restrict which rows are summed per account, not
        ' which groups are kept.
        query = query & "GROUP BY Account, FormatCode, Acctname"

        ACTUALIZAR_TABLA_BRANCH()

        Dim oDT As DataTable
        oDT = New DataTable

        Try

            oDT = DoQueryResultDT1(query)

        Catch ex As Exception

            MessageBox.Show(ex.Message & " GetSaldosGLANATRX_V2007")
        End Try


        GetSaldosGLANATRX_V2007 = oDT

    End Function

    ''' <summary>
    ''' Returns the GLANATRX_V1 detail rows for the period, on Taxdate for criterio "D" and Refdate
    ''' for "C". fechadesde is cut from hasta, so primerdiames is the day before hasta. With hasta
    ''' on day D, rows from desde through D−1 count fully and rows on D only when TransType is not
    ''' -3.
    ''' </summary>
    Function GetGLANATRX_V2007(criterio As String, Informe As String, Cuenta As String, desde As String, hasta As String, condicion As String) As DataTable

        Dim query As String

        Dim fechadesde As String = Mid(hasta, 4, 10)
        Dim afecha As Date
        afecha = fechadesde

        afecha = afecha.AddDays(-1)

        Dim primerdiames As String = Getfecha(afecha)

        Select Case criterio
            Case "D"
                query = "Select * FROM GLANATRX_V1 WHERE  ((Taxdate BETWEEN " & desde & " and " & primerdiames & ")" _
                                                 & " OR ( TaxDate = " & hasta & " AND TransType <> -3 )) "

            Case "C"
                query = "Select * FROM GLANATRX_V1 WHERE  ((Refdate BETWEEN " & desde & " and " & primerdiames & ")" _
                                                 & " OR ( Refdate = " & hasta & " AND TransType <> -3 )) "
        End Select


        Select Case Informe
            Case "GL"

                If Cuenta <> "" Then query = query & " AND FormatCode = '" & Replace(Cuenta, "'", "''") & "'"
                If condicion <> "" Then query = query & " AND " & condicion

        End Select

        ACTUALIZAR_TABLA_BRANCH()

        Dim oDT As DataTable
        oDT = New DataTable

        Try

            oDT = DoQueryResultDT1(query)

        Catch ex As Exception

            MessageBox.Show(ex.Message & " GetGLANATRX_V2007")
        End Try

        GetGLANATRX_V2007 = oDT

    End Function

    ''' <summary>
    ''' Calls SBO_SP_GLANATRX_CUENTA_MAYOR in the schema named by Generales.BaseHANA with 'S', a
    ''' lower and upper account bound, and hasta. With a Cuenta both bounds are that account;
    ''' otherwise they come from GetCuenta_v2007 under cta_min_analisis and cta_may_analisis with
    ''' puntero 2. The double-quoted identifiers make HANA match schema and procedure names
    ''' case-sensitively.
    ''' </summary>
    Function GetGLANATRX_V2007_ANALITICO(criterio As String, Informe As String, Cuenta As String, desde As String, hasta As String, condicion As String) As DataTable

        Dim query As String
        Dim puntero As Integer
        puntero = 2
        Dim ctamin As String
        ctamin = Cuenta
        Dim ctamayor As String
        If Cuenta <> "" Then
            ctamin = "'" & Replace(Cuenta, "'", "''") & "'"
            ctamayor = "'" & Replace(Cuenta, "'", "''") & "'"
        Else
            ctamin = "'" & GetCuenta_v2007("cta_min_analisis", puntero, "") & "'"
            ctamayor = "'" & GetCuenta_v2007("cta_may_analisis", puntero, "") & "'"
        End If

        ACTUALIZAR_TABLA_BRANCH()

        query = " CALL """ & Generales.BaseHANA & """.""SBO_SP_GLANATRX_CUENTA_MAYOR"" ('S'," & ctamin & "," & ctamayor & "," & hasta & ")"

        Dim oDT As DataTable
        oDT = New DataTable
        Try

            oDT = DoQueryResultDT1(query)

        Catch ex As Exception

            MessageBox.Show(ex.Message & "  GetGLANATRX_V2007_ANALITICO(")
        End Try

        GetGLANATRX_V2007_ANALITICO = oDT

    End Function

    ''' <summary>
    ''' Builds an opening-balance query for supplier accounts (CardType 'S') from JDT1 lines joined
    ''' to OACT and OCRD, summing lines dated before al. Informe picks the grouping: "AP" per
    ''' account and supplier code, "APR1" per Lictradnum and CardName, "APR2" per account and
    ''' Lictradnum. Criterio "D" compares Taxdate; any other value compares RefDate. Each case keeps
    ''' only groups whose Debit minus Credit is non-zero.
    ''' </summary>
    Function GetSaldoAPOPNFIL_V2007(Criterio As String, Informe As String, Cuenta As String, rut As String, al As String, condicion As String, historico As String) As DataTable

        Dim query As String

        Select Case Informe
            Case "AP"
                If Criterio = "D" Then
                    ' OACT is left-joined to the @ZBPL1 rows and then inner-joined to @ZBPL2 on
                    ' U_BPLUsr, so only accounts those tables admit contribute. A ZB1 row with
                    ' U_BPLId NULL or -1 makes both sides -1 and admits any branch; otherwise
                    ' OACT.BPLId must equal U_BPLId. The trailing ON Account = AcctCode closes the
                    ' JDT1–OACT join. Debits 100 and credits 40 give MontoDoc 60; DOctotal,
                    ' SCTotal and FCTotal do the same for their pairs.
                    query = "Select 'AP'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby, '  ' as FolioPref,0 as FolioNum, " & al & " as Taxdate, " _
                    & "{d'2000-01-01'} as DocDUeDate,0 as dias_Pago,  0 as dias_doc,'' as Edad, Max(Shortname) as CardCode, Cardname as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo, " _
                    & " (sum(Debit)- sum(Credit)) as MontoDoc, (sum(BalDueDeb)- sum(BalDueCred)) as DOctotal, " _
                    & " 0 as SysTotal,(sum(SYSDeb)- sum(SYSCred)) as SCTotal, " _
                    & " (sum(FCDebit)- sum(FCCredit)) as FCTotal, " _
                    & " '' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate,FormatCode, " _
                    & " Acctname as AcctName, " & al & " as Refdate, OCRD.Lictradnum as Lictradnum, 0 as FCTotal_ME " _
                    & " FROM JDT1  INNER JOIN OACT  LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OACT.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr  ON Account = AcctCode " _
                    & " INNER JOIN OCRD ON ShortName = CardCode AND CardType = 'S' " _
                    & " WHERE   CardType = 'S' AND Taxdate < " & al & " "
                Else
                    query = "Select 'AP'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby, '  ' as FolioPref,0 as FolioNum, " & al & " as Taxdate," _
                    & "{d'2000-01-01'} as DocDUeDate,0 as dias_Pago,  0 as dias_doc,'' as Edad, Max(Shortname) as CardCode, Cardname as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo, " _
                    & " (sum(Debit)- sum(Credit)) as MontoDoc, (sum(BalDueDeb)- sum(BalDueCred)) as DOctotal, " _
                    & " 0 as SysTotal,(sum(SYSDeb)- sum(SYSCred)) as SCTotal, " _
                    & " (sum(FCDebit)- sum(FCCredit)) as FCTotal, " _
                    & " '' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate,FormatCode, " _
                    & " Acctname as AcctName, " & al & " as Refdate, OCRD.Lictradnum as Lictradnum, 0 as FCTotal_ME " _
                    & " FROM JDT1  INNER JOIN OACT  LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OACT.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr  ON Account = AcctCode " _
                    & " INNER JOIN OCRD ON ShortName = CardCode AND CardType = 'S' " _
                    & " WHERE CardType = 'S' AND  RefDate < " & al
                End If

                ' In "AP", rut is compared with CardCode, while the other two cases compare it
                ' with Lictradnum. A supplier with lines on two accounts yields two rows here.
                If Cuenta <> "" Then query = query & " AND FormatCode = '" & Replace(Cuenta, "'", "''") & "'"
                If rut <> "" Then query = query & " AND CardCode = '" & Replace(rut, "'", "''") & "'"
                If condicion <> "" Then query = query & " AND " & condicion
                ' HAVING tests only Debit minus Credit, so a group whose debits and credits cancel
                ' is dropped even when its BalDue or foreign-currency totals differ.
                query = query & "GROUP BY FormatCode, CardCode, CardName, Acctname, OCRD.Lictradnum HAVING (sum(Debit)- sum(Credit)) <> 0"

            ' "APR1" blanks FormatCode and AcctName and sums across all accounts, giving one
            ' balance per Lictradnum and CardName.
            Case "APR1"
                If Criterio = "D" Then
                    query = "Select 'AP'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby, '  ' as FolioPref,0 as FolioNum, " & al & " as Taxdate, " _
                    & "{d'2000-01-01'} as DocDUeDate,0 as dias_Pago,  0 as dias_doc,'' as Edad, Max(Shortname) as CardCode, Cardname as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo, " _
                    & " (sum(Debit)- sum(Credit)) as MontoDoc, (sum(BalDueDeb)- sum(BalDueCred)) as DOctotal, " _
                    & " 0 as SysTotal,(sum(SYSDeb)- sum(SYSCred)) as SCTotal, " _
                    & " (sum(FCDebit)- sum(FCCredit)) as FCTotal, " _
                    & "'' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate, '' as FormatCode, " _
                    & " '' as AcctName, " & al & " as Refdate, OCRD.Lictradnum as Lictradnum, 0 as FCTotal_ME " _
                    & " FROM JDT1  INNER JOIN OACT  LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OACT.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr  ON Account = AcctCode " _
                    & " INNER JOIN OCRD ON ShortName = CardCode AND CardType = 'S' " _
                    & " WHERE   CardType = 'S' AND Taxdate < " & al & " "
                Else
                    query = "Select 'AP'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby, '  ' as FolioPref,0 as FolioNum, " & al & " as Taxdate, " _
                    & "{d'2000-01-01'} as DocDUeDate,0 as dias_Pago,  0 as dias_doc,'' as Edad, Max(Shortname) as CardCode, Cardname as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo, " _
                    & " (sum(Debit)- sum(Credit)) as MontoDoc, (sum(BalDueDeb)- sum(BalDueCred)) as DOctotal, " _
                    & " 0 as SysTotal,(sum(SYSDeb)- sum(SYSCred)) as  SCTotal, " _
                    & " (sum(FCDebit)- sum(FCCredit)) as FCTotal, " _
                    & " '' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate, '' as FormatCode, " _
                    & " '' as AcctName, " & al & " as Refdate, OCRD.Lictradnum as Lictradnum, 0 as FCTotal_ME " _
                    & " FROM JDT1  INNER JOIN OACT  LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OACT.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr  ON Account = AcctCode " _
                    & " INNER JOIN OCRD ON ShortName = CardCode AND CardType = 'S' " _
                    & " WHERE CardType = 'S' AND  RefDate < " & al
                End If

                ' Cuenta is not applied in this case or in "APR2".
                If rut <> "" Then query = query & " AND OCRD.Lictradnum = '" & Replace(rut, "'", "''") & "'"
                If condicion <> "" Then query = query & " AND " & condicion
                query = query & " GROUP BY  OCRD.Lictradnum, CardName HAVING (sum(Debit)- sum(Credit)) <> 0"

            ' "APR2" groups per account and Lictradnum but outputs blank FormatCode and AcctName.
            ' It takes Max(Cardname) because CardName is not grouped, so partners sharing a
            ' Lictradnum show the greatest name under the column's collation.
            Case "APR2"
                If Criterio = "D" Then
                    query = "Select 'AP'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby, '  ' as FolioPref,0 as FolioNum, " & al & " as Taxdate, " _
                    & "{d'2000-01-01'} as DocDUeDate,0 as dias_Pago,  0 as dias_doc,'' as Edad, Max(Shortname) as CardCode, max(Cardname) as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo, " _
                    & " (sum(Debit)- sum(Credit)) as MontoDoc, (sum(BalDueDeb)- sum(BalDueCred)) as DOctotal, " _
                    & " 0 as SysTotal,(sum(SYSDeb)- sum(SYSCred)) as SCTotal, " _
                    & " (sum(FCDebit)- sum(FCCredit)) as FCTotal, " _
                    & " '' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate, '' as FormatCode, " _
                    & " '' as AcctName, " & al & " as Refdate, OCRD.Lictradnum as Lictradnum, 0 as FCTotal_ME " _
                    & " FROM JDT1  INNER JOIN OACT  LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OACT.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr  ON Account = AcctCode " _
                    & " INNER JOIN OCRD ON ShortName = CardCode AND CardType = 'S' " _
                    & " WHERE   CardType = 'S' AND Taxdate < " & al & " "
                Else
                    query = "Select 'AP'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby, '  ' as FolioPref,0 as FolioNum, " & al & " as Taxdate, " _
                    & "{d'2000-01-01'} as DocDUeDate,0 as dias_Pago,  0 as dias_doc,'' as Edad, Max(Shortname) as CardCode, Max(Cardname) as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo, " _
                    & " (sum(Debit)- sum(Credit)) as MontoDoc, (sum(BalDueDeb)- sum(BalDueCred)) as DOctotal, " _
                    & " 0 as SysTotal,(sum(SYSDeb)- sum(SYSCred)) as SCTotal, " _
                    & " (sum(FCDebit)- sum(FCCredit)) as FCTotal, " _
                    & " '' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate, '' as FormatCode, " _
                    & " '' as AcctName, " & al & " as Refdate, OCRD.Lictradnum as Lictradnum, 0 as FCTotal_ME " _
                    & " FROM JDT1  INNER JOIN OACT  LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OACT.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr  ON Account = AcctCode " _
                    & " INNER JOIN OCRD ON ShortName = CardCode AND CardType = 'S' " _
                    & " WHERE CardType = 'S' AND  RefDate < " & al
                End If

                If rut <> "" Then query = query & " AND OCRD.Lictradnum = '" & Replace(rut, "'", "''") & "'"
                If condicion <> "" Then query = query & " AND " & condicion
                query = query & " GROUP BY FormatCode, Acctname, OCRD.Lictradnum HAVING (sum(Debit)- sum(Credit)) <> 0"

        End Select

        ACTUALIZAR_TABLA_BRANCH()

        Dim oDT As DataTable
        oDT = New DataTable

        Try

            oDT = DoQueryResultDT1(query)

        Catch ex As Exception

            MessageBox.Show(ex.Message & " GetSaldoAPOPNFIL_V2007")
        End Try

        GetSaldoAPOPNFIL_V2007 = oDT

    End Function

End Class
