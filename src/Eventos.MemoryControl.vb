' For a given year, checks that each base currency returned by the configuration query has rows of
' types 1, 2 and 3 in ZFAC1, and writes one report line per gap to a writer supplied by the
' caller. Each of the four data queries is wrapped the same way: the shared threadADO_FormUID and
' bProcessADOActive are set, ProcesaStatusParalelo starts on a new STA thread, the query runs, the
' flag is cleared and that thread is aborted. Query failures are rethrown and end in a single
' message box. MemoryControl holds separate helpers for COM release and garbage collection.
Partial Public Class Eventos
#Region ""

    ''' <summary>
    ''' Archivo is written to but never opened or closed here, so the caller owns it.
    ''' </summary>
    Private Sub Opckb1_1(ByVal Archivo As System.IO.StreamWriter, ByVal ano As Integer)
        Dim dtConfiguracion As DataTable
        Dim dtZFAC1 As DataTable
        Dim i As Integer
        Dim sMon As String
        ' Set to True by the first missing type of any currency, and then suppresses the final "no
        ' inconsistencies" line.
        Dim bConf As Boolean = False


        Try


            Try
                threadADO_FormUID = "frmchkprev"
                ' Set just before the status thread starts and cleared once the query returns, so
                ' it is True only while the query runs.
                bProcessADOActive = True
                ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)

                ProcessADOThread.SetApartmentState(System.Threading.ApartmentState.STA)
                ProcessADOThread.Start()

                dtConfiguracion = OBJSCORE.GetVerificaMoneda_SYS(ano)
                bProcessADOActive = False



                ' Aborting the status thread is best effort, and any error from Abort is swallowed
                ' so the check carries on.
                Try
                    SAP_Libros_50.Eventos.ProcessADOThread.Abort()
                Catch ex As Exception
                End Try

            Catch ex As Exception
                ' The flag is cleared on failure as well, and only the message text reaches the
                ' outer handler.
                bProcessADOActive = False
                Throw New Exception(ex.Message.ToString)
            End Try

            ' With zero currency rows nothing is checked, and the report gets one explanatory line
            ' instead.
            If dtConfiguracion.Rows.Count > 0 Then

                For i = 0 To dtConfiguracion.Rows.Count - 1
                    sMon = dtConfiguracion.Rows(i).Item("BaseCurr").ToString

                    'Valida la Moneda Principal - tipo 1
                    Try
                        ' This repeats the same wrapping for each of the three types, and the
                        ' shared ProcessADOThread field is overwritten by each new status thread.
                        threadADO_FormUID = "frmchkprev"
                        bProcessADOActive = True
                        ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)

                        ProcessADOThread.SetApartmentState(System.Threading.ApartmentState.STA)
                        ProcessADOThread.Start()

                        dtZFAC1 = OBJSCORE.GetZFAC1(ano, sMon, 1)
                        bProcessADOActive = False


                        Try
                            SAP_Libros_50.Eventos.ProcessADOThread.Abort()
                        Catch ex As Exception
                        End Try

                    Catch ex As Exception
                        bProcessADOActive = False
                        Throw New Exception(ex.Message.ToString)
                    End Try

                    ' A missing type is recorded but does not stop the loop, so the remaining
                    ' types and currencies are still checked.
                    If dtZFAC1.Rows.Count = 0 Then
                        Archivo.WriteLine("Moneda " & sMon & " no existe tipo 1 en ZFAC1 ")
                        bConf = True
                    End If


                    'Valida la Moneda Secundaria - tipo 2
                    Try
                        threadADO_FormUID = "frmchkprev"
                        bProcessADOActive = True
                        ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)

                        ProcessADOThread.SetApartmentState(System.Threading.ApartmentState.STA)
                        ProcessADOThread.Start()

                        dtZFAC1 = OBJSCORE.GetZFAC1(ano, sMon, 2)
                        bProcessADOActive = False


                        Try
                            SAP_Libros_50.Eventos.ProcessADOThread.Abort()
                        Catch ex As Exception
                        End Try

                    Catch ex As Exception
                        bProcessADOActive = False
                        Throw New Exception(ex.Message.ToString)
                    End Try

                    If dtZFAC1.Rows.Count = 0 Then
                        Archivo.WriteLine("Moneda " & sMon & " no existe tipo 2 en ZFAC1 ")
                        bConf = True
                    End If

                    'Valida la Moneda Fiscal - tipo 3
                    Try
                        threadADO_FormUID = "frmchkprev"
                        bProcessADOActive = True
                        ProcessADOThread = New System.Threading.Thread(AddressOf ProcesaStatusParalelo)

                        ProcessADOThread.SetApartmentState(System.Threading.ApartmentState.STA)
                        ProcessADOThread.Start()

                        dtZFAC1 = OBJSCORE.GetZFAC1(ano, sMon, 3)
                        bProcessADOActive = False


                        Try
                            SAP_Libros_50.Eventos.ProcessADOThread.Abort()
                        Catch ex As Exception
                        End Try

                    Catch ex As Exception
                        bProcessADOActive = False
                        Throw New Exception(ex.Message.ToString)
                    End Try

                    If dtZFAC1.Rows.Count = 0 Then
                        Archivo.WriteLine("Moneda " & sMon & " no existe tipo 3 en ZFAC1 ")
                        bConf = True
                    End If


                Next

                ' For example, with currencies CLP and USD where only USD lacks a type 2 row, the
                ' report holds just "Moneda USD no existe tipo 2 en ZFAC1" and this summary is
                ' skipped.
                If Not bConf Then
                    Archivo.WriteLine("No se encontraron inconsistencias entre monedas en tablas OITM, OINM, ZFAC1.")
                End If
            Else
                Archivo.WriteLine("No se encontraron monedas en registros tabla oinm, favor verificar.")
            End If

        Catch ex As Exception
            ' Any failure ends the whole check here, and lines already written to Archivo stay
            ' there.
            App.MessageBox("Pila de ejecucion: " + ex.StackTrace + " Descripcion del Error:" + ex.Message)
        End Try
    End Sub

#End Region
End Class

Public Class MemoryControl

    ''' <summary>
    ''' A null reference is skipped; any other object goes to ReleaseComObject, which decrements its
    ''' runtime callable wrapper's reference count.
    ''' </summary>
    Public Sub releaseObject(ByVal comObject As Object)


        If Not (comObject Is Nothing) Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(comObject)
        End If

    End Sub


    ''' <summary>
    ''' Forces an immediate collection of all generations.
    ''' </summary>
    Public Sub callGC()

        GC.Collect()

    End Sub

    ''' <summary>
    ''' KeepAlive keeps the object reachable until this call; passing it ByRef does not change that.
    ''' </summary>
    Public Sub protectFromGC(ByRef comObject As Object)

        GC.KeepAlive(comObject)

    End Sub
End Class
