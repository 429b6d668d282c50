' Moves the rows of matrix "mtx" on form "frmmnt3328" to and from a semicolon-delimited text file,
' and builds the About form. The export writes a 40-name header, then one line per row with the
' user data sources V_40 down to V_1 in that order. The import reverses this: it clears the
' matrix, skips the header, puts file field k into V_(40-k) and puts the 1-based row count into
' V_0. Both walk the rows through the same UserDataSources, using GetLineData to pull a row into
' them and, on import, SetLineData to push them back. Each returns True on success and False after
' a failure, with errors shown through App.MessageBox.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Globalization
Imports System.Windows.Forms
Imports System.Xml
Imports System

Partial Public Class Eventos

    ''''' Aquí se genera el archivo plano, antes hay que capturar la ruta y devulebr la carpeta en sPath
    Private Function GrabaArchivo3328(ByVal sPath As String) As Boolean

        ' Starts as True and only the Catch sets it to False, so the caller learns of a failure
        ' through the return value as well as through the message box.
        GrabaArchivo3328 = True
        Dim FSO As New Scripting.FileSystemObject
        Dim FileX As Scripting.TextStream
        Dim oForm As SAPbouiCOM.Form
        Dim i As Integer = 0
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oDs As SAPbouiCOM.UserDataSources
        Dim sLinea As String = ""

        oForm = App.Forms.Item("frmmnt3328")
        oDs = oForm.DataSources.UserDataSources
        oMatrix = oForm.Items.Item("mtx").Specific

        Try
            ' Overwrite is True, so an existing file at sPath is replaced. The third argument,
            ' False, writes ANSI text in the system code page, the same one LeeArchivo3328 reads
            ' with Encoding.Default.
            FileX = FSO.CreateTextFile(sPath, True, False)

            oForm = App.Forms.Item("frmmnt3328")
            oMatrix = oForm.Items.Item("mtx").Specific

            ' The header has 40 names, one per exported column in the order V_40 to V_1, so it
            ' also passes the 40-field check when LeeArchivo3328 reads the file back.
            sLinea = "Tipo Doc;Folio;Rut Contraparte;Tasa Impuesto;Razón Social Contraparte;Fecha Emisión;Anulado[A];Monto Exento;Monto Neto;Monto IVA (Recuperable);IVA Fuera Plazo (Nota Credito);Cod Otro Imp (Con Crédito);Tasa Otro Imp (Con Crédito);Monto Otro Imp (Con Crédito);Monto IVA Propio;Monto IVA Terceros;IVA Retenido Total;IVA Retenido Parcial;IVA No Retenido;Ley 18211;Credito Constructoras;Tipo Doc Referencia;Folio Documento Referencia;Depósito por Envase;Monto No Facturable;Monto Periodo;Venta Pasaje Nacional;Venta Pasaje Internacional;Numero Id Receptor Extranjero;Nacionalidad;Indicador de Servicio;Indicador sin Costo;Rut Liquidador;Valor Neto Comisiones;Valor Comisiones Exentos;Valor IVA Comisiones;Codigo sucursal SII;Numero Interno;Emisor/Receptor;Monto Total"
            FileX.WriteLine(sLinea)

            With oMatrix

                ' Matrix rows are 1-based; with RowCount 0 only the header is written.
                For i = 1 To .RowCount Step 1

                    ' Copies row i's cell values into the bound user data sources, which the next
                    ' line reads.
                    .GetLineData(i)
                    ' Columns go out from V_40 down to V_1, so Tipo Doc is V_40 and Monto Total is
                    ' V_1; V_0, which the import fills with the row number, is not written. Values
                    ' are joined unchanged, so a value holding a semicolon adds a field and that
                    ' line no longer splits into 40 on import.
                    sLinea = oDs.Item("V_40").Value & ";" & oDs.Item("V_39").Value & ";" & oDs.Item("V_38").Value & ";" & _
                            oDs.Item("V_37").Value & ";" & oDs.Item("V_36").Value & ";" & oDs.Item("V_35").Value & ";" & _
                            oDs.Item("V_34").Value & ";" & oDs.Item("V_33").Value & ";" & oDs.Item("V_32").Value & ";" & _
                            oDs.Item("V_31").Value & ";" & oDs.Item("V_30").Value & ";" & oDs.Item("V_29").Value & ";" & _
                            oDs.Item("V_28").Value & ";" & oDs.Item("V_27").Value & ";" & oDs.Item("V_26").Value & ";" & _
                            oDs.Item("V_25").Value & ";" & oDs.Item("V_24").Value & ";" & oDs.Item("V_23").Value & ";" & _
                            oDs.Item("V_22").Value & ";" & oDs.Item("V_21").Value & ";" & oDs.Item("V_20").Value & ";" & _
                            oDs.Item("V_19").Value & ";" & oDs.Item("V_18").Value & ";" & oDs.Item("V_17").Value & ";" & _
                            oDs.Item("V_16").Value & ";" & oDs.Item("V_15").Value & ";" & oDs.Item("V_14").Value & ";" & _
                            oDs.Item("V_13").Value & ";" & oDs.Item("V_12").Value & ";" & oDs.Item("V_11").Value & ";" & _
                            oDs.Item("V_10").Value & ";" & oDs.Item("V_9").Value & ";" & oDs.Item("V_8").Value & ";" & _
                            oDs.Item("V_7").Value & ";" & oDs.Item("V_6").Value & ";" & oDs.Item("V_5").Value & ";" & _
                            oDs.Item("V_4").Value & ";" & oDs.Item("V_3").Value & ";" & oDs.Item("V_2").Value & ";" & oDs.Item("V_1").Value

                    FileX.WriteLine(sLinea)


                Next

            End With

            ' Closing flushes the text to disk before the function returns True.
            FileX.Close()

        Catch ex As Exception
            ' FileX stays Nothing when CreateTextFile itself threw, so the check avoids a second
            ' exception inside the handler.
            If Not FileX Is Nothing Then FileX.Close()
            App.MessageBox(ex.Message)
            GrabaArchivo3328 = False
        End Try
    End Function

    Private Function LeeArchivo3328(ByVal sPath As String) As Boolean
        LeeArchivo3328 = True
        Dim oReader As IO.StreamReader
        Dim linea As String = ""
        Dim split As String()
        Dim lineas As Integer = 0
        Dim li As Integer = 0

        ' Opened before the Try, so a missing or locked file throws to the caller instead of
        ' reaching the message box below.
        oReader = New System.IO.StreamReader(sPath, System.Text.Encoding.Default)


        Dim str0, str1, str2, str3, str4, str5, str6, str7, str8, str9, str10, str11, str12, str13, str14, str15, str16, str17, str18, str19, str20, str21 As String
        Dim str22, str23, str24, str25, str26, str27, str28, str29, str30, str31, str32, str33, str34, str35, str36, str37, str38, str39, str40 As String

        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oDs As SAPbouiCOM.UserDataSources

        oForm = App.Forms.Item("frmmnt3328")
        oDs = oForm.DataSources.UserDataSources
        oMatrix = oForm.Items.Item("mtx").Specific

        ' Existing rows are dropped before reading, so an import replaces rather than appends, and
        ' a read that stops early leaves only the rows read up to that point.
        oMatrix.Clear()

        Try
            ' li is the next matrix row to fill and also the number stored in V_0; lineas counts
            ' every line read, header included.
            li = 1
            Do
                linea = oReader.ReadLine

                If Not linea Is Nothing Then
                    ' Splitting on ';' alone means an empty line yields a single field.
                    split = linea.Split(New [Char]() {";"c})
                    ' Every line, header included, must have exactly 40 fields. The first line
                    ' that does not ends the read with False while the rows already added stay,
                    ' and an empty line, such as a trailing blank one, is such a line.
                    If split.Length <> 40 Then
                        LeeArchivo3328 = False
                        Exit Do
                    End If

                    ' The first line (lineas = 0) is the header, which is only checked for its
                    ' field count.
                    If lineas > 0 Then

                        str40 = li.ToString

                        str0 = split.GetValue(0)
                        str1 = split.GetValue(1)
                        str2 = split.GetValue(2)
                        str3 = split.GetValue(3)
                        str4 = split.GetValue(4)
                        str5 = split.GetValue(5)
                        str6 = split.GetValue(6)
                        str7 = split.GetValue(7)
                        str8 = split.GetValue(8)
                        str9 = split.GetValue(9)
                        str10 = split.GetValue(10)
                        str11 = split.GetValue(11)
                        str12 = split.GetValue(12)
                        str13 = split.GetValue(13)
                        str14 = split.GetValue(14)
                        str15 = split.GetValue(15)
                        str16 = split.GetValue(16)
                        str17 = split.GetValue(17)
                        str18 = split.GetValue(18)
                        str19 = split.GetValue(19)
                        str20 = split.GetValue(20)
                        str21 = split.GetValue(21)
                        str22 = split.GetValue(22)
                        str23 = split.GetValue(23)
                        str24 = split.GetValue(24)
                        str25 = split.GetValue(25)
                        str26 = split.GetValue(26)
                        str27 = split.GetValue(27)
                        str28 = split.GetValue(28)
                        str29 = split.GetValue(29)
                        str30 = split.GetValue(30)
                        str31 = split.GetValue(31)
                        str32 = split.GetValue(32)
                        str33 = split.GetValue(33)
                        str34 = split.GetValue(34)
                        str35 = split.GetValue(35)
                        str36 = split.GetValue(36)
                        str37 = split.GetValue(37)
                        str38 = split.GetValue(38)
                        str39 = split.GetValue(39)

                        ' AddRow appends one empty row, which is row li because the matrix was
                        ' cleared and rows are added in order. GetLineData then loads that row
                        ' into the data sources before they are overwritten.
                        oMatrix.AddRow(1)
                        oMatrix.GetLineData(li)

                        ' File field k goes to V_(40-k), the reverse of the export order. For
                        ' example, field 0 goes to V_40, field 39 goes to V_1, and V_0 gets the
                        ' counter, so the third data line gets "3".
                        oDs.Item("V_40").Value = str0
                        oDs.Item("V_39").Value = str1
                        oDs.Item("V_38").Value = str2
                        oDs.Item("V_37").Value = str3
                        oDs.Item("V_36").Value = str4
                        oDs.Item("V_35").Value = str5
                        oDs.Item("V_34").Value = str6
                        oDs.Item("V_33").Value = str7
                        oDs.Item("V_32").Value = str8
                        oDs.Item("V_31").Value = str9
                        oDs.Item("V_30").Value = str10
                        oDs.Item("V_29").Value = str11
                        oDs.Item("V_28").Value = str12
                        oDs.Item("V_27").Value = str13
                        oDs.Item("V_26").Value = str14
                        oDs.Item("V_25").Value = str15
                        oDs.Item("V_24").Value = str16
                        oDs.Item("V_23").Value = str17
                        oDs.Item("V_22").Value = str18
                        oDs.Item("V_21").Value = str19
                        oDs.Item("V_20").Value = str20
                        oDs.Item("V_19").Value = str21
                        oDs.Item("V_18").Value = str22
                        oDs.Item("V_17").Value = str23
                        oDs.Item("V_16").Value = str24
                        oDs.Item("V_15").Value = str25
                        oDs.Item("V_14").Value = str26
                        oDs.Item("V_13").Value = str27
                        oDs.Item("V_12").Value = str28
                        oDs.Item("V_11").Value = str29
                        oDs.Item("V_10").Value = str30
                        oDs.Item("V_9").Value = str31
                        oDs.Item("V_8").Value = str32
                        oDs.Item("V_7").Value = str33
                        oDs.Item("V_6").Value = str34
                        oDs.Item("V_5").Value = str35
                        oDs.Item("V_4").Value = str36
                        oDs.Item("V_3").Value = str37
                        oDs.Item("V_2").Value = str38
                        oDs.Item("V_1").Value = str39
                        oDs.Item("V_0").Value = str40

                        ' Writes the data source values back into row li; without it the
                        ' assignments above would not reach the matrix.
                        oMatrix.SetLineData(li)


                        li += 1
                    End If

                    lineas += 1


                End If

            Loop While Not linea Is Nothing


            ' Also reached after Exit Do, so the reader is closed when a field-count check fails
            ' as well.
            oReader.Close()

        Catch ex As Exception
            oReader.Close()
            App.MessageBox(ex.Message)
            ' Returns False; any rows added before the exception stay in the matrix.
            Return False
        End Try
    End Function


    Private Sub VerificaUsuario()

        Try

        Catch ex As Exception
            App.MessageBox("No es posible Ejecutar Opción" & vbCrLf & ex.Message)
            Exit Sub
        End Try


    End Sub

    Private Sub Abrir_Acercade()
        Dim xmlDoc As New XmlDocument
        Dim sPath As String
        Dim Oform As SAPbouiCOM.Form
        Dim oItem As SAPbouiCOM.Item
        Dim oStatic As SAPbouiCOM.IStaticText
        Dim oFormato As Globalization.DateTimeFormatInfo

        ' The form definition is read from frmAcercade.srf in the executable's folder. Load is
        ' outside the Try, so a missing or malformed file throws to the caller.
        sPath = System.Windows.Forms.Application.StartupPath & "\frmAcercade.srf"
        xmlDoc.Load(sPath)

        Try
            Try
                ' LoadBatchActions creates the form from the XML; if it throws, the method ends
                ' with no message and nothing below runs.
                App.LoadBatchActions(xmlDoc.InnerXml)

            Catch ex As Exception

                Exit Sub
            End Try

            Oform = App.Forms.Item("frmAcercade")

            oItem = Oform.Items.Item("lbl1")
            oStatic = oItem.Specific
            ' An item's ForeColor takes a Win32 color integer, hence ToWin32 on the .NET color.
            oItem.ForeColor = System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.DarkBlue)

            oItem = Oform.Items.Item("lbl2")
            oStatic = oItem.Specific
            oItem.ForeColor = System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.DarkBlue)

            oItem = Oform.Items.Item("lbl3")
            oStatic = oItem.Specific
            oItem.ForeColor = System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.DarkBlue)

            oItem = Oform.Items.Item("lblcopy")
            oStatic = oItem.Specific

            oItem = Oform.Items.Item("lblfecha")
            oStatic = oItem.Specific
            oStatic.Caption = FechaRelease

            oItem = Oform.Items.Item("lblVersion")
            oStatic = oItem.Specific
            oStatic.Caption = Version

            oItem = Oform.Items.Item("lblpais")
            oStatic = oItem.Specific
            ' Country, short date pattern and date separator all come from the process's current
            ' culture and are shown after a leading ": ".
            oStatic.Caption = ": " & RegionInfo.CurrentRegion.DisplayName

            oItem = Oform.Items.Item("lblformato")
            oStatic = oItem.Specific
            oFormato = DateTimeFormatInfo.CurrentInfo
            oStatic.Caption = ": " & oFormato.ShortDatePattern

            oItem = Oform.Items.Item("lblsepara")
            oStatic = oItem.Specific
            oStatic.Caption = ": ( " & oFormato.DateSeparator & " )"

            oItem = Oform.Items.Item("piclogo")
            Dim lOgo As SAPbouiCOM.PictureBox
            lOgo = oItem.Specific
            ' The logo bitmap is also taken from the executable's folder.
            lOgo.Picture = System.Windows.Forms.Application.StartupPath & "\logosap.bmp"

            ' The license block of four labels and four value fields is shown and filled from the
            ' gLic globals only when gLigrosFull is True, and hidden otherwise.
            If gLigrosFull = True Then
                Oform.Items.Item("lbl4").Visible = True
                Oform.Items.Item("lbl5").Visible = True
                Oform.Items.Item("lbl6").Visible = True
                Oform.Items.Item("lbl7").Visible = True
                Oform.Items.Item("lblLicNum").Visible = True
                Oform.Items.Item("lblNombre").Visible = True
                Oform.Items.Item("lblDir").Visible = True
                Oform.Items.Item("lblVcto").Visible = True
                oItem = Oform.Items.Item("lbl4")
                oStatic = oItem.Specific
                oStatic.Item.TextStyle = SAPbouiCOM.BoTextStyle.ts_BOLD

                oItem = Oform.Items.Item("lblLicNum")
                oStatic = oItem.Specific
                oStatic.Caption = ": " & gLicNumero

                oItem = Oform.Items.Item("lblNombre")
                oStatic = oItem.Specific
                oStatic.Caption = ": " & gLicNombre & ", Rut : " & gLicRut

                oItem = Oform.Items.Item("lblDir")
                oStatic = oItem.Specific
                oStatic.Caption = gLicDireccion

                oItem = Oform.Items.Item("lblVcto")
                oStatic = oItem.Specific
                oStatic.Caption = ": " & gLicVecto
            Else
                Oform.Items.Item("lbl4").Visible = False
                Oform.Items.Item("lbl5").Visible = False
                Oform.Items.Item("lbl6").Visible = False
                Oform.Items.Item("lbl7").Visible = False
                Oform.Items.Item("lblLicNum").Visible = False
                Oform.Items.Item("lblNombre").Visible = False
                Oform.Items.Item("lblDir").Visible = False
                Oform.Items.Item("lblVcto").Visible = False
            End If


            ' The form is made visible only after every item above has been set.
            Oform.Visible = True

        Catch ex As Exception
            ' Any failure after the form was created shows the error and closes frmAcercade.
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & ex.Message)
            App.Forms.Item("frmAcercade").Close()
        End Try

    End Sub

End Class
