' Handles the SAP Business One right-click event to tailor the context menu per form. Before the
' menu opens, it adds or removes custom entries under menu "1280", or suppresses the menu entirely
' for a fixed list of forms. After the click, it removes the "EliminaLine" entry so that entry is
' only present while its conditions hold.
Imports System.Windows.Forms
Imports System.Xml
Imports System.Data.SqlClient


Partial Public Class Eventos

    Private Sub App_RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean) Handles App.RightClickEvent

        ' Custom entries are added only on the before-action pass, so they can appear in the menu
        ' that is about to open.
        If eventInfo.BeforeAction = True Then
            ' Forms not matched by any Case get the standard context menu unchanged.
            Select Case eventInfo.FormUID
                    'OCULTAR OPCIONES DEL MENU
                Case "SBOFrmAsigSII"
                    If eventInfo.BeforeAction = True Then
                        'MENU PARA Q EL USUARIO PUEDA ELIMINAR LINEAS
                        If eventInfo.ColUID = "col0" And eventInfo.ItemUID = "mtx" Then
                            Dim objForm As SAPbouiCOM.Form
                            objForm = App.Forms.Item(eventInfo.FormUID)
                            ' Errors while building the entry are swallowed silently, so a failed
                            ' add just leaves the menu without "Quitar...".
                            Try
                                Dim oMenuItem As SAPbouiCOM.MenuItem
                                Dim oMenus As SAPbouiCOM.Menus
                                Dim oCreationPackage As SAPbouiCOM.MenuCreationParams
                                oCreationPackage = App.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)
                                oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
                                oCreationPackage.UniqueID = "DelLine"
                                oCreationPackage.String = "Quitar..."
                                oCreationPackage.Enabled = True
                                oMenuItem = App.Menus.Item("1280") 'Data'
                                oMenus = oMenuItem.SubMenus
                                'Create sub menu 
                                oMenus.AddEx(oCreationPackage)
                            Catch ex As Exception

                            End Try
                        Else
                            Try
                                Dim oMenus As SAPbouiCOM.Menus
                                Dim oMenuItem As SAPbouiCOM.MenuItem
                                oMenuItem = App.Menus.Item("1280")
                                If oMenuItem.SubMenus.Exists("DelLine") Then oMenuItem.SubMenus.Remove(oMenuItem.SubMenus.Item("DelLine"))
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                ' Setting BubbleEvent to False cancels the right-click, so no context menu opens
                ' on any of these forms.
                Case "frmsrch", "frmConfig", "frmtaxmnt", "frmbodmnt", "frmfolmnt", "frmclamnt", "frmnulmnt", "frmdsfmnt", "frmIPCmnt", "frmlibro", "frmbalance", "frmbalancexx", "frmlibbod", "frmlibmay", "frmlibkar", "frmlib3323", "frmlibfol", "frmlibcer", "frmlibcon", "frmlibCXC", "frmlibCLB", "frmlibmnt", "frmlibPRT", "frmsplash", "frmcarpro", "frmcormp", "frmcorpt", "frmlstfac", "frmmntcor", "frmlstcor", "frmlstcbe", "frmactcor", "frmlstinc", "frmlstcom", "frmlstord", "frmAcercade", "frmcorcta"
                    BubbleEvent = False
                Case "frmfacmnt"
                    Dim oForm As SAPbouiCOM.Form
                    oForm = App.Forms.Item("frmfacmnt")
                    Dim oDbDSSrc As SAPbouiCOM.UserDataSources
                    oDbDSSrc = oForm.DataSources.UserDataSources
                    Dim ano As String
                    Dim moneda As String
                    Dim factor As Decimal
                    Dim situacion As String
                    Dim oCombo As SAPbouiCOM.ComboBox
                    Try
                        ' A failed read is reported in a message box but does not stop the
                        ' handler, which goes on with whatever value ano holds.
                        ano = oDbDSSrc.Item("txtano").ValueEx
                    Catch ex As Exception
                        MessageBox.Show("Error : " & vbNewLine & ex.ToString)
                    End Try
                    ' These form fields and the selected situation are read before the lookup
                    ' below. Of them, only year, currency and situation are passed to it.
                    moneda = oDbDSSrc.Item("txtmoneda").Value
                    factor = CDec(oDbDSSrc.Item("txtfactor").Value)
                    ' The combo's Selected must be set, because Value is read from it directly.
                    oCombo = oForm.Items.Item("cmbsituac").Specific
                    situacion = oCombo.Selected.Value
                    Dim Resultado As Integer
                    ' ExisteZFAC1 decides whether "Eliminar factor" is offered. Only a result of
                    ' exactly 1 adds the entry; any other value takes the removal branch.
                    Resultado = OBJSCORE.ExisteZFAC1(CInt(ano),
                                                     moneda, situacion)
                    If Resultado = 1 Then
                        Try
                            Dim oMenuItem As SAPbouiCOM.MenuItem
                            Dim oMenus As SAPbouiCOM.Menus
                            Dim oCreationPackage As SAPbouiCOM.MenuCreationParams
                            oCreationPackage = App.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)
                            oCreationPackage.Type = SAPbouiCOM.BoMenuType.mt_STRING
                            oCreationPackage.UniqueID = "EliminaLine"
                            oCreationPackage.String = "Eliminar factor"
                            oCreationPackage.Enabled = True
                            oMenuItem = App.Menus.Item("1280") 'Data'
                            oMenus = oMenuItem.SubMenus
                            'Create sub menu 
                            oMenus.AddEx(oCreationPackage)
                            ' When the custom delete entry is added, the existing "1299" entry is
                            ' taken out of menu "1280" if present.
                            If oMenuItem.SubMenus.Exists("1299") Then oMenuItem.SubMenus.Remove(oMenuItem.SubMenus.Item("1299"))

                        Catch Err As Exception
                            App.MessageBox(Err.Message, 1, "Ok", "", "")
                        End Try
                    Else
                        Try
                            Dim oMenus As SAPbouiCOM.Menus
                            Dim oMenuItem As SAPbouiCOM.MenuItem
                            oMenuItem = App.Menus.Item("1280")
                            ' Removal first checks Exists, so right-clicking repeatedly with no
                            ' matching record is harmless.
                            If oMenuItem.SubMenus.Exists("EliminaLine") Then oMenuItem.SubMenus.Remove(oMenuItem.SubMenus.Item("EliminaLine"))
                        Catch Err As Exception
                            App.MessageBox(Err.Message, 1, "Ok", "", "")
                        End Try
                    End If
            End Select
        Else
            ' On the after-action pass, the cleanup runs for every form. It removes only
            ' "EliminaLine"; "DelLine" is removed solely by the "SBOFrmAsigSII" branch above.
            Dim oCreationPackage As SAPbouiCOM.MenuCreationParams
            oCreationPackage = App.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)
            Try
                Dim oMenus As SAPbouiCOM.Menus
                Dim oMenuItem As SAPbouiCOM.MenuItem
                oMenuItem = App.Menus.Item("1280")
                If oMenuItem.SubMenus.Exists("EliminaLine") Then oMenuItem.SubMenus.Remove(oMenuItem.SubMenus.Item("EliminaLine"))
            Catch Err As Exception
                ' Unlike the "SBOFrmAsigSII" branch, failures here and in the "frmfacmnt" branch
                ' are shown to the user through the application's message box.
                App.MessageBox(Err.Message, 1, "Ok", "", "")
            End Try
        End If
    End Sub

End Class
