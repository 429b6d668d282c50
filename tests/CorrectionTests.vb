Imports System.IO
Imports SAP_Libros_50

''' <summary>
''' The "Proceso L.I.B." and "Proceso Corrección Monetaria" menus, typed as a person does against an
''' empty company: each job's form, the statements it sends, its messages and its log file.
''' </summary>
Public Class CorrectionTests

    ''' <summary>
    ''' The previous year as text. Most jobs below are expected to default to it, so their
    ''' statements and logs are matched against this value. The test at 69 instead expects the
    ''' current year.
    ''' </summary>
    Private Shared ReadOnly Ano As String = CStr(Today.Year - 1)
    ' Day and month alike, so the date reads the same in any culture.
    Private Shared ReadOnly Fecha As String = "12/12/" & Ano

    ''' <summary>
    ''' Each argument is typed as one line, in order. The result is everything the add-on printed
    ''' for all of those lines, and the tests search it with Assert.Contains. The bare empty strings
    ''' are typed as empty lines after a click.
    ''' </summary>
    Private Shared Function Run(ParamArray lines() As String) As String
        Return AddOn.Current.Type(lines)
    End Function

    ''' <summary>Opens a job's form from its menu; the form chooses the first branch the company lists.</summary>
    Private Shared Function Open(ByVal form As String) As String
        ' Only types "menu <form>". Opening and then running are joined by the callers so that
        ' their assertions see the whole session.
        Return Run("menu " & form)
    End Function

    ''' <summary>The text of the newest log "name*.txt" written since the job started.</summary>
    Private Shared Function Log(ByVal name As String, ByVal since As DateTime) As String
        ' Looks for log files in the directory DirectoryInfo gives for "C:". Files written from
        ' one second before since still count, so a log stamped just before the test's own clock
        ' reading isn't missed. Among them the latest write wins, so logs left by earlier runs are
        ' ignored.
        Dim f = New DirectoryInfo("C:").GetFiles(name & "*.txt").Where(Function(x) x.LastWriteTime >= since.AddSeconds(-1)).OrderBy(Function(x) x.LastWriteTime).LastOrDefault()
        ' Fails with the log's name before reading, rather than with a null reference on f.
        Assert.True(f IsNot Nothing, "no log " & name)
        ' Read as UTF-8 so that accented text such as "Año" in the assertions matches.
        Return File.ReadAllText(f.FullName, Text.Encoding.UTF8)
    End Function

    <Fact>
    Public Sub CargaLibroLoadsEachModuleAndWritesItsLog()
        ' Taken before the form opens, so the log the job writes is newer than this mark.
        Dim since = DateTime.Now
        ' Without any module unticked, the run loads the ticked modules; the GL one is expected
        ' below with year Ano.
        Dim output = Open("frmlibCLB") & Run("click frmlibCLB cmdOK", "", "", "")
        Assert.Contains("DI> EXEC SP_PROCEDIMIENTO_SQL 'CREATE View dbo.Comprobantes_BALANCE", output)
        ' With an empty company there are no account balances in range. The log at 41 records the
        ' same absence.
        Assert.Contains("[message] Nada en Rango para Saldos Contables", output)
        Assert.Contains("U_PkgID = 'GL' and U_ano = " & Ano, output)
        Assert.Contains("[form] closed frmlibCLB", output)
        Dim text = Log("Bit_LIB_", since)
        Assert.Contains("Año de Proceso : " & Ano, text)
        Assert.Contains("No Existen Saldos Contables cargados para el año, FALTA Cargar Saldos Contables.", text)
        ' With no module ticked nothing is loaded: the form stays open and no end is announced.
        Dim none = Open("frmlibCLB") & Run("check frmlibCLB chkgl", "check frmlibCLB chkapar", "check frmlibCLB chkim", "click frmlibCLB cmdOK", "")
        ' With every module box unticked, the job warns instead of loading anything.
        Assert.Contains("[message] Debe Seleccionar al menos un módulo", none)
        Assert.DoesNotContain("Finalizado", none)
        Assert.DoesNotContain("[form] closed frmlibCLB", none)
        ' The form stayed open in this case, so it is closed here.
        Run("close frmlibCLB")
    End Sub

    <Fact>
    Public Sub MantencionLibroLooksUpTheAccountInTheBook()
        ' The account code is first resolved in OACT by FormatCode, then sought in the book for
        ' year Ano and package GL. Nothing exists in an empty company, so the message at 55
        ' follows.
        Dim output = Open("frmlibmnt") & Run("set frmlibmnt txtcta 1101", "set frmlibmnt txtdes Caja", "click frmlibmnt cmdver", "")
        Assert.Contains("DI> Select AcctName FROM OACT WHERE FormatCode = '1101'", output)
        Assert.Contains("U_Ano = " & Ano & " AND U_Cuenta = '1101' AND U_PkgId = 'GL'", output)
        Assert.Contains("[message] Cuenta no Existe en libro Inventario y Balance", output)
        Run("close frmlibmnt")
    End Sub

    <Fact>
    Public Sub InformeLibroReadsTheBookOfTheYear()
        ' The report reads the book table [@ZLIB1] and, finding nothing, shows the empty-range
        ' message.
        Dim output = Open("frmlibPRT") & Run("click frmlibPRT cmdOK", "")
        Assert.Contains("select Z.* from [@ZLIB1] Z", output)
        Assert.Contains("[message] Nada en el rango especificado", output)
        Run("close frmlibPRT")
    End Sub

    <Fact>
    Public Sub FactoresAreLookedUpByYearCurrencyAndSituationThenSaved()
        ' This form takes the current year, not Ano. The right-click runs the count query at 71.
        ' With the table empty, the context menus listed by "menus" must not offer EliminaLine.
        Dim output = Run("menu frmfacmnt", "set frmfacmnt txtmoneda USD", "select frmfacmnt cmbsituac 2", "rightclick frmfacmnt txtfactor", "menus")
        Assert.Contains("WHERE U_ano = " & Today.Year & " AND U_moneda = 'USD' AND U_situac = '2'", output)
        Assert.Contains("DI> SELECT COUNT(*) as Contador FROM [@ZFAC1] WHERE U_moneda = 'USD' and U_ano = " & Today.Year & " and U_situac = 2", output)
        Assert.DoesNotContain("EliminaLine", output)
        output = Run("set frmfacmnt txtfactor 1.25", "click frmfacmnt cmdOK")
        ' The row Code joins year, currency and situation: for 2025, USD and 2 it is "2025USD2".
        ' Here the year is Today.Year.
        Assert.Contains("INSERT INTO [@ZFAC1](Code,Name,U_ano,U_moneda,U_situac,U_factor) VALUES ( ''" & Today.Year & "USD2''", output)
        Assert.Contains("[status Success] (1) Registro(s) Insertado(s)", output)
        Run("close frmfacmnt")
    End Sub

    <Fact>
    Public Sub CargaSaldosWantsADateThenRebuildsTheYear()
        ' "show" prints the form's items. Clicking OK before a date is set yields the date message
        ' at 85.
        Dim output = Open("frmcarpro") & Run("show frmcarpro", "click frmcarpro cmdOK", "")
        ' The branch combo holds what the company lists: "-1 Todas" from OADM's one row.
        Assert.Contains("FROM OADM UNION ALL SELECT OBPL.BPLId, OBPL.BPLName AS NOMBRE FROM OBPL", output)
        ' The branch combo defaults to -1 and holds only "Todas", since OBPL contributes no rows.
        Assert.Contains("cmbran [combo_box] = ""-1"" {-1=Todas}", output)
        Assert.Contains("[message] Debe Seleccionar Fecha.", output)
        Dim since = DateTime.Now
        ' With a date in Ano and truncation ticked, the year is deleted from ZCIN1 and then
        ' reloaded (88, 89). Purchases of the year are read except origin P, and the form closes.
        output = Run("set frmcarpro txtdesde " & Fecha, "check frmcarpro chktruncar", "1", "click frmcarpro cmdOK", "")
        Assert.Contains("DI> EXEC SBO_SP_DELETE_ZCIN1 " & Ano, output)
        Assert.Contains("DI> EXEC SBO_SP_CARGA_SDO_ZCIN1 'N', '" & Ano & "','12'", output)
        Assert.Contains("WHERE (U_Year = " & Ano & " ) AND (U_Origin <> 'P')", output)
        Assert.Contains("[form] closed frmcarpro", output)
        ' The log name begins "Bit_cp", and the run ends with this line.
        Assert.Contains("Fin del Proceso de Carga Compras.", Log("Bit_cp", since))
    End Sub

    <Fact>
    Public Sub ValidacionesNeedAYearOfLoadedBalances()
        ' The year combo is filled from distinct years in [@ZCIN1]. An empty table leaves it with
        ' no items and an empty value.
        Dim output = Run("menu frmchkprev", "show frmchkprev")
        Assert.Contains("select isnull(u_year,'') u_year from dbo.[@ZCIN1]", output)
        Assert.Contains("cbxano [combo_box] = """" {}", output)
        Dim since = DateTime.Now
        ' Accepting with the empty year makes the Integer conversion fail. The error text is shown
        ' and BitacoraCM.txt is rewritten, as 103 checks.
        output = Run("click frmchkprev cmdAceptar", "")
        Assert.Contains("Descripcion del Error:Conversion from string """" to type 'Integer'", output)
        ' Path.Combine("C:", "BitacoraCM.txt") gives "C:BitacoraCM.txt", the same directory the
        ' Log helper searches.
        Assert.True(File.GetLastWriteTime(Path.Combine("C:", "BitacoraCM.txt")) >= since.AddSeconds(-1))
        Run("click frmchkprev cmdCanc")
    End Sub

    <Fact>
    Public Sub ExtendedAccountChecksRunOnSqlServer()
        ' The shared level array is replaced for this test and restored in Finally, so other tests
        ' see the array they expect.
        Dim saved = Eventos.arr_cuenta_ampliada
        Eventos.arr_cuenta_ampliada = New Integer() {1, 2, 3}
        Try
            ' Only text printed after this length is parsed at 118, so earlier output can't shift
            ' the statement indexes.
            Dim mark = AddOn.Current.Printed.Length
            For nivel = 1 To 3
                ' Each of the three levels returns an empty table against an empty company.
                Assert.Equal(0, CType(Eventos.OBJSCORE.GetNivelGrupos_ampliada(2025, nivel), Data.DataTable).Rows.Count)
            Next
            ' The reset returns 1 here. It is the statement checked at 122: it blanks the three
            ' stock accounts for the year.
            Assert.Equal(1, Eventos.OBJSCORE.Resetea_cuentas_ampliada_zcin1(2025))
            Eventos.OBJSCORE.Actualiza_cuenta_ampliada(2025)
            ' sql(0) to sql(2) are the level selects in the order 1, 2, 3, and sql(3) is the
            ' reset.
            Dim sql = AddOn.Statements(AddOn.Current.Printed.Substring(mark))
            Assert.StartsWith("SELECT c.ItmsGrpCod FROM [@ZCIN1] A", sql(0))
            Assert.StartsWith("SELECT c.U_ItemCode AS ItemCode FROM [@ZCIN1] c", sql(1))
            Assert.StartsWith("SELECT OG.WhsCode FROM [@ZCIN1] c", sql(2))
            Assert.Equal("EXEC SP_PROCEDIMIENTO_SQL 'UPDATE [@ZCIN1] SET U_StockAct = '''', U_StockRvAct = '''', U_StkRvOfAct = '''' WHERE U_Year = 2025'", sql(3))
            ' Group and item levels fill the three accounts each; the warehouse level has no update.
            Assert.Equal(6, sql.Skip(4).Count(Function(s) s.StartsWith("EXEC SP_PROCEDIMIENTO_SQL ' UPDATE ")))
            ' 3 selects + 1 reset + 6 updates = 10, so nothing else was printed.
            Assert.Equal(10, sql.Count)
        Finally
            ' Runs even when an assertion fails, so the shared array never leaks into other tests.
            Eventos.arr_cuenta_ampliada = saved
        End Try
    End Sub

    <Fact>
    Public Sub CorreccionMateriasPrimasStopsWithoutFactors()
        Dim since = DateTime.Now
        Dim output = Open("frmcormp") & Run("set frmcormp txtano " & Ano, "click frmcormp cmdOK", "")
        Assert.Contains("FROM [@ZFAC1] WHERE U_moneda = 'CLP' and U_ano = " & Ano & " and U_situac = 3", output)
        Assert.DoesNotContain("[U_UnitCost]", output)
        Assert.Contains("[form] closed frmcormp", output)
        Dim text = Log("Bit_mp", since)
        Assert.Contains("**Factores no ingresados** Año : " & Ano, text)
        Assert.Contains("Error en factores, proceso será abortado.", text)
    End Sub

    <Fact>
    Public Sub CorreccionProductosTerminadosLogsAnEmptyStock()
        Dim since = DateTime.Now
        Dim output = Open("frmcorpt") & Run("set frmcorpt txtano " & Ano, "click frmcorpt cmdOK", "")
        Assert.Contains("FROM SaldosXBodega a INNER JOIN SaldosXCompañia b", output)
        Assert.Contains("[form] closed frmcorpt", output)
        Assert.Contains("Creando Tabla análisis Recursiva", Log("Bit_pt", since))
    End Sub

    <Fact>
    Public Sub MantencionCorreccionTotalsTheCostsAndRefusesAnUnknownItem()
        Dim output = Run("menu frmmntcor", "set frmmntcor txtitem A001", "set frmmntcor txtsdounid 10", "set frmmntcor txtcstouni 100", "set frmmntcor txtcstunco 110", "show frmmntcor")
        Assert.Contains("DI> select * from OITM where ItemCode = 'A001'", output)
        Assert.Contains("txttotcsto [edit] = ""1000""", output)
        Assert.Contains("txttotcstc [edit] = ""1100""", output)
        Assert.Contains("txtdisctb [edit] = ""100""", output)
        output = Run("click frmmntcor cmdOK", "")
        Assert.Contains("[message] Item no existe en Base de Datos", output)
        Assert.DoesNotContain("[@ZCIN1]", output)
        Run("click frmmntcor 2")
    End Sub

    <Fact>
    Public Sub InformeFactoresReadsTheYearFactors()
        Dim output = Run("menu frmlstfac", "click frmlstfac cmdOK", "")
        Assert.Contains("DI> SELECT * FROM [@ZFAC1] WHERE U_ano = " & Ano, output)
        Assert.Contains("[message] No existen Factores de I.P.C. para el año " & Ano, output)
        Run("close frmlstfac")
    End Sub

    <Fact>
    Public Sub InformeCorreccionRefusesAWrongYear()
        Dim output = Open("frmlstcor") & Run("set frmlstcor txtano abc", "click frmlstcor cmdOK", "", "")
        Assert.Contains("[message] Error en Año ingresado, favor reingresar.", output)
        output = Open("frmlstcor") & Run("click frmlstcor cmdOK", "", "")
        Assert.Contains("WHERE a.U_Year = " & Ano & " AND a.U_Origin <> 'L'", output)
        Assert.Contains("[message] Nada en el rango especificado", output)
        Assert.Contains("[form] closed frmlstcor", output)
    End Sub

    <Fact>
    Public Sub InformeComprasReadsThePurchasedItemsOfTheYear()
        Dim output = Run("menu frmlstcom", "click frmlstcom cmdOK", "")
        Assert.Contains("WHERE a.U_Year = " & Ano & " AND a.U_Origin <> 'L'", output)
        Assert.Contains("[message] Nada en el rango especificado", output)
        Run("close frmlstcom")
    End Sub

    <Fact>
    Public Sub InformeProductosTerminadosReadsTheYearOrders()
        Dim output = Open("frmlstord") & Run("click frmlstord cmdOK", "", "")
        Assert.Contains("DI> select top 100 PERCENT a.*, b.U_Origin as Origen", output)
        Assert.Contains("[message] Nada en el rango especificado", output)
        Assert.Contains("[form] closed frmlstord", output)
    End Sub

    <Fact>
    Public Sub InformePorCuentaReadsTheCorrectionAccounts()
        Dim output = Open("frmcorcta") & Run("click frmcorcta cmdOK", "", "")
        Assert.Contains("OITB.StokRvlAct AS tb_stk_rval", output)
        Assert.Contains("[message] Nada en el rango especificado", output)
        Assert.Contains("[form] closed frmcorcta", output)
    End Sub

    <Fact>
    Public Sub ResumenContabilizacionReadsTheAccountsOfTheYear()
        Dim output = Open("frmlstcbe") & Run("set frmlstcbe txtdesde " & Fecha, "click frmlstcbe cmdOK", "", "")
        Assert.Contains("OWHS.StokRvlAct AS ow_stk_rval", output)
        Assert.Contains("[message] Nada en el rango especificado", output)
        Assert.Contains("[form] closed frmlstcbe", output)
    End Sub

    <Fact>
    Public Sub ContabilizacionChecksTheDateThenPostsWhatTheYearHolds()
        Dim output = Open("frmactcor") & Run("set frmactcor txtdesde 12/12/" & (Today.Year + 1), "click frmactcor cmdOK", "", "")
        Assert.Contains("[message] Fecha de proceso NO debe ser mayor a la fecha actual", output)
        Dim since = DateTime.Now
        output = Open("frmactcor") & Run("set frmactcor txtdesde " & Fecha, "click frmactcor cmdOK", "", "")
        Assert.Contains("AND (OITM.frozenFor = 'N') AND ([@ZCIN1].U_UnitCost <> ROUND([@ZCIN1].U_C_UntCst,2))", output)
        Assert.DoesNotContain("MaterialRevaluation", output)
        Assert.Contains("comprobantes contabilizados : 0", Log("Bit_ac", since))
        since = DateTime.Now
        output = Open("frmactcor") & Run("set frmactcor txtdesde " & Fecha, "select frmactcor cmbTipo VCH", "click frmactcor cmdOK", "", "")
        Assert.Contains("[message] Nada en el rango especificado", output)
        Assert.Contains("Tipo Contabilización : Solo Comprobante Contable (IFRS)", Log("Bit_ac", since))
    End Sub

    ''' <summary>A factor for each situation, and what the correction looks up and writes, as OBJSCORE takes them.</summary>
    Public Class Factores
        ''' <summary>
        ''' Each situation passed to Getfactores, in call order. The test compares this list with
        ''' the situations the correction asked for.
        ''' </summary>
        Public ReadOnly Situaciones As New List(Of Integer)
        ''' <summary>
        ''' One entry per write: item, unit cost, total, difference and type.
        ''' </summary>
        Public ReadOnly Escritos As New List(Of Object())
        ''' <summary>
        ''' Stands in for the factor lookup. Situation 1 gives 1.1, 2 gives 1.05 and 3 gives 1.02.
        ''' ano, moneda and sep are ignored, and a situation outside 1 to 3 throws
        ''' IndexOutOfRangeException.
        ''' </summary>
        Public Function Getfactores(ByVal ano As Integer, ByVal moneda As String, ByVal situac As Integer, ByVal sep As String) As Data.DataTable
            Situaciones.Add(situac)
            Dim dt As New Data.DataTable
            dt.Columns.Add("U_factor", GetType(Double))
            dt.Rows.Add({1.1, 1.05, 1.02}(situac - 1))
            Return dt
        End Function
        ''' <summary>
        ''' Records the values the correction computed and reports one row written.
        ''' </summary>
        Public Function UpdateZCIN1_MP(ByVal ano, ByVal tmov, ByVal item, ByVal bodega, ByVal costo, ByVal total, ByVal diferencia, ByVal tipo) As Integer
            Escritos.Add({item, costo, total, diferencia, tipo})
            Return 1
        End Function
    End Class

    <Fact>
    Public Sub CostCorrectionTakesTheFactorOfThePurchaseDate()
        ' Columns are named as the correction reads them. Dates and costs are typed, so the code's
        ' conversions work on real Date and Decimal values.
        Dim zcin1 As New Data.DataTable
        For Each c In {"U_ItemCode", "U_N_Currcy", "U_N_Situac", "U_Wh"}
            zcin1.Columns.Add(c, GetType(String))
        Next
        zcin1.Columns.Add("U_N_date", GetType(Date))
        For Each c In {"U_UnitCost", "U_Qty", "U_C_UntCst", "U_N_UniCst"}
            zcin1.Columns.Add(c, GetType(Decimal))
        Next
        ' A balance of the year before, a purchase of the first semester and one of the second.
        zcin1.Rows.Add("MP1", "CLP", "1", "01", #12/15/2024#, 100D, 10D, 110D, 90D)
        zcin1.Rows.Add("MP2", "CLP", "2", "01", #3/10/2025#, 100D, 10D, 110D, 90D)
        zcin1.Rows.Add("MP3", "CLP", "3", "01", #9/10/2025#, 100D, 10D, 110D, 90D)
        Dim core As New Factores
        Dim addon As New Eventos
        ' Each of the three rows is corrected as a national raw material. The cut date is
        ' 6/30/2025 and the year before ends on 12/31/2024.
        For i = 0 To 2
            addon.Corrige_MP_Nacionales(zcin1, i, #6/30/2025#, #12/31/2024#, "N", 0, 2025, core)
        Next
        ' Row 1 (MP2, dated March) is corrected again, this time as a finished good of origin P.
        addon.Corrige_Productos_Terminados(zcin1, 1, #6/30/2025#, #12/31/2024#, "P", core, 2025)
        ' The situation of a row dated up to June 30 picks its factor; finished goods take January's (1).
        Assert.Equal({1, 2, 1}, core.Situaciones)
        ' Balance of the year before: book unit cost by its factor; corrected total; difference.
        Assert.Equal(110.0, CDbl(core.Escritos(0)(1)), 6)
        ' Total = 110 × 10 = 1100. Difference = 1100 − 100 × 10 = 100.
        Assert.Equal({1100D, 100D}, {CDec(core.Escritos(0)(2)), CDec(core.Escritos(0)(3))})
        ' First semester purchase: purchase cost by its factor; second semester: purchase cost as is.
        Assert.Equal(94.5, CDbl(core.Escritos(1)(1)), 6)
        ' MP2 above is 90 × 1.05 = 94.5. MP3, dated September, keeps its purchase cost of 90 with
        ' no factor lookup, which is why only three situations were recorded.
        Assert.Equal(90.0, CDbl(core.Escritos(2)(1)))
        ' The finished good takes situation 1's factor: book cost 100 × 1.1 = 110.
        Assert.Equal(110D, CDec(core.Escritos(3)(1)))
        ' A finished good of the second semester looks up no factor and keeps its cost.
        addon.Corrige_Productos_Terminados(zcin1, 2, #6/30/2025#, #12/31/2024#, "P", core, 2025)
        ' Row 2 is dated after the cut, so it keeps book cost 100 and adds no situation to the
        ' list.
        Assert.Equal(100D, CDec(core.Escritos(4)(1)))
        ' All five writes carry type "C".
        Assert.All(core.Escritos, Sub(v) Assert.Equal("C", v(4)))
    End Sub

End Class
