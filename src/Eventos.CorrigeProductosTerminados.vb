' Computes corrected inventory costs and loads the form that starts the process, working through
' the shared OBJSCORE data layer and the App UI object. Corrige_Productos_Terminados takes one row
' of a cost table, scales its unit cost by a factor looked up for the year and currency, and
' writes the result back through UpdateZCIN1_MP. actualiza_pt builds a finished item's cost from
' the component lines of its first production order. It recurses into components that are
' themselves produced and adds the totals into a caller-owned DataTable keyed by item code.
' Carga_Impresion_Correc_monetaria opens the "Correccion Monetaria Inventario" form, sets its
' defaults and sets the class-level CostoPorBodega flag from gral_pricesys.
Imports System.Xml
Imports System.Data.OleDb

Partial Public Class Eventos

    ''' <summary>
    ''' The parameters have no types, so they are late-bound Object values. dtt must expose Rows
    ''' with the U_ columns read below, and i must index an existing row. The result is whatever
    ''' UpdateZCIN1_MP returns.
    ''' </summary>
    Public Function Corrige_Productos_Terminados(ByVal dtt, ByVal i, ByVal fecha_1er_semestre, ByVal fecha_periodo_anterior, ByVal origen, ByVal OBJSCORE, ByVal año) As Integer
        Dim upinvACD As String
        Dim moneda As String
        Dim DeTInvACD As Integer
        Dim new_curr1 As String
        Dim msg As String
        Dim re As Integer
        Dim n As String
        Dim item As String
        Dim bod As String
        Dim fecha_inicio As Date
        Dim factor As Decimal = 1
        Dim costo_u As Decimal
        Dim costo_t As Decimal
        Dim c_unt_ant As Decimal
        Dim c_unt_corr As Decimal
        Dim dt2 As DataTable
        Dim W_tipo_costo As String
        n = "1"
        item = dtt.Rows(i).Item("U_ItemCode")
        ' Doubling single quotes escapes the item code for a quoted SQL literal, and this escaped
        ' form is what gets passed to UpdateZCIN1_MP.
        item = Replace(item, "'", "''")
        moneda = dtt.Rows(i).Item("U_N_Currcy")
        fecha_inicio = fecha_1er_semestre
        ' The comparison is inclusive, so a row dated exactly on fecha_1er_semestre still gets a
        ' factor. n is fixed to "1" and Mid(n, 1, 1) gives 1, so the lookup always asks for period
        ' 1.
        If dtt.Rows(i).Item("U_N_date") <= fecha_inicio Then
            n = "1"   '1 = causacion enero
            dt2 = OBJSCORE.Getfactores(CInt(año), moneda, CInt(Mid(n, 1, 1)), SepDecimalB1)
        End If
        fecha_inicio = fecha_periodo_anterior
        ' Only the first factor row returned for the year, currency and period is used. A row
        ' dated after the first semester looks up no factor and keeps its cost (factor 1).
        If dt2 IsNot Nothing Then factor = dt2.Rows(0).Item("U_factor")
        ' Despite its name, costo_u is the row's original total: unit cost times quantity, e.g. 10
        ' × 5 = 50.
        costo_u = dtt.Rows(i).Item("U_UnitCost") * dtt.Rows(i).Item("U_Qty")
        ' costo_t stays per unit: unit cost times factor, with no quantity. With unit cost 10 and
        ' factor 1.2 it is 12.
        costo_t = (dtt.Rows(i).Item("U_UnitCost") * factor)  'costo total por bodega aplica a partir de 2016
        ' c_unt_ant is the total at the already-corrected unit cost U_C_UntCst, e.g. 12 × 5 = 60.
        c_unt_ant = dtt.Rows(i).Item("U_C_UntCst") * dtt.Rows(i).Item("U_Qty")

        Dim c_o As Decimal = 0
        Dim c_u2 As Decimal = 0
        Dim c_t2 As Decimal = 0

        ' c_t2 is the corrected total minus the original total; with the numbers above, 60 − 50 =
        ' 10.
        c_t2 = (c_unt_ant - costo_u)
        c_o = costo_t
        c_u2 = c_unt_ant
        c_t2 = (c_unt_ant - costo_u)

        bod = dtt.Rows(i).Item("U_Wh")

        ' The row is written with cost type "C" whatever its U_N_Currcy holds.
        W_tipo_costo = "C"
        ' Sends the year, item and warehouse with the three amounts in this order: factored unit
        ' cost, corrected total, correction. The return value is passed back unchanged.
        re = OBJSCORE.UpdateZCIN1_MP(CInt(año), DeTInvACD, item, bod, c_o, c_u2, c_t2, W_tipo_costo)

        Return re

    End Function

    'ACTUALIZA COSTO PRODUCTOS TERMINADOS
    Public Function actualiza_pt(ByVal item As String, ByVal qty As Decimal, ByVal Baseqty As Decimal, ByVal docum As Integer, ByVal drr As DataRow, ByRef dtt As DataTable, ByVal bodega As String, ByVal año As Integer)
        Dim dt4 As New DataTable
        Dim dt3 As New DataTable
        Dim d As DataRow
        Dim costo_prod As Decimal
        Dim costo_pt_c As Decimal
        Dim origen As Integer = 1    'ordenes de prod
        Dim count_dett As Integer
        Dim n2 As Integer
        Dim Itm_hijo As String
        Dim cantidad As Decimal
        Dim docentry As Integer
        Dim docnum As Integer
        Dim bod As String

        ' Only the first production order returned for this year, origen 1 and item is used. An
        ' item with no order leaves dtt untouched.
        dt4 = OBJSCORE.GetOrdProd(año, origen, item)
        If dt4.Rows.Count = 0 Then
            'los pt con qty negativo 
            'buscar orden de produccion       
        Else

            ' The incoming docum, qty, Baseqty, drr and bodega are overwritten before they are
            ' read, so dtt is the only input that matters. dtt must have a primary key on item
            ' code, because Rows.Find throws without one.
            docum = dt4.Rows(0).Item("DocEntry")
            docnum = dt4.Rows(0).Item("DocNum")
            dt3 = OBJSCORE.GetdetProd(docum, año)

            If dt3.Rows.Count <> 0 Then


                count_dett = count_dett + dt3.Rows.Count

                ' Each component line either adds its own cost to the parent directly, or first
                ' gets its own cost built and then adds that.
                For n2 = 0 To dt3.Rows.Count - 1

                    Itm_hijo = dt3.Rows(n2).Item("ItemCode")
                    bodega = dt3.Rows(n2).Item("Warehouse")
                    qty = dt3.Rows(n2).Item("IssuedQty")
                    Baseqty = dt3.Rows(n2).Item("BaseQty")

                    ' A line is costed directly when its origin is not "P", or when it is "P" but
                    ' OnHand is 0. Only produced components with stock on hand take the recursive
                    ' branch.
                    If dt3.Rows(n2).Item("U_Origin") <> "P" Or (dt3.Rows(n2).Item("U_Origin") = "P" And dt3.Rows(n2).Item("OnHand") = 0) Then

                        ' Costs are scaled by BaseQty: Costo 3 with BaseQty 2 adds 6 to the
                        ' parent's U_costo. Rows.Add fills columns by position, so the value order
                        ' must match dtt's column order. A new row stores the component's issued
                        ' qty twice, plus docnum and "P".
                        drr = dtt.Rows.Find(item)
                        If drr Is Nothing Then
                            costo_prod = dt3.Rows(n2).Item("Costo") * Baseqty
                            costo_pt_c = dt3.Rows(n2).Item("Costo_corr") * Baseqty
                            dtt.Rows.Add(item, costo_prod, 0, qty, costo_pt_c, 0, docnum, qty, "P")
                        Else
                            costo_prod = dt3.Rows(n2).Item("Costo") * Baseqty
                            costo_pt_c = dt3.Rows(n2).Item("Costo_corr") * Baseqty
                            drr = dtt.Rows.Find(item)
                            If drr Is Nothing Then
                                dtt.Rows.Add(item, costo_prod, 0, qty, costo_pt_c, 0, docnum, qty, "P")
                            Else
                                drr("U_costo") += costo_prod
                                drr("U_costo_c") += costo_pt_c
                            End If

                        End If

                    Else
                        ' The component is produced stock, so it needs its own row in dtt before
                        ' its cost can be added to the parent. A child already in dtt is reused
                        ' without another recursion, so its cost is built only once per dtt.
                        drr = dtt.Rows.Find(Itm_hijo)
                        If drr Is Nothing Then
                            ' The recursive call adds the child's cost from its own production
                            ' order to the child's row in the same dtt, and it follows nested
                            ' components to any depth.
                            actualiza_pt(Itm_hijo, qty, Baseqty, docum, drr, dtt, bodega, año)

                            drr = dtt.Rows.Find(Itm_hijo)
                            ' If the child has no order or no lines that add cost, it falls back
                            ' to this line's Costo and Costo_corr, not scaled by BaseQty, with
                            ' docnum 0.
                            If drr Is Nothing Then
                                costo_prod = dt3.Rows(n2).Item("Costo")
                                costo_pt_c = dt3.Rows(n2).Item("Costo_corr")
                                dtt.Rows.Add(Itm_hijo, costo_prod, 0, qty, costo_pt_c, 0, 0, qty, "P")
                            End If
                        End If

                        drr = dtt.Rows.Find(Itm_hijo)
                        ' The child's accumulated U_costo and U_costo_c are scaled by BaseQty. A
                        ' child at 10 with BaseQty 0.5 adds 5, which brings the parent from the
                        ' example above to 11.
                        costo_prod = drr("U_costo") * Baseqty
                        costo_pt_c = drr("U_costo_c") * Baseqty
                        drr = dtt.Rows.Find(item)
                        If drr Is Nothing Then
                            dtt.Rows.Add(item, costo_prod, 0, qty, costo_pt_c, 0, 0, qty, "P")
                        Else
                            drr("U_costo") += costo_prod
                            drr("U_costo_c") += costo_pt_c
                        End If
                    End If

                Next
            End If

        End If

        ' costo_pt is not declared in this method, so each call resets a member shared by the
        ' class, and that includes every recursive call.
        costo_pt = 0

    End Function

    ''' <summary>
    ''' Setup runs in a fixed order: load the definition, add user data sources, set defaults,
    ''' configure the warehouse and item pickers, fill the branches, then show the form.
    ''' </summary>
    Private Sub Carga_Impresion_Correc_monetaria(ByVal tipo As String)
        '###############################################################################################################
        '                                                                                                             #
        '   EN ESTA FUNCION SE CARGA EL FORMULARIO DE CORRECCION MONETARIA CON SUS PROPIEDADES E INICIALIZACION
        '###############################################################################################################
        Dim d As Date
        Dim oXMLDoc As New Xml.XmlDocument
        Dim sPath As String
        Dim oForm As SAPbouiCOM.Form
        Dim oCheckbox As SAPbouiCOM.CheckBox
        Dim oEdit As SAPbouiCOM.EditText
        Dim oEditBod As SAPbouiCOM.EditText
        Dim oEditItem As SAPbouiCOM.EditText
        Dim oStatic As SAPbouiCOM.StaticText
        Dim oPic As SAPbouiCOM.PictureBox
        Dim oCheck1 As SAPbouiCOM.CheckBox
        Dim oCheck3 As SAPbouiCOM.CheckBox
        Dim oCheck4 As SAPbouiCOM.CheckBox
        Dim oCheck2 As SAPbouiCOM.CheckBox
        Dim oCheck5 As SAPbouiCOM.CheckBox
        Dim oComboDB As SAPbouiCOM.ComboBox
        Dim sQuery As String
        Dim oButton As SAPbouiCOM.Button
        Dim dt As DataTable
        Dim dtCurr As DataTable
        Dim dtSetCur As DataTable
        Dim recSetCur As Integer
        Dim conn As OleDbConnection
        Dim dtCo As New DataTable
        Dim dtcentrosCostos As DataTable
        Dim dsCost As DataSet
        Dim dscostos As DataSet
        Dim dtBod As DataTable
        Dim reg As Integer
        Dim filtercc As Integer

        '*****
        Dim Ruta As DataRow
        '*****
        Dim gra_cia As String
        gra_cia = gral_CompnyName


        '==============================================================================================================
        'VALIDACION DE COSTO POR BODEGA O GENERAL
        '==============================================================================================================
        If gral_pricesys = "Y" Then
            ' CostoPorBodega is set before the Try, so it changes even when the form fails to
            ' load.
            CostoPorBodega = True
        Else
            CostoPorBodega = False
        End If
        '-------------------------------------------------------
        'CARGUE DE LA DEFINICION DEL FORMULARIO
        '-------------------------------------------------------
        Try

            ' The .srf definition is read from the application's startup folder. A missing or
            ' invalid file is caught by the outer Catch, which shows a message.
            sPath = Windows.Forms.Application.StartupPath & "\frmlstcor.srf"
            oXMLDoc.Load(sPath)

            Try
                ' If the batch load fails, the method returns silently, with no message and no
                ' form.
                App.LoadBatchActions(oXMLDoc.InnerXml)
            Catch ex As Exception
                Exit Sub
            End Try

            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            'CONFIGURACION DEL FORMULARIO
            '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            oForm = App.Forms.Item("frmlstcor")

            '======================================================================
            'data source
            '======================================================================
            oForm.DataSources.UserDataSources.Add("chkexcel", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            ' Each user data source holds up to 254 characters. The checkbox sources are bound
            ' below, so they store the checkboxes' Y or N values.
            oForm.DataSources.UserDataSources.Add("txtano", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("txtbodega", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("txtitem", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("chkmp", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("chkpt", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("chkcc", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("cmbranch", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)

            '******************
            'inicializa valores 
            '*******************
            'año anterior
            oEdit = oForm.Items.Item("txtano").Specific
            ' Defaults to the year before the current one. The integer is converted to text on
            ' assignment.
            oEdit.String = Today.Year - 1
            'Materia prima
            oCheckbox = oForm.Items.Item("chkmp").Specific
            ' Binding to its user data source makes the checkbox store "Y" when checked and "N"
            ' when not, and the same pattern repeats for each option. Raw material, finished
            ' product and cost concept start checked, and Excel export starts unchecked.
            oCheckbox.DataBind.SetBound(True, "", "chkmp")
            oCheckbox.ValOff = "N"
            oCheckbox.ValOn = "Y"
            oCheckbox.Checked = True
            'Producto terminado
            oCheckbox = oForm.Items.Item("chkpt").Specific
            oCheckbox.DataBind.SetBound(True, "", "chkpt")
            oCheckbox.ValOff = "N"
            oCheckbox.ValOn = "Y"
            oCheckbox.Checked = True
            'Concepto de costo
            oCheckbox = oForm.Items.Item("chkcc").Specific
            oCheckbox.DataBind.SetBound(True, "", "chkcc")
            oCheckbox.ValOff = "N"
            oCheckbox.ValOn = "Y"
            oCheckbox.Checked = True
            'exportar a excel
            oCheckbox = oForm.Items.Item("chkexcel").Specific
            oCheckbox.DataBind.SetBound(True, "", "chkexcel")
            oCheckbox.ValOff = "N"
            oCheckbox.ValOn = "Y"
            oCheckbox.Checked = False
            oPic = oForm.Items.Item("lblexcel").Specific
            oPic.Picture = Windows.Forms.Application.StartupPath & "\logoExcel.jpg"
            oForm.Title = "Correccion Monetaria Inventario"


            '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            'CONFIGURACION BODEGAS
            '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

            '-------------------------------------------------------
            'APAGADO del esquema por bodega
            '-------------------------------------------------------
            If CostoPorBodega = False Then
                ' Without per-warehouse costing, the warehouse field and its search button are
                ' disabled rather than hidden.
                oForm.Items.Item("txtbodega").Enabled = False
                oForm.Items.Item("cmdbodega").Enabled = False
            Else
                oEditBod = oForm.Items.Item("txtbodega").Specific
                oButton = oForm.Items.Item("cmdbodega").Specific
                oEditBod.String = "Todas"
                '******
                oButton.Image = Windows.Forms.Application.StartupPath & "\srch2.jpg"
                '**************
            End If

            '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            'CONFIGURACION ITEMS
            '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
            oEditItem = oForm.Items.Item("txtitem").Specific
            oEditItem.String = "Todos"
            oButton = oForm.Items.Item("cmditem").Specific
            '******
            oButton.Image = Windows.Forms.Application.StartupPath & "\srch2.jpg"
            '******
            oComboDB = oForm.Items.Item("cmbranch").Specific
            '===============================================================================================


            '********************sucursales*************
            'filtro sucursales por usuario
            Dim dtS As New DataTable
            ' The combo lists only the branches returned for the current SAP user, with BPLId as
            ' the value and NOMBRE as the description. The first branch is preselected when any
            ' exist; otherwise the combo stays empty.
            dtS = OBJSCORE.GetSucursalesUsuario(UsuarioSap)

            For reg = 0 To dtS.Rows.Count - 1
                'TABLA DE SUCURSAL             'NOMBRE SUCURSALES A MOSTRAR
                oComboDB.ValidValues.Add(dtS.Rows(reg).Item("BPLId").ToString, dtS.Rows(reg).Item("NOMBRE").ToString)
            Next

            If dtS.Rows.Count > 0 Then
                oComboDB.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If
            '=============================================================================================================

            oForm.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            ' When branches are not active, the combo and its label are hidden even though the
            ' combo was filled above.
            If sBranchActivo <> "Y" Then
                oForm.Items.Item("txtSuc").Visible = False
                oForm.Items.Item("cmbranch").Visible = False
            End If

        Catch ex As Exception
            ' Shows the error, closes any partly built form and stops before the form can become
            ' visible.
            App.MessageBox("No se pudo Cargar Formulario" & vbCrLf & vbCrLf & ex.Message, 1, "Ok", "", "")
            If oForm IsNot Nothing Then oForm.Close()
            Exit Sub
        End Try

        '------------------------------------------------------------------------------
        'SE HACE VISIBLE EL FORMULARIO
        '------------------------------------------------------------------------------

        oForm.Items.Item("txtano").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
        ' The form becomes visible only after every setup step has succeeded, with focus on the
        ' year field.
        oForm.Visible = True

    End Sub

End Class
