' Checks and updates the add-on's database setup in an SAP Business One company, and shows each
' stage on a form's status box. Verifica_Catalogo drives the order. On engines other than HANA it
' first recreates a SQL stored procedure, then creates the user tables. It adds their fields only
' if table creation raised no exception, adjusts indexes and seeds the user tables through a
' helper object. Last, it marks each folio assignment as active or not, depending on whether its
' series exists in NNM3. The connection and helper objects are copied from Eventos in the
' constructor into shared fields, and every method relies on them.
Imports System.Data.SqlClient

Partial Public Class VERIFICACATALOGO_SBO

    ''' <summary>
    ''' Shared recordset that Crear_procedimiento_sql uses for both its drop and its create
    ''' statement. Each use passes it to Consultas.LiberarObjetos right after the query, or in the
    ''' Catch on failure.
    ''' </summary>
    Public Shared oRss5 As SAPbobsCOM.Recordset
    ''' <summary>
    ''' Late-bound helpers copied from Eventos. Calls on them are resolved at run time, so a wrong
    ''' member name or argument type only shows up as an exception when that call runs.
    ''' </summary>
    Private Shared OBJSCORE, OBJSCOREVERIF As Object
    ''' <summary>
    ''' Company connection used for metadata objects and DI API error lookups. Because it is Shared,
    ''' each new instance overwrites it with the current Eventos.diCnn.
    ''' </summary>
    Public Shared dicnn As SAPbobsCOM.Company
    ''' <summary>
    ''' Set by Verifica_Catalogo from the helper's GetVersion_SQL_2000 result and kept on the
    ''' instance after the run.
    ''' </summary>
    Public Version_SQL_2000 As String
    '***********************
    Private trunco As Boolean = False
    ''' <summary>
    ''' UI application handle from Eventos. Verifica_Catalogo uses it to find the status form, and
    ''' Crear_Campos uses it to discard queued timer messages.
    ''' </summary>
    Private WithEvents App As SAPbouiCOM.Application

    ''' <summary>
    ''' Copies the UI, connection and helper references from Eventos. The Shared fields are
    ''' reassigned on every construction, so all instances see the references captured by the latest
    ''' one.
    ''' </summary>
    Public Sub New()
        App = Eventos.App1
        dicnn = Eventos.diCnn
        OBJSCORE = Eventos.OBJSCORE
        OBJSCOREVERIF = Eventos.OBJSCOREVERIF
    End Sub
    '*********************** VERIFICACION DE ASPECTOS DEL ADDON EN EL SBO ********************************************

    Function Verifica_Catalogo(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        ' Runs the whole verification on the form FormUID, writing each stage to its status box;
        ' pVal and BubbleEvent are not read. The returned value always comes from Crear_Indices,
        ' because that assignment runs after the table and index-removal results. A table failure
        ' therefore shows only as skipped field creation.
        Dim mens1 As String = "Registros Actualizados"
        Dim Texto As SAPbouiCOM.EditText

        ' The versions and series length are read before any work starts. Of these, only
        ' Version_SQL_2000 is kept beyond this method.
        Dim resp As Integer = OBJSCORE.GetVersion_SQL("")
        Version_SQL_2000 = OBJSCORE.GetVersion_SQL_2000("")
        Dim Largo As Integer = OBJSCORE.GetLargo_serie("")
        'v2
        trunco = False
        ' Raises if no open form has this FormUID. The form must also hold an item named txtstatus
        ' whose Specific object casts to an edit text.
        Dim Formu As SAPbouiCOM.Form = App.Forms.Item(FormUID)

        Texto = Formu.Items.Item("txtstatus").Specific

        '1. Crear Tablas =============================
        Texto.String = "Verificando Tablas. Espere ..."

        Dim err As Integer = 0
        '================= limpiar anterior y crear procedimiento SQL
        If Generales.Motor <> "HANA" Then
            Crear_procedimiento_sql()
        End If

        ' err stays 0 unless adding a table threw. In that case field creation is skipped, but
        ' index work and seeding still run.
        err = Crear_Tablas()

        '2. Crear CAMPOS ==============================
        If err = 0 Then
            Texto.String = "Verificando Campos. Espere ..."
            Crear_Campos()
        End If

        ' Indexes are removed only on these exact results of the check: 3 for @ZNUL1 and 2 for
        ' @ZHON1. Any other result leaves them alone, and Crear_Indices below overwrites the err
        ' from a removal.
        If OBJSCORE.Verifica_Elementos_Indice_en_UKD1("@ZNUL1") = 3 Then
            Texto.String = "Eliminando Indices. Espere ..."
            err = Elimina_Indices_ZNUL()
        End If


        If OBJSCORE.Verifica_Elementos_Indice_en_UKD1("@ZHON1") = 2 Then
            Texto.String = "Eliminando Indices. Espere ..."
            err = Elimina_Indices_ZHON1()
        End If

        Texto.String = "Verificando Indices. Espere ..."
        err = Crear_Indices()

        Texto.String = "Poblando Tablas de Usuario del AddOn. Espere ..."

        Texto.String = "Verificando Búsquedas. Espere ..."
        ' The seeding calls run in a fixed order and their results are not checked. An exception
        ' from any of them leaves Verifica_Catalogo at once and skips the folio status pass.
        OBJSCOREVERIF.Poblar_Busquedas()

        Texto.String = "Verificando Clasificación de Documentos. Espere ..."
        OBJSCOREVERIF.Poblar_ZCLA1()

        Texto.String = "Verificando Bodegas. Espere ..."
        OBJSCOREVERIF.Poblar_Bodegas()

        Texto.String = "Verificando Folios. Espere ..."
        OBJSCOREVERIF.Poblar_Folios()

        Texto.String = "Verificando Impuestos. Espere ..."
        OBJSCOREVERIF.Poblar_CodigosImpuestos()
        '*************************************************************************************
        '************************ para actualizar  UDF  **************************************
        '*************************************************************************************
        Dim OConex As SqlClient.SqlConnection
        Dim OConsulta As SqlClient.SqlCommand
        Dim Lector As Data.SqlClient.SqlDataReader

        Dim Tabla1 As New DataTable
        Dim Tabla2 As New DataTable

        ' Each ZFOL row from the helper is matched against NNM3 by object code and series, and
        ' that match decides the status written back.
        Tabla1 = OBJSCORE.GetZFOL("")

        ' Rows.Count is used directly as a condition, so any non-zero count enters the loop; with
        ' zero rows nothing is updated.
        If Tabla1.Rows.Count Then
            For i As Integer = 0 To Tabla1.Rows.Count - 1
                ' If Motor is neither HANA nor SQL, Tabla2 keeps the previous row's result, or on
                ' the first row the empty table from its declaration.
                Select Case Generales.Motor
                    Case "HANA"
                        ' HANA needs the column names in double quotes, while SQL Server takes
                        ' them bare. Only the object code is quoted, with embedded single quotes
                        ' doubled; the series is appended as a bare literal. For example, code 13
                        ' and series 4 give ObjectCode = '13' AND Series = 4.
                        Tabla2 = OBJSCORE.GetUnaTabla("NNM3", """ObjectCode"" = '" & Replace(Tabla1.Rows(i).Item("U_ObjCode").ToString(), "'", "''") & "' AND ""Series"" = " & Tabla1.Rows(i).Item("U_Series") & " ")
                    Case "SQL"
                        Tabla2 = OBJSCORE.GetUnaTabla("NNM3", "ObjectCode = '" & Replace(Tabla1.Rows(i).Item("U_ObjCode").ToString(), "'", "''") & "' AND Series = " & Tabla1.Rows(i).Item("U_Series") & " ")
                End Select
                ' No NNM3 match marks the assignment "No Activa", and one or more matches mark it
                ' "Activa". The fourth argument is always an empty string.
                If Tabla2.Rows.Count = 0 Then
                    OBJSCORE.UpdatezZFOL(Tabla1.Rows(i).Item("U_Tipo"), Tabla1.Rows(i).Item("U_SerName"), Tabla1.Rows(i).Item("U_FolPref"), "", "No Activa")
                Else
                    OBJSCORE.UpdatezZFOL(Tabla1.Rows(i).Item("U_Tipo"), Tabla1.Rows(i).Item("U_SerName"), Tabla1.Rows(i).Item("U_FolPref"), "", "Activa")
                End If
            Next
        End If

        Return err

    End Function



    ''' <summary>
    ''' Creates each missing user table through one reused UserTablesMD object, in a fixed order
    ''' from ZFAC1 to ZOIDCSII. GetByKey loads an existing definition into that object. When it
    ''' returns False, the same object is given the new name and description and added.
    ''' </summary>
    Function Crear_Tablas() As Integer
        Dim usrTablesMD As SAPbobsCOM.UserTablesMD
        Dim lRetCode As Integer
        Dim sErrMsg As String = ""
        ' err counts only exceptions. The first exception returns 1 at once and leaves the
        ' remaining tables unattempted. A non-zero Add code is shown, as for ZFAC1, and does not
        ' stop the run. A table that already exists (GetByKey True) counts as success.
        Dim err As Integer = 0
        ' Local alias of the shared connection. Setting it to Nothing at the end does not affect
        ' dicnn.
        Dim Company As SAPbobsCOM.Company = dicnn

        usrTablesMD = Company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)

        ' A new table without any initial fields
        If usrTablesMD.GetByKey("ZFAC1") = False Then

            ' Set UserTablesMD properties
            usrTablesMD.TableName = "ZFAC1"
            usrTablesMD.TableDescription = "Factores de Correccion"
            Try
                lRetCode = usrTablesMD.Add()
                ' A non-zero DI API code is only reported, as for every table. It does not raise
                ' err, so field creation still follows.
                If lRetCode <> 0 Then
                    ' For ZFAC1, GetLastError overwrites lRetCode with the last error code and
                    ' fills sErrMsg. The later tables instead show the Add result together with
                    ' GetLastErrorDescription.
                    dicnn.GetLastError(lRetCode, sErrMsg)
                    MessageBox.Show("ZFAC1 Error DI-API : " & lRetCode & vbNewLine & " Desc: " & sErrMsg, "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If

            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                err += 1
                ' On this path the COM object is released before the early return so later
                ' metadata objects can be created.
                Consultas.LiberarObjetos(usrTablesMD)
                usrTablesMD = Nothing
                GC.Collect()
                Return err
            End Try
        Else
            ' err can only be 0 here, because every exception path returns early, so these Else
            ' branches leave it unchanged.
            err = 0
        End If

        ' Each block from here repeats the ZFAC1 pattern for the next table name, and its warning
        ' takes the table name from the object.
        If usrTablesMD.GetByKey("ZCIN1") = False Then

            ' Set UserTablesMD properies
            usrTablesMD.TableName = "ZCIN1"
            usrTablesMD.TableDescription = "Correccion Inventario"

            ' Add the table
            Try
                lRetCode = usrTablesMD.Add()
                If lRetCode <> 0 Then MessageBox.Show(usrTablesMD.TableName & " Error DI-API : " & lRetCode & vbNewLine & " Desc: " & dicnn.GetLastErrorDescription(), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                err += 1
                Consultas.LiberarObjetos(usrTablesMD)
                usrTablesMD = Nothing
                GC.Collect()
                Return err
            End Try
        Else
            err = 0
        End If


        If usrTablesMD.GetByKey("ZCLA1") = False Then

            ' Set UserTablesMD properies
            usrTablesMD.TableName = "ZCLA1"
            usrTablesMD.TableDescription = "Clasificación Ordenamiento F29"

            ' Add the table
            Try
                lRetCode = usrTablesMD.Add()
                If lRetCode <> 0 Then MessageBox.Show(usrTablesMD.TableName & " Error DI-API : " & lRetCode & vbNewLine & " Desc: " & dicnn.GetLastErrorDescription(), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                err += 1
                Consultas.LiberarObjetos(usrTablesMD)
                usrTablesMD = Nothing
                GC.Collect()
                Return err
            End Try
        Else
            err = 0
        End If


        If usrTablesMD.GetByKey("ZCON1") = False Then
            usrTablesMD.TableName = "ZCON1"
            usrTablesMD.TableDescription = "Configuración Libros Legales"
            Try
                lRetCode = usrTablesMD.Add()
                If lRetCode <> 0 Then MessageBox.Show(usrTablesMD.TableName & " Error DI-API : " & lRetCode & vbNewLine & " Desc: " & dicnn.GetLastErrorDescription(), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                err += 1
                Consultas.LiberarObjetos(usrTablesMD)
                usrTablesMD = Nothing
                GC.Collect()
                Return err
            End Try
        Else
            err = 0
        End If

        If usrTablesMD.GetByKey("ZHON1") = False Then
            usrTablesMD.TableName = "ZHON1"
            usrTablesMD.TableDescription = "Certificados de Honorarios"
            Try
                lRetCode = usrTablesMD.Add()
                If lRetCode <> 0 Then MessageBox.Show(usrTablesMD.TableName & " Error DI-API : " & lRetCode & vbNewLine & " Desc: " & dicnn.GetLastErrorDescription(), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                err += 1
                Consultas.LiberarObjetos(usrTablesMD)
                usrTablesMD = Nothing
                GC.Collect()
                Return err
            End Try
        Else
            err = 0
        End If

        If usrTablesMD.GetByKey("ZFOL1") = False Then
            usrTablesMD.TableName = "ZFOL1"
            usrTablesMD.TableDescription = "Asignaciones Folios/Bodegas"
            Try
                lRetCode = usrTablesMD.Add()
                If lRetCode <> 0 Then MessageBox.Show(usrTablesMD.TableName & " Error DI-API : " & lRetCode & vbNewLine & " Desc: " & dicnn.GetLastErrorDescription(), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                err += 1
                Consultas.LiberarObjetos(usrTablesMD)
                usrTablesMD = Nothing
                GC.Collect()
                Return err
            End Try
        Else
            err = 0
        End If

        If usrTablesMD.GetByKey("ZIPC1") = False Then
            usrTablesMD.TableName = "ZIPC1"
            usrTablesMD.TableDescription = "Factores de I.P.C."
            Try
                lRetCode = usrTablesMD.Add()
                If lRetCode <> 0 Then MessageBox.Show(usrTablesMD.TableName & " Error DI-API : " & lRetCode & vbNewLine & " Desc: " & dicnn.GetLastErrorDescription(), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                err += 1
                Consultas.LiberarObjetos(usrTablesMD)
                usrTablesMD = Nothing
                GC.Collect()
                Return err
            End Try
        Else
            err = 0
        End If


        If usrTablesMD.GetByKey("ZLIB1") = False Then
            usrTablesMD.TableName = "ZLIB1"
            usrTablesMD.TableDescription = "Libro Inventario y Balance"
            Try
                lRetCode = usrTablesMD.Add()
                If lRetCode <> 0 Then MessageBox.Show(usrTablesMD.TableName & " Error DI-API : " & lRetCode & vbNewLine & " Desc: " & dicnn.GetLastErrorDescription(), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                err += 1
                Consultas.LiberarObjetos(usrTablesMD)
                usrTablesMD = Nothing
                GC.Collect()
                Return err
            End Try
        Else
            err = 0
        End If

        If usrTablesMD.GetByKey("ZNUL1") = False Then
            usrTablesMD.TableName = "ZNUL1"
            usrTablesMD.TableDescription = "Documentos Nulos Ventas"
            Try
                lRetCode = usrTablesMD.Add()
                If lRetCode <> 0 Then MessageBox.Show(usrTablesMD.TableName & " Error DI-API : " & lRetCode & vbNewLine & " Desc: " & dicnn.GetLastErrorDescription(), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                err += 1
                Consultas.LiberarObjetos(usrTablesMD)
                usrTablesMD = Nothing
                GC.Collect()
                Return err
            End Try
        Else
            err = 0
        End If

        If usrTablesMD.GetByKey("ZSCH1") = False Then
            usrTablesMD.TableName = "ZSCH1"
            usrTablesMD.TableDescription = "Búsquedas"
            Try
                lRetCode = usrTablesMD.Add()
                If lRetCode <> 0 Then MessageBox.Show(usrTablesMD.TableName & " Error DI-API : " & lRetCode & vbNewLine & " Desc: " & dicnn.GetLastErrorDescription(), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                err += 1
                Consultas.LiberarObjetos(usrTablesMD)
                usrTablesMD = Nothing
                GC.Collect()
                Return err
            End Try
        Else
            err = 0
        End If


        If usrTablesMD.GetByKey("ZTAX1") = False Then
            usrTablesMD.TableName = "ZTAX1"
            usrTablesMD.TableDescription = "Asignación de Impuestos"
            Try
                lRetCode = usrTablesMD.Add()
                If lRetCode <> 0 Then MessageBox.Show(usrTablesMD.TableName & " Error DI-API : " & lRetCode & vbNewLine & " Desc: " & dicnn.GetLastErrorDescription(), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                err += 1
                Consultas.LiberarObjetos(usrTablesMD)
                usrTablesMD = Nothing
                GC.Collect()
                Return err
            End Try
        Else
            err = 0
        End If

        If usrTablesMD.GetByKey("ZWHS1") = False Then
            usrTablesMD.TableName = "ZWHS1"
            usrTablesMD.TableDescription = "Asignación Bodegas/Libros"
            Try
                lRetCode = usrTablesMD.Add()
                If lRetCode <> 0 Then MessageBox.Show(usrTablesMD.TableName & " Error DI-API : " & lRetCode & vbNewLine & " Desc: " & dicnn.GetLastErrorDescription(), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                err += 1
                Consultas.LiberarObjetos(usrTablesMD)
                usrTablesMD = Nothing
                GC.Collect()
                Return err
            End Try
        Else
            err = 0
        End If


        If usrTablesMD.GetByKey("ZBPL1") = False Then
            usrTablesMD.TableName = "ZBPL1"
            usrTablesMD.TableDescription = "Relaccion Branch Usuario"
            Try
                lRetCode = usrTablesMD.Add()
                If lRetCode <> 0 Then MessageBox.Show(usrTablesMD.TableName & " Error DI-API : " & lRetCode & vbNewLine & " Desc: " & dicnn.GetLastErrorDescription(), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                err += 1
                Consultas.LiberarObjetos(usrTablesMD)
                usrTablesMD = Nothing
                GC.Collect()
                Return err
            End Try
        Else
            err = 0
        End If

        If usrTablesMD.GetByKey("ZBPL2") = False Then
            usrTablesMD.TableName = "ZBPL2"
            usrTablesMD.TableDescription = "Usuario Branch"
            Try
                lRetCode = usrTablesMD.Add()
                If lRetCode <> 0 Then MessageBox.Show(usrTablesMD.TableName & " Error DI-API : " & lRetCode & vbNewLine & " Desc: " & dicnn.GetLastErrorDescription(), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                err += 1
                Consultas.LiberarObjetos(usrTablesMD)
                usrTablesMD = Nothing
                GC.Collect()
                Return err
            End Try
        Else
            err = 0
        End If
        '*************************************************************************
        If usrTablesMD.GetByKey("ZOIDCSII") = False Then
            usrTablesMD.TableName = "ZOIDCSII"
            usrTablesMD.TableDescription = "Asignación Indicador SII"
            Try
                lRetCode = usrTablesMD.Add()
                If lRetCode <> 0 Then MessageBox.Show(usrTablesMD.TableName & " Error DI-API : " & lRetCode & vbNewLine & " Desc: " & dicnn.GetLastErrorDescription(), "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                err += 1
                Consultas.LiberarObjetos(usrTablesMD)
                usrTablesMD = Nothing
                GC.Collect()
                Return err
            End Try
        Else
            err = 0
        End If
        'It is TABLESMD which is used in Creating User Tables 

        '       1Release the memory(COM OBJECT) which was allocated for usertablesMD

        Consultas.LiberarObjetos(usrTablesMD)

        '       2Set the usertablesMD object to nothing

        GC.Collect()
        '       'Garbage collector will release all the memory
        '       'for the variable which are not in use by the application
        usrTablesMD = Nothing
        Company = Nothing
        GC.Collect()

        ' Reaching this return means no Add threw, so the result here is always 0; a 1 comes only
        ' from one of the early returns.
        Return err
    End Function


    ''' <summary>
    ''' Replaces SP_PROCEDIMIENTO_SQL. A drop is tried first and any exception from it is swallowed.
    ''' The create statement is then built from the PROC_SQL text on frmVistas and run through a DI
    ''' API recordset.
    ''' </summary>
    Sub Crear_procedimiento_sql()
        Dim oRecordSet5 As SAPbobsCOM.Recordset

        Dim query As String
        Dim result As String
        Dim ok As Boolean = True
        ' Activar el procedimiento

        query = "  drop procedure [dbo].[SP_PROCEDIMIENTO_SQL]"

        Try
            ' The shared oRss5 is created anew for each statement and handed to
            ' Consultas.LiberarObjetos on both the success and the failure path.
            oRss5 = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss5.DoQuery(query)
            Consultas.LiberarObjetos(oRss5)
        Catch ex As Exception
            Consultas.LiberarObjetos(oRss5)
        End Try

        ' PROC_SQL must hold everything after the word PROCEDURE, starting with the procedure
        ' name. The assembled text is kept in Area_trabajo, so that control holds what was last
        ' sent.
        frmVistas.Area_trabajo.Text = " CREATE  PROCEDURE " & frmVistas.PROC_SQL.Text

        ' Every single quote in the assembled text is doubled before execution, so a literal 'x'
        ' inside the body reaches the server as ''x''.
        frmVistas.Area_trabajo.Text = Replace(frmVistas.Area_trabajo.Text, "'", "''")
        result = frmVistas.Area_trabajo.Text

        Try
            oRss5 = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss5.DoQuery(result)
            Consultas.LiberarObjetos(oRss5)
        Catch ex As Exception
            ' A failed create is shown to the user but not rethrown, so Verifica_Catalogo goes on
            ' to table creation either way.
            MessageBox.Show(ex.Message)
            ok = False
            Consultas.LiberarObjetos(oRss5)

        End Try


    End Sub

    ''' <summary>
    ''' Runs every field creator in a fixed order. Each returned code goes into res and is
    ''' overwritten by the next, so no code stops the sequence or reaches the caller.
    ''' </summary>
    Sub Crear_Campos()
        Dim res As Integer = Crear_Campos_ZIPC1()
        ' Between small batches it calls RemoveWindowsMessage for bo_WM_TIMER with True,
        ' discarding the client's queued timer messages while the metadata work runs.
        App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
        res = Crear_Campos_ZLIB1()
        res = Crear_Campos_ZSCH1()
        res = Crear_Campos_ZTAX1()
        res = Crear_Campos_ZWHS1()
        App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
        res = Crear_Campos_OCRD()
        res = Crear_Campos_ORDR()
        res = Crear_Campos_OITM()
        App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
        res = Crear_Campos_OJDT()
        res = Crear_Campos_ZNUL1()
        res = Crear_Campos_OPCH()
        App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
        res = Crear_Campos_OWHS()
        res = Crear_Campos_OITW()
        App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
        res = Crear_Campos_ZCIN1()
        res = Crear_Campos_ZCLA1()
        App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
        res = Crear_Campos_ZCON1()
        res = Crear_Campos_ZFOL1()
        res = Crear_Campos_ZHON1()
        App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
        res = Crear_Campos_ZFAC1()
        res = Crear_Campos_ZBPL1()
        res = Crear_Campos_ZBPL2()
        App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
        ' ZOIDCSII, the last table in Crear_Tablas, is also the last to get fields, followed by
        ' one more timer-message purge before returning.
        res = Crear_Campos_ZOIDCSII()
        App.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
    End Sub
End Class
