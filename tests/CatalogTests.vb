Imports System.Diagnostics
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports SAP_Libros_50

''' <summary>
''' "Crear y Verificar Tablas" on an empty company database: the add-on's user tables and fields, and
''' the text of every view and procedure held in frmVistas / frmVistasHANA sent through the DI API.
''' </summary>
Public Class CatalogTests

    <Fact>
    Public Sub SqlServerGetsTablesFieldsViewsAndProcedures()
        Dim output = AddOn.Current.Type("menu frmsplash", "click frmsplash cmdOK", "")
        AddOn.Current.Type("click frmsplash cmdOK")
        AssertInstalled(output, New frmVistas(), Function(t) t)
    End Sub

    <Fact>
    Public Sub HanaGetsTablesFieldsViewsAndProceduresInItsSchema()
        Dim start As New ProcessStartInfo("mono", "SAPLibros50.exe conn") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        start.EnvironmentVariables("SBO_DBSERVERTYPE") = "HANA"
        start.EnvironmentVariables("SBO_COMPANYDB") = "LIBROS"
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim output As String
        Using child = Process.Start(start)
            child.StandardInput.Write("menu frmsplash" & vbLf & "click frmsplash cmdOK" & vbLf & vbLf & "quit" & vbLf)
            child.StandardInput.Close()
            output = child.StandardOutput.ReadToEnd()
            Assert.True(child.WaitForExit(60000))
        End Using
        AssertInstalled(output, New frmVistasHANA(), Function(t) t.Replace("BASEDATO", "LIBROS"))
    End Sub

    ''' <summary>
    ''' Every box of the form that holds a script reached the DI API (whitespace aside, and with its
    ''' quotes doubled where it travels inside a literal), after the user tables and fields.
    ''' </summary>
    Private Shared Sub AssertInstalled(ByVal output As String, ByVal scripts As Form, ByVal inSchema As Func(Of String, String))
        Dim sql = AddOn.Statements(output)
        Assert.Equal(15, sql.Where(Function(s) s.StartsWith("ADD UserTablesMD @")).Count())
        Assert.Contains("ADD UserFieldsMD ZIPC1.U_FacMen12 'Factor Diciembre' db_Float st_Percentage", output)
        Assert.Contains("[message] Tablas y Vistas Han sido refrescadas", output)
        Using scripts
            ' The other boxes hold their own name or nothing; OINM_EXX_ROWNUMBER is only tried when
            ' the OINM_EXX_TOP text is refused.
            For Each box In scripts.Controls.OfType(Of RichTextBox)().Where(Function(b) b.Text <> "" AndAlso b.Text <> b.Name AndAlso b.Name <> "OINM_EXX_ROWNUMBER")
                Dim text = Regex.Replace(inSchema(box.Text), "\s+", " ").Trim()
                Assert.True(sql.Any(Function(s) s.Contains(text) OrElse s.Contains(text.Replace("'", "''"))), box.Name & " was not sent")
            Next
        End Using
    End Sub

End Class
