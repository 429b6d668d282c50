' Loads, for one year up to the end of a chosen month, the journal lines of every account listed
' in the year's loaded GL balances, and writes each line as an analysis record through
' OBJSCORE.InsertZLIB. Carga_Analisis first reads the related accounts, then queries each
' account's transactions for the period, maps each row's fields and inserts it, and reports
' progress in the SAP status bar and in the caller's log text box. While one account's rows are
' inserted, a separate STA thread runs ProcesaStatusParalelo, with the shared flag
' bProcessADOActive telling it when to stop. Filter text is built per database engine, SQL or
' HANA, from Generales.Motor.
Imports SAPbobsCOM
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Threading
Imports System.Threading.Thread

Partial Public Class Eventos


#Region "Carga de Análisis"
    ''' <summary>
    ''' Appends its messages to txtbitacora and returns early, with only a log line, when no related
    ''' accounts exist, when the progress bar cannot be created or when an outer error occurs;
    ''' per-row errors are shown in a message box and the loop goes on.
    ''' </summary>
    Public Sub Carga_Analisis(ByRef txtbitacora As System.Windows.Forms.TextBox, ByVal strano As String, ByVal strmes As String, tipoLibro As String)
        Dim I, contador, CantidadRegistros As Integer
        Dim Acum_Registros As Long
        Dim Contador_Registros As Long
        Dim codigo As String
        Dim rt, pref As String
        Dim factura As Integer
        Dim rut, referVar, reftype As String
        Dim refer As Integer
        Dim Debito, Credito As Long
        Dim primerDia As Date
        Dim ultimoDia As Date
        Dim stringfecha As String
        Dim strfechai, strfechaf As String
        Dim dtcuentas As New System.Data.DataTable
        Dim dttransacciones As New System.Data.DataTable
        Dim oProgressBar As SAPbouiCOM.ProgressBar


        ' The period always starts on the first day of the year; the end is the month's first day
        ' moved one month ahead less one day, so strmes = 2 gives the first of March minus one
        ' day, the last day of February, leap years included.
        primerDia = DateSerial(strano, 1, 1)
        ultimoDia = DateSerial(strano, strmes, 1)
        ultimoDia = ultimoDia.AddMonths(1).AddDays(-1)

        ' The formatted date strings are put straight into the BETWEEN filters below, so the
        ' format OBJSCORE.Getfecha returns must be one the engine accepts as a literal.
        stringfecha = OBJSCORE.Getfecha(ultimoDia)
        strfechai = OBJSCORE.Getfecha(primerDia)
        strfechaf = OBJSCORE.Getfecha(ultimoDia)

        CantidadRegistros = 0
        Acum_Registros = 0
        Contador_Registros = 0
        Debito = 0
        Credito = 0

        txtbitacora.Text += "Cuentas Relacionadas" & vbCrLf


        Dim str_condition As String = ""

        ' Only the "SQL" and "HANA" engines set a condition; for any other value str_condition
        ' stays empty when passed to GetCuentasAnalisis.
        Select Case Generales.Motor
            Case "SQL"
                str_condition = "U_PkgID = 'GL' and U_ano = " & CInt(strano)
            Case "HANA"
                str_condition = """U_PkgID"" = 'GL' and ""U_ano"" = " & CInt(strano)
        End Select
        dtcuentas = OBJSCORE.GetCuentasAnalisis(str_condition)

        CantidadRegistros = dtcuentas.Rows.Count
        If dtcuentas.Rows.Count = 0 Then
            txtbitacora.Text = txtbitacora.Text & "No Existen Cuentas Relacionadas en Saldos Cargados o FALTA Cargar Saldos Contables." & vbCrLf & vbCrLf
            Exit Sub
        End If

        ' The bar's maximum is the count minus one, matching the last zero-based index I, so with
        ' 5 accounts it runs from 0 to 4.
        Dim RecordCount As Integer = dtcuentas.Rows.Count - 1
        If dtcuentas.Rows.Count <> 0 Then
            Try
                ' If the bar cannot be created, the whole load stops before any account is read.
                oProgressBar = App.StatusBar.CreateProgressBar("Espere...", RecordCount, True)
                oProgressBar.Text = "Cargando Análisis, Espere ..."
                oProgressBar.Value = 1

            Catch ex As Exception
                App.MessageBox("No fue posible Crear Barra de Avance de Proceso")
                If oProgressBar IsNot Nothing Then oProgressBar.Stop()
                oProgressBar = Nothing

                dtcuentas = Nothing

                Exit Sub
            End Try
        End If

        Try
            For I = 0 To CantidadRegistros - 1

                ' A failure updating the bar discards it, and the loop goes on without progress
                ' display.
                Try

                    If oProgressBar IsNot Nothing Then
                        oProgressBar.Value = I
                        oProgressBar.Text = "Cargando " & I & " de un total de " & CantidadRegistros & "  Cuentas"
                    End If

                Catch ex As Exception
                    App.MessageBox(ex.Message)
                    If oProgressBar IsNot Nothing Then oProgressBar.Stop()
                    oProgressBar = Nothing

                End Try

                Try

                    codigo = dtcuentas.Rows(I).Item("U_Cuenta").ToString
                    ' Clearing first means that when GetAnalisis throws, the table stays empty and
                    ' the account is skipped through the zero-row check.
                    dttransacciones.Clear()

                    str_condition = ""
                    Select Case Generales.Motor
                        Case "SQL"
                            str_condition = " Account = '" & dtcuentas.Rows(I).Item("U_AcctCode").ToString & "' and RefDate BETWEEN " & strfechai & " AND " & strfechaf & "   "
                        Case "HANA"
                            str_condition = " ""Account"" = '" & dtcuentas.Rows(I).Item("U_AcctCode").ToString & "' and ""RefDate"" BETWEEN " & strfechai & " AND " & strfechaf & " "
                    End Select
                    dttransacciones = OBJSCORE.GetAnalisis(str_condition, tipoLibro)

                Catch ex As Exception
                    App.MessageBox(ex.Message)
                End Try

                ' Accounts without transactions jump to Sigue, so no status thread is started for
                ' them.
                If dttransacciones.Rows.Count = 0 Then
                    GoTo Sigue
                End If


                ' The helper thread reads the form ID and the active flag, and is started only for
                ' the duration of one account's rows.
                threadADO_FormUID = frm.UniqueID
                bProcessADOActive = True
                ProcessADOThread = New Threading.Thread(AddressOf ProcesaStatusParalelo)
                ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                ProcessADOThread.Start()

                Dim RecordCount_dttransacciones As Integer = dttransacciones.Rows.Count - 1
                For contador = 0 To RecordCount_dttransacciones

                    If oProgressBar IsNot Nothing Then oProgressBar.Text = "Cargando " & I & " de un total de " & CantidadRegistros & "  Cuentas " & contador

                    ''Cada 100 recordset permite al sistema responder

                    If contador Mod 100 = 0 And contador > 1 Then
                        System.Threading.Thread.Sleep(6000) 'Retardo para que BusyMode no afecte

                        App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                    End If

                    Try
                        rut = dttransacciones.Rows(contador).Item("LictradNum").ToString

                        ' An empty folio number becomes 0 and an empty prefix becomes "AN", so the
                        ' insert always gets a number and a prefix.
                        If dttransacciones.Rows(contador).Item("FolioNum").ToString = "" Then
                            factura = 0
                        Else
                            factura = CInt(dttransacciones.Rows(contador).Item("FolioNum"))
                        End If

                        If dttransacciones.Rows(contador).Item("FolioPref").ToString = "" Then
                            pref = "AN"
                        Else
                            pref = dttransacciones.Rows(contador).Item("FolioPref").ToString
                        End If

                    Catch ex As Exception
                        App.MessageBox(ex.Message)
                    End Try


                    Try
                        ' Known transaction type codes get readable labels; -2 is labelled as the
                        ' opening of the year, and any other code is stored as its raw text.
                        Select Case dttransacciones.Rows(contador).Item("TransType").ToString
                            Case "13"
                                reftype = "Factura Vta"
                            Case "18"
                                reftype = "Factura Prov"
                            Case "19"
                                reftype = "N.Crédito. Prov"
                            Case "14"
                                reftype = "N.Crédito Vta"
                            Case "46"
                                reftype = "Pago a Prov"
                            Case "24"
                                reftype = "Recep. de Caja"
                            Case "30"
                                reftype = "Ajuste Contable"
                            Case "203"
                                reftype = "Anticipo Cliente"
                            Case "204"
                                reftype = "Anticipo Prov"
                            Case "-2"
                                reftype = "Apertura " & strano
                            Case Else
                                reftype = dttransacciones.Rows(contador).Item("Transtype").ToString
                        End Select
                    Catch ex As Exception
                        App.MessageBox(ex.Message)
                    End Try

                    Try
                        ' A zero debit turns the credit into a negative amount, for example Debit
                        ' 0 and Credit 150 give -150; the insert below computes its own Debit
                        ' minus Credit.
                        If dttransacciones.Rows(contador).Item("Debit") = 0 Then
                            Debito = dttransacciones.Rows(contador).Item("Credit") * (-1)
                        Else
                            Debito = dttransacciones.Rows(contador).Item("Debit")
                        End If
                    Catch ex As Exception
                        App.MessageBox(ex.Message)
                    End Try


                    Try
                        ' BaseRef must convert to an integer, otherwise CInt throws and this row
                        ' is only reported in a message box, not inserted.
                        refer = CInt(dttransacciones.Rows(contador).Item("BaseRef").ToString)

                        ' The line number passed is contador + 1, so numbering restarts at 1 for
                        ' each account; all lines share the period's last day as their date.
                        Acum_Registros = OBJSCORE.InsertZLIB(Acum_Registros, Acum_Registros, CInt(strano), codigo, dttransacciones.Rows(contador).Item("Account").ToString, refer, ultimoDia, (contador + 1), "N", " ", "AU", dttransacciones.Rows(contador).Item("Debit"), dttransacciones.Rows(contador).Item("Credit"), dttransacciones.Rows(contador).Item("Debit") - dttransacciones.Rows(contador).Item("Credit"), " ", 0, 0, " ", rut, dttransacciones.Rows(contador).Item("BaseRef"), pref, factura, dttransacciones.Rows(contador).Item("Taxdate"), reftype, " ", dttransacciones.Rows(contador).Item("Memo").ToString, dttransacciones.Rows(contador).Item("BPLId"))

                        ' A returned value of 0 is taken as a failed insert and logged with
                        ' account, document and RUT; any other value counts as a loaded record.
                        If Acum_Registros = 0 Then
                            txtbitacora.Text += "Cta :" & "(" & codigo & ") " & "Doc :(" & dttransacciones.Rows(contador).Item("BaseRef").ToString & ") " & "RUT :(" & rut & ") no fue Cargado." & vbCrLf
                        Else
                            Contador_Registros = Contador_Registros + 1
                        End If

                    Catch ex As Exception
                        App.MessageBox(ex.Message)
                    End Try

                Next

                ' Clearing the flag before Abort tells the helper loop to end, and the thread is
                ' then aborted in any case.
                bProcessADOActive = False
                ProcessADOThread.Abort()

                System.Threading.Thread.Sleep(6000) 'Retardo para que BusyMode no afecte
                App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)

Sigue:

            Next
            If oProgressBar IsNot Nothing Then oProgressBar.Stop()
            oProgressBar = Nothing

            ' The extra final pause and timer-message cleanup run only when Version_SQL is 882000
            ' or higher.
            If Not (Version_SQL < 882000) Then
                Threading.Thread.Sleep(6000)
                App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
            End If
        Catch ex As Exception
            App.MessageBox(ex.Message)
            If oProgressBar IsNot Nothing Then oProgressBar.Stop()
            oProgressBar = Nothing
            dttransacciones = Nothing
            txtbitacora.Text = txtbitacora.Text & "ERROR al cargar Análisis Cuentas Relacionadas" & vbCrLf
            dtcuentas = Nothing
            Exit Sub
        End Try


        ' SEQ receives the last row index reached in the final account's loop, not the total
        ' number of inserted records.
        SEQ = contador

        ' The summary counts only inserts that returned a non-zero value, against the number of
        ' related accounts read.
        txtbitacora.Text += "(" & Contador_Registros & ") " & "Registros Cargados de (" & dtcuentas.Rows.Count & ") " & "Cuentas Relacionadas." & vbCrLf & vbCrLf
        dttransacciones = Nothing
        dtcuentas = Nothing


    End Sub

#End Region

End Class
