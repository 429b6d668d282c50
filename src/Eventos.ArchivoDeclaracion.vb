' Builds a declaration text file from a DataTable of amounts per RUT and saves it in the
' attachment folder read from the OADP table, or in C:\ when that table has no rows. Each function
' shows progress on the SAP Business One status bar and returns True when the file is written, or
' False when it cannot be created. CrearArchivoASCII writes fixed-width records: a company header,
' a header of fixed fill, one detail record per row with a nonzero IVA amount, a totals record and
' a closing record with the representative's RUT. The two DECLARACION functions write only
' comma-separated detail lines, and the 2006 one writes every row with five more amount columns.
' In all three, a RUT is split at its hyphen into body and check digit.
Partial Public Class Eventos

    ''' <summary>
    ''' Writes the fixed-width file. strhasta must be readable by CDate, and only its year is used;
    ''' strtipod decides whether the header carries the company RUT and folio or zero fill; strrutr
    ''' supplies the closing record.
    ''' </summary>
    Private Function CrearArchivoASCII(ByVal strtipo As String, ByVal strrut As String, ByVal strtipod As String, ByVal strhasta As String, ByVal strfolio As String, ByVal strname As String, ByVal strrutr As String, ByVal dtt As Data.DataTable, ByVal nombre As String) As Boolean
        Dim t As New Scripting.FileSystemObject
        Dim a As Scripting.TextStream
        Dim OADP As Data.DataTable
        Dim ruta, s As String
        ' The totals are Long, so sums beyond the Integer range still add up while writing.
        Dim totdf As Long = 0
        Dim totdt As Long = 0
        Dim totcf As Long = 0
        Dim totct As Long = 0
        Dim cant As Integer = 0

        ' AttachPath is joined straight to nombre, so the stored path needs a trailing separator
        ' for the file to land inside that folder.
        OADP = OBJSCORE.GetUnaTabla("OADP", "")
        If OADP.Rows.Count <> 0 Then
            ruta = OADP.Rows(0).Item("AttachPath").ToString + nombre
        Else
            ruta = "C:\" + nombre
        End If

        Try
            ' The True argument overwrites an existing file of the same name; if creation throws,
            ' the function reports it and returns False before any record is written.
            a = t.CreateTextFile(ruta, True)
        Catch ex As Exception
            App.StatusBar.SetText("Error al Crear el archivo Proceso Abortado...", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            CrearArchivoASCII = False
            Exit Function
        End Try

        ' ENCABEZADO DEL ARCHIVO
        'T = TIPO
        Dim RutEmp As Array

        ' Padding to 12 characters before splitting gives the body its leading zeros, e.g.
        ' "76123456-7" becomes "0076123456-7", which splits into "0076123456" and "7", and
        ' Right(rut1, 8) later gives "76123456"; characters beyond 12 are cut from the left.
        Dim strrut1 = Right("0000000000" & Trim(strrut), 12)
        RutEmp = Split(strrut1, "-", -1, CompareMethod.Text)
        Dim rut1 As String = RutEmp(0)
        ' A company RUT without a hyphen gets "X" as its check digit instead of failing.
        Dim dv1 As String
        If RutEmp.Length = 2 Then
            dv1 = RutEmp(1)
        Else
            dv1 = "X"
        End If

        ' CDate throws on text it cannot read as a date; the year from it goes into the first
        ' header and into every detail and totals record.
        Dim msval = CDate(strhasta)

        s = ""
        s = s + "1"
        s = s + "1"
        s = s + CStr(msval.Year) 'año de envio
        s = s + "3323"
        s = s + "I"
        s = s + Right(rut1, 8) + "00"
        s = s + strtipod 'T = TIPO 

        ' With strtipod "O" the header gets nine zeros, a blank and ten zeros in place of the
        ' company RUT, the "I" flag and the folio.
        If strtipod = "O" Then
            s = s + "000000000"
        Else
            s = s + Right(rut1, 8) + dv1
        End If

        If strtipod = "O" Then
            s = s + " "
        Else
            s = s + "I"
        End If

        If strtipod = "O" Then
            s = s + "0000000000"
        Else
            ' The folio is zero-padded to ten digits, so "123" is written as "0000000123".
            s = s + Right("0000000000" + Trim(strfolio), 10)
        End If

        s = s + "      "

        s = s + Right(rut1, 8) + dv1
        ' Appending 30 spaces and taking the left 30 keeps the name field exactly 30 characters,
        ' cutting longer names.
        s = s + Left(strname & "                              ", 30)
        s = s + Space(30)
        a.WriteLine(s)

        'cabecera sii de libros
        '----------------------------------------------***************--------------------------------------
        s = ""
        ' The second header record holds the same constant content every time, whatever the input.
        s = s + "1"
        s = s + "2"
        s = s + Space(23)
        s = s + "  "
        s = s + "0000"
        s = s + "00000"
        s = s + "000"
        s = s + "00000"
        s = s + Space(73)
        a.WriteLine(s)

        'CUERPO (DETALLE) DEL ARCHIVO 
        s = ""
        Dim TT As SAPbouiCOM.ProgressBar
        Dim xx As Integer
        ' With an empty table the loop below does not run, but the headers, a totals record of
        ' zeros and the closing record are still written.
        xx = dtt.Rows.Count - 1

        TT = App.StatusBar.CreateProgressBar("Agregando Registros ... Espere.", xx, True)
        TT.Text = "Espere ..."
        TT.Value = 1

        For p As Integer = 0 To dtt.Rows.Count - 1 Step 1

            TT.Value = p + 1

            ' A row whose IVA_Compras and IVA_Ventas are both zero writes nothing and leaves the
            ' count and all four totals unchanged.
            If dtt.Rows(p).Item("IVA_Compras") = 0 And dtt.Rows(p).Item("IVA_Ventas") = 0 Then

                s = ""
            Else

                cant += 1

                ' s is empty here because it is reset after each written record, so the record
                ' starts with its type digits.
                s = s + "2"
                s = s + "1"

                s = s + "3323"
                s = s + "I"
                s = s + Right(rut1, 8) + "00"
                s = s + strtipod
                ' Agregue la Anualidad 
                s = s + CStr(msval.Year)

                s = s + Right(rut1, 8) + dv1

                Dim rut As String
                ' The row RUT is padded and split like the company RUT but is not trimmed first.
                rut = Right("0000000000" & dtt.Rows.Item(p).Item("rut").ToString, 12)
                Dim ru As Array
                Dim rutc, dvc As String
                ru = Split(rut, "-", -1, CompareMethod.Text)

                rutc = ru(0)
                If ru.Length = 2 Then
                    dvc = ru(1)
                Else
                    dvc = "X"
                End If

                s = s + Right(rutc, 8) + dvc

                'MONTOS IVA NETO (MERCADERIA INTERNA MAS segun)
                s = s + Format(dtt.Rows.Item(p).Item("IVA_Compras"), "000000000000000")

                s = s + Format(dtt.Rows.Item(p).Item("Retencion_Compras"), "000000000000000")

                s = s + Format(dtt.Rows.Item(p).Item("IVA_Ventas"), "000000000000000")

                ' IMPUESTO ADICIONAL
                s = s + Format(dtt.Rows.Item(p).Item("Retencion_Ventas"), "000000000000000")

                s = s + " "
                s = s + "00000"
                s = s + "000"
                s = s + "00000"
                s = s + Space(3)
                a.WriteLine(s)

                'PROCESOS DE SUMA MontoIva y totales
                totdf = totdf + dtt.Rows(p).Item("IVA_Compras")
                totdt = totdt + dtt.Rows(p).Item("IVA_Ventas")
                totcf = totcf + dtt.Rows(p).Item("Retencion_Ventas")
                totct = totct + dtt.Rows(p).Item("Retencion_Compras")

                s = ""

            End If

        Next

        'pie de pagina SOLO UNO
        '----------------------------------------------***************--------------------------------------
        s = ""
        s = s + "3"
        s = s + "1"
        s = s + "3323"
        s = s + "I"
        s = s + Right(rut1, 8) + "00"
        s = s + CStr(msval.Year)
        s = s + Right(rut1, 8) + dv1
        ' The totals use 18-digit fields, wider than the 15-digit detail amounts.
        s = s + Format((totdf), "000000000000000000")	'MontoIva 
        s = s + Format((totct), "000000000000000000")
        s = s + Format((totdt), "000000000000000000")
        s = s + Format((totcf), "000000000000000000")
        ' cant counts only the detail records actually written, zero-padded to seven digits.
        s = s + Format((cant), "0000000")
        s = s + "00"
        s = s + "00"
        s = s + "0000"

        a.WriteLine(s)

        '----------------------------------------------***************--------------------------------------
        'CABERA EN EL PIE DE LA EMPRESA
        '----------------------------------------------***************--------------------------------------
        Dim rrr As Array
        Dim rutcr, dvcr As String
        ' The representative RUT is padded and split the same way as the company RUT.
        Dim strrutr1 = Right("0000000000" & Trim(strrutr), 12)
        rrr = Split(strrutr1, "-", -1, CompareMethod.Text)
        rutcr = rrr(0)
        ' A representative RUT without a hyphen also gets "X" as its check digit.
        If rrr.Length = 2 Then
            dvcr = rrr(1)
        Else
            dvcr = "X"
        End If
        '----------------------------------------------**********--------------------

        s = ""
        s = s + "3"
        s = s + "2"
        ' The closing record is the type digits, the representative RUT body and check digit, and
        ' 106 spaces of fill.
        s = s + Right(rutcr, 8) + dvcr
        s = s + Space(106)
        a.WriteLine(s)
        '----------------------------------------------***************--------------------------------------

        a.Close()

        ' The progress bar is stopped only after the file is closed, so it stays visible while all
        ' records are written.
        TT.Value = dtt.Rows.Count - 1
        TT.Text = "Fin Carga Archivo ...."
        TT.Stop()


        App.StatusBar.SetText("Generación Exitosa. ESPERE...", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        CrearArchivoASCII = True

    End Function

    ''' <summary>
    ''' Writes comma-separated detail lines with no header or totals; strtipo "1" joins the RUT body
    ''' and check digit with a hyphen, and any other value puts them in separate fields.
    ''' </summary>
    Private Function CrearArchivoDECLARACION(ByVal strtipo As String, ByVal strrut As String, ByVal strtipod As String, ByVal strhasta As String, ByVal strfolio As String, ByVal strname As String, ByVal strrutr As String, ByVal dtt As Data.DataTable, ByVal nombre As String) As Boolean
        Dim t As New Scripting.FileSystemObject
        Dim a As Scripting.TextStream
        Dim OADP As Data.DataTable
        Dim ruta, s As String
        Dim totdf As Long = 0
        Dim totdt As Long = 0
        Dim totcf As Integer = 0
        Dim totct As Integer = 0
        Dim cant As Integer = 0

        OADP = OBJSCORE.GetUnaTabla("OADP", "")
        If OADP.Rows.Count <> 0 Then
            ruta = OADP.Rows(0).Item("AttachPath").ToString + nombre
        Else
            ruta = "C:\" + nombre
        End If

        Try
            a = t.CreateTextFile(ruta, True)
        Catch ex As Exception
            If a IsNot Nothing Then a.Close()
            App.StatusBar.SetText("Error al Crear el archivo Proceso Abortado...", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            CrearArchivoDECLARACION = False
            Exit Function
        End Try

        Dim RutEmp As Array

        Dim strrut1 = Right("0000000000" & Trim(strrut), 12)
        RutEmp = Split(strrut1, "-", -1, CompareMethod.Text)
        Dim rut1 As String = RutEmp(0)
        Dim dv1 As String
        If RutEmp.Length = 2 Then
            dv1 = RutEmp(1)
        Else
            dv1 = "X"
        End If

        s = ""

        ' DoEvents lets the host process pending window messages before the loop starts.
        Application.DoEvents()

        'CUERPO (DETALLE) DEL ARCHIVO 
        s = ""
        Dim TT As SAPbouiCOM.ProgressBar
        Dim xx As Integer
        xx = dtt.Rows.Count - 1

        TT = App.StatusBar.CreateProgressBar("Agregando Registros ... Espere.", xx, True)
        TT.Text = "Espere ..."
        TT.Value = 1

        For p As Integer = 0 To dtt.Rows.Count - 1 Step 1

            TT.Value = p + 1

            ' As in the fixed-width file, rows with both IVA amounts at zero produce no line.
            If dtt.Rows(p).Item("IVA_Compras") = 0 And dtt.Rows(p).Item("IVA_Ventas") = 0 Then

                s = ""

            Else
                cant += 1

                Dim rut As String
                rut = Right("0000000000" & dtt.Rows.Item(p).Item("rut").ToString, 12)
                Dim ru As Array
                Dim rutc, dvc As String
                ru = Split(rut, "-", -1, CompareMethod.Text)
                rutc = ru(0)

                If ru.Length = 2 Then
                    dvc = ru(1)
                Else
                    dvc = "X"
                End If

                ' For row RUT "12345678-9", strtipo "1" gives "12345678-9," and any other value
                ' gives "12345678,9,".
                If strtipo = "1" Then
                    s = s + Right(rutc, 8) + "-" + dvc + ","
                Else
                    s = s + Right(rutc, 8) + "," + dvc + ","
                End If

                'MONTOS IVA NETO (MERCADERIA INTERNA MAS segun)
                s = s + Format(dtt.Rows.Item(p).Item("IVA_Compras"), "000000000000000") + ","

                s = s + Format(dtt.Rows.Item(p).Item("Retencion_Compras"), "000000000000000") + ","

                s = s + Format(dtt.Rows.Item(p).Item("IVA_Ventas"), "000000000000000") + ","

                ' IMPUESTO ADICIONAL
                s = s + Format(dtt.Rows.Item(p).Item("Retencion_Ventas"), "000000000000000") + ","

                a.WriteLine(s)

                'PROCESOS DE SUMA MontoIva y totales
                totdf = totdf + dtt.Rows(p).Item("IVA_Compras")
                totdt = totdt + dtt.Rows(p).Item("IVA_Ventas")

                s = ""

            End If

        Next p

        ' Closing the stream writes the buffered lines to disk before success is reported.
        a.Close()

        TT.Value = dtt.Rows.Count - 1
        TT.Text = "Fin Carga Archivo ...."
        TT.Stop()
        TT = Nothing

        App.StatusBar.SetText("Fin del Proceso.......", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        CrearArchivoDECLARACION = True

    End Function

    ''' <summary>
    ''' Writes comma-separated lines for every row, including rows whose amounts are all zero, with
    ''' five extra amount columns of document and credit figures; strtipo does not change the RUT
    ''' layout here.
    ''' </summary>
    Private Function CrearArchivoDECLARACION2006(ByVal strtipo As String, ByVal strrut As String, ByVal strtipod As String, ByVal strhasta As String, ByVal strfolio As String, ByVal strname As String, ByVal strrutr As String, ByVal dtt As Data.DataTable, ByVal nombre As String) As Boolean
        Dim t As New Scripting.FileSystemObject
        Dim a As Scripting.TextStream
        Dim OADP As Data.DataTable
        Dim ruta, s As String
        Dim totdf As Long = 0
        Dim totdt As Long = 0
        Dim totcf As Integer = 0
        Dim totct As Integer = 0
        Dim cant As Integer = 0

        OADP = OBJSCORE.GetUnaTabla("OADP", "")
        If OADP.Rows.Count <> 0 Then
            ruta = OADP.Rows(0).Item("AttachPath").ToString + nombre
        Else
            ruta = "C:\" + nombre
        End If

        Try
            a = t.CreateTextFile(ruta, True)
        Catch ex As Exception
            If a IsNot Nothing Then a.Close()
            App.StatusBar.SetText("Error al Crear el archivo Proceso Abortado...", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            CrearArchivoDECLARACION2006 = False
            Exit Function
        End Try

        Dim RutEmp As Array

        Dim strrut1 = Right("0000000000" & Trim(strrut), 12)
        RutEmp = Split(strrut1, "-", -1, CompareMethod.Text)
        Dim rut1 As String = RutEmp(0)
        Dim dv1 As String
        If RutEmp.Length = 2 Then
            dv1 = RutEmp(1)
        Else
            dv1 = "X"
        End If

        s = ""

        Application.DoEvents()

        'CUERPO (DETALLE) DEL ARCHIVO 
        s = ""
        Dim TT As SAPbouiCOM.ProgressBar
        Dim xx As Integer
        xx = dtt.Rows.Count - 1

        TT = App.StatusBar.CreateProgressBar("Agregando Registros ... Espere.", xx, True)
        TT.Text = "Espere ..."
        TT.Value = 1

        For p As Integer = 0 To dtt.Rows.Count - 1 Step 1

            TT.Value = p + 1


            ' cant counts every row because there is no zero-amount filter in this variant.
            cant += 1

            Dim rut As String
            rut = Right("0000000000" & dtt.Rows.Item(p).Item("rut").ToString, 12)
            Dim ru As Array
            Dim rutc, dvc As String
            ru = Split(rut, "-", -1, CompareMethod.Text)
            rutc = ru(0)

            If ru.Length = 2 Then
                dvc = ru(1)
            Else
                dvc = "X"
            End If


            ' The body and check digit are always separate fields, e.g. "12345678,9,".
            s = s + Right(rutc, 8) + "," + dvc + ","

            'MONTOS IVA NETO (MERCADERIA INTERNA MAS segun)
            s = s + Format(dtt.Rows.Item(p).Item("IVA_Compras"), "000000000000000") + ","

            s = s + Format(dtt.Rows.Item(p).Item("Retencion_Compras"), "000000000000000") + ","

            ' Purchase figures come first (IVA, retention, document, credit, credit document) and
            ' then the five sales figures in the same pattern, each 15 digits and followed by a
            ' comma.
            s = s + Format(dtt.Rows.Item(p).Item("DocCompras"), "000000000000000") + ","
            s = s + Format(dtt.Rows.Item(p).Item("CreditoCompras"), "000000000000000") + ","
            s = s + Format(dtt.Rows.Item(p).Item("DocCreditoCompras"), "000000000000000") + ","

            s = s + Format(dtt.Rows.Item(p).Item("IVA_Ventas"), "000000000000000") + ","
            s = s + Format(dtt.Rows.Item(p).Item("Retencion_Ventas"), "000000000000000") + ","
            s = s + Format(dtt.Rows.Item(p).Item("DocVentas"), "000000000000000") + ","
            s = s + Format(dtt.Rows.Item(p).Item("CreditoVentas"), "000000000000000") + ","
            s = s + Format(dtt.Rows.Item(p).Item("DocCreditoVtas"), "000000000000000") + ","
            ' Each line ends with a comma followed by a single space.
            s = s + " "

            a.WriteLine(s)

            'PROCESOS DE SUMA MontoIva y totales
            totdf = totdf + dtt.Rows(p).Item("IVA_Compras")
            totdt = totdt + dtt.Rows(p).Item("IVA_Ventas")

            s = ""


        Next p

        a.Close()

        ' After the loop the progress bar is set near its maximum, given its text and stopped, and
        ' then released.
        TT.Value = dtt.Rows.Count - 1
        TT.Text = "Fin Carga Archivo ...."
        TT.Stop()
        TT = Nothing

        ' True is returned only after every row has been written and the file closed.
        App.StatusBar.SetText("Fin del Proceso.......", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        CrearArchivoDECLARACION2006 = True

    End Function

End Class
