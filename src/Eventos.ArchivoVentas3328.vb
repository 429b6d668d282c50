Imports SAPbouiCOM

Partial Public Class Eventos

#Region "Libro de Ventas Modificacion para soportar Regimen tributario Articulo 14 A y Tipo de Venta en Blanco"

    ''' <summary>
    ''' Writes the form 3328 sales book for the rows of dttVentas into the attachments folder under
    ''' nombre. The file holds a header, one line per document, and one extra line per further other
    ''' tax. Returns True only when the whole file was written and closed.
    ''' </summary>
    Private Function CrearArchivoVentas3328(ByVal CodIvaExe As String, ByVal IndicadorNulo As String, ByVal CodIva As String, ByVal strtipo As String, ByVal strrut As String, ByVal strtipod As String, ByVal strhasta As String, ByVal strfolio As String, ByVal strname As String, ByVal strrutr As String, ByVal dttVentas As System.Data.DataTable, ByVal nombre As String) As Boolean

        Dim objStream As Scripting.TextStream

        Dim objFso As New Scripting.FileSystemObject
        ' Holds the OADP table, read once before any file work. Only its first row is used, and
        ' only for the attachments folder.
        Dim oRs As System.Data.DataTable
        ' Full path of the output file. It is the folder plus nombre, and on success it is also
        ' handed to sMsgVentas.
        Dim sPathArchivo As String

        ' Index of the current dttVentas row. Each row yields one main line and, depending on its
        ' other taxes, zero or more extra lines written right after it.
        Dim i As Integer = 0
        ' One buffer is reused for the header, for each main line and for each extra line. It is
        ' rebuilt from scratch before every WriteLine, so nothing from an earlier line leaks into
        ' the next.
        Dim linea_archivo As String = ""
        Dim TipoDoc As String = ""
        Dim nFolio As String = ""
        Dim rutcontra As String = ""

        ' The VAT rate is looked up once for the whole run from the VAT code, not per row.
        Dim TasaImpuesto As Double = OBJSCORE.GetTasa(CodIva)
        ' TasaIva keeps the looked-up rate unchanged, while TasaImpuesto is the working copy that
        ' a TIPO 6 or 7 row sets to 0.
        Dim TasaIva As Double = TasaImpuesto

        Dim RazonSoc As String = ""
        Dim FechaEmision As String = ""
        Dim Anuladas As String = ""
        ' The amounts are Doubles and are joined into the line with &, which formats them with the
        ' current culture. A whole amount such as 11900 is written as 11900, and a fractional one
        ' would carry the culture's decimal separator.
        Dim MontoExe As Double = 0
        Dim MontoAfe As Double = 0
        Dim MontoIva As Double = 0
        Dim IvaNoRe As Double = 0
        Dim CodOtroIm As String = ""
        Dim TasaOtroIm As Double = 0
        Dim MontoOIm As Double = 0
        Dim MontoIvaPropio As Double = 0
        Dim MontoIvaTerceros As Double = 0
        Dim IvaRetenidoTotal As Double = 0
        Dim IvaRetenidoParcial As Double = 0
        Dim IvaNoRetenido As Double = 0
        Dim MontoLey18211 As Double = 0
        Dim CreditoConstructoras As Double = 0
        Dim TipoDocReferencia As String = ""
        Dim FolioDocReferencia As String = ""
        Dim DepositoEnvase As Double = 0
        Dim MontoNoFacturable As Double = 0
        Dim MontoPeriodo As Double = 0
        Dim dblVentaPasajeNa As Double = 0
        Dim dblVentaPasajeInter As Double = 0
        Dim NumeroIdReceptor As String = ""
        Dim Nacionalidad As String = ""
        Dim IndicadorServicio As String = ""
        Dim IndicadorSinCosto As String = ""
        Dim rutliquidador As String = ""
        Dim TotalValorNetos As Double = 0
        Dim TotalValorExentos As Double = 0
        Dim TotaValorIva As Double = 0
        Dim CodigoSucursalSII As String = ""
        Dim contraparte As String = ""
        Dim gencontraparte As String = ""
        Dim MontoTotal As Double = 0

        Dim RutaArch As String = ""
        ' Column index for the other-tax scan. It is declared outside the row loop because the
        ' extra-line test after each main line reads the column where the scan stopped.
        Dim s As Integer = 0

        Try
            ' nombre is appended to the stored folder with no separator added, so the stored path
            ' must already end with one.
            oRs = OBJSCORE.GetUnaTabla("OADP", "")
            ' AttachPath from the first OADP row supplies both the full file path and the bare
            ' folder that is checked before the file is created.
            If oRs.Rows.Count <> 0 Then
                sPathArchivo = oRs.Rows(0)("AttachPath").ToString() + nombre
                ' RutaArch holds only the folder, so FolderExists tests the directory rather than
                ' the file that is about to be created.
                RutaArch = oRs.Rows(0)("AttachPath").ToString()
            Else
                ' With no OADP row, the file goes to the root of drive C.
                sPathArchivo = "C:\" + nombre
                ' With no OADP row, both the file path and the folder check use C:\, so the check
                ' still runs before anything is written.
                RutaArch = "C:\"
            End If

            Try
                ' If the folder is missing, the user gets a message box and the function ends
                ' before any stream is opened.
                If objFso.FolderExists(RutaArch) Then
                    ' Passing True makes CreateTextFile overwrite an existing file of the same
                    ' name.
                    objStream = objFso.CreateTextFile(sPathArchivo, True)
                Else
                    App.MessageBox("Libro de ventas: La ruta especificada en parametrizaciones generales/Via acceso/Carpeta de anexo, no es valida.")
                    ' Leaving here returns False, the Boolean default, and no file is created.
                    Exit Function
                End If

            Catch ex As System.Exception
                ' The stream is tested before closing, so a failure that happens before it opens
                ' does not raise a second error inside this handler.
                If objStream IsNot Nothing Then objStream.Close()
                ' A failure in CreateTextFile, such as a path the process cannot write to, lands
                ' here and is shown on the status bar before False is returned.
                App.StatusBar.SetText("Error al Crear el archivo Proceso Abortado...", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
                Return (False)
            End Try

            '***************************************************************************************************************
            'SE CONFORMA EL ENCABEZADO PARA LAS FACTURAS EXENTAS Y PERIODO ACTUAL 

            Dim dttOtrosImpuestos As System.Data.DataTable

            ' sTipoMoneda must be "1" or "2". For any other value dttOtrosImpuestos stays Nothing,
            ' the first data row throws on dttOtrosImpuestos.Rows, and the outer Catch returns False.
            If sTipoMoneda = "1" Then
                ' Both variants receive the same sales table and tax codes. The row count of the
                ' table they return decides whether each row's columns are scanned for another tax
                ' (one or more rows) and whether extra lines can follow (more than one row).
                dttOtrosImpuestos = OBJSCORE.ExisteOtrosImpuestos3328(dttVentas, CodIva, CodIvaExe)
            ElseIf sTipoMoneda = "2" Then
                dttOtrosImpuestos = OBJSCORE.ExisteOtrosImpuestos3328_SY(dttVentas, CodIva, CodIvaExe)
            End If

            ' DoEvents lets the form handle pending messages so the status text shows before the
            ' loop starts.
            System.Windows.Forms.Application.DoEvents()
            ' A short status bar message that marks the start of the row loop.
            App.StatusBar.SetText("Inicio generacion formulario 3328.......", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success)
            Dim Existe As String = ""

            'Modificacion Articulo 14 F y CAMBIOS PARA SOPORTAR DESCUENTO SOBRE NETO Y VENTA PAS
            linea_archivo = "Tipo Doc;Folio;Rut Contraparte;Tasa Impuesto;Razón Social Contraparte;Fecha Emisión;Anulado[A];Monto Exento;Monto Neto;Monto IVA (Recuperable);IVA Fuera Plazo (Nota Credito);Cod Otro Imp (Con Crédito);Tasa Otro Imp (Con Crédito);Monto Otro Imp (Con Crédito);Monto IVA Propio;Monto IVA Terceros;IVA Retenido Total;IVA Retenido Parcial;IVA No Retenido;Ley 18211;Credito Constructoras;Tipo Doc Referencia;Folio Documento Referencia;Depósito por Envase;Monto No Facturable;Monto Periodo;Venta Pasaje Nacional;Venta Pasaje Internacional;Numero Id Receptor Extranjero;Nacionalidad;Indicador de Servicio;Indicador sin Costo;Rut Liquidador;Valor Neto Comisiones;Valor Comisiones Exentos;Valor IVA Comisiones;Codigo sucursal SII;Numero Interno;Emisor/Receptor;Monto Total"
            ' The header is written before any row. An empty dttVentas still produces a file
            ' holding only this line, and the function then returns True.
            objStream.WriteLine(linea_archivo)

            ' Rows are written in the order dttVentas holds them. No sorting, grouping or
            ' totalling is done here.
            For i = 0 To dttVentas.Rows.Count - 1
                TipoDoc = ""
                nFolio = ""
                rutcontra = ""

                ' Every field is reset for each row so values from the previous document never
                ' carry into this line.
                RazonSoc = "" : FechaEmision = "" : Anuladas = ""
                MontoExe = 0 : MontoAfe = 0 : MontoIva = 0 : IvaNoRe = 0 : CodOtroIm = "" : TasaOtroIm = 0 : MontoOIm = 0
                MontoIvaPropio = 0 : MontoIvaTerceros = 0 : IvaRetenidoTotal = 0 : IvaRetenidoParcial = 0 : IvaNoRetenido = 0 : MontoLey18211 = 0 : CreditoConstructoras = 0
                TipoDocReferencia = "" : FolioDocReferencia = ""
                DepositoEnvase = 0 : MontoNoFacturable = 0 : MontoPeriodo = 0 : dblVentaPasajeNa = 0 : dblVentaPasajeInter = 0
                NumeroIdReceptor = "" : Nacionalidad = "" : IndicadorServicio = "" : IndicadorSinCosto = "" : rutliquidador = ""
                TotalValorNetos = 0 : TotalValorExentos = 0 : TotaValorIva = 0
                CodigoSucursalSII = "" : contraparte = "" : gencontraparte = ""
                MontoTotal = 0
                ' The VAT rate is restored for every row because a previous TIPO 6 or 7 row left
                ' TasaImpuesto at 0. Without this step, every later row would lose its rate
                ' column.
                TasaImpuesto = TasaIva
                'Modificacion Articulo 14 F

                TipoDoc = dttVentas.Rows(i)("CodSII").ToString()
                ' numero is the folio. It is written in the second column and is kept on voided
                ' lines.
                nFolio = dttVentas.Rows(i)("numero").ToString()
                ' docum ends up in the Numero Interno column near the end of the line. It is read
                ' again, as DOCUM, in the void test.
                contraparte = dttVentas.Rows(i)("docum").ToString()
                ' Dots are removed and the value trimmed, so "12.345.678-9" becomes "12345678-9".
                rutcontra = RTrim(LTrim(Trim(dttVentas.Rows(i)("rut").ToString().Replace(".", ""))))

                'MODIFICACION ARTICULO 14 A Y CAMBIOS PARA SOPORTAR DESCUENTO SOBRE NETO 
                RazonSoc = dttVentas.Rows(i)("descripcion").ToString()
                'Para cortar el nombre de Empresas mayores de 50 
                If RazonSoc.Length > 50 Then
                    ' A 60-character name keeps only its first 50 characters. Shorter names pass
                    ' through unchanged.
                    RazonSoc = RazonSoc.Substring(0, 50).ToString()
                End If

                ' Dates are written year first with two-digit month and day.
                FechaEmision = Format(dttVentas.Rows(i)("fecha"), "yyyy-MM-dd")

                '******************************************************************************************
                'Errores y Estandarizacion de clasificaciones de documentos Ventas LV14

                If dttVentas.Rows(i)("CLASIF").ToString() = IndicadorNulo Or (dttVentas.Rows(i)("CLASIF").ToString() = "" And dttVentas.Rows(i)("DOCUM").ToString() = "0") Then

                    ' The void marker is supplied by the caller through IndicadorNulo. VB Or
                    ' evaluates both sides, so CLASIF and DOCUM are read even when the first test
                    ' already matches.
                    Anuladas = "A"
                Else
                    Anuladas = ""
                End If

                ' For TIPO 6 and 7 the folio, internal number, date and void mark are blanked, so
                ' these rows never take the voided-line form. TasaImpuesto is set to 0, so the rate
                ' column is written empty.
                If dttVentas.Rows(i)("TIPO").ToString = "6" Or dttVentas.Rows(i)("TIPO").ToString = "7" Then
                    nFolio = ""
                    contraparte = ""
                    TasaImpuesto = 0
                    FechaEmision = ""
                    Anuladas = ""
                End If

                'MODIFICACION ARTICULO 14 A Y CAMBIOS PARA SOPORTAR DESCUENTO SOBRE NETO  
                MontoExe = Math.Abs(dttVentas.Rows(i)("no_afecto"))
                ' An exempt amount takes precedence. A row with any exempt amount reports neither
                ' net nor VAT. Example: exempt 5000 and net 3000 give Monto Exento 5000, Monto
                ' Neto 0, Monto IVA 0 and Monto Total 5000.
                If MontoExe <> 0 Then
                    MontoAfe = 0
                Else
                    ' Math.Abs makes every amount positive, so a stored -10000 is written as
                    ' 10000.
                    MontoAfe = Math.Abs(dttVentas.Rows(i)("neto"))
                End If

                ' The same precedence applies to VAT. An exempt amount forces Monto IVA to 0, so
                ' the over-90-day move below has no VAT to carry for such a row.
                If MontoExe <> 0 Then
                    MontoIva = 0
                Else
                    ' The VAT amount is read from the dttVentas column whose name equals the VAT
                    ' code passed in, after trimming spaces.
                    MontoIva = Math.Abs(dttVentas.Rows(i)(CodIva.Trim))
                End If


                ' For types 60 and 61 older than 90 days, the VAT moves to the IVA Fuera Plazo
                ' column but still counts in Monto Total. Example: net 10000, VAT 1900 and 120
                ' days give Monto IVA 0, Fuera Plazo 1900 and total 11900.
                If (TipoDoc = "60" Or TipoDoc = "61") And dttVentas.Rows(i)("dias") > 90 Then
                    IvaNoRe = MontoIva
                    ' MontoIva is zeroed after its value moves to IvaNoRe, so the same VAT is
                    ' counted only once in Monto Total.
                    MontoIva = "0"

                    'MONTOTOTAL = NETO+EXENTO+RECUPERABLE
                    MontoTotal = Math.Abs(MontoExe) + Math.Abs(MontoAfe) + Math.Abs(IvaNoRe)
                Else
                    'MONTOTOTAL = NETO+EXENTO+RECUPERABLE
                    MontoTotal = Math.Abs(MontoExe) + Math.Abs(MontoAfe) + Math.Abs(MontoIva)
                End If

                'MODIFICACION ARTICULO 14 A Y CAMBIOS PARA SOPORTAR DESCUENTO SOBRE NETO  
                If dttOtrosImpuestos.Rows.Count >= 1 Then
                    ' The other-tax trio is cleared before scanning. A row with no nonzero tax
                    ' column therefore writes three empty fields.
                    CodOtroIm = ""
                    TasaOtroIm = 0#
                    MontoOIm = 0

                    ' Tax amount columns are expected between index 8 and Columns.Count - 7. The
                    ' first nonzero one that is not the VAT column goes on the main line and the
                    ' scan stops, leaving s on that column for the extra-line check below.
                    For s = 8 To dttVentas.Columns.Count - 7
                        ' Math.Abs works on the late-bound cell value, so a negative tax amount
                        ' also counts as present. VB And evaluates both tests for every column it
                        ' visits.
                        If Math.Abs(dttVentas.Rows(i)(s)) > 0 And dttVentas.Columns(s).ColumnName <> CodIva Then
                            Dim Tasa As Integer = 0
                            Dim CodigoSII As String = ""
                            ' The other-tax code comes back in CodigoSII and its rate in Tasa.
                            OBJSCORE.CodigoTasaOtrosImpuestos3328(dttVentas.Columns(s).ColumnName, Tasa, CodigoSII)
                            CodOtroIm = CodigoSII
                            ' Tasa is an Integer, so the rate column only ever holds whole
                            ' numbers.
                            TasaOtroIm = Tasa.ToString
                            ' CInt rounds to a whole number with half-to-even, so 2.5 becomes 2
                            ' and 3.5 becomes 4. An amount outside the Integer range throws and
                            ' ends the whole run with False.
                            MontoOIm = CInt(dttVentas.Rows(i)(dttVentas.Columns(s).ColumnName))
                            ' The amount is rounded before its sign is dropped. A stored -2.5
                            ' becomes -2 and is then written as 2.
                            MontoOIm = Math.Abs(MontoOIm)
                            Exit For
                        End If

                    Next
                Else
                    ' When the period has no other tax at all, the trio stays empty on every row
                    ' and the scan does not run, so s is left untouched.
                    CodOtroIm = ""
                    TasaOtroIm = 0#
                    MontoOIm = 0
                End If

                'MODIFICACION ARTICULO 14 A Y CAMBIOS PARA SOPORTAR DESCUENTO SOBRE NETO Y VENTA PAS

                linea_archivo = TipoDoc & ";" & nFolio & ";" & rutcontra
                ' A zero rate is written as an empty field rather than 0.
                If TasaImpuesto <> 0 Then
                    ' A rate of 19 is written as 19. A fractional rate would use the current
                    ' culture's decimal separator.
                    linea_archivo = linea_archivo & ";" & TasaImpuesto
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                ' A blank FechaEmision from a TIPO 6 or 7 row leaves the date field empty, while
                ' the separator keeps the column in place.
                linea_archivo = linea_archivo & ";" & RazonSoc & ";" & FechaEmision & ";" & Anuladas
                If MontoExe <> 0 Then
                    linea_archivo = linea_archivo & ";" & MontoExe
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                ' Net and VAT are always written, showing 0 when empty, while the optional columns
                ' stay blank at 0.
                linea_archivo = linea_archivo & ";" & MontoAfe & ";" & MontoIva

                If IvaNoRe <> 0 Then
                    ' This field is filled only by the 60 and 61 over-90-day case above. Every
                    ' other row leaves IVA Fuera Plazo blank.
                    linea_archivo = linea_archivo & ";" & IvaNoRe
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                ' The three other-tax columns always go together: code, rate and amount, or three
                ' empty fields.
                If CodOtroIm <> "" Then
                    ' The code alone decides whether the trio is filled. A raw amount of 0.4
                    ' passes the nonzero test but rounds to 0, so the code and rate are written
                    ' with an amount of 0.
                    linea_archivo = linea_archivo & ";" & CodOtroIm & ";" & TasaOtroIm & ";" & MontoOIm
                Else
                    linea_archivo = linea_archivo & ";;;"
                End If

                ' Each variable tested from here through gencontraparte, except contraparte, keeps
                ' its reset value in this function, so these columns are written empty. Each
                ' If/Else still adds exactly one separator, which keeps the 40-column line aligned
                ' with the header.
                If MontoIvaPropio <> 0 Then
                    linea_archivo = linea_archivo & ";" & MontoIvaPropio
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If MontoIvaTerceros <> 0 Then
                    linea_archivo = linea_archivo & ";" & MontoIvaTerceros
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If IvaRetenidoTotal <> 0 Then
                    linea_archivo = linea_archivo & ";" & IvaRetenidoTotal
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If IvaRetenidoParcial <> 0 Then
                    linea_archivo = linea_archivo & ";" & IvaRetenidoParcial
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If IvaNoRetenido <> 0 Then
                    linea_archivo = linea_archivo & ";" & IvaNoRetenido
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If MontoLey18211 <> 0 Then
                    linea_archivo = linea_archivo & ";" & MontoLey18211
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If CreditoConstructoras <> 0 Then
                    linea_archivo = linea_archivo & ";" & CreditoConstructoras
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If TipoDocReferencia <> "" Then
                    linea_archivo = linea_archivo & ";" & TipoDocReferencia
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If FolioDocReferencia <> "" Then
                    linea_archivo = linea_archivo & ";" & FolioDocReferencia
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If DepositoEnvase <> 0 Then
                    linea_archivo = linea_archivo & ";" & DepositoEnvase
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If MontoNoFacturable <> 0 Then
                    linea_archivo = linea_archivo & ";" & MontoNoFacturable
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If MontoPeriodo <> 0 Then
                    linea_archivo = linea_archivo & ";" & MontoPeriodo
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If dblVentaPasajeNa <> 0 Then
                    linea_archivo = linea_archivo & ";" & dblVentaPasajeNa
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If dblVentaPasajeInter <> 0 Then
                    linea_archivo = linea_archivo & ";" & dblVentaPasajeInter
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If NumeroIdReceptor <> "" Then
                    linea_archivo = linea_archivo & ";" & NumeroIdReceptor
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If Nacionalidad <> "" Then
                    linea_archivo = linea_archivo & ";" & Nacionalidad
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If IndicadorServicio <> "" Then
                    linea_archivo = linea_archivo & ";" & IndicadorServicio
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If IndicadorSinCosto <> "" Then
                    linea_archivo = linea_archivo & ";" & IndicadorSinCosto
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If rutliquidador <> "" Then
                    linea_archivo = linea_archivo & ";" & rutliquidador
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If TotalValorNetos <> 0 Then
                    linea_archivo = linea_archivo & ";" & TotalValorNetos
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If TotalValorExentos <> 0 Then
                    linea_archivo = linea_archivo & ";" & TotalValorExentos
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If TotaValorIva <> 0 Then
                    linea_archivo = linea_archivo & ";" & TotaValorIva
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If CodigoSucursalSII <> "" Then
                    linea_archivo = linea_archivo & ";" & CodigoSucursalSII
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If contraparte <> "" Then
                    ' contraparte fills the Numero Interno column. It is blank for TIPO 6 and 7
                    ' rows.
                    linea_archivo = linea_archivo & ";" & contraparte
                Else
                    linea_archivo = linea_archivo & ";"
                End If
                If gencontraparte <> "" Then
                    linea_archivo = linea_archivo & ";" & gencontraparte
                Else
                    linea_archivo = linea_archivo & ";"
                End If

                ' Monto Total is always written, even when it is 0.
                linea_archivo = linea_archivo & ";" & MontoTotal

                ''''''''''''''''Archivo''''''''''
                If Anuladas = "A" Then 'Se imprimen facturas anuladadas
                    ' A voided row discards the whole line built above. It keeps only the type,
                    ' the folio and the A mark, so every amount, including Monto Total, is
                    ' dropped.
                    linea_archivo = ""
                    TipoDoc = dttVentas.Rows(i)("CodSII").ToString()
                    nFolio = dttVentas.Rows(i)("numero").ToString()
                    linea_archivo = TipoDoc & ";" & nFolio & ";;;;;A;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;"
                End If

                ' Exactly one main line is written per dttVentas row at this point, before any
                ' extra lines for the same row.
                objStream.WriteLine(linea_archivo)

                ' Extra lines are written only when more than one other tax exists and the scan
                ' above stopped on a tax column. After a scan that finds nothing, s ends at
                ' Columns.Count - 6 and this test fails. Each extra line repeats the document with
                ' one further tax.
                If dttOtrosImpuestos.Rows.Count > 1 And s < dttVentas.Columns.Count - 6 Then
                    ' Example: net 10000, VAT 1900, and other taxes A of 500 (first in column
                    ' order) and B of 300. The main line shows A with Monto Total 11900. The extra
                    ' line repeats the document with B and Monto Total 12200, since only extra
                    ' lines add the other tax to the total.
                    Dim j As Integer = 0
                    ' The loop follows dttOtrosImpuestos in its own row order, which need not
                    ' match the column order the scan used.
                    For j = 0 To dttOtrosImpuestos.Rows.Count - 1
                        ' The tax already written on the main line is skipped by comparing column
                        ' names. Column 0 of each dttOtrosImpuestos row holds the name of a dttVentas
                        ' column.
                        If dttOtrosImpuestos.Rows(j)(0) <> dttVentas.Columns(s).ColumnName Then


                            ' Only taxes with a nonzero amount on this document produce an extra
                            ' line.
                            If Math.Abs(dttVentas.Rows(i).Item(dttOtrosImpuestos.Rows(j).Item(0))) > 0 Then
                                ' For a document with three nonzero other taxes, the main line
                                ' carries one of them and this block writes two more lines.
                                TipoDoc = ""
                                nFolio = ""
                                rutcontra = ""

                                ' This reset is needed here too because the main line's values for
                                ' the same document are still set.
                                RazonSoc = "" : FechaEmision = "" : Anuladas = ""
                                MontoExe = 0 : MontoAfe = 0 : MontoIva = 0 : IvaNoRe = 0 : CodOtroIm = "" : TasaOtroIm = 0 : MontoOIm = 0
                                MontoIvaPropio = 0 : MontoIvaTerceros = 0 : IvaRetenidoTotal = 0 : IvaRetenidoParcial = 0 : IvaNoRetenido = 0 : MontoLey18211 = 0 : CreditoConstructoras = 0
                                TipoDocReferencia = "" : FolioDocReferencia = ""
                                DepositoEnvase = 0 : MontoNoFacturable = 0 : MontoPeriodo = 0 : dblVentaPasajeNa = 0 : dblVentaPasajeInter = 0
                                NumeroIdReceptor = "" : Nacionalidad = "" : IndicadorServicio = "" : IndicadorSinCosto = "" : rutliquidador = ""
                                TotalValorNetos = 0 : TotalValorExentos = 0 : TotaValorIva = 0
                                CodigoSucursalSII = "" : contraparte = "" : gencontraparte = ""
                                MontoTotal = 0


                                ' The fields are read again from the same dttVentas row. Apart
                                ' from the tax trio and Monto Total, each extra line therefore
                                ' matches its main line.
                                TipoDoc = dttVentas.Rows(i)("CodSII").ToString()
                                nFolio = dttVentas.Rows(i)("numero").ToString()
                                ' DataTable column lookup falls back to a case-insensitive match,
                                ' so DOCUM reads the same column as docum above.
                                contraparte = dttVentas.Rows(i)("DOCUM").ToString() 'SY
                                rutcontra = RTrim(LTrim(Trim(dttVentas.Rows(i)("rut").ToString().Replace(".", ""))))

                                RazonSoc = dttVentas.Rows(i)("descripcion").ToString()
                                'Para cortar el nombre de Empresas mayores de 50 
                                If RazonSoc.Length > 50 Then
                                    RazonSoc = RazonSoc.Substring(0, 50).ToString()
                                End If

                                FechaEmision = Format(dttVentas.Rows(i)("fecha"), "yyyy-MM-dd")

                                If dttVentas.Rows(i)("CLASIF").ToString() = IndicadorNulo Or (dttVentas.Rows(i)("CLASIF").ToString() = "" And dttVentas.Rows(i)("DOCUM").ToString() = "0") Then
                                    Anuladas = "A"
                                Else
                                    Anuladas = ""
                                End If

                                ' TasaImpuesto is not reset in this block, so it keeps the value
                                ' set for the main line. It is 0 for TIPO 6 and 7 rows and the VAT
                                ' rate otherwise, and the rate column matches the main line.
                                If dttVentas.Rows(i)("TIPO").ToString = "6" Or dttVentas.Rows(i)("TIPO").ToString = "7" Then
                                    nFolio = ""
                                    contraparte = ""
                                    FechaEmision = ""
                                    Anuladas = ""
                                End If

                                MontoExe = Math.Abs(dttVentas.Rows(i)("no_afecto"))
                                If MontoExe <> 0 Then
                                    MontoAfe = 0
                                Else
                                    MontoAfe = Math.Abs(dttVentas.Rows(i)("neto"))
                                End If

                                If MontoExe <> 0 Then
                                    MontoIva = 0
                                Else
                                    MontoIva = Math.Abs(dttVentas.Rows(i)(CodIva.Trim))
                                End If

                                ' The same over-90-day rule as on the main line moves the VAT for
                                ' types 60 and 61 into IVA Fuera Plazo.
                                If (TipoDoc = "60" Or TipoDoc = "61") And dttVentas.Rows(i)("dias") > 90 Then
                                    IvaNoRe = MontoIva
                                    MontoIva = "0"
                                    MontoTotal = Math.Abs(MontoExe) + Math.Abs(MontoAfe) + Math.Abs(IvaNoRe)
                                Else
                                    MontoTotal = Math.Abs(MontoExe) + Math.Abs(MontoAfe) + Math.Abs(MontoIva)
                                End If

                                If dttOtrosImpuestos.Rows.Count >= 1 Then
                                    If Math.Abs(dttVentas.Rows(i)(dttOtrosImpuestos.Rows(j).Item(0))) > 0 Then
                                        Dim Tasa As Integer = 0
                                        Dim CodigoSII As String = ""
                                        ' Here the tax is identified by the column name in
                                        ' dttOtrosImpuestos rather than by the scan index, so each
                                        ' extra line describes the tax of its own j row.
                                        OBJSCORE.CodigoTasaOtrosImpuestos3328(dttOtrosImpuestos.Rows(j).Item(0), Tasa, CodigoSII)
                                        CodOtroIm = CodigoSII
                                        TasaOtroIm = Tasa.ToString
                                        ' The same half-to-even rounding and Integer range limit
                                        ' apply to each extra tax amount.
                                        MontoOIm = CInt(dttVentas.Rows(i).Item(dttOtrosImpuestos.Rows(j).Item(0)))
                                        MontoOIm = Math.Abs(MontoOIm)
                                        ' On the extra lines the other tax amount is included in
                                        ' Monto Total.
                                        MontoTotal = MontoTotal + MontoOIm
                                    End If
                                Else
                                    CodOtroIm = ""
                                    TasaOtroIm = 0
                                    MontoOIm = 0
                                End If

                                ' This line is built in the same 40-column order as the main line.
                                ' A column added or moved on one must be mirrored on the other, or
                                ' the two kinds of line will disagree with the header.
                                linea_archivo = TipoDoc & ";" & nFolio & ";" & rutcontra
                                If TasaImpuesto <> 0 Then
                                    linea_archivo = linea_archivo & ";" & TasaImpuesto
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                linea_archivo = linea_archivo & ";" & RazonSoc & ";" & FechaEmision & ";" & Anuladas
                                If MontoExe <> 0 Then
                                    linea_archivo = linea_archivo & ";" & MontoExe
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                linea_archivo = linea_archivo & ";" & MontoAfe & ";" & MontoIva

                                If IvaNoRe <> 0 Then
                                    linea_archivo = linea_archivo & ";" & IvaNoRe
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                If CodOtroIm <> "" Then
                                    linea_archivo = linea_archivo & ";" & CodOtroIm & ";" & TasaOtroIm & ";" & MontoOIm
                                Else
                                    linea_archivo = linea_archivo & ";;;"
                                End If

                                If MontoIvaPropio <> 0 Then
                                    linea_archivo = linea_archivo & ";" & MontoIvaPropio
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If MontoIvaTerceros <> 0 Then
                                    linea_archivo = linea_archivo & ";" & MontoIvaTerceros
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If IvaRetenidoTotal <> 0 Then
                                    linea_archivo = linea_archivo & ";" & IvaRetenidoTotal
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If IvaRetenidoParcial <> 0 Then
                                    linea_archivo = linea_archivo & ";" & IvaRetenidoParcial
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If IvaNoRetenido <> 0 Then
                                    linea_archivo = linea_archivo & ";" & IvaNoRetenido
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If MontoLey18211 <> 0 Then
                                    linea_archivo = linea_archivo & ";" & MontoLey18211
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If CreditoConstructoras <> 0 Then
                                    linea_archivo = linea_archivo & ";" & CreditoConstructoras
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If TipoDocReferencia <> "" Then
                                    linea_archivo = linea_archivo & ";" & TipoDocReferencia
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If FolioDocReferencia <> "" Then
                                    linea_archivo = linea_archivo & ";" & FolioDocReferencia
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If DepositoEnvase <> 0 Then
                                    linea_archivo = linea_archivo & ";" & DepositoEnvase
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If MontoNoFacturable <> 0 Then
                                    linea_archivo = linea_archivo & ";" & MontoNoFacturable
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If MontoPeriodo <> 0 Then
                                    linea_archivo = linea_archivo & ";" & MontoPeriodo
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If dblVentaPasajeNa <> 0 Then
                                    linea_archivo = linea_archivo & ";" & dblVentaPasajeNa
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If dblVentaPasajeInter <> 0 Then
                                    linea_archivo = linea_archivo & ";" & dblVentaPasajeInter
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If NumeroIdReceptor <> "" Then
                                    linea_archivo = linea_archivo & ";" & NumeroIdReceptor
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If Nacionalidad <> "" Then
                                    linea_archivo = linea_archivo & ";" & Nacionalidad
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If IndicadorServicio <> "" Then
                                    linea_archivo = linea_archivo & ";" & IndicadorServicio
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If IndicadorSinCosto <> "" Then
                                    linea_archivo = linea_archivo & ";" & IndicadorSinCosto
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If rutliquidador <> "" Then
                                    linea_archivo = linea_archivo & ";" & rutliquidador
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If TotalValorNetos <> 0 Then
                                    linea_archivo = linea_archivo & ";" & TotalValorNetos
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If TotalValorExentos <> 0 Then
                                    linea_archivo = linea_archivo & ";" & TotalValorExentos
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If TotaValorIva <> 0 Then
                                    linea_archivo = linea_archivo & ";" & TotaValorIva
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If CodigoSucursalSII <> "" Then
                                    linea_archivo = linea_archivo & ";" & CodigoSucursalSII
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If contraparte <> "" Then
                                    linea_archivo = linea_archivo & ";" & contraparte
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If
                                If gencontraparte <> "" Then
                                    linea_archivo = linea_archivo & ";" & gencontraparte
                                Else
                                    linea_archivo = linea_archivo & ";"
                                End If

                                linea_archivo = linea_archivo & ";" & MontoTotal

                                ''''''''''''''''Archivo''''''''''
                                If Anuladas = "A" Then 'Se imprimen facturas anuladadas
                                    ' For a voided document, each qualifying tax still writes a
                                    ' line, and each of those is the same bare voided line as the
                                    ' main one.
                                    linea_archivo = ""
                                    TipoDoc = dttVentas.Rows(i)("CodSII").ToString()
                                    nFolio = dttVentas.Rows(i)("numero").ToString()
                                    linea_archivo = TipoDoc & ";" & nFolio & ";;;;;A;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;"
                                End If

                                ' Extra lines are written right after their main line, so all
                                ' lines of one document stay together in the file.
                                objStream.WriteLine(linea_archivo)
                            End If
                        End If
                    Next
                End If
            Next

            ' Closing flushes the stream. It happens only after every row is written, so an
            ' exception mid-loop leaves the lines written so far, which the outer Catch then
            ' closes.
            objStream.Close()

            ' Requests a full garbage collection once the file work is done.
            GC.Collect()
            ' This is reached only after the file is closed, so on failure sMsgVentas keeps its
            ' earlier value.
            sMsgVentas = sPathArchivo

            ' This message is shown only on the success path, just before True is returned.
            App.StatusBar.SetText("Fin del Proceso generacion formulario 3328.......", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success)
            Return (True)


        Catch ex As System.Exception

            ' Any error after the file is opened, including bad data in a row, ends here with
            ' False and no message.
            If objStream IsNot Nothing Then objStream.Close()
            ' The caller sees only False here. Unlike the file-creation failure above, this path
            ' puts no status bar message up.
            Return (False)
        End Try
    End Function

#End Region

End Class
