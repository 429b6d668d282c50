Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports SAP_Libros_50

''' <summary>The legal books, from the menu to what they make of an empty company: form, DI statements, answer, PDF or file.</summary>
Public Class BookTests

    ''' <summary>
    ''' Every test in this class types its commands through this shorthand and searches the returned
    ''' text, mostly for the DI statements (lines with "DI&gt;") and the "[message]" lines that the
    ''' books produce.
    ''' </summary>
    Private Shared Function T(ParamArray lines() As String) As String
        Return BookDesk.Typed(lines)
    End Function

    ''' <summary>Checks the form's title and that it chose the branch the company lists, types the lines.</summary>
    Private Shared Function Fill(ByVal form As String, ByVal title As String, ParamArray lines() As String) As String
        ' The title is matched up to its opening quote only, so it is a prefix. "Documentos Nulos"
        ' therefore matches the form titled "Documentos Nulos de Ventas".
        Dim shown = T("show " & form)
        Assert.Contains("form " & form & " """ & title, shown)
        ' Every form filled this way must have its branch combo set to -1, and that entry must be
        ' listed as Todas.
        Assert.Contains("cmbBran [combo_box] = ""-1"" {-1=Todas}", shown)
        ' Only the output of the caller's lines is returned, so the caller's assertions never see
        ' the "show" text checked above.
        Return T(lines)
    End Function

    ''' <summary>
    ''' A space is appended to each uid so that one form's uid is not found inside a longer uid that
    ''' begins the same way.
    ''' </summary>
    Private Shared Sub NoneOpen(ParamArray forms() As String)
        Dim open = T("forms")
        ' Assert.All reports every form that is still listed, not only the first one it finds.
        Assert.All(forms, Sub(f) Assert.DoesNotContain(f & " ", open))
    End Sub

#Region "Gates"
    <Fact>
    Public Sub WithoutLicenceTheLicensedBooksAreAbsentAndRefused()
        ' These books exist only on the licensed menu. frmlibKAR is added to the first loop
        ' because it too is absent from the menu.
        Dim licensed = {"frmlibBA8", "frmlibBA4", "frmlibDIA", "frmlibMAY", "frmauxCXC", "frmauxCXR", "frmauxPXC", "frmauxPXR", "frmauxMXC"}
        For Each uid In licensed.Concat({"frmlibKAR"})
            ' With no entry on the menu, the click is refused before any of the add-on's code
            ' runs.
            Assert.Contains("[error] Menu - Not found [" & uid & "]", T("menu " & uid))
        Next
        ' The licensed menu's entries, without a licence file, meet the code's own check.
        Dim libros = Eventos.App1.Menus.Item("MySubLibros").SubMenus
        ' Each entry is added for one check and removed again straight afterwards, so the licensed
        ' menu never holds more than one test entry.
        For Each uid In licensed
            libros.Add(uid, uid, SAPbouiCOM.BoMenuType.mt_STRING, -1)
            Try
                ' Once an entry exists, the add-on's own licence check answers it instead of the
                ' menu.
                Assert.Contains("[message] Verifique su Licencia", T("menu " & uid))
            Finally
                ' The entry is removed in the Finally, so a failed assertion does not leave it
                ' behind for later tests.
                libros.RemoveEx(uid)
            End Try
        Next
        ' No book form may be left open by a refused entry.
        NoneOpen("frmlibro", "frmbalance", "frmlibmay", "frmlibCXC")
    End Sub

    <Fact>
    Public Sub BooksThatNeedTheConfigurationStopWithoutIt()
        ' Each of these entries first reads the configuration row keyed '1'. An empty company has
        ' no such row, so each entry stops with the same message.
        For Each uid In {"frmlibCOM", "frmlibF29", "frmlibVTA", "frmlibVXB", "frmlibBOL", "frmlibBXB", "frmlibHON", "frmlibH62", "frmlibcer", "frmlibcon"}
            Dim output = T("menu " & uid)
            Assert.Contains("DI> Select * from dbo.[@ZCON1] WHERE U_Clave = '1'", output)
            Assert.Contains("[message] Falta Configuración. Verifique ...", output)
        Next
        ' These are the forms the gated entries open; none of them may appear.
        NoneOpen("frmlibro", "frmlibbod", "frmlibcer", "frmlibcon")
    End Sub
#End Region

#Region "Books"
    ''' <summary>
    ''' Each case gives the book's code, its form title, a text that the DI statement must contain,
    ''' and the message it ends with. For DIA and NUL the typed January dates appear in the
    ''' statement as 2026-01-01 and 2026-01-31.
    ''' </summary>
    <Theory>
    <InlineData("COM", "Libro de Compras", "'LIBRO_COMPRAS'", "Vista (Libro_Compras) está Incompleta.")>
    <InlineData("F29", "Libro de Compras (F29)", "[@ZCLA1]", "No Existen clasificaciones ni ordenamientos")>
    <InlineData("VTA", "Libro de Ventas", "'LIBRO_VENTAS'", "Vista (LIBRO_VENTAS) está Incompleta.")>
    <InlineData("BOL", "Libro de Boletas", "'LIBRO_BOLETAS'", "Vista (LIBRO_BOLETAS) está Incompleta.")>
    <InlineData("HON", "Libro de Honorarios", "'LIBRO_HONORARIOS'", "Vista (Libro_Honorarios) está Incompleta.")>
    <InlineData("H62", "Libro de Honorarios (Res.Ex62)", "[@ZCLA1]", "No Existen clasificaciones ni ordenamientos")>
    <InlineData("DIA", "Libro Diario", "LIBRO_DIARIO ' ',' ',{d'2026-01-01'},{d'2026-01-31'}", "Nada en el rango especificado")>
    <InlineData("NUL", "Documentos Nulos de Ventas", "U_FECHA BETWEEN {d'2026-01-01'} AND {d'2026-01-31'}", "Nada en el rango especificado")>
    Public Sub ABookOfTheBookFormAsksTheCompanyForItsRange(ByVal tipo As String, ByVal title As String, ByVal statement As String, ByVal answer As String)
        ' NUL has no gate; the others open as their menu entry does past the gate.
        Assert.Contains("Falta Configuración", If(tipo = "NUL", T("menu frmlibNUL"), BookDesk.Behind("Carga_Libro", tipo)))
        Try
            ' The dates are typed day first. The statement carries them as {d'yyyy-MM-dd'}, so
            ' 31/01/2026 becomes {d'2026-01-31'}.
            Dim output = Fill("frmlibro", title, "set frmlibro txtdesde 01/01/2026", "set frmlibro txthasta 31/01/2026", "click frmlibro cmdOK")
            Assert.Contains(statement, output)
            Assert.Contains("[message] " & answer, output)
        Finally
            ' Closing in the Finally means the next case opens a fresh frmlibro.
            T("close frmlibro")
        End Try
    End Sub

    <Fact>
    Public Sub ABookWithoutItsStartDateWarnsOfTheRegionalSettings()
        ' NUL opens with no configuration gate, so the menu entry alone is enough here.
        T("menu frmlibNUL")
        Try
            ' An empty start date brings the regional-settings warning, but the assertion after it
            ' shows that the query on the void-documents table is still sent.
            Dim output = Fill("frmlibro", "Documentos Nulos", "set frmlibro txtdesde """"", "click frmlibro cmdOK")
            Assert.Contains("[message] Problemas con la configuración Regional..puede causar problemas en proceso en ejecución", output)
            Assert.Contains("from dbo.[@ZNUL1]", output)
        Finally
            T("close frmlibro")
        End Try
    End Sub

    <Theory>
    <InlineData("VXB")>
    <InlineData("BXB")>
    Public Sub ABookByWarehouseNeedsWarehousesAssignedToIt(ByVal tipo As String)
        ' Both warehouse books read only the warehouses flagged for the book. None exist in an
        ' empty company, so the book refuses, and frmlibbod must not be left open.
        Dim output = BookDesk.Behind("Carga_por_Bodega", tipo)
        Assert.Contains("DI> select * from [@ZWHS1] where U_LvBodFg = 'Y'", output)
        Assert.Contains("[message] No Hay Bodegas Asignadas a Libro, Verifique ...", output)
        NoneOpen("frmlibbod")
    End Sub

    <Theory>
    <InlineData("BA8", "Balance General (8 Col.)")>
    <InlineData("BA4", "Balance Comprobación (4 Col.)")>
    Public Sub ABalanceRunsOverTheChosenMonths(ByVal tipo As String, ByVal title As String)
        ' Behind opens the book the way its menu entry does once past the configuration gate.
        BookDesk.Behind("Carga_Balance", tipo)
        Try
            ' For year 2025, months 03 to 05 run from the first day of March to the last day of
            ' May, which gives {d'2025-03-01'} to {d'2025-05-31'} in the call below.
            Dim output = Fill("frmbalance", title, "set frmbalance txtano 2025", "select frmbalance cmbdesde 03", "select frmbalance cmbhasta 05", "click frmbalance cmdOK")
            Assert.Contains("DI> EXEC SBO_SP_BALANCE_MONEDA_LOCAL {d'2025-03-01'},{d'2025-05-31'}", output)
            Assert.Contains("[message] Nada en el rango especificado", output)
        Finally
            T("close frmbalance")
        End Try
    End Sub

    <Fact>
    Public Sub TheLedgerRunsOverTheChosenDates()
        ' This test runs under the es-CL regional setting. Regional(Nothing) in the Finally undoes
        ' it, so later tests keep the default.
        BookDesk.Regional("es-CL")
        BookDesk.Behind("Carga_Mayor", "MAY")
        Try
            ' The typed range 01/03/2026 to 31/03/2026 reaches the procedure as 2026-03-01 and
            ' 2026-03-31.
            Dim output = Fill("frmlibmay", "Libro Mayor", "set frmlibmay txtdesde 01/03/2026", "set frmlibmay txthasta 31/03/2026", "click frmlibmay cmdOK")
            Assert.Contains("DI> EXEC SBO_SP_LIBROMAYOR_LOCAL ' ',' ',{d'2026-03-01'},{d'2026-03-31'}", output)
            ' Each drop of the temporary tables is sent once, as the statement the procedure runs.
            Assert.DoesNotContain("SP_PROCEDIMIENTO_SQL 'EXEC", output)
            Assert.Contains("[message] Nada en el rango especificado", output)
        Finally
            T("close frmlibmay")
            BookDesk.Regional(Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub TheKardexNeedsDatesAndTakesTheStockOfTheDayBefore()
        BookDesk.Regional("es-CL")
        BookDesk.Behind("Carga_Kardex", "KAR")
        Try
            ' With an empty start date the Kardex refuses before sending anything. The same open
            ' form is then reused with both dates filled in.
            Assert.Contains("[message] Debe Seleccionar Fecha.", Fill("frmlibkar", "Libro Kardex (por Empresa)", "set frmlibkar txtdesde """"", "click frmlibkar cmdOK"))
            Dim output = T("set frmlibkar txtdesde 01/03/2026", "set frmlibkar txthasta 31/03/2026", "click frmlibkar cmdOK")
            ' The opening-balance row is dated on the first day, and its accounting date is the
            ' day before. In 2026 that day is 2026-02-28, because February has 28 days that year.
            Assert.Contains("{d'2026-03-01'} as FechaDoc, {d'2026-02-28'} as FechaCOnt", output)
            ' The opening stock sums only the movements accounted before the start date, so
            ' 2026-03-01 itself belongs to the period.
            Assert.Contains("from Kardex WHERE fechacont < {d'2026-03-01'}", output)
            Assert.Contains("'Saldo inicial al 2026-03-01' as Glosa", output)
            Assert.Contains("[message] Nada en el rango especificado", output)
        Finally
            T("close frmlibkar")
            BookDesk.Regional(Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub TheAnnualSummaryNeedsTaxCodesForSales()
        ' The form is closed straight away; the checks below only need the text that was already
        ' collected.
        Dim output = T("menu frmlib3323")
        T("close frmlib3323")
        Assert.Contains("from dbo.[@ZTAX1] WHERE U_Lv_fg = 'Y' AND U_F3323 <> ''", output)
        Assert.Contains("[message] No Hay Codigos Impuestos Asignados a Ventas . Verifique ...", output)
        ' The RUTs of its declaration: too short is refused like any wrong RUT.
        Assert.Equal({False, False, True}, {".", "5", "12.345.678-5"}.Select(Function(r) CBool(Eventos.OBJSCORE.Rut_Validate(r))))
    End Sub

    <Fact>
    Public Sub TheFoliatorPrintsOneNumberedPagePerFolio()
        ' The foliator opens with 1 as its first folio and with the on-screen preview ticked.
        Dim form = T("menu frmlibfol", "show frmlibfol")
        Assert.Contains("txtdesde [edit] = ""1""", form)
        Assert.Contains("chkpant [check_box] ""Vista Previa en Pantalla"" [x]", form)
        Try
            ' The preview box is checked before the runs. The output of each run is then measured
            ' as a printed PDF.
            T("check frmlibfol chkpant")
            ' Folios 5 to 7 are three pages; a range that ends before it starts still gives one.
            For Each range In {({"5", "7", "3"}), ({"9", "8", "1"})}
                ' Each run sets both ends of the range, so the values from the previous run do not
                ' carry over.
                T("set frmlibfol txtdesde " & range(0), "set frmlibfol txthasta " & range(1))
                ' The time is taken before the click, so PrintedPdf(since) can only find the PDF
                ' of this run.
                Dim since = DateTime.UtcNow
                ' The click goes straight to the client rather than through T, so that Hold runs
                ' it and waits until the report form has closed and a new PDF exists.
                BookDesk.Hold(Sub() Eventos.App1.Execute("click frmlibfol cmdOK"), Function() Not BookDesk.IsOpen("frmReport") AndAlso BookDesk.PrintedPdf(since) IsNot Nothing)
                ' Folios 5 to 7 give 7 - 5 + 1 = 3 pages. The reversed range 9 to 8 is still
                ' printed as one page.
                Assert.Equal(CInt(range(2)), BookDesk.Pages(BookDesk.PrintedPdf(since)))
            Next
            ' A print dialog titled "Print" must have been shown along the way.
            Assert.Contains(BookDesk.Shown(), Function(w) w.StartsWith("Print |"))
        Finally
            T("close frmlibfol")
        End Try
    End Sub

    <Fact>
    Public Sub CertificatesNeedTheIpcFactorsAndAWithholdingTax()
        ' The certificate looks for the IPC factors of the year before the current one. For the
        ' expected message, the test computes that year from today's date.
        Dim lastYear = (Today.Year - 1).ToString()
        BookDesk.Behind("Carga_Certificado", "CER")
        Try
            Dim output = Fill("frmlibcer", "Certificados de Honorarios", "click frmlibcer cmdOK")
            Assert.Contains("@ZIPC1", output)
            Assert.Contains("[message] No existen Factores de I.P.C. para el año " & lastYear, output)
            ' Once chkgen is ticked, a withholding tax must be chosen before the certificate can
            ' run.
            Assert.Contains("[message] Debe seleccionr impuesto de retencion ....", T("check frmlibcer chkgen", "click frmlibcer cmdOK"))
            ' btimpto opens frmtaxsel. That form is closed before any assertion, so a failed check
            ' does not leave it open.
            output = T("click frmlibcer btimpto")
            T("close frmtaxsel")
            ' Only taxes flagged with U_Lh_fg = 'Y' are offered. There are none, so the process is
            ' aborted.
            Assert.Contains("DI> SELECT * from [@ZTAX1] WHERE U_Lh_fg = 'Y'", output)
            Assert.Contains("[message] No existen impuestos con retencion..proceso abortado", output)
        Finally
            T("close frmlibcer")
        End Try
    End Sub

    <Fact>
    Public Sub TheWithholdingSummaryNeedsTheIpcFactorsOfItsYear()
        ' Here the year is typed into txtano instead of being taken from the date, and the refusal
        ' names that same year.
        BookDesk.Behind("Carga_Consolidado", "CON")
        Try
            Assert.Contains("[message] No existen Factores de I.P.C. para el año 2024", Fill("frmlibcon", "Consolidado de Retenciones", "set frmlibcon txtano 2024", "click frmlibcon cmdOK"))
        Finally
            T("close frmlibcon")
        End Try
    End Sub

    ''' <summary>
    ''' All five ledgers share frmlibCXC. Customer ledgers query history with 'C' and supplier
    ''' ledgers with 'S', while MXC reads GLANATRX_V1 for its date range.
    ''' </summary>
    <Theory>
    <InlineData("CXC", "Auxiliar Clientes por Código", "HISTORICO 'C',' ',' ',{d'2026-03-01'},{d'2026-03-31'}")>
    <InlineData("CXR", "Auxiliar Clientes por RUT", "HISTORICO 'C',' ',' ',{d'2026-03-01'},{d'2026-03-31'}")>
    <InlineData("PXC", "Auxiliar Proveedores por Código", "HISTORICO 'S',' ',' ',{d'2026-03-01'},{d'2026-03-31'}")>
    <InlineData("PXR", "Auxiliar Proveedores por RUT", "HISTORICO 'S',' ',' ',{d'2026-03-01'},{d'2026-03-31'}")>
    <InlineData("MXC", "Auxiliar Mayor por Cta.", "GLANATRX_V1 WHERE ((Refdate BETWEEN {d'2026-03-01'} and {d'2026-03-30'})")>
    Public Sub AnAuxiliaryLedgerRunsOverTheChosenDates(ByVal tipo As String, ByVal title As String, ByVal statement As String)
        BookDesk.Regional("es-CL")
        BookDesk.Behind("Carga_AuxiliarC", tipo)
        Try
            ' The dates are filled in but OK is not clicked yet, so the code ledgers can test the
            ' account check first.
            Fill("frmlibCXC", title, "set frmlibCXC txtdesde 01/03/2026", "set frmlibCXC txthasta 31/03/2026")
            ' An account not of the ledger is refused (RUT ledgers have no account field).
            If tipo = "CXC" OrElse tipo = "PXC" Then
                ' Account 1-1-01 does not belong to the chosen ledger, so OK is refused before any
                ' query runs.
                Assert.Contains("[message] Cuenta no corresponde al auxiliar seleccionado", T("set frmlibCXC txtcta 1-1-01", "click frmlibCXC cmdOK"))
                ' Setting the account back to Todas lifts the restriction, so the next OK runs the
                ' full query.
                T("set frmlibCXC txtcta Todas")
            End If
            Dim output = T("click frmlibCXC cmdOK")
            Assert.Contains(statement, output)
            Assert.Contains("[message] Nada en el rango especificado", output)
            If tipo = "CXR" Then
                ' Without history the opening balances are grouped by account too, as the detail rows are.
                Assert.Contains("GROUP BY FormatCode, CardName, OCRD.Lictradnum, AcctName", T("check frmlibCXC chkhis", "click frmlibCXC cmdOK"))
            End If
        Finally
            ' The Finally closes the form and restores the regional setting, even for a case that
            ' failed.
            T("close frmlibCXC")
            BookDesk.Regional(Nothing)
        End Try
    End Sub
#End Region

#Region "Printing and the rules the books rest on"
    ''' <summary>
    ''' Builds an in-memory table from a comma-separated list of column names. Each column takes its
    ''' type from the value in the first row, or String when there are no rows; for example,
    ''' Table("U_FacMen1") is a single String column with no rows.
    ''' </summary>
    Private Shared Function Table(ByVal columns As String, ParamArray rows()() As Object) As DataTable
        Dim dt As New DataTable
        Dim names = columns.Split(","c)
        For i = 0 To names.Length - 1
            ' A later row whose value has a different type from the first row's must be
            ' convertible to that type, or Rows.Add fails.
            dt.Columns.Add(names(i), If(rows.Length = 0, GetType(String), rows(0)(i).GetType()))
        Next
        For Each r In rows
            dt.Rows.Add(r)
        Next
        ' AcceptChanges marks the rows as Unchanged, as if they had been read from the company.
        dt.AcceptChanges()
        Return dt
    End Function

    ''' <summary>Opens a report as the books do; with no Excel folder the code saves in "C:\".</summary>
    Private Shared Function Spreadsheet(ByVal report As Report, ByVal key As String) As String
        ' The windows already shown are counted, so result only looks at windows that appear
        ' during this report.
        Dim seen = BookDesk.Shown().Length
        Dim result = Function() BookDesk.Shown().Skip(seen).FirstOrDefault(Function(w) w.Contains("Resultado de la Generación"))
        ' Setting excelflag to "Y" sends the report to a spreadsheet instead of the preview.
        report.excelflag = "Y"
        ' Hold waits until the result window has appeared and the report form has closed.
        BookDesk.Hold(AddressOf report.OpenReport, Function() result() IsNot Nothing AndAlso Not BookDesk.IsOpen("frmReport"))
        Assert.Contains("Generación Existosa de Planilla", result())
        ' The file name is taken from the square brackets of the result message; it has the shape
        ' name_KEY_digits.xls. It is joined under "C:", where the report saves when no Excel
        ' folder is set.
        Return Path.Combine("C:", Text.RegularExpressions.Regex.Match(result(), "\[(\S*_" & key & "_\d+\.xls)\]").Groups(1).Value)
    End Function

    ''' <summary>The rows of a spreadsheet's first sheet, each cell as its text.</summary>
    Private Shared Function Rows(ByVal file As String) As String()()
        ' The workbook is read with NPOI's HSSF model (.xls). The stream is held only while the
        ' sheet is copied into arrays.
        Using stream = IO.File.OpenRead(file)
            Dim sheet = New NPOI.HSSF.UserModel.HSSFWorkbook(stream).GetSheetAt(0)
            ' Rows run from 0 to LastRowNum inclusive, and rows that do not exist are skipped.
            ' LastCellNum is one past the last cell and is negative for an empty row, which
            ' Math.Max turns into zero cells. A missing cell becomes "".
            Return Enumerable.Range(0, sheet.LastRowNum + 1).Select(Function(r) sheet.GetRow(r)).Where(Function(r) r IsNot Nothing).
                Select(Function(r) Enumerable.Range(0, Math.Max(0, CInt(r.LastCellNum))).Select(Function(c) If(r.GetCell(c)?.ToString(), "").Trim()).ToArray()).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub AVoidDocumentsBookGoesToExcelWithTheCompanySettings()
        ' Only the text printed after this mark is searched, so the statements of earlier tests
        ' cannot satisfy the last check.
        Dim mark = AddOn.Current.Printed.Length
        ' Past 2000 rows the export pauses and relieves the client of its timer messages.
        Dim rows = Enumerable.Range(1, 2001).Select(Function(n) New Object() {"1", "Factura", CStr(n), "05/01/2026", "76.000.000-0", "Anulada " & n, "1234", "V", "13"}).ToArray()
        Dim report As New Report With {.ltipo = "NUL", .titulo1 = "DOCUMENTOS NULOS", .tipo_inf = "0",
            .dtt = Table("TIPO,DOCUM,NUMERO,FECHA,RUT,DESCRIPCION,FOLIO,CLASIF,ORIGEN", rows)}
        ' The file is read back as plain text with a fixed single-byte encoding. The last of the
        ' 2001 rows must be in it, which shows the export ran past the 2000-row pause.
        Dim sheet = File.ReadAllText(Spreadsheet(report, "LNUL"), Text.Encoding.GetEncoding(28591))
        Assert.Contains("Anulada 2001", sheet)
        ' The print settings come from the company through the report object.
        Assert.Contains("DI> Select * from dbo.[@ZCON1] WHERE U_Clave = '1'", AddOn.Current.Printed.Substring(mark))
    End Sub

    <Fact>
    Public Sub AVoidDocumentsBookGoesThroughItsDialogsToThePreviewAndThePrinter()
        ' Setting excelflag to "N" sends the same one-row book through the font, page setup and
        ' print dialogs to the preview.
        Dim report As New Report With {.ltipo = "NUL", .titulo1 = "DOCUMENTOS NULOS", .tipo_inf = "0", .excelflag = "N",
            .dtt = Table("TIPO,DOCUM,NUMERO,FECHA,RUT,DESCRIPCION,FOLIO,CLASIF,ORIGEN", {"1", "Factura", "10", "05/01/2026", "76.000.000-0", "Anulada", "1234", "V", "13"})}
        Dim seen = BookDesk.Shown().Length
        Dim since = DateTime.UtcNow
        ' The preview is looked for on each poll until it is found. After that the guard stops
        ' Print from being queued again.
        Dim preview As PrintPreviewDialog = Nothing
        ' The person looks at the preview, then prints it from there.
        BookDesk.Hold(AddressOf report.OpenReport,
                      Function()
                          If preview Is Nothing Then
                              preview = Application.OpenForms.OfType(Of PrintPreviewDialog)().FirstOrDefault()
                              ' BeginInvoke runs Print on the dialog's own thread, so the polling
                              ' thread never touches the dialog directly.
                              If preview IsNot Nothing Then preview.BeginInvoke(New Action(Sub() preview.Document.Print()))
                          End If
                          ' The wait ends only when a new PDF exists and the report form has
                          ' closed.
                          Return BookDesk.PrintedPdf(since) IsNot Nothing AndAlso Not BookDesk.IsOpen("frmReport")
                      End Function)
        ' The titles of the font, page setup and printer dialogs, then the untitled preview.
        Dim windows = BookDesk.Shown().Skip(seen).Select(Function(w) w.Split({" | "}, StringSplitOptions.None)(0)).ToArray()
        ' Only the part of each window record before " | " is kept, which is its title. The order
        ' shows that the font, page setup and print dialogs all come before the preview.
        Assert.Equal({"Font", "Page Setup", "Print", ""}, windows)
        Assert.True(BookDesk.Pages(BookDesk.PrintedPdf(since)) > 0)
    End Sub

    <Fact>
    Public Sub ATaxIdAuxiliaryOfAnOlderDatabaseTotalsEachAccountAndTaxId()
        Dim cols = "Lictradnum,Cardname,FormatCode,AcctName,Tipo,Doctotal,TaxDate,memo,TransId,Docnum,Folionum,DocDueDate,Dias_pago,Dias_doc,Doccur,FCTotal,Docrate"
        ' The older database schema (Version_bd "N") puts the tax ID first. The first row, of Tipo
        ' "aSaldo" with 100, stands before a 50 invoice for the same partner and account.
        Dim report As New Report With {.ltipo = "CXR", .Version_bd = "N", .titulo1 = "AUXILIAR",
            .dtt = Table(cols, {"76.000.000-0", "Cliente Uno", "1-1-01", "Clientes", "aSaldo", "100", "", "", "0", "0", "0", "", "0", "0", "", "0", "0"},
                               {"76.000.000-0", "Cliente Uno", "1-1-01", "Clientes", "Factura", "50", "2026-03-02", "Venta", "7", "8", "9", "2026-04-01", "0", "30", "CLP", "50", "1"})}
        Dim sheet = File.ReadAllText(Spreadsheet(report, "CXRAUXCOD"), Text.Encoding.GetEncoding(28591))
        ' Each of these texts must appear in the sheet: the opening balance, the partner, the
        ' total and heading labels for account and tax ID, the general total, and the invoice
        ' memo.
        Assert.All({"Saldo Inicial", "Cliente Uno", "Totales ", "Cuenta : ", "Rut : ", "General", "Venta"}, Sub(line) Assert.Contains(line, sheet))
    End Sub

    <Fact>
    Public Sub AnAccountAuxiliaryTotalsAPartnerAgainInTheNextAccount()
        Dim cols = "FormatCode,AcctName,Cardcode,Cardname,Lictradnum,Tipo,MontoDoc,Doctotal,SCTotal,FCTotal,FCTotal_ME,TaxDate,memo,TransId,Docnum,Folionum,DocDueDate,Dias_pago,Dias_doc,Doccur"
        ' Each row puts the one amount in every amount column, so any total read back equals the
        ' amounts summed for that partner.
        Dim row = Function(account As String, partner As String, amount As String) New Object() {account, "Cuenta " & account, partner, "Socio " & partner, "76.000.000-0", "Factura", amount, amount, amount, amount, amount, "2026-03-02", "Venta", "7", "8", "9", "2026-04-01", "0", "30", "CLP"}
        ' P1 ends account 1-1-01 with 100 and starts 1-1-02 with 20. P2 follows in 1-1-02 with 7.
        Dim report As New Report With {.ltipo = "CXC", .Version_bd = "Y", .titulo1 = "AUXILIAR",
            .dtt = Table(cols, row("1-1-01", "P1", "100"), row("1-1-02", "P1", "20"), row("1-1-02", "P2", "7"))}
        ' The partner that ends one account and starts the next is headed and totalled in each.
        Dim totals = Rows(Spreadsheet(report, "CXCAUXCTA")).Where(Function(r) r.Contains("Totales") AndAlso r.Contains("Código :")).Select(Function(r) r(Array.IndexOf(r, "Código :") + 1) & " " & r.Skip(Array.IndexOf(r, "Código :") + 2).First(Function(c) IsNumeric(c)))
        ' A total row is one holding both "Totales" and "Código :". The code is read from the cell
        ' after the label and the total from the first numeric cell after the code, so P1 is
        ' totalled once per account.
        Assert.Equal({"P1 100", "P1 20", "P2 7"}, totals)
    End Sub

    <Fact>
    Public Sub AMonetaryCorrectionReportShowsEachItemsCostVariation()
        ' A1 has a unit cost of 10 and a corrected cost of 0. A2 has 0 on both sides. Both items
        ' are in warehouse 01, and the cost is not split by warehouse.
        Dim report As New Report With {.ltipo = "COR", .LCostoPorBodega = "N", .titulo1 = "CORRECCION",
            .dtt = Table("U_Wh,U_ItemCode,Item_Name,U_Qty,U_UnitCost,U_Origin,U_N_Rcp_No,U_C_UntCst", {"01", "A1", "Uno", "2", "10", "C", "1", "0"}, {"01", "A2", "Dos", "3", "0", "C", "1", "0"})}
        ' A cost corrected from 10 to 0 falls by 100%; an item without cost on either side does not vary.
        Dim variation = Rows(Spreadsheet(report, "LCOR")).Where(Function(r) r.Contains("A1") Or r.Contains("A2")).Select(Function(r) CDbl(r.Last(Function(c) c <> "")))
        ' The variation of each item is read from the last non-empty cell of its row.
        Assert.Equal({-100.0, 0.0}, variation)
    End Sub

    <Fact>
    Public Sub CertificateLinesNameTheMonthAndTakeItsIpcFactor()
        Dim client = AddOn.Current
        Dim reports As New OBJSREPORTS
        ' Rescata_Mes and rescata_factor_mes are private instance methods, so they are reached
        ' through reflection on a fresh OBJSREPORTS.
        Dim [call] = Function(name As String, args() As Object) GetType(OBJSREPORTS).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(reports, args)
        ' Months 1 to 12 are named in Spanish. An out-of-range month such as 13 gives an empty
        ' string.
        Assert.Equal({"Enero", "Marzo", "Diciembre", ""}, {1, 3, 12, 13}.Select(Function(m) CStr([call]("Rescata_Mes", {m}))))
        Dim ipc = Table("U_FacAnual,U_FacMen1,U_FacMen2", {"5.5", "3.25", ""})
        ' Month 1 gives its factor, 3.25. An empty factor (month 2), a missing column (month 3)
        ' and a table with no rows all give 0.
        Assert.Equal({3.25D, 0D, 0D, 0D}, {[call]("rescata_factor_mes", {ipc, 1}), [call]("rescata_factor_mes", {ipc, 2}), [call]("rescata_factor_mes", {ipc, 3}), [call]("rescata_factor_mes", {Table("U_FacMen1"), 1})}.Select(Function(v) CDec(v)))
    End Sub

    <Fact>
    Public Sub LedgerPaymentsAreNettedByTheirReconciliation()
        Dim cols = "IntrnMatch,Mthdate,Doctotal,Debit,Credit,Account,Taxdate,TransID"
        ' The larger side holds the debits. Each match number 1 to 3 pairs one of its rows with a
        ' credit, while match 0 is an unmatched debit of 70.
        Dim mayor = Table(cols, {0, "", 70, 70, 0, "A", "2026-01-09", 9}, {1, "D1", 100, 100, 0, "A", "2026-01-01", 1}, {2, "D2", 30, 30, 0, "A", "2026-01-02", 2}, {3, "D3", 80, 80, 0, "A", "2026-01-03", 3})
        ' The smaller side holds the credits as negative totals. Match 4, in account B, has no
        ' debit.
        Dim menor = Table(cols, {1, "D1", -40, 0, 40, "A", "2026-01-04", 4}, {2, "D2", -50, 0, 50, "A", "2026-01-05", 5}, {3, "D3", -80, 0, 80, "A", "2026-01-06", 6}, {4, "D4", -10, 0, 10, "B", "2026-01-07", 7})
        ' Clone gives the third argument as an empty table with the debits' columns.
        Dim result = CType(BookDesk.Routine("AnalizaPagosG", mayor, menor, mayor.Clone()), DataTable)
        ' 100 - 40 stays as a debit of 60, 30 - 50 as a credit of 20, 80 - 80 goes, unmatched rows pass.
        Assert.Equal({"A 1 60 60 0", "A 2 -20 0 20", "A 0 70 70 0", "B 4 -10 0 10"},
                     result.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r("Account"), r("IntrnMatch"), r("Doctotal"), r("Debit"), r("Credit"))))
    End Sub
#End Region

End Class
