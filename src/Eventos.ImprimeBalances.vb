' Two routines build and open a balance report ("BA8" general balance or "BA4" trial balance) from
' the values on a SAP Business One form. Each one reads the draft and Excel checkboxes, the
' book-type combo and the local/system option buttons, and takes a period from that form. It then
' fetches a DataTable through OBJSCORE while a parallel status thread runs, and passes the table,
' titles and flags to a Report. The shared fields threadADO_FormUID, bProcessADOActive and
' ProcessADOThread are set before the thread starts, and the flag is cleared again once the fetch
' returns or throws. Any other ltipo leaves the table empty, so the "nothing in range" message is
' shown instead.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic
Imports System.Threading

Partial Public Class Eventos


#Region "SUB DE PROCESO DE ASIENTOS"

    ''' <summary>
    ''' Year-and-month version: the year comes from txtano and the month range from the cmbdesde and
    ''' cmbhasta combo values. Every path returns 0, either explicitly or by falling off the end
    ''' with the Integer default.
    ''' </summary>
    Private Function Imprime_Balances(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim codemp As String
        Dim short_name As String
        Dim sSuperInt As String
        Dim borrador As String
        Dim vexcel As String
        Dim titulo1 As String
        Dim titulo2 As String
        Dim titulo3 As String
        Dim decimales As Integer
        Dim desval As String
        Dim oForm As SAPbouiCOM.Form
        Dim strano As String
        Dim blBaseLocal As Boolean
        Dim otxtano As SAPbouiCOM.EditText
        Dim ocmbdesde As SAPbouiCOM.ComboBox
        Dim ocmbhasta As SAPbouiCOM.ComboBox
        Dim ochkbor As SAPbouiCOM.CheckBox
        Dim ochkprg As SAPbouiCOM.CheckBox
        Dim ochkexcel As SAPbouiCOM.CheckBox
        Dim ocmbtipo As SAPbouiCOM.ComboBox
        Dim strmes As String
        Dim strmesh As String
        Dim itotctb As SAPbouiCOM.ComboBox
        Dim iyear As Integer
        Dim lmoneda As String
        Dim oval As SAPbouiCOM.OptionBtn
        Dim oval2 As SAPbouiCOM.OptionBtn
        Dim iversion As Integer
        Dim lnro_dec As Integer
        Dim stipolibro As String = ""

        ' The SQL version number decides only whether the button_loc and button_sis option buttons
        ' are read; at 800000 or below the report always uses the local base.
        iversion = OBJSCORE.GetVersion_SQL("")
        oForm = App.Forms.Item(pVal.FormUID)
        otxtano = oForm.Items.Item("txtano").Specific
        strano = otxtano.String
        ochkbor = oForm.Items.Item("chkbor").Specific
        ochkexcel = oForm.Items.Item("chkexcel").Specific
        ocmbdesde = oForm.Items.Item("cmbdesde").Specific
        ocmbhasta = oForm.Items.Item("cmbhasta").Specific
        ocmbtipo = oForm.Items.Item("cmbtipo").Specific

        strmes = ocmbdesde.Selected.Value
        strmesh = ocmbhasta.Selected.Value
        blBaseLocal = True
        ' Neither button selected or button_loc selected gives local; only button_sis alone gives
        ' the system base, e.g. loc=False and sis=True sets blBaseLocal to False.
        If iversion > 800000 Then
            oval = oForm.Items.Item("button_loc").Specific
            oval2 = oForm.Items.Item("button_sis").Specific
            If oval.Selected = False And oval2.Selected = False Then
                blBaseLocal = True
            Else
                If oval.Selected = True Then
                    blBaseLocal = True
                Else
                    blBaseLocal = False
                End If
            End If
        End If

        ' The draft and Excel choices travel to the Report as "Y"/"N" strings, not as Booleans.
        If ochkbor.Checked Then
            borrador = "Y"
        Else
            borrador = "N"
        End If
        If ochkexcel.Checked Then
            vexcel = "Y"
        Else
            vexcel = "N"
        End If

        Dim dtt As New DataTable
        short_name = gral_CompnyName


        stipolibro = ocmbtipo.Selected.Value
        ' An empty book type stops here, before any thread is started or query is run.
        If stipolibro.ToString.Trim = "" Then
            App.MessageBox("Debe Seleccionar Tipo de Libro")
            Return 0
        End If

        ' Decimals and currency both depend on blBaseLocal, so they must come after the option
        ' buttons are read; the currency text is appended to titulo1.
        decimales = OBJSCORE.Getdecimales(blBaseLocal)
        lmoneda = OBJSCORE.MonedaImpresion(blBaseLocal)

        Dim fecha1, fecha2 As Integer
        Dim fechatit As String
        ' The combo values are month numbers that go to GetBalance8 together with the year, not
        ' dates.
        fecha1 = CInt(strmes)
        fecha2 = CInt(strmesh)

        ' Both report types call GetBalance8 with identical arguments; only the title text differs
        ' between the two branches.
        If ltipo = "BA8" Then
            titulo1 = " B A L A N C E    G E N E R A L     " & lmoneda
            Try
                ' The form id and active flag are assigned before Start so they are already set
                ' when the status thread begins.
                threadADO_FormUID = "frmbalance"
                bProcessADOActive = True
                ProcessADOThread = New Threading.Thread(AddressOf ProcesaStatusParalelo)
                ' The status thread runs in a single-threaded apartment.
                ProcessADOThread.SetApartmentState(System.Threading.ApartmentState.STA)
                ProcessADOThread.Start()
                ' CInt(strano) sits inside the Try, so a non-numeric year is handled just like
                ' any failure of GetBalance8: the error is shown and no report is produced.
                dtt = OBJSCORE.GetBalance8(stipolibro, CInt(strano), fecha1, fecha2, blBaseLocal, decimales)
                ' Resetting the flag on both the normal and the catch path keeps it from staying
                ' True after a failed fetch.
                bProcessADOActive = False
            Catch ex As Exception
                bProcessADOActive = False
                App.MessageBox(ex.Message)
                Return 0
            End Try
        End If

        If ltipo = "BA4" Then
            titulo1 = "B A L A N C E   D E   C O M P R O B A C I O N     " & lmoneda
            Try
                threadADO_FormUID = "frmbalance"
                bProcessADOActive = True
                ProcessADOThread = New Threading.Thread(AddressOf ProcesaStatusParalelo)
                ProcessADOThread.SetApartmentState(System.Threading.ApartmentState.STA)
                ProcessADOThread.Start()
                dtt = OBJSCORE.GetBalance8(stipolibro, CInt(strano), fecha1, fecha2, blBaseLocal, decimales)
                bProcessADOActive = False
            Catch ex As Exception
                bProcessADOActive = False
                App.MessageBox(ex.Message)
                Return 0
            End Try
        End If

        ' The subtitle uses the combos' Descriptions (display text) instead of the numeric Values
        ' passed to the query.
        titulo2 = "(Desde  : " & ocmbdesde.Selected.Description & "  Hasta : " & ocmbhasta.Selected.Description & " del " & strano & ")"

        titulo3 = ""

        ' Zero rows from an empty result gives a message instead of
        ' a report.
        If dtt.Rows.Count <> 0 Then

            ' The Report receives the table, type, flags, titles and decimal count before
            ' OpenReport; the company name comes from BranchNombre.
            Dim r As New Report
            r.dtt = dtt
            r.ltipo = ltipo
            r.excelflag = vexcel
            r.empresa = BranchNombre
            r.borrador = borrador
            r.titulo1 = titulo1
            r.titulo2 = titulo2
            r.titulo3 = titulo3
            r.nro_dec = decimales
            r.OpenReport()
        Else
            App.MessageBox("Nada en el rango especificado")
        End If
    End Function

    ''' <summary>
    ''' Date-range version: the period comes from the FecDesde and FecHasta edit texts and is
    ''' fetched with GetBalance8_Tipo. The rest of its flow matches Imprime_Balances, and it also
    ''' returns 0 on every path.
    ''' </summary>
    Private Function Imprime_Balances_Raltevio(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim codemp As String
        Dim short_name As String
        Dim sSuperInt As String
        Dim borrador As String
        Dim vexcel As String
        Dim titulo1 As String
        Dim titulo2 As String

        Dim titulo3 As String
        Dim decimales As Integer
        Dim desval As String
        Dim oForm As SAPbouiCOM.Form
        Dim strano As String
        Dim blBaseLocal As Boolean
        Dim otxtano As SAPbouiCOM.EditText
        Dim ocmbdesde As SAPbouiCOM.ComboBox
        Dim ocmbhasta As SAPbouiCOM.ComboBox
        Dim ochkbor As SAPbouiCOM.CheckBox
        Dim ochkprg As SAPbouiCOM.CheckBox
        Dim ochkexcel As SAPbouiCOM.CheckBox
        Dim ocmbtipo As SAPbouiCOM.ComboBox
        Dim strmes As String
        Dim strmesh As String
        Dim itotctb As SAPbouiCOM.ComboBox
        Dim iyear As Integer
        Dim lmoneda As String
        Dim oval As SAPbouiCOM.OptionBtn
        Dim oval2 As SAPbouiCOM.OptionBtn
        Dim iversion As Integer
        Dim lnro_dec As Integer
        Dim stipolibro As String = ""

        Dim dFecIni, dFecFin As Date
        Dim ofecdesde, ofechasta As SAPbouiCOM.EditText
        Dim strfecdesde, strfechasta As String

        iversion = OBJSCORE.GetVersion_SQL("")
        oForm = App.Forms.Item(pVal.FormUID)
        ochkbor = oForm.Items.Item("chkbor").Specific
        ochkexcel = oForm.Items.Item("chkexcel").Specific
        ocmbtipo = oForm.Items.Item("cmbtipo").Specific

        ofecdesde = oForm.Items.Item("FecDesde").Specific
        ofechasta = oForm.Items.Item("FecHasta").Specific
        strfecdesde = ofecdesde.String
        strfechasta = ofechasta.String
        ' The edit-text strings become Dates through Visual Basic's implicit String-to-Date
        ' conversion, which follows the current culture's date format.
        dFecIni = ofecdesde.String
        dFecFin = ofechasta.String
        ' Only a reversed range is rejected, and an equal start and end date is allowed; Exit
        ' Function yields the default 0.
        If dFecIni > dFecFin Then
            App.StatusBar.SetText("Error en rango de fechas...reingrese", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Exit Function
        End If


        blBaseLocal = True
        If iversion > 800000 Then
            oval = oForm.Items.Item("button_loc").Specific
            oval2 = oForm.Items.Item("button_sis").Specific
            If oval.Selected = False And oval2.Selected = False Then
                blBaseLocal = True
            Else
                If oval.Selected = True Then
                    blBaseLocal = True
                Else
                    blBaseLocal = False
                End If
            End If
        End If

        If ochkbor.Checked Then
            borrador = "Y"
        Else
            borrador = "N"
        End If
        If ochkexcel.Checked Then
            vexcel = "Y"
        Else
            vexcel = "N"
        End If

        Dim dtt As New DataTable
        short_name = gral_CompnyName


        stipolibro = ocmbtipo.Selected.Value
        If stipolibro.ToString.Trim = "" Then
            App.MessageBox("Debe Seleccionar Tipo de Libro")
            Return 0
        End If

        decimales = OBJSCORE.Getdecimales(blBaseLocal)
        lmoneda = OBJSCORE.MonedaImpresion(blBaseLocal)

        Dim fecha1, fecha2, fechatit As String
        ' Builds ODBC date escape literals of the form {d'yyyy-mm-dd'}; Right("0" & n, 2)
        ' zero-pads, so month 3 gives "03" and month 11 gives "011" trimmed to "11".
        fecha1 = "{d'" & dFecIni.Year & "-" & Right("0" & dFecIni.Month, 2) & "-" & Right("0" & dFecIni.Day, 2) & "'}"
        fecha2 = "{d'" & dFecFin.Year & "-" & Right("0" & dFecFin.Month, 2) & "-" & Right("0" & dFecFin.Day, 2) & "'}"
        ' The year argument is taken from the start date only, so a range that crosses a year end
        ' still passes the starting year.
        strano = dFecIni.Year
        If ltipo = "BA8" Then
            titulo1 = " B A L A N C E    G E N E R A L     " & lmoneda
            Try
                ' This routine tags the status thread with "frmbalancexx" instead of the
                ' "frmbalance" used by the year-and-month version.
                threadADO_FormUID = "frmbalancexx"
                bProcessADOActive = True
                ProcessADOThread = New Threading.Thread(AddressOf ProcesaStatusParalelo)
                ProcessADOThread.SetApartmentState(System.Threading.ApartmentState.STA)
                ProcessADOThread.Start()

                dtt = OBJSCORE.GetBalance8_Tipo(stipolibro, CInt(strano), fecha1, fecha2, blBaseLocal, decimales)
                bProcessADOActive = False
            Catch ex As Exception
                bProcessADOActive = False
                App.MessageBox(ex.Message)
                Return 0
            End Try
        End If

        If ltipo = "BA4" Then
            titulo1 = "B A L A N C E   D E   C O M P R O B A C I O N     " & lmoneda
            Try
                threadADO_FormUID = "frmbalancexx"
                bProcessADOActive = True
                ProcessADOThread = New Threading.Thread(AddressOf ProcesaStatusParalelo)
                ProcessADOThread.SetApartmentState(System.Threading.ApartmentState.STA)
                ProcessADOThread.Start()
                ' The trial balance branch sends the same book type, year, literals, base flag and
                ' decimals as the general balance branch.
                dtt = OBJSCORE.GetBalance8_Tipo(stipolibro, CInt(strano), fecha1, fecha2, blBaseLocal, decimales)
                bProcessADOActive = False
            Catch ex As Exception
                bProcessADOActive = False
                App.MessageBox(ex.Message)
                Return 0
            End Try
        End If

        ' The subtitle shows day-month-year, e.g. day 5 and month 3 print as "05-03-" followed by
        ' the year, which is the reverse order of the query literals.
        titulo2 = "(Desde  : " & Right("0" & dFecIni.Day, 2) & "-" & Right("0" & dFecIni.Month, 2) & "-" & dFecIni.Year & " Hasta  : " & Right("0" & dFecFin.Day, 2) & "-" & Right("0" & dFecFin.Month, 2) & "-" & dFecFin.Year & ")"

        titulo3 = ""

        ' As in the year-and-month version, an unrecognised ltipo reaches this test with the empty
        ' table created earlier.
        If dtt.Rows.Count <> 0 Then

            Dim r As New Report
            r.dtt = dtt
            r.ltipo = ltipo
            r.excelflag = vexcel
            r.empresa = BranchNombre
            r.borrador = borrador
            r.titulo1 = titulo1
            r.titulo2 = titulo2
            r.titulo3 = titulo3
            r.nro_dec = decimales
            r.OpenReport()
        Else
            App.MessageBox("Nada en el rango especificado")
        End If
    End Function

#End Region

End Class
