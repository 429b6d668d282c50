' Builds one of several accounting book reports from the options on a SAP Business One form and
' opens it through Report. Imprime_Libros reads the date range, the draft and Excel checkboxes,
' the type selectors and, on newer versions, a local/system currency choice. It then uses the
' ltipo code to pick a view check and a fetch on OBJSCORE. Around each fetch it sets the shared
' fields threadADO_FormUID, bProcessADOActive and ProcessADOThread, runs ProcesaStatusParalelo on
' a separate STA thread, then clears the flag and aborts that thread. A failed check, a failed
' fetch or an empty result shows a message box and returns 0; only the path that reaches
' OpenReport returns RTN_SUCCESS.
Imports System.Data.SqlClient
Imports System.Threading

Partial Public Class Eventos

#Region "Imprime_Libros"
    ''' <summary>
    ''' ltipo selects the book: BOL, VTA, COM, F29, H62, HON, DIA or NUL. Controls are looked up on
    ''' the form named by pVal.FormUID, while the FormUID argument is the one handed to the status
    ''' thread through threadADO_FormUID. The return stays at the Integer default of 0 on every
    ''' early Exit Function.
    ''' </summary>
    Private Function Imprime_Libros(ByVal ltipo As String, ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer

        Dim sCmp As String
        Dim sFiltro As String
        Dim sZCLA As String
        Dim oForms As SAPbouiCOM.Form
        Dim txtdesde, txthasta As SAPbouiCOM.EditText
        Dim chkBorrador, chkExcel, chkRezago As SAPbouiCOM.CheckBox
        Dim tipDetalle As SAPbouiCOM.ComboBox
        Dim DetdeTipo As SAPbouiCOM.ComboBox
        Dim RBN9, RBN10 As SAPbouiCOM.OptionBtn
        Dim decimales As Integer
        Dim descBor As String
        Dim tip As String = ""
        Dim exclu, cmp, rezago As String
        Dim tipofecha As String
        Dim Titulo, por, cmptipo As String
        Dim oDataTable As DataTable
        Dim m_Version, BoletaRef As Integer
        Dim sDesde, sHasta, FechaDesde, FechaHasta, fechaContable As String
        Dim boleta, borrador, excelflag As String
        Dim moneda_local As Boolean
        oDataTable = New DataTable
        Try
            ' U_Ivaexe from row 0 of config "1" is embedded later inside a single-quoted literal
            ' in sFiltro, so each quote is doubled first (O'X becomes O''X). An empty config table
            ' makes Rows(0) throw, and the generic Catch turns that into exclu = "", which means
            ' no column exclusion.
            oDataTable = OBJSCORE.GetConfig("1")
            exclu = oDataTable.Rows(0).Item("U_Ivaexe").ToString.Replace("'", "''")
        Catch ex As SqlException
            exclu = ""
        Catch ex As Exception
            exclu = ""
        End Try

        ' m_Version is compared only against 800000 below, to decide whether the currency option
        ' buttons exist and are read.
        m_Version = OBJSCORE.GetVersion_SQL("")
        oForms = App.Forms.Item(pVal.FormUID)
        chkBorrador = oForms.Items.Item("chkbor").Specific
        chkExcel = oForms.Items.Item("chkexcel").Specific
        txtdesde = oForms.Items.Item("txtdesde").Specific
        txthasta = oForms.Items.Item("txthasta").Specific
        tipDetalle = oForms.Items.Item("txtpor").Specific
        DetdeTipo = oForms.Items.Item("cmbtipo").Specific
        ' sDesde holds the txtdesde text (range start) and sHasta the txthasta text (range
        ' end); both also appear in the subtitle.
        sDesde = txtdesde.String
        sHasta = txthasta.String
        BoletaRef = 0
        boleta = "N"
        ' Only VTA reads the chkbol box (held in chkRezago) into boleta and takes BoletaRef from
        ' cmbtipo. For every other book, boleta stays "N" unless a later case changes it. The
        ' selected value must convert to Integer.
        If ltipo = "VTA" Then
            chkRezago = oForms.Items.Item("chkbol").Specific
            If chkRezago.Checked = False Then
                boleta = "N"
            Else
                boleta = "Y"
            End If
            BoletaRef = DetdeTipo.Selected.Value
        End If
        ' cmptipo is assigned only for NUL and read only in the NUL case.
        If ltipo = "NUL" Then
            cmptipo = DetdeTipo.Selected.Value
        End If
        ' tip keeps its "" default except for DIA, the only book that passes it to a fetch.
        If ltipo = "DIA" Then
            tip = DetdeTipo.Selected.Value
        End If
        oDataTable = New DataTable
        ' Both flags go to Report as "Y"/"N" strings. borrador also decides whether HON and H62
        ' get the date-basis subtitle built after the Select.
        If chkBorrador.Checked = True Then borrador = "Y" Else borrador = "N"
        If chkExcel.Checked = True Then excelflag = "Y" Else excelflag = "N"
        BranchNombre = gral_CompnyName

        ' Getfecha converts the raw start and end text for the fetch calls. fechaContable is
        ' derived from the end text alone through Getfecha_1 and is used only by the DIA fetches.
        FechaDesde = OBJSCORE.Getfecha(sDesde)
        FechaHasta = OBJSCORE.Getfecha(sHasta)
        fechaContable = OBJSCORE.Getfecha_1(sHasta)
        moneda_local = True
        ' The button_loc/button_sis choice is read only above 800000; otherwise moneda_local stays
        ' True.
        If m_Version > 800000 Then
            Select Case ltipo
                Case "VTA", "COM", "H62", "F29", "HON", "DIA"
                    RBN9 = oForms.Items.Item("button_loc").Specific
                    RBN10 = oForms.Items.Item("button_sis").Specific
                    ' With neither option selected, or with button_loc selected, moneda_local
                    ' stays True. Only button_sis alone sets it False, which switches the view
                    ' checks, decimals and print currency to their _SY or system variants.
                    If RBN9.Selected = False And RBN10.Selected = False Then
                        moneda_local = True
                    Else
                        If RBN9.Selected = True Then


                            moneda_local = True
                        Else
                            moneda_local = False
                        End If
                    End If

            End Select
        End If


        ' An ltipo matching no case skips every fetch and leaves oDataTable as the empty table
        ' created before, so the function ends at the "Nada en el rango especificado" message.
        Select Case ltipo
            Case "BOL"
                '  bol, 0
                Titulo = " L I B R O   D E   B O L E T A S "
                ' Every view check asks GetCamposTabla for a TOTAL column in the view. Zero rows
                ' means the view is treated as incomplete and the report is abandoned before any
                ' fetch. BOL has no currency variant of this view.
                oDataTable = OBJSCORE.GetCamposTabla("LIBRO_BOLETAS", "COLUMN_NAME = 'TOTAL'")
                If oDataTable.Rows.Count = 0 Then
                    App.MessageBox("Vista (LIBRO_BOLETAS) está Incompleta." & vbNewLine & "Ejecute Asignar Códigos de Impuestos.", 1, "Ok", "", "")
                    Exit Function
                End If
                oDataTable.Clear()
                Try
                    threadADO_FormUID = FormUID
                    bProcessADOActive = True
                    ' The flag is set and the form id stored before the STA status thread starts,
                    ' so ProcesaStatusParalelo sees both while the fetch runs on this thread. The
                    ' same order repeats in every case below.
                    ProcessADOThread = New Thread(New ThreadStart(AddressOf ProcesaStatusParalelo))
                    ProcessADOThread.SetApartmentState(ApartmentState.STA)
                    ProcessADOThread.Start()
                    ' If the fetch throws, the outer Catch clears the flag, shows the error
                    ' message and the function returns 0.
                    oDataTable = OBJSCORE.GetBoletas(FechaDesde, FechaHasta)
                    bProcessADOActive = False
                    Try
                        ' Abort sits in its own Try so an exception from aborting is swallowed,
                        ' rather than reaching the outer Catch and discarding a table that was
                        ' already fetched.
                        ProcessADOThread.Abort()
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                    bProcessADOActive = False
                    App.MessageBox(ex.Message, 1, "Ok", "", "")
                    Exit Function
                End Try

            Case "VTA"
                '  "V", 1
                If moneda_local = True Then
                    oDataTable = OBJSCORE.GetCamposTabla("LIBRO_VENTAS", "COLUMN_NAME = 'TOTAL'")
                Else
                    oDataTable = OBJSCORE.GetCamposTabla("LIBRO_VENTAS_SY", "COLUMN_NAME = 'TOTAL'")
                End If
                If oDataTable.Rows.Count = 0 Then
                    App.MessageBox("Vista (LIBRO_VENTAS) está Incompleta." & vbNewLine & "Ejecute Asignar Códigos de Impuestos.", 1, "Ok", "", "")
                    Exit Function
                End If
                oDataTable.Clear()

                If moneda_local = True Then
                    oDataTable = OBJSCORE.GetCamposTabla("LIBRO_VENTAS", "COLUMN_NAME = 'TOTAL'")
                Else
                    oDataTable = OBJSCORE.GetCamposTabla("LIBRO_VENTAS_SY", "COLUMN_NAME = 'TOTAL'")
                End If
                ' Decimals and print currency depend on moneda_local, and the currency is appended
                ' to the title.
                decimales = OBJSCORE.Getdecimales(moneda_local)
                cmp = OBJSCORE.MonedaImpresion(moneda_local)

                sFiltro = ""
                ' sFiltro is built only when exclu is not empty. Its form depends on Motor: an
                ' unquoted Column_Name for "SQL" and a double-quoted "COLUMN_NAME" for "HANA". Any
                ' other Motor value leaves it "". With exclu = X on SQL it becomes " AND
                ' Column_Name <>  'X' ".
                If exclu <> "" Then
                    Select Case Motor
                        Case "SQL"
                            sFiltro = " AND Column_Name <>  '" & exclu & "' "
                        Case "HANA"
                            sFiltro = " AND " & Chr(34) & "COLUMN_NAME" & Chr(34) & " <>  '" & exclu & "' "
                    End Select
                End If
                Titulo = " L I B R O   D E   V E N T A S     " & cmp
                Try
                    threadADO_FormUID = FormUID
                    bProcessADOActive = True
                    ProcessADOThread = New Thread(New ThreadStart(AddressOf ProcesaStatusParalelo))
                    ProcessADOThread.SetApartmentState(ApartmentState.STA)
                    ProcessADOThread.Start()
                    ' VTA is the only fetch that receives boleta, along with BoletaRef,
                    ' moneda_local, decimales and the exclusion filter.
                    oDataTable = OBJSCORE.GetVentas(FechaDesde, FechaHasta, boleta, BoletaRef, moneda_local, decimales, sFiltro)
                    bProcessADOActive = False
                    Try
                        ProcessADOThread.Abort()
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                    bProcessADOActive = False
                    App.MessageBox(ex.Message, 1, "Ok", "", "")
                    Exit Function
                End Try

            Case "COM"
                '  com, 2
                BoletaRef = DetdeTipo.Selected.Value
                If moneda_local = True Then
                    oDataTable = OBJSCORE.GetCamposTabla("LIBRO_COMPRAS", "COLUMN_NAME = 'TOTAL'")
                Else
                    oDataTable = OBJSCORE.GetCamposTabla("LIBRO_COMPRAS_SY", "COLUMN_NAME = 'TOTAL'")
                End If
                If oDataTable.Rows.Count = 0 Then
                    App.MessageBox("Vista (Libro_Compras) está Incompleta." & vbNewLine & "Ejecute Asignar Códigos de Impuestos.", 1, "Ok", "", "")
                    Exit Function
                End If
                oDataTable.Clear()
                decimales = OBJSCORE.Getdecimales(moneda_local)
                sFiltro = ""
                If exclu <> "" Then
                    Select Case Motor
                        Case "SQL"
                            sFiltro = " AND Column_Name <>  '" & exclu & "' "
                        Case "HANA"
                            sFiltro = " AND " & Chr(34) & "COLUMN_NAME" & Chr(34) & " <>  '" & exclu & "' "
                    End Select
                End If
                cmp = OBJSCORE.MonedaImpresion(moneda_local)
                Titulo = " L I B R O   D E   C O M P R A S    " & cmp
                Try
                    threadADO_FormUID = FormUID
                    bProcessADOActive = True
                    ProcessADOThread = New Thread(New ThreadStart(AddressOf ProcesaStatusParalelo))
                    ProcessADOThread.SetApartmentState(ApartmentState.STA)
                    ProcessADOThread.Start()
                    ' The COM fetch takes no boleta flag. BoletaRef here also ends up in the
                    ' report's tipo_inf.
                    oDataTable = OBJSCORE.GetCompras(FechaDesde, FechaHasta, BoletaRef, moneda_local, decimales, sFiltro)
                    bProcessADOActive = False
                    Try
                        ProcessADOThread.Abort()
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                    bProcessADOActive = False
                    App.MessageBox(ex.Message, 1, "Ok", "", "")
                    Exit Function
                End Try

            Case "F29"
                ' F29 reads the chkrzg box into rezago ("Y"/"N"), which is passed only to
                ' GetCompras29.
                chkRezago = oForms.Items.Item("chkrzg").Specific
                If chkRezago.Checked = True Then
                    rezago = "Y"
                Else
                    rezago = "N"
                End If

                ' For F29, BoletaRef is not passed to the fetch. It reaches the report only
                ' through tipo_inf.
                BoletaRef = DetdeTipo.Selected.Value
                Titulo = " L I B R O   D E   C O M P R A S"
                ' F29 continues only when Verifica_ZCLA's result compares equal to True. Otherwise
                ' the classification message is shown and nothing is fetched.
                sZCLA = Verifica_ZCLA()
                If sZCLA = True Then
                    If moneda_local = True Then
                        ' sCmp records which view was checked so GetCompras29 queries that same
                        ' view name. It is also shown in the incomplete-view message.
                        sCmp = "LIBRO_COMPRAS"
                        oDataTable = OBJSCORE.GetCamposTabla("LIBRO_COMPRAS", "COLUMN_NAME = 'TOTAL'")
                    Else
                        sCmp = "LIBRO_COMPRAS_SY"
                        oDataTable = OBJSCORE.GetCamposTabla("LIBRO_COMPRAS_SY", "COLUMN_NAME = 'TOTAL'")
                    End If
                    If oDataTable.Rows.Count = 0 Then
                        App.MessageBox("Vista (" & sCmp & ") está Incompleta." & vbNewLine & "Ejecute Asignar Códigos de Impuestos.", 1, "Ok", "", "")
                        Exit Function
                    End If
                    oDataTable.Clear()

                    sFiltro = ""
                    If exclu <> "" Then
                        Select Case Motor
                            Case "SQL"
                                sFiltro = " AND Column_Name <>  '" & exclu & "' "
                            Case "HANA"
                                sFiltro = " AND " & Chr(34) & "COLUMN_NAME" & Chr(34) & " <>  '" & exclu & "' "
                        End Select
                    End If
                    decimales = OBJSCORE.Getdecimales(moneda_local)
                    cmp = OBJSCORE.MonedaImpresion(moneda_local)
                    ' This replaces the plain title set before the classification check, adding
                    ' the print currency.
                    Titulo = " L I B R O   D E   C O M P R A S    " & cmp
                    Try
                        threadADO_FormUID = FormUID
                        bProcessADOActive = True
                        ProcessADOThread = New Thread(New ThreadStart(AddressOf ProcesaStatusParalelo))
                        ProcessADOThread.SetApartmentState(ApartmentState.STA)
                        ProcessADOThread.Start()
                        oDataTable = OBJSCORE.GetCompras29(FechaDesde, FechaHasta, sCmp, decimales, rezago, sFiltro)
                        bProcessADOActive = False
                        Try
                            ProcessADOThread.Abort()
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception
                        bProcessADOActive = False
                        App.MessageBox(ex.Message, 1, "Ok", "", "")
                        Exit Function
                    End Try
                Else
                    App.MessageBox("No Existen clasificaciones ni ordenamientos" & vbNewLine & "para la emisión de este informe. Verifique...", 1, "Ok", "", "")
                    Exit Function
                End If

            Case "H62"
                '  h62, 6
                decimales = OBJSCORE.Getdecimales(moneda_local)
                ' tipofecha comes from the txtpor combo. It is passed to the fetch and, when the
                ' draft box is ticked, decides the subtitle text.
                tipofecha = tipDetalle.Selected.Value

                Titulo = "L I B R O   D E   H O N O R A R I O S"
                ' H62 needs the same Verifica_ZCLA result as F29, but its failure message is
                ' shorter.
                sZCLA = Verifica_ZCLA()
                If sZCLA = True Then
                    If moneda_local = True Then
                        sCmp = "LIBRO_HONORARIOS"
                        oDataTable = OBJSCORE.GetCamposTabla("LIBRO_HONORARIOS", "COLUMN_NAME = 'TOTAL'")
                    Else
                        sCmp = "LIBRO_HONORARIOS_SY"
                        oDataTable = OBJSCORE.GetCamposTabla("LIBRO_HONORARIOS_SY", "COLUMN_NAME = 'TOTAL'")
                    End If
                    If oDataTable.Rows.Count = 0 Then
                        App.MessageBox("Vista (Libro_Honorarios) está Incompleta.", 1, "Ok", "", "")
                        Exit Function
                    End If
                    oDataTable.Clear()

                    cmp = OBJSCORE.MonedaImpresion(moneda_local)
                    Titulo = "L I B R O   D E   H O N O R A R I O S   " & cmp
                    Try
                        threadADO_FormUID = FormUID
                        bProcessADOActive = True
                        ProcessADOThread = New Thread(New ThreadStart(AddressOf ProcesaStatusParalelo))
                        ProcessADOThread.SetApartmentState(ApartmentState.STA)
                        ProcessADOThread.Start()
                        ' The fetch receives the view name chosen by moneda_local, not the
                        ' currency flag itself.
                        oDataTable = OBJSCORE.GetHonorarios62(FechaDesde, FechaHasta, tipofecha, sCmp)
                        bProcessADOActive = False
                        Try
                            ProcessADOThread.Abort()
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception
                        bProcessADOActive = False
                        App.MessageBox(ex.Message, 1, "Ok", "", "")
                        Exit Function
                    End Try
                Else
                    App.MessageBox("No Existen clasificaciones ni ordenamientos", 1, "Ok", "", "")
                    Exit Function
                End If
                '  hon, 3
            Case "HON"
                decimales = OBJSCORE.Getdecimales(moneda_local)
                tipofecha = tipDetalle.Selected.Value

                ' HON shares H62's view check and tipofecha handling, but skips the Verifica_ZCLA
                ' condition.
                Titulo = " L I B R O   D E   H O N O R A R I O S "

                If moneda_local = True Then
                    sCmp = "LIBRO_HONORARIOS"
                    oDataTable = OBJSCORE.GetCamposTabla("LIBRO_HONORARIOS", "COLUMN_NAME = 'TOTAL'")
                Else
                    sCmp = "LIBRO_HONORARIOS_SY"
                    oDataTable = OBJSCORE.GetCamposTabla("LIBRO_HONORARIOS_SY", "COLUMN_NAME = 'TOTAL'")
                End If
                If oDataTable.Rows.Count = 0 Then
                    App.MessageBox("Vista (Libro_Honorarios) está Incompleta.", 1, "Ok", "", "")
                    Exit Function
                End If
                oDataTable.Clear()

                ' With moneda_local True the HON title gets no currency suffix, unlike the other
                ' books.
                If moneda_local = True Then
                    cmp = ""
                Else
                    cmp = OBJSCORE.MonedaImpresion(moneda_local)
                End If

                Titulo = "L I B R O   D E   H O N O R A R I O S    " & cmp
                Try
                    threadADO_FormUID = FormUID
                    bProcessADOActive = True
                    ProcessADOThread = New Thread(New ThreadStart(AddressOf ProcesaStatusParalelo))
                    ProcessADOThread.SetApartmentState(ApartmentState.STA)
                    ProcessADOThread.Start()
                    ' Like H62, HON passes sCmp so the fetch reads the local or _SY view chosen
                    ' above.
                    oDataTable = OBJSCORE.GetHonorarios(FechaDesde, FechaHasta, tipofecha, sCmp)
                    bProcessADOActive = False
                    Try
                        ProcessADOThread.Abort()
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                    bProcessADOActive = False
                    App.MessageBox(ex.Message, 1, "Ok", "", "")
                    Exit Function
                End Try

            ' DIA has no view check. Its decimals and title currency still follow moneda_local.
            Case "DIA"
                '  dia, 7
                decimales = OBJSCORE.Getdecimales(moneda_local)
                cmp = OBJSCORE.MonedaImpresion(moneda_local)
                Titulo = " L I B R O   D I A R I O     " & cmp
                Try
                    threadADO_FormUID = FormUID
                    bProcessADOActive = True
                    ProcessADOThread = New Thread(New ThreadStart(AddressOf ProcesaStatusParalelo))
                    ProcessADOThread.SetApartmentState(ApartmentState.STA)
                    ProcessADOThread.Start()
                    ' gral_Diario = "Y" selects the _TIPO variant. Both variants take the same
                    ' arguments: tip, the two range dates, fechaContable, moneda_local and
                    ' decimales.
                    If gral_Diario = "Y" Then
                        oDataTable = OBJSCORE.GetComprobantes_DIARIO_TIPO(tip, FechaDesde, FechaHasta, fechaContable, moneda_local, decimales)
                    Else
                        oDataTable = OBJSCORE.GetComprobantes_DIARIO(tip, FechaDesde, FechaHasta, fechaContable, moneda_local, decimales)
                    End If
                    bProcessADOActive = False
                    Try
                        ProcessADOThread.Abort()
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                    bProcessADOActive = False
                    App.MessageBox(ex.Message, 1, "Ok", "", "")
                    Exit Function
                End Try

            Case "NUL"
                '  nul, 8
                If cmptipo = "V" Then
                    Titulo = " D O C U M E N T O S   N U L O S   V E N T A S"
                Else
                    Titulo = " D O C U M E N T O S   N U L O S   C O M P R A S"
                End If
                Try
                    threadADO_FormUID = FormUID
                    bProcessADOActive = True
                    ProcessADOThread = New Thread(New ThreadStart(AddressOf ProcesaStatusParalelo))
                    ProcessADOThread.SetApartmentState(ApartmentState.STA)
                    ProcessADOThread.Start()
                    ' NUL has no view check; a failed fetch shows the error and returns 0.
                    oDataTable = OBJSCORE.GetNulos(FechaDesde, FechaHasta, cmptipo)
                    bProcessADOActive = False
                    Try
                        ProcessADOThread.Abort()
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                    bProcessADOActive = False
                    App.MessageBox(ex.Message, 1, "Ok", "", "")
                    Exit Function
                End Try
        End Select

        ' The subtitle uses the raw text of both fields, not the converted dates. Inputs A and B
        ' give "(Desde el : A  Hasta el : B)".
        por = "(Desde el : " & sDesde & "  Hasta el : " & sHasta & ")"
        ' descBor is non-empty only for HON or H62 with the draft box ticked. tipofecha "D" gives
        ' "( Selección por fecha Documento )", and any other value gives "( Selección por fecha
        ' Contable )". tipofecha is read only on these paths, where the case above has already set
        ' it.
        If UCase(ltipo) = "HON" Or UCase(ltipo) = "H62" Then
            If borrador = "Y" Then
                descBor = "( Selección por fecha "
                If tipofecha = "D" Then
                    descBor = descBor + "Documento )"
                Else
                    descBor = descBor + "Contable )"
                End If
            Else
                descBor = ""
            End If
        Else
            descBor = ""
        End If
        ' Rows.Count is used as a Boolean, so any non-zero count opens the report and zero rows
        ' shows the empty-range message and returns 0.
        If oDataTable.Rows.Count Then
            Dim oReport As New Report

            oReport.dtt = oDataTable
            oReport.ltipo = ltipo
            oReport.excelflag = excelflag
            oReport.boleta = boleta
            oReport.empresa = BranchNombre
            oReport.borrador = borrador
            oReport.titulo1 = Titulo
            oReport.titulo2 = por
            oReport.titulo3 = descBor
            ' tipo_inf gets BoletaRef. It is the cmbtipo value for VTA, COM and F29, and stays 0
            ' for all other books.
            oReport.tipo_inf = BoletaRef

            ' Only the books that read moneda_local set nro_dec. BOL and NUL leave the report's
            ' own default for decimals.
            Select Case ltipo
                Case "VTA", "COM", "H62", "F29", "HON", "DIA"
                    oReport.nro_dec = decimales
            End Select
            oReport.OpenReport()
        Else
            App.MessageBox("Nada en el rango especificado", 1, "Ok", "", "")
            Exit Function
        End If
        ' RTN_SUCCESS is returned only after OpenReport has been called with a non-empty table.
        Imprime_Libros = RTN_SUCCESS

    End Function
#End Region


End Class
