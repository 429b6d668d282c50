' Loads and drives a maintenance form for one account's yearly balance and its analysis rows.
' Carga_Mantencion_LIB builds the form "frmlibmnt" from an XML definition, registers its user data
' sources, binds the year, account, description and two balance fields, and fills the branch
' combo. Crea_Matrix later reads the year and account back from that same form, so the form must
' already be loaded. It queries the GL balance row and the non-GL analysis rows, shows both
' totals, and hands the rows to CreaGrilla. It also sets the shared fields modulo and SyCuenta.
Imports System.Data.SqlClient
Imports SAPbobsCOM
Imports SAPbouiCOM
Partial Public Class Eventos

#Region "Libro Balance y Determinación de resultados"
    ''' <summary>
    ''' Builds and shows the form; any failure after the batch load closes it again, and Fm.Visible
    ''' is reached only when setup completes.
    ''' </summary>
    Private Sub Carga_Mantencion_LIB(ByVal tipo As String)
        Dim oXMLDoc As New Xml.XmlDocument
        Dim sPath As String
        Dim Fm As SAPbouiCOM.Form
        Dim oopt As SAPbouiCOM.Button
        Dim odel As SAPbouiCOM.Button
        Dim cmbranch As SAPbouiCOM.ComboBox
        Dim OEditT, oEditS, oEditD, oEditC, oEditsalacta As SAPbouiCOM.EditText
        Dim Sqlstr As String
        Dim imgbtn As SAPbouiCOM.Button
        Try

            ' The form definition file is expected in the application's startup folder.
            sPath = System.Windows.Forms.Application.StartupPath & "\frmlibmnt.srf"
            oXMLDoc.Load(sPath)
            Try
                App.LoadBatchActions(oXMLDoc.InnerXml)
            Catch ex As Exception
                ' If the XML batch cannot be applied, the method leaves quietly, with no message
                ' and no form shown.
                Exit Sub
            End Try

            Fm = App.Forms.Item("frmlibmnt")

            'Se instancia botones

            oopt = Fm.Items.Item("cmdnew").Specific
            odel = Fm.Items.Item("cmddelete").Specific

            'Se habilita los botones

            Fm.Items.Item("cmdver").Enabled = True
            Fm.Items.Item("cmddelete").Visible = False
            Fm.Items.Item("cmdnew").Visible = False
            Fm.Items.Item("mtx").Visible = False
            Fm.Items.Item("cmdOK").Enabled = False
            Fm.Items.Item("cmdcta").Visible = True

            'Se instancia edit

            OEditT = Fm.Items.Item("txtano").Specific
            ' Every source is registered before the SetBound calls below, which refer to them by
            ' these exact names; the column sources are registered at the same time.
            Fm.DataSources.UserDataSources.Add("txtSuc", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            Fm.DataSources.UserDataSources.Add("cmbranch", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            Fm.DataSources.UserDataSources.Add("txtano", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            Fm.DataSources.UserDataSources.Add("txtcta", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            Fm.DataSources.UserDataSources.Add("txtdes", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            Fm.DataSources.UserDataSources.Add("txtsala", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            Fm.DataSources.UserDataSources.Add("txtsalc", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            Fm.DataSources.UserDataSources.Add("LBcol1", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            Fm.DataSources.UserDataSources.Add("LBcol2", SAPbouiCOM.BoDataType.dt_SUM, 10)
            Fm.DataSources.UserDataSources.Add("LBcol3", SAPbouiCOM.BoDataType.dt_LONG_TEXT, 254)
            Fm.DataSources.UserDataSources.Add("LBcol4", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 12)
            Fm.DataSources.UserDataSources.Add("LBcol5", SAPbouiCOM.BoDataType.dt_PERCENT, 14)
            Fm.DataSources.UserDataSources.Add("LBcol6", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            Fm.DataSources.UserDataSources.Add("IMcol1", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            Fm.DataSources.UserDataSources.Add("IMcol2", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            Fm.DataSources.UserDataSources.Add("IMcol3", SAPbouiCOM.BoDataType.dt_QUANTITY, 254)
            Fm.DataSources.UserDataSources.Add("IMcol4", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            Fm.DataSources.UserDataSources.Add("IMcol5", SAPbouiCOM.BoDataType.dt_PERCENT, 14)
            Fm.DataSources.UserDataSources.Add("IMcol6", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            Fm.DataSources.UserDataSources.Add("AUcol1", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            Fm.DataSources.UserDataSources.Add("AUcol2", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            Fm.DataSources.UserDataSources.Add("AUcol3", SAPbouiCOM.BoDataType.dt_SUM, 254)
            Fm.DataSources.UserDataSources.Add("AUcol4", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            Fm.DataSources.UserDataSources.Add("AUcol5", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            Fm.DataSources.UserDataSources.Add("AUcol6", SAPbouiCOM.BoDataType.dt_PERCENT, 14)
            Fm.DataSources.UserDataSources.Add("AUcol7", SAPbouiCOM.BoDataType.dt_DATE, 254)

            OEditT.DataBind.SetBound(True, "", "txtano")
            ' The year defaults to the current year minus one.
            OEditT.String = Today.Year - 1

            OEditT = Fm.Items.Item("txtcta").Specific
            OEditT.DataBind.SetBound(True, "", "txtcta")

            oEditD = Fm.Items.Item("txtdes").Specific
            oEditD.DataBind.SetBound(True, "", "txtdes")

            oEditS = Fm.Items.Item("txtsala").Specific
            oEditS.DataBind.SetBound(True, "", "txtsala")

            OEditT = Fm.Items.Item("txtsalc").Specific
            OEditT.DataBind.SetBound(True, "", "txtsalc")

            ' combos
            Dim lRecordCount As Integer
            cmbranch = Fm.Items.Item("cmbranch").Specific
            Dim oDt As System.Data.DataTable
            oDt = New System.Data.DataTable
            ' The combo gets one entry per branch returned for the current SAP user, with BPLId as
            ' the value and NOMBRE as the description.
            oDt = OBJSCORE.GetSucursalesUsuario(UsuarioSap)
            For lRecordCount = 0 To oDt.Rows.Count - 1
                cmbranch.ValidValues.Add(oDt.Rows(lRecordCount)("BPLId").ToString, oDt.Rows(lRecordCount)("NOMBRE").ToString)
            Next
            ' The first branch is preselected only when the user has at least one; otherwise the
            ' combo stays empty.
            If oDt.Rows.Count > 0 Then cmbranch.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)

            ' When branches are not active, the branch label and combo are hidden and focus goes
            ' to the account field.
            If sBranchActivo <> "Y" Then
                Fm.Items.Item("txtcta").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                Fm.Items.Item("txtSuc").Visible = False
                Fm.Items.Item("cmbranch").Visible = False
            End If

            Fm.Items.Item("txtcta").Click(SAPbouiCOM.BoCellClickType.ct_Regular)

            'Link a botones
            Dim oButton As SAPbouiCOM.Button
            oButton = Fm.Items.Item("cmdcta").Specific
            oButton.Image = System.Windows.Forms.Application.StartupPath & "\srch2.jpg"

        Catch ex As Exception
            ' The inner Try ignores a failed Close, since the form may not exist if loading failed
            ' early.
            App.MessageBox("No se pudo Cargar Formulario" & vbNewLine & vbNewLine & ex.Message)
            Try
                App.Forms.Item("frmlibmnt").Close()
            Catch
            End Try
            Exit Sub
        End Try
        Fm.Visible = True

    End Sub

    ''' <summary>
    ''' Needs "frmlibmnt" open. Returns True once the grid has been built, and False when the year
    ''' is invalid, the account has no GL row, or the user declines to create an analysis.
    ''' </summary>
    Private Function Crea_Matrix(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Boolean

        Dim Oform As SAPbouiCOM.Form
        Dim Oedit, oEdit2, oEditD, oEditT, oEditS As SAPbouiCOM.EditText
        Dim oLinkedbutton As SAPbouiCOM.LinkedButton
        Dim ano, cod, nombre_cuenta As String
        Dim oDTC As New System.Data.DataTable
        Dim sdatatable As New System.Data.DataTable

        'inicializaciones generales
        Oform = App.Forms.Item("frmlibmnt")
        Oedit = Oform.Items.Item("txtano").Specific
        ano = Oedit.String
        oEdit2 = Oform.Items.Item("txtcta").Specific
        cod = oEdit2.String
        oEditD = Oform.Items.Item("txtdes").Specific
        nombre_cuenta = oEditD.String

        oEditS = Oform.Items.Item("txtsala").Specific
        oEditT = Oform.Items.Item("txtsalc").Specific
        ' The two balance fields are bound again before they are written below.
        oEditS.DataBind.SetBound(True, "", "txtsala")
        oEditT.DataBind.SetBound(True, "", "txtsalc")
        Dim mtsql As String

        Dim FechaFin As Date
        Dim anio As Integer
        ' The year is checked here because DateSerial and CInt below would throw on non-numeric
        ' text.
        If Not Integer.TryParse(ano, anio) Then
            App.MessageBox("Año no válido")
            Return False
        End If
        FechaFin = DateSerial(ano, 12, 31)
        Dim impdec As Boolean
        impdec = OBJSCORE.Imprime_decimales
        Dim Saldo As Decimal
        Dim i As Integer
        Dim dmontopesos, dmontoULT As Decimal
        dmontopesos = 0 : dmontoULT = 0

        ' With an empty account code or description the function ends with the Boolean default,
        ' False, and shows no message.
        If Trim(cod) = "" Or Trim(nombre_cuenta) = "" Then Exit Function

        'realiza consulta de saldo
        oDTC.Clear()
        mtsql = ""
        Select Case Generales.Motor
            Case "SQL"
                ' Single quotes are doubled so an account such as O'1 becomes 'O''1' in the
                ' filter. The HANA branch quotes column names with double quotes instead.
                mtsql = "U_Ano = " & CInt(ano) & " AND U_Cuenta = '" & Trim(cod).Replace("'", "''") & "' AND U_PkgId = 'GL'"
            Case "HANA"
                mtsql = """U_ano"" = " & CInt(ano) & " AND ""U_Cuenta"" = '" & Trim(cod).Replace("'", "''") & "' AND ""U_PkgID"" = 'GL'"
        End Select

        oDTC = OBJSCORE.GetCuentasAnalisis(mtsql)

        ' The GL row holds the account's closing balance for the year; only the first matching row
        ' is used.
        If oDTC.Rows.Count = 0 Then
            App.MessageBox("Cuenta no Existe en libro Inventario y Balance")
            Return False
        Else
            dmontoULT = oDTC.Rows(0)("U_GLBalAmt")
            ' That balance goes to txtsalc, and its account code is kept in SyCuenta.
            oEditT.String = Edita_Monto(oDTC.Rows(0)("U_GLBalAmt"))
            SyCuenta = oDTC.Rows(0)("U_AcctCode").ToString
        End If

        'realiza consulta de detalle
        oDTC.Clear()
        sdatatable = New System.Data.DataTable
        sdatatable.TableName = ""
        mtsql = ""
        Select Case Generales.Motor
            Case "SQL"
                ' Same filter as above but excluding GL, so only analysis detail rows come back.
                mtsql = "U_Ano = " & CInt(ano) & " AND U_Cuenta = '" & Trim(cod).Replace("'", "''") & "' AND U_PkgId <> 'GL'"
            Case "HANA"
                mtsql = """U_ano"" = " & CInt(ano) & " AND ""U_Cuenta"" = '" & Trim(cod).Replace("'", "''") & "' AND ""U_PkgID"" <> 'GL'"
        End Select

        sdatatable = OBJSCORE.GetCuentasAnalisis(mtsql)
        ' cuenta con análisis
        If sdatatable.Rows.Count <> 0 Then
            ' The first detail row's package id decides which grid layout CreaGrilla builds.
            modulo = sdatatable.Rows(0)("U_PkgID").ToString ' "AU"
            CreaGrilla(sdatatable, modulo, FormUID, pVal, BubbleEvent)

            ' The analysis total is the sum of every detail row's balance, e.g. rows of 100 and
            ' 250.5 give 350.5 in txtsala.
            For i = 0 To sdatatable.Rows.Count - 1
                dmontopesos = dmontopesos + sdatatable.Rows(i)("U_GLBalAmt")
            Next
            Saldo = dmontopesos
            oEditS.String = Edita_Monto(dmontopesos)
        Else
            ' With no detail rows the grid is built with module "LB" and an empty table, but only
            ' after the user confirms.
            modulo = "LB"
            Dim Infmesg As System.Windows.Forms.DialogResult = CType(App.MessageBox("Cuenta " & cod & " No tiene Análisis,  Desea Crear Análisis ?", 2, "Si", "No"), System.Windows.Forms.DialogResult)
            ' MessageBox returns the 1-based button index, so "No" returns 2, which equals
            ' DialogResult.Cancel, and the function stops.
            If Infmesg = System.Windows.Forms.DialogResult.Cancel Then
                Return False
            Else
                CreaGrilla(sdatatable, modulo, FormUID, pVal, BubbleEvent)
            End If
        End If
        Return True

    End Function

#End Region

End Class
