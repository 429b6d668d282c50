' Runs checks for one year and writes the findings as plain-text lines to a StreamWriter supplied
' by the caller. It checks three things: which currencies are registered in ZFAC1, which items
' have no default warehouse, and which item groups, items and warehouses lack inventory accounts.
' Every OBJSCORE query uses the same pattern. It sets threadADO_FormUID, raises bProcessADOActive,
' starts an STA thread running ProcesaStatusParalelo, runs the query, then lowers the flag and
' aborts the thread. If a query fails, the error is rethrown as a new Exception that keeps only
' its message. Each method's outer Catch then shows that message in a message box, so the error
' does not propagate to the caller.
Partial Public Class Eventos

    ''' <summary>
    ''' Checks every currency returned by Getoinm for the year against ZFAC1 types 1, 2 and 3, then
    ''' lists the currencies that GetVALIDAZFAC1 returns. res records whether any finding was
    ''' written, and it decides whether the closing all-clear line is printed. Example: two
    ''' currencies, where only the second lacks type 2, produce a single "no existe tipo 2" line.
    ''' res becomes True and the summary line is skipped.
    ''' </summary>
    Private Sub Opckb1(ByVal Archivo As System.IO.StreamWriter, ByVal ano As Integer)
        Dim Dtso As Data.DataTable
        Dim Dtsf As Data.DataTable
        Dim Dts As Data.DataTable
        Dim i As Integer
        Dim j As Integer
        Dim s_currency As String
        Dim res As Boolean

        'by default es false
        res = False

        Try
            'Chequea monedas en nivel de items.
            '==================================
            'Traer mondas en tabla oinm del año
            Try
                ' The status thread starts just before the query, and the flag drops as soon as
                ' the query returns. The worker therefore overlaps only the Getoinm call.
                ' ProcessADOThread is overwritten by each query.
                threadADO_FormUID = "frmchkprev"
                bProcessADOActive = True
                ProcessADOThread = New Threading.Thread(New Threading.ThreadStart(AddressOf ProcesaStatusParalelo))
                ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                ProcessADOThread.Start()
                Dtso = OBJSCORE.Getoinm(ano)
                bProcessADOActive = False
                Try
                    ' Any exception from Abort is ignored, so the query result is used whether or
                    ' not stopping the thread succeeds.
                    ProcessADOThread.Abort()
                Catch ex As Exception
                End Try
            Catch ex As Exception 'ado.net
                bProcessADOActive = False
                ' The new exception carries only the message, so the stack trace shown later
                ' starts at this Throw rather than inside the query.
                Throw New Exception(ex.Message.ToString)
            End Try

            ' With no currency rows, none of the ZFAC1 checks run, GetVALIDAZFAC1 included, and
            ' only this warning branch writes output.
            If Dtso.Rows.Count > 0 Then
                For i = 0 To Dtso.Rows.Count - 1
                    'cargar moneda en tabla zfac1 tipo 1
                    s_currency = Dtso.Rows(i).Item("Basecurr").ToString
                    Try
                        threadADO_FormUID = "frmchkprev"
                        bProcessADOActive = True
                        ProcessADOThread = New Threading.Thread(New Threading.ThreadStart(AddressOf ProcesaStatusParalelo))
                        ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                        ProcessADOThread.Start()
                        ' The third argument selects the type. Each of the three checks only tests
                        ' whether any row came back. Dtsf is reused for all three checks.
                        Dtsf = OBJSCORE.GetZFAC1(ano, s_currency, 1)
                        bProcessADOActive = False
                        Try
                            ProcessADOThread.Abort()
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception 'ado.net
                        bProcessADOActive = False
                        Throw New Exception(ex.Message.ToString)
                    End Try
                    ' res is set, but the loop keeps going, so every missing currency and type
                    ' pair is written, not just the first one.
                    If Dtsf.Rows.Count = 0 Then
                        Archivo.WriteLine("Moneda " & s_currency & " no existe tipo 1 en ZFAC1 ")
                        res = True
                    End If
                    'cargar moneda en tabla zfac1 tipo 2
                    Try
                        threadADO_FormUID = "frmchkprev"
                        bProcessADOActive = True
                        ProcessADOThread = New Threading.Thread(New Threading.ThreadStart(AddressOf ProcesaStatusParalelo))
                        ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                        ProcessADOThread.Start()
                        Dtsf = OBJSCORE.GetZFAC1(ano, s_currency, 2)
                        bProcessADOActive = False
                        Try
                            ProcessADOThread.Abort()
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception 'ado.net
                        bProcessADOActive = False
                        Throw New Exception(ex.Message.ToString)
                    End Try
                    If Dtsf.Rows.Count = 0 Then
                        Archivo.WriteLine("Moneda " & s_currency & " no existe tipo 2 en ZFAC1 ")
                        res = True
                    End If
                    'cargar moneda en tabla zfac1 tipo 3
                    Try
                        threadADO_FormUID = "frmchkprev"
                        bProcessADOActive = True
                        ProcessADOThread = New Threading.Thread(New Threading.ThreadStart(AddressOf ProcesaStatusParalelo))
                        ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                        ProcessADOThread.Start()
                        Dtsf = OBJSCORE.GetZFAC1(ano, s_currency, 3)
                        bProcessADOActive = False
                        Try
                            ProcessADOThread.Abort()
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception 'ado.net
                        bProcessADOActive = False
                        Throw New Exception(ex.Message.ToString)
                    End Try
                    If Dtsf.Rows.Count = 0 Then
                        Archivo.WriteLine("Moneda " & s_currency & " no existe tipo 3 en ZFAC1 ")
                        res = True
                    End If
                Next

                'Revisar si se agregaron articulos con moneda nuevas
                'no se registraron en tabla zfac1
                Try
                    threadADO_FormUID = "frmchkprev"
                    bProcessADOActive = True
                    ProcessADOThread = New Threading.Thread(New Threading.ThreadStart(AddressOf ProcesaStatusParalelo))
                    ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                    ProcessADOThread.Start()
                    ' This runs once after the loop and does not depend on the per-currency
                    ' results. Each returned row is reported as a currency missing from ZFAC1,
                    ' read from column U_Currency.
                    Dts = OBJSCORE.GetVALIDAZFAC1(ano)
                    bProcessADOActive = False
                    Try
                        ProcessADOThread.Abort()
                    Catch ex As Exception
                    End Try
                Catch ex As Exception 'ado.net
                    bProcessADOActive = False
                    Throw New Exception(ex.Message.ToString)
                End Try

                For j = 0 To Dts.Rows.Count - 1
                    s_currency = Dts.Rows(j).Item("U_Currency").ToString
                    Archivo.WriteLine("Falta " & s_currency & " en ZFAC1, revisar Moneda en Articulos de Inventario ")
                    res = True
                Next

                ' res is still False only when no type check and no GetVALIDAZFAC1 row produced a
                ' line.
                If res = False Then
                    Archivo.WriteLine("No se encontraron inconsistencias entre monedas en tablas OITM, OINM, ZFAC1.")
                End If
            Else
                Archivo.WriteLine("No se encontraron monedas en registros tabla oinm, favor verificar.")
            End If
        Catch ex As Exception
            ' This catches the rethrown query errors and any failure while writing. Lines already
            ' passed to Archivo before the error remain written.
            App.MessageBox("Pila de ejecucion: " & ex.StackTrace & " Descripcion del Error:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the pricesys value from GetPriceSys and passes it with the year to GetItemSinBodg. It
    ''' then writes a fixed-width table of the codes and names of the items returned.
    ''' </summary>
    Private Sub Opckb2(ByVal Archivo As System.IO.StreamWriter, ByVal ano As Integer)
        Dim Dts1 As Data.DataTable
        Dim Dts2 As Data.DataTable
        Dim i As Integer
        Dim s_itemcode As String
        Dim s_itemname As String
        Dim s_pricesys As String


        Try
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Obtener lista de precio, asociada a ventas.                                '
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Try
                threadADO_FormUID = "frmchkprev"
                bProcessADOActive = True
                ProcessADOThread = New Threading.Thread(New Threading.ThreadStart(AddressOf ProcesaStatusParalelo))
                ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                ProcessADOThread.Start()
                Dts1 = OBJSCORE.GetPriceSys
                bProcessADOActive = False
                Try
                    ProcessADOThread.Abort()
                Catch ex As Exception
                End Try
            Catch ex As Exception 'ado.net
                bProcessADOActive = False
                Throw New Exception(ex.Message.ToString)
            End Try

            ' Only the first row is used. When GetPriceSys returns no rows, s_pricesys stays
            ' Nothing and is passed on as Nothing.
            If Dts1.Rows.Count > 0 Then
                s_pricesys = Dts1.Rows(0).Item("pricesys")
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Obtener lista de articulos sin bodega x defecto.                           '
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Try
                threadADO_FormUID = "frmchkprev"
                bProcessADOActive = True
                ProcessADOThread = New Threading.Thread(New Threading.ThreadStart(AddressOf ProcesaStatusParalelo))
                ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                ProcessADOThread.Start()
                Dts2 = OBJSCORE.GetItemSinBodg(ano, s_pricesys)
                bProcessADOActive = False
                Try
                    ProcessADOThread.Abort()
                Catch ex As Exception
                End Try
            Catch ex As Exception 'ado.net
                bProcessADOActive = False
                Throw New Exception(ex.Message.ToString)
            End Try

            ' The listing is written only when rows exist and sBranchActivo is not "Y". When
            ' sBranchActivo is "Y", the "no items" line is written even if rows came back. VB And
            ' evaluates both operands, and both here are plain reads.
            If Dts2.Rows.Count > 0 And sBranchActivo <> "Y" Then
                Archivo.WriteLine("Se encontraron articulos sin bodega por defecto, favor verificar...")
                Archivo.WriteLine("")
                ' The header is padded the same way as the codes below, so the tab-separated names
                ' follow a 20-character code column.
                Archivo.WriteLine(Left("ItemCode" & Space(20), 20) & vbTab & "ItemName")
                For i = 0 To Dts2.Rows.Count - 1
                    s_itemcode = Dts2.Rows(i).Item("ItemCode").ToString
                    ' The length test uses the trimmed code, but the cut applies to the untrimmed
                    ' one. Both branches yield exactly 20 characters. Example: "A100" becomes
                    ' "A100" plus 16 spaces, while a 25-character code keeps its first 20
                    ' characters.
                    If Trim(s_itemcode).Length > 20 Then
                        s_itemcode = s_itemcode.Substring(0, 20)
                    Else
                        s_itemcode = Left(s_itemcode & Space(20), 20)
                    End If
                    s_itemname = Dts2.Rows(i).Item("Itemname").ToString
                    Archivo.WriteLine(s_itemcode & vbTab & s_itemname)
                Next
            Else
                Archivo.WriteLine("No se encontraron articulos sin bodega por defecto.")
            End If
        Catch ex As Exception
            ' Any failure in either query or in the writing ends the method here. Nothing after
            ' the failing step is written.
            App.MessageBox("Pila de ejecucion: " & ex.StackTrace & " Descripcion del Error:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs three account checks, for item groups, items and warehouses. Each check writes one line
    ''' per returned code, or a single line saying none were found. With uso_cuenta_ampliada "N",
    ''' the queries are GetNivelGrupos, GetNivelItems and GetNivelBodega. With any other value, each
    ''' check instead calls GetNivelGrupos_ampliada with the branch taken from position 0, 1 or 2 of
    ''' arr_cuenta_ampliada.
    ''' </summary>
    Private Sub Opckb3(ByVal Archivo As System.IO.StreamWriter, ByVal ano As Integer)
        Dim Dts1 As Data.DataTable
        Dim i As Integer
        Dim cant As Object
        Dim s_gr As String
        Dim s_art As String
        ' Set to 1 by any of the three checks that returns rows, and never reset. One finding
        ' anywhere blocks the account update at the end.
        Dim i_flag As Integer = 0
        Dim a_inventario As Integer
        Dim l_DefBranch As Integer

        Try
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Obtener lista de grupos de articulos sin cuentas contables definidas       '
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Try
                threadADO_FormUID = "frmchkprev"
                bProcessADOActive = True
                ProcessADOThread = New Threading.Thread(New Threading.ThreadStart(AddressOf ProcesaStatusParalelo))
                ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                ProcessADOThread.Start()
                ' cant is an Object holding the row count, so the later cant > 0 tests compare it
                ' at run time.
                If uso_cuenta_ampliada = "N" Then
                    Dts1 = OBJSCORE.GetNivelGrupos(ano)
                    cant = Dts1.Rows.Count
                Else
                    ' An empty arr_cuenta_ampliada makes this index throw. The surrounding Catch
                    ' rethrows the error, and the outer handler reports it, so none of the later
                    ' checks run.
                    l_DefBranch = arr_cuenta_ampliada(0)
                    Dts1 = OBJSCORE.GetNivelGrupos_ampliada(ano, l_DefBranch)
                    cant = Dts1.Rows.Count
                End If

                bProcessADOActive = False
                Try
                    ProcessADOThread.Abort()
                Catch ex As Exception
                End Try
            Catch ex As Exception 'ado.net
                bProcessADOActive = False
                Throw New Exception(ex.Message.ToString)
            End Try
            ' Each returned row is listed by its itmsgrpcod value, and i_flag records that a
            ' finding exists.
            If cant > 0 Then
                i_flag = 1
                For i = 0 To Dts1.Rows.Count - 1
                    s_gr = Dts1.Rows(i).Item("itmsgrpcod").ToString
                    Archivo.WriteLine("Verique Cuenta de existencias, Cuenta de revalorización de stocks, Cuenta de contrapartida de la revalorización del inventario asociadas a grupo " + s_gr)
                Next
            Else
                Archivo.WriteLine("No se registran grupos sin Cuenta de existencias, Cuenta de revalorización de stocks, Cuenta de contrapartida de la revalorización del inventario. ")
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Obtener lista de articulos sin cuentas contables definidas                 '
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            Try
                threadADO_FormUID = "frmchkprev"
                bProcessADOActive = True
                ProcessADOThread = New Threading.Thread(New Threading.ThreadStart(AddressOf ProcesaStatusParalelo))
                ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                ProcessADOThread.Start()
                If uso_cuenta_ampliada = "N" Then
                    Dts1 = OBJSCORE.GetNivelItems(ano)
                    cant = Dts1.Rows.Count
                Else
                    ' This section queries only when arr_cuenta_ampliada has at least two elements.
                    ' Otherwise the table is left as Nothing and the count as 0.
                    If arr_cuenta_ampliada.Length >= 2 Then
                        l_DefBranch = arr_cuenta_ampliada(1)
                        Dts1 = OBJSCORE.GetNivelGrupos_ampliada(ano, l_DefBranch)
                        cant = Dts1.Rows.Count
                    Else
                        Dts1 = Nothing
                        cant = 0
                    End If
                End If
                bProcessADOActive = False
                Try
                    ProcessADOThread.Abort()
                Catch ex As Exception
                End Try
            Catch ex As Exception 'ado.net
                bProcessADOActive = False
                cant = 0
                Throw New Exception(ex.Message.ToString)
            End Try
            If cant > 0 Then
                i_flag = 1
                For i = 0 To Dts1.Rows.Count - 1
                    ' Reads column itemCode from whichever query ran, including
                    ' GetNivelGrupos_ampliada when not in "N" mode.
                    s_art = Dts1.Rows(i).Item("itemCode").ToString
                    Archivo.WriteLine("Verique Cuenta de existencias, Cuenta de revalorización de stocks, Cuenta de contrapartida de la revalorización del inventario asociadas a articulo " + s_art)
                Next
            Else
                Archivo.WriteLine("No se registran articulos sin Cuenta de existencias, Cuenta de revalorización de stocks, Cuenta de contrapartida de la revalorización del inventario ")
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'Obtener lista de bodegas sin cuentas contables definidas                   '
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            a_inventario = 0
            Try
                threadADO_FormUID = "frmchkprev"
                bProcessADOActive = True
                ProcessADOThread = New Threading.Thread(New Threading.ThreadStart(AddressOf ProcesaStatusParalelo))
                ProcessADOThread.SetApartmentState(Threading.ApartmentState.STA)
                ProcessADOThread.Start()
                If uso_cuenta_ampliada = "N" Then
                    Dts1 = OBJSCORE.GetNivelBodega(ano)

                    cant = Dts1.Rows.Count
                Else
                    ' The item check accepts two or more elements, but this query runs only when
                    ' the array has exactly three. Any other length skips it with a count of 0.
                    If arr_cuenta_ampliada.Length = 3 Then
                        l_DefBranch = arr_cuenta_ampliada(2)
                        Dts1 = OBJSCORE.GetNivelGrupos_ampliada(ano, l_DefBranch)
                        cant = Dts1.Rows.Count
                    Else
                        Dts1 = Nothing
                        cant = 0
                    End If
                End If

                bProcessADOActive = False
                Try
                    ProcessADOThread.Abort()
                Catch ex As Exception
                End Try
            Catch ex As Exception 'ado.net
                bProcessADOActive = False
                Throw New Exception(ex.Message.ToString)
            End Try
            ' A count of 0, including a skipped query, writes the "no warehouses" line and leaves
            ' i_flag unchanged.
            If cant > 0 Then
                i_flag = 1
                For i = 0 To Dts1.Rows.Count - 1
                    s_art = Dts1.Rows(i).Item("whsCode").ToString
                    Archivo.WriteLine("Verique Cuenta de existencias, Cuenta de revalorización de stocks, Cuenta de contrapartida de la revalorización del inventario asociadas a bodega " + s_art)
                Next
            Else
                Archivo.WriteLine("No se registran bodegas sin Cuenta de existencias, Cuenta de revalorización de stocks, Cuenta de contrapartida de la revalorización del inventario ")
            End If

            ' The update runs only for "Y" and only when none of the three checks found anything.
            ' The reset comes before the update. Both calls run without the status-thread pattern,
            ' and their results overwrite i and are not used. Example: a two-element array with no
            ' groups or items found leaves i_flag at 0, so the update runs even though the
            ' warehouse check was skipped.
            If uso_cuenta_ampliada = "Y" Then
                If i_flag = 0 Then
                    i = OBJSCORE.Resetea_cuentas_ampliada_zcin1(ano)
                    i = OBJSCORE.Actualiza_cuenta_ampliada(ano)
                End If
            End If

        Catch ex As Exception
            ' A failure here also stops the final update. Lines already written for earlier checks
            ' remain in Archivo.
            App.MessageBox("Pila de ejecucion: " & ex.StackTrace & " Descripcion del Error:" & ex.Message)
        End Try
    End Sub


End Class
