' Builds and opens the general ledger report from a form's filter controls, and sets up
' choose-from-list pickers for auxiliary-book forms. Imprime_Mayor reads the book type, date
' range, account range and check boxes. It picks the query variant from the SQL version and
' gral_Diario, and fetches rows into a DataTable while a status thread runs. It then passes titles
' and flags to a Report object. AddChooseFromList_AUXILIARES registers ChooseFromList objects with
' fixed filter conditions on the form, chosen by book code and form id.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Threading

Partial Public Class Eventos

    ''' <summary>
    ''' Returns 0 on every path, because the return value is never set to anything else. The only
    ''' success outcome is the report opening. Only ltipo "MAY" runs a query. Any other value leaves
    ''' dtp1 empty, so the user sees the "Nada en el rango especificado" message.
    ''' </summary>
    Private Function Imprime_Mayor(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim Company As String
        Dim Titulo1 As String = ""
        Dim Titulo2, Titulo3 As String
        Dim borrador, libro_sin_mov, DESDE, HASTA, DESDEC, HASTAC, desde1, hasta1, excelflag As String
        Dim linea As String
        Dim formsp_sn As Boolean
        Dim nro_decimal As Integer
        Dim espmon As String
        Dim TipoSQL, i2 As Integer
        TipoSQL = OBJSCORE.GetVersion_SQL("")
        Dim oform As SAPbouiCOM.Form = App.Forms.Item(pVal.FormUID)
        Dim chkborrador As SAPbouiCOM.CheckBox = oform.Items.Item("chkbor").Specific
        Dim checkexcel As SAPbouiCOM.CheckBox = oform.Items.Item("chkexcel").Specific
        Dim checkvacio As SAPbouiCOM.CheckBox = oform.Items.Item("chk_sin_mv").Specific
        Dim txtdesde As SAPbouiCOM.EditText = oform.Items.Item("txtdesde").Specific
        Dim txthasta As SAPbouiCOM.EditText = oform.Items.Item("txthasta").Specific
        Dim txtctadesde As SAPbouiCOM.EditText = oform.Items.Item("ctadesde").Specific
        Dim txtctahasta As SAPbouiCOM.EditText = oform.Items.Item("ctahasta").Specific
        Dim b1 As SAPbouiCOM.OptionBtn
        Dim b2 As SAPbouiCOM.OptionBtn
        Dim cmbcuenta As SAPbouiCOM.ComboBox = oform.Items.Item("cmbtipo").Specific
        ' The combo's selected value is the book type. It is validated before any other work, and
        ' later it is passed as the first argument to GetMayor and GetMayor_TIPO.
        linea = cmbcuenta.Selected.Value
        If linea.ToString.Trim = "" Then
            App.MessageBox("Debe Seleccionar Tipo de Libro")
            Imprime_Mayor = 0
            Exit Function
        End If
        ' Defaults to True. It changes only when the SQL version number exceeds 800000 and the
        ' second option button is the one selected. If neither button or the first is selected, it
        ' stays True.
        formsp_sn = True
        If TipoSQL > 800000 Then
            b1 = oform.Items.Item("button_loc").Specific
            b2 = oform.Items.Item("button_sis").Specific
            If b1.Selected = False And b2.Selected = False Then
                formsp_sn = True
            Else
                If b1.Selected = True Then
                    formsp_sn = True
                Else
                    formsp_sn = False
                End If
            End If
        End If
        DESDE = txtdesde.String
        HASTA = txthasta.String

        DESDEC = txtctadesde.String
        HASTAC = txtctahasta.String

        Dim dtp1 As New DataTable
        If chkborrador.Checked = True Then
            borrador = "Y"
        Else
            borrador = "N"
        End If
        If checkexcel.Checked = True Then
            excelflag = "Y"
        Else
            excelflag = "N"
        End If
        If checkvacio.Checked = True Then
            libro_sin_mov = "Y"
        Else
            libro_sin_mov = "N"
        End If
        Company = gral_CompnyName
        ' Decimals and print currency are taken from formsp_sn here, before the SQL 2000 branch
        ' may force formsp_sn to True and nro_decimal to 0. The currency text in Titulo1 therefore
        ' reflects the button choice even on that path.
        nro_decimal = OBJSCORE.Getdecimales(formsp_sn)
        espmon = OBJSCORE.MonedaImpresion(formsp_sn)

        ' Both dates pass through Getfecha, and the converted values are what the queries receive.
        ' The raw text in DESDE and HASTA is kept only for Titulo2.
        desde1 = OBJSCORE.Getfecha(DESDE)
        hasta1 = OBJSCORE.Getfecha(HASTA)
        ' Takes four characters starting at position 4 of the converted start date. Val yields 0
        ' if they are not numeric.
        i2 = Val(Mid(desde1, 4, 4))
        Version_SQL_2000 = OBJSCORE.GetVersion_SQL_2000("")
        Select Case ltipo
            Case "MAY"
                Titulo1 = " L I B R O   M A Y O R"

                Titulo1 = Titulo1 & "       " & espmon


                ' Empty account bounds become the words "Inicio" and "Final". These are what the
                ' queries receive and what appears in the draft's account-range title.
                If DESDEC = "" Then DESDEC = "Inicio"
                If HASTAC = "" Then HASTAC = "Final"
                Try
                    dtp1.Clear()
                Catch ex As Exception
                End Try
                ' The SQL 2000 variants take no book-type argument, and this path always uses
                ' local-currency formatting with 0 decimals. That 0 also reaches the report
                ' through nro_dec.
                If Version_SQL_2000 = "8.00" Then
                    formsp_sn = True
                    nro_decimal = 0
                    Try
                        ' The form id and the active flag are set before the status thread starts.
                        ' The flag is set back to False on both the success and exception paths,
                        ' so it is cleared however the query ends.
                        threadADO_FormUID = "frmlibmay"
                        bProcessADOActive = True
                        ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                        ' The status thread is started in a single-threaded apartment before the
                        ' blocking query call below.
                        ProcessADOThread.SetApartmentState(ApartmentState.STA)
                        ProcessADOThread.Start()

                        ' When gral_Diario is "Y", the _TIPO query variant is used. Otherwise the
                        ' plain one is used, with identical remaining arguments.
                        If gral_Diario = "Y" Then
                            dtp1 = OBJSCORE.GetMayor_sql2000_TIPO(Trim(DESDEC), Trim(HASTAC), desde1, hasta1, libro_sin_mov, formsp_sn, nro_decimal)
                        Else
                            dtp1 = OBJSCORE.GetMayor_sql2000(Trim(DESDEC), Trim(HASTAC), desde1, hasta1, libro_sin_mov, formsp_sn, nro_decimal)
                        End If
                        bProcessADOActive = False
                    Catch ex As Exception
                        bProcessADOActive = False
                        App.MessageBox(ex.Message)
                        Imprime_Mayor = 0
                        Exit Function
                    End Try
                Else
                    Try
                        threadADO_FormUID = "frmlibmay"
                        bProcessADOActive = True
                        ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                        ProcessADOThread.SetApartmentState(ApartmentState.STA)
                        ProcessADOThread.Start()

                        If gral_Diario = "Y" Then
                            dtp1 = OBJSCORE.GetMayor_TIPO(linea, Trim(DESDEC), Trim(HASTAC), desde1, hasta1, libro_sin_mov, formsp_sn, nro_decimal)
                        Else
                            dtp1 = OBJSCORE.GetMayor(linea, Trim(DESDEC), Trim(HASTAC), desde1, hasta1, libro_sin_mov, formsp_sn, nro_decimal)
                        End If

                        bProcessADOActive = False
                    Catch ex As Exception
                        bProcessADOActive = False
                        App.MessageBox(ex.Message)
                        ' This exit leaves the return value at its default of 0, matching the
                        ' explicit assignment on the SQL 2000 error path.
                        Exit Function
                    End Try
                End If
        End Select

        Titulo2 = "(Desde el : " & DESDE & "  Hasta el : " & HASTA & ")"
        Titulo3 = ""
        ' The account-range subtitle appears only for ledger reports in draft mode. In all other
        ' cases Titulo3 stays empty.
        If ltipo = "MAY" And borrador = "Y" Then Titulo3 = "Cuenta desde : " & Trim(DESDEC) & " al " & Trim(HASTAC)

        ' Builds "dtt" plus the book code plus a zero-padded time. For example, "MAY" at 9:05:07
        ' gives "dttMAY090507", because Right("00" & 9, 2) is "09".
        linea = "dtt" + ltipo + _
        Right("00" & Date.Now.Hour, 2) + _
        Right("00" & Date.Now.Minute, 2) + _
        Right("00" & Date.Now.Second, 2)

        ' The report is built only when the query returned rows, so an empty result never reaches
        ' OpenReport.
        If dtp1.Rows.Count <> 0 Then
            Dim Reportes As New Report
            Reportes.dtt = dtp1
            Reportes.ltipo = ltipo
            Reportes.excelflag = excelflag
            ' The report's company name comes from BranchNombre, not from the Company value read
            ' earlier.
            Reportes.empresa = BranchNombre
            Reportes.borrador = borrador
            Reportes.titulo1 = Titulo1
            Reportes.titulo2 = Titulo2
            Reportes.titulo3 = Titulo3
            Reportes.nro_dec = nro_decimal
            ' Every property is assigned before OpenReport, which receives the data table, flags,
            ' titles and decimal count through them.
            Reportes.OpenReport()
        Else
            App.MessageBox("Nada en el rango especificado")
        End If
    End Function

    ''' <summary>
    ''' One creation-params object is reused for every list. UniqueID and ObjectType are set again
    ''' before each Add, so each Add registers a list with those current values. Object type "1"
    ''' lists are filtered on account fields (LocManTran, Postable), and type "2" lists on CardType.
    ''' CardType "C" is used for the receivable books and "S" for the payable books.
    ''' </summary>
    Private Sub AddChooseFromList_AUXILIARES(ByVal FormUID As String, ByVal frm As SAPbouiCOM.Form, ByVal libro_aux As String)
        Try

            Dim oCons As SAPbouiCOM.Conditions
            Dim oCon As SAPbouiCOM.Condition
            Dim ocfl As SAPbouiCOM.ChooseFromList
            Dim oCFLs As SAPbouiCOM.ChooseFromListCollection
            Dim oCFLCreationParams As SAPbouiCOM.ChooseFromListCreationParams
            oCFLs = frm.ChooseFromLists
            oCFLCreationParams = App.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_ChooseFromListCreationParams)

            Select Case libro_aux
                Case "CXC"

                    oCFLCreationParams.MultiSelection = False
                    oCFLCreationParams.ObjectType = "1"
                    oCFLCreationParams.UniqueID = "CFL1"
                    ' Each condition is built on the collection returned by GetConditions. The
                    ' filter takes effect only once SetConditions is called with that edited
                    ' collection.
                    ocfl = oCFLs.Add(oCFLCreationParams)
                    oCons = ocfl.GetConditions()
                    oCon = oCons.Add()
                    oCon.Alias = "LocManTran"
                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCon.CondVal = "Y"
                    ocfl.SetConditions(oCons)

                    oCFLCreationParams.MultiSelection = False
                    oCFLCreationParams.ObjectType = "2"
                    oCFLCreationParams.UniqueID = "CFL2"
                    ocfl = oCFLs.Add(oCFLCreationParams)
                    oCons = ocfl.GetConditions()
                    oCon = oCons.Add()
                    oCon.Alias = "CardType"
                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCon.CondVal = "C"
                    ocfl.SetConditions(oCons)

                Case "CXR"
                    oCFLCreationParams.MultiSelection = False
                    oCFLCreationParams.ObjectType = "2"
                    oCFLCreationParams.UniqueID = "CFL2"
                    ocfl = oCFLs.Add(oCFLCreationParams)
                    oCons = ocfl.GetConditions()
                    oCon = oCons.Add()
                    oCon.Alias = "CardType"
                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCon.CondVal = "C"
                    ocfl.SetConditions(oCons)
                Case "PXC"
                    oCFLCreationParams.MultiSelection = False
                    oCFLCreationParams.ObjectType = "1"
                    oCFLCreationParams.UniqueID = "CFL1"
                    ocfl = oCFLs.Add(oCFLCreationParams)
                    oCons = ocfl.GetConditions()
                    oCon = oCons.Add()
                    oCon.Alias = "LocManTran"
                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCon.CondVal = "Y"
                    ocfl.SetConditions(oCons)

                    oCFLCreationParams.MultiSelection = False
                    oCFLCreationParams.ObjectType = "2"
                    oCFLCreationParams.UniqueID = "CFL2"
                    ocfl = oCFLs.Add(oCFLCreationParams)
                    oCons = ocfl.GetConditions()
                    oCon = oCons.Add()
                    oCon.Alias = "CardType"
                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCon.CondVal = "S"
                    ocfl.SetConditions(oCons)
                Case "PXR"
                    oCFLCreationParams.MultiSelection = False
                    oCFLCreationParams.ObjectType = "2"
                    oCFLCreationParams.UniqueID = "CFL2"
                    ocfl = oCFLs.Add(oCFLCreationParams)
                    oCons = ocfl.GetConditions()
                    oCon = oCons.Add()
                    oCon.Alias = "CardType"
                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCon.CondVal = "S"
                    ocfl.SetConditions(oCons)
                ' The "MXC" book registers just one list, on object type "1", restricted to
                ' Postable = "Y".
                Case "MXC"
                    oCFLCreationParams.MultiSelection = False
                    oCFLCreationParams.ObjectType = "1"
                    oCFLCreationParams.UniqueID = "CFL1"
                    ocfl = oCFLs.Add(oCFLCreationParams)
                    oCons = ocfl.GetConditions()
                    oCon = oCons.Add()
                    oCon.Alias = "Postable"
                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCon.CondVal = "Y"
                    ocfl.SetConditions(oCons)
            End Select

            ' Independently of the book code, the "frmlibmay" form gets a "CFL2" list on object
            ' type "1" restricted to Postable = "Y".
            Select Case FormUID
                Case "frmlibmay"
                    oCFLCreationParams.MultiSelection = False
                    oCFLCreationParams.ObjectType = "1"
                    oCFLCreationParams.UniqueID = "CFL2"
                    ocfl = oCFLs.Add(oCFLCreationParams)
                    oCons = ocfl.GetConditions()
                    oCFLCreationParams.MultiSelection = False
                    oCon = oCons.Add()
                    oCon.Alias = "Postable"
                    oCon.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oCon.CondVal = "Y"
                    ocfl.SetConditions(oCons)
            End Select

        Catch ex As Exception
            ' Any failure while adding lists is shown in a message box using Err.Description and
            ' is not rethrown. The caller continues with whatever lists were added before the
            ' error.
            MsgBox(Err.Description)
        End Try

    End Sub

End Class
