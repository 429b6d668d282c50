Imports SAPbobsCOM
Imports System.Data.SqlClient

Partial Public Class OBJSCORE_HANA

    ''' <summary>
    ''' Returns GLANATRX_V1 rows from desde up to the day before hasta, plus rows dated on hasta
    ''' itself whose TransType is not -3. Example: with hasta on the 31st, every row from desde
    ''' through the 30th is kept, and rows on the 31st are kept only when TransType differs from -3.
    ''' </summary>
    Public Function GetGLANATRX_V2007(ByVal criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String) As DataTable

        Dim desdeAnterior As String
        Dim fechaDesAnterior As Date

        ' Mid takes ten characters starting at position 4, so hasta is expected to hold a
        ' three-character prefix followed by a yyyy-mm-dd date, as in the {d'...'} literal form
        ' used later in this class. CDate runs before the Try, so text in another shape raises an
        ' exception to the caller.
        desdeAnterior = Mid(hasta, 4, 10)
        fechaDesAnterior = CDate(desdeAnterior)
        fechaDesAnterior = fechaDesAnterior.AddDays(-1)
        ' Getfecha turns the previous day back into text, which is spliced into both BETWEEN
        ' ranges as their upper bound.
        desdeAnterior = Getfecha(fechaDesAnterior)


        Dim Libro1 As String
        Libro1 = "SELECT * FROM """ & BaseHANA & """.""GLANATRX_V1"" WHERE "

        Select Case criterio
            Case "D"
                Libro1 = Libro1 & " ((""TaxDate"" BETWEEN " & desde & " AND " & desdeAnterior & ") " &
                       "OR ( ""TaxDate"" = " & hasta & " AND ""TransType"" <> -3 )) "
            Case "C"
                Libro1 = Libro1 & " ((""RefDate"" BETWEEN " & desde & " AND " & desdeAnterior & ") " &
                       "OR ( ""RefDate"" = " & hasta & " AND ""TransType"" <> -3 )) "
        End Select

        ' Only the "GL" report applies the account and free-condition filters; any other Informe
        ' runs with the date filter alone.
        Select Case Informe
            Case "GL"
                If Not Cuenta = "" Then
                    Libro1 = Libro1 & " AND ""FormatCode"" = '" & Replace(Cuenta, "'", "''") & "'"
                End If
                If Not condicion = "" Then
                    Libro1 = Libro1 & " AND " & condicion

                End If
        End Select

        ACTUALIZAR_TABLA_BRANCH()

        Dim dt_LIBROS As New DataTable
        Try
            ' A failure is shown with the method name appended, and the empty table created above
            ' is returned.
            dt_LIBROS = DoQueryResultDT1(Libro1)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetGLANATRX_V2007")
        End Try
        Return dt_LIBROS

    End Function


    ''' <summary>
    ''' Delegates to the stored procedure SBO_SP_GLANATRX_CUENTA_MAYOR with 'S', a lower and an
    ''' upper account code, and hasta. A given Cuenta becomes both bounds, so only that account is
    ''' read. An empty Cuenta takes both bounds from GetCuenta_v2007 with the cta_min_analisis and
    ''' cta_may_analisis keys at level 2.
    ''' </summary>
    Public Function GetGLANATRX_V2007_ANALITICO(ByVal criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String) As DataTable
        Dim nivel As Integer = 2

        Dim cta_min As String = Cuenta
        Dim cta_max As String
        Dim sql2 As String = " AND ( ""FormatCode"" ="
        If Cuenta <> "" Then
            cta_min = "'" & Replace(Cuenta, "'", "''") & "'"
            cta_max = "'" & Replace(Cuenta, "'", "''") & "'"
        Else
            cta_min = "'" & GetCuenta_v2007("cta_min_analisis", nivel, "") & "'"
            cta_max = "'" & GetCuenta_v2007("cta_may_analisis", nivel, "") & "'"
        End If

        ACTUALIZAR_TABLA_BRANCH()

        ' The account bounds already include their quotes, while hasta is spliced unquoted, so it
        ' must already be a SQL date literal.
        Dim LIBRO1 As String = " CALL """ & BaseHANA & """.""SBO_SP_GLANATRX_CUENTA_MAYOR"" ('S'," & cta_min & "," & cta_max & "," & hasta & ")"

        Dim dt_LIBROS As New DataTable
        Try
            dt_LIBROS = DoQueryResultDT1(LIBRO1)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetGLANATRX_V2007_ANALITICO(")
        End Try
        Return dt_LIBROS

    End Function

    ''' <summary>
    ''' Computes supplier opening balances directly from JDT1 journal lines joined to OACT and OCRD,
    ''' limited to CardType 'S' and to lines dated before al by TaxDate ("D") or RefDate (any other
    ''' value). Each group yields one row named like the detail rows. MontoDoc is debit minus
    ''' credit, and DocTotal is open debit minus open credit.
    ''' </summary>
    Public Function GetSaldoAPOPNFIL_V2007(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String,
ByVal al As String, ByVal condicion As String, ByVal historico As String) As DataTable

        Dim CodCli As String = "'1900-01-01'"
        Dim SQLAP As String
        Dim SQLAP1 As String
        Dim Cardname As String = String.Empty
        Dim condicion1 As String = String.Empty


        ' For "APR2", CardName is not in the GROUP BY, so it is taken with MAX; the other two
        ' reports group by it directly.
        Select Case Informe
            Case "AP"
                Cardname = """CardName"" AS ""CardName"","
            Case "APR1"
                Cardname = """CardName"" AS ""CardName"", "
            Case "APR2"
                Cardname = "MAX(""CardName"") AS ""CardName"", "

        End Select

        Select Case Criterio

            Case "D"
                condicion1 = " WHERE ""CardType"" = 'S' AND ""TaxDate"" < " & al & " "
            Case Else
                condicion1 = " WHERE ""CardType"" = 'S' AND ""RefDate"" < " & al & " "
        End Select

        ' Accounts pass through @ZBPL1 and @ZBPL2. A @ZBPL1 row with a null U_BPLId matches every
        ' account, because both sides of the CASE fall back to -1. A row with a branch id matches
        ' only accounts whose BPLId equals it. The join to @ZBPL2 then requires that row's
        ' U_BPLUsr to be present there. Example: Debit 1000 and Credit 400 for one supplier give
        ' MontoDoc 600.
        SQLAP = "SELECT 'AP' AS ""Modulo""," &
          "'aSaldo' AS ""TIPO""," &
          "0 AS ""IntrnMatch""," &
          "0 AS ""TransType""," &
          "0 AS ""TransId""," &
          "0 AS ""DocNum""," &
          "0 AS ""CreatedBy""," &
          " '  ' AS ""FolioPref""," &
          "0 AS ""FolioNum"", " &
          al & " AS ""TaxDate""," &
          " '2000-01-01' AS ""DocDueDate""," &
          "0 AS ""dias_Pago""," &
          "  0 AS ""dias_doc""," &
          "'' AS ""Edad""," &
          " MAX(""ShortName"") AS ""CardCode""," &
          Cardname &
          " 0 AS ""GroupCode""," &
          "'' AS ""GroupName""," &
          " 'Saldo Inicial' AS ""Memo""," &
          "  (SUM(""Debit"")- SUM(""Credit"")) AS ""MontoDoc""," &
          " (SUM(""BalDueDeb"")- SUM(""BalDueCred"")) AS ""DocTotal""," &
          "  0 AS ""SysTotal""," &
          "(SUM(""SYSDeb"")- SUM(""SYSCred"")) AS ""SCTotal""," &
          "  (SUM(""FCDebit"")- SUM(""FCCredit"")) AS ""FcTotal""," &
          "  '' AS ""DocCur""," &
          "'' AS ""MainCurncy""," &
          "'' AS ""SysCurrncy""," &
          "0 AS ""DocRate"", " &
           IIf(Informe <> "APR1", " ""FormatCode"", ""AcctName"" as ""AcctName"",", "' ' as ""FormatCode"", ' ' as ""AcctName"", ") & " " &
           al & " AS ""RefDate"", """ & BaseHANA & """.""OCRD"".""LicTradNum"" AS ""LicTradNum"", 0 AS ""FCTotal_ME"" FROM """ & BaseHANA & """.""JDT1"" " &
           " INNER JOIN """ & BaseHANA & """.""OACT"" " &
           " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" FROM """ & BaseHANA & """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""OACT"".""BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ & BaseHANA & """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " &
           " ON ""Account"" = ""AcctCode"" " &
           " INNER JOIN """ & BaseHANA & """.""OCRD"" ON ""ShortName"" = ""CardCode"" AND ""CardType"" = 'S' " &
           condicion1

        'verifica informe 
        Select Case Informe
            Case "AP"


                If Not Cuenta = "" Then
                    SQLAP = SQLAP & " AND ""FormatCode"" = '" & Replace(Cuenta, "'", "''") & "'"
                End If
                If Not rut = "" Then
                    SQLAP = SQLAP & " AND ""CardCode"" = '" & Replace(rut, "'", "''") & "'"
                End If
                If Not condicion = "" Then
                    SQLAP = SQLAP & " AND " & condicion
                End If

                ' A group is dropped when its debits and credits net to zero, whatever its open
                ' DocTotal is.
                SQLAP = SQLAP & "GROUP BY ""FormatCode"", ""CardCode"", ""CardName"", ""AcctName"", """ & BaseHANA & """.""OCRD"".""LicTradNum"" HAVING (SUM(""Debit"")- SUM(""Credit"")) <> 0"

            Case "APR1"

                If Not rut = "" Then
                    SQLAP = SQLAP & " AND """ & BaseHANA & """.""OCRD"".""LicTradNum"" = '" & Replace(rut, "'", "''") & "'"
                End If
                If Not condicion = "" Then
                    SQLAP = SQLAP & " AND " & condicion
                End If

                ' "APR1" groups by tax ID and name only, which is why its select list blanks
                ' FormatCode and AcctName.
                SQLAP = SQLAP & " GROUP BY  """ & BaseHANA & """.""OCRD"".""LicTradNum"", ""CardName"" HAVING (SUM(""Debit"")- SUM(""Credit"")) <> 0"

            Case "APR2"


                If Not rut = "" Then
                    SQLAP = SQLAP & " AND """ & BaseHANA & """.""OCRD"".""LicTradNum"" = '" & Replace(rut, "'", "''") & "'"
                End If
                If Not condicion = "" Then
                    SQLAP = SQLAP & " AND " & condicion
                End If
                SQLAP = SQLAP & " GROUP BY ""FormatCode"", ""AcctName"", """ & BaseHANA & """.""OCRD"".""LicTradNum"" HAVING (SUM(""Debit"")- SUM(""Credit"")) <> 0"
        End Select

        ACTUALIZAR_TABLA_BRANCH()

        Dim dt_DIOTNC1 As New DataTable

        Try

            dt_DIOTNC1 = DoQueryResultDT1(SQLAP)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetSaldoAPOPNFIL_V2007")
        End Try
        Return dt_DIOTNC1
    End Function

    ''' <summary>
    ''' Lists detail rows from AROPNFIL_V1 whose TaxDate ("D") or RefDate (any other value) lies
    ''' from desde to hasta inclusive and whose TransType is positive. DocTotal is open debit minus
    ''' open credit, rounded to whole units. "AR" and "AP" share the account, card-code and
    ''' condition filters, while "ARR1" and "ARR2" filter by tax ID.
    ''' </summary>
    Public Function GetAPOPNFIL_V2007(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String,
        ByVal desde As String, ByVal hasta As String, ByVal condicion As String, ByVal hasta1 As String) As DataTable

        Dim SQLAP As String = "SELECT ""Modulo"", ""Tipo"", ""IntrnMatch"", ""TransType"", ""TransID"", ""Docnum"", ""CreatedBy"", " & _
            """FolioPref"", ""FolioNum"", ""TaxDate"", ""DocDUeDate"", ""dias_Pago"", ""dias_doc"", ""Edad"", ""Cardcode"", ""CardName"", " & _
            """GroupCOde"", ""GroupName"", ""memo"", ""MontoDoc"", ROUND((""BalDueDeb"" - ""BalDueCred""),0) AS ""DocTotal"", ""SysTotal"", ""SCTotal"", ""FCTotal"", " & _
            """Doccur"", ""MainCurncy"", ""SysCurrncy"", ""DocRate"", ""FormatCode"", ""AcctName"", ""RefDate"", ""Lictradnum"", ""FCTotal_ME"" " & _
            "FROM """ & BaseHANA & """.""AROPNFIL_V1""  WHERE ( " & _
            IIf(Criterio = "D", """TaxDate""", """RefDate""") & " >= " & desde & " AND " & IIf(Criterio = "D", """TaxDate""", """RefDate""") & " <= " & hasta & " AND ""TransType"" > 0) "


        Dim dt_APOPNFIL As DataTable


        Select Case Informe
            'FORMATO DE INFORME
            Case "AR", "AP"
                If Not Cuenta = "" Then
                    SQLAP = SQLAP & " AND ""FormatCode"" = '" & Replace(Cuenta, "'", "''") & "'"
                End If
                If Not rut = "" Then
                    SQLAP = SQLAP & " AND ""Cardcode"" = '" & Replace(rut, "'", "''") & "'"
                End If
                If Not condicion = "" Then
                    SQLAP = SQLAP & " AND " & condicion
                End If

            Case "ARR1"
                If Not rut = "" Then
                    SQLAP = SQLAP & " AND ""Lictradnum"" = '" & Replace(rut, "'", "''") & "'"
                End If
                If Not condicion = "" Then
                    ' Here the condition is concatenated with no connector, so its own text must
                    ' supply the joining operator.
                    SQLAP = SQLAP & condicion
                End If

            Case "ARR2"
                If Not rut = "" Then
                    SQLAP = SQLAP & " AND ""Lictradnum"" = '" & Replace(rut, "'", "''") & "'"
                End If
                If Not condicion = "" Then
                    SQLAP = SQLAP & " AND " & condicion
                End If
        End Select

        ' The table is created before the Try, so a failed query still returns an empty table
        ' after the message is shown.
        dt_APOPNFIL = New DataTable
        Try
            dt_APOPNFIL = DoQueryResultDT(SQLAP)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetAPOPNFIL_V2007")
        End Try
        Return dt_APOPNFIL

    End Function

    ''' <summary>
    ''' Delegates to SBO_SP_AROPNFIL_ANALITICO, passing an account range, a card-code range and a
    ''' tax-ID range. Each range defaults to bounds read through GetCuenta_v2007 at level 2. A given
    ''' Cuenta fixes the account range to that one code. A given rut fixes the card-code range for
    ''' "AP" or the tax-ID range for "APR1"/"APR2", and the other range keeps its defaults.
    ''' </summary>
    Public Function GetAPOPNFIL_V2007_ANALITICO(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String, ByVal decimales As Boolean, ByVal Historico As String, ByVal hasta1 As String) As DataTable

        Dim nivel As Integer = 2
        Dim cta_min As String = Cuenta
        Dim cta_max As String = Cuenta
        Dim sql2 As String = " AND ( ""FormatCode"" ="
        If Cuenta <> "" Then
            cta_min = "'" & Replace(Cuenta, "'", "''") & "'"
            cta_max = "'" & Replace(Cuenta, "'", "''") & "'"
        Else
            cta_max = "'" & GetCuenta_v2007("ctamayor", nivel, "") & "'"
            cta_min = "'" & GetCuenta_v2007("ctamenor", nivel, "") & "'"
        End If
        ' The four partner bounds are read before the Informe switch, so a rut overrides only the
        ' pair its report type uses.
        Dim rutmenor As String = "'" & GetCuenta_v2007("Rutmenor", nivel, "") & "'"
        Dim rutmayor As String = "'" & GetCuenta_v2007("Rutmayor", nivel, "") & "'"
        Dim Licmenor As String = "'" & GetCuenta_v2007("Licmenor", nivel, "") & "'"
        Dim Licmayor As String = "'" & GetCuenta_v2007("Licmayor", nivel, "") & "'"

        Select Case Informe
            Case "AP"
                If Not rut = "" Then
                    rutmenor = "'" & Replace(rut, "'", "''") & "'"
                    rutmayor = "'" & Replace(rut, "'", "''") & "'"
                End If
            Case "APR1", "APR2"
                If Not rut = "" Then
                    Licmenor = "'" & Replace(rut, "'", "''") & "'"
                    Licmayor = "'" & Replace(rut, "'", "''") & "'"
                End If

        End Select

        ' Slashes become dashes before hasta1 is spliced, unquoted, right after the account
        ' bounds.
        hasta1 = Replace(hasta1, "/", "-")
        ACTUALIZAR_TABLA_BRANCH()

        ' This one string contributes three separate quoted arguments to the CALL, because its
        ' commas end up inside the argument list.
        Dim tipo_cuenta_Aplicar = "'01TR','02CM','03IF'"

        Dim LIBRO1 As String = " CALL """ & BaseHANA & """.""SBO_SP_AROPNFIL_ANALITICO"" ('S'," & cta_min & "," & cta_max & _
            "," & hasta1 & "," & hasta & "," & rutmenor & "," & rutmayor & "," & Licmenor & "," & Licmayor & _
            "," & tipo_cuenta_Aplicar & ")"
        ' When flag_consol_rut is "Y" and Tipo is "CXR" or "PXR", the _RUT variant of the
        ' procedure is called instead, with the same arguments plus a trailing 'C'.
        If flag_consol_rut = "Y" Then
            If Tipo = "CXR" Or Tipo = "PXR" Then
                LIBRO1 = " CALL """ & BaseHANA & """.""SBO_SP_AROPNFIL_ANALITICO_RUT"" ('S'," & cta_min & "," & cta_max & _
      "," & hasta1 & "," & hasta & "," & rutmenor & "," & rutmayor & "," & Licmenor & "," & Licmayor & _
      "," & tipo_cuenta_Aplicar & ",'C')"

            End If
        End If

        Dim dt_LIBROS As New DataTable
        Try
            dt_LIBROS = DoQueryResultDT1(LIBRO1)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetAPOPNFIL_V2007_ANALITICO")
        End Try
        Return dt_LIBROS

    End Function

    ''' <summary>
    ''' Customer counterpart of GetSaldoAPOPNFIL_V2007. It uses the same journal-line aggregation
    ''' and branch-user join, but is restricted to CardType 'C' partners whose LocManTran is 'Y'.
    ''' The column set matches the supplier version, with Modulo fixed to 'AR'.
    ''' </summary>
    Public Function GetSaldoAROPNFIL_V2007(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String,
                                          ByVal al As String, ByVal condicion As String, ByVal Historico As String) As DataTable

        Dim CodCli As String = "{d'1900-01-01'}"
        Dim SQLAP As String
        Dim SQLAP1 As String
        Dim campo As String = String.Empty
        Dim condicion1 As String = String.Empty

        ' All three listed reports set the same Modulo column; an Informe outside them leaves
        ' campo empty, so the select list starts at TIPO.
        Select Case Informe
            Case "AR"
                campo = " 'AR' AS ""Modulo"", "
            Case "ARR1", "ARR2"
                campo = " 'AR' AS ""Modulo"", "
        End Select

        Select Case Criterio
            Case "D"
                condicion1 = " WHERE ""CardType"" = 'C' AND ""TaxDate"" < " & al & " "
            Case Else
                condicion1 = " WHERE ""CardType"" = 'C' AND ""RefDate"" < " & al & " "
        End Select

        SQLAP = "SELECT " & campo & " 'aSaldo' AS ""TIPO"", " &
          "0 AS ""IntrnMatch"", " &
          "0 AS ""TransType"", " &
          "0 AS ""TransId"", " &
          "0 AS ""DocNum"", " &
          "0 AS ""CreatedBy"", " &
          "'  ' AS ""FolioPref"", " &
          "0 AS ""FolioNum"", " &
          al & " AS ""TaxDate"", " &
          "'2000-01-01' AS ""DocDueDate"", " &
          "0 AS ""dias_Pago"", " &
          " 0 AS ""dias_doc""," &
          "'' AS ""Edad"", " &
          "MAX(""ShortName"") AS ""CardCode"", " &
          """CardName"" AS ""CardName"", " &
          "0 AS ""GroupCode""," &
          "'' AS ""GroupName"", " &
          "'Saldo Inicial' AS ""Memo"", " & _
          " (SUM(""Debit"")- SUM(""Credit"")) AS MontoDoc," & _
          " (SUM(""BalDueDeb"")- SUM(""BalDueCred"")) AS ""DocTotal"", " & _
          " 0 AS ""SysTotal""," & _
          "(SUM(""SYSDeb"")- SUM(""SYSCred"")) AS SCTotal, " & _
          " (SUM(""FCDebit"")- SUM(""FCCredit"")) AS ""FcTotal"", " & _
          " '' AS ""DocCur""," & _
          "'' AS ""MainCurncy""," & _
          "'' AS ""SysCurrncy""," & _
          "0 AS ""DocRate"", " & _
          IIf(Informe <> "ARR1", " ""FormatCode"", ""AcctName"" as ""AcctName"",", "' ' as ""FormatCode"", ' ' as ""AcctName"", ") & " " & _
          "" & al & " AS ""RefDate"", """ & BaseHANA & """.""OCRD"".""LicTradNum"" AS ""LicTradNum"", 0 AS FCTotal_ME " & _
          "FROM """ & BaseHANA & """.""JDT1"" " & _
          " INNER JOIN """ & BaseHANA & """.""OACT"" " &
          " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" FROM """ & BaseHANA & """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""OACT"".""BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ & BaseHANA & """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " &
          " ON ""Account"" = ""AcctCode"" " & _
          " INNER JOIN """ & BaseHANA & """.""OCRD"" ON ""ShortName"" = ""CardCode"" AND ""CardType"" = 'C' AND ""LocManTran"" = 'Y' " & _
          condicion1

        'verifica informe 

        Select Case Informe
            Case "AR"

                If Not Cuenta = "" Then
                    SQLAP = SQLAP & " AND ""FormatCode"" = '" & Replace(Cuenta, "'", "''") & "'"
                End If
                If Not rut = "" Then
                    SQLAP = SQLAP & " AND ""CardCode"" = '" & Replace(rut, "'", "''") & "'"
                End If
                If Not condicion = "" Then
                    SQLAP = SQLAP & " AND " & condicion
                End If

                SQLAP = SQLAP & "GROUP BY ""FormatCode"", ""CardCode"", ""CardName"", ""AcctName"", """ & BaseHANA & """.""OCRD"".""LicTradNum"" HAVING (SUM(""Debit"")- SUM(""Credit"")) <> 0"

            Case "ARR1"

                If Not rut = "" Then
                    SQLAP = SQLAP & " AND """ & BaseHANA & """.""OCRD"".""LicTradNum"" = '" & Replace(rut, "'", "''") & "'"
                End If
                If Not condicion = "" Then
                    SQLAP = SQLAP & " AND " & condicion
                End If

                SQLAP = SQLAP & " GROUP BY """ & BaseHANA & """.""OCRD"".""LicTradNum"", ""CardName"" HAVING (SUM(""Debit"")- SUM(""Credit"")) <> 0"

            Case "ARR2"

                If Not rut = "" Then
                    SQLAP = SQLAP & " AND """ & BaseHANA & """.""OCRD"".""LicTradNum"" = '" & Replace(rut, "'", "''") & "'"
                End If
                If Not condicion = "" Then
                    SQLAP = SQLAP & " AND " & condicion
                End If

                ' "ARR2" also groups by CardName, so unlike the supplier "APR2" case, the name is
                ' selected directly without MAX.
                SQLAP = SQLAP & " GROUP BY ""FormatCode"", ""CardName"", """ & BaseHANA & """.""OCRD"".""LicTradNum"", ""AcctName"" HAVING (SUM(""Debit"")- SUM(""Credit"")) <> 0"

        End Select

        ' This runs after the SQL text is complete and just before the query executes, the same
        ' order as in the other getters of this file.
        ACTUALIZAR_TABLA_BRANCH()
        Dim dt_DIOTNC1 As New DataTable
        Try

            dt_DIOTNC1 = DoQueryResultDT1(SQLAP)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetSaldoAROPNFIL_V2007")
        End Try
        Return dt_DIOTNC1
    End Function

End Class
