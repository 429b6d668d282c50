Imports System.Data.OleDb
Imports System.Data.Sql
Imports System.Data.SqlClient

Partial Public Class OBJSCORE_HANA

    ''' <summary>
    ''' Returns open-item rows from the AROPNFIL_V1 view within a date range and with TransType &gt;
    ''' 0. Criterio "D" filters on TaxDate; any other value filters on RefDate. desde and hasta are
    ''' inserted unquoted, so they must already be SQL literals. Informe adds account, customer,
    ''' vendor-RUT and free-text filters as parenthesized groups joined with AND.
    ''' </summary>
    Public Function GetAROPNFIL_V2007(ByVal Criterio As String, ByVal Informe As String, ByVal Cuenta As String, ByVal rut As String, ByVal desde As String, ByVal hasta As String, ByVal condicion As String, ByVal decimales As Boolean, ByVal Historico As String, ByVal hasta1 As String) As DataTable

        ' DocTotal is the pending balance BalDueDeb minus BalDueCred, rounded to whole units. For
        ' example, 1500.4 and 200 give 1300.
        Dim str As String = "SELECT " & _
        """Modulo"", " & _
        """Tipo"", " & _
        """IntrnMatch"", " & _
        """TransType"", " & _
        """TransID"", " & _
        """Docnum"", " & _
        """CreatedBy"", " & _
        """FolioPref"", " & _
        """FolioNum"", " & _
        """TaxDate"", " & _
        """DocDUeDate"", " & _
        """dias_Pago"", " & _
        """dias_doc"", " & _
        """Edad"", " & _
        """Cardcode"", " & _
        """CardName"", " & _
        """GroupCOde"", " & _
        """GroupName"", " & _
        """memo"", " & _
        """MontoDoc"", " & _
        "ROUND((""BalDueDeb"" - ""BalDueCred""),0) AS ""DocTotal"", " & _
        """SysTotal"", " & _
        """SCTotal"", " & _
        """FCTotal"", " & _
        """Doccur"", " & _
        """MainCurncy"", " & _
        """SysCurrncy"", " & _
        """DocRate"", " & _
        """FormatCode"", " & _
        """AcctName"", " & _
        """RefDate"", " & _
        """Lictradnum"", " & _
        """FCTotal_ME"" " & _
        "FROM """ & Generales.BaseHANA & """.""AROPNFIL_V1"" " & _
        " WHERE ( " & IIf(Criterio = "D", """TaxDate""", """RefDate""") & " >= " & desde & " AND " & IIf(Criterio = "D", """TaxDate""", """RefDate""") & " <= " & hasta & " AND ""TransType"" > 0 "

        ' The WHERE opens "( ". Each added filter closes the previous group with ")" and opens a
        ' new one, and the final " )" closes the last group. For example, AR with Cuenta "1101"
        ' and no rut yields ... "TransType" > 0 ) AND ( "FormatCode" = '1101' ).
        Select Case Informe

            ' AR narrows by account FormatCode and customer Cardcode. condicion is inserted as raw
            ' SQL inside its own group.
            Case "AR"


                If Cuenta <> "" Then
                    str = str + ") AND  ( ""FormatCode"" = '" & Replace(Cuenta, "'", "''") & "'"
                End If

                If rut <> "" Then
                    str = str + ") AND ( ""Cardcode"" = '" & Replace(rut, "'", "''") & "'"
                End If

                If condicion <> "" Then
                    str = str + ") AND ( " & condicion
                End If

                str = str + " )"

            ' ARR1 closes the group before condicion, so condicion lands outside the parentheses
            ' and must carry its own leading connector, such as " AND ...".
            Case "ARR1"

                'Por condiciones particulares, se da prioridad a RUT VENDEDOR 
                If rut <> "" Then
                    str = str + ") AND ( ""Lictradnum"" = '" & Replace(rut, "'", "''") & "'"
                End If
                str = str + " )"

                If condicion <> "" Then
                    str = str + condicion
                End If

            ' ARR2 narrows by vendor tax ID (Lictradnum) and puts condicion in its own AND-joined
            ' group.
            Case "ARR2"

                'Por condiciones particulares, se da prioridad a RUT VENDEDOR 
                If rut <> "" Then
                    str = str + ") AND ( ""Lictradnum"" = '" & Replace(rut, "'", "''") & "'"
                End If

                If condicion <> "" Then
                    str = str + ") AND ( " & condicion
                End If
                str = str + " )"

        End Select

        Dim dtr As New DataTable


        ' On failure the error is shown and the empty DataTable created above is returned.
        Try
            dtr = DoQueryResultDT(str)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetAROPNFIL_V2007")
        End Try

        Return dtr

    End Function

    ''' <summary>
    ''' Calls the stored procedure SBO_SP_AROPNFIL_ANALITICO with an account range, a customer range
    ''' and a vendor tax-ID range, each passed as quoted text. Ranges default to the bounds from
    ''' GetCuenta_v2007 and shrink to a single value when Cuenta or rut is given. The date arguments
    ''' are hasta1 and hasta; desde is not passed. When RUT consolidation is active for CXR or PXR,
    ''' the _RUT variant is called instead.
    ''' </summary>
    Public Function GetAROPNFIL_V2007_ANALITICO(Criterio As String, Informe As String, Cuenta As String, rut As String, desde As String, hasta As String, condicion As String, ByVal decimales As Boolean, ByVal Historico As String, ByVal hasta1 As String) As DataTable


        Dim codigo As Integer = 1
        Dim minicta, maxicta, mincta, cedula, VendSup, Menorvend, MenorVendSup As String
        minicta = Cuenta
        maxicta = Cuenta

        Dim CondCta, CondMenorVend, CondMenorVendSup, CondCedula, CondLicTradNum, CondLicTradNumSup As String
        Dim CondUsuario As String = " AND ( ""FormatCode"" ="

        ' In this one-line If, both colon-separated assignments before Else run only when Cuenta
        ' is not empty, and both after Else run otherwise. A given account becomes both minimum
        ' and maximum.
        If Cuenta <> "" Then minicta = "'" & Replace(Cuenta, "'", "''") & "'" : maxicta = "'" & Replace(Cuenta, "'", "''") & "'" Else maxicta = "'" & GetCuenta_v2007("ctamayor", codigo, "") & "'" : minicta = "'" & GetCuenta_v2007("ctamenor", codigo, "") & "'"

        mincta = "'" & GetCuenta_v2007("Rutmenor", codigo, "") & "'"
        cedula = "'" & GetCuenta_v2007("Rutmayor", codigo, "") & "'"
        MenorVend = "'" & GetCuenta_v2007("Licmenor", codigo, "") & "'"
        MenorVendSup = "'" & GetCuenta_v2007("Licmayor", codigo, "") & "'"

        Select Case Informe

            Case "AR"

                ' AR narrows the customer range (mincta/cedula) to rut; ARR1 and ARR2 narrow the
                ' vendor tax-ID range instead.
                If rut <> "" Then
                    mincta = "'" & Replace(rut, "'", "''") & "'"
                    cedula = "'" & Replace(rut, "'", "''") & "'"
                End If


            Case "ARR1", "ARR2"
                'Por condiciones particulares, se da prioridad a RUT VENDEDOR 
                If rut <> "" Then
                    MenorVend = "'" & Replace(rut, "'", "''") & "'"
                    MenorVendSup = "'" & Replace(rut, "'", "''") & "'"
                End If

        End Select

        ACTUALIZAR_TABLA_BRANCH()
        ' Slashes in hasta1 become dashes before it is concatenated unquoted into the call, so
        ' hasta1 must carry its own quotes.
        hasta1 = Replace(hasta1, "/", "-")

        ' Because this text is concatenated into the argument list, the three codes reach the
        ' procedure as three separate trailing arguments, not as one string.
        Dim tipo_cuenta_Aplicar As String = "'01TR','02CM','03IF'"
        Dim str As String = " CALL """ & Generales.BaseHANA & """.""SBO_SP_AROPNFIL_ANALITICO"" ('C'," & minicta & "," & maxicta & "," & hasta1 & "," & hasta & "," & mincta & "," & cedula & "," & MenorVend & "," & MenorVendSup & "," & tipo_cuenta_Aplicar & ")"
        ' The RUT-consolidated procedure takes the same arguments plus a final 'S'.
        If Eventos.flag_consol_rut = "Y" Then
            If Eventos.Tipo = "CXR" Or Eventos.Tipo = "PXR" Then
                str = " CALL """ & Generales.BaseHANA & """.""SBO_SP_AROPNFIL_ANALITICO_RUT"" ('C'," & minicta & "," & maxicta & "," & hasta1 & "," & hasta & "," & mincta & "," & cedula & "," & MenorVend & "," & MenorVendSup & "," & tipo_cuenta_Aplicar & ",'S')"

            End If
        End If
        Dim dtr As New DataTable


        Try
            dtr = DoQueryResultDT1(str)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetAROPNFIL_V2007_ANALITICO")
        End Try

        Return dtr


    End Function

    ''' <summary>
    ''' Builds the same account, customer and vendor ranges as GetAROPNFIL_V2007_ANALITICO, but
    ''' calls SBO_SP_AROPNFIL_HISTORICO with desde and hasta as the date pair. It passes no
    ''' account-type codes.
    ''' </summary>
    Public Function GetAROPNFIL_V2007_HISTORICO(Criterio As String, Informe As String, Cuenta As String, rut As String, desde As String, hasta As String, condicion As String, ByVal decimales As Boolean, ByVal Historico As String, ByVal hasta1 As String) As DataTable

        Dim codigo As Integer = 1
        Dim minicta, maxicta, mincta, cedula, VendSup, Menorvend, MenorVendSup As String
        minicta = Cuenta
        maxicta = Cuenta

        Dim CondCta, CondMenorVend, CondMenorVendSup, CondCedula, CondLicTradNum, CondLicTradNumSup As String
        Dim CondUsuario As String = " AND ( ""FormatCode"" ="

        If Cuenta <> "" Then minicta = "'" & Replace(Cuenta, "'", "''") & "'" : maxicta = "'" & Replace(Cuenta, "'", "''") & "'" Else maxicta = "'" & GetCuenta_v2007("ctamayor", codigo, "") & "'" : minicta = "'" & GetCuenta_v2007("ctamenor", codigo, "") & "'"

        mincta = "'" & GetCuenta_v2007("Rutmenor", codigo, "") & "'"
        cedula = "'" & GetCuenta_v2007("Rutmayor", codigo, "") & "'"
        MenorVend = "'" & GetCuenta_v2007("Licmenor", codigo, "") & "'"
        MenorVendSup = "'" & GetCuenta_v2007("Licmayor", codigo, "") & "'"

        Select Case Informe

            Case "AR"

                If rut <> "" Then
                    mincta = "'" & Replace(rut, "'", "''") & "'"
                    cedula = "'" & Replace(rut, "'", "''") & "'"
                End If


            Case "ARR1", "ARR2"
                'Por condiciones particulares, se da prioridad a RUT VENDEDOR 
                If rut <> "" Then
                    MenorVend = "'" & Replace(rut, "'", "''") & "'"
                    MenorVendSup = "'" & Replace(rut, "'", "''") & "'"
                End If

        End Select

        ACTUALIZAR_TABLA_BRANCH()
        hasta1 = Replace(hasta1, "/", "-")

        ' desde and hasta are passed unquoted, so both must already be SQL date literals.
        Dim str As String = " CALL """ & Generales.BaseHANA & """.""SBO_SP_AROPNFIL_HISTORICO"" ('C'," & minicta & "," & maxicta & "," & desde & "," & hasta & "," & mincta & "," & cedula & "," & MenorVend & "," & MenorVendSup & ")"
        Dim dtr As New DataTable


        Try
            dtr = DoQueryResultDT1(str)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetAROPNFIL_V2007_HISTORICO")
        End Try

        Return dtr

    End Function

    ''' <summary>
    ''' Drops and recreates two views. COMPROBANTES_BALANCE holds journal lines (JDT1 with OACT, and
    ''' OJDT for the book), with negative amounts moved to the opposite side. BALANCE8 groups it
    ''' into monthly debit and credit totals per account and TIPO. COMPROBANTES_BALANCE is created
    ''' first because BALANCE8 selects from it. Always returns 1; CREATE errors are only shown.
    ''' </summary>
    Public Function Get_altera_Balance8(ByVal ano As Integer, ByVal fecha_desde As String, ByVal fecha_hasta As String) As Integer

        ' gLigrosFull is forced to True while the SQL is built, so both views always include the
        ' LIBRO and BPLId columns. The caller's value is restored before the statements run.
        Dim LibrosFull As Boolean = Eventos.gLigrosFull
        Eventos.gLigrosFull = True

        Dim Retorno As Integer
        Dim Condicion0, Condicion As String
        Dim take_libro As String = String.Empty
        Dim take_libro_banco As String = String.Empty
        Dim est_libro As String = String.Empty

        ' Keeps entries from fecha_desde up to but not including fecha_hasta, plus those dated
        ' exactly fecha_hasta except TransType -3. The condition closes one more parenthesis than
        ' it opens; that extra one ends the "(SELECT" derived table before "AS A".
        Condicion0 = " ((J.""RefDate"" >= " & fecha_desde & " AND J.""RefDate"" <" & fecha_hasta & ")"
        Condicion0 = Condicion0 & " OR ( J.""RefDate"" = " & fecha_hasta & " AND J.""TransType"" <> -3)))"


        Dim VERIFICACATALOGO_HANA As New VERIFICACATALOGO_HANA
        VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "BALANCE8")
        VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "COMPROBANTES_BALANCE")

        Dim str_com_bal As String = "CREATE VIEW "
        ' take_libro is appended to both the select list and the GROUP BY, so BALANCE8 totals are
        ' also split by book and branch.
        take_libro = IIf(Eventos.gLigrosFull = True, ", ""LIBRO"", ""BPLId"" ", "")
        ' Only one of Deudor and acreedor is non-zero. Debits 1000 and credits 700 give Deudor 300
        ' and acreedor 0; debits 700 and credits 1000 give Deudor 0 and acreedor 300; equal sums
        ' give 0 for both.
        Dim strBALANCE8 As String = "CREATE VIEW """ & Generales.BaseHANA & """.""BALANCE8"" AS " & vbCrLf & _
        "SELECT YEAR(""RefDate"") AS ""ano"", MONTH(""RefDate"") AS ""mes"", ""TIPO"", ""FormatCode"" AS ""cuenta"", " & vbCrLf & _
        """AcctName"" AS ""nombre"", SUM(""Debit"") AS ""debitos"", SUM(""Credit"") AS ""creditos"", " & vbCrLf & _
        "CASE WHEN SUM(""Debit"") - SUM(""Credit"") > 0 THEN SUM(""Debit"") - SUM(""Credit"") ELSE 0 END AS ""Deudor"", " & vbCrLf & _
        "CASE WHEN SUM(""Debit"") - SUM(""Credit"") <= 0 THEN (SUM(""Debit"") - SUM(""Credit"")) * - 1 ELSE 0 END AS acreedor " & take_libro & vbCrLf & _
        "FROM """ & Generales.BaseHANA & """.""COMPROBANTES_BALANCE"" GROUP BY  ""FormatCode"",  ""AcctName"",  YEAR(""RefDate""),  Month(""RefDate""), ""TIPO"" " & take_libro
        take_libro = IIf(Eventos.gLigrosFull, ", JO.""U_Libro"" AS ""LIBRO"", J.""BPLId""  ", "")
        take_libro_banco = IIf(Eventos.gLigrosFull, " JOIN """ & Generales.BaseHANA & """.""OJDT"" JO ON J.""TransId"" = JO.""TransId"" ", "")
        ' Negative amounts switch sides: Debit 0 and Credit -50 become Debit 50 and Credit 0,
        ' while Debit -80 becomes Credit 80 and Debit 0. The SYS columns follow the same rule,
        ' with NULL treated as 0 in the tests.
        str_com_bal = str_com_bal & " """ & Generales.BaseHANA & """.""COMPROBANTES_BALANCE"" AS SELECT  * FROM " & vbCrLf & _
        "(SELECT O.""GroupMask"" AS ""TIPO"", O.""AcctCode"" AS ""Account"", O.""FormatCode"", O.""AcctName"", J.""TransId"", J.""RefDate"", " & vbCrLf & _
        " CASE WHEN J.""Credit"" < 0 THEN J.""Credit"" * - 1 " & vbCrLf & _
        " ELSE CASE WHEN J.""Debit"" < 0 THEN 0 " & vbCrLf & _
        "     ELSE j.""Debit"" " & vbCrLf & _
        "       END " & vbCrLf & _
        " END AS ""Debit"", " & vbCrLf & _
        " CASE WHEN J.""Debit"" < 0 THEN J.""Debit"" * - 1 " & vbCrLf & _
        " ELSE CASE WHEN J.""Credit"" < 0 THEN 0 " & vbCrLf & _
        "     ELSE j.""Credit"" " & vbCrLf & _
        "        END " & vbCrLf & _
        " END AS ""Credit"", " & vbCrLf & _
        " CASE WHEN IFNULL(J.""SYSCred"",0) < 0 THEN IFNULL(J.""SYSCred"",0) * - 1 " & vbCrLf & _
        " ELSE CASE WHEN IFNULL(J.""SYSDeb"",0) < 0 THEN 0 " & vbCrLf & _
        "     ELSE J.""SYSDeb"" " & vbCrLf & _
        "       End " & vbCrLf & _
        "  END AS ""SYSDeb"", " & vbCrLf & _
        " CASE WHEN IFNULL(J.""SYSDeb"",0) < 0 THEN IFNULL(J.""SYSDeb"",0) * - 1 " & vbCrLf & _
        " ELSE CASE WHEN IFNULL(J.""SYSCred"",0)  < 0 THEN 0 " & vbCrLf & _
        "     ELSE J.""SYSCred"" " & vbCrLf & _
        "       End " & vbCrLf & _
        " END AS ""SYSCred"", " & vbCrLf & _
        " J.""LineMemo"", J.""TransType"" " & take_libro & vbCrLf & _
        " FROM " & vbCrLf & _
        " """ & Generales.BaseHANA & """.""JDT1"" J INNER JOIN " & vbCrLf & _
        " """ & Generales.BaseHANA & """.""OACT"" O ON J.""Account"" = O.""AcctCode"" " & take_libro_banco & vbCrLf & _
        " WHERE " & Condicion0 & "  AS A ORDER BY ""TIPO"", ""FormatCode"""

        Eventos.gLigrosFull = LibrosFull

        ' Each CREATE runs on a freshly fetched recordset that is released afterwards. A failure
        ' in the first is reported, and the second is still attempted.
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(str_com_bal)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Get_altera_Balance8 (STR)")
        End Try

        Consultas.LiberarObjetos(oRss)

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(strBALANCE8)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " Get_altera_Balance8  (strBALANCE8)")
        End Try

        Consultas.LiberarObjetos(oRss)

        Return 1

    End Function

    Public Function GetZIPC(ByVal ano As Integer, ByVal Sep As String) As DataTable

        Dim DecSep As String = "."
        Dim str As String = "SELECT " & _
        "REPLACE((TO_DECIMAL(""U_FacAnual"",15,6)),','," & "'" & DecSep & "'" & ") AS ""U_FacAnual"",  " & _
        " REPLACE((TO_DECIMAL(""U_PrimSem"",15,6)) ,','," & "'" & DecSep & "'" & ") AS ""U_PrimSem"",  " & _
        " REPLACE((TO_DECIMAL(""U_SegSem"",15,6)) ,','," & "'" & DecSep & "'" & ") AS ""U_SegSem"",  " & _
        " REPLACE((TO_DECIMAL(""U_LstYr"",15,6)) ,','," & "'" & DecSep & "'" & ") AS ""U_LstYr"",  " & _
        " REPLACE((TO_DECIMAL(""U_FacMen1"",15,6)) ,','," & "'" & DecSep & "'" & ") AS ""U_FacMen1"",  " & _
        " REPLACE((TO_DECIMAL(""U_FacMen2"",15,6)) ,','," & "'" & DecSep & "'" & ") AS ""U_FacMen2"",  " & _
        " REPLACE((TO_DECIMAL(""U_FacMen3"",15,6)) ,','," & "'" & DecSep & "'" & ") AS ""U_FacMen3"",  " & _
        " REPLACE((TO_DECIMAL(""U_FacMen4"",15,6)) ,','," & "'" & DecSep & "'" & ") AS ""U_FacMen4"",  " & _
        " REPLACE((TO_DECIMAL(""U_FacMen5"",15,6)) ,','," & "'" & DecSep & "'" & ") AS ""U_FacMen5"",  " & _
        " REPLACE((TO_DECIMAL(""U_FacMen6"",15,6)) ,','," & "'" & DecSep & "'" & ") AS ""U_FacMen6"",  " & _
        " REPLACE((TO_DECIMAL(""U_FacMen7"",15,6)) ,','," & "'" & DecSep & "'" & ") AS ""U_FacMen7"",  " & _
        " REPLACE((TO_DECIMAL(""U_FacMen8"",15,6)) ,','," & "'" & DecSep & "'" & ") AS ""U_FacMen8"",  " & _
        " REPLACE((TO_DECIMAL(""U_FacMen9"",15,6)) ,','," & "'" & DecSep & "'" & ") AS ""U_FacMen9"",  " & _
        " REPLACE((TO_DECIMAL(""U_FacMen10"",15,6)) ,','," & "'" & DecSep & "'" & ") AS ""U_FacMen10"",  " & _
        " REPLACE((TO_DECIMAL(""U_FacMen11"",15,6)) ,','," & "'" & DecSep & "'" & ") AS ""U_FacMen11"",  " & _
        " REPLACE((TO_DECIMAL(""U_FacMen12"",15,6)) ,','," & "'" & DecSep & "'" & ") AS ""U_FacMen12""  " & _
        "FROM """ & Generales.BaseHANA & """.""@ZIPC1""  WHERE ""U_ano"" = " & ano

        Dim dtr As New DataTable

        Try
            dtr = DoQueryResultDT(str)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZIPC")
        End Try

        Return dtr

    End Function

    Public Function InsertZIPC(ByVal ano As Integer, ByVal fact_anual As String, ByVal prim_sem As String, ByVal seg_sem As String, _
                               ByVal lst_yr As String, ByVal ene As String, ByVal feb As String, ByVal mar As String, ByVal abr As String, ByVal may As String, _
                               ByVal jun As String, ByVal jul As String, ByVal ago As String, ByVal sep As String, ByVal oct As String, ByVal nov As String, _
                               ByVal dic As String) As Integer

        Dim _Salida As Integer
        Dim str As String
        str = " INSERT INTO """ & Generales.BaseHANA & """.""@ZIPC1"" (""Code"", ""Name"", ""U_ano"", ""U_FacAnual"", ""U_PrimSem"", ""U_SegSem"", ""U_LstYr"", ""U_FacMen1"", ""U_FacMen2"", ""U_FacMen3"", ""U_FacMen4"", " & _
        """U_FacMen5"", ""U_FacMen6"", ""U_FacMen7"",  ""U_FacMen8"", ""U_FacMen9"", ""U_FacMen10"", ""U_FacMen11"", ""U_FacMen12"")  VALUES (" & _
        "'" & ano & "', '" & ano & "', '" & ano & "', " & _
        "'" & Replace(fact_anual, "'", "''") & "' , '" & Replace(prim_sem, "'", "''") & "' , '" & Replace(seg_sem, "'", "''") & "' , '" & Replace(lst_yr, "'", "''") & "' , '" & Replace(ene, "'", "''") & "' , " & _
        "'" & Replace(feb, "'", "''") & "' , '" & Replace(mar, "'", "''") & "' , '" & Replace(abr, "'", "''") & "' , '" & Replace(may, "'", "''") & "' , '" & Replace(jun, "'", "''") & "' , '" & Replace(jul, "'", "''") & "' , '" & Replace(ago, "'", "''") & "' , " & _
        "'" & Replace(sep, "'", "''") & "' , '" & Replace(oct, "'", "''") & "' , '" & Replace(nov, "'", "''") & "' , '" & Replace(dic, "'", "''") & "'  )"

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(str)
            Consultas.LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & " InsertZIPC")
            Consultas.LiberarObjetos(oRss)
        End Try
        Return _Salida

    End Function

    ''' <summary>
    ''' Rewrites every column of the rows for year ano, also resetting Code and Name to the year.
    ''' Returns 1 if the statement ran and 0 after a reported error.
    ''' </summary>
    Public Function UpdateZIPC(ByVal ano As Integer, ByVal fact_anual As String, ByVal prim_sem As String, ByVal seg_sem As String, _
                               ByVal lst_yr As String, ByVal ene As String, ByVal feb As String, ByVal mar As String, ByVal abr As String, ByVal may As String, _
                               ByVal jun As String, ByVal jul As String, ByVal ago As String, ByVal sep As String, ByVal oct As String, ByVal nov As String, _
                               ByVal dic As String) As Integer

        Dim _Salida As Integer
        Dim str As String
        str = "UPDATE """ & Generales.BaseHANA & """.""@ZIPC1"" SET ""Code"" = " & ano & ",  ""Name"" = " & ano & ", ""U_ano"" = " & ano & ", ""U_FacAnual"" = " & _
        "'" & Replace(fact_anual, "'", "''") & "' , ""U_PrimSem"" = '" & Replace(prim_sem, "'", "''") & "' , ""U_SegSem"" = '" & Replace(seg_sem, "'", "''") & "' , ""U_LstYr"" = '" & Replace(lst_yr, "'", "''") & "' , ""U_FacMen1"" = '" & Replace(ene, "'", "''") & "' , " & _
        """U_FacMen2"" = '" & Replace(feb, "'", "''") & "' , ""U_FacMen3"" = '" & Replace(mar, "'", "''") & "' , ""U_FacMen4"" = '" & Replace(abr, "'", "''") & "' , ""U_FacMen5"" = '" & Replace(may, "'", "''") & "' , ""U_FacMen6"" = '" & Replace(jun, "'", "''") & "' , " & _
        """U_FacMen7"" = '" & Replace(jul, "'", "''") & "' , ""U_FacMen8"" = '" & Replace(ago, "'", "''") & "' , ""U_FacMen9"" = '" & Replace(sep, "'", "''") & "' , ""U_FacMen10"" = '" & Replace(oct, "'", "''") & "' , ""U_FacMen11"" = '" & Replace(nov, "'", "''") & "' , " & _
        """U_FacMen12"" = '" & Replace(dic, "'", "''") & "'  WHERE ""U_ano"" = " & ano
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(str)
            Consultas.LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  UpdateZIPC")
            Consultas.LiberarObjetos(oRss)
        End Try

        Return _Salida

    End Function
    Public Function DeleteZIPC(ByVal ano As Integer) As Integer

        Dim _Salida As Integer
        Dim str As String
        str = "DELETE FROM """ & Generales.BaseHANA & """.""@ZIPC1"" WHERE ""U_ano"" = " & ano
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(str)
            Consultas.LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & "   DeleteZIPC")
            Consultas.LiberarObjetos(oRss)
        End Try
        Return _Salida

    End Function

    Public Function InsertZLIB(ByVal numero As Integer, ByVal Flag As Integer, ByVal ano As Integer, ByVal cuenta As String, ByVal AcctCode As String, ByVal Documento As String, ByVal fecha As String, ByVal seq As Integer, _
                                 ByVal Analisis As String, ByVal AcctName As String, ByVal Pkg As String, ByVal dbamount As Decimal, ByVal cramount As Decimal, ByVal balance As Decimal, ByVal IM_item_no As String, ByVal IM_Saldo As Decimal, ByVal IM_Avg_cst As Decimal, ByVal IM_Warehouse As String, ByVal CardCode As String, ByVal DocNum As Integer, ByVal FolioPref As String, ByVal FolioNum As Integer, ByVal DocDate As String, ByVal Doctype As String, ByVal Status As String _
        , ByVal Reference As String, ByVal BPLId As Integer) As Integer

        Dim str As String = Carga_ZLIB1()
        numero = DoQueryValor(str)

        ' The new number is the queried value plus one, padded to eight digits. For example, 41
        ' becomes 42, stored as "00000042" in Code and Name and as '42' in U_Seq.
        Dim Code As Integer = numero + 1
        Dim CodeNum8 As String = Format(Code, "00000000")
        Dim Name As String = CodeNum8

        ' FolioPref is cut to its first two characters before insertion.
        If Len(FolioPref) > 2 Then
            FolioPref = FolioPref.Substring(0, 2)
        End If
        Try
            ' Decimal amounts are converted with ToString, and any comma becomes '.', so 1234,5
            ' under a comma-decimal culture is written as 1234.5. fecha and DocDate go in unquoted
            ' and must already be SQL date literals.
            Dim str1 As String = "INSERT INTO """ & Generales.BaseHANA & """.""@ZLIB1"" (""Code"", ""Name"", ""U_ano"", ""U_Cuenta"", ""U_AcctCode"", ""U_Docum"", ""U_Dt"", ""U_Seq"", ""U_Analisis"", ""U_AcctName"", ""U_PkgID"", ""U_GlDBAmt"", ""U_GlCRAmt"", " & _
            """U_GlBalAmt"", ""U_ItemCode"", ""U_IM_Saldo"", ""U_IMAvgCst"", ""U_IM_Whs"", ""U_CardCode"", ""U_DocNum"", ""U_FolPref"", ""U_FolioNum"", ""U_DocDate"", ""U_DocType"", ""U_Status"", ""U_Refer"", ""U_BPLId"")  " & _
            "VALUES (  '" & CodeNum8 & "' , '" & Name & "' , '" & ano & "' , '" & Replace(cuenta, "'", "''") & "' , '" & Replace(AcctCode, "'", "''") & "' , '" & Replace(Documento, "'", "''") & "' , " & fecha & ", '" & Code & "' , '" & Replace(Analisis, "'", "''") & "' , '" & Replace(AcctName, "'", "''") & "' , '" & Replace(Pkg, "'", "''") & "' ," & dbamount.ToString().Replace(",", ".") & "," & cramount.ToString().Replace(",", ".") & "," & balance.ToString().Replace(",", ".") & ", '" & Replace(IM_item_no, "'", "''") & "' ," & IM_Saldo.ToString().Replace(",", ".") & "," & IM_Avg_cst.ToString().Replace(",", ".") & ", " & _
            "'" & Replace(IM_Warehouse, "'", "''") & "' , '" & Replace(CardCode, "'", "''") & "' , '" & DocNum & "' , '" & Replace(FolioPref, "'", "''") & "' , '" & FolioNum & "' , " & DocDate & ", '" & Replace(Doctype, "'", "''") & "' , '" & Replace(Status, "'", "''") & "' , " & _
            "'" & Replace(Reference, "'", "''") & "' , '" & BPLId & "'  ) "
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str1)
            Consultas.LiberarObjetos(oRss)
            Flag = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & "   InsertZLIB")
            Consultas.LiberarObjetos(oRss)
        End Try

        Return Flag

    End Function

End Class
