' Builds a custom menu tree in the SAP Business One client, then writes the resulting menu XML to
' disk. Agregar_Opciones_Menu does all of the work. It disables menu 43520, adds a top-level popup
' "MyMenu01" under it, adds seven second-level popups under that popup, and then fills each popup
' with string entries whose UniqueIDs identify them. One MenuCreationParams object is reused for
' every entry, so each block has to reset every property it depends on before calling AddEx. The
' gLigrosFull flag adds ten extra entries; at the end the submenus of 43520 are saved to
' Legales.xml next to the executable, and 43520 is enabled again on both the success path and the
' error path.
Imports System.Xml

Partial Public Class Eventos

#Region "Menu de Libros en formato XML"

    ''' <summary>
    ''' Always returns True. The success path jumps to Sub_Menu and the Error_Menu handler falls
    ''' through to it, so a caller cannot use the result to tell whether the menus were built; only
    ''' the status bar error text shows a failure. Errors raised before On Error is set, just before
    ''' the first AddEx, are not caught here and propagate to the caller.
    ''' </summary>
    Private Function Agregar_Opciones_Menu() As Boolean
        Dim Bar_Stat As SAPbouiCOM.ProgressBar
        ' Maximum value of the progress bar. The bar starts at 1 and is advanced by one after most
        ' AddEx calls, so how far it moves depends on how many entries are added, and that number
        ' changes with gLigrosFull.
        Dim Num_Bar As Integer = 43
        ' The bar appears in the client status bar and is stopped on both exit paths, so it does
        ' not stay visible after the method ends.
        Bar_Stat = App.StatusBar.CreateProgressBar("Espere...", Num_Bar, True)
        Bar_Stat.Text = "Espere ..."
        Bar_Stat.Value = 1

        Dim menus As SAPbouiCOM.Menus, _
            oMenuItem As SAPbouiCOM.MenuItem
        Dim oCreationPackage As SAPbouiCOM.MenuCreationParams
        Dim XML_Menus As String
        Dim Pos As Integer = 1
        Dim Sys_Dir As String

        menus = App.Menus
        ' One creation package serves every AddEx call below. Its properties keep their last
        ' values between calls, which is why each block assigns Type, UniqueID, String, Image,
        ' Enabled and Position again.
        oCreationPackage = App.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)
        ' Menu 43520 is the parent of the top-level popup. It is also the menu whose submenus are
        ' exported to Legales.xml at the end.
        oMenuItem = App.Menus.Item("43520")

        ' Startup folder of the running executable with a trailing backslash. It is used to find
        ' bandera.bmp and, later, to place Legales.xml.
        Sys_Dir = System.Windows.Forms.Application.StartupPath & "\"
        Sys_Dir = System.Windows.Forms.Application.StartupPath & "\"

        ' Menu 43520 stays disabled while items are added beneath it. It is enabled again after
        ' the XML has been saved, or at Error_Menu.
        App.Menus.Item("43520").Enabled = False

        ' The top-level entry is a popup so that it can hold the seven second-level popups added
        ' below.
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_POPUP
        oCreationPackage.UniqueID = "MyMenu01"
        oCreationPackage.String = "Informes Chile"
        oCreationPackage.Enabled = True
        ' The image is a file path built from the startup folder; only this top-level entry is
        ' given an image.
        oCreationPackage.Image = Sys_Dir & "bandera.bmp"
        ' Position is derived from the current total menu count. For example, with App.Menus.Count
        ' at 100, the popup is requested at position 104. Every later entry adds one to this
        ' running value rather than restarting for each parent, so positions keep rising through
        ' the whole method: 105 for Configuración, 111 for Acerca de, 112 for Configuración
        ' Modulo, and so on.
        oCreationPackage.Position = App.Menus.Count + 4

        ' The bar goes from 1 to 2 here; once the seven second-level popups are added it reads 9.
        Bar_Stat.Value = Bar_Stat.Value + 1
        ' From here on, any runtime error jumps to Error_Menu, which stops the bar and enables
        ' 43520 again. A failure in any AddEx below therefore skips every later entry and also
        ' skips the XML export.
        On Error GoTo Error_Menu
        ' Adds MyMenu01 beneath 43520 using the values set above.
        oMenuItem.SubMenus.AddEx(oCreationPackage)

        ' The new popup is looked up by its UniqueID so that the next seven popups become its
        ' children. This lookup can only find it after the AddEx above has run.
        oMenuItem = App.Menus.Item("MyMenu01")

        '//----------------------------------------------------------------------
        '//  SubMenu Configuración
        '//----------------------------------------------------------------------
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_POPUP
        ' This UniqueID is the key used further down to fetch this popup again as the parent of
        ' its string entries.
        oCreationPackage.UniqueID = "MySubConfig"
        oCreationPackage.Enabled = True
        oCreationPackage.String = "Configuración"
        ' One past the top-level popup's position, e.g. 105 when MyMenu01 was requested at 104.
        oCreationPackage.Position = oCreationPackage.Position + 1
        ' Clears the image left over in the reused package; without this, the bandera.bmp path set
        ' for MyMenu01 would carry over to this popup.
        oCreationPackage.Image = ""
        Pos = oCreationPackage.Position

        ' Adds the popup to MyMenu01, because oMenuItem still refers to it; all seven popups are
        ' siblings under MyMenu01.
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        '//----------------------------------------------------------------------
        '//  Submenu Maestros
        '//----------------------------------------------------------------------
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_POPUP
        ' Mantener sits one position after Configuración; its seven string entries are added later
        ' under MySubMantener.
        oCreationPackage.UniqueID = "MySubMantener"
        oCreationPackage.Enabled = True
        oCreationPackage.String = "Mantener"
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        '//----------------------------------------------------------------------
        '//  Submenu de Libros
        '//----------------------------------------------------------------------
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_POPUP
        ' Libros popup; the number of entries under it depends on gLigrosFull.
        oCreationPackage.UniqueID = "MySubLibros"
        oCreationPackage.Enabled = True
        oCreationPackage.String = "Libros"
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        '//----------------------------------------------------------------------
        '//  Submenu de Informes
        '//----------------------------------------------------------------------
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_POPUP
        ' Informes popup; it holds four fixed entries and five conditional ones.
        oCreationPackage.UniqueID = "MySubInformes"
        oCreationPackage.Enabled = True
        oCreationPackage.String = "Informes"
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        '//----------------------------------------------------------------------
        '//  SubMenu Procesos
        '//----------------------------------------------------------------------
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_POPUP
        ' Procesos popup, which receives three string entries later.
        oCreationPackage.UniqueID = "MySubProcesos"
        oCreationPackage.Enabled = True
        oCreationPackage.String = "Proceso L.I.B."
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        '//----------------------------------------------------------------------
        '//  SubMenu Corrección Monetaria
        '//----------------------------------------------------------------------
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_POPUP
        ' Corrección Monetaria popup, the largest branch, with thirteen entries added later.
        oCreationPackage.UniqueID = "MySubCorreccion"
        oCreationPackage.Enabled = True
        oCreationPackage.String = "Proceso Corrección Monetaria"
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        '//----------------------------------------------------------------------
        '//  Submenu Acerca de ...
        '//----------------------------------------------------------------------
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_POPUP
        ' Last of the seven siblings, so its position is the highest among them; the level-two
        ' entries continue counting from this value.
        oCreationPackage.UniqueID = "MySubAcerca"
        oCreationPackage.Enabled = True
        oCreationPackage.String = "Acerca de Localización"
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        ' From here all seven popups exist, so the level-two blocks below can fetch each one by
        ' its UniqueID.
        Bar_Stat.Value = Bar_Stat.Value + 1

        '//---------------------------------------------------------------------------------------
        '//  Menus y Submenus nivel 2 de la rama Configuración
        '//---------------------------------------------------------------------------------------
        oMenuItem = App.Menus.Item("MySubConfig")

        ' Position continues from the Acerca de popup's value rather than starting over for the
        ' new parent.
        oCreationPackage.Position = oCreationPackage.Position + 1
        ' From here every entry is a plain string item. Type stays mt_STRING for the rest of the
        ' method, although each block still sets it.
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        ' The UniqueID is the identifier the client reports when the user picks this entry, so
        ' code that reacts to the choice must match this exact text.
        oCreationPackage.UniqueID = "FrmConfig"
        oCreationPackage.String = "Configuración Modulo"
        oCreationPackage.Image = ""
        oCreationPackage.Enabled = True
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        '//---------------------------------------------------------------------------------------
        '//  Menus y Submenus nivel 2 de la rama Mantener
        '//---------------------------------------------------------------------------------------
        oMenuItem = App.Menus.Item("MySubMantener")
        ' Mantener branch: seven string entries. Each block fetches MySubMantener again before
        ' adding, and every lookup returns the same popup.
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmtaxmnt"
        oCreationPackage.String = "Códigos de Impuestos"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        ' Fetching the parent again in each block keeps the block independent of oMenuItem's
        ' earlier value, so blocks can be reordered within a branch.
        oMenuItem = App.Menus.Item("MySubMantener")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmbodmnt"
        oCreationPackage.String = "Asignación Bodegas"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubMantener")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmfolmnt"
        oCreationPackage.String = "Asignación Folios / Bodegas"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubMantener")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmclamnt"
        oCreationPackage.String = "Clasificación F29"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubMantener")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmdsfmnt"
        oCreationPackage.String = "Mantener Docums sin Folio"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubMantener")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmnulmnt"
        oCreationPackage.String = "Documentos Nulos"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubMantener")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmIPCmnt"
        oCreationPackage.String = "Factores de I.P.C."
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        '//---------------------------------------------------------------------------------------
        '//  Menus y Submenus nivel 2 de la rama Libros
        '//---------------------------------------------------------------------------------------
        oMenuItem = App.Menus.Item("MySubLibros")
        ' Libros branch: eight entries are always added, five more only when gLigrosFull is True,
        ' and the 3323 entry comes last.
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlibCOM"
        oCreationPackage.String = "Libro de Compras"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubLibros")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlibF29"
        oCreationPackage.String = "Libro de Compras (F29)"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubLibros")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlibVTA"
        oCreationPackage.String = "Libro de Ventas"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubLibros")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlibVXB"
        oCreationPackage.String = "Libro de Ventas por Bodega"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubLibros")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlibBOL"
        oCreationPackage.String = "Libro de Boletas"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubLibros")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlibBXB"
        oCreationPackage.String = "Libro de Boletas por Bodega"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubLibros")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlibHON"
        oCreationPackage.String = "Libro de Honorarios"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubLibros")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlibH62"
        oCreationPackage.String = "Libro de Honorarios (H62)"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        ' When gLigrosFull is False, these five entries are never created and the running Position
        ' is five lower for every later entry. With a start of 104, the 3323 entry is requested at
        ' 133 when the flag is True and at 128 when it is False.
        If gLigrosFull Then
            oMenuItem = App.Menus.Item("MySubLibros")
            oCreationPackage.Enabled = True
            oCreationPackage.Position = oCreationPackage.Position + 1
            oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
            oCreationPackage.UniqueID = "frmlibBA8"
            oCreationPackage.String = "Balance General 8 Columnas"
            oCreationPackage.Image = ""
            oMenuItem.SubMenus.AddEx(oCreationPackage)
            Bar_Stat.Value = Bar_Stat.Value + 1

            oMenuItem = App.Menus.Item("MySubLibros")
            oCreationPackage.Enabled = True
            oCreationPackage.Position = oCreationPackage.Position + 1
            oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
            oCreationPackage.UniqueID = "frmlibBA4"
            oCreationPackage.String = "Balance Comprobación 4 Columnas"
            oCreationPackage.Image = ""
            oMenuItem.SubMenus.AddEx(oCreationPackage)
            Bar_Stat.Value = Bar_Stat.Value + 1

            oMenuItem = App.Menus.Item("MySubLibros")
            oCreationPackage.Enabled = True
            oCreationPackage.Position = oCreationPackage.Position + 1
            oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
            oCreationPackage.UniqueID = "frmlibDIA"
            oCreationPackage.String = "Libro Diario"
            oCreationPackage.Image = ""
            oMenuItem.SubMenus.AddEx(oCreationPackage)
            Bar_Stat.Value = Bar_Stat.Value + 1

            oMenuItem = App.Menus.Item("MySubLibros")
            oCreationPackage.Enabled = True
            oCreationPackage.Position = oCreationPackage.Position + 1
            oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
            oCreationPackage.UniqueID = "frmlibMAY"
            oCreationPackage.String = "Libro Mayor"
            oCreationPackage.Image = ""
            oMenuItem.SubMenus.AddEx(oCreationPackage)
            Bar_Stat.Value = Bar_Stat.Value + 1

            oMenuItem = App.Menus.Item("MySubLibros")
            oCreationPackage.Enabled = True
            oCreationPackage.Position = oCreationPackage.Position + 1
            oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
            oCreationPackage.UniqueID = "frmlibKAR"
            oCreationPackage.String = "Kardex de Inventarios"
            oCreationPackage.Image = ""
            oMenuItem.SubMenus.AddEx(oCreationPackage)
            Bar_Stat.Value = Bar_Stat.Value + 1
        End If

        ' Added after the conditional block, so it is the last Libros entry whether or not
        ' gLigrosFull is set.
        oMenuItem = App.Menus.Item("MySubLibros")
        oCreationPackage.Enabled = True
        ' Continues from whichever value the previous entry left: the H62 entry's position, or the
        ' Kardex entry's position when gLigrosFull is True.
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlib3323"
        oCreationPackage.String = "Resumen Anual de Compras y Ventas (3323)"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        '//---------------------------------------------------------------------------------------
        '//  Menus y Submenus nivel 2 de la rama Informes
        '//---------------------------------------------------------------------------------------
        oMenuItem = App.Menus.Item("MySubInformes")
        ' Informes branch: four entries are always added; the five Auxiliar entries are added only
        ' when gLigrosFull is True.
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlibfol"
        oCreationPackage.String = "Foleador Libros Legales"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubInformes")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlibNUL"
        oCreationPackage.String = "Documentos Nulos de Ventas"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubInformes")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlibcer"
        oCreationPackage.String = "Certificados de Honorarios"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubInformes")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlibcon"
        oCreationPackage.String = "Consolidado de Retenciones"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        ' Same flag as the Libros block, so the two conditional groups are added together or
        ' skipped together.
        If gLigrosFull Then
            oMenuItem = App.Menus.Item("MySubInformes")
            oCreationPackage.Enabled = True
            oCreationPackage.Position = oCreationPackage.Position + 1
            oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
            oCreationPackage.UniqueID = "frmauxCXC"
            oCreationPackage.String = "Auxiliar Clientes por Cuenta/Código"
            oCreationPackage.Image = ""
            oMenuItem.SubMenus.AddEx(oCreationPackage)
            Bar_Stat.Value = Bar_Stat.Value + 1

            oMenuItem = App.Menus.Item("MySubInformes")
            oCreationPackage.Enabled = True
            oCreationPackage.Position = oCreationPackage.Position + 1
            oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
            oCreationPackage.UniqueID = "frmauxCXR"
            oCreationPackage.String = "Auxiliar Clientes por RUT/Cuenta"
            oCreationPackage.Image = ""
            oMenuItem.SubMenus.AddEx(oCreationPackage)
            Bar_Stat.Value = Bar_Stat.Value + 1

            oMenuItem = App.Menus.Item("MySubInformes")
            oCreationPackage.Enabled = True
            oCreationPackage.Position = oCreationPackage.Position + 1
            oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
            oCreationPackage.UniqueID = "frmauxPXC"
            oCreationPackage.String = "Auxiliar Proveedores por Cuenta/Código"
            oCreationPackage.Image = ""
            oMenuItem.SubMenus.AddEx(oCreationPackage)
            Bar_Stat.Value = Bar_Stat.Value + 1

            oMenuItem = App.Menus.Item("MySubInformes")
            oCreationPackage.Enabled = True
            oCreationPackage.Position = oCreationPackage.Position + 1
            oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
            oCreationPackage.UniqueID = "frmauxPXR"
            oCreationPackage.String = "Auxiliar Proveedores por RUT/Cuenta"
            oCreationPackage.Image = ""
            oMenuItem.SubMenus.AddEx(oCreationPackage)
            Bar_Stat.Value = Bar_Stat.Value + 1

            oMenuItem = App.Menus.Item("MySubInformes")
            oCreationPackage.Enabled = True
            oCreationPackage.Position = oCreationPackage.Position + 1
            oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
            oCreationPackage.UniqueID = "frmauxMXC"
            oCreationPackage.String = "Auxiliar Mayor por Cuenta"
            oCreationPackage.Image = ""
            oMenuItem.SubMenus.AddEx(oCreationPackage)
            Bar_Stat.Value = Bar_Stat.Value + 1
        End If

        '//---------------------------------------------------------------------------------------
        '//  Menus y Submenus nivel 2 de la rama Procesos 
        '//---------------------------------------------------------------------------------------
        oMenuItem = App.Menus.Item("MySubProcesos")
        ' Procesos branch: three fixed entries with no conditions.
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlibCLB"
        oCreationPackage.String = "Proceso de Carga"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubProcesos")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlibmnt"
        oCreationPackage.String = "Mantención Libro"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubProcesos")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlibPRT"
        oCreationPackage.String = "Informe Libro Inventario y Balance"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        '//---------------------------------------------------------------------------------------
        '//  Menus y Submenus nivel 2 de la rama Corrección Monetaria
        '//---------------------------------------------------------------------------------------
        oMenuItem = App.Menus.Item("MySubCorreccion")
        ' Corrección branch: thirteen string entries under MySubCorreccion.
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmfacmnt"
        oCreationPackage.String = "Mantención Factores Corrección"
        oCreationPackage.Image = ""

        ' Unlike the other string entries, this AddEx is not followed by a progress bar step, so
        ' the Corrección branch advances the bar twelve times for thirteen entries.
        oMenuItem.SubMenus.AddEx(oCreationPackage)

        oMenuItem = App.Menus.Item("MySubCorreccion")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmcarpro"
        oCreationPackage.String = "Proceso de Carga Saldos"
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubCorreccion")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmchkprev"
        oCreationPackage.String = "Validaciones previas al proceso"
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubCorreccion")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmcormp"
        oCreationPackage.String = "Corrección Materias Primas"
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubCorreccion")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmcorpt"
        oCreationPackage.String = "Corrección Productos Terminados"
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubCorreccion")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmmntcor"
        oCreationPackage.String = "Mantención Proceso Corrección"
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubCorreccion")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlstfac"
        oCreationPackage.String = "Informe de Factores Corrección"
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubCorreccion")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlstcor"
        oCreationPackage.String = "Informe Proceso Corrección"
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubCorreccion")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlstcom"
        oCreationPackage.String = "Informe Análisis de Compra"
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubCorreccion")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlstord"
        oCreationPackage.String = "Informe Productos Terminados"
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubCorreccion")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmcorcta"
        oCreationPackage.String = "Informe Correccion por Cuenta Ctble"
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubCorreccion")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmlstcbe"
        oCreationPackage.String = "Informe Resumen Contabilización"
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubCorreccion")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmactcor"
        oCreationPackage.String = "Contabilización Corrección Monetaria"
        oCreationPackage.Image = ""

        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        '//---------------------------------------------------------------------------------------
        '//  Menus y Submenus nivel 2 de la rama Acerca ...
        '//---------------------------------------------------------------------------------------
        oMenuItem = App.Menus.Item("MySubAcerca")
        ' Acerca de branch: three entries, and the last ones added before the export.
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmAcercade"
        oCreationPackage.String = "Versión Localización"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubAcerca")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        ' The UniqueID frmsplash is what the client reports for "Crear y Verificar Tablas"; the
        ' label and the ID differ, so code reacting to this entry must match the ID.
        oCreationPackage.UniqueID = "frmsplash"
        oCreationPackage.String = "Crear y Verificar Tablas"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        oMenuItem = App.Menus.Item("MySubAcerca")
        oCreationPackage.Enabled = True
        oCreationPackage.Position = oCreationPackage.Position + 1
        oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
        oCreationPackage.UniqueID = "frmuser"
        oCreationPackage.String = "Verificación Usuario AddOnUSerChile"
        oCreationPackage.Image = ""
        oMenuItem.SubMenus.AddEx(oCreationPackage)
        Bar_Stat.Value = Bar_Stat.Value + 1

        ' Points oMenuItem back at 43520 so the export covers the whole new tree, which hangs
        ' under MyMenu01 inside the submenus of 43520.
        oMenuItem = App.Menus.Item("43520")
        XML_Menus = App.Menus.GetAsXML()
        ' Serialises only the submenus of 43520, including MyMenu01 and everything nested under
        ' it.
        XML_Menus = oMenuItem.SubMenus.GetAsXML()
        Dim oXmlDoc As XmlDocument
        oXmlDoc = New XmlDocument
        ' Parsing into an XmlDocument before saving means malformed text raises an error here;
        ' control then goes to Error_Menu and no file is written.
        oXmlDoc.LoadXml(XML_Menus)
        Sys_Dir = System.Windows.Forms.Application.StartupPath & "\"
        ' XmlDocument.Save creates Legales.xml in the startup folder, or overwrites it if it
        ' already exists.
        oXmlDoc.Save(Sys_Dir & "Legales.xml")
        ' Enabled again only after the file is saved; Error_Menu does the same on the failure
        ' path, so 43520 does not stay disabled once the first AddEx has been attempted.
        App.Menus.Item("43520").Enabled = True
        Bar_Stat.Stop()
        ' Skips over the error handler to the shared Return.
        GoTo Sub_Menu
' Reached on any error after On Error was set. The progress bar is stopped so it does not stay in
' the status bar, menu 43520 is enabled again, the error is shown, and execution falls through to
' Return True.
Error_Menu:
        Bar_Stat.Stop()
        App.Menus.Item("43520").Enabled = True
        ' Err.Description comes from the VB Err object that the On Error handler fills; the
        ' message is shown as a short error in the status bar.
        App.StatusBar.SetText(Err.Description, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
Sub_Menu:
        ' Reached both after a successful save and after Error_Menu, with the same result in
        ' either case.
        Return True
    End Function

#End Region

End Class
