Imports SAP_Libros_50

''' <summary>The legal books and reports from their menus, against an empty company database.</summary>
Public Class BookTests

    <Fact>
    Public Sub WithoutLicenceTheLicensedBooksAreAbsentAndRefused()
        For Each uid In {"frmlibBA8", "frmlibBA4", "frmlibDIA", "frmlibMAY", "frmlibKAR", "frmauxCXC", "frmauxCXR", "frmauxPXC", "frmauxPXR", "frmauxMXC"}
            Assert.Contains("[error] Menu - Not found [" & uid & "]", AddOn.Current.Type("menu " & uid))
        Next
        ' The entries of the licensed menu, clicked with no licence file, meet the code's own check.
        Dim libros = Eventos.App1.Menus.Item("MySubLibros").SubMenus
        For Each uid In {"frmlibBA8", "frmlibBA4", "frmlibDIA", "frmlibMAY", "frmauxCXC", "frmauxCXR", "frmauxPXC", "frmauxPXR", "frmauxMXC"}
            libros.Add(uid, uid, SAPbouiCOM.BoMenuType.mt_STRING, -1)
            Try
                Assert.Contains("[message] Verifique su Licencia", AddOn.Current.Type("menu " & uid, ""))
            Finally
                libros.RemoveEx(uid)
            End Try
        Next
        Assert.DoesNotContain("frm", AddOn.Current.Type("forms"))
    End Sub

    <Fact>
    Public Sub BooksThatNeedTheConfigurationStopWithoutIt()
        For Each uid In {"frmlibCOM", "frmlibF29", "frmlibVTA", "frmlibVXB", "frmlibBOL", "frmlibBXB", "frmlibHON", "frmlibH62", "frmlibcer", "frmlibcon"}
            Dim output = AddOn.Current.Type("menu " & uid, "")
            Assert.Contains("DI> Select * from dbo.[@ZCON1] WHERE U_Clave = '1'", output)
            Assert.Contains("[message] Falta Configuración. Verifique ...", output)
        Next
        Assert.DoesNotContain("frm", AddOn.Current.Type("forms"))
    End Sub

End Class
