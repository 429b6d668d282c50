' Writes a semicolon-separated purchase ledger text file for form 3327 from a purchases DataTable:
' one line per document, plus extra lines for additional tax columns. The function finds the
' output folder in the OADP table and creates the file through Scripting.FileSystemObject. It
' writes a fixed header, then walks each row of dttCompras and derives exempt, net, VAT and
' other-tax amounts. VAT and other taxes move into non-recoverable columns when the row's dias
' value exceeds 90. The other-tax lines come from a table that OBJSCORE returns for the currency
' mode in sTipoMoneda. On success the file path goes into sMsgCompras and True is returned;
' failures show a status-bar message and return False.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Globalization.CultureInfo
Imports UtilExcelReport
Imports UtilTextFileReport
Partial Public Class Eventos


#Region "FORM 3327"
    ''' <summary>
    ''' Builds the file and returns True once every row is written. It returns False when the file
    ''' cannot be created, when the attachment folder does not exist, or when anything in the loop
    ''' throws. dttCompras must hold the columns dias, CodSII, numero, DOCUM, Docum, rut,
    ''' descripcion, fecha, no_afecto and neto, plus a column named by CodIva once trimmed. Its
    ''' numeric tax columns are scanned by position from index 8. CodIvaExe is only passed on to the
    ''' other-tax lookup, and strtipo, strrut, strtipod, strhasta, strfolio, strname and strrutr are
    ''' not read here. nombre is the file name appended to the folder path.
    ''' </summary>
    Private Function CrearArchivoCompras3327(ByVal CodIvaExe As String, ByVal CodIva As String, ByVal strtipo As String, ByVal strrut As String, _
                                       ByVal strtipod As String, ByVal strhasta As String, ByVal strfolio As String, ByVal strname As String, ByVal strrutr As String, ByVal dttCompras As DataTable, ByVal nombre As String) As Boolean

        ' Each row's first field names a tax column of dttCompras. Rows with nonzero amounts in
        ' those columns produce extra lines after a document's main line.
        Dim dttOtrosImpuestos As DataTable
        ' Writer opened by CreateTextFile. It stays Nothing if creation fails, which is why both
        ' Catch blocks test it before closing.
        Dim oFile As Scripting.TextStream
        Dim fso As New Scripting.FileSystemObject
        Dim oRs As DataTable
        Dim rutafile As String
        ' Index of the current dttCompras row, shared by the main line and the extra-line loops of
        ' the same document.
        Dim cont As Integer = 0
        Dim max As Integer
        Dim linea_archivo As String = ""
        Dim col1 As String = ""
        Dim TipoDoc As String = ""
        Dim nFolio As String = ""
        Dim rutcontra As String = ""
        ' VAT rate for CodIva, written as the fourth field of every line. Being a Double joined
        ' with &, it is formatted with the current culture's decimal separator.
        Dim TasaIva As Double
        Dim razoncontra, col4, nFecha, col33 As String
        ' NoAfecto is the exempt amount, Neto the taxable net after removing it, and MontoOtros
        ' the recoverable VAT amount taken from the CodIva column.
        Dim NoAfecto, Neto, MontoOtros As Double
        Dim CodOtros As String
        Dim MontoOtrosSinCredito, TasaOtros As Double
        Dim oTasaOtros, TasaOtros2 As String
        ' Amount of the other tax found on the row, split into with-credit and without-credit
        ' parts. On any line only one of the two is nonzero.
        Dim MontoOtros2, MontoOtros2SinCredito As Double
        Dim col17, col18, col19, col20, col21, col22, col23 As Double
        Dim col24, col34, col26 As String
        Dim MontoTotal As Double
        Dim rutaxml As String
        ' A is the column index left by the tax-column scan. It is read again after the main line
        ' to decide whether extra lines are written.
        Dim Dias, A As Integer
        Dim mTasa As Double
        Dim oTasa, OtrosImpuestosConCredito As String

        ' The rate is fetched once, since CodIva does not change within a run; every row reuses
        ' it.
        TasaIva = OBJSCORE.GetTasa(CodIva)

        ' Resets every working value so the first row starts from known defaults. The same resets
        ' are repeated before each line is built.
        razoncontra = "" : col4 = "" : nFecha = "" : col33 = "" : NoAfecto = 0 : Neto = 0 : MontoOtros = 0 : CodOtros = "" : MontoOtrosSinCredito = 0 : TasaOtros = 0
        oTasaOtros = "" : TasaOtros2 = "" : MontoOtros2 = 0 : MontoOtros2SinCredito = 0
        col17 = 0 : col18 = 0 : col19 = 0 : col20 = 0 : col21 = 0 : col22 = 0 : col23 = 0 : col24 = "" : col34 = "" : col26 = "" : MontoTotal = 0
        rutaxml = "" : Dias = 0 : A = 0 : mTasa = 0 : oTasa = "" : OtrosImpuestosConCredito = ""

        Try
            ' The first OADP row supplies AttachPath, the attachment folder. The file goes there
            ' under the name in nombre, or under C:\ when the table is empty.
            oRs = OBJSCORE.GetUnaTabla("OADP", "")
            If oRs.Rows.Count <> 0 Then
                ' The path is joined by plain concatenation, so AttachPath must already end with a
                ' separator. A folder value without a trailing backslash would produce a file name
                ' glued to the folder name.
                rutafile = oRs.Rows(0).Item("AttachPath").ToString & nombre.ToString : rutaxml = oRs.Rows(0).Item("AttachPath").ToString
            Else
                rutafile = "C:\" & nombre.ToString() : rutaxml = "C:\"
            End If

            Try
                ' Only the folder is checked, not the full file path. CreateTextFile with True
                ' overwrites an existing file of the same name.
                If fso.FolderExists(rutaxml) Then
                    oFile = fso.CreateTextFile(rutafile, True)
                Else
                    App.MessageBox("Libro de compras: La ruta especificada en parametrizaciones generales/Via acceso/Carpeta de anexo, no es valida.")
                    ' Exit Function leaves the Boolean result at its default, so the caller sees
                    ' False after the message box, and no file has been opened.
                    Exit Function
                End If
            Catch ex As Exception
                If oFile IsNot Nothing Then oFile.Close()
                App.StatusBar.SetText("Error al Crear el archivo Proceso Abortado...", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                Return False
            End Try
            ' sTipoMoneda chooses between the two other-tax lookups, "1" or "2". Any other value
            ' leaves dttOtrosImpuestos unassigned, so the first read of its Rows throws when there
            ' is at least one purchase row. The outer handler then reports the error and returns
            ' False.
            If sTipoMoneda = "1" Then
                dttOtrosImpuestos = OBJSCORE.ExisteOtrosImpuestos3327(dttCompras, CodIva, CodIvaExe)
            ElseIf sTipoMoneda = "2" Then
                dttOtrosImpuestos = OBJSCORE.ExisteOtrosImpuestos3327_SY(dttCompras, CodIva, CodIvaExe)
            End If
            ' Lets the UI process pending messages before the status bar text is set, so the start
            ' message shows while the loop runs.
            Application.DoEvents()
            App.StatusBar.SetText("Inicio generacion formulario 3327.......", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            Dim myLine As String = ""
            ' The header fixes 29 columns. Every data line must append exactly 29 fields in this
            ' order: TipoDoc, nFolio, rutcontra, TasaIva, razoncontra, col4, nFecha, col33,
            ' NoAfecto, Neto, MontoOtros, CodOtros, MontoOtrosSinCredito, TasaOtros, oTasaOtros,
            ' TasaOtros2, MontoOtros2, MontoOtros2SinCredito, col17 through col24, col34, col26,
            ' MontoTotal.
            linea_archivo = "Tipo Doc;Folio;Rut Contraparte;Tasa Impuesto;Razón Social Contraparte;Tipo Impuesto[1=IVA:2=LEY 18211];Fecha Emisión;Anulado[A];Monto Exento;Monto Neto;Monto IVA (Recuperable);Cod IVA no Rec;Monto IVA no Rec;IVA Uso Común;Cod Otro Imp (Con Crédito);Tasa Otro Imp (Con Crédito);Monto Otro Imp (Con Crédito);Monto Otro Imp Sin Crédito;Monto Activo Fijo;Monto IVA Activo Fijo;IVA No Retenido;Tabacos - Puros;Tabacos - Cigarrillos;Tabacos - Elaborados;Impuesto a Vehiculos Automóviles;Codigo sucursal SII;Numero Interno;Emisor/Receptor;Monto Total"
            oFile.WriteLine(linea_archivo)

            ' With an empty dttCompras, max is -1 and the loop never runs, so the file holds only
            ' the header line.
            max = dttCompras.Rows.Count - 1

            For cont = 0 To max

                ' Per-row reset is needed because several fields are set only under conditions.
                ' col33 is set only for types 60 and 61, and CodOtros and MontoOtrosSinCredito
                ' only when VAT is nonzero, so values from the previous row would otherwise leak
                ' into this one.
                col1 = "" : TipoDoc = "" : nFolio = "" : rutcontra = "" : razoncontra = "" : col4 = "" : nFecha = "" : col33 = ""
                NoAfecto = 0 : Neto = 0 : MontoOtros = 0 : CodOtros = "" : MontoOtrosSinCredito = 0 : TasaOtros = 0
                oTasaOtros = "" : TasaOtros2 = "" : MontoOtros2 = 0 : MontoOtros2SinCredito = 0
                col17 = 0 : col18 = 0 : col19 = 0 : col20 = 0 : col21 = 0 : col22 = 0 : col23 = 0 : col24 = "" : col34 = "" : col26 = "" : MontoTotal = 0

                ' col1 is "0" when dias is over 90 and "1" otherwise, so 90 gives "1" and 91 gives
                ' "0". It is never written out; it only drives how VAT and other taxes are split
                ' between with-credit and without-credit columns.
                Dias = CInt(dttCompras.Rows(cont).Item("dias"))

                If Dias > 90 Then
                    col1 = "0"
                Else
                    col1 = "1"
                End If

                TipoDoc = dttCompras.Rows(cont).Item("CodSII").ToString
                nFolio = dttCompras.Rows(cont).Item("numero").ToString
                col34 = dttCompras.Rows(cont).Item("DOCUM").ToString
                ' Dots are stripped from the counterpart's tax ID and surrounding spaces removed;
                ' the hyphen and check digit are kept.
                rutcontra = RTrim(LTrim(Trim(dttCompras.Rows(cont).Item("rut").ToString.Replace(".", ""))))
                razoncontra = dttCompras.Rows(cont).Item("descripcion").ToString
                ' Names longer than 50 characters are cut to their first 50. A 50-character name
                ' stays whole, and a 60-character one becomes 50.
                If razoncontra.Length > 50 Then
                    razoncontra = razoncontra.Substring(0, 50).ToString
                End If
                ' The tax type column is always written as 1.
                col4 = "1"
                ' Formats the document date as four-digit year, two-digit month and two-digit day
                ' separated by hyphens, as the header's Fecha Emisión column is filled.
                nFecha = Format(dttCompras.Rows(cont).Item("fecha"), "yyyy-MM-dd")

                ' Only types 60 and 61 are checked for the annulled mark. When
                ' GetNotaCreditoCompra returns a positive count for the document's Docum and
                ' numero, the Anulado column gets "A".
                If TipoDoc = "60" Or TipoDoc = "61" Then
                    Dim NotaCredito As Integer = OBJSCORE.GetNotaCreditoCompra(dttCompras.Rows(cont)("Docum"), dttCompras.Rows(cont)("numero"))
                    If NotaCredito > 0 Then
                        col33 = "A"
                    Else
                        col33 = ""
                    End If
                End If

                ' Amounts are taken as absolute values, so negative signs stored on the row do not
                ' reach the file. For example, neto 1000 and no_afecto 200 give NoAfecto 200 and
                ' Neto 800, while no_afecto 0 leaves Neto at 1000.
                NoAfecto = Abs(dttCompras.Rows(cont).Item("no_afecto"))
                If Not NoAfecto = 0 Then
                    Neto = Abs(dttCompras.Rows(cont).Item("neto")) - NoAfecto
                Else
                    Neto = Abs(dttCompras.Rows(cont).Item("neto"))
                End If

                ' The CodIva column is looked up by its trimmed name and must exist on every row.
                ' VB's And evaluates both sides, so that column is read even when no_afecto is
                ' zero.
                If Not NoAfecto = 0 And Abs(dttCompras.Rows(cont).Item(CodIva.Trim)) = 0 Then
                    MontoOtros = 0
                Else
                    MontoOtros = Abs(dttCompras.Rows(cont).Item(CodIva.Trim))
                End If

                ' Past 90 days the VAT becomes non-recoverable. For example, with VAT 152 and dias
                ' 95, CodOtros becomes "2", MontoOtrosSinCredito becomes 152 and MontoOtros drops
                ' to 0, the string "0" being converted to the Double zero. With dias 30 the 152
                ' stays as recoverable VAT and CodOtros stays empty.
                If Not MontoOtros = 0 Then
                    If col1 = "0" Then
                        CodOtros = "2"
                        MontoOtrosSinCredito = MontoOtros
                        MontoOtros = "0"
                    Else
                        CodOtros = ""
                    End If
                End If

                ' TasaOtros stays 0 on every line, so its column is always written empty.
                TasaOtros = 0

                ' Type 914 skips the column scan and leaves the other-tax fields blank on the main
                ' line; its taxes are written by the dedicated branch after the main line.
                If Not TipoDoc = "914" Then

                    If Not dttOtrosImpuestos.Rows.Count < 1 Then

                        oTasaOtros = ""
                        TasaOtros2 = ""
                        MontoOtros2 = 0
                        MontoOtros2SinCredito = 0

                        ' Scans columns from index 8 through Count - 8 inclusive. With 20 columns
                        ' that is indexes 8 to 12; columns outside that window are never
                        ' considered for the main line.
                        For A = 8 To dttCompras.Columns.Count - 8

                            ' The first column in range with a nonzero amount that is not the VAT
                            ' column is taken. The name is compared with CodIva untrimmed, while
                            ' the VAT amount itself was read using the trimmed name.
                            If Abs(dttCompras.Rows(cont).Item(A)) > 0 And Not dttCompras.Columns(A).ColumnName = CodIva Then

                                If col1 = "0" Then
                                    mTasa = 0 : oTasa = ""
                                    ' The tax code and rate for this column are read back from
                                    ' oTasa and mTasa after the call, which is why both are
                                    ' cleared just before it.
                                    OBJSCORE.CodigoTasaOtrosImpuestos3327(dttCompras.Columns(A).ColumnName, mTasa, oTasa)

                                    oTasaOtros = oTasa
                                    TasaOtros2 = mTasa.ToString
                                    MontoOtros2 = 0
                                    ' The converted amount is rounded to a whole number by VB's
                                    ' Integer conversion, which rounds halves to the nearest even
                                    ' value, so 12.5 becomes 12 and 13.5 becomes 14.
                                    MontoOtros2SinCredito = CType(dttCompras.Rows(cont).Item(dttCompras.Columns(A).ColumnName), Integer)
                                    MontoOtros2SinCredito = Abs(MontoOtros2SinCredito)
                                Else
                                    mTasa = 0 : oTasa = "" : OtrosImpuestosConCredito = ""
                                    OBJSCORE.CodigoTasaOtrosImpuestos3327(dttCompras.Columns(A).ColumnName, mTasa, oTasa)
                                    oTasaOtros = oTasa
                                    TasaOtros2 = mTasa.ToString
                                    ' Within 90 days the tax's own flag decides the column. "Y"
                                    ' puts the rounded amount in the with-credit field; any other
                                    ' value puts it in the without-credit field.
                                    OBJSCORE.OtrosImpuestosConCredito3327(dttCompras.Columns(A).ColumnName, OtrosImpuestosConCredito)
                                    If OtrosImpuestosConCredito = "Y" Then
                                        MontoOtros2 = CType(dttCompras.Rows(cont).Item(dttCompras.Columns(A).ColumnName), Integer)
                                        MontoOtros2 = Abs(MontoOtros2)
                                        MontoOtros2SinCredito = 0
                                    Else
                                        MontoOtros2 = 0
                                        MontoOtros2SinCredito = CType(dttCompras.Rows(cont).Item(dttCompras.Columns(A).ColumnName), Integer)
                                        MontoOtros2SinCredito = Abs(MontoOtros2SinCredito)
                                    End If

                                End If
                                ' Only one other tax goes on the main line. Leaving the loop keeps
                                ' A on that column so the extra-line loop can skip it.
                                Exit For
                            End If

                        Next
                    Else
                        oTasaOtros = ""
                        TasaOtros2 = ""
                        MontoOtros2 = 0
                        MontoOtros2SinCredito = 0
                    End If
                Else
                    oTasaOtros = ""
                    TasaOtros2 = ""
                    MontoOtros2 = 0
                    MontoOtros2SinCredito = 0
                End If
                'Aqui se verifica el Codigo del Documentos

                If TipoDoc = "45" Or TipoDoc = "46" Then
                    ' For types 45 and 46 with a positive GetActivoFijo result, the net and
                    ' recoverable VAT are repeated in the fixed-asset amount and fixed-asset VAT
                    ' columns. Past 90 days MontoOtros has already been zeroed, so the fixed-asset
                    ' VAT is then written empty.
                    Dim ActivoFijo As Integer = OBJSCORE.GetActivoFijo(dttCompras.Rows(cont)("Docum"), dttCompras.Rows(cont)("numero"))
                    If ActivoFijo > 0 Then
                        col17 = Neto
                        col18 = MontoOtros
                    Else
                        col17 = 0
                        col18 = 0
                    End If
                Else
                    col17 = 0
                    col18 = 0
                End If

                ' The IVA No Retenido, tobacco, vehicle tax and branch code columns (col19 to
                ' col23, col24) and the Emisor/Receptor column (col26) are always left empty.
                col19 = 0
                col20 = 0
                col21 = 0
                col22 = 0
                col23 = 0
                col24 = ""
                col26 = ""

                ' The total adds every amount column. With NoAfecto 200, Neto 800 and VAT 152
                ' moved to non-recoverable, it is 200 + 152 + 800 + 0 + 0 + 0 = 1152.
                If col1 = "0" And Not MontoOtros2 = 0.0 Then
                    MontoTotal = Abs(NoAfecto) + Abs(MontoOtrosSinCredito) + Abs(Neto) + Abs(MontoOtros) + (MontoOtros2 * -1) + Abs(MontoOtros2SinCredito)
                Else
                    MontoTotal = Abs(NoAfecto) + Abs(MontoOtrosSinCredito) + Abs(Neto) + Abs(MontoOtros) + Abs(MontoOtros2) + Abs(MontoOtros2SinCredito)
                End If

                'Creando Linea Archivo ------------------------------------------------------------------------

                linea_archivo = ""
                ' Each field is preceded by its own separator, and zero amounts or empty codes
                ' still emit one, so every line keeps the header's column count.
                linea_archivo = TipoDoc & ";" & nFolio & ";" & rutcontra & ";" & TasaIva
                linea_archivo = linea_archivo & ";" & razoncontra & ";" & col4 & ";" & nFecha
                If Not col33 = "" Then
                    linea_archivo = linea_archivo & ";" & col33
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If Not NoAfecto = 0 Then
                    linea_archivo = linea_archivo & ";" & NoAfecto
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                If Not Neto = 0 Then
                    linea_archivo = linea_archivo & ";" & Neto
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                If Not MontoOtros = 0 Then
                    linea_archivo = linea_archivo & ";" & MontoOtros
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                If Not CodOtros = "" Then
                    linea_archivo = linea_archivo & ";" & CodOtros
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                If Not MontoOtrosSinCredito = 0 Then
                    linea_archivo = linea_archivo & ";" & MontoOtrosSinCredito
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                If Not TasaOtros = 0 Then
                    linea_archivo = linea_archivo & ";" & TasaOtros
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                If Not oTasaOtros = "" Then
                    ' The code, rate and both amounts of the other tax are written as a group when
                    ' a code was found. Otherwise four empty fields are written. Inside the group
                    ' a zero amount prints as "0" rather than as an empty field.
                    linea_archivo = linea_archivo & ";" & oTasaOtros & ";" & TasaOtros2 & ";" & MontoOtros2 & ";" & MontoOtros2SinCredito
                Else
                    linea_archivo = linea_archivo & ";;;;"
                End If

                If Not col17 = 0 Then
                    linea_archivo = linea_archivo & ";" & col17
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                If Not col18 = 0 Then
                    linea_archivo = linea_archivo & ";" & col18
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                If Not col19 = 0 Then
                    linea_archivo = linea_archivo & ";" & col19
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                If Not col20 = 0 Then
                    linea_archivo = linea_archivo & ";" & col20
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                If Not col21 = 0 Then
                    linea_archivo = linea_archivo & ";" & col21
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                If Not col22 = 0 Then
                    linea_archivo = linea_archivo & ";" & col22
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                If Not col23 = 0 Then
                    linea_archivo = linea_archivo & ";" & col23
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                If Not col24 = "" Then
                    linea_archivo = linea_archivo & ";" & col24
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                ' col34 holds the row's DOCUM value and fills the Numero Interno column.
                If Not col34 = "" Then
                    linea_archivo = linea_archivo & ";" & col34
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                If Not col26 = "" Then
                    linea_archivo = linea_archivo & ";" & col26
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                ' The total is written even when it is zero, so the last field is never empty.
                linea_archivo = linea_archivo & ";" & MontoTotal

                'GRABA primer linea del archivo 
                oFile.WriteLine(linea_archivo)

                'Nueva opcion de procesar, solo al Tener OtrosImpuestos

                If dttOtrosImpuestos.Rows.Count > 1 And TipoDoc <> "914" And A < dttCompras.Columns.Count - 8 Then
                    Dim I As Integer = 0
                    For I = 0 To dttOtrosImpuestos.Rows.Count - 1
                        ' The column already placed on the main line is skipped by name. Each
                        ' remaining listed tax with a nonzero amount on this row gets its own
                        ' line.
                        If dttOtrosImpuestos.Rows(I)(0) <> dttCompras.Columns(A).ColumnName Then
                            If Abs(dttCompras.Rows(cont).Item(dttOtrosImpuestos.Rows(I)(0))) > 0 Then

                                ' The row is re-read from scratch for each extra line, so every
                                ' extra line repeats the document data and its exempt, net and VAT
                                ' amounts alongside the one additional tax it carries.
                                col1 = "" : TipoDoc = "" : nFolio = "" : rutcontra = "" : razoncontra = "" : col4 = "" : nFecha = "" : col33 = ""
                                NoAfecto = 0 : Neto = 0 : MontoOtros = 0 : CodOtros = "" : MontoOtrosSinCredito = 0 : TasaOtros = 0
                                oTasaOtros = "" : TasaOtros2 = "" : MontoOtros2 = 0 : MontoOtros2SinCredito = 0
                                col17 = 0 : col18 = 0 : col19 = 0 : col20 = 0 : col21 = 0 : col22 = 0 : col23 = 0 : col24 = "" : col34 = "" : col26 = "" : MontoTotal = 0

                                Dias = CInt(dttCompras.Rows(cont).Item("dias"))

                                If Dias > 90 Then
                                    col1 = "0"
                                Else
                                    col1 = "1"
                                End If

                                TipoDoc = dttCompras.Rows(cont).Item("CodSII").ToString
                                nFolio = dttCompras.Rows(cont).Item("numero").ToString
                                col34 = dttCompras.Rows(cont).Item("DOCUM").ToString
                                rutcontra = RTrim(LTrim(Trim(dttCompras.Rows(cont).Item("rut").ToString.Replace(".", ""))))
                                razoncontra = dttCompras.Rows(cont).Item("descripcion").ToString
                                If razoncontra.Length > 50 Then
                                    razoncontra = razoncontra.Substring(0, 50).ToString
                                End If
                                col4 = "1"
                                nFecha = Format(dttCompras.Rows(cont).Item("fecha"), "yyyy-MM-dd")

                                If TipoDoc = "60" Or TipoDoc = "61" Then
                                    Dim NotaCredito As Integer = OBJSCORE.GetNotaCreditoCompra(dttCompras.Rows(cont)("Docum"), dttCompras.Rows(cont)("numero"))
                                    If NotaCredito > 0 Then
                                        col33 = "A"
                                    Else
                                        col33 = ""
                                    End If
                                End If

                                NoAfecto = Abs(dttCompras.Rows(cont).Item("no_afecto"))
                                If Not NoAfecto = 0 Then
                                    Neto = Abs(dttCompras.Rows(cont).Item("neto")) - NoAfecto
                                Else
                                    Neto = Abs(dttCompras.Rows(cont).Item("neto"))
                                End If

                                If Not NoAfecto = 0 And Abs(dttCompras.Rows(cont).Item(CodIva.Trim)) = 0 Then
                                    MontoOtros = 0
                                Else
                                    MontoOtros = Abs(dttCompras.Rows(cont).Item(CodIva.Trim))
                                End If

                                If Not MontoOtros = 0 Then
                                    If col1 = "0" Then
                                        CodOtros = "2"
                                        MontoOtrosSinCredito = MontoOtros
                                        MontoOtros = "0"
                                    Else
                                        CodOtros = ""
                                    End If
                                End If

                                TasaOtros = 0

                                If Not dttOtrosImpuestos.Rows.Count < 1 Then
                                    ' This repeats the amount test made just above, so this branch
                                    ' always fills the tax code, rate and amount for the listed
                                    ' column.
                                    If Abs(dttCompras.Rows(cont).Item(dttOtrosImpuestos.Rows(I)(0))) > 0 Then
                                        If col1 = "0" Then
                                            mTasa = 0 : oTasa = ""

                                            ' Here the tax column is addressed by the name in the
                                            ' other-tax table instead of by position, so listed
                                            ' columns outside the scanned index window can still
                                            ' produce lines.
                                            OBJSCORE.CodigoTasaOtrosImpuestos3327(dttOtrosImpuestos.Rows(I)(0), mTasa, oTasa)

                                            oTasaOtros = oTasa
                                            TasaOtros2 = mTasa.ToString
                                            MontoOtros2 = 0
                                            MontoOtros2SinCredito = CType(dttCompras.Rows(cont).Item(dttOtrosImpuestos.Rows(I)(0)), Integer)
                                            MontoOtros2SinCredito = Abs(MontoOtros2SinCredito)
                                        Else
                                            mTasa = 0 : oTasa = "" : OtrosImpuestosConCredito = ""

                                            OBJSCORE.CodigoTasaOtrosImpuestos3327(dttOtrosImpuestos.Rows(I)(0), mTasa, oTasa)

                                            oTasaOtros = oTasa
                                            TasaOtros2 = mTasa.ToString

                                            OBJSCORE.OtrosImpuestosConCredito3327(dttOtrosImpuestos.Rows(I)(0), OtrosImpuestosConCredito)
                                            If OtrosImpuestosConCredito = "Y" Then
                                                MontoOtros2 = CType(dttCompras.Rows(cont).Item(dttOtrosImpuestos.Rows(I)(0)), Integer)
                                                MontoOtros2 = Abs(MontoOtros2)
                                                MontoOtros2SinCredito = 0
                                            Else
                                                MontoOtros2 = 0
                                                MontoOtros2SinCredito = CType(dttCompras.Rows(cont).Item(dttOtrosImpuestos.Rows(I)(0)), Integer)
                                                MontoOtros2SinCredito = Abs(MontoOtros2SinCredito)
                                            End If
                                        End If
                                    End If
                                Else
                                    oTasaOtros = ""
                                    TasaOtros2 = ""
                                    MontoOtros2 = 0
                                    MontoOtros2SinCredito = 0
                                End If

                                'Aqui se verifica el Codigo del Documentos

                                If TipoDoc = "45" Or TipoDoc = "46" Then
                                    ' The fixed-asset columns follow the same rule as on the main
                                    ' line, so a type 45 or 46 document repeats its net and VAT on
                                    ' each extra line too.
                                    Dim ActivoFijo As Integer = OBJSCORE.GetActivoFijo(dttCompras.Rows(cont)("Docum"), dttCompras.Rows(cont)("numero"))
                                    If ActivoFijo > 0 Then
                                        col17 = Neto
                                        col18 = MontoOtros
                                    Else
                                        col17 = 0
                                        col18 = 0
                                    End If
                                Else
                                    col17 = 0
                                    col18 = 0
                                End If

                                col19 = 0
                                col20 = 0
                                col21 = 0
                                col22 = 0
                                col23 = 0
                                col24 = ""
                                col26 = ""

                                ' The total again sums exempt, net, VAT and the one other tax on
                                ' this line. The amounts of other extra lines are not included.
                                If col1 = "0" And Not MontoOtros2 = 0.0 Then
                                    MontoTotal = Abs(NoAfecto) + Abs(MontoOtrosSinCredito) + Abs(Neto) + Abs(MontoOtros) + (MontoOtros2 * -1) + Abs(MontoOtros2SinCredito)
                                Else
                                    MontoTotal = Abs(NoAfecto) + Abs(MontoOtrosSinCredito) + Abs(Neto) + Abs(MontoOtros) + Abs(MontoOtros2) + Abs(MontoOtros2SinCredito)
                                End If

                                'Creando Linea Archivo ------------------------------------------------------------------------

                                linea_archivo = ""
                                linea_archivo = TipoDoc & ";" & nFolio & ";" & rutcontra & ";" & TasaIva
                                linea_archivo = linea_archivo & ";" & razoncontra & ";" & col4 & ";" & nFecha
                                If Not col33 = "" Then
                                    linea_archivo = linea_archivo & ";" & col33
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If Not NoAfecto = 0 Then
                                    linea_archivo = linea_archivo & ";" & NoAfecto
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                If Not Neto = 0 Then
                                    linea_archivo = linea_archivo & ";" & Neto
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                If Not MontoOtros = 0 Then
                                    linea_archivo = linea_archivo & ";" & MontoOtros
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                If Not CodOtros = "" Then
                                    linea_archivo = linea_archivo & ";" & CodOtros
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                If Not MontoOtrosSinCredito = 0.0 Then
                                    linea_archivo = linea_archivo & ";" & MontoOtrosSinCredito
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                If Not TasaOtros = 0.0 Then
                                    linea_archivo = linea_archivo & ";" & TasaOtros
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                If Not oTasaOtros = "" Then
                                    linea_archivo = linea_archivo & ";" & oTasaOtros & ";" & TasaOtros2 & ";" & MontoOtros2 & ";" & MontoOtros2SinCredito
                                Else
                                    linea_archivo = linea_archivo & ";;;;"
                                End If

                                If Not col17 = 0 Then
                                    linea_archivo = linea_archivo & ";" & col17
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                If Not col18 = 0 Then
                                    linea_archivo = linea_archivo & ";" & col18
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                If Not col19 = 0 Then
                                    linea_archivo = linea_archivo & ";" & col19
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                If Not col20 = 0 Then
                                    linea_archivo = linea_archivo & ";" & col20
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                If Not col21 = 0 Then
                                    linea_archivo = linea_archivo & ";" & col21
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                If Not col22 = 0 Then
                                    linea_archivo = linea_archivo & ";" & col22
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                If Not col23 = 0 Then
                                    linea_archivo = linea_archivo & ";" & col23
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                If Not col24 = "" Then
                                    linea_archivo = linea_archivo & ";" & col24
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                If Not col34 = "" Then
                                    linea_archivo = linea_archivo & ";" & col34
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                If Not col26 = "" Then
                                    linea_archivo = linea_archivo & ";" & col26
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                ' Same column layout as the main line, so the header's column
                                ' count holds for extra lines as well.
                                linea_archivo = linea_archivo & ";" & MontoTotal

                                'Escribiendo Linea del Archivo 
                                If Not TipoDoc = "914" Then
                                    oFile.WriteLine(linea_archivo)
                                Else
                                    'Proceso 914
                                    Neto = System.Math.Round((MontoOtros * 100) / TasaIva, 0)
                                    MontoTotal = Neto + MontoOtros

                                    linea_archivo = ""
                                    linea_archivo = TipoDoc & ";" & nFolio & ";" & rutcontra & ";" & TasaIva & ";"
                                    linea_archivo = linea_archivo & razoncontra & ";" & col4 & ";" & nFecha & ";;;"
                                    linea_archivo = linea_archivo & Neto & ";" & MontoOtros & ";;;;;;;;;;;;;;;;;;;" & MontoTotal
                                    oFile.WriteLine(linea_archivo)
                                End If
                            End If
                        End If
                    Next
                ElseIf dttOtrosImpuestos.Rows.Count >= 1 And TipoDoc = "914" Then
                    Dim I As Integer = 0
                    For I = 0 To dttOtrosImpuestos.Rows.Count - 1
                        ' Columns are read by the names in the other-tax table. A listed name
                        ' missing from dttCompras throws, which ends the whole run through the
                        ' outer handler.
                        If Abs(dttCompras.Rows(cont).Item(dttOtrosImpuestos.Rows(I)(0))) > 0 Then

                            col1 = "" : TipoDoc = "" : nFolio = "" : rutcontra = "" : razoncontra = "" : col4 = "" : nFecha = "" : col33 = ""
                            NoAfecto = 0 : Neto = 0 : MontoOtros = 0 : CodOtros = "" : MontoOtrosSinCredito = 0 : TasaOtros = 0
                            oTasaOtros = "" : TasaOtros2 = "" : MontoOtros2 = 0 : MontoOtros2SinCredito = 0
                            col17 = 0 : col18 = 0 : col19 = 0 : col20 = 0 : col21 = 0 : col22 = 0 : col23 = 0 : col24 = "" : col34 = "" : col26 = "" : MontoTotal = 0

                            Dias = CInt(dttCompras.Rows(cont).Item("dias"))

                            If Dias > 90 Then
                                col1 = "0"
                            Else
                                col1 = "1"
                            End If

                            TipoDoc = dttCompras.Rows(cont).Item("CodSII").ToString
                            nFolio = dttCompras.Rows(cont).Item("numero").ToString
                            col34 = dttCompras.Rows(cont).Item("DOCUM").ToString
                            rutcontra = RTrim(LTrim(Trim(dttCompras.Rows(cont).Item("rut").ToString.Replace(".", ""))))
                            razoncontra = dttCompras.Rows(cont).Item("descripcion").ToString
                            If razoncontra.Length > 50 Then
                                razoncontra = razoncontra.Substring(0, 50).ToString
                            End If
                            col4 = "1"
                            nFecha = Format(dttCompras.Rows(cont).Item("fecha"), "yyyy-MM-dd")

                            If TipoDoc = "60" Or TipoDoc = "61" Then
                                Dim NotaCredito As Integer = OBJSCORE.GetNotaCreditoCompra(dttCompras.Rows(cont)("Docum"), dttCompras.Rows(cont)("numero"))
                                If NotaCredito > 0 Then
                                    col33 = "A"
                                Else
                                    col33 = ""
                                End If
                            End If

                            NoAfecto = Abs(dttCompras.Rows(cont).Item("no_afecto"))
                            If Not NoAfecto = 0 Then
                                Neto = Abs(dttCompras.Rows(cont).Item("neto")) - NoAfecto
                            Else
                                Neto = Abs(dttCompras.Rows(cont).Item("neto"))
                            End If

                            If Not NoAfecto = 0 And Abs(dttCompras.Rows(cont).Item(CodIva.Trim)) = 0 Then
                                MontoOtros = 0
                            Else
                                ' Unlike the other branches, the VAT amount for a 914 line comes
                                ' from the current tax column, not from the CodIva column. It is 0
                                ' only when no_afecto is nonzero and the CodIva column is zero.
                                MontoOtros = Abs(dttCompras.Rows(cont).Item(dttOtrosImpuestos.Rows(I)(0)))
                            End If

                            ' The 90-day rule applies to this tax amount too. With an amount of
                            ' 300 and dias 100, MontoOtros becomes 0, CodOtros "2" and
                            ' MontoOtrosSinCredito 300.
                            If Not MontoOtros = 0 Then
                                If col1 = "0" Then
                                    CodOtros = "2"
                                    MontoOtrosSinCredito = MontoOtros
                                    MontoOtros = "0"
                                Else
                                    CodOtros = ""
                                End If
                            End If

                            ' The other-tax group stays blank on 914 lines, since the tax amount
                            ' is already carried in the VAT fields.
                            TasaOtros = 0
                            oTasaOtros = ""
                            TasaOtros2 = ""
                            MontoOtros2 = 0
                            MontoOtros2SinCredito = 0

                            'Aqui se verifica el Codigo del Documentos

                            If TipoDoc = "45" Or TipoDoc = "46" Then
                                Dim ActivoFijo As Integer = OBJSCORE.GetActivoFijo(dttCompras.Rows(cont)("Docum"), dttCompras.Rows(cont)("numero"))
                                If ActivoFijo > 0 Then
                                    col17 = Neto
                                    col18 = MontoOtros
                                Else
                                    col17 = 0
                                    col18 = 0
                                End If
                            Else
                                col17 = 0
                                col18 = 0
                            End If

                            col19 = 0
                            col20 = 0
                            col21 = 0
                            col22 = 0
                            col23 = 0
                            col24 = ""
                            col26 = ""

                            If col1 = "0" And Not MontoOtros2 = 0.0 Then
                                MontoTotal = Abs(NoAfecto) + Abs(MontoOtrosSinCredito) + Abs(Neto) + Abs(MontoOtros) + (MontoOtros2 * -1) + Abs(MontoOtros2SinCredito)
                            Else
                                MontoTotal = Abs(NoAfecto) + Abs(MontoOtrosSinCredito) + Abs(Neto) + Abs(MontoOtros) + Abs(MontoOtros2) + Abs(MontoOtros2SinCredito)
                            End If

                            'Creando Linea Archivo ------------------------------------------------------------------------

                            linea_archivo = ""
                            linea_archivo = TipoDoc & ";" & nFolio & ";" & rutcontra & ";" & TasaIva
                            linea_archivo = linea_archivo & ";" & razoncontra & ";" & col4 & ";" & nFecha
                            If Not col33 = "" Then
                                linea_archivo = linea_archivo & ";" & col33
                            Else
                                linea_archivo = linea_archivo & ";"
                            End If
                            If Not NoAfecto = 0 Then
                                linea_archivo = linea_archivo & ";" & NoAfecto
                            Else
                                linea_archivo = linea_archivo & ";"
                            End If

                            If Not Neto = 0 Then
                                linea_archivo = linea_archivo & ";" & Neto
                            Else
                                linea_archivo = linea_archivo & ";"
                            End If

                            If Not MontoOtros = 0 Then
                                linea_archivo = linea_archivo & ";" & MontoOtros
                            Else
                                linea_archivo = linea_archivo & ";"
                            End If

                            If Not CodOtros = "" Then
                                linea_archivo = linea_archivo & ";" & CodOtros
                            Else
                                linea_archivo = linea_archivo & ";"
                            End If

                            If Not MontoOtrosSinCredito = 0.0 Then
                                linea_archivo = linea_archivo & ";" & MontoOtrosSinCredito
                            Else
                                linea_archivo = linea_archivo & ";"
                            End If

                            If Not TasaOtros = 0.0 Then
                                linea_archivo = linea_archivo & ";" & TasaOtros
                            Else
                                linea_archivo = linea_archivo & ";"
                            End If

                            If Not oTasaOtros = "" Then
                                linea_archivo = linea_archivo & ";" & oTasaOtros & ";" & TasaOtros2 & ";" & MontoOtros2 & ";" & MontoOtros2SinCredito
                            Else
                                linea_archivo = linea_archivo & ";;;;"
                            End If

                            If Not col17 = 0 Then
                                linea_archivo = linea_archivo & ";" & col17
                            Else
                                linea_archivo = linea_archivo & ";"
                            End If

                            If Not col18 = 0 Then
                                linea_archivo = linea_archivo & ";" & col18
                            Else
                                linea_archivo = linea_archivo & ";"
                            End If

                            If Not col19 = 0 Then
                                linea_archivo = linea_archivo & ";" & col19
                            Else
                                linea_archivo = linea_archivo & ";"
                            End If

                            If Not col20 = 0 Then
                                linea_archivo = linea_archivo & ";" & col20
                            Else
                                linea_archivo = linea_archivo & ";"
                            End If

                            If Not col21 = 0 Then
                                linea_archivo = linea_archivo & ";" & col21
                            Else
                                linea_archivo = linea_archivo & ";"
                            End If

                            If Not col22 = 0 Then
                                linea_archivo = linea_archivo & ";" & col22
                            Else
                                linea_archivo = linea_archivo & ";"
                            End If

                            If Not col23 = 0 Then
                                linea_archivo = linea_archivo & ";" & col23
                            Else
                                linea_archivo = linea_archivo & ";"
                            End If

                            If Not col24 = "" Then
                                linea_archivo = linea_archivo & ";" & col24
                            Else
                                linea_archivo = linea_archivo & ";"
                            End If

                            If Not col34 = "" Then
                                linea_archivo = linea_archivo & ";" & col34
                            Else
                                linea_archivo = linea_archivo & ";"
                            End If

                            If Not col26 = "" Then
                                linea_archivo = linea_archivo & ";" & col26
                            Else
                                linea_archivo = linea_archivo & ";"
                            End If

                            linea_archivo = linea_archivo & ";" & MontoTotal

                            'Escribiendo Linea del Archivo 
                            If Not TipoDoc = "914" Then
                                oFile.WriteLine(linea_archivo)
                            Else
                                'Proceso 914
                                Neto = 0
                                ' For type 914 the extra line puts 0 in the net column and the tax
                                ' amount in the VAT column, or with code 2 in the non-recoverable
                                ' VAT column when dias exceeds 90, and its total equals that amount.
                                MontoTotal = MontoOtros + MontoOtrosSinCredito

                                linea_archivo = ""
                                linea_archivo = TipoDoc & ";" & nFolio & ";" & rutcontra & ";" & TasaIva & ";"
                                linea_archivo = linea_archivo & razoncontra & ";" & col4 & ";" & nFecha & ";;;"
                                ' The line is built by hand with a fixed run of empty fields. An
                                ' amount of 300 with dias 30 writes 0, then 300, an empty code and
                                ' an empty non-recoverable field, and a total of 300. With dias
                                ' 100 it writes 0, 0, code 2 and 300, and the total is still 300.
                                linea_archivo = linea_archivo & Neto & ";" & MontoOtros & ";" & CodOtros & ";" & IIf(MontoOtrosSinCredito = 0, "", MontoOtrosSinCredito) & ";;;;;;;;;;;;;;;;" & MontoTotal
                                oFile.WriteLine(linea_archivo)
                            End If
                        End If
                    Next
                End If

            Next

            ' Closing flushes the writer before the path is published. Setting oFile to Nothing
            ' keeps the Catch block from closing it again if a later statement throws.
            oFile.Close() : oFile = Nothing
            ' The full file path is left in sMsgCompras for code outside this function to read
            ' after a True result.
            sMsgCompras = rutafile
            App.StatusBar.SetText("Fin del Proceso generacion formulario 3327.......", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)

            Return True

        Catch ex As Exception

            ' Any other failure closes the file, shows the error and returns False.
            If oFile IsNot Nothing Then oFile.Close()
            ' The exception message is appended to the status text so the failing step can be
            ' identified; the file may already hold the header and some lines.
            App.StatusBar.SetText("Error al generar formulario 3327: " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Return False
        End Try
    End Function
#End Region

End Class
