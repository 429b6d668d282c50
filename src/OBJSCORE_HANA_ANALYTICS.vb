Imports SAPbobsCOM
Imports System.Data.Odbc

''' <summary>
''' Rebuilds the HANA views and SQLScript procedures behind the purchase and sales books, in local
''' currency and in system currency (the _SY variants). The column list depends on which tax codes
''' are flagged in ZTAX, so each public CrearVistas_* recreates its objects rather than altering
''' them. The SQL fragments are kept in fields: an Inicializar_* method must fill them before the
''' matching Vista_* methods read them.
''' </summary>
Public Class OBJSCORE_HANA_ANALYTICS

    ''' <summary>
    ''' The UI application object, used only by despliega_mensaje to show modal boxes. It is copied
    ''' from Eventos.App1 when the instance is built, so reassigning Eventos.App1 later does not
    ''' reach an instance that already exists.
    ''' </summary>
    Dim App As SAPbouiCOM.Application
    Dim bRownumber As Boolean = True
    ''' <summary>
    ''' Starts True and is only ever set to False, by any step whose statement throws. The public
    ''' CrearVistas_* functions return it as their result. Nothing in this class sets it back to
    ''' True.
    ''' </summary>
    Dim VistasOK As Boolean = True

    ''' <summary>
    ''' Field initialisers run before the constructor body, so xClassDB and then sapobj already
    ''' exist when New calls carga_configuracion_ZCON1. sapobj is taken once per instance from
    ''' xClassDB.RetornaClase, and every later GetConfig and GetTaxCodes call reuses it.
    ''' </summary>
    Dim xClassDB As New RCLASS
    ''' <summary>
    ''' Late-bound Object: GetConfig and GetTaxCodes are resolved at run time, so a wrong member
    ''' name fails only when that line runs.
    ''' </summary>
    Dim sapobj As Object = xClassDB.RetornaClase
    Dim CMD As New OdbcCommand()
    ''' <summary>
    ''' Starts as an empty DataTable and then holds the tax codes from the most recent Inicializar_*
    ''' call on this instance. The public functions and the sales Vista_* methods test its
    ''' Rows.Count, so it also decides whether views are created at all. On a fresh instance, before
    ''' any load, the count is 0 and the no-codes path is taken instead of an exception.
    ''' </summary>
    Dim dttcodigos As New DataTable
    Dim dtt As New DataTable

    ''' <summary>
    ''' Iva_exe and str_iva_exe both receive U_Ivaexe. Iva_exe is the one tested for a blank value;
    ''' str_iva_exe is spliced between single quotes into every NO_AFECTO subquery, so it must be a
    ''' bare code with no quote in it. str_iva is set only by carga_configuracion_ZCON1, as the
    ''' first three characters: "IVA_Exe" gives "IVA". A blank setting leaves str_iva as "", because
    ''' the fallback runs after the Left call.
    ''' </summary>
    Dim config, Bol_Reserv, Iva_exe, str_iva_exe, str_iva As String
    ''' <summary>
    ''' Pieces of SQL text. str_Basico, str_FROM_Union and str_FROM_Union1 hold the head and tail of
    ''' the sales views. str_fac, str_ndebito and str_NC hold finished purchase statements. The
    ''' Str_Factura_3ro* strings and str_fac_nul are the arms of the purchase OTROS views. Each
    ''' Vista_* method assigns the head and tail it executes before running them. State therefore
    ''' carries from an Inicializar_* call to the views only through the per-code fragments, the
    ''' code lists, Cont_Impto and str_iva_exe.
    ''' </summary>
    Dim str_Basico, str_fac, str_ndebito, str_ndebito_2, str_FROM_Union, str_FROM_Union1, str_ncredito, str_FROM_Union2, str_fac3ro, Str_Factura_3ro As String
    Dim str_fac_nul, str_final As String
    Dim str_impto_nul, str_impto_nul_final As String
    ''' <summary>
    ''' Per-code column fragments, rebuilt by every Inicializar_* call. Each entry has the form
    ''' expression AS "label", with a trailing comma, so a fragment splices straight after NO_AFECTO
    ''' and TOTAL follows the last comma. _I correlates with the invoice header of the book being
    ''' built, _FI with the down-payment header and _C with the credit-note header. _3ro and _3 feed
    ''' the two document arms of the purchase OTROS views. str_lista_in is the quoted list of every
    ''' flagged code.
    ''' </summary>
    Dim str_lista_in, str_Impuesto_I, str_Impuesto_FI, str_Impuesto_C, str_Impuesto_3ro, str_Impuesto_3 As String
    ''' <summary>
    ''' Counts the codes in the last purchase load; only the purchase initializers set it. The sales
    ''' NULOS arms count dttcodigos.Rows directly, so this value matters only to the purchase OTROS
    ''' views.
    ''' </summary>
    Dim Cont_Impto As Integer = 0
    ''' <summary>
    ''' Quoted, comma-separated code lists such as 'A','B'. Either list stays empty when no code of
    ''' its kind is flagged. Every Vista_* tests them against "" before splicing them, because an
    ''' empty IN () is not valid HANA SQL.
    ''' </summary>
    Dim str_lista_in_4 As String = ""
    Dim str_lista_in_5 As String = ""
    Dim str_Impuesto_T As String = ""
    Dim str_tot As String = ""
    Dim str_NC As String = ""
    Dim str_Impuesto_3ro_tot As String = ""
    Dim Str_Factura_3ro_Antic As String = ""
    Dim str_Impuesto_3_tot As String = ""
    ''' <summary>
    ''' Class-level counter used by the For loops that pad the NULOS arms. The loops in the
    ''' Inicializar_* methods declare their own i, which hides this field inside those loops.
    ''' </summary>
    Dim i As Integer

    ''' <summary>
    ''' codigo and str_Lname hold the current code and its column label while a loop runs. Both are
    ''' spliced into SQL as they are: codigo between single quotes and str_Lname between double
    ''' quotes. A code or label that contains the matching quote character therefore breaks the
    ''' CREATE statement. str holds the statement being built and is reassigned freely; the purchase
    ''' OTROS methods use it for several different pieces in turn.
    ''' </summary>
    Dim codigo, str, str_Lname As String
    Dim VERIFICACATALOGO_HANA As VERIFICACATALOGO_HANA

    ''' <summary>
    ''' Shared by every instance of the class. Each step takes a fresh recordset for one statement
    ''' and hands it to Consultas.LiberarObjetos before the next step, so two rebuilds must not run
    ''' at the same time.
    ''' </summary>
    Public Shared oRss As SAPbobsCOM.Recordset

    ''' <summary>
    ''' App must be set before the configuration load, because a load failure is reported through
    ''' App.MessageBox.
    ''' </summary>
    Public Sub New()
        App = Eventos.App1
        ' Runs on every construction, so each new instance rereads @ZCON1 and has Iva_exe and
        ' str_iva_exe set before any public function is called.
        carga_configuracion_ZCON1()
    End Sub

    ''' <summary>
    ''' A modal message box: it blocks the add-in until the user closes it, so every failing step in
    ''' a rebuild shows its own box.
    ''' </summary>
    Private Sub despliega_mensaje(ByVal Msg As String)
        ' The second argument makes button 1 the default, and "Ok" is the only caption given, so
        ' the box shows a single button. The return value is ignored; the rebuild continues once
        ' the user closes the box.
        App.MessageBox(Msg, 1, "Ok")
    End Sub

    ''' <summary>
    ''' Reads row 0 of GetConfig("1"). If there is no row or a column is missing, the exception is
    ''' caught, a message is shown and the method returns before the IVA_Exe fallback below, so
    ''' Iva_exe and str_iva_exe keep whatever they held before.
    ''' </summary>
    Private Sub carga_configuracion_ZCON1()
        Try
            ' GetConfig is resolved at run time, and its result is assigned to a DataTable field.
            ' If it returns something that cannot be converted, the assignment throws and lands in
            ' the general Catch. Only row 0 is read; any further rows are ignored.
            dtt = sapobj.GetConfig("1")
            ' A missing column makes Item throw, and an empty table makes Rows(0) throw. Both
            ' kinds of exception land in the general Catch below, not the ODBC one.
            config = dtt.Rows(0).Item("U_WHType").ToString
            Bol_Reserv = dtt.Rows(0).Item("U_Ind_BRV").ToString
            ' ToString on a DBNull gives an empty string, so a null U_Ivaexe behaves like a blank
            ' one and reaches the fallback below.
            Iva_exe = dtt.Rows(0).Item("U_Ivaexe").ToString()
            str_iva_exe = dtt.Rows(0).Item("U_Ivaexe").ToString()
            str_iva = Left(str_iva_exe, 3)
        Catch ex As OdbcException
            despliega_mensaje("No se pudo Rescatar Configuración en @ZCON1, Verifique...")
            Exit Sub
        Catch ex As Exception
            despliega_mensaje("No se pudo Rescatar Configuración en @ZCON1, Verifique...")
            Exit Sub
        End Try
        ' A blank U_Ivaexe falls back to the code IVA_Exe. str_iva_exe is the code whose BaseSum
        ' fills NO_AFECTO in every view.
        If Iva_exe = "" Then
            Iva_exe = "IVA_Exe"
            str_iva_exe = "IVA_Exe"
        End If
    End Sub

    ''' <summary>
    ''' Order matters. Every view name goes to DeleteObjectDB before anything is created, because
    ''' HANA refuses CREATE VIEW on an existing name. The codes are loaded before any view text is
    ''' built, since the views' columns come from them. The procedure is created last because its
    ''' body reads all four views. If the codes never loaded, dttcodigos is Nothing, the Rows check
    ''' throws and the function returns False. With zero codes, only a message is shown and VistasOK
    ''' is returned as it stands.
    ''' </summary>
    Public Function CrearVistas_Libro_Compras() As Boolean

        Try
            Dim VERIFICACATALOGO_HANA As New VERIFICACATALOGO_HANA
            VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_COMPRAS_FACT")
            VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_COMPRAS_NDEB")
            VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_COMPRAS_NCRE")
            VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_COMPRAS_OTROS")

            ' Only the codes are reloaded here; @ZCON1 is not reread. str_iva_exe in these views
            ' is therefore whatever the constructor, or the last sales initializer run on this
            ' instance, left behind.
            Inicializar_Libro_Compras()

            ' Rows.Count is used as a Boolean: any non-zero count is True.
            If dttcodigos.Rows.Count Then
                ' Each Vista_* catches the failure of its own statement and records it in
                ' VistasOK, so one failed view does not stop the later steps. The procedure step
                ' then fails as well when a view it reads is missing, because both its OUT type
                ' and its body name those views.
                Vista_Libro_Compras_Fact()
                Vista_Libro_Compras_Ndeb()
                Vista_Libro_Compras_Ncre()
                Vista_Libro_Compras_Otros()
                Crea_Proc_SBO_SP_VIEW_LIBCOM()
            Else
                despliega_mensaje("No Existen Códigos asociados a Libro de Compras en ZTAX")
            End If

            Return VistasOK

        Catch ex As Exception
            ' This Catch shows no message of its own. The only box on this path is any one that
            ' Inicializar_Libro_Compras has already shown.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds one output column per purchase-flagged code. The column is named with U_Lname, or
    ''' with the code itself when U_Lname is blank. Two codes with the same label produce duplicate
    ''' column names and the CREATE VIEW fails. str_Impuesto_I and str_Impuesto_3 correlate on OPCH,
    ''' str_Impuesto_FI and str_Impuesto_3ro on ODPO, and str_Impuesto_C on ORPC.
    ''' </summary>
    Private Sub Inicializar_Libro_Compras()

        Try

            ' Every fragment and list is emptied first, so a second rebuild on the same instance
            ' does not append new columns to the previous run's text. Cont_Impto is zeroed for the
            ' same reason, since the NULOS padding depends on it.
            str_lista_in = ""
            str_Impuesto_I = ""
            str_Impuesto_FI = ""
            str_Impuesto_C = ""
            str_Impuesto_3ro = ""
            str_Impuesto_3 = ""
            str_lista_in_4 = ""
            str_lista_in_5 = ""
            Cont_Impto = 0

            ' Cleared before the call so that, if GetTaxCodes throws, dttcodigos stays Nothing
            ' rather than holding an earlier run's codes. The caller's Rows check then throws and
            ' lands in its Catch.
            dttcodigos = Nothing
            ' The purchase book takes the codes flagged U_Lc_fg and the sales book those flagged
            ' U_Lv_fg, so a code flagged in both appears in both books. The filter text goes to
            ' GetTaxCodes as it is.
            dttcodigos = sapobj.GetTaxCodes("""U_Lc_fg"" = 'Y' ")

            If dttcodigos.Rows.Count Then

                ' The row order of dttcodigos fixes the order of the per-code columns. All
                ' fragments are appended in this one loop, so the codes appear in the same
                ' relative order in every view built from them. The union in the procedure matches
                ' columns by position, so it depends on that order.
                For i As Integer = 0 To dttcodigos.Rows.Count - 1
                    codigo = dttcodigos.Rows(i).Item("Code").ToString

                    ' A null U_Lname also converts to an empty string through ToString, so it too
                    ' falls back to the code. Example: code X1 with a blank U_Lname gives a column
                    ' named X1.
                    If dttcodigos.Rows(i).Item("U_Lname").ToString = "" Then
                        str_Lname = codigo
                    Else
                        str_Lname = dttcodigos.Rows(i).Item("U_Lname").ToString
                    End If
                    ' Counted for every code, whatever its type. The NULOS arm of
                    ' LIBRO_COMPRAS_OTROS uses this count to decide how many zero columns to
                    ' write.
                    Cont_Impto += 1

                    ' U_Type selects the source table. OSTA codes are summed from the tax tables
                    ' (PCH4, DPO4, RPC4) by StaCode. OWHT codes come from the withholding tables
                    ' (PCH5, DPO5, RPC5) by WTCode, which link to the header through AbsEntry
                    ' rather than DocEntry. Any other type adds only an invoice column and is
                    ' totalled together with the OSTA codes.
                    Select Case dttcodigos.Rows(i).Item("U_Type").ToString

                        Case "OSTA"

                            ' IFNULL(SUM(...),0) turns "no tax row for this code" into 0. Without
                            ' it the column would be null, and so would any arithmetic that uses
                            ' it. The ObjectType or ObjType filter must belong to the same header
                            ' table that the subquery correlates with.
                            str_Impuesto_I = str_Impuesto_I + _
                            vbCrLf + " (IFNULL((SELECT SUM(""TaxSum"") FROM """ + Generales.BaseHANA + _
                            """.""PCH4"" WHERE ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + _
                            "' AND ""ObjectType"" = 18),0)) AS """ + str_Lname + ""","

                            ' Carries the same amount as the _I entry, without the outer
                            ' parentheses. It feeds the second, invoice-based arm of
                            ' LIBRO_COMPRAS_OTROS, so it correlates with OPCH and filters PCH4 on
                            ' 18.
                            str_Impuesto_3 = str_Impuesto_3 + _
                            vbCrLf + " IFNULL((SELECT  SUM(""TaxSum"") FROM """ + Generales.BaseHANA + _
                            """.""PCH4"" WHERE  ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + _
                            "' AND ""ObjectType"" = 18),0)  AS """ + str_Lname + """, "

                            str_Impuesto_FI = str_Impuesto_FI + vbCrLf + _
                            " IFNULL((SELECT SUM(""TaxSum"") FROM """ + Generales.BaseHANA + _
                            """.""DPO4"" WHERE ""ODPO"".""DocEntry"" = ""DPO4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + _
                            "' AND ""ObjectType"" = 204),0) AS """ + str_Lname + ""","


                            ' Feeds the first, down-payment arm of LIBRO_COMPRAS_OTROS. It
                            ' therefore correlates with ODPO and filters DPO4 on 204, matching the
                            ' header that arm reads.
                            str_Impuesto_3ro = str_Impuesto_3ro + _
                            vbCrLf + " IFNULL((SELECT SUM(""TaxSum"") FROM """ + Generales.BaseHANA + _
                            """.""DPO4"" WHERE ""ODPO"".""DocEntry"" = ""DPO4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + _
                            "' AND ""ObjectType"" = 204),0)  AS """ + str_Lname + """, "

                            ' Credit-note columns are negated so that, added to invoice rows, they
                            ' reduce the book totals. A credit note with 190 of this tax shows
                            ' -190.
                            str_Impuesto_C = str_Impuesto_C + _
                            vbCrLf + " (IFNULL((SELECT SUM(""TaxSum"") FROM """ + Generales.BaseHANA + _
                            """.""RPC4"" WHERE ""ORPC"".""DocEntry"" = ""RPC4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + _
                            "' AND ""ObjectType"" = 19),0)  * -1) AS """ + str_Lname + """, "

                            ' str_lista_in_4 collects the codes whose TaxSum is added into TOTAL;
                            ' str_lista_in_5 collects the withholding codes whose WTAmnt is
                            ' subtracted.
                            str_lista_in_4 = str_lista_in_4 + "'" + codigo + "',"

                        ' Withholding amounts appear positive in their own column on invoices and
                        ' down payments, and negative on credit notes. TOTAL applies its own sign
                        ' separately. Worked: a withholding of 75 on an invoice shows 75 in this
                        ' column while TOTAL subtracts 75.
                        Case "OWHT"

                            str_Impuesto_I = str_Impuesto_I + vbCrLf + _
                            " (IFNULL((SELECT SUM(""WTAmnt"") FROM """ + Generales.BaseHANA + _
                            """.""PCH5"" WHERE ""OPCH"".""DocEntry"" = ""PCH5"".""AbsEntry"" AND ""LogInstanc"" = 0 AND ""WTCode"" = '" + codigo + _
                            "' AND ""ObjType"" = 18),0))  AS """ + str_Lname + """, "

                            str_Impuesto_3 = str_Impuesto_3 + _
                            vbCrLf + " IFNULL((SELECT  SUM(""WTAmnt"") FROM """ + Generales.BaseHANA + _
                            """.""PCH5"" WHERE  ""OPCH"".""DocEntry"" = ""PCH5"".""AbsEntry"" AND ""LogInstanc"" = 0 AND ""WTCode"" = '" + codigo + _
                            "' AND ""ObjType"" = 18),0)  AS """ + str_Lname + """, "

                            str_Impuesto_FI = str_Impuesto_FI + vbCrLf + _
                            " IFNULL((SELECT SUM(""WTAmnt"") FROM """ + Generales.BaseHANA + _
                            """.""DPO5"" WHERE ""ODPO"".""DocEntry"" = ""DPO5"".""AbsEntry"" AND ""LogInstanc"" = 0 AND ""WTCode"" = '" + codigo + _
                            "' AND ""ObjType"" = 204),0) AS """ + str_Lname + ""","


                            str_Impuesto_3ro = str_Impuesto_3ro + _
                            vbCrLf + " IFNULL((SELECT SUM(""WTAmnt"") FROM """ + Generales.BaseHANA + _
                            """.""DPO5"" WHERE ""ODPO"".""DocEntry"" = ""DPO5"".""AbsEntry"" AND ""LogInstanc"" = 0 AND ""WTCode"" = '" + codigo + _
                            "' AND ""ObjType"" = 204),0) AS """ + str_Lname + """, "

                            str_Impuesto_C = str_Impuesto_C + _
                                                        vbCrLf + " (IFNULL((SELECT SUM(""WTAmnt"") FROM """ + Generales.BaseHANA + _
                                                        """.""RPC5"" WHERE ""ORPC"".""DocEntry"" = ""RPC5"".""AbsEntry"" AND ""LogInstanc"" = 0 AND ""WTCode"" = '" + codigo + _
                                                        "' AND ""ObjType"" = 19),0)  * -1)   AS """ + str_Lname + """, "

                            str_lista_in_5 = str_lista_in_5 + "'" + codigo + "',"

                        Case Else

                            str_Impuesto_I = str_Impuesto_I + _
                            vbCrLf + " (IFNULL((SELECT SUM(""TaxSum"") FROM """ + Generales.BaseHANA + _
                            """.""PCH4"" WHERE ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + _
                            "' AND ""ObjectType"" = 18),0)) AS """ + str_Lname + ""","

                            ' Other-type codes go into str_lista_in_4, so their TaxSum is added
                            ' into TOTAL exactly like an OSTA code.
                            str_lista_in_4 = str_lista_in_4 + "'" + codigo + "',"

                    End Select

                    ' str_lista_in holds every flagged code. It feeds the IN (...) filters that
                    ' decide which documents enter the book at all.
                    str_lista_in = str_lista_in + "'" + codigo + "',"

                Next

                ' Drops the trailing comma, turning 'A','B', into 'A','B'. This runs only inside
                ' the Rows.Count branch, so str_lista_in always holds at least one code here. The
                ' _4 and _5 lists are checked first because either may be empty, and Remove on an
                ' empty string would throw.
                str_lista_in = str_lista_in.Remove(str_lista_in.Length - 1, 1)
                If str_lista_in_4 <> "" Then str_lista_in_4 = str_lista_in_4.Remove(str_lista_in_4.Length - 1, 1)
                If str_lista_in_5 <> "" Then str_lista_in_5 = str_lista_in_5.Remove(str_lista_in_5.Length - 1, 1)

            Else
                ' With zero codes this box appears here and the caller then shows the same text
                ' again, so the user closes two boxes.
                despliega_mensaje("No Existen Códigos asociados a Libro de Compras en ZTAX")
            End If
        Catch ex As OdbcException
            ' If the failure comes after GetTaxCodes has returned, dttcodigos keeps its rows and
            ' the fragments hold whatever was appended before the exception. The caller then still
            ' builds the views from that partial text.
            despliega_mensaje("No se pudo Rescatar Códigos asociados a Libro de Compras en @ZTAX, Verifique...")
        Catch ex As Exception
            despliega_mensaje("No se pudo Rescatar Códigos asociados a Libro de Compras en @ZTAX, Verifique...")
        End Try

    End Sub

    Private Sub Vista_Libro_Compras_Fact()

        'VISTA LIBRO COMPRAS Facturas
        str = "CREATE VIEW """ + Generales.BaseHANA + """.""LIBRO_COMPRAS_FACT"" as" + _
            " SELECT ""A"".*, case when ""TIPO""=5 then ""NUMERO"" else '0' end as DUMMY FROM " + vbCrLf + _
            " ( /* FACTURAS */ " + vbCrLf + _
            " SELECT CASE WHEN ""Indicator"" = " + _
                                            "(SELECT  IFNULL(""U_Ind_Ndeb"",' ') " + vbCrLf + _
                                            " FROM """ + Generales.BaseHANA + _
                                            """.""@ZCON1"" where ""Code"" = '1' ) THEN '3' " + _
                "                ELSE CASE WHEN ""Indicator"" = " + _
                                            "(SELECT  IFNULL(""U_Ind_Fcom"",' ') " + _
                                            "FROM """ + Generales.BaseHANA + _
                                            """.""@ZCON1"" where ""Code"" = '1') THEN '5' ELSE '1' END END AS ""TIPO"", " + vbCrLf + _
            " ""DocNum"" AS ""DOCUM"",  CASE WHEN ""Indicator"" = " + _
                                        "(SELECT  IFNULL(""U_Indic_Di"",' ') " + _
                                        "  FROM """ + Generales.BaseHANA + _
                                        """.""@ZCON1"" where ""Code"" = '1' AND IFNULL(""U_NUMFACT"",'') <> '') " + _
                                        "  THEN  CAST (""U_NUMFACT"" AS NVARCHAR (20)) " + _
                                        "  ELSE  CAST (IFNULL(""FolioNum"",""DocNum"") AS NVARCHAR (20)) End As ""NUMERO"",  " + _
            """TaxDate"" AS ""FECHA"", ""LicTradNum"" AS ""RUT"", " + vbCrLf + _
            " ""CardName"" AS ""DESCRIPCION"",  ( (SELECT IFNUll(SUM(""LineTotal""),0) from """ + Generales.BaseHANA + _
            """.""PCH1"" WHERE ""PCH1"".""DocEntry"" = ""OPCH"".""DocEntry"" And IFNULL(""PCH1"".""TaxOnly"",'N') = 'N') - ""DiscSum"" - ""DpmAmnt"" + ""TotalExpns"") " + _
            " AS ""NETO"",  " + vbCrLf + _
            "( (IFNULL((SELECT SUM(""BaseSum"") FROM """ + Generales.BaseHANA + _
            """.""PCH4"" WHERE  ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" _
            + str_iva_exe + "' AND ""ObjectType"" = 18),0)))  " + _
            """NO_AFECTO"", "

        ' The literal 0 keeps TOTAL valid SQL when no code adds tax. Example: with only
        ' withholding codes flagged, the expression reads 0 + ((withholding) * -1).
        str_Impuesto_T = " 0 "
        If str_lista_in_4 <> "" Then _
            str_Impuesto_T = vbCrLf + " (IFNULL((SELECT SUM(""TaxSum"") FROM """ + Generales.BaseHANA + _
            """.""PCH4"" WHERE  ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" " + _
            " AND ""LogInstanc"" = 0 AND ""ObjectType"" = 18 AND ""StaCode"" IN ( " + str_lista_in_4 + " )),0)) "

        ' Withholding enters TOTAL with its sign flipped. Worked: NETO 750, RoundDif 0, VAT 142.5
        ' and withholding 75 give a TOTAL of 817.5.
        If str_lista_in_5 <> "" Then str_Impuesto_T = str_Impuesto_T + _
            " + ( (IFNULL((SELECT SUM(""WTAmnt"") FROM """ + Generales.BaseHANA + _
            """.""PCH5"" WHERE  ""OPCH"".""DocEntry"" = ""PCH5"".""AbsEntry"" AND ""LogInstanc"" = 0  AND ""ObjType"" = 18 AND ""WTCode"" IN ( " + str_lista_in_5 + " )),0) * -1 )) "

        ' TOTAL repeats the NETO formula, adds RoundDif, and then adds the tax expression built
        ' above.
        str_tot = " ( (SELECT IFNULL(SUM(""LineTotal""),0) from """ + Generales.BaseHANA + _
            """.""PCH1"" WHERE ""PCH1"".""DocEntry"" = ""OPCH"".""DocEntry"" and IFNULL(""PCH1"".""TaxOnly"",'N') = 'N') - " + _
            "  ""DiscSum"" - ""DpmAmnt"" +  ""TotalExpns"" + ""RoundDif"" + " + str_Impuesto_T + " )"

        ' Column order here is: the fixed columns, one column per code from str_Impuesto_I, TOTAL,
        ' FECHACON, CLASIF, DocEntry, and finally DUMMY from the outer SELECT. The procedure's
        ' union depends on every view keeping this order.
        str_fac = str + str_Impuesto_I + vbCrLf + str_tot + _
            "  AS TOTAL,  " + vbCrLf + " ""DocDate"" AS ""FECHACON"", ""Indicator"" AS ""CLASIF"", ""DocEntry"" FROM """ + Generales.BaseHANA + _
            """.""OPCH""  LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
        ' This branch-access filter is repeated in every view. A @ZBPL1 row whose U_BPLId is null
        ' or -1 matches every document; any other row matches only documents with that BPLId. The
        ' inner join to @ZBPL2 that follows keeps only rows whose U_BPLUsr is listed there. So a
        ' document with no matching @ZBPL1 row is dropped as well, because a null U_BPLUsr never
        ' compares equal.
        str_fac = str_fac + " FROM """ + Generales.BaseHANA + _
            """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""OPCH"".""BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + _
            """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr""  where ""OPCH"".""DocEntry"" in " + _
            " (SELECT DISTINCT ""DocEntry"" FROM """ + Generales.BaseHANA + _
            """.""PCH4"" left join  """ + Generales.BaseHANA + _
            """.""PCH5"" on ""AbsEntry"" = ""DocEntry"" " + _
            "where ""DocSubType"" <> 'DM' and  ""PCH4"".""StaCode"" IN (" + _
            str_lista_in + ") AND (""PCH5"".""AbsEntry"" IS NULL OR " + _
            "(""PCH5"".""AbsEntry"" IS NOT NULL AND ""PCH5"".""TaxbleAmnt"" = 0 AND ""PCH5"".""WTAmnt"" = 0))))  " + _
            vbCrLf + " AS ""A"" ORDER BY ""TIPO"", DUMMY, ""FECHA"", ""NUMERO"" " + vbCrLf + " /* FIN FACTURAS */ " + vbCrLf

        ' The whole statement is now in str. Its outer SELECT adds DUMMY, which copies NUMERO on
        ' TIPO 5 rows and is '0' elsewhere, so TIPO 5 rows sort by number before date while other
        ' rows sort by date. NUMERO is text, so '10' sorts before '9'.
        str = str_fac
        CMD = Nothing

        Try
            ' Each statement gets its own recordset, which is handed to Consultas.LiberarObjetos
            ' right after it runs.
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' A CREATE VIEW returns no rows. DoQuery raises when HANA rejects the statement, and
            ' that error's text is what the message box shows after the view name.
            oRss.DoQuery(str)

        Catch ex As Exception
            ' The failure is shown and recorded in VistasOK, but the remaining steps still run, so
            ' one failing view does not stop the others from being created.
            despliega_mensaje("LIBRO_COMPRAS_FACT: " + ex.Message)
            VistasOK = False
        End Try

        ' Runs whether or not the statement failed, since it sits after the Try. If
        ' GetBusinessObject itself threw, oRss still refers to the previous step's recordset when
        ' this call is made.
        Consultas.LiberarObjetos(oRss)

    End Sub

    Private Sub Vista_Libro_Compras_Ndeb()

        ' Debit notes: OPCH documents with DocSubType 'DM', always TIPO '3'. NETO here does not
        ' subtract DpmAmnt, unlike the invoice view. The column layout must stay identical to
        ' LIBRO_COMPRAS_FACT for the union in SBO_SP_VIEW_LIBCOM.
        str = "CREATE VIEW """ + Generales.BaseHANA + """.""LIBRO_COMPRAS_NDEB"" as" + _
               " SELECT ""A"".*, case when ""TIPO""=5 then ""NUMERO"" else '0' end as DUMMY FROM " + vbCrLf + _
               " /* NOTA DEBITO */ " + vbCrLf + _
               " ( SELECT '3' AS ""TIPO"", ""DocNum"" AS ""DOCUM"",  CAST (IFNULL(""FolioNum"",""DocNum"") AS NVARCHAR (20)) As ""NUMERO"",  ""TaxDate"" AS ""FECHA"", " + _
               " ""LicTradNum"" AS ""RUT"", ""CardName"" AS ""DESCRIPCION""," + vbCrLf + _
               " ( (SELECT IFNULL(SUM(""LineTotal""),0) from """ + Generales.BaseHANA + _
               """.""PCH1"" WHERE ""PCH1"".""DocEntry"" = ""OPCH"".""DocEntry"" And IFNULL(""PCH1"".""TaxOnly"",'N') = 'N') - ""DiscSum"" " + _
               " + ""TotalExpns"" )  AS ""NETO"", " + vbCrLf + _
               " ( (IFNULL((SELECT SUM(""BaseSum"") FROM """ + Generales.BaseHANA + _
               """.""PCH4"" WHERE  ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + _
               str_iva_exe + "' AND ""ObjType"" = 18),0))) ""NO_AFECTO"", " + vbCrLf

        str_Impuesto_T = " 0 "
        If str_lista_in_4 <> "" Then _
            str_Impuesto_T = vbCrLf + " (IFNULL((SELECT SUM(""TaxSum"") FROM """ _
            + Generales.BaseHANA + """.""PCH4"" WHERE  ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" " + _
            " AND ""LogInstanc"" = 0 AND ""ObjectType"" = 18 AND ""StaCode"" IN ( " _
            + str_lista_in_4 + " )),0)) "

        If str_lista_in_5 <> "" Then
            str_Impuesto_T = str_Impuesto_T + " +  ((IFNULL((SELECT SUM(""WTAmnt"") FROM """ _
            + Generales.BaseHANA + """.""PCH5"" WHERE  ""OPCH"".""DocEntry"" = ""PCH5"".""AbsEntry"" " + _
            " AND ""LogInstanc"" = 0  AND ""ObjType"" = 18 AND ""WTCode"" IN ( " + str_lista_in_5 + " )),0)) * -1 ) "
        End If

        ' TOTAL is the NETO formula plus RoundDif plus the tax expression, again with no DpmAmnt
        ' term. Worked: NETO 950, RoundDif 0, VAT 180.5 and no withholding give 1130.5.
        str_tot = " ( (SELECT IFNULL(SUM(""LineTotal""),0) from """ + Generales.BaseHANA + _
            """.""PCH1"" WHERE ""PCH1"".""DocEntry"" = ""OPCH"".""DocEntry"" and IFNULL(""PCH1"".""TaxOnly"",'N') = 'N') - " + _
            "  ""DiscSum"" +  ""TotalExpns"" + ""RoundDif"" + " + str_Impuesto_T + " )"

        str_ndebito = str + str_Impuesto_I + vbCrLf + str_tot + _
        "  AS TOTAL,  " + vbCrLf + " ""DocDate"" AS ""FECHACON"", ""Indicator"" AS ""CLASIF"", ""DocEntry"" FROM """ + Generales.BaseHANA + _
        """.""OPCH""  LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
        ' The document filter keeps only DocSubType 'DM'. Unlike the invoice view, it accepts a
        ' PCH5 row whose TaxbleAmnt is 0 whatever its WTAmnt. Debit notes and invoices are told
        ' apart by DocSubType alone: the same OPCH table feeds both views.
        str_ndebito = str_ndebito + " FROM """ + Generales.BaseHANA + _
            """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""OPCH"".""BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + _
            """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr""  where ""OPCH"".""DocEntry"" in " + _
            " (SELECT DISTINCT ""DocEntry"" FROM """ + Generales.BaseHANA + _
            """.""PCH4"" left join  """ + Generales.BaseHANA + _
            """.""PCH5"" on ""PCH5"".""AbsEntry"" = ""PCH4"".""DocEntry"" " + _
            "where ""DocSubType"" = 'DM' and  ""PCH4"".""StaCode"" IN (" + str_lista_in + ") AND (""PCH5"".""AbsEntry"" IS NULL OR " + _
            "(""PCH5"".""AbsEntry"" IS NOT NULL AND ""PCH5"".""TaxbleAmnt"" = 0)))" + vbCrLf + " ) AS ""A"" ORDER BY ""TIPO"", DUMMY, ""FECHA"", ""NUMERO"" " + _
            vbCrLf + " /* FIN NOTA DEBITO */ " + vbCrLf

        str = str_ndebito
        CMD = Nothing

        Try

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str)

        Catch ex As Exception
            despliega_mensaje("LIBRO_COMPRAS_NDEB: " + ex.Message)
            VistasOK = False
        End Try

        Consultas.LiberarObjetos(oRss)

    End Sub

    Private Sub Vista_Libro_Compras_Ncre()

        Dim str_NC_tot, str_impto_nul, str_tot_nul As String

        str_impto_nul = ""
        str_NC_tot = ""
        ' Starts as " 0 ", so TOTAL stays valid SQL when neither code list has entries.
        str_tot_nul = " 0 "
        str = "CREATE VIEW """ + Generales.BaseHANA + """.""LIBRO_COMPRAS_NCRE"" as" + _
            " SELECT ""A"".*, case when ""TIPO""=5 then ""NUMERO"" else '0' end as DUMMY FROM " + vbCrLf + _
            "  /* NOTAS DE CREDITO */ " + vbCrLf + _
            " ( SELECT CASE WHEN ""DocType"" = 'I' OR ""DocType"" = 'S' THEN '2' ELSE " + _
            "'4' END AS ""TIPO"", ""DocNum"" AS DOCUM, " + vbCrLf + _
            " CAST (IFNULL(""FolioNum"",""DocNum"") AS NVARCHAR (20)) As ""NUMERO"",  " + _
            """TaxDate"" AS ""FECHA"", ""LicTradNum"" AS ""RUT"", ""CardName"" AS ""DESCRIPCION"", " + vbCrLf + _
            "( ((SELECT IFNULL(SUM(""LineTotal""),0) from """ + Generales.BaseHANA + _
            """.""RPC1"" WHERE ""RPC1"".""DocEntry"" = ""ORPC"".""DocEntry"" And IFNULL(""RPC1"".""TaxOnly"",'N') = 'N') - ""DiscSum"" " + _
            "+ ""RoundDif"" + ""TotalExpns"") * -1 )  AS ""NETO"", " + vbCrLf + _
            "  ( ( (IFNULL((SELECT SUM(""BaseSum"") FROM """ + Generales.BaseHANA + _
            """.""RPC4"" WHERE  ""ORPC"".""DocEntry"" = ""RPC4"".""DocEntry"" AND ""LogInstanc"" = 0 AND " + _
            """StaCode"" = '" + str_iva_exe + "' AND ""ObjectType"" = 19),0))) * -1 ) " + _
            " ""NO_AFECTO"", "

        If str_lista_in_4 <> "" Then _
            str_tot_nul = vbCrLf + " (IFNULL((SELECT SUM(""TaxSum"") FROM """ + Generales.BaseHANA + _
            """.""RPC4"" WHERE ""ORPC"".""DocEntry"" = ""RPC4"".""DocEntry"" " + _
            " AND ""LogInstanc"" = 0 AND ""ObjectType"" = 19 AND ""StaCode"" IN ( " + _
            str_lista_in_4 + " )),0)) * -1 "

        ' Both the tax part and the withholding part are negated here. If only withholding codes
        ' are flagged, str_tot_nul reads 0 + (withholding) * -1, which is still a valid
        ' expression.
        If str_lista_in_5 <> "" Then str_tot_nul = str_tot_nul + " +  (IFNULL((SELECT SUM(""WTAmnt"") FROM """ + Generales.BaseHANA + _
            """.""RPC5"" WHERE  ""ORPC"".""DocEntry"" = ""RPC5"".""AbsEntry"" AND ""ObjType"" = 19 AND ""LogInstanc"" = 0 AND ""WTCode"" IN ( " + _
            str_lista_in_5 + " )),0)) * -1  "

        ' TOTAL is the negated line total, minus freight, plus the negated tax and withholding
        ' amounts from str_tot_nul.
        str_NC_tot = " (((SELECT IFNULL(SUM(""LineTotal""),0) from """ + Generales.BaseHANA + _
            """.""RPC1"" WHERE ""RPC1"".""DocEntry"" = ""ORPC"".""DocEntry"" and IFNULL(""RPC1"".""TaxOnly"",'N') = 'N') - " + _
            "  ""DiscSum"" + ""RoundDif"") * -1  + (""TotalExpns"" * -1) + " + vbCrLf + " " + str_tot_nul + " "
        str_NC = str + str_Impuesto_C + str_NC_tot + _
            ") AS TOTAL, " + vbCrLf + "  ""DocDate"" AS ""FECHACON"", ""Indicator"" AS ""CLASIF"", ""DocEntry"" FROM  """ + Generales.BaseHANA + _
            """.""ORPC""  LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
        str_NC = str_NC + " FROM """ + Generales.BaseHANA + _
            """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""ORPC"".""BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + _
            """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr""  where ""ORPC"".""DocEntry"" " + _
            " in (SELECT DISTINCT ""DocEntry"" FROM  """ + Generales.BaseHANA + _
            """.""RPC4"" left join   """ + Generales.BaseHANA + _
            """.""RPC5"" on " + vbCrLf + _
            " ""RPC5"".""AbsEntry"" = ""RPC4"".""DocEntry"" where  (""RPC4"".""StaCode"" IN (" + _
            str_lista_in + ") AND  ""RPC5"".""WTCode"" IN (" + _
            str_lista_in + ")) OR (""RPC5"".""AbsEntry"" IS NULL OR (""RPC5"".""AbsEntry"" IS NOT NULL AND ""RPC5"".""TaxbleAmnt"" = 0)))" + vbCrLf + _
            " /* FIN NOTAS DE CREDITO */ " + vbCrLf + " ) AS ""A"" ORDER BY ""TIPO"", DUMMY, ""FECHA"", ""NUMERO"""

        str = str_NC
        CMD = Nothing

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str)

        Catch ex As Exception
            despliega_mensaje("LIBRO_COMPRAS_NCRE: " + ex.Message)
            VistasOK = False
        End Try

        Consultas.LiberarObjetos(oRss)

    End Sub

    Private Sub Vista_Libro_Compras_Otros()

        ' LIBRO_COMPRAS_OTROS joins three arms with UNION, all typed '5'. The first holds posted
        ' down-payment invoices from ODPO. The second holds purchase invoices that carry a
        ' withholding line under a flagged code. The third holds purchase-side voids from @ZNUL1
        ' with zero amounts. UNION drops rows that are identical across arms. A document whose
        ' FolioNum appears in @ZNUL1 with origin 'C' and U_TIPO '1' is left out of the first two
        ' arms, so the voided folio shows up only as its zero row. A null FolioNum never matches a
        ' void.
        str = "CREATE VIEW """ + Generales.BaseHANA + """.""LIBRO_COMPRAS_OTROS"" as" + _
        " SELECT *, case when ""TIPO""=5 then ""NUMERO"" else '0' end as DUMMY FROM " + vbCrLf + _
        " ( SELECT ""A"".*  FROM ( " + vbCrLf + _
        " /* FACTURAS A TERCEROS DE ANTICIPOS */ " + vbCrLf + _
        " SELECT '5' AS ""TIPO"", ""DocNum"" AS ""DOCUM"",  CAST (IFNULL(""FolioNum"",""DocNum"") AS NVARCHAR (20)) As ""NUMERO"",  ""TaxDate"" AS ""FECHA"", ""LicTradNum"" AS ""RUT"", ""CardName"" AS ""DESCRIPCION"", " + _
        "( (SELECT IFNULL(SUM(""LineTotal""),0) from """ + Generales.BaseHANA + _
        """.""DPO1"" WHERE ""DPO1"".""DocEntry"" = ""ODPO"".""DocEntry"" And IFNULL(""DPO1"".""TaxOnly"",'N') = 'N') - ""DiscSum"" " + _
        " + ""TotalExpns"")  AS ""NETO""," + vbCrLf + _
        "   ( (IFNULL((SELECT SUM(""BaseSum"") FROM """ + Generales.BaseHANA + _
        """.""DPO4"" WHERE  ""ODPO"".""DocEntry"" = ""DPO4"".""DocEntry"" AND ""LogInstanc"" = 0 " + _
        " AND ""StaCode"" = '" + str_iva_exe + "' AND ""ObjectType"" = 204),0)))  " + _
        """NO_AFECTO"", " + vbCrLf

        str_Impuesto_3ro_tot = " 0 "
        If str_lista_in_4 <> "" Then _
            str_Impuesto_3ro_tot = vbCrLf + " (IFNULL((SELECT SUM(""TaxSum"") FROM """ + Generales.BaseHANA + _
            """.""DPO4"" WHERE ""ODPO"".""DocEntry"" = ""DPO4"".""DocEntry"" " + _
            " AND ""LogInstanc"" = 0 " + _
            " AND ""ObjectType"" = 204 AND ""StaCode"" IN ( " + str_lista_in_4 + " )),0)) "

        If str_lista_in_5 <> "" Then str_Impuesto_3ro_tot = str_Impuesto_3ro_tot + " +  (IFNULL((SELECT SUM(""WTAmnt"") FROM """ + Generales.BaseHANA + _
            """.""DPO5"" WHERE ""ODPO"".""DocEntry"" = ""DPO5"".""AbsEntry"" AND ""ObjType"" = 204 AND ""LogInstanc"" = 0 AND ""WTCode"" IN ( " + str_lista_in_5 + " )),0)) "

        ' Ends with a bare +, which str_Impuesto_3ro_tot completes. That string is never empty,
        ' because it starts as " 0 ".
        str_tot = " ( (SELECT IFNULL(SUM(""LineTotal""),0) from """ + Generales.BaseHANA + _
        """.""DPO1"" WHERE ""DPO1"".""DocEntry"" = ""ODPO"".""DocEntry"" and IFNULL(""DPO1"".""TaxOnly"",'N') = 'N') - " + _
        "  ""DiscSum"" +  ""TotalExpns"" + ""RoundDif"" + "
        ' This string opens two parentheses that it does not close. Str_Factura_3ro closes the
        ' inner one (AS a) and str_fac_nul closes the outer one (AS FIN). The three strings form
        ' valid SQL only when they are joined in that order.
        Str_Factura_3ro_Antic = str + vbCrLf + str_Impuesto_3ro + str_tot + _
            str_Impuesto_3ro_tot + " ) as ""TOTAL"", " + vbCrLf + " ""DocDate"" AS ""FECHACON"", ""Indicator"" AS ""CLASIF"", ""DocEntry"" FROM  """ + Generales.BaseHANA + _
            """.""ODPO""  LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
        ' The down-payment arm keeps ODPO rows that meet all four conditions: posted; FolioNum
        ' with no purchase void in @ZNUL1; passing the branch filter; and a flagged code in DPO4
        ' with either no DPO5 row or one whose TaxbleAmnt is 0.
        Str_Factura_3ro_Antic = Str_Factura_3ro_Antic + " FROM """ + Generales.BaseHANA + _
            """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""ODPO"".""BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + _
            """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " + vbCrLf + _
            " LEFT JOIN """ + Generales.BaseHANA + _
            """.""@ZNUL1"" AS Z ON ""Z"".""U_ORIG_DOC"" = 'C'" + _
            " AND ""Z"".""U_TIPO"" = '1' AND ""FolioNum"" = ""Z"".""U_NUMERO"" WHERE " + _
            "(""Z"".""U_NUMERO"" IS NULL) AND ""ODPO"".""Posted"" = 'Y' AND ""ODPO"".""DocEntry"" IN " + _
            " (SELECT DISTINCT ""DocEntry"" FROM """ + Generales.BaseHANA + _
            """.""DPO4"" LEFT JOIN """ + Generales.BaseHANA + _
            """.""DPO5"" ON ""AbsEntry"" = ""DocEntry"" WHERE ""DPO4"".""StaCode"" IN (" + _
            str_lista_in + ") " + _
            " AND (""DPO5"".""AbsEntry"" IS NULL OR (""DPO5"".""AbsEntry"" IS NOT NULL AND ""DPO5"".""TaxbleAmnt"" = 0)) )" + _
            " /* FIN FACTURAS A TERCEROS DE ANTICIPOS */ " + vbCrLf

        ' This string starts with UNION, so it is valid only when appended after
        ' Str_Factura_3ro_Antic.
        str = " /* FACTURAS A TERCEROS */ " + vbCrLf + _
            " UNION " + vbCrLf + _
            " SELECT '5' AS ""TIPO"", ""DocNum"" AS ""DOCUM"",  CAST (IFNULL(""FolioNum"",""DocNum"") AS NVARCHAR (20)) As ""NUMERO"",  ""TaxDate"" AS ""FECHA"", ""LicTradNum"" AS ""RUT"", ""CardName"" AS ""DESCRIPCION"", " + _
            "( (SELECT IFNULL(SUM(""LineTotal""),0) from """ + Generales.BaseHANA + _
            """.""PCH1"" WHERE ""PCH1"".""DocEntry"" = ""OPCH"".""DocEntry"" And IFNULL(""PCH1"".""TaxOnly"",'N') = 'N') - ""DiscSum"" " + _
            " + ""TotalExpns"" )  AS ""NETO"", " + vbCrLf + _
            " ( (IFNULL((SELECT SUM(""BaseSum"") FROM """ + Generales.BaseHANA + _
            """.""PCH4"" WHERE  ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + _
            str_iva_exe + "' AND ""ObjType"" = 18),0))) ""NO_AFECTO"", " + vbCrLf

        str_Impuesto_3_tot = " 0 "
        If str_lista_in_4 <> "" Then _
             str_Impuesto_3_tot = vbCrLf + " (IFNULL((SELECT SUM(""TaxSum"") FROM """ + Generales.BaseHANA + _
             """.""PCH4"" WHERE  ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" " + _
            " AND ""LogInstanc"" = 0 AND " + _
            " ""ObjType"" = 18 AND ""StaCode"" IN ( " + str_lista_in_4 + " )),0)) "

        If str_lista_in_5 <> "" Then
            str_Impuesto_3_tot = str_Impuesto_3_tot + " +  ((IFNULL((SELECT SUM(""WTAmnt"") FROM """ + Generales.BaseHANA + _
            """.""PCH5"" WHERE  ""OPCH"".""DocEntry"" = ""PCH5"".""AbsEntry"" AND ""ObjType"" = 18 AND " + _
            " ""LogInstanc"" = 0 AND ""WTCode"" IN ( " + str_lista_in_5 + " )),0)) * -1 ) "
        End If
        ' Reset on every call, so the padding below is rebuilt from the current Cont_Impto rather
        ' than growing across calls on the same instance.
        str_impto_nul = ""
        str_impto_nul_final = " "

        ' Unlike the TOTAL strings of the other views, this one has no closing parenthesis. The "
        ' ) AS TOTAL" in Str_Factura_3ro supplies it.
        str_tot = " ( (SELECT IFNULL(SUM(""LineTotal""),0) from """ + Generales.BaseHANA + _
            """.""PCH1"" WHERE ""PCH1"".""DocEntry"" = ""OPCH"".""DocEntry"" and IFNULL(""PCH1"".""TaxOnly"",'N') = 'N') - " + _
            "  ""DiscSum"" +  ""TotalExpns"" + ""RoundDif"" + " + vbCrLf + " " + _
            str_Impuesto_3_tot
        ' Requiring PCH5.WTCode IN (...) turns the left join into a match requirement. Only
        ' invoices with a withholding line under a flagged code enter this arm.
        Str_Factura_3ro = str + str_Impuesto_3 + str_tot + _
            "  ) AS ""TOTAL"", " + vbCrLf + " ""DocDate"" AS ""FECHACON"", ""Indicator"" AS ""CLASIF"", ""DocEntry"" FROM """ + Generales.BaseHANA + _
            """.""OPCH"" " + _
        "LEFT JOIN """ + Generales.BaseHANA + _
            """.""@ZNUL1"" AS ""Z"" ON " + _
        " ""Z"".""U_ORIG_DOC"" = 'C' AND ""Z"".""U_TIPO"" = '1'  AND ""OPCH"".""FolioNum"" = " + _
        " ""Z"".""U_NUMERO""  LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
        Str_Factura_3ro = Str_Factura_3ro + " FROM """ + Generales.BaseHANA + _
            """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""OPCH"".""BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + _
            """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr""  WHERE " + _
        "( ""Z"".""U_NUMERO""  IS  NULL) AND ""OPCH"".""DocEntry"" in " + _
        "(SELECT DISTINCT ""DocEntry"" FROM """ + Generales.BaseHANA + _
            """.""PCH4"" left join  """ + Generales.BaseHANA + _
            """.""PCH5"" on ""PCH5"".""AbsEntry"" = ""PCH4"".""DocEntry"" " + _
            "where  ""PCH4"".""StaCode""  IN (" + str_lista_in + ") AND ""PCH5"".""WTCode"" IN (" + str_lista_in + "))" + vbCrLf + _
            " /* FIN FACTURAS A TERCEROS */) AS a "

        ' Voided purchase documents come from @ZNUL1 with NETO and NO_AFECTO fixed at 0. DocEntry
        ' is 0 because there is no document behind these rows.
        str_fac_nul = vbCrLf + " /* NULOS */ " + vbCrLf + " UNION " + vbCrLf + _
            " SELECT '5' AS ""TIPO"", ""U_DOCUM"" AS ""DOCUM"",  CAST (""U_NUMERO"" AS NVARCHAR (20))  As ""NUMERO"",  ""U_FECHA"" As ""FECHA"", ""U_RUT"" As ""RUT"", ""U_DESCRIP"" As ""DESCRIPCION"", " + _
            "0 As ""NETO"", 0 As ""NO_AFECTO"", "

        ' Pads the NULOS arm so it has as many columns as the other arms. It writes Cont_Impto
        ' zeros for the per-code columns plus one more for TOTAL. With 3 codes this appends
        ' 0,0,0,0, and the trailing comma is followed by FECHACON.
        For i = 1 To Cont_Impto + 1
            str_impto_nul = str_impto_nul + "0,"
        Next
        ' U_ORIG_DOC 'C' keeps only purchase-side voids; the sales views take the others through
        ' U_ORIG_DOC <> 'C'. The ZB1B and ZB2B aliases apply the same branch filter through
        ' @ZNUL1.U_BPLId without clashing with ZB1 and ZB2.
        str_impto_nul_final = "  ""U_FECHA"" As ""FECHACON"", ""U_INDIC"" As ""CLASIF"", 0 As ""DocEntry"" FROM """ + Generales.BaseHANA + _
            """.""@ZNUL1"" " + _
                " LEFT JOIN (Select ""U_BPLId"", ""U_BPLUsr"""
        str_impto_nul_final = str_impto_nul_final + " FROM """ + Generales.BaseHANA + _
            """.""@ZBPL1"") ZB1B On (Case When IFNULL(ZB1B.""U_BPLId"",(-1)) = (-1) Then (-1) Else ""@ZNUL1"".""U_BPLId"" End) = IFNULL(ZB1B.""U_BPLId"",(-1)) JOIN (Select ""U_BPLUsr"" FROM """ + Generales.BaseHANA + _
            """.""@ZBPL2"") ZB2B On ZB1B.""U_BPLUsr"" = ZB2B.""U_BPLUsr"" " + vbCrLf + _
            " where ""U_ORIG_DOC"" = 'C') AS ""FIN"" ORDER BY ""TIPO"", DUMMY, ""FECHA"", ""NUMERO"""
        str_fac_nul = str_fac_nul + str_impto_nul + str_impto_nul_final

        str_final = " ""DocTotal"" AS ""TOTAL"", ""DocDate"" AS ""FECHACON"", ""Indicator"" AS ""CLASIF"", ""DocEntry"" " + _
            "FROM """ + Generales.BaseHANA + _
            """.""OPCH"" " + _
            "LEFT JOIN """ + Generales.BaseHANA + _
            """.""@ZNUL1"" AS ""Z"" ON " + _
            " ""Z"".""U_ORIG_DOC"" = 'C' AND ""Z"".""U_TIPO"" = '1'  AND ""OPCH"".""FolioNum"" = " + _
            " ""Z"".""U_NUMERO"" WHERE ( ""Z"".""U_NUMERO"" " + _
            " IS  NULL) AND ""OPCH"".""DocEntry"" in (SELECT DISTINCT ""DocEntry"" FROM """ + Generales.BaseHANA + _
            """.""PCH4"" left JOIN """ + Generales.BaseHANA + _
            """.""PCH5"" on ""PCH5"".""AbsEntry"" = ""PCH4"".""DocEntry"" " + _
            "where  ""PCH4"".""StaCode"" IN (" + str_lista_in + ") AND ""PCH5"".""WTCode"" IN (" + str_lista_in + "))" + vbCrLf + _
            " /* FIN FACTURAS A TERCEROS */) AS ""A"" "
        str = str + str_fac3ro + str_Impuesto_3ro + Str_Factura_3ro + str_Impuesto_3 + str_final + str_fac_nul

        ' The statement that is executed is exactly these three pieces, in this order.
        str = Str_Factura_3ro_Antic + Str_Factura_3ro + str_fac_nul

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str)

        Catch ex As Exception
            despliega_mensaje("LIBRO_COMPRAS_OTROS: " + ex.Message)
            VistasOK = False
        End Try

        Consultas.LiberarObjetos(oRss)

    End Sub

    ''' <summary>
    ''' Recreates the purchase procedure over the four local views. It reads only view names, not
    ''' the per-code fragments, so it needs no state from Inicializar_Libro_Compras. It still has to
    ''' run after the views exist.
    ''' </summary>
    Private Sub Crea_Proc_SBO_SP_VIEW_LIBCOM()

        Dim SP_LIBCOM As String
        Dim VERIFICACATALOGO_HANA As New VERIFICACATALOGO_HANA
        ' Both the procedure name and its result view name go to DeleteObjectDB before the CREATE,
        ' because HANA refuses to create either name if it already exists.
        VERIFICACATALOGO_HANA.DeleteObjectDB("SP", "SBO_SP_VIEW_LIBCOM")
        VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_COMPRAS")

        ' The procedure's OUT table has the row type of LIBRO_COMPRAS_FACT, and CE_UNION_ALL
        ' stacks the four views column by column. So NDEB, NCRE and OTROS must keep the same
        ' number of columns, in the same order, with compatible types, as the FACT view. A tax
        ' code added to one view's column list and not to another breaks this procedure.
        ' CE_PROJECTION with no column list passes every column through. CE_UNION_ALL keeps
        ' duplicate rows. WITH RESULT VIEW publishes the procedure output as the queryable view
        ' LIBRO_COMPRAS, and READS SQL DATA declares the body read-only.
        SP_LIBCOM = "CREATE PROCEDURE ""BASEDATO"".""SBO_SP_VIEW_LIBCOM""(OUT VAR_OUT ""BASEDATO""." + _
            """LIBRO_COMPRAS_FACT"") " + vbCrLf + _
            "LANGUAGE SQLSCRIPT " + vbCrLf + _
            "READS SQL DATA WITH RESULT VIEW ""BASEDATO"".""LIBRO_COMPRAS"" AS " + vbCrLf + _
            "BEGIN " + vbCrLf + _
            "tab1 = SELECT * FROM ""BASEDATO"".""LIBRO_COMPRAS_FACT""; " + vbCrLf + _
            "prj1 =  CE_PROJECTION (:tab1); " + vbCrLf + _
            "tab2 = SELECT * FROM ""BASEDATO"".""LIBRO_COMPRAS_NDEB""; " + vbCrLf + _
            "prj2 =  CE_PROJECTION (:tab2); " + vbCrLf + _
            "tab3 = CE_UNION_ALL (:prj1, :prj2); " + vbCrLf + _
            "prj3 =  CE_PROJECTION (:tab3); " + vbCrLf + _
            "tab4 = SELECT * FROM ""BASEDATO"".""LIBRO_COMPRAS_NCRE""; " + vbCrLf + _
            "prj4 =  CE_PROJECTION (:tab4); " + vbCrLf + _
            "tab5 = CE_UNION_ALL (:prj3, :prj4); " + vbCrLf + _
            "prj5 =  CE_PROJECTION (:tab5); " + vbCrLf + _
            "tab6 = SELECT * FROM ""BASEDATO"".""LIBRO_COMPRAS_OTROS""; " + vbCrLf + _
            "prj6 =  CE_PROJECTION (:tab6); " + vbCrLf + _
            "tabf = CE_UNION_ALL (:prj5, :prj6); " + vbCrLf + _
            "VAR_OUT = SELECT * FROM :tabf ORDER BY ""TIPO"",""DUMMY"",""FECHA"",""NUMERO""; " + vbCrLf + _
            "END;"
        ' BASEDATO is a placeholder for the schema name. Replace swaps every occurrence, so that
        ' word must not appear anywhere else in the procedure text.
        SP_LIBCOM = Replace(SP_LIBCOM, "BASEDATO", Generales.BaseHANA)

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The whole CREATE PROCEDURE text is passed as one single-quoted literal argument to
            ' SP_PROCEDIMIENTO_HANA. Any single quote added to the procedure body would end that
            ' literal early. The text built above contains none, so keep it that way.
            SP_LIBCOM = "CALL SP_PROCEDIMIENTO_HANA ('" + SP_LIBCOM + "')"
            ' Executes the CALL. Any error raised by that call reaches the Catch below as an
            ' exception from DoQuery, and its text is shown under the LIBRO_COMPRAS label.
            oRss.DoQuery(SP_LIBCOM)

        Catch ex As Exception
            despliega_mensaje("LIBRO_COMPRAS: " + ex.Message)
            VistasOK = False
        End Try

        Consultas.LiberarObjetos(oRss)

    End Sub

    ''' <summary>
    ''' System-currency twin of CrearVistas_Libro_Compras, with the same order of steps. When there
    ''' are no codes, no Return is reached inside the Try, so the function returns its default,
    ''' False.
    ''' </summary>
    Public Function CrearVistas_Libro_Compras_SY() As Boolean

        Try

            Dim VERIFICACATALOGO_HANA As New VERIFICACATALOGO_HANA
            VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_COMPRAS_SY_FACT")
            VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_COMPRAS_SY_NDEB")
            VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_COMPRAS_SY_NCRE")
            VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_COMPRAS_SY_OTROS")

            ' As in the local version, only the codes are reloaded here. The system-currency views
            ' still take str_iva_exe from the last configuration read on this instance.
            Inicializar_Libro_Compras_SY()

            If dttcodigos.Rows.Count Then
                Vista_Libro_Compras_SY_Fact()
                Vista_Libro_Compras_SY_Ndeb()
                Vista_Libro_Compras_SY_Ncre()
                Vista_Libro_Compras_SY_Otros()
                Crea_Proc_SBO_SP_VIEW_LIBCOM_SY()
                Return VistasOK
            Else
                despliega_mensaje("No Existen Códigos asociados a Libro de Compras en ZTAX")
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the same fragments as Inicializar_Libro_Compras but reads TaxSumSys and WTAmntSC. The
    ''' fragment names and column order must match the local version so the four SY views line up
    ''' with each other.
    ''' </summary>
    Private Sub Inicializar_Libro_Compras_SY()

        Try

            str_lista_in = ""
            str_Impuesto_I = ""
            str_Impuesto_FI = ""
            str_Impuesto_C = ""
            str_Impuesto_3ro = ""
            str_Impuesto_3 = ""
            str_lista_in_4 = ""
            str_lista_in_5 = ""
            ' Cont_Impto is reset together with the fragments because the padding of the SY NULOS
            ' arm is counted from it.
            Cont_Impto = 0

            dttcodigos = Nothing
            dttcodigos = sapobj.GetTaxCodes("""U_Lc_fg"" = 'Y' ")

            If dttcodigos.Rows.Count Then

                For i As Integer = 0 To dttcodigos.Rows.Count - 1
                    codigo = dttcodigos.Rows(i).Item("Code").ToString

                    If dttcodigos.Rows(i).Item("U_Lname").ToString = "" Then
                        str_Lname = codigo
                    Else
                        str_Lname = dttcodigos.Rows(i).Item("U_Lname").ToString
                    End If
                    Cont_Impto += 1

                    ' Case labels match the string exactly, so a U_Type with extra spaces or other
                    ' spelling falls to Case Else and is treated as an other-type code.
                    Select Case dttcodigos.Rows(i).Item("U_Type").ToString

                        Case "OSTA"

                            ' The SY columns read TaxSumSys but keep the same labels as the local
                            ' fragments, so both sets of views expose the same column names.
                            str_Impuesto_I = str_Impuesto_I + _
                            vbCrLf + " (IFNULL((SELECT SUM(""TaxSumSys"") FROM """ + Generales.BaseHANA + _
                            """.""PCH4"" WHERE ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + _
                            "' AND ""ObjectType"" = 18),0)) AS """ + str_Lname + ""","

                            str_Impuesto_FI = str_Impuesto_FI + vbCrLf + _
                            " IFNULL((SELECT SUM(""TaxSumSys"") FROM """ + Generales.BaseHANA + _
                            """.""DPO4"" WHERE ""ODPO"".""DocEntry"" = ""DPO4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + _
                            "' AND ""ObjectType"" = 204),0) AS """ + str_Lname + """, "

                            str_Impuesto_C = str_Impuesto_C + vbCrLf + _
                            " (IFNULL((SELECT SUM(""TaxSumSys"") FROM """ + Generales.BaseHANA + _
                            """.""RPC4"" WHERE ""ORPC"".""DocEntry"" = ""RPC4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + _
                            "' AND ""ObjectType"" = 19),0)  * -1) AS """ + str_Lname + """, "

                            str_Impuesto_3ro = str_Impuesto_3ro + _
                            vbCrLf + " IFNULL((SELECT SUM(""TaxSumSys"") FROM """ + Generales.BaseHANA + _
                            """.""DPO4"" WHERE ""ODPO"".""DocEntry"" = ""DPO4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + _
                            "' AND ""ObjectType"" = 204),0)  AS """ + str_Lname + """, "

                            str_Impuesto_3 = str_Impuesto_3 + _
                            vbCrLf + " IFNULL((SELECT  SUM(""TaxSumSys"") FROM """ + Generales.BaseHANA + _
                            """.""PCH4"" WHERE  ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + _
                            "' AND ""ObjectType"" = 18),0)  AS """ + str_Lname + """, "

                            str_lista_in_4 = str_lista_in_4 + "'" + codigo + "',"

                        Case "OWHT"

                            ' WTAmntSC is the system-currency withholding amount. It is positive
                            ' in the invoice and down-payment columns and negated in the
                            ' credit-note ones, as in the local version.
                            str_Impuesto_I = str_Impuesto_I + vbCrLf + _
                            " (IFNULL((SELECT SUM(""WTAmntSC"") FROM """ + Generales.BaseHANA + _
                            """.""PCH5"" WHERE ""OPCH"".""DocEntry"" = ""PCH5"".""AbsEntry"" AND ""LogInstanc"" = 0 AND ""WTCode"" = '" + codigo + _
                            "' AND ""ObjType"" = 18),0))  AS """ + str_Lname + """, "

                            str_Impuesto_FI = str_Impuesto_FI + vbCrLf + _
                            " IFNULL((SELECT SUM(""WTAmntSC"") FROM """ + Generales.BaseHANA + _
                            """.""DPO5"" WHERE ""ODPO"".""DocEntry"" = ""DPO5"".""AbsEntry"" AND ""LogInstanc"" = 0 AND ""WTCode"" = '" + codigo + _
                            "' AND ""ObjType"" = 204),0) AS """ + str_Lname + """, "

                            str_Impuesto_C = str_Impuesto_C + vbCrLf + _
                            " (IFNULL((SELECT SUM(""WTAmntSC"") FROM """ + Generales.BaseHANA + _
                            """.""RPC5"" WHERE ""ORPC"".""DocEntry"" = ""RPC5"".""AbsEntry"" AND ""LogInstanc"" = 0 AND ""WTCode"" = '" + codigo + _
                            "' AND ""ObjType"" = 19),0)  * -1)   AS """ + str_Lname + """, "

                            str_Impuesto_3ro = str_Impuesto_3ro + vbCrLf + _
                            " IFNULL((SELECT SUM(""WTAmntSC"") FROM """ + Generales.BaseHANA + _
                            """.""DPO5"" WHERE ""ODPO"".""DocEntry"" = ""DPO5"".""AbsEntry"" AND ""LogInstanc"" = 0 AND ""WTCode"" = '" + codigo + _
                            "' AND ""ObjType"" = 204),0) AS """ + str_Lname + """, "

                            str_Impuesto_3 = str_Impuesto_3 + vbCrLf + _
                            " IFNULL((SELECT  SUM(""WTAmntSC"") FROM """ + Generales.BaseHANA + _
                            """.""PCH5"" WHERE  ""OPCH"".""DocEntry"" = ""PCH5"".""AbsEntry"" AND ""LogInstanc"" = 0 AND ""WTCode"" = '" + codigo + _
                            "' AND ""ObjType"" = 18),0)  AS """ + str_Lname + """, "

                            str_lista_in_5 = str_lista_in_5 + "'" + codigo + "',"

                        Case Else

                            str_Impuesto_I = str_Impuesto_I + _
                            vbCrLf + " (IFNULL((SELECT SUM(""TaxSumSys"") FROM """ + Generales.BaseHANA + _
                            """.""PCH4"" WHERE ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + _
                            "' AND ""ObjectType"" = 18),0)) AS """ + str_Lname + ""","

                            str_lista_in_4 = str_lista_in_4 + "'" + codigo + "',"

                    End Select

                    str_lista_in = str_lista_in + "'" + codigo + "',"

                Next

                str_lista_in = str_lista_in.Remove(str_lista_in.Length - 1, 1)
                If str_lista_in_4 <> "" Then str_lista_in_4 = str_lista_in_4.Remove(str_lista_in_4.Length - 1, 1)
                If str_lista_in_5 <> "" Then str_lista_in_5 = str_lista_in_5.Remove(str_lista_in_5.Length - 1, 1)

            Else
                despliega_mensaje("No Existen Códigos asociados a Libro de Compras en ZTAX")
            End If
        Catch ex As OdbcException
            despliega_mensaje("No se pudo Rescatar Códigos asociados a Libro de Compras en @ZTAX, Verifique...")
        Catch ex As Exception
            despliega_mensaje("No se pudo Rescatar Códigos asociados a Libro de Compras en @ZTAX, Verifique...")
        End Try

    End Sub

    ''' <summary>
    ''' System-currency copy of Vista_Libro_Compras_Fact, using the TotalSumSy, DiscSumSy,
    ''' DpmAmntSC, TotalExpSC and RoundDifSy columns. Here DUMMY falls back to the number 0 instead
    ''' of the string '0' used by the local views.
    ''' </summary>
    Private Sub Vista_Libro_Compras_SY_Fact()

        'VISTA LIBRO COMPRAS Facturas SY
        str = "CREATE VIEW """ + Generales.BaseHANA + """.""LIBRO_COMPRAS_SY_FACT"" as" + _
            " SELECT ""A"".*, case when ""TIPO""=5 then ""NUMERO"" else 0 end as DUMMY FROM " + vbCrLf + _
            " ( /* FACTURAS SY */ " + vbCrLf + _
            " SELECT CASE WHEN ""Indicator"" = " + _
                                       "(SELECT  IFNULL(""U_Ind_Ndeb"",' ') " + vbCrLf + _
                                       " FROM """ + Generales.BaseHANA + _
                                       """.""@ZCON1"" where ""Code"" = '1' ) THEN '3' " + _
                "                ELSE CASE WHEN ""Indicator"" = " + _
                                           "(SELECT  IFNULL(""U_Ind_Fcom"",' ') " + _
                                           "FROM """ + Generales.BaseHANA + _
                                           """.""@ZCON1"" where ""Code"" = '1') THEN '5' ELSE '1' END END AS ""TIPO"", " + vbCrLf + _
            " ""DocNum"" AS ""DOCUM"",  CASE WHEN ""Indicator"" = " + _
                                       "(SELECT  IFNULL(""U_Indic_Di"",' ') " + _
                                       "  FROM """ + Generales.BaseHANA + _
                                       """.""@ZCON1"" where ""Code"" = '1' AND IFNULL(""U_NUMFACT"",'') <> '') " + _
                                       "  THEN  CAST (""U_NUMFACT"" AS NVARCHAR (20)) " + _
                                       "  ELSE  CAST (IFNULL(""FolioNum"",""DocNum"") AS NVARCHAR (20)) End As ""NUMERO"",  " + _
            """TaxDate"" AS ""FECHA"", ""LicTradNum"" AS ""RUT"", " + vbCrLf + _
            " ""CardName"" AS ""DESCRIPCION"",  ( (SELECT IFNUll(SUM(""TotalSumSy""),0) from """ + Generales.BaseHANA + _
            """.""PCH1"" WHERE ""PCH1"".""DocEntry"" = ""OPCH"".""DocEntry"" And IFNULL(""PCH1"".""TaxOnly"",'N') = 'N') - ""DiscSumSy"" " + _
            " - ""DpmAmntSC"" + ""TotalExpSC"")  AS ""NETO"",  " + vbCrLf + _
            "( (IFNULL((SELECT SUM(""BaseSumSys"") FROM """ + Generales.BaseHANA + _
            """.""PCH4"" WHERE  ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" _
            + str_iva_exe + "' AND ""ObjectType"" = 18),0)))  " + _
            """NO_AFECTO"", "

        str_Impuesto_T = " 0 "
        If str_lista_in_4 <> "" Then _
            str_Impuesto_T = vbCrLf + " (IFNULL((SELECT SUM(""TaxSumSys"") FROM """ + Generales.BaseHANA + _
            """.""PCH4"" WHERE  ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" " + _
            " AND ""LogInstanc"" = 0 AND ""ObjectType"" = 18 AND ""StaCode"" IN ( " + str_lista_in_4 + " )),0)) "

        ' Same sign rule as the local invoice view: withholding enters TOTAL negated. Worked in
        ' system currency: NETO 75, RoundDifSy 0, VAT 14.25 and withholding 7.5 give 81.75.
        If str_lista_in_5 <> "" Then str_Impuesto_T = str_Impuesto_T + " +  ((IFNULL((SELECT SUM(""WTAmntSC"") FROM """ + Generales.BaseHANA + _
            """.""PCH5"" WHERE  ""OPCH"".""DocEntry"" = ""PCH5"".""AbsEntry"" AND ""LogInstanc"" = 0  AND ""ObjType"" = 18 AND ""WTCode"" IN ( " + str_lista_in_5 + " )),0)) * -1 )"

        ' TOTAL mirrors NETO, subtracting DiscSumSy and DpmAmntSC and adding TotalExpSC, then adds
        ' RoundDifSy and the tax expression built above.
        str_tot = " ( (SELECT IFNULL(SUM(""TotalSumSy""),0) from """ + Generales.BaseHANA + _
            """.""PCH1"" WHERE ""PCH1"".""DocEntry"" = ""OPCH"".""DocEntry"" and IFNULL(""PCH1"".""TaxOnly"",'N') = 'N') - " + _
            "  ""DiscSumSy"" - " + _
            " ""DpmAmntSC"" +  ""TotalExpSC"" + ""RoundDifSy"" + " + str_Impuesto_T + " ) "

        str_fac = str + str_Impuesto_I + vbCrLf + str_tot + _
            "  AS TOTAL,  " + vbCrLf + " ""DocDate"" AS ""FECHACON"", ""Indicator"" AS ""CLASIF"", ""DocEntry"" FROM """ + Generales.BaseHANA + _
            """.""OPCH""  LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
        ' The document filter is the local invoice view's. It tests PCH5 TaxbleAmnt and WTAmnt,
        ' not their system-currency columns.
        str_fac = str_fac + " FROM """ + Generales.BaseHANA + _
            """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""OPCH"".""BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + _
            """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr""  where ""OPCH"".""DocEntry"" in " + _
            " (SELECT DISTINCT ""DocEntry"" FROM """ + Generales.BaseHANA + _
            """.""PCH4"" left join  """ + Generales.BaseHANA + _
            """.""PCH5"" on ""AbsEntry"" = ""DocEntry"" " + _
            "where ""DocSubType"" <> 'DM' and  ""PCH4"".""StaCode"" IN (" + _
            str_lista_in + ") AND (""PCH5"".""AbsEntry"" IS NULL OR " + _
            "(""PCH5"".""AbsEntry"" IS NOT NULL AND ""PCH5"".""TaxbleAmnt"" = 0 AND ""PCH5"".""WTAmnt"" = 0))))  " + _
            vbCrLf + " AS ""A"" ORDER BY ""TIPO"", DUMMY, ""FECHA"", ""NUMERO"" " + vbCrLf + " /* FIN FACTURAS SY */ " + vbCrLf

        str = str_fac

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str)

        Catch ex As Exception
            despliega_mensaje("LIBRO_COMPRAS_SY_FACT: " + ex.Message)
            VistasOK = False
        End Try

        Consultas.LiberarObjetos(oRss)

    End Sub

    ''' <summary>
    ''' System-currency debit notes. The layout must match LIBRO_COMPRAS_SY_FACT for the union in
    ''' SBO_SP_VIEW_LIBCOM_SY.
    ''' </summary>
    Private Sub Vista_Libro_Compras_SY_Ndeb()

        str = "CREATE VIEW """ + Generales.BaseHANA + """.""LIBRO_COMPRAS_SY_NDEB"" as" + _
               " SELECT ""A"".*, case when ""TIPO""=5 then ""NUMERO"" else 0 end as DUMMY FROM " + vbCrLf + _
               " /* NOTA DEBITO  SY */ " + vbCrLf + _
               " ( SELECT '3' AS ""TIPO"", ""DocNum"" AS DOCUM,  CAST (IFNULL(""FolioNum"",""DocNum"") AS NVARCHAR (20)) As ""NUMERO"",  ""TaxDate"" AS ""FECHA"", " + _
               " ""LicTradNum"" AS ""RUT"", ""CardName"" AS ""DESCRIPCION""," + vbCrLf + _
               " ( (SELECT IFNULL(SUM(""TotalSumSy""),0) from """ + Generales.BaseHANA + _
               """.""PCH1"" WHERE ""PCH1"".""DocEntry"" = ""OPCH"".""DocEntry"" And IFNULL(""PCH1"".""TaxOnly"",'N') = 'N') - ""DiscSumSy"" " + _
               " + ""TotalExpSC"" )  AS ""NETO"", " + vbCrLf + _
               " ( (IFNULL((SELECT SUM(""BaseSumSys"") FROM """ + Generales.BaseHANA + _
               """.""PCH4"" WHERE  ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + _
               str_iva_exe + "' AND ""ObjType"" = 18),0))) ""NO_AFECTO"", " + vbCrLf

        str_Impuesto_T = " 0 "
        If str_lista_in_4 <> "" Then _
            str_Impuesto_T = vbCrLf + " (IFNULL((SELECT SUM(""TaxSumSys"") FROM """ _
            + Generales.BaseHANA + """.""PCH4"" WHERE  ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" " + _
            " AND ""LogInstanc"" = 0 AND ""ObjectType"" = 18 AND ""StaCode"" IN ( " _
            + str_lista_in_4 + " )),0)) "

        If str_lista_in_5 <> "" Then
            str_Impuesto_T = str_Impuesto_T + " +  ((IFNULL((SELECT SUM(""WTAmntSC"") FROM """ _
            + Generales.BaseHANA + """.""PCH5"" WHERE  ""OPCH"".""DocEntry"" = ""PCH5"".""AbsEntry"" " + _
            " AND ""LogInstanc"" = 0  AND ""ObjType"" = 18 AND ""WTCode"" IN ( " + str_lista_in_5 + " )),0)) * -1 ) "
        End If

        str_tot = " ( (SELECT IFNULL(SUM(""TotalSumSy""),0) from """ + Generales.BaseHANA + _
            """.""PCH1"" WHERE ""PCH1"".""DocEntry"" = ""OPCH"".""DocEntry"" and IFNULL(""PCH1"".""TaxOnly"",'N') = 'N') - " + _
            "  ""DiscSumSy"" +  ""TotalExpSC"" + ""RoundDifSy"" + " + str_Impuesto_T + " )"

        str_ndebito = str + str_Impuesto_I + vbCrLf + str_tot + _
        "  AS TOTAL,  " + vbCrLf + " ""DocDate"" AS ""FECHACON"", ""Indicator"" AS ""CLASIF"", ""DocEntry"" FROM """ + Generales.BaseHANA + _
        """.""OPCH""  LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
        ' Same DM filter as the local debit-note view: a PCH5 row is accepted when its TaxbleAmnt
        ' is 0.
        str_ndebito = str_ndebito + " FROM """ + Generales.BaseHANA + _
            """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""OPCH"".""BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + _
            """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr""  where ""OPCH"".""DocEntry"" in " + _
            " (SELECT DISTINCT ""DocEntry"" FROM """ + Generales.BaseHANA + _
            """.""PCH4"" left join  """ + Generales.BaseHANA + _
            """.""PCH5"" on ""PCH5"".""AbsEntry"" = ""PCH4"".""DocEntry"" " + _
            "where ""DocSubType"" = 'DM' and  ""PCH4"".""StaCode"" IN (" + str_lista_in + ") AND (""PCH5"".""AbsEntry"" IS NULL OR " + _
            "(""PCH5"".""AbsEntry"" IS NOT NULL AND ""PCH5"".""TaxbleAmnt"" = 0)))" + vbCrLf + " ) AS ""A"" ORDER BY ""TIPO"", DUMMY, ""FECHA"", ""NUMERO"" " + _
            vbCrLf + " /* FIN NOTA DEBITO SY */ " + vbCrLf

        str = str_ndebito

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str)

        Catch ex As Exception
            despliega_mensaje("LIBRO_COMPRAS_NDEB: " + ex.Message)
            VistasOK = False
        End Try

        Consultas.LiberarObjetos(oRss)

    End Sub

    ''' <summary>
    ''' System-currency credit notes. Amounts are negated exactly as in the local view.
    ''' </summary>
    Private Sub Vista_Libro_Compras_SY_Ncre()

        Dim str_NC_tot_SY, str_impto_nul, str_tot_nul As String

        str_impto_nul = ""
        str_NC_tot_SY = ""
        str_tot_nul = " 0 "
        ' TIPO and signs follow LIBRO_COMPRAS_NCRE. NETO sums TotalSumSy over lines that are not
        ' TaxOnly, subtracts DiscSumSy, adds RoundDifSy and TotalExpSC, and negates the result.
        str = "CREATE VIEW """ + Generales.BaseHANA + """.""LIBRO_COMPRAS_SY_NCRE"" as" + _
            " SELECT ""A"".*, case when ""TIPO""=5 then ""NUMERO"" else 0 end as DUMMY FROM " + vbCrLf + _
            "  /* NOTAS DE CREDITO SY */ " + vbCrLf + _
            " ( SELECT CASE WHEN ""DocType"" = 'I' OR ""DocType"" = 'S' THEN '2' ELSE " + _
            "'4' END AS ""TIPO"", ""DocNum"" AS DOCUM, " + vbCrLf + _
            " CAST (IFNULL(""FolioNum"",""DocNum"") AS NVARCHAR (20)) As ""NUMERO"",  " + _
            """TaxDate"" AS ""FECHA"", ""LicTradNum"" AS ""RUT"", ""CardName"" AS ""DESCRIPCION"", " + vbCrLf + _
            "( ((SELECT IFNULL(SUM(""TotalSumSy""),0) from """ + Generales.BaseHANA + _
            """.""RPC1"" WHERE ""RPC1"".""DocEntry"" = ""ORPC"".""DocEntry"" And IFNULL(""RPC1"".""TaxOnly"",'N')  = 'N') - ""DiscSumSy"" " + _
            "+ ""RoundDifSy""     + ""TotalExpSC"") * -1 )  AS ""NETO"", " + vbCrLf + _
            "  ( ( (IFNULL((SELECT SUM(""BaseSumSys"") FROM """ + Generales.BaseHANA + _
            """.""RPC4"" WHERE  ""ORPC"".""DocEntry"" = ""RPC4"".""DocEntry"" AND ""LogInstanc"" = 0 AND " + _
            """StaCode"" = '" + str_iva_exe + "' AND ""ObjectType"" = 19),0))) * -1 ) " + _
            " ""NO_AFECTO"", "

        If str_lista_in_4 <> "" Then
            str_tot_nul = vbCrLf + " (IFNULL((SELECT SUM(""TaxSumSys"") FROM """ + Generales.BaseHANA + _
            """.""RPC4"" WHERE ""ORPC"".""DocEntry"" = ""RPC4"".""DocEntry"" " + _
            " AND ""LogInstanc"" = 0 AND ""ObjectType"" = 19 AND ""StaCode"" IN ( " + _
            str_lista_in_4 + " )),0)) * -1 "
        End If
        If str_lista_in_5 <> "" Then str_tot_nul = str_tot_nul + " +  (IFNULL((SELECT SUM(""WTAmntSC"") FROM """ + Generales.BaseHANA + _
            """.""RPC5"" WHERE  ""ORPC"".""DocEntry"" = ""RPC5"".""AbsEntry"" AND ""ObjType"" = 19 AND ""LogInstanc"" = 0 AND ""WTCode"" IN ( " + _
            str_lista_in_5 + " )),0)) * -1  "

        str_NC_tot_SY = " (((SELECT IFNULL(SUM(""TotalSumSy""),0) from """ + Generales.BaseHANA + _
            """.""RPC1"" WHERE ""RPC1"".""DocEntry"" = ""ORPC"".""DocEntry"" and IFNULL(""RPC1"".""TaxOnly"",'N') = 'N') - " + _
            "  ""DiscSumSy""  + ""RoundDifSy"") * -1  + (""TotalExpSC"" * -1) + " + vbCrLf + " " + str_tot_nul + " "

        str_NC = str + str_Impuesto_C + str_NC_tot_SY + _
            ") AS TOTAL, " + vbCrLf + "  ""DocDate"" AS ""FECHACON"", ""Indicator"" AS ""CLASIF"", ""DocEntry"" FROM  """ + Generales.BaseHANA + _
            """.""ORPC""  LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
        ' The quoted aliases "ZB1" and "ZB2" name the same aliases as the unquoted ZB1 and ZB2
        ' used elsewhere, because HANA folds unquoted identifiers to upper case. The zero test on
        ' RPC5 uses TxblAmntSC here.
        str_NC = str_NC + " FROM """ + Generales.BaseHANA + _
            """.""@ZBPL1"") ""ZB1"" ON (CASE WHEN IFNULL(""ZB1"".""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""ORPC"".""BPLId"" END) = IFNULL(""ZB1"".""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + _
            """.""@ZBPL2"") ""ZB2"" ON ""ZB1"".""U_BPLUsr"" = ""ZB2"".""U_BPLUsr""  where ""ORPC"".""DocEntry"" " + _
            " in (SELECT DISTINCT ""DocEntry"" FROM  """ + Generales.BaseHANA + _
            """.""RPC4"" left join   """ + Generales.BaseHANA + _
            """.""RPC5"" on " + vbCrLf + _
            " ""RPC5"".""AbsEntry"" = ""RPC4"".""DocEntry"" where  (""RPC4"".""StaCode"" IN (" + _
            str_lista_in + ") AND  ""RPC5"".""WTCode"" IN (" + _
            str_lista_in + ")) OR (""RPC5"".""AbsEntry"" IS NULL OR (""RPC5"".""AbsEntry"" IS NOT NULL AND ""RPC5"".""TxblAmntSC"" = 0)))" + vbCrLf + _
            " /* FIN NOTAS DE CREDITO SY */ " + vbCrLf + " ) AS ""A"" ORDER BY ""TIPO"", DUMMY, ""FECHA"", ""NUMERO"""

        str = str_NC

        CMD = Nothing

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str)

        Catch ex As Exception
            despliega_mensaje("LIBRO_COMPRAS_NCRE_SY: " + ex.Message)
            VistasOK = False
        End Try

        Consultas.LiberarObjetos(oRss)

    End Sub

    ''' <summary>
    ''' System-currency copy of LIBRO_COMPRAS_OTROS. The same three-string assembly and the same
    ''' rule for parentheses apply.
    ''' </summary>
    Private Sub Vista_Libro_Compras_SY_Otros()

        ' Keeps the three-arm layout of the local OTROS view, reading TotalSumSy, DiscSumSy and
        ' TotalExpSC for NETO and BaseSumSys for NO_AFECTO.
        str = "CREATE VIEW """ + Generales.BaseHANA + """.""LIBRO_COMPRAS_SY_OTROS"" as" + _
        " SELECT *, case when ""TIPO""=5 then ""NUMERO"" else 0 end as DUMMY FROM " + vbCrLf + _
        " ( SELECT ""A"".*  FROM ( " + vbCrLf + _
        " /* FACTURAS A TERCEROS DE ANTICIPOS SY */ " + vbCrLf + _
        " SELECT '5' AS ""TIPO"", ""DocNum"" AS ""DOCUM"",  CAST (IFNULL(""FolioNum"",""DocNum"") AS NVARCHAR (20)) As ""NUMERO"",  ""TaxDate"" AS ""FECHA"", ""LicTradNum"" AS ""RUT"", ""CardName"" AS ""DESCRIPCION"", " + _
        "( (SELECT IFNULL(SUM(""TotalSumSy""),0) from """ + Generales.BaseHANA + _
        """.""DPO1"" WHERE ""DPO1"".""DocEntry"" = ""ODPO"".""DocEntry"" And IFNULL(""DPO1"".""TaxOnly"",'N') = 'N') - ""DiscSumSy"" " + _
        " + ""TotalExpSC"")  AS ""NETO""," + vbCrLf + _
        "   ( (IFNULL((SELECT SUM(""BaseSumSys"") FROM """ + Generales.BaseHANA + _
        """.""DPO4"" WHERE  ""ODPO"".""DocEntry"" = ""DPO4"".""DocEntry"" AND ""LogInstanc"" = 0 " + _
        " AND ""StaCode"" = '" + str_iva_exe + "' AND ""ObjectType"" = 204),0)))  " + _
        """NO_AFECTO"", " + vbCrLf

        str_Impuesto_3ro_tot = " 0 "
        If str_lista_in_4 <> "" Then
            str_Impuesto_3ro_tot = vbCrLf + " (IFNULL((SELECT SUM(""TaxSumSys"") FROM """ + Generales.BaseHANA + _
                 """.""DPO4"" WHERE ""ODPO"".""DocEntry"" = ""DPO4"".""DocEntry"" " + _
           " AND ""LogInstanc"" = 0 " + _
           " AND ""ObjectType"" = 204 AND ""StaCode"" IN ( " + _
           str_lista_in_4 + " )),0)) "
        End If

        If str_lista_in_5 <> "" Then
            str_Impuesto_3ro_tot = str_Impuesto_3ro_tot + " +  (IFNULL((SELECT SUM(""WTAmntSC"") FROM """ + Generales.BaseHANA + _
            """.""DPO5"" WHERE ""ODPO"".""DocEntry"" = ""DPO5"".""AbsEntry"" AND ""ObjType"" = 204 AND ""LogInstanc"" = 0 AND ""WTCode"" IN ( " + str_lista_in_5 + " )),0)) "
        End If

        ' Ends with a bare +, completed by str_Impuesto_3ro_tot, which starts as " 0 " and so is
        ' never empty.
        str_tot = " ( (SELECT IFNULL(SUM(""TotalSumSy""),0) from """ + Generales.BaseHANA + _
        """.""DPO1"" WHERE ""DPO1"".""DocEntry"" = ""ODPO"".""DocEntry"" and IFNULL(""DPO1"".""TaxOnly"",'N') = 'N') - " + _
        "  ""DiscSumSy"" +  ""TotalExpSC"" + ""RoundDifSy"" + "
        Str_Factura_3ro_Antic = str + vbCrLf + str_Impuesto_3ro + str_tot + _
           str_Impuesto_3ro_tot + " ) as ""TOTAL"", " + vbCrLf + " ""DocDate"" AS ""FECHACON"", ""Indicator"" AS ""CLASIF"", ""DocEntry"" FROM  """ + Generales.BaseHANA + _
           """.""ODPO""  LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
        ' The down-payment arm uses the same conditions as the local view: posted, not voided as a
        ' purchase folio, passing the branch filter, and a flagged DPO4 code with no DPO5 row or
        ' one whose TaxbleAmnt is 0.
        Str_Factura_3ro_Antic = Str_Factura_3ro_Antic + " FROM """ + Generales.BaseHANA + _
            """.""@ZBPL1"") ""ZB1"" ON (CASE WHEN IFNULL(""ZB1"".""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""ODPO"".""BPLId"" END) = IFNULL(""ZB1"".""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + _
            """.""@ZBPL2"") ""ZB2"" ON ""ZB1"".""U_BPLUsr"" = ""ZB2"".""U_BPLUsr""  " + _
             "LEFT JOIN """ + Generales.BaseHANA + _
             """.""@ZNUL1"" AS Z ON ""Z"".""U_ORIG_DOC"" = 'C'" + _
             " AND ""Z"".""U_TIPO"" = '1' AND ""FolioNum"" = ""Z"".""U_NUMERO"" WHERE " + _
             "(""Z"".""U_NUMERO"" IS NULL) AND ""ODPO"".""Posted"" = 'Y' AND ""ODPO"".""DocEntry"" IN " + _
             " (SELECT DISTINCT ""DocEntry"" FROM """ + Generales.BaseHANA + _
             """.""DPO4"" LEFT JOIN """ + Generales.BaseHANA + _
             """.""DPO5"" ON ""AbsEntry"" = ""DocEntry"" " + _
             " WHERE ""DPO4"".""StaCode"" IN (" + str_lista_in + ") " + _
             " And ( ""DPO5"".""AbsEntry"" IS NULL OR  (""DPO5"".""AbsEntry"" Is Not NULL And ""DPO5"".""TaxbleAmnt"" = 0) )" + _
             " ) " + vbCrLf + _
             " /* FIN FACTURAS A TERCEROS DE ANTICIPOS SY */ " + vbCrLf

        str = " /* FACTURAS A TERCEROS */ " + vbCrLf + _
         " UNION " + vbCrLf + _
         " Select '5' AS ""TIPO"", ""DocNum"" AS ""DOCUM"",  CAST (IFNULL(""FolioNum"",""DocNum"") AS NVARCHAR (20)) As ""NUMERO"",  ""TaxDate"" AS ""FECHA"", ""LicTradNum"" AS ""RUT"", ""CardName"" AS ""DESCRIPCION"", " + _
         "( (SELECT IFNULL(SUM(""TotalSumSy""),0) from """ + Generales.BaseHANA + _
         """.""PCH1"" WHERE ""PCH1"".""DocEntry"" = ""OPCH"".""DocEntry"" And IFNULL(""PCH1"".""TaxOnly"",'N') = 'N') - ""DiscSumSy"" " + _
         " + ""TotalExpSC"" )  AS ""NETO"", " + vbCrLf + _
         " ( (IFNULL((SELECT SUM(""BaseSumSys"") FROM """ + Generales.BaseHANA + _
         """.""PCH4"" WHERE  ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + _
         str_iva_exe + "' AND ""ObjType"" = 18),0))) ""NO_AFECTO"", " + vbCrLf

        str_Impuesto_3_tot = " 0 "
        If str_lista_in_4 <> "" Then _
         str_Impuesto_3_tot = vbCrLf + " (IFNULL((SELECT SUM(""TaxSumSys"") FROM """ + Generales.BaseHANA + _
         """.""PCH4"" WHERE  ""OPCH"".""DocEntry"" = ""PCH4"".""DocEntry"" " + _
        " AND ""LogInstanc"" = 0 AND " + _
        " ""ObjType"" = 18 AND ""StaCode"" IN ( " + str_lista_in_4 + " )),0)) "

        If str_lista_in_5 <> "" Then
            str_Impuesto_3_tot = str_Impuesto_3_tot + " +  ((IFNULL((SELECT SUM(""WTAmntSC"") FROM """ + Generales.BaseHANA + _
        """.""PCH5"" WHERE  ""OPCH"".""DocEntry"" = ""PCH5"".""AbsEntry"" AND ""ObjType"" = 18 AND " + _
        " ""LogInstanc"" = 0 AND ""WTCode"" IN ( " + str_lista_in_5 + " )),0)) * -1 ) "
        End If

        ' Reset on every call, so the NULOS padding is rebuilt from the current Cont_Impto.
        str_impto_nul = ""
        str_impto_nul_final = " "

        str_tot = " ( (SELECT IFNULL(SUM(""TotalSumSy""),0) from """ + Generales.BaseHANA + _
            """.""PCH1"" WHERE ""PCH1"".""DocEntry"" = ""OPCH"".""DocEntry"" and IFNULL(""PCH1"".""TaxOnly"",'N') = 'N') - " + _
            "  ""DiscSumSy"" +  ""TotalExpSC"" + ""RoundDifSy"" +  " + vbCrLf + " " + _
            str_Impuesto_3_tot

        Str_Factura_3ro = str + str_Impuesto_3 + str_tot + _
            "  ) AS ""TOTAL"", " + vbCrLf + " ""DocDate"" AS ""FECHACON"", ""Indicator"" AS ""CLASIF"", ""DocEntry"" FROM """ + Generales.BaseHANA + _
            """.""OPCH""  LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
        Str_Factura_3ro = Str_Factura_3ro + " FROM """ + Generales.BaseHANA + _
            """.""@ZBPL1"") ""ZB1"" ON (CASE WHEN IFNULL(""ZB1"".""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""OPCH"".""BPLId"" END) = IFNULL(""ZB1"".""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + _
            """.""@ZBPL2"") ZB2 ON ""ZB1"".""U_BPLUsr"" = ""ZB2"".""U_BPLUsr""  " + _
        "LEFT JOIN """ + Generales.BaseHANA + _
            """.""@ZNUL1"" AS ""Z"" ON " + _
        " ""Z"".""U_ORIG_DOC"" = 'C' AND ""Z"".""U_TIPO"" = '1'  AND ""OPCH"".""FolioNum"" = " + _
        " ""Z"".""U_NUMERO""  WHERE " + _
        "( ""Z"".""U_NUMERO""  IS  NULL) AND ""OPCH"".""DocEntry"" in " + _
        "(SELECT DISTINCT ""DocEntry"" FROM """ + Generales.BaseHANA + _
            """.""PCH4"" left join  """ + Generales.BaseHANA + _
            """.""PCH5"" on ""PCH5"".""AbsEntry"" = ""PCH4"".""DocEntry"" " + _
            "where  ""PCH4"".""StaCode""  IN (" + str_lista_in + ") AND ""PCH5"".""WTCode"" IN (" + str_lista_in + "))" + vbCrLf + _
            " /* FIN FACTURAS A TERCEROS */) AS a "

        str_fac_nul = vbCrLf + " /* NULOS */ " + vbCrLf + " UNION " + vbCrLf + _
             " SELECT '5' AS ""TIPO"", ""U_DOCUM"" AS ""DOCUM"",  CAST (""U_NUMERO"" AS NVARCHAR (20))  As ""NUMERO"",  ""U_FECHA"" AS ""FECHA"", ""U_RUT"" AS ""RUT"", ""U_DESCRIP"" AS ""DESCRIPCION"", " + _
             "0 AS ""NETO"", 0 AS ""NO_AFECTO"", "

        ' Writes Cont_Impto + 1 zeros: one per code column plus one for TOTAL. With 2 codes this
        ' appends 0,0,0,.
        For i = 1 To Cont_Impto + 1
            str_impto_nul = str_impto_nul + "0,"
        Next

        str_impto_nul_final = "  ""U_FECHA"" AS ""FECHACON"", ""U_INDIC"" AS ""CLASIF"", 0 as ""DocEntry"" FROM """ + Generales.BaseHANA + _
            """.""@ZNUL1"" " + _
                " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
        str_impto_nul_final = str_impto_nul_final + " FROM """ + Generales.BaseHANA + _
            """.""@ZBPL1"") ZB1B ON (CASE WHEN IFNULL(ZB1B.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""@ZNUL1"".""U_BPLId"" END) = IFNULL(ZB1B.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + _
            """.""@ZBPL2"") ZB2B ON ZB1B.""U_BPLUsr"" = ZB2B.""U_BPLUsr"" " + vbCrLf + _
                " where ""U_ORIG_DOC"" = 'C') AS ""FIN"" ORDER BY ""TIPO"", DUMMY, ""FECHA"", ""NUMERO"""
        str_fac_nul = str_fac_nul + str_impto_nul + str_impto_nul_final

        str_final = " ""DocTotal"" AS ""TOTAL"", ""DocDate"" AS ""FECHACON"", ""Indicator"" AS ""CLASIF"", ""DocEntry"" " + _
            "FROM """ + Generales.BaseHANA + _
            """.""OPCH"" " + _
            "LEFT JOIN """ + Generales.BaseHANA + _
            """.""@ZNUL1"" AS ""Z"" ON " + _
            " ""Z"".""U_ORIG_DOC"" = 'C' AND ""Z"".""U_TIPO"" = '1'  AND ""OPCH"".""FolioNum"" = " + _
            " ""Z"".""U_NUMERO"" WHERE ( ""Z"".""U_NUMERO""  IS  NULL) AND ""OPCH"".""DocEntry"" in (SELECT DISTINCT ""DocEntry"" FROM """ + Generales.BaseHANA + _
            """.""PCH4"" left JOIN """ + Generales.BaseHANA + _
            """.""PCH5"" on ""PCH5"".""AbsEntry"" = ""PCH4"".""DocEntry"" " + _
            "where  ""PCH4"".""StaCode"" IN (" + str_lista_in + ") AND ""PCH5"".""WTCode"" IN (" + str_lista_in + "))" + vbCrLf + _
            " /* FIN FACTURAS A TERCEROS */) AS ""A"" "
        str = str + str_fac3ro + str_Impuesto_3ro + Str_Factura_3ro + _
            str_Impuesto_3 + str_final + str_fac_nul
        ' The executed statement is again the three pieces in this order: down-payment arm,
        ' invoice arm, NULOS arm.
        str = Str_Factura_3ro_Antic + Str_Factura_3ro + str_fac_nul

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(str)

        Catch ex As Exception
            despliega_mensaje("LIBRO_COMPRAS_OTROS: " + ex.Message)
            VistasOK = False
        End Try

        Consultas.LiberarObjetos(oRss)

    End Sub

    ''' <summary>
    ''' Recreates the system-currency purchase procedure. It runs last in
    ''' CrearVistas_Libro_Compras_SY because its OUT type and body name the four SY views.
    ''' </summary>
    Private Sub Crea_Proc_SBO_SP_VIEW_LIBCOM_SY()

        Dim SP_LIBCOM As String
        Dim VERIFICACATALOGO_HANA As New VERIFICACATALOGO_HANA
        VERIFICACATALOGO_HANA.DeleteObjectDB("SP", "SBO_SP_VIEW_LIBCOM_SY")
        VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_COMPRAS_SY")

        ' Same shape as SBO_SP_VIEW_LIBCOM, over the four SY views. The OUT table is typed by
        ' LIBRO_COMPRAS_SY_FACT, so the other three SY views must match its columns.
        SP_LIBCOM = "CREATE PROCEDURE ""BASEDATO"".""SBO_SP_VIEW_LIBCOM_SY""(OUT VAR_OUT ""BASEDATO""." + _
            """LIBRO_COMPRAS_SY_FACT"") " + vbCrLf + _
            "LANGUAGE SQLSCRIPT " + vbCrLf + _
            "READS SQL DATA WITH RESULT VIEW ""BASEDATO"".""LIBRO_COMPRAS_SY"" AS " + vbCrLf + _
            "BEGIN " + vbCrLf + _
            "tab1 = SELECT * FROM ""BASEDATO"".""LIBRO_COMPRAS_SY_FACT""; " + vbCrLf + _
            "prj1 =  CE_PROJECTION (:tab1); " + vbCrLf + _
            "tab2 = SELECT * FROM ""BASEDATO"".""LIBRO_COMPRAS_SY_NDEB""; " + vbCrLf + _
            "prj2 =  CE_PROJECTION (:tab2); " + vbCrLf + _
            "tab3 = CE_UNION_ALL (:prj1, :prj2); " + vbCrLf + _
            "prj3 =  CE_PROJECTION (:tab3); " + vbCrLf + _
            "tab4 = SELECT * FROM ""BASEDATO"".""LIBRO_COMPRAS_SY_NCRE""; " + vbCrLf + _
            "prj4 =  CE_PROJECTION (:tab4); " + vbCrLf + _
            "tab5 = CE_UNION_ALL (:prj3, :prj4); " + vbCrLf + _
            "prj5 =  CE_PROJECTION (:tab5); " + vbCrLf + _
            "tab6 = SELECT * FROM ""BASEDATO"".""LIBRO_COMPRAS_SY_OTROS""; " + vbCrLf + _
            "prj6 =  CE_PROJECTION (:tab6); " + vbCrLf + _
            "tabf = CE_UNION_ALL (:prj5, :prj6); " + vbCrLf + _
            "VAR_OUT = SELECT * FROM :tabf ORDER BY ""TIPO"",""DUMMY"",""FECHA"",""NUMERO""; " + vbCrLf + _
            "END;"
        ' The schema name is substituted before the CALL wrapping, so the literal passed to
        ' SP_PROCEDIMIENTO_HANA already names the real schema.
        SP_LIBCOM = Replace(SP_LIBCOM, "BASEDATO", Generales.BaseHANA)

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            SP_LIBCOM = "CALL SP_PROCEDIMIENTO_HANA ('" + SP_LIBCOM + "')"
            oRss.DoQuery(SP_LIBCOM)

        Catch ex As Exception
            despliega_mensaje("LIBRO_COMPRAS_SY: " + ex.Message)
            VistasOK = False
        End Try

        Consultas.LiberarObjetos(oRss)

    End Sub

    ''' <summary>
    ''' Sales book in local currency. There is no empty-code check here: each Vista_* tests
    ''' dttcodigos itself, so with no codes the user sees one message per view. If the code table
    ''' never loaded, the first Rows check throws and the function returns False.
    ''' </summary>
    Public Function CrearVistas_Libro_Ventas() As Boolean

        Try

            Dim VERIFICACATALOGO_HANA As New VERIFICACATALOGO_HANA
            VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_VENTAS_FACT")
            ' The sales book has three views, against four for purchases. Sales debit notes have
            ' no view of their own; LIBRO_VENTAS_FACT types them by DocSubType 'DN' as '3' or '9'.
            VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_VENTAS_FANT")
            VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_VENTAS_OTROS")

            ' If the @ZCON1 read fails, Inicializar_Libro_Ventas exits before it resets the
            ' fragments or reloads codes. The views that follow are then built from whatever this
            ' instance last loaded, or, on a fresh instance, meet the empty starting table and
            ' show the no-codes message.
            Inicializar_Libro_Ventas()
            ' Views come before the procedure because the procedure's OUT type and body name them.
            Vista_Libro_Ventas_Fact()
            Vista_Libro_Ventas_Fant()
            Vista_Libro_Ventas_Otros()
            Crea_Proc_SBO_SP_VIEW_LIBVTA()
            Return VistasOK

        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Sub Inicializar_Libro_Ventas()

        Try
            dtt = sapobj.GetConfig("1")
            config = dtt.Rows(0).Item("U_WHType").ToString
            Bol_Reserv = dtt.Rows(0).Item("U_Ind_BRV").ToString
            Iva_exe = dtt.Rows(0).Item("U_Ivaexe").ToString
            str_iva_exe = dtt.Rows(0).Item("U_Ivaexe").ToString
        Catch ex As OdbcException
            despliega_mensaje("No se pudo Rescatar Configuración en @ZCON1, Verifique...")
            Exit Sub
        Catch ex As Exception
            despliega_mensaje("No se pudo Rescatar Configuración en @ZCON1, Verifique...")
            Exit Sub
        End Try
        ' The same blank fallback as the constructor's load, so NO_AFECTO reads IVA_Exe when
        ' U_Ivaexe is blank.
        If Iva_exe = "" Then
            Iva_exe = "IVA_Exe"
            str_iva_exe = "IVA_Exe"
        End If

        Try

            str_Impuesto_I = ""
            str_Impuesto_FI = ""
            str_Impuesto_C = ""
            str_lista_in = ""
            ' All lists start empty, so sales codes are not mixed with codes left over from a
            ' purchase rebuild on the same instance.
            str_lista_in_4 = ""
            str_lista_in_5 = ""

            dttcodigos = Nothing
            dttcodigos = sapobj.GetTaxCodes("""U_Lv_fg"" = 'Y' ")
            If dttcodigos.Rows.Count Then

                For i As Integer = 0 To dttcodigos.Rows.Count - 1
                    codigo = dttcodigos.Rows(i).Item("Code").ToString

                    If dttcodigos.Rows(i).Item("U_Lname").ToString = "" Then
                        str_Lname = codigo
                    Else
                        str_Lname = dttcodigos.Rows(i).Item("U_Lname").ToString
                    End If

                    ' Sales codes are not added to Cont_Impto. The padding in the sales NULOS arms
                    ' counts the dttcodigos rows instead.
                    Select Case dttcodigos.Rows(i).Item("U_Type").ToString
                        Case "OSTA"
                            ' Both branches yield the same value, this code's TaxSum on the
                            ' invoice or 0 when there is none. They differ only in the SQL comment
                            ' and the bracketing.
                            If Iva_exe = "" Then
                                str_Impuesto_I = str_Impuesto_I + vbCrLf + _
                                                "/* Impuesto normal  */ " + vbCrLf + _
                                " ( select (IFNULL((SELECT SUM(""TaxSum"") FROM """ + _
                                Generales.BaseHANA + """.""INV4"" WHERE ""OINV"".""DocEntry"" = ""INV4"".""DocEntry""" + _
                                " AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + "' AND ""ObjectType"" = 13),0) AS A FROM DUMMY)  AS """ + str_Lname + """, "
                            Else
                                str_Impuesto_I = str_Impuesto_I + vbCrLf + _
                                                "/* Impuesto exento  */ " + vbCrLf + _
                                " (SELECT IFNULL( ( SELECT SUM(""TaxSum"") FROM """ + _
                                Generales.BaseHANA + """.""INV4"" WHERE ""OINV"".""DocEntry"" = ""INV4"".""DocEntry""" + _
                                " AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + "' AND ""ObjectType"" = 13),0)  AS A FROM DUMMY) AS """ + str_Lname + """, "
                            End If

                            ' The down-payment fragment correlates with ODPI and filters DPI4 on
                            ' 203. It feeds LIBRO_VENTAS_FANT.
                            str_Impuesto_FI = str_Impuesto_FI + vbCrLf + _
                                              "/*  Impuesto normal    */ " + vbCrLf + _
                            " (SELECT IFNULL( ( SELECT SUM(""TaxSum"") FROM """ + Generales.BaseHANA + _
                            """.""DPI4"" WHERE ""ODPI"".""DocEntry"" = ""DPI4"".""DocEntry"" AND ""LogInstanc"" = 0 AND " + _
                            """StaCode"" = '" + codigo + "' AND ""ObjectType"" = 203),0) AS A FROM DUMMY) AS """ + str_Lname + """, "

                            ' Credit-note tax columns are negated, so a credit note with 190 of
                            ' tax shows -190.
                            str_Impuesto_C = str_Impuesto_C + vbCrLf + _
                                             "/*  Impuesto normal    */ " + vbCrLf + _
                            " (SELECT (IFNULL ( ( SELECT SUM(""TaxSum"") FROM """ + Generales.BaseHANA + _
                            """.""RIN4"" WHERE ""ORIN"".""DocEntry"" = ""RIN4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + _
                            "' AND ""ObjectType"" = 14),0) * -1 ) AS A FROM DUMMY )  AS """ + str_Lname + ""","

                            str_lista_in_4 = str_lista_in_4 + "'" + codigo + "',"

                        Case "OWHT"
                            ' INV5 is written unquoted. HANA folds it to upper case, so it names
                            ' the same table that "INV5" would.
                            str_Impuesto_I = str_Impuesto_I + vbCrLf + _
                                            "/* Impuesto Retencion  */ " + vbCrLf + _
                            " (SELECT IFNULL( ( SELECT SUM(""WTAmnt"") FROM """ + Generales.BaseHANA + _
                            """. INV5 WHERE ""OINV"".""DocEntry"" = INV5.""AbsEntry"" AND " + _
                            """LogInstanc"" = 0 AND ""WTCode"" = '" + codigo + _
                            "' AND ""ObjType"" = 13),0) AS A FROM DUMMY ) AS """ + str_Lname + """, "

                            str_Impuesto_FI = str_Impuesto_FI + vbCrLf + _
                                              "/* Impuesto Retencion  */ " + vbCrLf + _
                            " (SELECT IFNULL( ( SELECT SUM(""WTAmnt"") FROM """ + Generales.BaseHANA + _
                            """.""DPI5"" WHERE ""ODPI"".""DocEntry"" = ""DPI5"".""AbsEntry"" AND ""LogInstanc"" = 0 AND ""WTCode"" = '" + codigo + _
                            "' AND ""ObjType"" = 203),0) AS A FROM DUMMY ) " + _
                            " AS """ + str_Lname + """, "

                            ' Credit-note withholding is negated like credit-note tax. Worked: a
                            ' withholding of 75 shows -75 in this column.
                            str_Impuesto_C = str_Impuesto_C + vbCrLf + _
                                             "/* Impuesto Retencion  */ " + vbCrLf + _
                            " (SELECT (IFNULL( ( " + _
                            " SELECT SUM(""WTAmnt"") FROM """ + Generales.BaseHANA + _
                            """.""RIN5"" WHERE ""ORIN"".""DocEntry"" = ""RIN5"".""AbsEntry"" AND ""LogInstanc"" = 0 AND " + _
                            """WTCode""  = '" + codigo + _
                            "' AND ""ObjType"" = 14),0) * -1) AS A FROM DUMMY) AS """ + str_Lname + """, "

                            str_lista_in_5 = str_lista_in_5 + "'" + codigo + "',"

                        Case Else

                            ' Unlike the purchase initializer, other-type codes get a column in
                            ' all three sales fragments, so the invoice, down-payment and
                            ' credit-note views carry the same number of per-code columns.
                            str_Impuesto_I = str_Impuesto_I + vbCrLf + _
                                             "/*  Otros Impuestos    */ " + vbCrLf + _
                            " (SELECT IFNULL( ( SELECT SUM(""TaxSum"") FROM """ + Generales.BaseHANA + _
                            """.""INV4"" WHERE ""OINV"".""DocEntry"" = ""INV4"".""DocEntry"" AND ""LogInstanc"" = 0" + _
                            " AND ""StaCode"" = '" + codigo + "' AND ""ObjectType"" = 13),0)  AS A" + _
                            " FROM DUMMY) AS """ + str_Lname + """, "

                            str_Impuesto_FI = str_Impuesto_FI + vbCrLf + _
                                              "/*  Otros Impuestos    */ " + vbCrLf + _
                            " (SELECT IFNULL( ( SELECT SUM(""TaxSum"") FROM """ + Generales.BaseHANA + _
                            """.""DPI4"" WHERE ""ODPI"".""DocEntry"" = ""DPI4"".""DocEntry"" AND ""LogInstanc"" = 0" + _
                            " AND ""StaCode"" = '" + codigo + "' AND ""ObjectType"" = 203),0)" + _
                            " AS A FROM DUMMY) AS """ + str_Lname + """, "

                            str_Impuesto_C = str_Impuesto_C + vbCrLf + _
                                             "/*  Otros Impuestos    */ " + vbCrLf + _
                            " (SELECT (IFNULL( ( " + _
                            " SELECT SUM(""TaxSum"") FROM """ + Generales.BaseHANA + _
                            """. ""RIN4"" WHERE ""ORIN"".""DocEntry"" = ""RIN4"".""DocEntry"" AND ""LogInstanc"" = 0" + _
                            " AND ""StaCode"" = '" + codigo + "' AND ""ObjectType"" = 14),0)" + _
                            " * -1) AS A FROM DUMMY ) AS """ + _
                            str_Lname + ""","

                            str_lista_in_4 = str_lista_in_4 + "'" + codigo + "',"

                    End Select

                    str_lista_in = str_lista_in + "'" + codigo + "',"
                Next

                str_lista_in = str_lista_in.Remove(str_lista_in.Length - 1, 1)
                If str_lista_in_4 <> "" Then str_lista_in_4 = str_lista_in_4.Remove(str_lista_in_4.Length - 1, 1)
                If str_lista_in_5 <> "" Then str_lista_in_5 = str_lista_in_5.Remove(str_lista_in_5.Length - 1, 1)

            Else
                ' With zero codes this box is followed by one more from each of the three sales
                ' views, four boxes in all.
                despliega_mensaje("No Existen Códigos asociados a Libro de Ventas en ZTAX")
            End If
        Catch ex As OdbcException
            despliega_mensaje("No se pudo Rescatar Códigos asociados a Libro de Ventas en @ZTAX, Verifique...")
        Catch ex As Exception
            despliega_mensaje("No se pudo Rescatar Códigos asociados a Libro de Ventas en @ZTAX, Verifique...")
        End Try

    End Sub

    ''' <summary>
    ''' Sales invoices from OINV. TIPO is assigned by the first matching branch: DocSubType 'DN'
    ''' with Indicator null or different from U_Ind_NDE gives '3'; Indicator equal to U_Ind_BRV
    ''' gives '6'; 'DN' with Indicator equal to U_Ind_NDE gives '9'; IE gives '4', IX '5', IB '6',
    ''' EB '7', and anything else '1'. Because the first branch wins, a 'DN' document carrying the
    ''' U_Ind_BRV indicator is typed '3', not '6'. A null setting is read as an empty string, so
    ''' Indicator &lt;&gt; '' holds for any non-empty indicator.
    ''' </summary>
    Private Sub Vista_Libro_Ventas_Fact()

        ' Without codes the view is not created at all; the CREATE is skipped and only a message
        ' is shown.
        If dttcodigos.Rows.Count Then
            'Facturas
            str_Basico = "CREATE VIEW """ & Generales.BaseHANA & _
            """.""LIBRO_VENTAS_FACT"" AS SELECT ""A"".*  FROM (SELECT CASE WHEN ""DocSubType"" = 'DN' AND " & _
            "(""Indicator"" IS NULL or ""Indicator"" <> " & IIf(bRownumber, " (select ""U_Ind_NDE"" from (select row_number()  over(partition by ""U_Ind_NDE"" order by ""Code"") as ""R2"", IFNULL(""U_Ind_NDE"",'') as ""U_Ind_NDE"" from  """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"") where ""R2"" <=1) ", "(Select top 1 ""U_Ind_NDE"" FROM """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"")") & ")  " & _
            " THEN '3' ELSE CASE WHEN ""Indicator"" = " & IIf(bRownumber, " (select ""U_Ind_BRV"" from (select row_number()  over(partition by ""U_Ind_BRV"" order by ""Code"") as ""R2"", IFNULL(""U_Ind_BRV"",'') as ""U_Ind_BRV"" from  """ + _
            Generales.BaseHANA + """.""@ZCON1"") where ""R2"" <=1) ", "(Select top 1 ""U_Ind_BRV"" FROM """ + _
            Generales.BaseHANA + """.""@ZCON1"")") & " THEN '6' " & " ELSE CASE WHEN ""DocSubType"" = 'DN' AND ""Indicator"" = " & IIf(bRownumber, " (select ""U_Ind_NDE"" from (select row_number()  over(partition by ""U_Ind_NDE"" order by ""Code"") as ""R2"",  IFNULL(""U_Ind_NDE"",'') as ""U_Ind_NDE"" from  """ + _
            Generales.BaseHANA + """.""@ZCON1"") where ""R2"" <=1) ", "(Select top 1 ""U_Ind_NDE"" FROM """ + Generales.BaseHANA + """.""@ZCON1"")") & _
            " THEN '9' ELSE CASE WHEN ""DocSubType"" = 'IE' THEN '4' ELSE CASE WHEN ""DocSubType"" = 'IX' THEN '5' ELSE CASE WHEN ""DocSubType"" = 'IB' " & _
            "THEN '6' ELSE CASE WHEN ""DocSubType"" = 'EB' THEN '7' ELSE '1' END END END END END END END AS " & _
            """TIPO"", " & vbCrLf & _
            " ""DocNum"" AS ""DOCUM"", CASE WHEN ""FolioNum"" IS NULL THEN ""DocNum"" ELSE ""FolioNum"" END AS ""NUMERO"", ""TaxDate"" AS ""FECHA"", ""LicTradNum"" AS ""RUT"", " & vbCrLf & _
            " CASE WHEN (""DocSubType"" = 'IB' OR ""DocSubType"" = 'EB') AND (""NumAtCard"" IS NOT NULL " & _
            " AND length(ltrim(""NumAtCard"",' +-.0123456789')) = 0) THEN ""NumAtCard"" ELSE ""CardName"" END AS ""DESCRIPCION"", " & vbCrLf & _
            " CASE WHEN ""VatSum"" + ""WTSum"" = 0 THEN 0 ELSE (""DocTotal"" - ""VatSum"" + ""WTSum"") END AS ""NETO"", " & _
            " CASE WHEN (""VatSum"" + ""WTSum"" = 0) THEN ""DocTotal"" - ""VatSum""  " & _
            " ELSE ( (SELECT IFNULL( ( SELECT SUM(""BaseSum"") FROM """ & Generales.BaseHANA & _
            """.""INV4"" " & _
            " WHERE ""OINV"".""DocEntry"" = ""INV4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" & str_iva_exe & "' AND ""ObjectType"" = 13),0) AS A FROM DUMMY ) )   END ""NO_AFECTO"", " & vbCrLf

            ' FolioPref is cast to NVARCHAR(4) so FOLIO has one fixed type in every arm and can be
            ' compared with @ZNUL1.U_FOLIO. The Series column is added only when
            ' Eventos.DocVinculados is set. The FACT, FANT and OTROS views, and the NULOS arm,
            ' must all add it or all omit it, because the procedure unions them.
            str_FROM_Union = vbCrLf + _
                " ""DocTotal"" AS ""TOTAL"", CAST(""FolioPref"" AS NVARCHAR(4) ) AS ""FOLIO"", ""Indicator"" AS ""CLASIF"", ""DocDate"" AS ""FECHACON"", ""DocEntry"" "
            If Eventos.DocVinculados Then
                str_FROM_Union += ", ""Series"" as ""Series"" "
            End If


            ' With str_Basico and the per-code columns, the column order is TIPO, DOCUM, NUMERO,
            ' FECHA, RUT, DESCRIPCION, NETO, NO_AFECTO, the codes, TOTAL, FOLIO, CLASIF, FECHACON,
            ' DocEntry, and Series when Eventos.DocVinculados is set. This differs from the
            ' purchase views, but the sales procedure unions only sales views.
            str_FROM_Union += " FROM """ + _
                Generales.BaseHANA + """.""OINV"" " + vbCrLf + " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
            str_FROM_Union = str_FROM_Union + " FROM """ + _
                Generales.BaseHANA + """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""OINV"".""BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + _
                Generales.BaseHANA + _
                """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " + vbCrLf

            ' The void list is joined as a nested join: @ZNUL1 is first filtered by branch access
            ' through ZB1A and ZB2A, and only the trailing ON ties it to the document rows. A void
            ' therefore hides a document only if the void's own branch is permitted. TIPO, NUMERO,
            ' FOLIO and FECHA must all match, so a document whose FolioPref is null is never
            ' hidden.
            str_final = vbCrLf + " ) AS ""A"" LEFT JOIN """ + Generales.BaseHANA + _
                """.""@ZNUL1"" AS ""Z"" " + vbCrLf + " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
            str_final = str_final + " FROM """ + Generales.BaseHANA + _
                """.""@ZBPL1"") ZB1A ON (CASE WHEN IFNULL(ZB1A.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""Z"".""U_BPLId"" END) = IFNULL(ZB1A.""U_BPLId"",(-1)) " + _
                "JOIN (SELECT ""U_BPLUsr"" FROM """ + _
                Generales.BaseHANA + _
                """.""@ZBPL2"") ZB2A ON ZB1A.""U_BPLUsr"" = ZB2A.""U_BPLUsr"" " + vbCrLf + _
                " ON ""A"".""TIPO"" = ""Z"".""U_TIPO"" AND ""A"".""NUMERO"" = ""Z"".""U_NUMERO"" AND ""A"".""FOLIO"" = ""Z"".""U_FOLIO"" " + vbCrLf + _
                " AND ""A"".""FECHA"" = ""Z"".""U_FECHA"" " + vbCrLf + _
                " WHERE  ""Z"".""U_NUMERO"" IS NULL " + vbCrLf
            ' The sales views have no DUMMY column and sort by TIPO, FECHA and NUMERO only.
            str_final = str_final + " ORDER BY ""TIPO"",""FECHA"",""NUMERO"""

            ' Worked for the amounts in str_Basico: DocTotal 1190, VatSum 190 and WTSum 0 give
            ' NETO 1000, and NO_AFECTO is the exempt code's BaseSum. An invoice with VatSum and
            ' WTSum both 0 and DocTotal 500 gives NETO 0 and NO_AFECTO 500.
            str = str_Basico + str_Impuesto_I + str_FROM_Union + str_final

            ' Here the recordset is created before the Try, unlike in the other steps. A failure
            ' to create it escapes to CrearVistas_Libro_Ventas, which returns False without
            ' building FANT, OTROS or the procedure.
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Try
                oRss.DoQuery(str)
            Catch ex As Exception
                despliega_mensaje("LIBRO_VENTAS_FACT: " + ex.Message)
                VistasOK = False
            End Try

            Consultas.LiberarObjetos(oRss)

        Else
            despliega_mensaje("No Existen Códigos asociados a Libro de Ventas en ZTAX")
        End If

    End Sub

    ''' <summary>
    ''' Posted down-payment invoices from ODPI. TIPO follows the invoice mapping, except that there
    ''' is no U_Ind_BRV test and the fallback is '8'. NO_AFECTO is DocTotal - VatSum when the
    ''' document carries no VAT or withholding, and 0 otherwise.
    ''' </summary>
    Private Sub Vista_Libro_Ventas_Fant()

        If dttcodigos.Rows.Count Then
            'Facturas Anticipadas
            str_Basico = "CREATE VIEW """ & Generales.BaseHANA & _
            """.""LIBRO_VENTAS_FANT"" AS SELECT ""A"".*  FROM ( /* Facturas Anticipadas */ " & vbCrLf & _
            " SELECT  CASE WHEN ""DocSubType"" = 'DN' " & _
            "AND (""Indicator"" IS NULL or ""Indicator"" <> " & _
             IIf(bRownumber, " (select ""U_Ind_NDE"" from (select row_number()  over(partition by ""U_Ind_NDE"" order by ""Code"") as ""R2"", IFNULL(""U_Ind_NDE"",'') as ""U_Ind_NDE"" from  """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"") where ""R2"" <=1) ", "(Select top 1 ""U_Ind_NDE"" FROM """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"")") & ") " & _
            "THEN '3' " & _
            "ELSE CASE WHEN ""DocSubType"" = 'DN' " & _
            "AND ""Indicator"" = " & IIf(bRownumber, " (select ""U_Ind_NDE"" from (select row_number()  over(partition by ""U_Ind_NDE"" order by ""Code"") as ""R2"", IFNULL(""U_Ind_NDE"",'') as ""U_Ind_NDE"" from  """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"") where ""R2"" <=1) ", "(Select top 1 ""U_Ind_NDE"" FROM """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"")") & " THEN '9' ELSE " & _
            "CASE WHEN ""DocSubType"" = 'IE' THEN '4' ELSE CASE WHEN ""DocSubType"" = 'IX' THEN '5' ELSE CASE WHEN ""DocSubType"" = 'IB' " & _
            "THEN '6' ELSE CASE WHEN ""DocSubType"" = 'EB' THEN '7' ELSE '8' END END END END END END AS " & _
            """TIPO"", ""DocNum"" AS ""DOCUM"", CASE WHEN ""FolioNum"" IS NULL THEN ""DocNum"" ELSE ""FolioNum"" END AS ""NUMERO"",""TaxDate"" AS ""FECHA"", ""LicTradNum"" AS ""RUT"", " & _
            "CASE WHEN (""DocSubType"" = 'IB' OR ""DocSubType"" = 'EB') AND (""NumAtCard"" IS NOT NULL " & _
            " AND length(ltrim(""NumAtCard"",' +-.0123456789')) = 0) " & _
            " THEN ""NumAtCard"" " & _
            " ELSE ""CardName"" END AS ""DESCRIPCION""," & vbCrLf & _
            " CASE WHEN ""VatSum"" + ""WTSum"" = 0 THEN 0 ELSE (""DocTotal"" - ""VatSum"" + ""WTSum"") END AS ""NETO"", " & _
            " CASE WHEN (""VatSum"" + ""WTSum"" = 0) THEN ""DocTotal"" - ""VatSum"" " & _
            " ELSE 0 END AS ""NO_AFECTO"", "

            ' In the DESCRIPCION column above, ltrim strips every leading character drawn from
            ' space, +, -, . and the digits. A NumAtCard made only of those characters trims to
            ' length 0 and is shown in place of CardName for subtypes IB and EB. Worked: '123-4'
            ' is shown, while '12A' gives CardName.
            str_FROM_Union1 = vbCrLf + _
                " ""DocTotal"" AS ""TOTAL"", CAST(""FolioPref"" AS NVARCHAR(4) ) AS ""FOLIO"", ""Indicator"" AS ""CLASIF"", ""DocDate"" AS ""FECHACON"", ""DocEntry"" "
            If Eventos.DocVinculados Then
                ' ODPI is unquoted but folds to upper case, so it names the ODPI table of the FROM
                ' clause below.
                str_FROM_Union1 += ", ODPI.""Series"" as ""Series"" "
            End If

            str_FROM_Union1 = str_FROM_Union1 + " FROM """ + _
                Generales.BaseHANA + """.""ODPI"" " + vbCrLf + " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
            ' Only posted down-payment invoices (Posted = 'Y') enter the book.
            str_FROM_Union1 = str_FROM_Union1 + " FROM """ + _
                Generales.BaseHANA + """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""ODPI"".""BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + _
                Generales.BaseHANA + _
                """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " + vbCrLf + _
                " WHERE ""ODPI"".""Posted"" = 'Y' " + vbCrLf

            ' The void exclusion matches the invoice view's. Because TIPO is part of the match, a
            ' down payment typed '8' is hidden only by a void whose U_TIPO is '8'.
            str_final = vbCrLf + " ) AS ""A"" LEFT JOIN """ + Generales.BaseHANA + _
                """.""@ZNUL1"" AS ""Z"" " + vbCrLf + " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
            str_final = str_final + " FROM """ + _
                Generales.BaseHANA + """.""@ZBPL1"") ZB1A ON (CASE WHEN IFNULL(ZB1A.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""Z"".""U_BPLId"" END) = IFNULL(ZB1A.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + _
                Generales.BaseHANA + """.""@ZBPL2"") ZB2A ON ZB1A.""U_BPLUsr"" = ZB2A.""U_BPLUsr"" " + vbCrLf + _
                " ON ""A"".""TIPO"" = ""Z"".""U_TIPO"" AND ""A"".""NUMERO"" = ""Z"".""U_NUMERO"" AND ""A"".""FOLIO"" = ""Z"".""U_FOLIO"" " + vbCrLf + _
                " AND ""A"".""FECHA"" = ""Z"".""U_FECHA"" " + vbCrLf + _
                " WHERE  ""Z"".""U_NUMERO"" IS NULL " + vbCrLf
            str_final = str_final + " ORDER BY ""TIPO"",""FECHA"",""NUMERO"""

            ' str_Impuesto_FI correlates with ODPI, so the per-code columns here read DPI4 and
            ' DPI5 rather than the invoice tables.
            str = str_Basico + str_Impuesto_FI + str_FROM_Union1 + str_final

            Try
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(str)
            Catch ex As Exception
                despliega_mensaje("LIBRO_VENTAS_FANT: " + ex.Message)
                VistasOK = False
            End Try

            Consultas.LiberarObjetos(oRss)
        Else
            despliega_mensaje("No Existen Códigos asociados a Libro de Ventas en ZTAX")
        End If

    End Sub

    ''' <summary>
    ''' Credit notes from ORIN, plus the sales-side voids. TIPO is '2' when DocType is 'I' or 'S'
    ''' and Indicator is null or differs from U_Ind_NCE, 'A' when it equals U_Ind_NCE, and '4'
    ''' otherwise. NETO, NO_AFECTO and TOTAL are negated. Voids keep their own U_TIPO and show zero
    ''' amounts.
    ''' </summary>
    Private Sub Vista_Libro_Ventas_Otros()

        If dttcodigos.Rows.Count Then
            'Notas de Credito
            str_Basico = "CREATE VIEW """ & Generales.BaseHANA & _
            """.""LIBRO_VENTAS_OTROS"" AS SELECT * FROM (SELECT ""A"".*  FROM ( /*  NOTAS DE CREDITO  */ " & vbCrLf & _
            " SELECT CASE WHEN (""DocType"" = 'I' OR ""DocType"" = 'S') " & _
            "AND (""Indicator"" IS NULL or ""Indicator"" <> " & _
            IIf(bRownumber, " (select ""U_Ind_NCE"" from (select row_number()  over(partition by ""U_Ind_NCE"" order by ""Code"") as ""R2"", IFNULL(""U_Ind_NCE"",'') as ""U_Ind_NCE"" from  """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"") where ""R2"" <=1) ", "(Select top 1 ""U_Ind_NCE"" FROM """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"")") & ") " & _
            "THEN '2' " & "ELSE CASE WHEN (""DocType"" = 'I' OR ""DocType"" = 'S') " & _
            "AND (""Indicator"" = " & IIf(bRownumber, " (select ""U_Ind_NCE"" from (select row_number()  over(partition by ""U_Ind_NCE"" order by ""Code"") as ""R2"", IFNULL(""U_Ind_NCE"",'') as ""U_Ind_NCE"" from  """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"") where ""R2"" <=1) ", "(Select top 1 ""U_Ind_NCE"" FROM """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"")") & ")" & _
            "THEN 'A' " & _
            " ELSE '4' END END AS ""TIPO"", ""DocNum"" AS ""DOCUM"", CASE WHEN ""FolioNum"" IS NULL THEN ""DocNum"" ELSE ""FolioNum"" END AS ""NUMERO"", ""TaxDate"" AS ""FECHA"", ""LicTradNum"" AS ""RUT"", " & _
            """CardName"" AS ""DESCRIPCION"", " & _
            " CASE WHEN ""VatSum"" = 0 then 0 ELSE ((""DocTotal"" - ""VatSum"" + ""WTSum"") * - 1) END AS ""NETO"", " & vbCrLf & _
            " CASE WHEN (""VatSum"" + ""WTSum"" = 0) THEN (""DocTotal"" - ""VatSum"") * -1 " & _
            " ELSE (SELECT (IFNULL( ( SELECT SUM(""BaseSum"") FROM """ & Generales.BaseHANA & _
            """.""RIN4"" " & vbCrLf & "WHERE ""ORIN"".""DocEntry"" = ""RIN4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" & _
            str_iva_exe & "' AND ""ObjectType"" = 14),0) * -1 ) " & _
             " AS A FROM DUMMY ) " & _
             " " & _
             " END ""NO_AFECTO"","

            ' TOTAL is DocTotal negated. Worked: a credit note of 1190 shows -1190.
            str_final = vbCrLf + " (""DocTotal"" * - 1) AS ""TOTAL"",CAST(""FolioPref"" AS NVARCHAR(4) ) AS ""FOLIO"", ""Indicator"" AS ""CLASIF"", ""DocDate"" AS ""FECHACON"", ""DocEntry"" "
            ' Qualified as ORIN, which folds to upper case and names the credit-note table of this
            ' arm.
            If Eventos.DocVinculados Then
                str_final += ", ORIN.""Series"" as ""Series"" "
            End If
            str_final = str_final + " FROM """ + Generales.BaseHANA + _
                """.""ORIN"" " + vbCrLf + " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
            str_final = str_final + " FROM """ + Generales.BaseHANA + _
                """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""ORIN"".""BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + _
                Generales.BaseHANA + _
                """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " + vbCrLf

            ' The credit notes pass the same void exclusion as the invoices. The NULOS arm then
            ' lists every sales void as a zero row under its own U_TIPO, whether or not a document
            ' with that number exists.
            str_final = str_final + " ) AS ""A"" LEFT JOIN """ + Generales.BaseHANA + _
                """.""@ZNUL1"" AS ""Z"" " + vbCrLf + " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
            str_final = str_final + " FROM """ + Generales.BaseHANA + _
                """.""@ZBPL1"") ZB1A ON (CASE WHEN IFNULL(ZB1A.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""Z"".""U_BPLId"" END) = IFNULL(ZB1A.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + _
                """.""@ZBPL2"") ZB2A ON ZB1A.""U_BPLUsr"" = ZB2A.""U_BPLUsr"" " + vbCrLf + _
                " ON ""A"".""TIPO"" = ""Z"".""U_TIPO"" And ""A"".""NUMERO"" = ""Z"".""U_NUMERO"" And ""A"".""FOLIO"" = ""Z"".""U_FOLIO"" " + vbCrLf + _
                " And ""A"".""FECHA"" = ""Z"".""U_FECHA"" " + vbCrLf + _
                " WHERE  ""Z"".""U_NUMERO"" Is NULL " + vbCrLf + _
                " /*  NULOS */ " + vbCrLf + _
                " UNION " + vbCrLf + _
                " SELECT ""U_TIPO"" AS ""TIPO"", ""U_DOCUM"" AS ""DOCUM"", ""U_NUMERO"" AS ""NUMERO"", ""U_FECHA"" AS ""FECHA"", ""U_RUT"" AS ""RUT"", ""U_DESCRIP"" AS ""DESCRIPCION"", 0, 0"

            ' NULOS arm column layout: the 0, 0 above cover NETO and NO_AFECTO, this loop adds one
            ' ,0 per code row, and the ,0 after the loop stands for TOTAL. With 2 codes the
            ' amounts read 0, 0,0,0,0. If this count drifts from the number of per-code columns in
            ' the credit-note arm, the UNION fails.
            For i = 0 To dttcodigos.Rows.Count - 1
                str_final += ",0"
            Next

            ' Voids take FOLIO, CLASIF and FECHACON from their own @ZNUL1 fields. DocEntry is 0
            ' because there is no document behind them.
            str_final += ",0,""U_FOLIO"" as ""FOLIO"", ""U_INDIC"" AS ""CLASIF"" , ""U_FECHA"" AS ""FECHACON"", 0 AS ""DocEntry"" "
            If Eventos.DocVinculados Then
                ' The NULOS arm supplies a constant '0' as Series so its column count matches the
                ' credit-note arm when Eventos.DocVinculados is set.
                str_final += ", '0' as ""Series"" "
            End If

            ' The NULOS arm applies the branch filter through @ZNUL1.U_BPLId, using the ZB1B and
            ' ZB2B aliases so it does not clash with ZB1, ZB2, ZB1A or ZB2A in the same statement.
            str_final += " FROM """ + Generales.BaseHANA + _
                """.""@ZNUL1"" " + vbCrLf + " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
            ' A void whose U_ORIG_DOC is null is left out as well, because null <> 'C' does not
            ' evaluate to true.
            str_final += " FROM """ + Generales.BaseHANA + _
                """.""@ZBPL1"") ZB1B ON (CASE WHEN IFNULL(ZB1B.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""@ZNUL1"".""U_BPLId"" END) = IFNULL(ZB1B.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + _
                """.""@ZBPL2"") ZB2B ON ZB1B.""U_BPLUsr"" = ZB2B.""U_BPLUsr"" " + vbCrLf + _
                " WHERE (""U_ORIG_DOC"" <> 'C' )) AS ""FIN"" ORDER BY ""TIPO"",""FECHA"",""NUMERO"""

            ' The credit-note columns come from str_Impuesto_C. str_final then carries everything
            ' from TOTAL through the NULOS arm and the ORDER BY.
            str = str_Basico + str_Impuesto_C + str_final

            Try
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(str)
            Catch ex As Exception
                despliega_mensaje("LIBRO_VENTAS_OTROS: " + ex.Message)
                VistasOK = False
            End Try

            Consultas.LiberarObjetos(oRss)
        Else
            despliega_mensaje("No Existen Códigos asociados a Libro de Ventas en ZTAX")
        End If

    End Sub

    ''' <summary>
    ''' Same shape as the purchase procedure, over the three sales views. The OUT table is typed by
    ''' LIBRO_VENTAS_FACT, so FANT and OTROS must match its columns, including Series when
    ''' Eventos.DocVinculados is set.
    ''' </summary>
    Private Sub Crea_Proc_SBO_SP_VIEW_LIBVTA()

        Dim SP_LIBVTA As String
        Dim VERIFICACATALOGO_HANA As New VERIFICACATALOGO_HANA
        VERIFICACATALOGO_HANA.DeleteObjectDB("SP", "SBO_SP_VIEW_LIBVTA")
        VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_VENTAS")

        ' The sales procedure has no DUMMY column, and its final ORDER BY uses TIPO, FECHA and
        ' NUMERO, matching the sales views.
        SP_LIBVTA = "CREATE PROCEDURE ""BASEDATO"".""SBO_SP_VIEW_LIBVTA""(OUT VAR_OUT ""BASEDATO""." + _
            """LIBRO_VENTAS_FACT"") " + vbCrLf + _
            "LANGUAGE SQLSCRIPT " + vbCrLf + _
            "READS SQL DATA WITH RESULT VIEW ""BASEDATO"".""LIBRO_VENTAS"" AS " + vbCrLf + _
            "BEGIN " + vbCrLf + _
            "tab1 = SELECT * FROM ""BASEDATO"".""LIBRO_VENTAS_FACT""; " + vbCrLf + _
            "prj1 =  CE_PROJECTION (:tab1); " + vbCrLf + _
            "tab2 = SELECT * FROM ""BASEDATO"".""LIBRO_VENTAS_FANT""; " + vbCrLf + _
            "prj2 =  CE_PROJECTION (:tab2); " + vbCrLf + _
            "tab3 = CE_UNION_ALL (:prj1, :prj2); " + vbCrLf + _
            "prj3 =  CE_PROJECTION (:tab3); " + vbCrLf + _
            "tab4 = SELECT * FROM ""BASEDATO"".""LIBRO_VENTAS_OTROS""; " + vbCrLf + _
            "prj4 =  CE_PROJECTION (:tab4); " + vbCrLf + _
            "tabf = CE_UNION_ALL (:prj3, :prj4); " + vbCrLf + _
            "VAR_OUT = SELECT * FROM :tabf ORDER BY ""TIPO"",""FECHA"",""NUMERO""; " + vbCrLf + _
            "END;"
        SP_LIBVTA = Replace(SP_LIBVTA, "BASEDATO", Generales.BaseHANA)

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            SP_LIBVTA = "CALL SP_PROCEDIMIENTO_HANA ('" + SP_LIBVTA + "')"
            oRss.DoQuery(SP_LIBVTA)
        Catch ex As Exception
            despliega_mensaje("LIBRO_VENTAS: " + ex.Message)
            VistasOK = False
        End Try

        Consultas.LiberarObjetos(oRss)

    End Sub

    ''' <summary>
    ''' System-currency twin of CrearVistas_Libro_Ventas, with the same step order and the same
    ''' per-view code checks.
    ''' </summary>
    Public Function CrearVistas_Libro_Ventas_SY() As Boolean

        Try

            Dim VERIFICACATALOGO_HANA As New VERIFICACATALOGO_HANA
            VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_VENTAS_SY_FACT")
            VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_VENTAS_SY_FANT")
            VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_VENTAS_SY_OTROS")

            ' This initializer rereads @ZCON1 as well. On a failed read it exits before reloading
            ' codes, just as the local one does.
            Inicializar_Libro_Ventas_SY()
            Vista_Libro_Ventas_SY_Fact()
            Vista_Libro_Ventas_SY_Fant()
            Vista_Libro_Ventas_SY_Otros()
            Crea_Proc_SBO_SP_VIEW_LIBVTA_SY()
            Return VistasOK

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same as Inicializar_Libro_Ventas, but the amounts come from TaxSumSys and WTAmntSC.
    ''' </summary>
    Private Sub Inicializar_Libro_Ventas_SY()

        Try
            dtt = sapobj.GetConfig("1")
            config = dtt.Rows(0).Item("U_WHType").ToString
            Bol_Reserv = dtt.Rows(0).Item("U_Ind_BRV").ToString
            Iva_exe = dtt.Rows(0).Item("U_Ivaexe").ToString

            str_iva_exe = dtt.Rows(0).Item("U_Ivaexe").ToString
        Catch ex As OdbcException
            despliega_mensaje("No se pudo Rescatar Configuración en @ZCON1, Verifique...")
            Exit Sub
        Catch ex As Exception
            despliega_mensaje("No se pudo Rescatar Configuración en @ZCON1, Verifique...")
            Exit Sub
        End Try
        If Iva_exe = "" Then
            Iva_exe = "IVA_Exe"
            str_iva_exe = "IVA_Exe"
        End If

        Try

            str_Impuesto_I = ""
            str_Impuesto_FI = ""
            str_Impuesto_C = ""
            str_lista_in_4 = ""
            str_lista_in_5 = ""
            str_lista_in = ""

            dttcodigos = Nothing
            dttcodigos = sapobj.GetTaxCodes("""U_Lv_fg"" = 'Y' ")
            If dttcodigos.Rows.Count Then

                For i As Integer = 0 To dttcodigos.Rows.Count - 1
                    codigo = dttcodigos.Rows(i).Item("Code").ToString

                    If dttcodigos.Rows(i).Item("U_Lname").ToString = "" Then
                        str_Lname = codigo
                    Else
                        str_Lname = dttcodigos.Rows(i).Item("U_Lname").ToString
                    End If

                    Select Case dttcodigos.Rows(i).Item("U_Type").ToString

                        Case "OSTA"
                            ' Both branches give the same value, the code's TaxSumSys or 0. They
                            ' differ only in the SQL comment and the bracketing.
                            If Iva_exe = "" Then
                                str_Impuesto_I = str_Impuesto_I + vbCrLf + "/* Impuesto normal  */ " + vbCrLf + _
                                " ( select (IFNULL((SELECT SUM(""TaxSumSys"") FROM """ + _
                                Generales.BaseHANA + """.""INV4"" WHERE ""OINV"".""DocEntry"" = ""INV4"".""DocEntry""" + _
                                " AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + "' AND ""ObjectType"" = 13),0) AS A FROM DUMMY)  AS """ + str_Lname + """, "
                            Else
                                str_Impuesto_I = str_Impuesto_I + vbCrLf + "/* Impuesto exento  */ " + vbCrLf + _
                                " (SELECT IFNULL( ( SELECT SUM(""TaxSumSys"") FROM """ + _
                                Generales.BaseHANA + """.""INV4"" WHERE ""OINV"".""DocEntry"" = ""INV4"".""DocEntry""" + _
                                " AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + "' AND ""ObjectType"" = 13),0)  AS A FROM DUMMY) AS """ + str_Lname + """, "
                            End If

                            str_Impuesto_FI = str_Impuesto_FI + vbCrLf + _
                                   "/*  Impuesto normal    */ " + vbCrLf + _
                            " (SELECT IFNULL( ( SELECT SUM(""TaxSumSys"") FROM """ + Generales.BaseHANA + _
                            """.""DPI4"" WHERE ""ODPI"".""DocEntry"" = ""DPI4"".""DocEntry"" AND ""LogInstanc"" = 0 AND " + _
                            """StaCode"" = '" + codigo + "' AND ""ObjectType"" = 203),0) AS A FROM DUMMY) AS """ + str_Lname + """, "

                            str_Impuesto_C = str_Impuesto_C + vbCrLf + _
                                   "/*  Impuesto normal    */ " + vbCrLf + _
                              " (SELECT (IFNULL ( ( SELECT SUM(""TaxSumSys"") FROM """ + Generales.BaseHANA + _
                              """.""RIN4"" WHERE ""ORIN"".""DocEntry"" = ""RIN4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" + codigo + _
                              "' AND ""ObjectType"" = 14),0) * -1 ) AS A FROM DUMMY )  AS """ + str_Lname + ""","

                            str_lista_in_4 = str_lista_in_4 + "'" + codigo + "',"

                        Case "OWHT"

                            ' INV5 is unquoted here too and folds to the same upper-case table
                            ' name.
                            str_Impuesto_I = str_Impuesto_I + vbCrLf + _
                                   "/* Impuesto Retencion  */  " + vbCrLf + _
                            " (SELECT IFNULL( ( SELECT SUM(""WTAmntSC"") FROM """ + Generales.BaseHANA + _
                            """. INV5 WHERE ""OINV"".""DocEntry"" = INV5.""AbsEntry"" AND ""LogInstanc"" = 0 AND " + _
                            """WTCode"" = '" + codigo + _
                            "' AND ""ObjType"" = 13),0) AS A FROM DUMMY ) AS """ + str_Lname + """, "

                            str_Impuesto_FI = str_Impuesto_FI + vbCrLf + _
                                   "/* Impuesto Retencion  */ " + vbCrLf + _
                            " (SELECT IFNULL( ( SELECT SUM(""WTAmntSC"") FROM """ + Generales.BaseHANA + _
                            """.""DPI5"" WHERE ""ODPI"".""DocEntry"" = ""DPI5"".""AbsEntry"" AND ""LogInstanc"" = 0 AND ""WTCode"" = '" + codigo + _
                            "' AND ""ObjType"" = 203),0) AS A FROM DUMMY )  AS """ + str_Lname + """, "

                            ' System-currency withholding on credit notes is negated, as in the
                            ' local fragment.
                            str_Impuesto_C = str_Impuesto_C + vbCrLf + _
                                    "/* Impuesto Retencion  */ " + vbCrLf + _
                               " (SELECT (IFNULL( (  SELECT SUM(""WTAmntSC"") FROM """ + Generales.BaseHANA + _
                               """.""RIN5"" WHERE ""ORIN"".""DocEntry"" = ""RIN5"".""AbsEntry"" AND ""LogInstanc"" = 0 AND ""WTCode""  = '" + codigo + _
                               "' AND ""ObjType"" = 14),0) * -1) AS A FROM DUMMY) AS """ + str_Lname + """, "

                            str_lista_in_5 = str_lista_in_5 + "'" + codigo + "',"

                        Case Else

                            ' Other-type codes get a column in the invoice, down-payment and
                            ' credit-note fragments, keeping the three SY views' per-code column
                            ' counts equal.
                            str_Impuesto_I = str_Impuesto_I + vbCrLf + _
                                           "/*  Otros Impuestos    */  " + vbCrLf + _
                            " (SELECT IFNULL( ( SELECT SUM(""TaxSumSys"") FROM """ + Generales.BaseHANA + _
                            """.""INV4"" WHERE ""OINV"".""DocEntry"" = ""INV4"".""DocEntry"" AND ""LogInstanc"" = 0" + _
                            " AND ""StaCode"" = '" + codigo + "' AND ""ObjectType"" = 13),0)  AS A FROM DUMMY) AS """ + str_Lname + """, "

                            str_Impuesto_FI = str_Impuesto_FI + vbCrLf + _
                                          "/*  Otros Impuestos    */ " + vbCrLf + _
                        " (SELECT IFNULL( ( SELECT SUM(""TaxSumSys"") FROM """ + Generales.BaseHANA + _
                        """.""DPI4"" WHERE ""ODPI"".""DocEntry"" = ""DPI4"".""DocEntry"" AND ""LogInstanc"" = 0 AND " + _
                        """StaCode"" = '" + codigo + "' AND ""ObjectType"" = 203),0) AS A FROM DUMMY) AS """ + str_Lname + """, "

                            str_Impuesto_C = str_Impuesto_C + vbCrLf + _
                                         "/*  Otros Impuestos    */ " + vbCrLf + _
                             " (SELECT (IFNULL( (  SELECT SUM(""TaxSumSys"") FROM """ + Generales.BaseHANA + _
                             """. ""RIN4"" WHERE ""ORIN"".""DocEntry"" = ""RIN4"".""DocEntry"" AND ""LogInstanc"" = 0 " + _
                             "AND ""StaCode"" = '" + codigo + "' AND ""ObjectType"" = 14),0) * -1) AS A FROM DUMMY ) AS """ + _
                             str_Lname + ""","

                            str_lista_in_4 = str_lista_in_4 + "'" + codigo + "',"

                    End Select

                Next
            Else
                ' With zero codes the user again sees four boxes: this one and one from each SY
                ' view.
                despliega_mensaje("No Existen Códigos asociados a Libro de Ventas en ZTAX")
            End If
        Catch ex As OdbcException
            despliega_mensaje("No se pudo Rescatar Códigos asociados a Libro de Ventas en @ZTAX, Verifique...")
        Catch ex As Exception
            despliega_mensaje("No se pudo Rescatar Códigos asociados a Libro de Ventas en @ZTAX, Verifique...")
        End Try

    End Sub

    ''' <summary>
    ''' System-currency copy of Vista_Libro_Ventas_Fact, using DocTotalSy, VatSumSy, WTSumSC and
    ''' BaseSumSys, with the same TIPO mapping and the same void exclusion.
    ''' </summary>
    Private Sub Vista_Libro_Ventas_SY_Fact()

        If dttcodigos.Rows.Count Then
            'Facturas SY
            str_Basico = "CREATE VIEW """ & Generales.BaseHANA & _
            """.""LIBRO_VENTAS_SY_FACT"" AS SELECT ""A"".*  FROM (SELECT CASE WHEN ""DocSubType"" = 'DN' AND " & _
            "(""Indicator"" IS NULL or ""Indicator"" <> " & _
            IIf(bRownumber, " (select ""U_Ind_NDE"" from (select row_number()  over(partition by ""U_Ind_NDE"" order by ""Code"") as ""R2"", IFNULL(""U_Ind_NDE"",'') as ""U_Ind_NDE"" from  """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"") where ""R2"" <=1) ", "(Select top 1 ""U_Ind_NDE"" FROM """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"")") & ") " & _
            "THEN '3' ELSE " & "CASE WHEN ""Indicator"" = " & _
            IIf(bRownumber, " (select ""U_Ind_BRV"" from (select row_number()  over(partition by ""U_Ind_BRV"" order by ""Code"") as ""R2"", IFNULL(""U_Ind_BRV"",'') as ""U_Ind_BRV"" from  """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"") where ""R2"" <=1) ", "(Select top 1 ""U_Ind_BRV"" FROM """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"")") & " THEN '6' ELSE " & _
            "CASE WHEN " & _
            """DocSubType"" = 'DN' AND ""Indicator"" = " & _
            IIf(bRownumber, " (select ""U_Ind_NDE"" from (select row_number()  over(partition by ""U_Ind_NDE"" order by ""Code"") as ""R2"", IFNULL(""U_Ind_NDE"",'') as ""U_Ind_NDE"" from  """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"") where ""R2"" <=1) ", "(Select top 1 ""U_Ind_NDE"" FROM """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"")") & " THEN '9' ELSE " & _
            "CASE WHEN ""DocSubType"" = 'IE' THEN '4' ELSE CASE WHEN ""DocSubType"" = 'IX' THEN '5' ELSE CASE WHEN ""DocSubType"" = 'IB' " & _
            "THEN '6' ELSE CASE WHEN ""DocSubType"" = 'EB' THEN '7' ELSE '1' END END END END END END END AS " & _
            """TIPO"", " & vbCrLf & _
            " ""DocNum"" AS ""DOCUM"", CASE WHEN ""FolioNum"" IS NULL THEN ""DocNum"" ELSE ""FolioNum"" END AS ""NUMERO"", ""TaxDate"" AS ""FECHA"", ""LicTradNum"" AS ""RUT"", " & vbCrLf & _
            " CASE WHEN (""DocSubType"" = 'IB' OR ""DocSubType"" = 'EB') AND (""NumAtCard"" IS NOT NULL " & _
            " AND length(ltrim(""NumAtCard"",' +-.0123456789')) = 0) THEN ""NumAtCard"" ELSE ""CardName"" END AS ""DESCRIPCION"", " & vbCrLf & _
            " CASE WHEN ""VatSumSy"" + ""WTSumSC"" = 0 THEN 0 ELSE (""DocTotalSy"" - ""VatSumSy"" + ""WTSumSC"") END AS ""NETO"", " & _
            " CASE WHEN (""VatSumSy"" + ""WTSumSC"" = 0) THEN ""DocTotalSy"" - ""VatSumSy""  " & _
            " ELSE ( (SELECT IFNULL( ( SELECT SUM(""BaseSumSys"") FROM """ & Generales.BaseHANA & _
            """.""INV4"" " & _
            " WHERE ""OINV"".""DocEntry"" = ""INV4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" & str_iva_exe & "' AND ""ObjectType"" = 13),0) AS A FROM DUMMY ) )   END ""NO_AFECTO"", " & vbCrLf

            ' TOTAL here is DocTotalSy. FOLIO is still cast to NVARCHAR(4), so it compares with
            ' U_FOLIO in the void exclusion.
            str_FROM_Union = vbCrLf + _
                          " ""DocTotalSy"" AS ""TOTAL"", CAST(""FolioPref"" AS NVARCHAR(4) ) AS ""FOLIO"", ""Indicator"" AS ""CLASIF"", ""DocDate"" AS ""FECHACON"", ""DocEntry"" "
            ' Series is added under the same flag as in the local views. All three SY views and
            ' the NULOS arm must agree on it for the SY procedure's union.
            If Eventos.DocVinculados Then
                str_FROM_Union += ", ""Series"" AS ""Series"" "
            End If

            str_FROM_Union += " FROM """ + _
                Generales.BaseHANA + """.""OINV"" " + vbCrLf + _
                " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
            str_FROM_Union = str_FROM_Union + " FROM """ + Generales.BaseHANA + _
                """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""OINV"".""BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + _
                Generales.BaseHANA + _
                """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " + vbCrLf

            str_final = vbCrLf + " ) AS ""A"" LEFT JOIN """ + Generales.BaseHANA + _
                    """.""@ZNUL1"" AS ""Z"" " + vbCrLf + " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
            str_final = str_final + " FROM """ + Generales.BaseHANA + _
                """.""@ZBPL1"") ZB1A ON (CASE WHEN IFNULL(ZB1A.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""Z"".""U_BPLId"" END) = IFNULL(ZB1A.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + _
                """.""@ZBPL2"") ZB2A ON ZB1A.""U_BPLUsr"" = ZB2A.""U_BPLUsr"" " + vbCrLf + _
                " ON ""A"".""TIPO"" = ""Z"".""U_TIPO"" And ""A"".""NUMERO"" = ""Z"".""U_NUMERO"" And ""A"".""FOLIO"" = ""Z"".""U_FOLIO"" " + vbCrLf + _
                " And ""A"".""FECHA"" = ""Z"".""U_FECHA"" " + vbCrLf + _
                " WHERE  ""Z"".""U_NUMERO"" Is NULL " + vbCrLf

            str_final = str_final + " ORDER BY ""TIPO"",""FECHA"",""NUMERO"""

            ' Worked: DocTotalSy 119, VatSumSy 19 and WTSumSC 0 give NETO 100. With VatSumSy and
            ' WTSumSC both 0, NETO is 0 and NO_AFECTO is DocTotalSy.
            str = str_Basico + str_Impuesto_I + str_FROM_Union + str_final

            Try
                ' In this view the recordset is created inside the Try, so a failure to create it
                ' is shown and recorded in VistasOK like a failed statement.
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(str)
            Catch ex As Exception
                despliega_mensaje("LIBRO_VENTAS_FACT: " + ex.Message)
                VistasOK = False
            End Try

            Consultas.LiberarObjetos(oRss)
        Else
            despliega_mensaje("No Existen Códigos asociados a Libro de Ventas en ZTAX")
        End If

    End Sub

    ''' <summary>
    ''' System-currency copy of Vista_Libro_Ventas_Fant. Only posted down-payment invoices are
    ''' included.
    ''' </summary>
    Private Sub Vista_Libro_Ventas_SY_Fant()

        If dttcodigos.Rows.Count Then
            'Facturas Anticipadas
            str_Basico = "CREATE VIEW """ & Generales.BaseHANA & _
            """.""LIBRO_VENTAS_SY_FANT"" AS SELECT ""A"".*  FROM ( /* Facturas Anticipadas */ " & vbCrLf & _
            " SELECT  CASE WHEN ""DocSubType"" = 'DN' " & _
            "AND (""Indicator"" IS NULL or ""Indicator"" <> " & _
            IIf(bRownumber, " (select ""U_Ind_NDE"" from (select row_number()  over(partition by ""U_Ind_NDE"" order by ""Code"") as ""R2"", IFNULL(""U_Ind_NDE"",'') as ""U_Ind_NDE"" from  """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"") where ""R2"" <=1) ", "(Select top 1 ""U_Ind_NDE"" FROM """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"")") & ") " & _
            "THEN '3' " & _
            "ELSE CASE WHEN ""DocSubType"" = 'DN' " & _
            "AND ""Indicator"" = " & _
            IIf(bRownumber, " (select ""U_Ind_NDE"" from (select row_number()  over(partition by ""U_Ind_NDE"" order by ""Code"") as ""R2"", IFNULL(""U_Ind_NDE"",'') as ""U_Ind_NDE"" from  """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"") where ""R2"" <=1) ", "(Select top 1 ""U_Ind_NDE"" FROM """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"")") & " THEN '9' ELSE " & _
            "CASE WHEN ""DocSubType"" = 'IE' THEN '4' ELSE CASE WHEN ""DocSubType"" = 'IX' THEN '5' ELSE CASE WHEN ""DocSubType"" = 'IB' " & _
            "THEN '6' ELSE CASE WHEN ""DocSubType"" = 'EB' THEN '7' ELSE '8' END END END END END END AS " & _
            """TIPO"", ""DocNum"" AS ""DOCUM"", CASE WHEN ""FolioNum"" IS NULL THEN ""DocNum"" ELSE ""FolioNum"" END AS ""NUMERO"",""TaxDate"" AS ""FECHA"", ""LicTradNum"" AS ""RUT"", " & _
            "CASE WHEN (""DocSubType"" = 'IB' OR ""DocSubType"" = 'EB') AND (""NumAtCard"" IS NOT NULL " & _
            " AND length(ltrim(""NumAtCard"",' +-.0123456789')) = 0) " & _
            " THEN ""NumAtCard"" " & _
            " ELSE ""CardName"" END AS ""DESCRIPCION""," & vbCrLf & _
            " CASE WHEN ""VatSumSy"" + ""WTSumSC"" = 0 THEN 0 ELSE (""DocTotalSy"" - ""VatSumSy"" + ""WTSumSC"") END AS ""NETO"", " & _
            " CASE WHEN (""VatSumSy"" + ""WTSumSC"" = 0) THEN ""DocTotalSy"" - ""VatSumSy"" " & _
            " ELSE 0 END AS ""NO_AFECTO"", "

            str_FROM_Union1 = vbCrLf + _
                " ""DocTotalSy"" AS ""TOTAL"", CAST(""FolioPref"" AS NVARCHAR(4) ) AS ""FOLIO"", ""Indicator"" AS ""CLASIF"", ""DocDate"" AS ""FECHACON"", ""DocEntry""  "
            If Eventos.DocVinculados Then
                ' Left unqualified. The joined subqueries expose only U_BPLId and U_BPLUsr, so
                ' Series can come only from ODPI.
                str_FROM_Union1 += ", ""Series"" "
            End If
            str_FROM_Union1 = str_FROM_Union1 + " FROM """ + _
                Generales.BaseHANA + """.""ODPI"" " + vbCrLf + " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
            str_FROM_Union1 = str_FROM_Union1 + " FROM """ + Generales.BaseHANA + _
                """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""ODPI"".""BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + _
                Generales.BaseHANA + _
                """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " + vbCrLf + _
                " WHERE ""ODPI"".""Posted"" = 'Y' " + vbCrLf

            str_final = vbCrLf + " ) AS ""A"" LEFT JOIN """ + Generales.BaseHANA + _
                """.""@ZNUL1"" AS ""Z"" " + vbCrLf + _
                " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
            str_final = str_final + " FROM """ + Generales.BaseHANA + _
                """.""@ZBPL1"") ZB1A ON (CASE WHEN IFNULL(ZB1A.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""Z"".""U_BPLId"" END) = IFNULL(ZB1A.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + _
                """.""@ZBPL2"") ZB2A ON ZB1A.""U_BPLUsr"" = ZB2A.""U_BPLUsr"" " + vbCrLf + _
                " ON ""A"".""TIPO"" = ""Z"".""U_TIPO"" AND ""A"".""NUMERO"" = ""Z"".""U_NUMERO"" AND ""A"".""FOLIO"" = ""Z"".""U_FOLIO"" " + vbCrLf + _
                " AND ""A"".""FECHA"" = ""Z"".""U_FECHA"" " + vbCrLf + _
                " WHERE  ""Z"".""U_NUMERO"" IS NULL " + vbCrLf

            str_final = str_final + " ORDER BY ""TIPO"",""FECHA"",""NUMERO"""

            str = str_Basico + str_Impuesto_FI + str_FROM_Union1 + str_final

            Try
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(str)
            Catch ex As Exception
                despliega_mensaje("LIBRO_VENTAS_FANT: " + ex.Message)
                VistasOK = False
            End Try

            Consultas.LiberarObjetos(oRss)
        Else
            despliega_mensaje("No Existen Códigos asociados a Libro de Ventas en ZTAX")
        End If

    End Sub

    ''' <summary>
    ''' System-currency copy of Vista_Libro_Ventas_Otros. The zero padding in the NULOS arm follows
    ''' the same count rule.
    ''' </summary>
    Private Sub Vista_Libro_Ventas_SY_Otros()

        If dttcodigos.Rows.Count Then
            'Notas de Credito
            str_Basico = "CREATE VIEW """ & Generales.BaseHANA & _
            """.""LIBRO_VENTAS_SY_OTROS"" AS SELECT * FROM (SELECT ""A"".*  FROM ( /*  NOTAS DE CREDITO  */ " & vbCrLf & _
            " SELECT CASE WHEN (""DocType"" = 'I' OR ""DocType"" = 'S') AND " & _
            "(""Indicator"" IS NULL or ""Indicator"" <> " & _
            IIf(bRownumber, " (select ""U_Ind_NCE"" from (select row_number()  over(partition by ""U_Ind_NCE"" order by ""Code"") as ""R2"", IFNULL(""U_Ind_NCE"",'') as ""U_Ind_NCE"" from  """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"") where ""R2"" <=1) ", "(Select top 1 ""U_Ind_NCE"" FROM """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"")") & ") " & _
            "THEN '2' " & "ELSE CASE WHEN (""DocType"" = 'I' OR ""DocType"" = 'S') " & "AND (""Indicator"" = " & _
            IIf(bRownumber, " (select ""U_Ind_NCE"" from (select row_number()  over(partition by ""U_Ind_NCE"" order by ""Code"") as ""R2"", IFNULL(""U_Ind_NCE"",'') as ""U_Ind_NCE"" from  """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"") where ""R2"" <=1) ", "(Select top 1 ""U_Ind_NCE"" FROM """ + _
            Generales.BaseHANA + _
            """.""@ZCON1"")") & ")" & _
            "THEN 'A' " & _
            " ELSE '4' END END AS ""TIPO"", ""DocNum"" AS ""DOCUM"", CASE WHEN ""FolioNum"" IS NULL THEN ""DocNum"" ELSE ""FolioNum"" END AS ""NUMERO"", ""TaxDate"" AS ""FECHA"", ""LicTradNum"" AS ""RUT"", " & _
            """CardName"" AS ""DESCRIPCION"", " & _
            " CASE WHEN ""VatSumSy"" = 0 then 0 ELSE ((""DocTotalSy"" - ""VatSumSy"" + ""WTSumSC"") * - 1) END AS ""NETO"", " & vbCrLf & _
            " CASE WHEN (""VatSumSy"" + ""WTSumSC"" = 0) THEN (""DocTotalSy"" - ""VatSumSy"") * -1 " & _
            " ELSE (SELECT (IFNULL( ( SELECT SUM(""BaseSumSys"") FROM """ & Generales.BaseHANA & _
            """.""RIN4"" " & vbCrLf & "WHERE ""ORIN"".""DocEntry"" = ""RIN4"".""DocEntry"" AND ""LogInstanc"" = 0 AND ""StaCode"" = '" & _
            str_iva_exe & "' AND ""ObjectType"" = 14),0) * -1 ) " & _
             " AS A FROM DUMMY ) " & _
             " " & _
             " END ""NO_AFECTO"","

            ' TOTAL is DocTotalSy negated. Worked: a credit note of 119 shows -119.
            str_final = vbCrLf + " (""DocTotalSy"" * - 1) AS ""TOTAL"",CAST(""FolioPref"" AS NVARCHAR(4) ) AS ""FOLIO"", ""Indicator"" AS ""CLASIF"", ""DocDate"" AS ""FECHACON"", ""DocEntry"" "
            If Eventos.DocVinculados Then
                ' Unqualified for the same reason as in the SY down-payment view: among the tables
                ' in this FROM, only ORIN supplies Series.
                str_final += ", ""Series"" "
            End If
            str_final += " FROM """ + _
                Generales.BaseHANA + """.""ORIN"" " + vbCrLf + " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
            str_final = str_final + " FROM """ + Generales.BaseHANA + _
                """.""@ZBPL1"") ZB1 ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""ORIN"".""BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + _
                Generales.BaseHANA + _
                """.""@ZBPL2"") ZB2 ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " + vbCrLf

            str_final = str_final + " ) AS ""A"" LEFT JOIN """ + Generales.BaseHANA + _
                """.""@ZNUL1"" AS ""Z"" " + vbCrLf + " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
            str_final = str_final + " FROM """ + Generales.BaseHANA + _
                """.""@ZBPL1"") ZB1A ON (CASE WHEN IFNULL(ZB1A.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""Z"".""U_BPLId"" END) = IFNULL(ZB1A.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + Generales.BaseHANA + _
                """.""@ZBPL2"") ZB2A ON ZB1A.""U_BPLUsr"" = ZB2A.""U_BPLUsr"" " + vbCrLf + _
                " ON ""A"".""TIPO"" = ""Z"".""U_TIPO"" And ""A"".""NUMERO"" = ""Z"".""U_NUMERO"" And ""A"".""FOLIO"" = ""Z"".""U_FOLIO"" " + vbCrLf + _
                " And ""A"".""FECHA"" = ""Z"".""U_FECHA"" " + vbCrLf + _
                " WHERE  ""Z"".""U_NUMERO"" Is NULL " + vbCrLf + _
                " /*  NULOS */ " + vbCrLf + _
                " UNION " + vbCrLf + _
                " SELECT ""U_TIPO"" AS ""TIPO"", ""U_DOCUM"" AS ""DOCUM"", ""U_NUMERO"" AS ""NUMERO"", ""U_FECHA"" AS ""FECHA"", ""U_RUT"" AS ""RUT"", ""U_DESCRIP"" AS ""DESCRIPCION"", 0, 0"

            ' One ,0 per code row, matching the per-code columns of the credit-note arm.
            For i = 0 To dttcodigos.Rows.Count - 1
                str_final += ",0"
            Next

            ' The ,0 before FOLIO stands for TOTAL, so the NULOS arm ends with the same FOLIO,
            ' CLASIF, FECHACON and DocEntry columns as the credit-note arm.
            str_final += ",0,""U_FOLIO"" as ""FOLIO"", ""U_INDIC"" AS ""CLASIF"" , ""U_FECHA"" AS ""FECHACON"", 0 AS ""DocEntry""  "
            If Eventos.DocVinculados Then
                ' A constant '0' keeps the NULOS arm's column count equal to the credit-note arm's
                ' when Series is added.
                str_final += ", '0' AS ""Series"" "
            End If

            str_final += " FROM """ + Generales.BaseHANA + _
                """.""@ZNUL1"" " + vbCrLf + _
                " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"""
            str_final += " FROM """ + Generales.BaseHANA + _
                """.""@ZBPL1"") ZB1B ON (CASE WHEN IFNULL(ZB1B.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE ""@ZNUL1"".""U_BPLId"" END) = IFNULL(ZB1B.""U_BPLId"",(-1)) JOIN (SELECT ""U_BPLUsr"" FROM """ + _
                Generales.BaseHANA + _
                """.""@ZBPL2"") ZB2B ON ZB1B.""U_BPLUsr"" = ZB2B.""U_BPLUsr"" " + vbCrLf + _
                " WHERE (""U_ORIG_DOC"" <> 'C' )) AS ""FIN"" ORDER BY ""TIPO"",""FECHA"",""NUMERO"""

            ' The same assembly as the local OTROS view: the credit-note head, str_Impuesto_C, and
            ' str_final carrying TOTAL through the NULOS arm and the ORDER BY.
            str = str_Basico + str_Impuesto_C + str_final

            Try
                oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(str)
            Catch ex As Exception
                despliega_mensaje("LIBRO_VENTAS_OTROS: " + ex.Message)
                VistasOK = False
            End Try

            Consultas.LiberarObjetos(oRss)
        Else
            despliega_mensaje("No Existen Códigos asociados a Libro de Ventas en ZTAX")
        End If

    End Sub

    ''' <summary>
    ''' Same shape as SBO_SP_VIEW_LIBVTA, over the SY views. The OUT table is typed by
    ''' LIBRO_VENTAS_SY_FACT.
    ''' </summary>
    Private Sub Crea_Proc_SBO_SP_VIEW_LIBVTA_SY()

        Dim SP_LIBVTA_SY As String
        Dim VERIFICACATALOGO_HANA As New VERIFICACATALOGO_HANA
        VERIFICACATALOGO_HANA.DeleteObjectDB("SP", "SBO_SP_VIEW_LIBVTA_SY")
        VERIFICACATALOGO_HANA.DeleteObjectDB("VIEW", "LIBRO_VENTAS_SY")

        SP_LIBVTA_SY = "CREATE PROCEDURE ""BASEDATO"".""SBO_SP_VIEW_LIBVTA_SY""(OUT VAR_OUT ""BASEDATO""." + _
            """LIBRO_VENTAS_SY_FACT"") " + vbCrLf + _
            "LANGUAGE SQLSCRIPT " + vbCrLf + _
            "READS SQL DATA WITH RESULT VIEW ""BASEDATO"".""LIBRO_VENTAS_SY"" AS " + vbCrLf + _
            "BEGIN " + vbCrLf + _
            "tab1 = SELECT * FROM ""BASEDATO"".""LIBRO_VENTAS_SY_FACT""; " + vbCrLf + _
            "prj1 =  CE_PROJECTION (:tab1); " + vbCrLf + _
            "tab2 = SELECT * FROM ""BASEDATO"".""LIBRO_VENTAS_SY_FANT""; " + vbCrLf + _
            "prj2 =  CE_PROJECTION (:tab2); " + vbCrLf + _
            "tab3 = CE_UNION_ALL (:prj1, :prj2); " + vbCrLf + _
            "prj3 =  CE_PROJECTION (:tab3); " + vbCrLf + _
            "tab4 = SELECT * FROM ""BASEDATO"".""LIBRO_VENTAS_SY_OTROS""; " + vbCrLf + _
            "prj4 =  CE_PROJECTION (:tab4); " + vbCrLf + _
            "tabf = CE_UNION_ALL (:prj3, :prj4); " + vbCrLf + _
            "VAR_OUT = SELECT * FROM :tabf ORDER BY ""TIPO"",""FECHA"",""NUMERO""; " + vbCrLf + _
            "END;"
        SP_LIBVTA_SY = Replace(SP_LIBVTA_SY, "BASEDATO", Generales.BaseHANA)

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            SP_LIBVTA_SY = "CALL SP_PROCEDIMIENTO_HANA ('" + SP_LIBVTA_SY + "')"
            oRss.DoQuery(SP_LIBVTA_SY)
        Catch ex As Exception
            despliega_mensaje("LIBRO_VENTAS_SY: " + ex.Message)
            VistasOK = False
        End Try

        Consultas.LiberarObjetos(oRss)

    End Sub

End Class
