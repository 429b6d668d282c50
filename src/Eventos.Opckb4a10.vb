' Runs a series of pre-check queries and writes a plain-text report section for each into a
' caller-supplied StreamWriter, listing the offending items, warehouses or suppliers, or a single
' line when none are found. Each method follows the same sequence: set the shared form id and the
' busy flag, start ProcesaStatusParalelo on an STA thread, run one OBJSCORE query, then clear the
' flag and abort that thread. The result rows become a heading line, a blank line, a column header
' and one tab-separated line per row, with the code column padded to a fixed width. Errors in any
' section are shown in a message box rather than passed to the caller, so later sections can still
' run.
Imports System.Data
Imports System
Imports System.Threading
Imports Microsoft.VisualBasic
Imports System.IO

Partial Public Class Eventos

    ''' <summary>
    ''' Writes the section for items returned by GetItemSinOrigen for the given year. The code
    ''' column is 20 characters wide, followed by a tab and the name.
    ''' </summary>
    Private Sub Opckb4(ByVal Archivo As IO.StreamWriter, ano As Integer)
        Try
            Dim RSAux As DataTable
            Dim i As Integer
            Dim itemCode As String
            Dim Itemname As String
            Try
                ' The form id and the busy flag are class-level state set before the status thread
                ' starts, so the thread can see them from its first moment. Each section repeats
                ' this setup because the thread is aborted at the end of every query.
                threadADO_FormUID = "frmchkprev"
                bProcessADOActive = True
                ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                ProcessADOThread.Start()
                ' The query runs on the calling thread while ProcesaStatusParalelo runs alongside
                ' it. The result table is read only after this block completes.
                RSAux = OBJSCORE.GetItemSinOrigen(ano)

                ' The flag is cleared before the abort, so the status thread sees the query as
                ' finished even if the abort fails and is swallowed below.
                bProcessADOActive = False
                Try
                    ' Any exception from aborting the thread is discarded, so a failed abort never
                    ' hides the query result.
                    ProcessADOThread.Abort()
                Catch exp As Exception

                End Try
            Catch ex As Exception
                ' A failed query clears the busy flag and rethrows only the message text. The
                ' outer handler then reports the new exception's stack trace, not the original
                ' one.
                bProcessADOActive = False
                Throw New Exception(ex.Message.ToString())
            End Try
            ' With zero rows, only the single "none found" line is written, with no column header.
            If RSAux.Rows.Count > 0 Then
                Archivo.WriteLine("Se encontraron articulos sin origen por defecto, favor verificar...")
                Archivo.WriteLine("")
                ' The header is padded the same way as the codes: "ItemCode" (8 chars) plus 20
                ' spaces, cut to 20, gives "ItemCode" followed by 12 spaces, keeping the tab
                ' column aligned with the rows.
                Archivo.WriteLine(Left("ItemCode" + Space(20), 20) + vbTab + "ItemName")

                For i = 0 To RSAux.Rows.Count - 1
                    itemCode = RSAux.Rows(i)("ItemCode").ToString()
                    ' The length test uses the trimmed code. A 25-character code is cut to its
                    ' first 20 characters, while "A100" becomes "A100" plus 16 spaces, so every
                    ' code occupies exactly 20 characters before the tab.
                    If Trim(itemCode).Length > 20 Then
                        itemCode = itemCode.Substring(0, 20)
                    Else
                        itemCode = Left(itemCode + Space(20), 20)
                    End If
                    ' Names are written as they are, with no width limit, since they form the last
                    ' column of the line.
                    Itemname = RSAux.Rows(i)("Itemname").ToString()
                    Archivo.WriteLine(itemCode + vbTab + Itemname)
                Next
            Else
                Archivo.WriteLine("No se encontraron articulos sin origen por defecto.")
            End If
        Catch ex As Exception
            ' Any failure in this section is reported to the user and not rethrown, so the caller
            ' carries on with the next section and the file keeps what was written so far.
            App.MessageBox("Pila de ejecucion: " & ex.StackTrace & " Descripcion del Error:" & ex.Message, 1, "Ok", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the section for items returned by GetItemSinMoneda for the given year, using the same
    ''' 20-character ItemCode layout as Opckb4.
    ''' </summary>
    Private Sub Opckb5(ByVal Archivo As IO.StreamWriter, ano As Integer)
        Try
            Dim RSAux As DataTable
            Dim i As Integer
            Dim itemCode As String
            Dim Itemname As String
            Try
                threadADO_FormUID = "frmchkprev"
                bProcessADOActive = True
                ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                ProcessADOThread.Start()
                ' The year argument is passed straight to the query. Only the query and the
                ' message texts differ from Opckb4.
                RSAux = OBJSCORE.GetItemSinMoneda(ano)

                bProcessADOActive = False
                Try
                    ProcessADOThread.Abort()
                Catch exp As Exception

                End Try
            Catch ex As Exception
                bProcessADOActive = False
                Throw New Exception(ex.Message.ToString())
            End Try
            ' Both the heading and the empty-result line mention missing and invalid currency,
            ' since the query covers both conditions in one result.
            If RSAux.Rows.Count > 0 Then
                Archivo.WriteLine("Se encontraron articulos sin moneda por defecto o moneda no valida, favor verificar...")
                Archivo.WriteLine("")
                Archivo.WriteLine(Left("ItemCode" + Space(20), 20) + vbTab + "ItemName")

                For i = 0 To RSAux.Rows.Count - 1
                    itemCode = RSAux.Rows(i)("ItemCode").ToString()
                    If Trim(itemCode).Length > 20 Then
                        itemCode = itemCode.Substring(0, 20)
                    Else
                        itemCode = Left(itemCode + Space(20), 20)
                    End If
                    Itemname = RSAux.Rows(i)("Itemname").ToString()
                    Archivo.WriteLine(itemCode + vbTab + Itemname)
                Next
            Else
                Archivo.WriteLine("No se encontraron articulos sin moneda por defecto o moneda no valida...")
            End If
        Catch ex As Exception
            App.MessageBox("Pila de ejecucion: " & ex.StackTrace & " Descripcion del Error:" & ex.Message, 1, "Ok", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the section for items returned by GetItemBloqueados. This section takes no year, so
    ''' the query runs without a period filter from this side.
    ''' </summary>
    Private Sub Opckb6(ByVal Archivo As IO.StreamWriter)
        Try
            Dim RSAux As DataTable
            Dim i As Integer
            Dim itemCode As String
            Dim Itemname As String
            Try
                threadADO_FormUID = "frmchkprev"
                bProcessADOActive = True
                ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                ProcessADOThread.Start()
                ' The query has no parameters. The status thread runs only for the duration of
                ' this call.
                RSAux = OBJSCORE.GetItemBloqueados()

                bProcessADOActive = False
                Try
                    ProcessADOThread.Abort()
                Catch exp As Exception

                End Try
            Catch ex As Exception
                bProcessADOActive = False
                Throw New Exception(ex.Message.ToString())
            End Try
            If RSAux.Rows.Count > 0 Then
                Archivo.WriteLine("Se encontraron articulos bloqueados con stock, favor verificar...")
                Archivo.WriteLine("")
                Archivo.WriteLine(Left("ItemCode" + Space(20), 20) + vbTab + "ItemName")

                For i = 0 To RSAux.Rows.Count - 1
                    itemCode = RSAux.Rows(i)("ItemCode").ToString()
                    If Trim(itemCode).Length > 20 Then
                        itemCode = itemCode.Substring(0, 20)
                    Else
                        itemCode = Left(itemCode + Space(20), 20)
                    End If
                    Itemname = RSAux.Rows(i)("Itemname").ToString()
                    Archivo.WriteLine(itemCode + vbTab + Itemname)
                Next
            Else
                Archivo.WriteLine("No se encontraron articulos bloqueados con stock.")
            End If
        Catch ex As Exception
            App.MessageBox("Pila de ejecucion: " & ex.StackTrace & " Descripcion del Error:" & ex.Message, 1, "Ok", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the section for items returned by GetInconsistenciaSaldos, using the same item layout
    ''' as the earlier item checks.
    ''' </summary>
    Private Sub Opckb7(ByVal Archivo As IO.StreamWriter)
        Try
            Dim RSAux As DataTable
            Dim i As Integer
            Dim itemCode As String
            Dim Itemname As String
            Try
                threadADO_FormUID = "frmchkprev"
                bProcessADOActive = True
                ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                ProcessADOThread.Start()
                ' The rows must expose ItemCode and Itemname columns, because the loop below reads
                ' them by name.
                RSAux = OBJSCORE.GetInconsistenciaSaldos()

                bProcessADOActive = False
                Try
                    ProcessADOThread.Abort()
                Catch exp As Exception

                End Try
            Catch ex As Exception
                bProcessADOActive = False
                Throw New Exception(ex.Message.ToString())
            End Try
            If RSAux.Rows.Count > 0 Then
                Archivo.WriteLine("Se encontraron articulos con inconsistencias en saldos bodega/compañia, favor verificar...")
                Archivo.WriteLine("")
                Archivo.WriteLine(Left("ItemCode" + Space(20), 20) + vbTab + "ItemName")

                For i = 0 To RSAux.Rows.Count - 1
                    itemCode = RSAux.Rows(i)("ItemCode").ToString()
                    If Trim(itemCode).Length > 20 Then
                        itemCode = itemCode.Substring(0, 20)
                    Else
                        itemCode = Left(itemCode + Space(20), 20)
                    End If
                    Itemname = RSAux.Rows(i)("Itemname").ToString()
                    Archivo.WriteLine(itemCode + vbTab + Itemname)
                Next
            Else
                Archivo.WriteLine("No se encontraron articulos con inconsistencias en saldos bodega/compañia.")
            End If
        Catch ex As Exception
            App.MessageBox("Pila de ejecucion: " & ex.StackTrace & " Descripcion del Error:" & ex.Message, 1, "Ok", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes two consecutive warehouse sections, one from GetBodegasSinFlag and one from
    ''' GetBodegasFlagNconMov for the given year. Both share one outer handler, so a failure in the
    ''' first query also skips the second section.
    ''' </summary>
    Private Sub Opckb8(ByVal Archivo As IO.StreamWriter, ano As Integer)
        Try
            Dim RSAux As DataTable
            Dim i As Integer
            Dim WhsCode As String
            Dim WhsName As String
            Try
                threadADO_FormUID = "frmchkprev"
                bProcessADOActive = True
                ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                ProcessADOThread.Start()
                ' The first warehouse query takes no year. Its rows must carry WhsCode and WhsName
                ' columns.
                RSAux = OBJSCORE.GetBodegasSinFlag()

                bProcessADOActive = False
                Try
                    ProcessADOThread.Abort()
                Catch exp As Exception

                End Try
            Catch ex As Exception
                bProcessADOActive = False
                Throw New Exception(ex.Message.ToString())
            End Try
            If RSAux.Rows.Count > 0 Then
                Archivo.WriteLine("Se encontraron bodegas con flag correccion monetaria incorrecto, favor verificar...")
                Archivo.WriteLine("")
                ' The warehouse code column is 8 wide: "WhsCode" (7 chars) plus 8 spaces, cut to
                ' 8, leaves one trailing space before the tab.
                Archivo.WriteLine(Left("WhsCode" + Space(8), 8) + vbTab + "WhsName")

                For i = 0 To RSAux.Rows.Count - 1
                    WhsCode = RSAux.Rows(i)("WhsCode").ToString()
                    If Trim(WhsCode).Length > 8 Then
                        WhsCode = WhsCode.Substring(0, 7)
                    Else
                        ' A short code such as "01" becomes "01" plus 6 spaces, making it 8
                        ' characters before the tab.
                        WhsCode = Left(WhsCode + Space(8), 8)
                    End If
                    WhsName = RSAux.Rows(i)("WhsName").ToString()
                    Archivo.WriteLine(WhsCode + vbTab + WhsName)
                Next
            Else
                Archivo.WriteLine("No se encontraron bodegas, con flag correccion monetaria incorrecto.")
            End If

            ' The blank line separates the two warehouse sections in the report. It is written
            ' whether or not the first section found rows.
            Archivo.WriteLine("")
            ' The status thread is started a second time here because the previous one was aborted
            ' after the first query.
            Try
                threadADO_FormUID = "frmchkprev"
                bProcessADOActive = True
                ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                ProcessADOThread.Start()
                ' The year limits this second query to the period, matching the "with movements in
                ' the period" wording of the messages.
                RSAux = OBJSCORE.GetBodegasFlagNconMov(ano)

                bProcessADOActive = False
                Try
                    ProcessADOThread.Abort()
                Catch exp As Exception

                End Try
            Catch ex As Exception
                bProcessADOActive = False
                Throw New Exception(ex.Message.ToString())
            End Try
            ' The second section repeats the 8-character layout of the first, so both warehouse
            ' lists line up the same way in the file.
            If RSAux.Rows.Count > 0 Then
                Archivo.WriteLine("Se encontraron bodegas con flag correccion monetaria = N con movimientos en el periodo, favor verificar...")
                Archivo.WriteLine("")
                Archivo.WriteLine(Left("WhsCode" + Space(8), 8) + vbTab + "WhsName")

                For i = 0 To RSAux.Rows.Count - 1
                    WhsCode = RSAux.Rows(i)("WhsCode").ToString()
                    If Trim(WhsCode).Length > 8 Then
                        WhsCode = WhsCode.Substring(0, 7)
                    Else
                        WhsCode = Left(WhsCode + Space(8), 8)
                    End If
                    WhsName = RSAux.Rows(i)("WhsName").ToString()
                    Archivo.WriteLine(WhsCode + vbTab + WhsName)
                Next
            Else
                Archivo.WriteLine("No se encontraron bodegas con flag correccion monetaria = N con movimientos en el periodo.")
            End If

        Catch ex As Exception
            App.MessageBox("Pila de ejecucion: " & ex.StackTrace & " Descripcion del Error:" & ex.Message, 1, "Ok", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the section for suppliers returned by GetProveedoresSinTipo, with a 15-character
    ''' CardCode column followed by a tab and CardName.
    ''' </summary>
    Private Sub Opckb9(ByVal Archivo As IO.StreamWriter)
        Try
            Dim RSAux As DataTable
            Dim i As Integer
            Dim CardCode As String
            Dim CardName As String
            Try
                threadADO_FormUID = "frmchkprev"
                bProcessADOActive = True
                ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                ProcessADOThread.Start()
                ' The rows must provide CardCode and CardName columns for the loop below.
                RSAux = OBJSCORE.GetProveedoresSinTipo()

                bProcessADOActive = False
                Try
                    ProcessADOThread.Abort()
                Catch exp As Exception

                End Try
            Catch ex As Exception
                bProcessADOActive = False
                Throw New Exception(ex.Message.ToString())
            End Try
            If RSAux.Rows.Count > 0 Then
                Archivo.WriteLine("Se encontraron proveedores sin tipo valido, favor verificar...")
                Archivo.WriteLine("")
                ' "CardCode" (8 chars) plus 15 spaces, cut to 15, gives the header followed by 7
                ' spaces.
                Archivo.WriteLine(Left("CardCode" + Space(15), 15) + vbTab + "CardName")

                For i = 0 To RSAux.Rows.Count - 1
                    CardCode = RSAux.Rows(i)("CardCode").ToString()
                    If Trim(CardCode).Length > 15 Then
                        CardCode = CardCode.Substring(0, 14)
                    Else
                        ' A code of 15 trimmed characters or fewer is padded or cut to exactly 15.
                        ' For example, "P001" becomes "P001" plus 11 spaces.
                        CardCode = Left(CardCode + Space(15), 15)
                    End If
                    CardName = RSAux.Rows(i)("CardName").ToString()
                    Archivo.WriteLine(CardCode + vbTab + CardName)
                Next
            Else
                Archivo.WriteLine("No se encontraron proveedores sin tipo valido.")
            End If
        Catch ex As Exception
            App.MessageBox("Pila de ejecucion: " & ex.StackTrace & " Descripcion del Error:" & ex.Message, 1, "Ok", "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the section for items returned by GetItemCancelados, using the same 20-character item
    ''' layout as the other item checks.
    ''' </summary>
    Private Sub Opckb10(ByVal Archivo As IO.StreamWriter)
        Try
            Dim RSAux As DataTable
            Dim i As Integer
            Dim itemCode As String
            Dim Itemname As String
            Try
                threadADO_FormUID = "frmchkprev"
                bProcessADOActive = True
                ProcessADOThread = New Thread(AddressOf ProcesaStatusParalelo)
                ProcessADOThread.SetApartmentState(ApartmentState.STA)
                ProcessADOThread.Start()
                ' The query has no parameters, so this section does not depend on the year chosen
                ' for the other checks.
                RSAux = OBJSCORE.GetItemCancelados()

                bProcessADOActive = False
                Try
                    ProcessADOThread.Abort()
                Catch exp As Exception

                End Try
            Catch ex As Exception
                bProcessADOActive = False
                Throw New Exception(ex.Message.ToString())
            End Try
            If RSAux.Rows.Count > 0 Then
                Archivo.WriteLine("Se encontraron articulos cancelados con stock, favor verificar...")
                Archivo.WriteLine("")
                Archivo.WriteLine(Left("ItemCode" + Space(20), 20) + vbTab + "ItemName")

                For i = 0 To RSAux.Rows.Count - 1
                    itemCode = RSAux.Rows(i)("ItemCode").ToString()
                    If Trim(itemCode).Length > 20 Then
                        itemCode = itemCode.Substring(0, 20)
                    Else
                        itemCode = Left(itemCode + Space(20), 20)
                    End If
                    Itemname = RSAux.Rows(i)("ItemName").ToString()
                    Archivo.WriteLine(itemCode + vbTab + Itemname)
                Next
            Else
                ' The empty-result message closes this section. The caller decides what, if
                ' anything, is written after it in the file.
                Archivo.WriteLine("No se encontraron articulos cancelados con stock.")
            End If
        Catch ex As Exception
            App.MessageBox("Pila de ejecucion: " & ex.StackTrace & " Descripcion del Error:" & ex.Message, 1, "Ok", "", "")
        End Try
    End Sub

End Class
