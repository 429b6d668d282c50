Imports SAP_Libros_50

''' <summary>The add-on starts as the client starts it, and its menu reaches the jobs.</summary>
Public Class StartTests

    <Fact>
    Public Sub WithoutLicenceFileTheBasicMenuIsLoaded()
        Dim menus = AddOn.Current.Type("menus")
        Assert.Contains("MyMenu01 ""Informes Chile"" >", menus)
        Assert.Contains("FrmConfig ""Configuración Modulo""", menus)
        Assert.Contains("frmlibCOM ""Libro de Compras""", menus)
        Assert.DoesNotContain("frmlibBA8", menus)
        Assert.DoesNotContain("frmauxCXC", menus)
    End Sub

    <Fact>
    Public Sub TheLicenceCheckRefusesAMissingLicenceFile()
        Assert.False(New Eventos().VerificaLicenciaOK())
    End Sub

End Class
