Imports System.IO

''' <summary>The configuration and maintenance menus, with an empty company database behind them.</summary>
Public Class ConfigurationTests

    ''' <summary>
    ''' Each case gives the menu, a text its first query must contain, the message it stops with,
    ''' and the form it leaves open, or "" when the form closes.
    ''' </summary>
    <Theory>
    <InlineData("FrmConfig", "Select * from dbo.[@ZCLA1]", "No Existen Indicadores en B1 para Clasificación de Documentos.", "")>
    <InlineData("frmtaxmnt", "Select * from dbo.[@ZCON1] WHERE U_Clave = '1'", "Falta Configuración. Verifique ...", "")>
    <InlineData("frmfolmnt", "Select * from dbo.[@ZCON1] WHERE U_Clave = '1'", "Falta Configuración. Verifique ...", "")>
    <InlineData("frmdsfmnt", "Select * from dbo.[@ZCON1] WHERE U_Clave = '1'", "Falta Configuración. Verifique ...", "")>
    <InlineData("frmbodmnt", "Select * from dbo.[@ZWHS1]", "No Existen Bodegas definidas", "frmbodmnt")>
    <InlineData("frmclamnt", "Select * from dbo.[@ZCLA1]", "No Existen Indicadores definidos", "frmclamnt")>
    <InlineData("frmnulmnt", "U_LvBodFg = 'Y'", "No Existen Prefijos Asignados a Bodegas", "")>
    Public Sub MaintenanceWithoutCompanyDataStopsAtItsOwnMessage(ByVal menu As String, ByVal query As String, ByVal message As String, ByVal formLeft As String)
        ' An empty line follows the menu in the input; these tests add one wherever a message is
        ' expected.
        Dim output = AddOn.Current.Type("menu " & menu, "")
        ' The query is searched for among the statements sent, not just anywhere in the output
        ' text.
        Assert.Contains(AddOn.Statements(output), Function(s) s.Contains(query))
        Assert.Contains("[message] " & message, output)
        If formLeft <> "" Then
            ' The form stays with nothing to save: its button is disabled.
            Assert.Contains("cmdOK [button] ""Actualizar"" (disabled)", AddOn.Current.Type("show " & formLeft))
            AddOn.Current.Type("close " & formLeft)
        End If
        ' The form list is compared without regard to case, because FrmConfig's menu uid is
        ' capitalised.
        Assert.DoesNotContain(menu, AddOn.Current.Type("forms"), StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub IPCFactorsOfANewYearAreInserted()
        AddOn.Current.Type("menu frmIPCmnt")
        ' Only January and December are typed. The remaining month fields keep the 0 the form
        ' starts with.
        Dim output = AddOn.Current.Type("set frmIPCmnt txtano 2023", "set frmIPCmnt txtene 1.5", "set frmIPCmnt txtdic 2.25", "click frmIPCmnt cmdOK")
        Dim sql = AddOn.Statements(output)
        ' The year is looked up first, and an insert follows because 2023 is not there yet.
        Assert.Contains(sql, Function(s) s.Contains("from dbo.[@ZIPC1] WHERE U_ano = 2023"))
        ' The values travel inside a literal, so their quotes are doubled, as in ''1.5''. The
        ' untyped months are stored as ''0''.
        Assert.Contains(sql, Function(s) s.Contains("INSERT INTO [@ZIPC1]") AndAlso s.Contains("VALUES (2023, 2023, 2023, ''0'' , ''0'' , ''0'' , ''0'' , ''1.5'' ,") AndAlso s.Contains(", ''2.25'' )"))
        Assert.Contains("[status Success] (1) Registro(s) Insertado(s)", output)
        ' After a successful insert the form clears itself, so January shows 0 again.
        Assert.Contains("txtene [edit] = ""0""", AddOn.Current.Type("show frmIPCmnt"))
        AddOn.Current.Type("close frmIPCmnt")
    End Sub

    <Fact>
    Public Sub IPCRefusesAYearThatIsNotANumber()
        AddOn.Current.Type("menu frmIPCmnt")
        ' "2O23" has a letter O. The year is refused as soon as it is entered, before any
        ' statement is sent.
        Dim output = AddOn.Current.Type("set frmIPCmnt txtano 2O23", "")
        Assert.Contains("[message] Error en Año ingresado, favor reingresar.", output)
        Assert.Empty(AddOn.Statements(output))
        AddOn.Current.Type("close frmIPCmnt")
    End Sub

    <Fact>
    Public Sub AboutShowsTheVersionAndNoLicenceData()
        Dim shown = AddOn.Current.Type("menu frmAcercade", "show frmAcercade")
        Assert.Contains("lblVersion [static] "": 920.104.33""", shown)
        ' The licence number label is hidden rather than filled in.
        Assert.Contains("lblLicNum [static] (hidden)", shown)
        AddOn.Current.Type("close frmAcercade")
    End Sub

    <Fact>
    Public Sub TaxColumnNamesRefuseTheListedCharactersAnywhere()
        ' The underscore is accepted. A dot is refused both in the middle and at the start of the
        ' name.
        Assert.Equal({True, False, False}, {"IVA_1", "IVA.1", ".IVA"}.Select(Function(n) CBool(BookDesk.Routine("valida_nombre_columna", n))))
    End Sub

    <Fact>
    Public Sub SIICodesReplaceTheStoredOnes()
        AddOn.Current.Type("menu SBOFrmAsigSII")
        Dim output = AddOn.Current.Type("cell SBOFrmAsigSII mtx col1 1 V", "cell SBOFrmAsigSII mtx col2 1 33", "cell SBOFrmAsigSII mtx col3 1 ""Factura electrónica""",
                                        "cell SBOFrmAsigSII mtx col4 1 IE", "click SBOFrmAsigSII btnAct")
        Dim sql = AddOn.Statements(output)
        ' The stored codes are deleted first, and the typed rows are then inserted from a select
        ' in the second statement.
        Assert.Equal("delete from dbo.[@ZOIDCSII]", sql(0))
        Assert.Contains("''V'', ''33'', ''Factura electrónica'', ''IE'' from dbo.[@ZOIDCSII]", sql(1))
        Assert.Contains("[status Success] Operacion exitosa...", output)
        ' A second click with nothing pending only closes the form.
        Assert.Contains("[form] closed SBOFrmAsigSII", AddOn.Current.Type("click SBOFrmAsigSII btnAct"))
        ' A type chosen from its list, with nothing typed, is an edit too: the button saves.
        output = AddOn.Current.Type("menu SBOFrmAsigSII", "cell SBOFrmAsigSII mtx col1 1 C", "click SBOFrmAsigSII btnAct")
        ' Choosing a type from its list, with no typed cell, still leads to the delete and insert.
        Assert.Contains("delete from dbo.[@ZOIDCSII]", AddOn.Statements(output))
        Assert.Contains("[form] closed SBOFrmAsigSII", AddOn.Current.Type("click SBOFrmAsigSII btnAct"))
    End Sub

    <Fact>
    Public Sub SIILineRemovedByRightClickIsKeptUntilSaved()
        AddOn.Current.Type("menu SBOFrmAsigSII", "cell SBOFrmAsigSII mtx col2 1 33")
        ' The right-click on row 1 followed by DelLine leaves the matrix with no rows, while
        ' nothing has been sent yet.
        Assert.Contains("mtx [matrix] 0 rows", AddOn.Current.Type("rightclick SBOFrmAsigSII mtx col0 1", "menu DelLine", "show SBOFrmAsigSII"))
        ' Closing with edits pending asks first: Cancel keeps the form, Yes saves and closes.
        Dim output = AddOn.Current.Type("close SBOFrmAsigSII", "3")
        Assert.Contains("[message] ¿Desea grabar las modificaciones?", output)
        Assert.DoesNotContain("[form] closed", output)
        output = AddOn.Current.Type("close SBOFrmAsigSII", "1")
        ' With no rows left, answering "1" (Yes) sends only the delete.
        Assert.Equal("delete from dbo.[@ZOIDCSII]", AddOn.Statements(output).Single())
        Assert.Contains("[form] closed SBOFrmAsigSII", output)
    End Sub

    <Theory>
    <InlineData("frmmnt3327")>
    <InlineData("frmmnt3328")>
    Public Sub DeclarationFileIsNotWrittenWithoutLines(ByVal form As String)
        ' A fresh file name under the temp folder makes sure no earlier run left a file behind.
        Dim target = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".csv")
        Dim output = AddOn.Current.Type("menu " & form, "set " & form & " txtruta " & target, "click " & form & " btngrabar", "")
        Assert.Contains("[message] No se informan registros para grabar", output)
        ' The save is refused before the file is created.
        Assert.False(File.Exists(target))
        AddOn.Current.Type("close " & form)
    End Sub

    <Fact>
    Public Sub File3327IsReadALineAddedAndWrittenBack()
        Dim lines = Declaration("dj3327.csv", 29)
        ' A right-click on row 1 followed by AddLineLL appends an empty line. The save is then
        ' confirmed and the form closed.
        Dim output = AddOn.Current.Type("rightclick frmmnt3327 mtx V_-1 1", "menu AddLineLL", "click frmmnt3327 btngrabar", "", "close frmmnt3327")
        Assert.Contains("[message] Operacion exitosa", output)
        ' The file written back has three lines: the form's own header, not the "Campo" header it
        ' read, then the read line unchanged, then the added line.
        Dim written = File.ReadAllLines(lines(0), Text.Encoding.Default)
        Assert.Equal(3, written.Length)
        Assert.StartsWith("Tipo Doc;Folio;Rut Contraparte;", written(0))
        Assert.Equal(lines(2), written(1))
    End Sub

    <Fact>
    Public Sub File3328IsReadLinesAddedAndRemovedAndWrittenBack()
        Dim lines = Declaration("dj3328.csv", 40)
        ' AddLineLL2 brings the matrix from the one line read to two.
        Assert.Contains("mtx [matrix] 2 rows", AddOn.Current.Type("rightclick frmmnt3328 mtx V_0 1", "menu AddLineLL2", "show frmmnt3328"))
        Dim output = AddOn.Current.Type("rightclick frmmnt3328 mtx V_0 2", "menu DelLineLL2", "click frmmnt3328 btngrabar", "", "close frmmnt3328")
        Assert.Contains("[message] Operacion exitosa", output)
        ' The whole file must be the form's 40-column header followed by the original line.
        Assert.Equal({"Tipo Doc;Folio;Rut Contraparte;Tasa Impuesto;Razón Social Contraparte;Fecha Emisión;Anulado[A];Monto Exento;Monto Neto;Monto IVA (Recuperable);IVA Fuera Plazo (Nota Credito);Cod Otro Imp (Con Crédito);Tasa Otro Imp (Con Crédito);Monto Otro Imp (Con Crédito);Monto IVA Propio;Monto IVA Terceros;IVA Retenido Total;IVA Retenido Parcial;IVA No Retenido;Ley 18211;Credito Constructoras;Tipo Doc Referencia;Folio Documento Referencia;Depósito por Envase;Monto No Facturable;Monto Periodo;Venta Pasaje Nacional;Venta Pasaje Internacional;Numero Id Receptor Extranjero;Nacionalidad;Indicador de Servicio;Indicador sin Costo;Rut Liquidador;Valor Neto Comisiones;Valor Comisiones Exentos;Valor IVA Comisiones;Codigo sucursal SII;Numero Interno;Emisor/Receptor;Monto Total", lines(2)},
                     File.ReadAllLines(lines(0), Text.Encoding.Default))
    End Sub

    <Fact>
    Public Sub SearchWithoutItsDefinitionIsRefused()
        Dim output = AddOn.Current.Type("menu frmfacmnt", "click frmfacmnt cmdmon", "")
        ' The search named CODMON1 is looked up first. The empty company has no definition for it,
        ' so no search form opens.
        Assert.Contains(AddOn.Statements(output), Function(s) s.Contains("[@ZSCH1] where U_nombre = 'CODMON1'"))
        Assert.Contains("[message] No Existe búsqueda", output)
        Assert.DoesNotContain("frmsrch", AddOn.Current.Type("forms"))
        AddOn.Current.Type("close frmfacmnt")
    End Sub

    ''' <summary>
    ''' Opens the declaration form of the file name (dj3327 / dj3328) and reads a file of a header and
    ''' one line of the given number of fields through its search button. Returns the path, the
    ''' header and the line.
    ''' </summary>
    Private Function Declaration(ByVal name As String, ByVal fields As Integer) As String()
        ' The form name is built from the file name: "dj3327.csv" gives "3327" from characters 2
        ' to 5, and so "frmmnt3327".
        Dim form = "frmmnt" & name.Substring(2, 4)
        Dim file = Path.Combine(Path.GetTempPath(), name)
        ' The header "Campo 1;…" and the line "v1;…" have the given number of fields; for 29
        ' fields the line ends in "v29".
        Dim header = String.Join(";", Enumerable.Range(1, fields).Select(Function(i) "Campo " & i))
        Dim line = String.Join(";", Enumerable.Range(1, fields).Select(Function(i) "v" & i))
        IO.File.WriteAllLines(file, {header, line}, Text.Encoding.Default)
        Using client As New ClientFileDialog()
            AddOn.Current.Type("menu " & form, "click " & form & " btnbuscar")
            client.Choose(file)
            ' The file is read on the dialog's thread, so the test waits until the form shows the
            ' last field, such as "v29".
            ClientFileDialog.ShownWith(form, "v" & fields)
        End Using
        Return {file, header, line}
    End Function

End Class
