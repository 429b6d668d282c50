Imports System.Data.SqlClient
Partial Public Class OBJSCORE_SQL

    ''' <summary>
    ''' Builds a SELECT over APOPNFIL_V1 in two stages. Criterio picks the date column for the
    ''' window: "D" uses TaxDate and "C" uses Refdate. Informe then adds the row filters. The text
    ''' runs through DoQueryResultDT. desde and hasta are concatenated unquoted, so callers must
    ''' pass complete SQL date literals, such as the {d'yyyy-mm-dd'} form used elsewhere in this
    ''' class.
    ''' </summary>
    Public Function GetAPOPNFIL_V2007(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String, ByVal hasta1 As String) As DataTable
        Dim vSQL As String

        ' Doubling single quotes lets Cuenta and rut sit inside the quoted literals built below,
        ' so an input of O'X is sent as O''X. desde, hasta and condicion are not escaped and are
        ' spliced in as raw SQL text.
        Cuenta = Replace(Cuenta, "'", "''")
        rut = Replace(rut, "'", "''")

        ' Only "D" and "C" assign vSQL. With any other Criterio, vSQL stays Nothing, and the text
        ' sent to the database is just the filter fragments appended below.
        Select Case Criterio
            Case "D"
                ' DOctotal is the open balance rounded to whole units. For example, BalDueDeb
                ' 1500.6 and BalDueCred 200 give 1301. The TransType > 0 term drops rows whose
                ' transaction type is zero or negative. The WHERE parenthesis is closed here, so
                ' each later filter is ANDed onto the whole date condition.
                vSQL = "Select Modulo, Tipo, IntrnMatch, TransType, TransID, Docnum, createdby, FolioPref, FolioNum, Taxdate, DocDUeDate, " &
    "dias_Pago, dias_doc, Edad, Cardcode, CardName, GroupCOde, GroupName, memo, MontoDoc, " &
    " round((BalDueDeb - BalDueCred),0)  as DOctotal, SysTotal, SCTotal, FCTotal, Doccur, MainCurncy, SysCurrncy, " &
    "DocRate, FormatCode, AcctName, Refdate, Lictradnum, FCTotal_ME " &
    " FROM APOPNFIL_V1 " &
    " WHERE  ( TaxDate >= " & desde & " and TaxDate <= " & hasta & "  AND TransType > 0 )"


            ' Same column list as the "D" branch; only the windowed date column changes to
            ' Refdate.
            Case "C"

                vSQL = "Select Modulo, Tipo, IntrnMatch, TransType, TransID, Docnum, createdby, FolioPref, FolioNum, Taxdate, DocDUeDate, " &
    "dias_Pago, dias_doc, Edad, Cardcode, CardName, GroupCOde, GroupName, memo, MontoDoc, " &
    " round((BalDueDeb - BalDueCred),0)  as DOctotal, SysTotal, SCTotal, FCTotal, Doccur, MainCurncy, SysCurrncy, " &
    "DocRate, FormatCode, AcctName, Refdate, Lictradnum, FCTotal_ME " &
    " FROM APOPNFIL_V1 " &
    " WHERE  ( Refdate >= " & desde & " and Refdate <= " & hasta & "   AND TransType > 0 )"

        End Select

        ' "AR" and "AP" filter on account (FormatCode) and card code. "ARR1" and "ARR2" filter on
        ' Lictradnum instead. Any other Informe adds no filter at all.
        Select Case Informe
            Case "AR", "AP"
                If Cuenta <> "" Then
                    vSQL = vSQL & " AND FormatCode = '" & Cuenta & "'"
                End If
                If rut <> "" Then
                    vSQL = vSQL & " AND Cardcode = '" & rut & "'"
                End If
                If condicion <> "" Then
                    vSQL = vSQL & " AND " & condicion
                End If
            Case "ARR1"
                If rut <> "" Then
                    vSQL = vSQL & " AND Lictradnum = '" & rut & "'"
                End If
                ' In ARR1, condicion is appended with no leading AND, so the caller must supply
                ' its own connective, for example " AND Edad = 'x'".
                If condicion <> "" Then
                    vSQL = vSQL & condicion
                End If

            Case "ARR2"
                If rut <> "" Then
                    vSQL = vSQL & " AND Lictradnum = '" & rut & "'"
                End If
                If condicion <> "" Then
                    vSQL = vSQL & " AND " & condicion
                End If

        End Select

        ' The table is created before the Try. When the query throws, the message box is shown and
        ' the caller still receives an empty DataTable rather than Nothing.
        Dim oRecordSet As New DataTable
        Try
            oRecordSet = DoQueryResultDT(vSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetAPOPNFIL_V2007")
        End Try

        Return oRecordSet

    End Function


    ''' <summary>
    ''' Builds an EXEC of SBO_SP_AROPNFIL_ANALITICO in payables mode 'S' and runs it with
    ''' DoQueryResultDT1. The procedure gets an account range, a rut range and a Lictradnum range,
    ''' each as a quoted lower and upper bound. A rut supplied by the caller collapses one of these
    ''' ranges to a single value, depending on Informe.
    ''' </summary>
    Public Function GetAPOPNFIL_V2007_ANALITICO(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String, ByVal decimales As Boolean, ByVal Historico As String, ByVal hasta1 As String) As DataTable
        Dim vSQL As String
        ' intFila is the second argument to every GetCuenta_v2007 lookup in this method. The
        ' receivables counterparts below pass 1 instead.
        Dim intFila As Integer = 2
        Dim vCuenta As String = Cuenta
        Dim vCuenta1 As String = Cuenta
        Dim vRutDesde, vRutHasta As String
        Dim vLicenciaDesde, vLicenciaHasta As String
        Dim condicion1 As String = " AND ( formatcode ="

        ' Escaping happens before the values are wrapped in quotes, so each bound stays a single
        ' well-formed SQL string literal.
        Cuenta = Replace(Cuenta, "'", "''")
        rut = Replace(rut, "'", "''")

        ' A given account becomes both bounds, so the range holds exactly that account. An empty
        ' Cuenta takes the lower bound ("ctamenor") into vCuenta and the upper bound ("ctamayor")
        ' into vCuenta1. The EXEC passes them in that order: lower, then upper.
        If Cuenta <> "" Then
            vCuenta = "'" & Cuenta & "'"
            vCuenta1 = "'" & Cuenta & "'"
        Else
            vCuenta1 = "'" & GetCuenta_v2007("ctamayor", intFila, "") & "'"
            vCuenta = "'" & GetCuenta_v2007("ctamenor", intFila, "") & "'"
        End If
        ' The rut and Lictradnum bounds are always fetched first. The Select below overwrites one
        ' pair only when a rut was given.
        vRutDesde = "'" & GetCuenta_v2007("Rutmenor", intFila, "") & "'"
        vRutHasta = "'" & GetCuenta_v2007("Rutmayor", intFila, "") & "'"



        vLicenciaDesde = "'" & GetCuenta_v2007("Licmenor", intFila, "") & "'"
        vLicenciaHasta = "'" & GetCuenta_v2007("Licmayor", intFila, "") & "'"

        ' For "AP", a non-empty rut replaces both rut bounds, for example rut X gives 'X'..'X'.
        ' For "APR1" and "APR2" it replaces the Lictradnum bounds instead. For any other Informe,
        ' the rut is not used and the configured ranges stay.
        Select Case Informe
            Case "AP"

                If rut <> "" Then
                    vRutDesde = "'" & rut & "'"
                    vRutHasta = "'" & rut & "'"
                End If

            Case "APR1", "APR2"

                If rut <> "" Then
                    vLicenciaDesde = "'" & rut & "'"
                    vLicenciaHasta = "'" & rut & "'"
                End If

        End Select
        ' ACTUALIZAR_TABLA_BRANCH must run before the EXEC is executed.
        ACTUALIZAR_TABLA_BRANCH()
        ' Slashes become dashes, so a/b/c is sent as a-b-c. hasta1 is inserted unquoted, so the
        ' caller must supply the literal's quotes or braces.
        hasta1 = Replace(hasta1, "/", "-")

        ' The value holds three already-quoted codes separated by commas, so it expands into three
        ' separate trailing procedure arguments, not one list parameter.
        Dim TipoTRans As String = "'01TR','02CM','03IF'"
        ' Argument order: mode 'S', lower account, upper account, hasta1, hasta, rut lower, rut
        ' upper, Lictradnum lower, Lictradnum upper, then the three codes.
        vSQL = " EXEC SBO_SP_AROPNFIL_ANALITICO 'S'," & vCuenta & "," & vCuenta1 & "," & hasta1 & "," & hasta & "," & vRutDesde & "," & vRutHasta & "," & vLicenciaDesde & "," & vLicenciaHasta & "," & TipoTRans
        ' The _RUT variant replaces the call only when three conditions hold: the global
        ' flag_consol_rut is "Y", a rut was given, and Eventos.Tipo is "CXR" or "PXR". It takes
        ' the same arguments plus a final 'C'.
        If Eventos.flag_consol_rut = "Y" And rut <> "" Then
            If Eventos.Tipo = "CXR" Or Eventos.Tipo = "PXR" Then
                vSQL = " EXEC SBO_SP_AROPNFIL_ANALITICO_RUT 'S'," & vCuenta & "," & vCuenta1 & "," & hasta1 & "," & hasta & "," & vRutDesde & "," & vRutHasta & "," & vLicenciaDesde & "," & vLicenciaHasta & "," & TipoTRans & ", 'C'"
            End If
        End If

        Dim oRecordSet As New DataTable
        Try
            ' Executed through DoQueryResultDT1, whereas GetAPOPNFIL_V2007 uses DoQueryResultDT.
            oRecordSet = DoQueryResultDT1(vSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetAPOPNFIL_V2007_ANALITICO")
        End Try

        Return oRecordSet
    End Function


    ''' <summary>
    ''' Returns opening-balance rows, labelled 'Saldo Inicial', built by summing JDT1 journal lines
    ''' dated strictly before al. Only customers (CardType 'C') with LocmanTran 'Y' are included.
    ''' The 33 output columns match GetAROPNFIL_V2007's column list name for name and in order, with
    ''' constants filling the document-level fields. al is used both as the cutoff and as the
    ''' constant Taxdate and Refdate values, so it must be a SQL date literal.
    ''' </summary>
    Public Function GetSaldoAROPNFIL_V2007(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String, ByVal al As String, ByVal condicion As String, ByVal Historico As String) As DataTable
        Dim vSQL As String
        Dim vFecha As String = "{d'1900-01-01'}"
        Dim groupBy As String

        ' Escaped for the quoted FormatCode, CardCode and Lictradnum filters below.
        Cuenta = Replace(Cuenta, "'", "''")
        rut = Replace(rut, "'", "''")

        ' Only "AR", "ARR1" and "ARR2" build a query. Any other Informe leaves vSQL as Nothing.
        Select Case Informe
            Case "AR"
                If Criterio = "D" Then
                    ' "INNER JOIN OACT ... ON Account = AcctCode" wraps the two branch joins. ZB1
                    ' is left-joined and then inner-joined to ZB2 on U_BPLUsr, so an account is
                    ' kept only when a ZB1 row matches it and that row's user appears in @ZBPL2. A
                    ' ZB1 row with a null U_BPLId matches every account, because both sides become
                    ' -1. Otherwise it matches only accounts whose BPLId equals its U_BPLId.
                    vSQL = "Select 'AR'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby, '  ' as FolioPref,0 as FolioNum, " & al & " as Taxdate, {d'2000-01-01'} as DocDUeDate,0 as dias_Pago, " &
                    " 0 as dias_doc,'' as Edad, Max(Shortname) as CardCode, Cardname as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo, " &
                    " (sum(Debit)- sum(Credit)) as MontoDoc, (sum(BalDueDeb)- sum(BalDueCred)) as DOctotal, " &
                    " 0 as SysTotal,(sum(SYSDeb)- sum(SYSCred)) as SCTotal, " &
                    " (sum(FCDebit)- sum(FCCredit)) as FCTotal, " &
                    " '' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate,FormatCode, " &
                 " Acctname as AcctName, " & al & " as Refdate, OCRD.LicTradNum as Lictradnum, 0 as FCTotal_ME " &
                 " FROM JDT1 " &
                 " INNER JOIN OACT " &
                 " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OACT.BPLId END) = ISNULL(ZB1.U_BPLId,(-1))" &
                 " JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                 " ON Account = AcctCode " &
                 " INNER JOIN OCRD ON ShortName = CardCode AND CardType = 'C' AND LocmanTran = 'Y' " &
                 " WHERE  " &
                 " CardType = 'C' AND Taxdate < " & al & " "
                Else
                    ' The else branch cuts on RefDate < al instead of TaxDate. Apart from that, it
                    ' produces the same columns, grouping and filters.
                    vSQL = "Select 'AR'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby, '  ' as FolioPref,0 as FolioNum, " & al & " as Taxdate, {d'2000-01-01'} as DocDUeDate,0 as dias_Pago, " &
                    " 0 as dias_doc,'' as Edad, Max(Shortname) as CardCode, Cardname as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo, " &
                    " (sum(Debit)- sum(Credit)) as MontoDoc, (sum(BalDueDeb)- sum(BalDueCred)) as DOctotal, " &
                    " 0 as SysTotal,(sum(SYSDeb)- sum(SYSCred)) as SCTotal, " &
                    " (sum(FCDebit)- sum(FCCredit)) as FCTotal, " &
                    " '' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate,FormatCode, " &
                    " Acctname as AcctName, " & al & " as Refdate, OCRD.Lictradnum as Lictradnum, 0 as FCTotal_ME " &
                    " FROM JDT1 " &
                    " INNER JOIN OACT " &
                    " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OACT.BPLId END) = ISNULL(ZB1.U_BPLId,(-1))" &
                    " JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                    " ON Account = AcctCode " &
                    " INNER JOIN OCRD ON ShortName = CardCode AND CardType = 'C' AND LocmanTran = 'Y' " &
                    " WHERE CardType = 'C' AND  RefDate < " & al
                End If


                ' Because FormatCode and CardCode are grouping keys, these filters just narrow the
                ' groups, which are still one per account and customer.
                If Cuenta <> "" Then
                    vSQL = vSQL & " AND FormatCode = '" & Cuenta & "'"
                End If
                If rut <> "" Then
                    vSQL = vSQL & " AND CardCode = '" & rut & "'"
                End If
                If condicion <> "" Then
                    vSQL = vSQL & " AND " & condicion
                End If
                ' The HAVING clause drops groups whose debit minus credit nets to zero. For
                ' example, 500 debit and 500 credit gives no row, while 1000 debit and 400 credit
                ' gives MontoDoc 600.
                vSQL = vSQL & "GROUP BY FormatCode, CardCode, CardName, Acctname, OCRD.Lictradnum HAVING (sum(Debit)- sum(Credit)) <> 0"

            ' ARR1 groups only by Lictradnum and CardName. Every account and card code sharing
            ' those two values folds into one row. FormatCode and AcctName are blank, and
            ' Max(Shortname) reports the greatest card code in the group.
            Case "ARR1"
                If Criterio = "D" Then
                    vSQL = "Select 'AR'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby, '  ' as FolioPref,0 as FolioNum, " & al & " as Taxdate, {d'2000-01-01'} as DocDUeDate,0 as dias_Pago, " &
                 " 0 as dias_doc,'' as Edad, Max(Shortname) as CardCode," &
                 " Cardname as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo, " &
                 " (sum(Debit)- sum(Credit)) as MontoDoc, (sum(BalDueDeb)- sum(BalDueCred)) as DOctotal, " &
                 " 0 as SysTotal,(sum(SYSDeb)- sum(SYSCred)) as SCTotal, " &
                 " (sum(FCDebit)- sum(FCCredit)) as FCTotal, " &
                 " '' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate, ' ' as FormatCode, " &
                " ' ' as AcctName, " & al & " as Refdate, OCRD.LicTradNum as Lictradnum, 0 as FCTotal_ME " &
                " FROM JDT1 " &
                " INNER JOIN OACT " &
                " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OACT.BPLId END) = ISNULL(ZB1.U_BPLId,(-1))" &
                " JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                " ON Account = AcctCode " &
                " INNER JOIN OCRD ON ShortName = CardCode AND CardType = 'C' AND LocmanTran = 'Y' " &
                " WHERE  " &
                " CardType = 'C' AND Taxdate < " & al & " "
                Else
                    vSQL = "Select 'AR'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby, '  ' as FolioPref,0 as FolioNum, " & al & " as Taxdate, {d'2000-01-01'}  as DocDUeDate,0 as dias_Pago, " &
                   " 0 as dias_doc,'' as Edad, Max(Shortname) AS CardCode," &
                   " Cardname as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo, " &
                   " (sum(Debit)- sum(Credit)) as MontoDoc, (sum(BalDueDeb)- sum(BalDueCred)) as DOctotal, " &
                   " 0 as SysTotal,(sum(SYSDeb)- sum(SYSCred)) as SCTotal, " &
                   " (sum(FCDebit)- sum(FCCredit)) as FCTotal," &
                   " '' as DocCur,'' as MainCurncy,'' as SysCurrncy, 0 as Docrate, ' ' as FormatCode, " &
                   " ' ' as AcctName, " & al & " as Refdate, OCRD.Lictradnum as Lictradnum, 0 as FCTotal_ME " &
                   " FROM JDT1 " &
                   " INNER JOIN OACT " &
                   " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OACT.BPLId END) = ISNULL(ZB1.U_BPLId,(-1))" &
                   " JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                   " ON Account = AcctCode " &
                   " INNER JOIN OCRD ON ShortName = CardCode AND CardType = 'C' AND LocmanTran = 'Y' " &
                   " WHERE CardType = 'C' AND  RefDate < " & al
                End If

                ' In ARR1 and ARR2, rut is matched against OCRD.Lictradnum, not the card code.
                If rut <> "" Then
                    vSQL = vSQL & " AND OCRD.Lictradnum = '" & rut & "'"
                End If
                If condicion <> "" Then
                    vSQL = vSQL & " AND " & condicion
                End If
                ' HAVING again removes groups that net to zero, here per Lictradnum and name.
                vSQL = vSQL & " GROUP BY OCRD.Lictradnum, CardName HAVING (sum(Debit)- sum(Credit)) <> 0"
            Case "ARR2"
                ' ARR2 uses a single text, and IIf picks Taxdate for "D" and RefDate otherwise.
                ' Grouping by FormatCode, CardName, Lictradnum and AcctName gives one row per
                ' account for each Lictradnum and name.
                vSQL = "Select 'AR'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby, '  ' as FolioPref,0 as FolioNum, " & al & " as Taxdate, {d'2000-01-01'} as DocDUeDate,0 as dias_Pago, " &
                    " 0 as dias_doc,'' as Edad, Max(Shortname) as CardCode, Cardname as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo, " &
                    " (sum(Debit)- sum(Credit)) as MontoDoc, (sum(BalDueDeb)- sum(BalDueCred)) as DOctotal, " &
                    " 0 as SysTotal,(sum(SYSDeb)- sum(SYSCred)) as SCTotal, " &
                    " (sum(FCDebit)- sum(FCCredit)) as FCTotal, " &
                    " '' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate,FormatCode, " &
                    " Acctname as AcctName, " & al & " as Refdate, OCRD.Lictradnum as Lictradnum, 0 as FCTotal_ME " &
                    " FROM JDT1 " &
                    " INNER JOIN OACT " &
                    " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE OACT.BPLId END) = ISNULL(ZB1.U_BPLId,(-1))" &
                    " JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " &
                    " ON Account = AcctCode " &
                    " INNER JOIN OCRD ON ShortName = CardCode AND CardType = 'C' AND LocmanTran = 'Y' " &
                    " WHERE CardType = 'C' AND " & IIf(Criterio = "D", "Taxdate", "RefDate") & " < " & al

                If rut <> "" Then
                    vSQL = vSQL & " AND OCRD.Lictradnum = '" & rut & "'"
                End If
                If condicion <> "" Then
                    vSQL = vSQL & " AND " & condicion
                End If
                vSQL = vSQL + " GROUP BY FormatCode, CardName, OCRD.Lictradnum, AcctName HAVING (sum(Debit)- sum(Credit)) <> 0"

        End Select
        ' ACTUALIZAR_TABLA_BRANCH runs before the query, whose joins on @ZBPL1 and @ZBPL2 decide
        ' which accounts are included.
        ACTUALIZAR_TABLA_BRANCH()
        Dim oRecordSet As New DataTable
        Try
            ' On failure, the message names this method and the caller gets the empty table
            ' created just above.
            oRecordSet = DoQueryResultDT1(vSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetSaldoAROPNFIL_V2007")
        End Try
        Return oRecordSet
    End Function

    ''' <summary>
    ''' Receivables counterpart of GetAPOPNFIL_V2007, reading AROPNFIL_V1. It differs in how the
    ''' WHERE clause is closed: the opening parenthesis is left open here and closed by the Informe
    ''' branch below. Both decimales branches build the same text apart from spacing, so decimales
    ''' does not change the query.
    ''' </summary>
    Public Function GetAROPNFIL_V2007(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String, ByVal decimales As Boolean, ByVal Historico As String, ByVal hasta1 As String) As DataTable
        Dim vSQL As String

        ' Escaped for the quoted FormatCode, CardCode and Lictradnum comparisons below.
        Cuenta = Replace(Cuenta, "'", "''")
        rut = Replace(rut, "'", "''")

        ' "D" windows on TaxDate and "C" windows on Refdate. Both are inclusive at each end.
        Select Case Criterio
            Case "D"
                If decimales = False Then

                    vSQL = "Select Modulo, Tipo, IntrnMatch, TransType, TransID, Docnum, createdby, FolioPref, FolioNum, Taxdate, DocDUeDate, " &
"dias_Pago, dias_doc, Edad, Cardcode, CardName, GroupCOde, GroupName, memo, MontoDoc,  round((BalDueDeb - BalDueCred),0)  as DOctotal, SysTotal, SCTotal, FCTotal, Doccur, MainCurncy, SysCurrncy, " &
"DocRate, FormatCode, AcctName, Refdate, Lictradnum, FCTotal_ME" &
" FROM AROPNFIL_V1 " &
" WHERE  ( TaxDate >= " & desde & " and TaxDate <= " & hasta & "  AND TransType > 0 "
                Else
                    vSQL = "Select Modulo, Tipo, IntrnMatch, TransType, TransID, Docnum, createdby, FolioPref, FolioNum, Taxdate, DocDUeDate, " &
    "dias_Pago, dias_doc, Edad, Cardcode, CardName, GroupCOde, GroupName, memo, MontoDoc,  round((BalDueDeb - BalDueCred),0)  as DOctotal, SysTotal, SCTotal, FCTotal, Doccur, MainCurncy, SysCurrncy, " &
    "DocRate, FormatCode, AcctName, Refdate, Lictradnum, FCTotal_ME" &
    " FROM AROPNFIL_V1 " &
    " WHERE  ( TaxDate >= " & desde & " and TaxDate <= " & hasta & "  AND TransType > 0 "
                End If


            Case "C"

                If decimales = False Then
                    vSQL = "Select Modulo, Tipo, IntrnMatch, TransType, TransID, Docnum, createdby, FolioPref, FolioNum, Taxdate, DocDUeDate, " &
                           "dias_Pago, dias_doc, Edad, Cardcode, CardName, GroupCOde, GroupName, memo, MontoDoc, round((BalDueDeb - BalDueCred),0)  as DOctotal, SysTotal, SCTotal, FCTotal, Doccur, MainCurncy, SysCurrncy, " &
                           "DocRate, FormatCode, AcctName, Refdate, Lictradnum, FCTotal_ME" &
                           " FROM AROPNFIL_V1 " &
                           " WHERE  ( Refdate >= " & desde & " and Refdate <= " & hasta & "  AND TransType > 0 "
                Else
                    vSQL = "Select Modulo, Tipo, IntrnMatch, TransType, TransID, Docnum, createdby, FolioPref, FolioNum, Taxdate, DocDUeDate, " &
                              "dias_Pago, dias_doc, Edad, Cardcode, CardName, GroupCOde, GroupName, memo, MontoDoc, round((BalDueDeb - BalDueCred),0)  as DOctotal, SysTotal, SCTotal, FCTotal, Doccur, MainCurncy, SysCurrncy, " &
                              "DocRate, FormatCode, AcctName, Refdate, Lictradnum, FCTotal_ME" &
                              " FROM AROPNFIL_V1 " &
                              " WHERE  ( Refdate >= " & desde & " and Refdate <= " & hasta & " AND TransType > 0 "
                End If

        End Select

        ' Each filter first closes the open group and opens a new one with ") AND (", and a final
        ' " )" closes the last group. For example, AR with an account and a rut yields "( TaxDate
        ' ... AND TransType > 0 ) AND ( FormatCode = 'a') AND ( CardCode = 'r' )".
        Select Case Informe
            Case "AR"

                If Cuenta <> "" Then
                    vSQL = vSQL & ") AND  ( FormatCode = '" & Cuenta & "'"
                End If
                If rut <> "" Then
                    vSQL = vSQL & ") AND ( CardCode = '" & rut & "'"

                End If
                If condicion <> "" Then
                    vSQL = vSQL & ") AND ( " & condicion
                End If
                ' Closes whichever group is still open, including the date group when no filter
                ' was added.
                vSQL = vSQL & " )"
            ' ARR1 closes the groups before condicion is appended. condicion is therefore added
            ' raw after the closing parenthesis and must start with its own connective.
            Case "ARR1"
                If rut <> "" Then
                    vSQL = vSQL & ") AND ( Lictradnum = '" & rut & "'"
                End If
                vSQL = vSQL & " )"
                If condicion <> "" Then
                    vSQL = vSQL & condicion
                End If

            ' ARR2 treats condicion like AR does, putting it in its own ANDed group before the
            ' final close.
            Case "ARR2"
                If rut <> "" Then
                    vSQL = vSQL & ") AND ( Lictradnum = '" & rut & "'"
                End If
                If condicion <> "" Then
                    vSQL = vSQL & ") AND ( " & condicion
                End If
                vSQL = vSQL & " )"
        End Select

        ' The table is created before the Try, so a failed query still returns an empty DataTable
        ' after the message box.
        Dim oRecordSet As New DataTable
        Try
            oRecordSet = DoQueryResultDT(vSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetAROPNFIL_V2007")
        End Try


        Return oRecordSet

    End Function

    ''' <summary>
    ''' Receivables version of the analytic call. It uses mode 'C', intFila 1, and Informe values
    ''' "AR", "ARR1" and "ARR2". A rut narrows the rut bounds for "AR" and the Lictradnum bounds for
    ''' "ARR1" and "ARR2". The _RUT variant, when chosen, ends with 'S' instead of 'C'.
    ''' </summary>
    Public Function GetAROPNFIL_V2007_ANALITICO(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String, ByVal decimales As Boolean, ByVal Historico As String, ByVal hasta1 As String) As DataTable
        Dim vSQL As String
        ' intFila 1 goes to every GetCuenta_v2007 lookup here. The payables version uses 2.
        Dim intFila As Integer = 1
        Dim vCuenta As String = Cuenta
        Dim vCuenta1 As String = Cuenta
        Dim vRutDesde, vRutHasta As String
        Dim vLicenciaDesde, vLicenciaHasta As String
        Dim condicion1 As String = " AND ( formatcode ="

        Cuenta = Replace(Cuenta, "'", "''")
        rut = Replace(rut, "'", "''")

        ' A given account fixes both bounds. Otherwise vCuenta gets the configured lower bound and
        ' vCuenta1 the upper bound, in that argument order.
        If Cuenta <> "" Then
            vCuenta = "'" & Cuenta & "'"
            vCuenta1 = "'" & Cuenta & "'"
        Else
            vCuenta1 = "'" & GetCuenta_v2007("ctamayor", intFila, "") & "'"
            vCuenta = "'" & GetCuenta_v2007("ctamenor", intFila, "") & "'"

        End If

        ' Defaults for the rut and Lictradnum ranges. They are replaced below only when a rut is
        ' given for a matching Informe.
        vRutDesde = "'" & GetCuenta_v2007("Rutmenor", intFila, "") & "'"
        vRutHasta = "'" & GetCuenta_v2007("Rutmayor", intFila, "") & "'"

        vLicenciaDesde = "'" & GetCuenta_v2007("Licmenor", intFila, "") & "'"
        vLicenciaHasta = "'" & GetCuenta_v2007("Licmayor", intFila, "") & "'"


        ' Any Informe other than the three listed keeps the configured ranges, even when a rut was
        ' given.
        Select Case Informe
            Case "AR"

                If rut <> "" Then
                    vRutDesde = "'" & rut & "'"
                    vRutHasta = "'" & rut & "'"
                End If

            Case "ARR1", "ARR2"

                If rut <> "" Then
                    vLicenciaDesde = "'" & rut & "'"
                    vLicenciaHasta = "'" & rut & "'"
                End If

        End Select

        ' Runs before the procedure call, as in the payables analytic method.
        ACTUALIZAR_TABLA_BRANCH()
        hasta1 = Replace(hasta1, "/", "-")
        Dim TipoTRans As String = "'01TR','02CM','03IF'"
        Dim TipoTRans1 As String = "'01TR','02CM','03IF'"
        ' Same argument order as the payables call: mode, lower and upper account, hasta1, hasta,
        ' the rut pair, the Lictradnum pair, then the three codes.
        vSQL = " EXEC SBO_SP_AROPNFIL_ANALITICO 'C'," & vCuenta & "," & vCuenta1 & "," & hasta1 & "," & hasta & "," & vRutDesde & "," & vRutHasta & "," & vLicenciaDesde & "," & vLicenciaHasta & "," & TipoTRans
        ' The consolidated variant applies only when flag_consol_rut is "Y", a rut was given, and
        ' Eventos.Tipo is "CXR" or "PXR".
        If Eventos.flag_consol_rut = "Y" And rut <> "" Then
            If Eventos.Tipo = "CXR" Or Eventos.Tipo = "PXR" Then
                vSQL = " EXEC SBO_SP_AROPNFIL_ANALITICO_RUT 'C'," & vCuenta & "," & vCuenta1 & "," & hasta1 & "," & hasta & "," & vRutDesde & "," & vRutHasta & "," & vLicenciaDesde & "," & vLicenciaHasta & "," & TipoTRans & ", 'S'"
            End If
        End If

        Dim oRecordSet As New DataTable
        Try
            ' Executed through DoQueryResultDT1; a failure shows the message and returns the empty
            ' table.
            oRecordSet = DoQueryResultDT1(vSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetAROPNFIL_V2007_ANALITICO")
        End Try

        Return oRecordSet

    End Function

    ''' <summary>
    ''' Prepares the same account, rut and Lictradnum bounds as the receivables analytic method,
    ''' then calls SBO_SP_AROPNFIL_HISTORICO in mode 'C'. That procedure takes a desde..hasta window
    ''' and no trailing code list.
    ''' </summary>
    Public Function GetAROPNFIL_V2007_HISTORICO(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String, ByVal decimales As Boolean, ByVal Historico As String, ByVal hasta1 As String) As DataTable
        Dim vSQL As String
        Dim intFila As Integer = 1
        Dim vCuenta As String = Cuenta
        Dim vCuenta1 As String = Cuenta
        Dim vRutDesde, vRutHasta As String
        Dim vLicenciaDesde, vLicenciaHasta As String
        Dim condicion1 As String = " AND ( formatcode ="

        Cuenta = Replace(Cuenta, "'", "''")
        rut = Replace(rut, "'", "''")

        ' With an empty Cuenta, the account range falls back to the configured lower and upper
        ' bounds from GetCuenta_v2007.
        If Cuenta <> "" Then
            vCuenta = "'" & Cuenta & "'"
            vCuenta1 = "'" & Cuenta & "'"
        Else
            vCuenta1 = "'" & GetCuenta_v2007("ctamayor", intFila, "") & "'"
            vCuenta = "'" & GetCuenta_v2007("ctamenor", intFila, "") & "'"

        End If

        ' Configured rut and Lictradnum defaults. "AR" narrows the rut pair and "ARR1"/"ARR2"
        ' narrow the Lictradnum pair when a rut is supplied.
        vRutDesde = "'" & GetCuenta_v2007("Rutmenor", intFila, "") & "'"
        vRutHasta = "'" & GetCuenta_v2007("Rutmayor", intFila, "") & "'"

        vLicenciaDesde = "'" & GetCuenta_v2007("Licmenor", intFila, "") & "'"
        vLicenciaHasta = "'" & GetCuenta_v2007("Licmayor", intFila, "") & "'"

        Select Case Informe
            Case "AR"

                If rut <> "" Then
                    vRutDesde = "'" & rut & "'"
                    vRutHasta = "'" & rut & "'"
                End If

            Case "ARR1", "ARR2"

                If rut <> "" Then
                    vLicenciaDesde = "'" & rut & "'"
                    vLicenciaHasta = "'" & rut & "'"
                End If

        End Select

        ACTUALIZAR_TABLA_BRANCH()
        hasta1 = Replace(hasta1, "/", "-")
        ' Argument order: 'C', lower account, upper account, desde, hasta, rut pair, Lictradnum
        ' pair. desde and hasta go in unquoted, so they must already be SQL date literals.
        vSQL = " EXEC SBO_SP_AROPNFIL_HISTORICO 'C'," & vCuenta & "," & vCuenta1 & "," & desde & "," & hasta & "," & vRutDesde & "," & vRutHasta & "," & vLicenciaDesde & "," & vLicenciaHasta
        Dim oRecordSet As New DataTable
        Try
            ' A failure is reported in a message box and the empty table is returned.
            oRecordSet = DoQueryResultDT1(vSQL)

        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetAROPNFIL_V2007_HISTORICO")
        End Try


        Return oRecordSet

    End Function

End Class
