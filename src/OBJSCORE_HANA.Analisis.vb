Partial Public Class OBJSCORE_HANA

    Public Function GetZLIB(ByVal año As Integer, ByVal Cuenta As String) As DataTable
        Dim sql As String
        ' An empty Cuenta drops the account predicate, so every account of the year is returned.
        ' Apostrophes in Cuenta are doubled, so an account such as O'1 becomes 'O''1'. año is an
        ' Integer and is concatenated without quotes.
        If Cuenta <> "" Then
            sql = "SELECT Z.* " +
                          "FROM """ + Generales.BaseHANA + """.""@ZLIB1"" Z " +
                          " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" " +
                                                    "FROM """ + Generales.BaseHANA + """.""@ZBPL1"") ZB1 " +
                                                    "ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1)  THEN (-1) ELSE Z.""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) " +
                                    "JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + """.""@ZBPL2"") ZB2 " +
                                    "ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " +
                                    " WHERE Z.""U_ano"" = " & año & " And Z.""U_Cuenta"" = '" & Replace(Cuenta, "'", "''") & "' " +
                                    "ORDER BY Z.""U_ano"", Z.""U_Cuenta"", Z.""U_Dt"", Z.""U_Seq"", Z.""U_AcctCode"", Z.""U_Docum"" "
        Else
            ' Same query without the account predicate. The ordering matches the other branch, so
            ' callers see rows sorted by year, account, date, sequence, account code and document
            ' either way.
            sql = "SELECT Z.* " +
                          "FROM """ + Generales.BaseHANA + """.""@ZLIB1"" Z " +
                          " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" " +
                                                    "FROM """ + Generales.BaseHANA + """.""@ZBPL1"") ZB1 " +
                                                    "ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1)  THEN (-1) ELSE Z.""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) " +
                                    "JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + """.""@ZBPL2"") ZB2 " +
                                    "ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " +
                                    "WHERE Z.""U_ano"" = " & año & " " +
                                    "ORDER BY Z.""U_ano"", Z.""U_Cuenta"", Z.""U_Dt"", Z.""U_Seq"", Z.""U_AcctCode"", Z.""U_Docum"" "
        End If
        ' If DoQueryResultDT throws, the assignment never happens. The caller then receives this
        ' new, column-less DataTable after the message box, not an exception.
        Dim DTZLIB As New DataTable
        Try
            DTZLIB = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZLIB")
        End Try
        Return DTZLIB
    End Function

    ''' <summary>
    ''' Cumulative balances per account and branch from BALANCE8 for every month up to and including
    ''' mes. For example, mes = 3 adds up all rows with mes &lt;= 3 of that year. Only TIPO 1, 2 and
    ''' 3 are counted. Accounts are matched to OACT through FormatCode.
    ''' </summary>
    Public Function GetSaldosGL(ByVal ano As Integer, ByVal mes As Integer, ByVal tipoLibro As String) As DataTable
        Dim CondTipo As String = ""
        ' Only "TR" and "IF" set a book filter. Any other tipoLibro leaves CondTipo empty, so the
        ' WHERE starts directly with the month test and all books are summed. 02CM is included
        ' under both codes.
        Select Case tipoLibro
            Case "TR"
                CondTipo = "(B.""LIBRO"" = '01TR' OR B.""LIBRO"" = '02CM') AND"
            Case "IF"
                CondTipo = "(B.""LIBRO"" = '03IF' OR B.""LIBRO"" = '02CM') AND"
        End Select
        ' A null BPLId is reported as -1, matching the -1 convention used by the branch join. The
        ' HAVING clause removes accounts whose debits and credits cancel out exactly.
        Dim sql As String = "SELECT B.""ano"", B.""cuenta"", O.""AcctCode"", O.""AcctName"", O.""LocManTran"" AS ""Analisis"", " +
                                "SUM(""debitos"") AS ""debitos"", SUM(""creditos"") AS ""creditos"", SUM(""debitos"" - ""creditos"") AS ""Saldo"", " +
                                "IFNULL(B.""BPLId"",-1) AS ""BPLId"" " +
                                "FROM """ + Generales.BaseHANA + """.""BALANCE8"" B " +
                                " JOIN """ + Generales.BaseHANA + """.""OACT"" O ON B.""cuenta"" = O.""FormatCode"" " +
                                " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" " +
                                                    "FROM """ + Generales.BaseHANA + """.""@ZBPL1"") ZB1 " +
                                                    "ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1)  THEN (-1) ELSE B.""BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) " +
                                    "JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + """.""@ZBPL2"") ZB2 " +
                                    "ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " +
                                    " WHERE " + CondTipo + " ""mes"" " & " <= " & mes & " And ""ano"" = " & ano & "  And ""TIPO"" IN ('1','2','3') " +
                                    "GROUP BY B.""ano"",B.""cuenta"",O.""AcctCode"",O.""AcctName"",O.""LocManTran"", B.""BPLId"" " +
                                    " HAVING SUM(""debitos"" - ""creditos"") <> 0 "
        ACTUALIZAR_TABLA_BRANCH()
        Dim DTSA As New DataTable
        Try
            DTSA = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetSaldosGL")
        End Try
        Return DTSA
    End Function

    ''' <summary>
    ''' Inventory balance per warehouse, item and stock account, built in three steps on the same
    ''' connection. #T1 holds everything posted before desde. #T2 holds the movements from desde to
    ''' hasta inclusive. The final SELECT unions and regroups both, and then both tables are
    ''' dropped. desde and hasta are inserted verbatim, so the caller must pass them in a form HANA
    ''' accepts as a literal.
    ''' </summary>
    Public Function GetSaldosIM(ByVal ano As Integer, ByVal desde As String, ByVal hasta As String) As DataTable
        ' The RIGHT JOIN to @ZLIB1 ties the KARDEX account to GL entries of the given year. The
        ' WHERE on K.FechaCont then discards unmatched @ZLIB1 rows, whose K columns are null. So
        ' only KARDEX rows whose InvntAct appears there survive. CostoUnit divides by 1 when the
        ' quantity nets to zero: Saldo 500 with 0 units gives 500, while 1000 over 4 units gives
        ' 250.
        Dim sql As String = " CREATE local temporary table """ + Generales.BaseHANA + """.#""T1"" AS " +
                            "(SELECT K.""Bodega"",K.""Articulo"",K.""InvntAct"" AS ""StockAct"", " +
                            "SUM(K.""Cantidad"") AS ""SaldoUnidades"",  " +
                            "SUM(K.""TransValue"") AS ""Saldo"", " +
                            "SUM(K.""TransValue"") / CASE WHEN SUM(K.""Cantidad"") = 0 THEN 1 " +
                                                "ELSE SUM(K.""Cantidad"") END AS ""CostoUnit"" " +
                            "FROM """ + Generales.BaseHANA + """.""KARDEX"" K " +
                            "RIGHT JOIN """ + Generales.BaseHANA + """.""@ZLIB1"" L " +
                            "ON L.""U_AcctCode"" = K.""InvntAct"" AND  L.""U_PkgID"" = 'GL' AND L.""U_ano"" = " & ano & " " +
                            "WHERE K.""FechaCont"" < " & desde & " GROUP BY K.""Bodega"",K.""Articulo"",K.""InvntAct"" " +
                            "HAVING SUM(K.""TransValue"") <> 0 ORDER BY K.""InvntAct"", K.""Articulo"", K.""Bodega"" )"
        ' There is no Catch here, so a failed CREATE propagates once the recordset is released,
        ' and the later steps do not run. HANA local temporary tables belong to the session that
        ' created them, so every step must go through Eventos.diCnn.
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(sql)
        Finally
            LiberarObjetos(oRss)
        End Try

        ' Same aggregation as #T1, limited to the period. Because the two date ranges do not
        ' overlap, no KARDEX row is counted in both tables.
        sql = "CREATE local temporary table """ + Generales.BaseHANA + """.#""T2"" AS " +
                            "(SELECT K.""Bodega"",K.""Articulo"",K.""InvntAct"" AS ""StockAct"", " +
                            "SUM(K.""Cantidad"") AS ""SaldoUnidades"",  " +
                            "SUM(K.""TransValue"") AS ""Saldo"", " +
                            "SUM(K.""TransValue"") / CASE WHEN SUM(K.""Cantidad"") = 0 THEN 1 " +
                                                "ELSE SUM(K.""Cantidad"") END AS ""CostoUnit"" " +
                            "FROM """ + Generales.BaseHANA + """.""KARDEX"" K " +
                            "RIGHT JOIN """ + Generales.BaseHANA + """.""@ZLIB1"" L ON L.""U_AcctCode"" = K.""InvntAct"" " +
                                "AND  L.""U_PkgID"" = 'GL' AND L.""U_ano"" = " & ano & " " +
                            "WHERE K.""FechaCont"" >= " & desde & " AND K.""FechaCont"" <= " & hasta & " GROUP BY K.""Bodega"",K.""Articulo"",K.""InvntAct"" " +
                            "HAVING SUM(K.""TransValue"") <> 0 ORDER BY K.""InvntAct"", K.""Articulo"", K.""Bodega"" )"
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(sql)
        Finally
            LiberarObjetos(oRss)
        End Try

        ' Merges opening and period figures per item. For example, an opening of 10 units worth
        ' 1000 plus a period of 5 units worth 600 gives 15 units, 1600, and COSTOUNIT 1600 / 15 ≈
        ' 106.67. The IFNULLs make an item missing from one table count as zero there. Items whose
        ' combined value nets to zero are dropped.
        sql = " SELECT A.""Bodega"", A.""Articulo"", A.""StockAct"", " +
            "SUM(IFNULL(A.""SaldoUnidades"",0)) AS ""SaldoUnidades"", " +
            "SUM(IFNULL(A.""Saldo"",0)) AS ""Saldo"", " +
            "SUM(IFNULL(A.""Saldo"",0)) / CASE WHEN SUM(IFNULL(A.""SaldoUnidades"", 0))= 0 THEN 1 " +
                                "ELSE SUM(IFNULL(A.""SaldoUnidades"",0)) END AS ""COSTOUNIT"" " +
            "FROM (SELECT * FROM """ + Generales.BaseHANA + """.""#T1"" UNION ALL SELECT * FROM """ + Generales.BaseHANA + """.""#T2"" ) AS A " +
            "GROUP BY A.""Bodega"", A.""Articulo"", A.""StockAct"" " +
            "HAVING SUM(IFNULL(A.""Saldo"",0)) <> 0 "
        ' The final query's errors are caught below, so execution always reaches the DROP
        ' statements after this point.
        ACTUALIZAR_TABLA_BRANCH()
        Dim DTSA As New DataTable
        Try
            DTSA = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetSaldosIM")
        End Try
        ' The temp tables are dropped even when the final query failed. A later call in the same
        ' session would otherwise hit an existing #T1 on CREATE. Errors from the drops are
        ' ignored, so the result is still returned.
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery("DROP TABLE """ + Generales.BaseHANA + """.""#T1""")
            oRss.DoQuery("DROP TABLE """ + Generales.BaseHANA + """.""#T2""")
        Catch ex As Exception
        Finally
            LiberarObjetos(oRss)
        End Try
        Return DTSA
    End Function

    Public Function GetCuentasAnalisis(ByVal Condicion As String) As DataTable
        Dim sql As String
        If Condicion <> "" Then
            sql = "SELECT Z.* " +
                        "FROM """ + Generales.BaseHANA + """.""@ZLIB1"" Z " +
                        " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" " +
                                                  "FROM """ + Generales.BaseHANA + """.""@ZBPL1"") ZB1 " +
                                                  "ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1)  THEN (-1) ELSE Z.""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) " +
                                  "JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + """.""@ZBPL2"") ZB2 " +
                                  "ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " +
                                  " WHERE " & Condicion +
                                  " ORDER BY Z.""U_ano"", Z.""U_Cuenta"", Z.""U_AcctCode"", Z.""U_Docum"", Z.""U_Dt"", Z.""U_Seq"" "
        Else
            sql = "SELECT Z.* " +
                        "FROM """ + Generales.BaseHANA + """.""@ZLIB1"" Z " +
                        " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" " +
                                                  "FROM """ + Generales.BaseHANA + """.""@ZBPL1"") ZB1 " +
                                                  "ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1)  THEN (-1) ELSE Z.""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) " +
                                  "JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + """.""@ZBPL2"") ZB2 " +
                                  "ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " +
                                  " ORDER BY Z.""U_ano"", Z.""U_Cuenta"", Z.""U_AcctCode"", Z.""U_Docum"", Z.""U_Dt"", Z.""U_Seq"" "
        End If
        Dim Resultado As New DataTable
        Try
            Resultado = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetCuentasAnalisis")
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Applies the same branch and user filter to JDT1, using its U_BPLId column. JDT1 has no
    ''' alias, so Condicion must qualify columns as "JDT1". SELECT * returns the JDT1 columns
    ''' followed by the ZB1 and ZB2 columns.
    ''' </summary>
    Public Function GetJDT1(ByVal Condicion As String) As DataTable
        Dim sql As String
        If Condicion <> "" Then
            sql = "SELECT * FROM """ + Generales.BaseHANA + """.""JDT1"" " +
                    " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" " +
                                              "FROM """ + Generales.BaseHANA + """.""@ZBPL1"") ZB1 " +
                                              "ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1)  THEN (-1) ELSE ""JDT1"".""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) " +
                              "JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + """.""@ZBPL2"") ZB2 " +
                              "ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " +
                              "WHERE " & Condicion
        Else
            sql = "SELECT * FROM """ + Generales.BaseHANA + """.""JDT1"" " +
                    " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" " +
                                              "FROM """ + Generales.BaseHANA + """.""@ZBPL1"") ZB1 " +
                                              "ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1)  THEN (-1) ELSE ""JDT1"".""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) " +
                              "JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + """.""@ZBPL2"") ZB2 " +
                              "ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" "
        End If
        Dim Resultado As New DataTable
        Try
            Resultado = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetJDT1")
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Reads the ANALISIS view or table, restricted by book. CondTipo is assigned only for "TR" and
    ''' "IF". Condicion is raw SQL that gets ANDed in front of the book filter.
    ''' </summary>
    Public Function GetAnalisis(ByVal Condicion As String, ByVal tipoLibro As String) As DataTable
        Dim CondTipo As String

        Select Case tipoLibro
            Case "TR"
                CondTipo = "(""U_Libro"" = '01TR' OR ""U_Libro"" = '02CM')"
            Case "IF"
                CondTipo = "(""U_Libro"" = '03IF' OR ""U_Libro"" = '02CM')"
        End Select
        Dim sql As String
        If Condicion <> "" Then
            sql = "SELECT * FROM """ + Generales.BaseHANA + """.""ANALISIS"" " +
                                "WHERE " & Condicion + " AND " + CondTipo
        Else
            sql = "SELECT * FROM """ + Generales.BaseHANA + """.""ANALISIS"" " +
                              "WHERE " & CondTipo
        End If
        Dim DTA As New DataTable
        Try
            DTA = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetAnalisis")
        End Try
        Return DTA
    End Function

    ''' <summary>
    ''' Runs the stored procedure SBO_SP_AROPNFIL_ANALITICO and returns its result set. Of the
    ''' parameters, only Cuenta, hasta, hasta1 and tipoLibro reach the CALL. The four
    ''' GetCuenta_v2007 lookups supply further arguments. As elsewhere, a failure shows a message
    ''' and returns an empty table.
    ''' </summary>
    Public Function Carga_Analisis_V2007(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String,
                               ByVal rut As String,
                               ByVal desde As String,
                               ByVal hasta As String,
                               ByVal condicion As String,
                               ByVal decimales As Boolean,
                               ByVal Historico As String,
                               ByVal hasta1 As String, ByVal tipoLibro As String) As DataTable

        Dim CondTipo, CuentaG, Cta, Cta1, Cta2, Cta4, Cta8 As String
        ' The Integer literal 1 is stored as the string "1". This value is what the four
        ' GetCuenta_v2007 calls receive. dtA is then overwritten with the procedure's first
        ' argument.
        Dim dtA As String = 1
        '-- Parametros del procedimientos almacenado SBO_SP_AROPNFIL_ANALITICO
        Cta = "'" + Replace(Cuenta, "'", "''") + "'"
        ' Cta and Cta1 carry the same quoted, apostrophe-escaped account and fill two separate
        ' procedure arguments.
        Cta1 = "'" + Replace(Cuenta, "'", "''") + "'"
        Cta2 = "'" + GetCuenta_v2007("Rutmenor", dtA, "") + "'"
        Cta4 = "'" + GetCuenta_v2007("Rutmayor", dtA, "") + "'"
        Cta8 = "'" + GetCuenta_v2007("Licmenor", dtA, "") + "'"
        CuentaG = "'" + GetCuenta_v2007("Licmayor", dtA, "") + "'"
        Dim DTDatos As New DataTable

        ' Only slashes are converted, for example 5/6/7 becomes 5-6-7. hasta1 and hasta are both
        ' inserted unquoted, so the caller must supply any quotes they need.
        hasta1 = Replace(hasta1, "/", "-")


        ' Cta starts with a quote, so character 2 is the first character of the account. An
        ' account beginning with 1 sends 'C'; any other account sends 'S'.
        If Mid(Cta, 2, 1) = "1" Then
            dtA = "'C'"
        Else
            dtA = "'S'"
        End If

        Select Case tipoLibro
            Case "TR"
                ' The list is spliced in as three separate arguments: two book codes and an empty
                ' string. The CALL therefore passes twelve arguments in total.
                CondTipo = "'01TR','02CM',''"
            Case "IF"
                CondTipo = "'03IF','02CM',''"
        End Select

        Dim consulta As String = " CALL """ + Generales.BaseHANA + """.""SBO_SP_AROPNFIL_ANALITICO"" (" & dtA &
                        "," & Cta & "," & Cta1 & "," & hasta1 & "," & hasta & "," &
                        Cta2 & "," & Cta4 & "," & Cta8 & "," & CuentaG & "," +
                                                               CondTipo + ")"
        Try
            DTDatos = DoQueryResultDT(consulta)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  Carga_Analisis_V2007")
        End Try
        Return DTDatos
    End Function

    Public Function DeleteZLIB(ByVal ano As Integer, ByVal condicion As String) As Integer
        Dim sql As String
        sql = "delete  FROM " +
                          "          """ + Generales.BaseHANA + """.""@ZLIB1""  " +
                          "WHERE  ""Code"" IN ( " +
                          "SELECT J.""Code"" FROM """ + Generales.BaseHANA + """.""@ZLIB1""  J     " +
                          " LEFT JOIN (Select ""U_BPLId"", ""U_BPLUsr"" FROM """ + Generales.BaseHANA + """.""@ZBPL1"") ZB1 " +
                                                    "On  (Case When IFNULL(ZB1.""U_BPLId"",(-1)) = (-1)   Then (-1) Else J.""U_BPLId"" End) = IFNULL(ZB1.""U_BPLId"",(-1)) " +
                                " JOIN (Select ""U_BPLUsr"" FROM """ + Generales.BaseHANA + """.""@ZBPL2"") ZB2  " +
                                                    "On ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr""  " +
                                " WHERE J.""U_ano"" = " & ano & ")"
        ACTUALIZAR_TABLA_BRANCH()
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(sql)
        Finally
            LiberarObjetos(oRss)
        End Try
        Return 1
    End Function

    Public Function InsertZHON(ByVal ano As Integer, ByVal rut As String, ByVal nombre As String,
                               ByVal Bruto_01 As Decimal,
                               ByVal Reten_01 As Decimal,
                               ByVal Bruto_02 As Decimal,
                               ByVal Reten_02 As Decimal,
                               ByVal Bruto_03 As Decimal,
                               ByVal Reten_03 As Decimal,
                               ByVal Bruto_04 As Decimal,
                               ByVal Reten_04 As Decimal,
                               ByVal Bruto_05 As Decimal,
                               ByVal Reten_05 As Decimal,
                               ByVal Bruto_06 As Decimal,
                               ByVal Reten_06 As Decimal,
                               ByVal Bruto_07 As Decimal,
                               ByVal Reten_07 As Decimal,
                               ByVal Bruto_08 As Decimal,
                               ByVal Reten_08 As Decimal,
                               ByVal Bruto_09 As Decimal,
                               ByVal Reten_09 As Decimal,
                               ByVal Bruto_10 As Decimal,
                               ByVal Reten_10 As Decimal,
                               ByVal Bruto_11 As Decimal,
                               ByVal Reten_11 As Decimal,
                               ByVal Bruto_12 As Decimal,
                               ByVal Reten_12 As Decimal,
                               ByVal Bruto_Acum As Decimal, ByVal Reten_Acum As Decimal, ByVal certif As Integer) As Integer
        Dim sql As String = "INSERT INTO """ + Generales.BaseHANA + """.""@ZHON1"" (""Code"", ""Name"", """ +
                "U_ano"", ""U_rut"", ""U_Nombre"", ""U_Bruto_01"", ""U_Reten_01"",""U_Bruto_02"", ""U_Reten_02"", """ +
                "U_Bruto_03"", ""U_Reten_03"", ""U_Bruto_04"", ""U_Reten_04"",""U_Bruto_05"", ""U_Reten_05"", """ +
                "U_Bruto_06"", ""U_Reten_06"", ""U_Bruto_07"", ""U_Reten_07"",""U_Bruto_08"", ""U_Reten_08"", """ +
                "U_Bruto_09"", ""U_Reten_09"", ""U_Bruto_10"", ""U_Reten_10"",""U_Bruto_11"", ""U_Reten_11"", """ +
                "U_Bruto_12"", ""U_Reten_12"", ""U_Bruto_Ac"", ""U_Reten_Ac"",""U_Certif"") VALUES (" & Format(ano, "0000") & Format(certif, "00000000") & ",'" & Format(ano, "0000") _
              & "-" & Replace(Trim(rut), "'", "''") & "'," &
           ano & ",'" &
           Replace(Trim(rut), "'", "''") & "','" &
           Replace(Trim(nombre), "'", "''") & "'," &
           NumSql(Bruto_01) & "," &
           NumSql(Reten_01) & "," &
           NumSql(Bruto_02) & "," &
           NumSql(Reten_02) & "," &
           NumSql(Bruto_03) & "," &
           NumSql(Reten_03) & "," &
           NumSql(Bruto_04) & "," &
           NumSql(Reten_04) & "," &
           NumSql(Bruto_05) & "," &
           NumSql(Reten_05) & "," &
           NumSql(Bruto_06) & "," &
           NumSql(Reten_06) & "," &
           NumSql(Bruto_07) & "," &
           NumSql(Reten_07) & "," &
           NumSql(Bruto_08) & "," &
           NumSql(Reten_08) & "," &
           NumSql(Bruto_09) & "," &
           NumSql(Reten_09) & "," &
           NumSql(Bruto_10) & "," &
           NumSql(Reten_10) & "," &
           NumSql(Bruto_11) & "," &
           NumSql(Reten_11) & "," &
           NumSql(Bruto_12) & "," &
           NumSql(Reten_12) & "," &
           NumSql(Bruto_Acum) & "," &
           NumSql(Reten_Acum) & "," & certif & ")"

        ' There is no Catch, so a rejected INSERT reaches the caller as an exception. The return
        ' value is 1 whenever no exception occurs.
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(sql)
        Finally
            LiberarObjetos(oRss)
        End Try
        Return 1
    End Function

    ''' <summary>
    ''' Formats with the invariant culture, so the decimal separator is always a dot whatever the
    ''' regional settings. For example, 1234.5 stays 1234.5 instead of 1234,5, which SQL would read
    ''' as two values.
    ''' </summary>
    Private Function NumSql(ByVal valor As Decimal) As String
        Return valor.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Condicion is mandatory raw SQL. An empty string would leave a bare WHERE and make the
    ''' statement fail. The function returns True whenever no exception escapes.
    ''' </summary>
    Public Function DeleteZHON(ByVal Condicion As String) As Boolean
        Dim sql = "DELETE FROM """ + Generales.BaseHANA + """.""@ZHON1"" WHERE " & Condicion
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(sql)
        Finally
            LiberarObjetos(oRss)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Hands the TRUNCATE statement to SP_PROCEDIMIENTO_HANA as a single-quoted string. tabla is
    ''' inserted verbatim, so it must already carry any schema and quoting it needs. Unlike the
    ''' other methods, any failure is reported only as False. The Finally block still releases the
    ''' recordset after either Return.
    ''' </summary>
    Public Function TruncarTabla(ByVal tabla As String) As Boolean
        Dim sql As String
        Dim consult As String = "TRUNCATE TABLE " + tabla
        sql = "CALL SP_PROCEDIMIENTO_HANA ('" + consult + "')"
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sql)
            Return True
        Catch ex As Exception
            Return False
        Finally
            LiberarObjetos(oRss)
        End Try

    End Function

    Public Function GetPrefijos(ByVal condicion As String) As DataTable
        Dim sql As String = "SELECT F.*,W.""Name"" as ""Nombre_Bodega"" FROM """ + Generales.BaseHANA + """.""@ZFOL1"" F " +
                            "JOIN """ + Generales.BaseHANA + """.""@ZWHS1"" W " +
                            "ON F.""U_WhsCode"" = W.""Code"" " & IIf(condicion = "", "", condicion)
        Dim Resultado As New DataTable
        Try
            Resultado = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetPrefijos")
        End Try
        Return Resultado
    End Function

    Public Function GetBodegas(ByVal condicion As String) As DataTable
        ' WHERE is added only when condicion is non-empty. An empty condicion returns the whole
        ' @ZWHS1 table.
        Dim sql As String = "SELECT * FROM """ + Generales.BaseHANA + """.""@ZWHS1"" " & IIf(condicion = "", "", " WHERE " & condicion)
        Dim Resultado As New DataTable
        Try
            Resultado = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetBodegas")
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Looks up the warehouse name in OWHS. The placeholder text is returned when no row matches. A
    ''' failed query propagates after the recordset is released.
    ''' </summary>
    Public Function GetDescBodega(ByVal Bodega As String) As String
        Dim resp = "** No Registrada **"
        Dim sql As String = "SELECT * FROM """ + Generales.BaseHANA + """.""OWHS"" WHERE ""WhsCode"" = '" + Replace(Bodega, "'", "''") + "'"
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(sql)
            If oRss.RecordCount > 0 Then
                ' The recordset is positioned on its first row after DoQuery, so this reads the
                ' name of the first match.
                resp = oRss.Fields.Item("WhsName").Value
            End If
        Finally
            LiberarObjetos(oRss)
        End Try
        Return resp
    End Function

End Class
