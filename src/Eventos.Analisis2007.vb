' Loads an account analysis, one account at a time, for a given year and closing month, and stores
' each row through OBJSCORE.InsertZLIB. Carga_Analisis_2007 first asks OBJSCORE.GetCuentasAnalisis
' for the accounts of the year's 'GL' package. For each account it fetches detail rows with
' OBJSCORE.Carga_Analisis_V2007, splits each row's amount into debit, credit and balance, and
' inserts it under a running sequence number. Progress appears on an SAP Business One status-bar
' progress bar, and results are appended to the passed log text box.
Imports System.Math
Imports System.Data.SqlClient
Imports System.Globalization.CultureInfo
Imports System.Threading
Imports System.Threading.Thread
Imports SAPbobsCOM

Partial Public Class Eventos
#Region "Funciones Específicas"

    ''' <summary>
    ''' strano and strmes must convert to integers for DateSerial, and tipoLibro is only forwarded
    ''' to Carga_Analisis_V2007.
    ''' </summary>
    Sub Carga_Analisis_2007(ByRef txtbitacora As System.Windows.Forms.TextBox, ByVal strano As String, ByVal strmes As String, ByVal tipoLibro As String)

        Dim fechaini As Date
        Dim stringfecha As String
        Dim decimales As Boolean
        Dim strfechared As String
        Dim ultimoDia As Date
        Dim strfechai As String

        fechaini = DateSerial(strano, 1, 1)
        ' The cut-off is the last day of the requested month, found as the first of that month
        ' plus one month minus one day. Month 2 of a leap year yields day 29, and month 12 yields
        ' day 31.
        ultimoDia = DateSerial(strano, strmes, 1)
        ultimoDia = ultimoDia.AddMonths(1).AddDays(-1)

        stringfecha = OBJSCORE.Getfecha(ultimoDia)
        strfechai = OBJSCORE.Getfecha(fechaini)
        ' strfechared is the only formatted date the later calls use: it is both range dates and
        ' the cut-off for Carga_Analisis_V2007, and a date argument to InsertZLIB.
        strfechared = OBJSCORE.Getfecha(ultimoDia)

        Dim singsaldo As Double
        Dim factura As Integer
        Dim strcuenta As String
        Dim pref As String
        Dim intnum As Integer
        Dim reftype As String
        Dim rut As String
        Dim strfechadoc As String

        Dim dtCuentas As New DataTable
        Dim dtDetalle As New DataTable

        Dim intanalisis As Integer = 0

        Dim singdebmd As Double
        Dim singcremd As Double
        ' SeqContador starts at zero and is replaced by each InsertZLIB result, so every insert
        ' receives the number returned by the previous one.
        Dim SeqContador As Long
        SeqContador = 0

        txtbitacora.Text &= "Cuentas Relacionadas" & Chr(13) & Chr(10)

        Dim strqueryfol As String
        strqueryfol = ""
        ' The filter selects package 'GL' for the requested year. HANA needs the quoted column
        ' names, while SQL Server takes them bare, and any other Motor value leaves the filter
        ' empty.
        Select Case Generales.Motor
            Case "SQL"
                strqueryfol = "U_pkgid = 'GL' and U_ano = " & CInt(strano)
            Case "HANA"
                strqueryfol = """U_PkgID"" = 'GL' and ""U_ano"" = " & CInt(strano)
        End Select

        dtCuentas = OBJSCORE.GetCuentasAnalisis(strqueryfol)
        Dim CantidadRegs As Integer
        CantidadRegs = dtCuentas.Rows.Count

        Dim TopeBarra As Integer = 100000000

        Dim SCont As Integer = 0
        Dim ContBarra As Integer = 0

        Dim BarraAux As SAPbouiCOM.ProgressBar
        ' The bar's maximum is the account count, and it advances once per account.
        BarraAux = App.StatusBar.CreateProgressBar("Espere...", CantidadRegs, True)

        ' A nonzero row count converts to True; with no accounts the Else branch logs a message,
        ' stops the bar and leaves.
        If dtCuentas.Rows.Count Then

            Try

                For s As Integer = 0 To CantidadRegs - 1

                    ' Mover hacia adelante el indicador
                    strcuenta = dtCuentas.Rows(s).Item("U_Cuenta").ToString
                    BarraAux.Text = "Cargando Análisis, Espere ..." + strcuenta + " Reg. : " + CStr(s) + " De un total de : " + CStr(CantidadRegs) + " registros "
                    BarraAux.Value += 1
                    dtDetalle.Clear()

                    BarraAux.Text = "Cargando " + CStr(s) + " de un total de " + CStr(CantidadRegs) + "  Cuentas " + CStr(intanalisis)
                    dtDetalle = OBJSCORE.Carga_Analisis_V2007(" ", "AR", strcuenta, rut, strfechared, strfechared, " ", decimales, "N", strfechared, tipoLibro)

                    If dtDetalle.Rows.Count Then
                        For intanalisis = 0 To dtDetalle.Rows.Count - 1

                            Try

                                BarraAux.Text = "Cargando " + CStr(s) + " de un total de " + CStr(CantidadRegs) + "  Cuentas " + CStr(intanalisis)

                                rut = dtDetalle.Rows(intanalisis).Item("LictradNum").ToString
                                ' An empty folio number becomes 0 and an empty prefix becomes
                                ' "AN". If a conversion here throws, the error is only shown, and
                                ' the row is still processed with whatever factura and pref held
                                ' before.
                                If dtDetalle.Rows(intanalisis).Item("FolioNum").ToString = "" Then
                                    factura = 0
                                Else
                                    factura = CInt(dtDetalle.Rows(intanalisis).Item("FolioNum"))
                                End If
                                If dtDetalle.Rows(intanalisis).Item("FolioPref").ToString = "" Then
                                    pref = "AN"
                                Else
                                    pref = dtDetalle.Rows(intanalisis).Item("FolioPref").ToString
                                End If
                            Catch ex As Exception
                                App.MessageBox(ex.Message, 1, "Ok")
                            End Try


                            Try
                                ' Known transaction type codes become readable labels, code -2 is
                                ' labelled as the opening of the loaded year, and any other code
                                ' is stored as its raw text.
                                Select Case dtDetalle.Rows(intanalisis).Item("Transtype").ToString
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
                                        reftype = "Apertura " + strano
                                    Case Else
                                        reftype = dtDetalle.Rows(intanalisis).Item("Transtype").ToString

                                End Select
                            Catch ex As Exception
                                App.MessageBox(ex.Message, 1, "Ok")
                            End Try


                            ' MontoDoc is converted outside the per-row Try blocks, so a
                            ' non-numeric amount reaches the outer handler and aborts the whole
                            ' load.
                            singsaldo = CDbl(dtDetalle.Rows(intanalisis).Item("MontoDoc"))

                            ' For accounts whose code starts with "2", the amount's sign is
                            ' flipped before it is split.
                            If Mid(strcuenta, 1, 1) = "2" Then
                                singsaldo = singsaldo * -1
                            End If

                            ' Positive amounts go to debit, while zero or negative ones go to
                            ' credit as a positive magnitude. For account "21..." with MontoDoc
                            ' 500, the flip gives -500, so credit is 500, debit is 0, and the
                            ' balance below is -500. For account "11..." with 500, debit is 500
                            ' and the balance is 500.
                            If singsaldo > 0 Then
                                singdebmd = singsaldo
                                singcremd = 0.0
                            Else
                                singsaldo = singsaldo * -1.0
                                singcremd = singsaldo
                                singdebmd = 0.0
                            End If

                            singsaldo = singdebmd - singcremd
                            Try
                                intnum = CInt(dtDetalle.Rows(intanalisis).Item("DocNum").ToString)

                                strfechadoc = OBJSCORE.Getfecha(dtDetalle.Rows(intanalisis).Item("Taxdate"))
                                ' The current sequence is passed twice and the returned value
                                ' becomes the next sequence. intanalisis + 1 is the row's 1-based
                                ' position within the account's detail.
                                SeqContador = OBJSCORE.InsertZLIB(SeqContador, SeqContador, CInt(strano), strcuenta, dtDetalle.Rows(intanalisis).Item("FormatCode").ToString, intnum, strfechared, intanalisis + 1, "N", " ", "AU", singdebmd, singcremd, singsaldo, " ", 0, 0, " ", rut, dtDetalle.Rows(intanalisis).Item("DocNum"), pref, factura, strfechadoc, reftype, " ", dtDetalle.Rows(intanalisis).Item("Memo").ToString, dtDetalle.Rows(intanalisis).Item("BPLId").ToString)

                                ' A zero result means the row was not stored. It is logged with
                                ' account, document and tax id, and only nonzero results add to
                                ' SCont.
                                If SeqContador = 0 Then
                                    txtbitacora.Text &= "Cta :(" + strcuenta + ") Doc :(" + CStr(intnum) + ") RUT :(" + rut + ") no fue Cargado." & Chr(13) & Chr(10)
                                Else
                                    SCont += 1
                                End If
                            Catch ex As Exception
                                App.MessageBox(ex.Message, 1, "Ok")
                            End Try

                            ' After every 101 rows the loop pauses six seconds and removes pending
                            ' timer messages from the UI application. The counter restarts for
                            ' each account, and the same pause also follows each account and the
                            ' whole run.
                            ContBarra += 1
                            If ContBarra > 100 Then
                                System.Threading.Thread.Sleep(6000)
                                App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                                ContBarra = 0
                            End If


                        Next
                    End If

                    System.Threading.Thread.Sleep(6000)
                    App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                    ContBarra = 0
                Next

                System.Threading.Thread.Sleep(6000)
                App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
            Catch ex As Exception
                ' Any exception escaping the per-row handlers ends the load. It is reported, the
                ' failure is logged and the bar is stopped, and the sub exits before SEQ is set.
                App.MessageBox(ex.Message, 1, "Ok")
                dtDetalle = Nothing

                txtbitacora.Text &= "ERROR al cargar Análisis Cuentas Relacionadas" & Chr(13) & Chr(10)
                dtCuentas = Nothing
                BarraAux.Stop()
                Exit Sub
            End Try


        Else
            txtbitacora.Text &= "No Existen Cuentas Relacionadas en Saldos Cargados o FALTA Cargar Saldos Contables." & Chr(13) & Chr(10) + Chr(13) & Chr(10)
            BarraAux.Stop()
            Exit Sub
        End If
        BarraAux.Stop()
        BarraAux = Nothing
        ' After a completed For, intanalisis is one past the last index, so it equals the row
        ' count of the last account that returned rows. That value, not SCont, is stored in SEQ.
        SEQ = intanalisis
        ' The summary compares inserted rows with the number of accounts, not with the number of
        ' detail rows.
        txtbitacora.Text &= "(" + CStr(SCont) + ") Registros Cargados de (" + CStr(dtCuentas.Rows.Count) + ") Cuentas Relacionadas." & Chr(13) & Chr(10) + Chr(13) & Chr(10)
        dtDetalle = Nothing
        dtCuentas = Nothing
    End Sub

#End Region

End Class
