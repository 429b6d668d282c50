Partial Public Class OBJSCORE_SQL

#Region "GetSaldoAPOPNFIL"

    ''' <summary>
    ''' Builds a single aggregated opening-balance row per group from APOPNFIL_V1, summing Doctotal
    ''' over every row dated strictly before the cut-off `al`. Informe picks the grouping and the
    ''' filters, and Criterio picks which date column is compared. The parameters `al` and
    ''' `condicion` are spliced into the SQL unquoted, so callers must pass a complete date
    ''' expression and a complete predicate. With Informe "AR", rows 100 and -40 for one account and
    ''' card give one row with DOctotal 60.
    ''' </summary>
    Function GetSaldoAPOPNFIL(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String, _
                              ByVal al As String, ByVal condicion As String) As DataTable
        Dim sSQL As String
        Dim oRs As DataTable
        ' ODBC date escape used as a fixed placeholder for the Taxdate and DocDUeDate columns of
        ' the synthetic balance row, since that row has no real document date.
        Dim default1 As String = "{d'1900-01-01'}"

        ' Only "AR", "ARR1" and "ARR2" build a statement here, and each one later appends its own
        ' GROUP BY.
        Select Case Informe
            Case "AR"
                Select Case Criterio
                    Case "D"
                        ' Criterio "D" compares Taxdate and "C" compares Refdate, both with a
                        ' strict `<`, so a row dated exactly on `al` is left out of the opening
                        ' balance. `al` is also emitted as the Refdate column, so every balance
                        ' row carries the cut-off date itself.
                        sSQL = "Select 'AP'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby,'  ' as FolioPref,0 as FolioNum," & default1 & " as Taxdate," & default1 & " as DocDUeDate,0 as dias_Pago,0 as dias_doc,'' as Edad,Cardcode,Cardname as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo,0 AS MontoDoc, sum(Doctotal) as DOctotal,0 as SysTotal, 0 as FCTotal,0 as FCTotal_ME,'' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate,FormatCode, Acctname as AcctName," & al & " as Refdate,' ' as Lictradnum" & " FROM APOPNFIL_V1 WHERE  Taxdate < " & al

                    Case "C"
                        sSQL = "Select 'AP'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby,'  ' as FolioPref,0 as FolioNum," & default1 & " as Taxdate," & default1 & " as DocDUeDate,0 as dias_Pago,0 as dias_doc,'' as Edad,Cardcode,Cardname as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo,0 AS MontoDoc,sum(Doctotal) as DOctotal,0 as SysTotal, 0 as FCTotal,0 as FCTotal_ME,'' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate,FormatCode, Acctname as AcctName," & al & " as Refdate,' ' as Lictradnum" & " FROM APOPNFIL_V1 WHERE  Refdate < " & al
                End Select

                ' Doubling single quotes keeps the value inside its quoted literal, so an input of
                ' AB'C becomes 'AB''C'.
                If Cuenta <> "" Then
                    sSQL = sSQL & " AND FormatCode = '" & Replace(Cuenta, "'", "''") & "'"
                End If
                If rut <> "" Then
                    sSQL = sSQL & " AND CardCode = '" & Replace(rut, "'", "''") & "'"
                End If
                ' condicion is raw SQL text, added after " AND " and not escaped.
                If condicion <> "" Then
                    sSQL = sSQL & " AND " & condicion
                End If

                ' The HAVING clause drops groups that net to zero. For example, a group with rows
                ' 100 and -100 produces no balance row at all.
                sSQL = sSQL & "GROUP BY FormatCode, CardCode, CardName, Acctname,Lictradnum HAVING sum(Doctotal) <> 0"

            ' The ARR variants blank out Cardcode and CardName and group only by account and
            ' Lictradnum. As a result, balances of different cards that share a Lictradnum fold
            ' into one row.
            Case "ARR1"
                Select Case Criterio
                    Case "D"
                        sSQL = "Select 'AP'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby,'  ' as FolioPref,0 as FolioNum," & default1 & " as Taxdate," & default1 & " as DocDUeDate,0 as dias_Pago,0 as dias_doc,'' as Edad,' ' as Cardcode,' ' as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo,0 AS MontoDoc,sum(Doctotal) as DOctotal,0 as SysTotal, 0 as FCTotal,0 as FCTotal_ME,'' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate,FormatCode, Acctname as AcctName," & al & " as Refdate, Lictradnum as Lictradnum" & " FROM APOPNFIL_V1 WHERE  Taxdate < " & al

                    Case "C"
                        sSQL = "Select 'AP'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby,'  ' as FolioPref,0 as FolioNum," & default1 & " as Taxdate," & default1 & " as DocDUeDate,0 as dias_Pago,0 as dias_doc,'' as Edad,' ' as Cardcode,' ' as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo,0 AS MontoDoc,sum(Doctotal) as DOctotal,0 as SysTotal, 0 as FCTotal,0 as FCTotal_ME,'' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate,FormatCode, Acctname as AcctName," & al & " as Refdate, Lictradnum as Lictradnum" & " FROM APOPNFIL_V1 WHERE  Refdate < " & al
                End Select

                ' In this branch `rut` is matched against Lictradnum, not CardCode.
                If rut <> "" Then
                    sSQL = sSQL & " AND Lictradnum = '" & Replace(rut, "'", "''") & "'"
                End If
                ' Unlike the other branches, condicion is appended here with no " AND ". The
                ' caller's text must therefore start with its own connector, for example " AND
                ' GroupCode = 1".
                If condicion <> "" Then
                    sSQL = sSQL & condicion
                End If

                sSQL = sSQL & "GROUP BY FormatCode, Acctname,Lictradnum HAVING sum(Doctotal) <> 0"

            Case "ARR2"
                Select Case Criterio
                    Case "D"
                        sSQL = "Select 'AP'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby,'  ' as FolioPref,0 as FolioNum," & default1 & " as Taxdate," & default1 & " as DocDUeDate,0 as dias_Pago,0 as dias_doc,'' as Edad,' ' as Cardcode,' ' as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo,0 AS MontoDoc,sum(Doctotal) as DOctotal,  0 as SysTotal, 0 as FCTotal,0 as FCTotal_ME,'' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate,FormatCode, Acctname as AcctName," & al & " as Refdate, Lictradnum as Lictradnum" & " FROM APOPNFIL_V1 WHERE  Taxdate < " & al

                    Case "C"
                        sSQL = "Select 'AP'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby,'  ' as FolioPref,0 as FolioNum," & default1 & " as Taxdate," & default1 & " as DocDUeDate,0 as dias_Pago,0 as dias_doc,'' as Edad,' ' as Cardcode,' ' as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo,0 AS MontoDoc,sum(Doctotal) as DOctotal,  0 as SysTotal, 0 as FCTotal,0 as FCTotal_ME,'' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate,FormatCode, Acctname as AcctName," & al & " as Refdate, Lictradnum as Lictradnum" & " FROM APOPNFIL_V1 WHERE  Refdate < " & al
                End Select

                If rut <> "" Then
                    sSQL = sSQL & " AND Lictradnum = '" & Replace(rut, "'", "''") & "'"
                End If
                If condicion <> "" Then
                    sSQL = sSQL & " AND " & condicion
                End If

                ' This grouping and HAVING rule are the same as in ARR1. The only difference
                ' between the two branches is how condicion is joined.
                sSQL = sSQL & "GROUP BY FormatCode, Acctname,Lictradnum HAVING sum(Doctotal) <> 0"

        End Select

        ' The table is created before the query runs. If DoQueryResultDT throws, the caller gets
        ' this empty table after the message box instead of an exception.
        oRs = New DataTable
        Try
            oRs = DoQueryResultDT(sSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetSaldoAPOPNFIL")
        End Try

        GetSaldoAPOPNFIL = oRs

    End Function

#End Region

#Region "GetAPOPNFIL"
    ''' <summary>
    ''' Returns the raw detail rows of APOPNFIL_V1 within an inclusive date range. Criterio chooses
    ''' Taxdate ("D") or Refdate ("C"), and Informe chooses which extra filters apply. desde and
    ''' hasta are inserted unquoted, so they must already be valid SQL date expressions.
    ''' </summary>
    Function GetAPOPNFIL(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String, _
                                                            ByVal desde As String, ByVal hasta As String, ByVal condicion As String) As DataTable
        Dim sSQL As String
        Dim oRs As DataTable
        Select Case Criterio
            Case "D"
                ' BETWEEN includes both ends, so rows dated exactly on desde or hasta are
                ' returned. This complements GetSaldoAPOPNFIL, which keeps only rows strictly
                ' before its cut-off.
                sSQL = "Select * FROM APOPNFIL_V1 WHERE  Taxdate BETWEEN " & desde & " and " & hasta
            Case "C"
                sSQL = "Select * FROM APOPNFIL_V1 WHERE  Refdate BETWEEN " & desde & " and " & hasta
        End Select

        ' The filtering rules per Informe mirror those of GetSaldoAPOPNFIL. "AR" filters on
        ' account and CardCode, while "ARR1" and "ARR2" filter on Lictradnum.
        Select Case Informe
            Case "AR" 'Ap
                If Cuenta <> "" Then
                    sSQL = sSQL & " AND FormatCode = '" & Replace(Cuenta, "'", "''") & "'"
                End If
                If rut <> "" Then
                    sSQL = sSQL & " AND Cardcode = '" & Replace(rut, "'", "''") & "'"
                End If
                If condicion <> "" Then
                    sSQL = sSQL & " AND " & condicion
                End If

            Case "ARR1"
                If rut <> "" Then
                    sSQL = sSQL & " AND Lictradnum = '" & Replace(rut, "'", "''") & "'"
                End If
                ' As in the balance query, ARR1 appends condicion with no leading " AND ".
                If condicion <> "" Then
                    sSQL = sSQL & condicion
                End If

            Case "ARR2"
                If rut <> "" Then
                    sSQL = sSQL & " AND Lictradnum = '" & Replace(rut, "'", "''") & "'"
                End If
                If condicion <> "" Then
                    sSQL = sSQL & " AND " & condicion
                End If

        End Select

        oRs = New DataTable
        Try
            oRs = DoQueryResultDT(sSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetAPOPNFIL")
        End Try

        GetAPOPNFIL = oRs

    End Function

    ''' <summary>
    ''' Runs the stored procedure SBO_SP_AROPNFIL_HISTORICO with ranges for account, RUT and
    ''' Lictradnum. When a filter value is empty, its range is read from GetCuenta_v2007 with
    ''' configuration 1. When a value is given, both ends of that range collapse to it. desde and
    ''' hasta pass through unquoted as SQL literals.
    ''' </summary>
    Function GetAPOPNFIL_V2007_HISTORICO(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String, _
                                                           ByVal desde As String, ByVal hasta As String, ByVal condicion As String, _
                                                           ByVal decimales As Boolean, ByVal Historico As String, _
                                                           ByVal hasta1 As String) As DataTable
        Dim sSQL As String
        Dim oRs As DataTable
        ' A single configuration number is used for every GetCuenta_v2007 lookup below.
        Dim cfg As Integer = 1
        Dim cta_desde As String = Cuenta
        Dim cta_hasta As String = Cuenta
        ' A given account narrows the range to that one account, with both bounds equal and
        ' quote-escaped. An empty account uses the configured "ctamenor".."ctamayor" span. The
        ' configured values are wrapped in quotes but are not escaped.
        If Cuenta <> "" Then
            cta_desde = "'" & Replace(Cuenta, "'", "''") & "'"
            cta_hasta = "'" & Replace(Cuenta, "'", "''") & "'"
        Else
            cta_hasta = "'" & GetCuenta_v2007("ctamayor", cfg, "") & "'"
            cta_desde = "'" & GetCuenta_v2007("ctamenor", cfg, "") & "'"
        End If
        ' RUT and Lictradnum bounds always start from the configured spans. Only the switch below
        ' can narrow them.
        Dim rut_desde As String = "'" & GetCuenta_v2007("Rutmenor", cfg, "") & "'"
        Dim rut_hasta As String = "'" & GetCuenta_v2007("Rutmayor", cfg, "") & "'"

        Dim lic_desde As String = "'" & GetCuenta_v2007("Licmenor", cfg, "") & "'"
        Dim lic_hasta As String = "'" & GetCuenta_v2007("Licmayor", cfg, "") & "'"

        ' Informe "AP" applies `rut` to the RUT range, while "APR1" and "APR2" apply it to the
        ' Lictradnum range. For example, with Informe "APR1" and rut "123", lic_desde and
        ' lic_hasta both become '123' and the RUT range stays configured. Any other Informe leaves
        ' all ranges at their configured values.
        Select Case Informe
            Case "AP"
                If rut <> "" Then
                    rut_desde = "'" & Replace(rut, "'", "''") & "'"
                    rut_hasta = "'" & Replace(rut, "'", "''") & "'"
                End If
            Case "APR1", "APR2"
                If rut <> "" Then
                    lic_desde = "'" & Replace(rut, "'", "''") & "'"
                    lic_hasta = "'" & Replace(rut, "'", "''") & "'"
                End If
        End Select

        hasta1 = Replace(hasta1, "/", "-")

        ' The arguments are positional: 'S', account from/to, desde, hasta, RUT from/to and
        ' Lictradnum from/to. Their order must match the procedure's parameter list.
        sSQL = " EXEC SBO_SP_AROPNFIL_HISTORICO 'S'," & cta_desde & "," & cta_hasta & "," & desde & "," & hasta & "," & rut_desde & "," & rut_hasta & "," & lic_desde & "," & lic_hasta

        oRs = New DataTable
        Try
            ' This query goes through DoQueryResultDT1, while the other methods here use
            ' DoQueryResultDT. On failure it still returns the empty table created just above.
            oRs = DoQueryResultDT1(sSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetAPOPNFIL_V2007_HISTORICO")
        End Try
        GetAPOPNFIL_V2007_HISTORICO = oRs
    End Function

#End Region

#Region "GetSaldoAROPNFIL"

    ''' <summary>
    ''' Receivable counterpart of GetSaldoAPOPNFIL, reading AROPNFIL_V1 and tagging rows with Modulo
    ''' 'AR'. The AP query has MontoDoc and FCTotal_ME, but this one does not. Its thirty columns
    ''' follow the same order as GetAROPNFIL's explicit projection, so balance rows and detail rows
    ''' line up column by column.
    ''' </summary>
    Function GetSaldoAROPNFIL(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, _
                                ByVal rut As String, ByVal al As String, ByVal condicion As String, _
                                ByVal version_bd_2007 As Boolean) As DataTable
        Dim sSQL As String
        Dim oRs As DataTable
        Dim default1 As String = "{d'1900-01-01'}"
        Dim Saldos_Ok As String = " AND (BalDueDeb <> 0 OR BalDueCred <> 0 or BalFcDeb <> 0 or BalFcD) "
        Select Case Informe

            Case "AR"
                Select Case Criterio
                    Case "D"
                        sSQL = "Select 'AR'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby,'  ' as FolioPref,0 as FolioNum," & default1 & " as Taxdate," & default1 & " as DocDUeDate,0 as dias_Pago,0 as dias_doc,'' as Edad,Cardcode,Cardname as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo,sum(Doctotal) as DOctotal,0 as SysTotal, 0 as FCTotal,'' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate,FormatCode,Acctname as AcctName," & al & " as Refdate, ' ' as Lictradnum " & " FROM AROPNFIL_V1 WHERE  Taxdate < " & al
                    Case "C"
                        sSQL = "Select 'AR'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby,'  ' as FolioPref,0 as FolioNum," & default1 & " as Taxdate," & default1 & " as DocDUeDate,0 as dias_Pago,0 as dias_doc,'' as Edad,Cardcode,Cardname as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo,sum(Doctotal) as DOctotal,0 as SysTotal, 0 as FCTotal,'' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate,FormatCode,Acctname as AcctName," & al & " as Refdate, ' ' as Lictradnum " & " FROM AROPNFIL_V1 WHERE  Refdate < " & al
                End Select

                ' When version_bd_2007 is True, the balance counts only rows whose MthDate is
                ' null. When it is False, matched and unmatched rows are summed alike.
                If version_bd_2007 Then
                    sSQL = sSQL & " AND MthDate is null "
                End If

                If Cuenta <> "" Then
                    sSQL = sSQL & " AND FormatCode = '" & Replace(Cuenta, "'", "''") & "'"
                End If
                If rut <> "" Then
                    sSQL = sSQL & " AND CardCode = '" & Replace(rut, "'", "''") & "'"
                End If
                If condicion <> "" Then
                    sSQL = sSQL & " AND " & condicion
                End If

                ' Each group yields one 'Saldo Inicial' row with its net Doctotal, and zero nets
                ' are dropped by the HAVING clause.
                sSQL = sSQL & "GROUP BY FormatCode, CardCode, CardName, Acctname, Lictradnum HAVING sum(Doctotal) <> 0"

            ' The same MthDate rule as the AR branch applies here. Card columns are blanked, and
            ' grouping is by account and Lictradnum.
            Case "ARR1"
                Select Case Criterio
                    Case "D"
                        sSQL = "Select 'AR'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby,'  ' as FolioPref,0 as FolioNum," & default1 & " as Taxdate," & default1 & " as DocDUeDate,0 as dias_Pago,0 as dias_doc,'' as Edad,' ' as Cardcode,' ' as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo,sum(Doctotal) as DOctotal,0 as SysTotal, 0 as FCTotal,'' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate,FormatCode,Acctname as AcctName," & al & " as Refdate, Lictradnum as Lictradnum " & " FROM AROPNFIL_V1 WHERE  Taxdate < " & al
                    Case "C"
                        sSQL = "Select 'AR'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby,'  ' as FolioPref,0 as FolioNum," & default1 & " as Taxdate," & default1 & " as DocDUeDate,0 as dias_Pago,0 as dias_doc,'' as Edad,' ' as Cardcode,' ' as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo,sum(Doctotal) as DOctotal,0 as SysTotal, 0 as FCTotal,'' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate,FormatCode,Acctname as AcctName," & al & " as Refdate, Lictradnum as Lictradnum " & " FROM AROPNFIL_V1 WHERE  Refdate < " & al
                End Select

                If version_bd_2007 Then
                    sSQL = sSQL & " AND MthDate is null "
                End If

                If rut <> "" Then
                    sSQL = sSQL & " AND Lictradnum = '" & Replace(rut, "'", "''") & "'"
                End If
                If condicion <> "" Then
                    ' condicion is appended with no " AND ", so the caller's text must supply the
                    ' connector.
                    sSQL = sSQL & condicion
                End If

                sSQL = sSQL & " GROUP BY FormatCode, Acctname, Lictradnum HAVING sum(Doctotal) <> 0"

            Case "ARR2"
                Select Case Criterio
                    Case "D"
                        sSQL = "Select 'AR'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby,'  ' as FolioPref,0 as FolioNum," & default1 & " as Taxdate," & default1 & " as DocDUeDate,0 as dias_Pago,0 as dias_doc,'' as Edad,' ' as Cardcode,' ' as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo,sum(Doctotal) as DOctotal,0 as SysTotal, 0 as FCTotal,'' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate,FormatCode,Acctname as AcctName," & al & " as Refdate, Lictradnum as Lictradnum " & " FROM AROPNFIL_V1 WHERE  Taxdate < " & al
                    Case "C"
                        sSQL = "Select 'AR'as Modulo,'aSaldo' as Tipo,0 as IntrnMatch,0 as TransType,0 as TransID,0 as Docnum,0 as createdby,'  ' as FolioPref,0 as FolioNum," & default1 & " as Taxdate," & default1 & " as DocDUeDate,0 as dias_Pago,0 as dias_doc,'' as Edad,' ' as Cardcode,' ' as CardName, 0 as GroupCode,'' as GroupName,'Saldo Inicial' as memo,sum(Doctotal) as DOctotal,0 as SysTotal, 0 as FCTotal,'' as DocCur,'' as MainCurncy,'' as SysCurrncy,0 as Docrate,FormatCode,Acctname as AcctName," & al & " as Refdate, Lictradnum as Lictradnum " & " FROM AROPNFIL_V1 WHERE  Refdate < " & al
                End Select

                If version_bd_2007 Then
                    sSQL = sSQL & " AND MthDate is null "
                End If

                If rut <> "" Then
                    sSQL = sSQL & " AND Lictradnum = '" & Replace(rut, "'", "''") & "'"
                End If
                If condicion <> "" Then
                    sSQL = sSQL & " AND " & condicion
                End If

                ' This branch matches ARR1 except that condicion is joined with " AND ".
                sSQL = sSQL & " GROUP BY FormatCode, Acctname, Lictradnum HAVING sum(Doctotal) <> 0 "
        End Select

        ' On a query error the message is shown and an empty table is returned.
        oRs = New DataTable
        Try
            oRs = DoQueryResultDT(sSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetSaldoAROPNFI")
        End Try

        GetSaldoAROPNFIL = oRs

    End Function

#End Region

#Region "GetAROPNFIL"
    ''' <summary>
    ''' Returns receivable detail rows over an inclusive date range, with the same Criterio and
    ''' Informe rules as GetAPOPNFIL. It lists the columns explicitly so they match the balance row
    ''' from GetSaldoAROPNFIL. decimales controls whether DocTotal is rounded to whole units.
    ''' </summary>
    Function GetAROPNFIL(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String, _
                                                            ByVal desde As String, ByVal hasta As String, ByVal condicion As String, ByVal decimales As Boolean) As DataTable
        Dim sSQL As String
        Dim oRs As DataTable
        Select Case Criterio
            Case "D"
                ' When decimales is False, DocTotal is ROUND(doctotal,0) under the same column
                ' name, so 1234.5 becomes 1235 and 1234.4 becomes 1234. The other amount columns
                ' are never rounded.
                If Not decimales Then
                    sSQL = "Select Modulo, Tipo, IntrnMatch, TransType, TransID, Docnum, createdby, FolioPref, FolioNum, Taxdate, DocDUeDate, dias_Pago, dias_doc, Edad, Cardcode, CardName, GroupCOde, GroupName, memo, " _
                    & "round(doctotal,0) as DocTotal, SysTotal, FCTotal, Doccur, MainCurncy, SysCurrncy, DocRate, " _
                    & "FormatCode, AcctName, Refdate, Lictradnum " _
                    & "FROM AROPNFIL_V1 WHERE  TaxDate BETWEEN " & desde & " and " & hasta
                Else
                    sSQL = "Select Modulo, Tipo, IntrnMatch, TransType, TransID, Docnum, createdby, FolioPref, FolioNum, Taxdate, DocDUeDate, dias_Pago, dias_doc, Edad, Cardcode, CardName, GroupCOde, GroupName, memo, " _
                    & "DocTotal, SysTotal, FCTotal, Doccur, MainCurncy, SysCurrncy, DocRate, " _
                    & "FormatCode, AcctName, Refdate, Lictradnum " _
                    & "FROM AROPNFIL_V1 WHERE  TaxDate BETWEEN " & desde & " and " & hasta
                End If

            Case "C"
                If Not decimales Then
                    sSQL = "Select Modulo, Tipo, IntrnMatch, TransType, TransID, Docnum, createdby, FolioPref, FolioNum, Taxdate, " _
                    & "DocDUeDate, dias_Pago, dias_doc, Edad, Cardcode, CardName, GroupCOde, GroupName, memo, " _
                    & "round(doctotal,0) as DocTotal, SysTotal, FCTotal, Doccur, MainCurncy, SysCurrncy, DocRate, " _
                    & "FormatCode, AcctName, Refdate, Lictradnum " _
                    & "FROM AROPNFIL_V1 WHERE  Refdate BETWEEN " & desde & " and " & hasta
                Else
                    sSQL = "Select Modulo, Tipo, IntrnMatch, TransType, TransID, Docnum, createdby, FolioPref, FolioNum, Taxdate, " _
                    & "DocDUeDate, dias_Pago, dias_doc, Edad, Cardcode, CardName, GroupCOde, GroupName, memo, " _
                    & "DocTotal, SysTotal, FCTotal, Doccur, MainCurncy, SysCurrncy, DocRate, " _
                    & "FormatCode, AcctName, Refdate, Lictradnum " _
                    & "FROM AROPNFIL_V1 WHERE  Refdate BETWEEN " & desde & " and " & hasta
                End If

        End Select

        ' Informe "AR" filters on account and CardCode, while "ARR1" and "ARR2" match `rut`
        ' against Lictradnum.
        Select Case Informe
            Case "AR" 'Ar
                If Cuenta <> "" Then
                    sSQL = sSQL & " AND FormatCode = '" & Replace(Cuenta, "'", "''") & "'"
                End If
                If rut <> "" Then
                    sSQL = sSQL & " AND CardCode = '" & Replace(rut, "'", "''") & "'"
                End If
                If condicion <> "" Then
                    sSQL = sSQL & " AND " & condicion
                End If

            Case "ARR1"

                If rut <> "" Then
                    sSQL = sSQL & " AND Lictradnum = '" & Replace(rut, "'", "''") & "'"
                End If
                If condicion <> "" Then
                    ' ARR1 again appends condicion without a leading " AND ".
                    sSQL = sSQL & condicion
                End If

            Case "ARR2"

                If rut <> "" Then
                    sSQL = sSQL & " AND Lictradnum = '" & Replace(rut, "'", "''") & "'"
                End If
                If condicion <> "" Then
                    sSQL = sSQL & " AND " & condicion
                End If
        End Select

        oRs = New DataTable
        Try
            oRs = DoQueryResultDT(sSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetAROPNFIL")
        End Try

        GetAROPNFIL = oRs

    End Function
#End Region

#Region "GetConsolidado"
    Function GetConsolidado(ByVal ano As Integer) As DataTable

        ' Eventos.Branch is read here when the string is built, which is before
        ' ACTUALIZAR_TABLA_BRANCH runs. Any branch value that call sets is not seen by this query.
        Dim sSQL As String = "Select * FROM [@ZHON1] WHERE U_ano = " & ano & " AND U_BPLId = " & Eventos.Branch & " ORDER BY U_Rut "

        Call ACTUALIZAR_TABLA_BRANCH()

        Dim oRs As New DataTable
        Try
            oRs = DoQueryResultDT(sSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConsolidado")
        End Try

        GetConsolidado = oRs

    End Function
#End Region

#Region "GetCertificados"
    ''' <summary>
    ''' Returns rows of dbo.Certificados. An empty condicion means every row with no ORDER BY.
    ''' Otherwise condicion is raw SQL placed after WHERE, and the rows are ordered by rut and then
    ''' mes.
    ''' </summary>
    Function GetCertificados(ByVal condicion As String) As DataTable
        Dim sSQL As String

        If condicion = "" Then
            sSQL = "Select * from dbo.Certificados"
        Else
            sSQL = "Select * from dbo.Certificados WHERE " & condicion & " order by rut, mes"
        End If

        ' ACTUALIZAR_TABLA_BRANCH runs after the statement is built and before it is executed.
        Call ACTUALIZAR_TABLA_BRANCH()

        Dim oRs As New DataTable
        Try
            oRs = DoQueryResultDT(sSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetCertificados")
        End Try

        GetCertificados = oRs

    End Function

#End Region

#Region "Libro de Boletas Tradicional"

    ''' <summary>
    ''' Builds the boleta book for a date range from Libro_Boletas_Resumen, ordered by TIPO and then
    ''' FECHA. desde and hasta are spliced unquoted as SQL date expressions. It returns an empty
    ''' table without querying when GetTaxCodes finds no code flagged U_lv_fg = 'Y'.
    ''' </summary>
    Public Function GetBoletas(ByVal desde As String, ByVal hasta As String) As DataTable
        Dim sSQL As String
        Dim rs_boletas As New DataTable
        ' This check is loaded first, but it is evaluated only after the SELECT text has been
        ' built.
        Dim oTaxCodes As DataTable = GetTaxCodes("U_lv_fg = 'Y'")
        Dim oColNames As New DataTable
        Dim i As Integer
        Dim sNulo As String = GetINdicadorNulo()

        ' The view's column names are read from information_schema in ordinal order, so the SELECT
        ' list follows the view's own column order. This lookup is outside any Try, so its errors
        ' reach the caller.
        sSQL = "select Column_NAme from information_schema.columns where TABLE_NAME = 'Libro_Boletas_Resumen' order by ORDINAL_POSITION "
        oColNames = DoQueryResultDT(sSQL)

        Try
            sSQL = "SELECT "
            ' Column names are joined with commas. For example, columns FECHA, TIPO and TOTAL
            ' produce "SELECT FECHA ,TIPO ,TOTAL ".
            For i = 0 To oColNames.Rows.Count - 1
                If i = 0 Then
                    sSQL = sSQL & oColNames.Rows(i).Item(0).ToString & " "
                Else
                    sSQL = sSQL & "," & oColNames.Rows(i).Item(0).ToString & " "
                End If
            Next

            ' BETWEEN includes both desde and hasta. Ordering by TIPO first groups all rows of one
            ' type together, in date order.
            sSQL = sSQL & "from Libro_Boletas_Resumen where FECHA BETWEEN " & desde & " and " & hasta & " ORDER BY TIPO,FECHA"
            oColNames = Nothing
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try


        ' When no tax code is flagged, the user is told and the empty rs_boletas is returned.
        ' Neither ACTUALIZAR_TABLA_BRANCH nor the query runs in that case.
        If oTaxCodes.Rows.Count = 0 Then
            MessageBox.Show("No Existe Codigo Asignado para Ventas", "En ZTAX", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return rs_boletas
        End If

        Call ACTUALIZAR_TABLA_BRANCH()

        Try
            ' This call uses DoQueryResultDT1, and on failure rs_boletas stays the empty table
            ' declared at the top.
            rs_boletas = DoQueryResultDT1(sSQL)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetBoletas")
        End Try

        GetBoletas = rs_boletas

    End Function

#End Region


End Class
