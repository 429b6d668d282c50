' Loads general-ledger balances for a year and month into the Libro Inventario store through
' OBJSCORE, reporting progress in the SAP Business One status bar and results in the log textbox
' passed in. The steps run in a fixed order: an optional delete of that year's rows, a balance
' adjustment over the whole calendar year, the fetch of balances, and then one insert per fetched
' row. Every step that fails shows a message or writes to the log and ends the routine early.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms
Imports SAPbobsCOM
Imports System.Data.SqlClient

Partial Public Class Eventos

#Region "Saldos Contables"
#Region "Limpiar Saldos "

    Public Sub carga_Saldos_Contables(ByVal truncar As Boolean, ByRef txtbitacora As TextBox, ByVal strano As String,
                                      ByVal strmes As String, ByVal tipoLibro As String)

        Dim fecha, fechat As Date
        ' Gets the last day of the chosen month by moving to the first of the next month and
        ' stepping back one day, so month 2 of a leap year gives day 29.
        fechat = DateSerial(CInt(strano), CInt(strmes), 1)
        fechat = fechat.AddMonths(1).AddDays(-1)
        ' This formatted month-end value is passed as both date arguments of every insert.
        Dim strdiz As String = OBJSCORE.Getfecha(fechat)
        Dim dREGs As System.Windows.Forms.DialogResult
        Dim SQL As String
        Dim dt_SQL As DataTable
        Dim i, n As Integer
        Dim strFecha, strfecha1, strfecha2 As String
        Dim errLoadzlib As Integer
        Dim lngregs As Long
        Dim objpbar As SAPbouiCOM.ProgressBar
        dt_SQL = New DataTable

        If truncar Then
            Try
                ' The year is passed with an empty second argument, and the returned count is
                ' written to the log; if deletion throws, nothing is loaded.
                i = OBJSCORE.DeleteZLIB(CInt(strano), "")
                txtbitacora.Text += "(" & i & ") Registros eliminados del Libro Inventario" & vbCrLf & vbCrLf
            Catch
                MessageBox.Show("No se pudo eliminar registros" & vbCrLf & "del Libro Inventario y Balance.",
                                "Verifique...", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try
        End If
        i = 0
        lngregs = 0
        Try
            ' These ODBC date escape literals span January 1 to December 31 of the year, whatever
            ' month was chosen.
            strfecha1 = "{d'" & strano & "-01-01'}"
            strfecha2 = "{d'" & strano & "-12-31'}"
            i = OBJSCORE.Get_altera_Balance8(strano, strfecha1, strfecha2)
            dt_SQL = OBJSCORE.GetSaldosGL(CInt(strano), strmes, tipoLibro)

            ' An empty result ends the routine with a message and inserts nothing.
            If dt_SQL.Rows.Count = 0 Then
                App.MessageBox("Nada en Rango para Saldos Contables", 1, "Ok", "", "")
                Exit Sub
            End If
        Catch ex As SqlException
            ' SqlException is caught before the general handler so its error number can be shown.
            Dim sqlEx As SqlException = ex
            App.MessageBox("Error :  (" & sqlEx.Number & ")" & vbCrLf & sqlEx.Message(), 1, "Ok", "", "")
            Exit Sub
        Catch ex As Exception
            Dim exc As Exception = ex
            App.MessageBox("Error : " & vbCrLf & exc.Message(), 1, "Ok", "", "")
            Exit Sub
        End Try
        n = dt_SQL.Rows.Count
        If dt_SQL.Rows.Count <> 0 Then
            Try
                ' The bar's maximum equals the row count, and the loop advances it one step per
                ' row.
                objpbar = App.StatusBar.CreateProgressBar("Espere...", n, True)
                objpbar.Text() = "Cargando Saldos Contables, Espere ..."
                objpbar.Value = 0
            Catch ex As Exception
                Dim exc As Exception = ex
                App.MessageBox("No fue posible Crear Barra de Avance de Proceso " & exc.Message(), 1, "Ok", "", "")
                If objpbar IsNot Nothing Then
                    objpbar.Stop()
                End If
                objpbar = Nothing
                dt_SQL = Nothing
                Exit Sub
            End Try
            ' With more than one row, the routine pauses six seconds and discards pending timer
            ' messages before inserting.
            If dt_SQL.Rows.Count > 1 Then
                System.Threading.Thread.Sleep(6000)
                App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)

            End If
        End If
        Try
            For i = 0 To dt_SQL.Rows.Count - 1
                objpbar.Value += 1
                objpbar.Text() = "Cargando " & i & " de un total de " & dt_SQL.Rows.Count & " registros"
                ' The first two arguments are both the row index; the returned value is added to
                ' lngregs, so the loaded count reflects what InsertZLIB reports, not just rows
                ' visited.
                lngregs += OBJSCORE.InsertZLIB(i, i, dt_SQL.Rows(i)("ano"), dt_SQL.Rows(i)("Cuenta").ToString,
                                               dt_SQL.Rows(i)("AcctCode").ToString, "0", strdiz, 0, dt_SQL.Rows(i)("Analisis").ToString,
                                               dt_SQL.Rows(i)("AcctName").ToString, "GL", dt_SQL.Rows(i)("debitos"), dt_SQL.Rows(i)("creditos"),
                                               dt_SQL.Rows(i)("Saldo"), "", 0, 0, "", "", 0, "", 0, strdiz, "Saldo Contable", "", "Saldos Contables al " & fechat.ToLongDateString,
                                               dt_SQL.Rows(i)("BPLId"))
                ' Pauses after each 500th row (500, 1000, …); i > 1 keeps row 0 from triggering a
                ' pause.
                If i Mod 500 = 0 And i > 1 Then
                    System.Threading.Thread.Sleep(6000)
                    App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                End If
            Next
            objpbar.Stop()
            objpbar = Nothing
            System.Threading.Thread.Sleep(6000)
            App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
        Catch ex As Exception
            Dim exc As Exception = ex
            ' One failing row stops the loop, so later rows are not loaded.
            dt_SQL = Nothing
            objpbar.Stop()
            objpbar = Nothing
            ' Logs the index of the failing row and how many rows had loaded before it.
            txtbitacora.Text += "ERROR al cargar Saldos Contables en fila (" & i & "), (" & lngregs & ") Registros Cargados: " & exc.Message & vbCrLf
            Exit Sub
        End Try
        txtbitacora.Text += "Saldos Contables" & vbCrLf
        ' Puts the inserted count beside the fetched row count so the two can be compared.
        txtbitacora.Text += "(" & lngregs & ") Registros Cargados de (" & dt_SQL.Rows.Count & ") capturados de la Contabilidad." & vbCrLf & vbCrLf
        dt_SQL = Nothing
    End Sub

#End Region

#End Region

End Class
