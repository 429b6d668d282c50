Imports SAPbobsCOM
Imports System.Data.SqlClient
''' <summary>
''' Builds the add-on's SQL objects and seeds its lookup tables through the B1 DI API recordset.
''' Most statements go to SP_PROCEDIMIENTO_SQL as one quoted string; progress is written to
''' txtstatus.
''' </summary>
Public Class VERIFICACATALOGO_SQL
    ''' <summary>
    ''' A single Shared recordset is reused by every statement: each step creates it, runs one query
    ''' and releases it before the next.
    ''' </summary>
    Public Shared oRss4 As SAPbobsCOM.Recordset
    Private Shared OBJSCORE As OBJSCORE_SQL
    ''' <summary>
    ''' Status box on the calling B1 form, looked up in Verifica_Catalogo. Analisis and the other
    ''' view steps write to it only through Verifica_Catalogo, so it must be set there before they
    ''' run. The Poblar_ and crea_ routines never touch it.
    ''' </summary>
    Private txtstatus As SAPbouiCOM.EditText
    ''' <summary>
    ''' Scratch text for the statement being built. Routines clear it on entry and then overwrite
    ''' it. Proc and frmVistas.Area_trabajo play the same part in other routines, and no step reads
    ''' a text left here by an earlier step.
    ''' </summary>
    Private Str As String
    ''' <summary>
    ''' Set from Eventos.diCnn in New. Every recordset in this class is created from Eventos.diCnn
    ''' itself, not through this field.
    ''' </summary>
    Public Shared dicnn As SAPbobsCOM.Company
    Public Shared gLigrosFull As Boolean = False
    Public Shared errores As Integer = 0
    ''' <summary>
    ''' Numeric server version read from OBJSCORE. Only values above 800000 add the second group of
    ''' procedures in crea_proced_almacenados.
    ''' </summary>
    Public Version_SQL As Integer
    ''' <summary>
    ''' Version text compared with the literal "8.00" in the two LIBROMAYOR routines.
    ''' </summary>
    Public Version_SQL_2000 As String
    ''' <summary>
    ''' Set to False at the start of Verifica_Catalogo and to True when Poblar_Bodegas begins its
    ''' sync.
    ''' </summary>
    Private trunco As Boolean = False
    ''' <summary>
    ''' Length for the nvarchar conversion of the series number in Poblar_Folios. With 6, Series 42
    ''' is converted as Convert(nvarchar(6),42) before the dash and series name are appended. It is
    ''' read in Verifica_Catalogo and again in Poblar_Folios.
    ''' </summary>
    Dim largo_de_serie As Integer

    ''' <summary>
    ''' B1 UI application taken from Eventos.App1. Here it shows error messages and finds the
    ''' calling form by FormUID.
    ''' </summary>
    Private WithEvents App As SAPbouiCOM.Application

    ''' <summary>
    ''' Takes the UI application and DI connection from Eventos. OBJSCORE is Shared, so each new
    ''' instance replaces it for all instances.
    ''' </summary>
    Public Sub New()
        App = Eventos.App1
        dicnn = Eventos.diCnn
        ' Each New builds a fresh OBJSCORE_SQL in the Shared field, so routines called later on an
        ' older instance use the newest helper.
        OBJSCORE = New OBJSCORE_SQL
    End Sub
    ''' <summary>
    ''' Second scratch string, used by the view routines that build their text in Proc instead of
    ''' Str. As a per-instance field, it keeps its content between routines until the next one
    ''' overwrites it.
    ''' </summary>
    Dim Proc As String
    ''' <summary>
    ''' Creates or alters each view, then recreates the stored procedures, then reloads the
    ''' branches. Steps run in order and none stops the run on failure. Each failing step overwrites
    ''' errores with its own code, so the result is 0 when all steps succeed and otherwise the code
    ''' of the last step that failed.
    ''' </summary>
    Public Function Verifica_Catalogo(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        ' errores is Shared and the Poblar_ routines also write it; this is the only place that
        ' clears it.
        errores = 0
        Dim oForm As SAPbouiCOM.Form
        ' frmVistas is shown for the whole run and closed at the end. The view and procedure texts
        ' are read from frmVistas text boxes.
        Dim frm_sql As frmVistas = New frmVistas

        frm_sql.Show()
        ' Versions and series length are read before any step, because crea_proced_almacenados
        ' chooses the procedure set from Version_SQL.
        Version_SQL = OBJSCORE.GetVersion_SQL("")
        Version_SQL_2000 = OBJSCORE.GetVersion_SQL_2000("")
        largo_de_serie = OBJSCORE.GetLargo_serie("")
        trunco = False
        ' FormUID must name an open form with an EditText item called txtstatus. The Specific cast
        ' happens here, before any step, so a wrong form ends the call before any view is touched.
        oForm = App.Forms.Item(FormUID)
        txtstatus = oForm.Items.Item("txtstatus").Specific
        txtstatus.String = "Creando Vistas del AddOn. Espere ..."

        ' The view routines catch failures of their CREATE or ALTER query. Each existence check
        ' runs outside a Try, though, so an error there leaves Verifica_Catalogo with an
        ' exception, and frm_sql is not closed.
        txtstatus.String = "Creando Vista Analisis. Espere ..."
        Analisis()
        txtstatus.String = "Creando Vista Certificados. Espere ..."
        Certificados()

        txtstatus.String = "Creando Vista Libro Boletas. Espere ..."
        LIBRO_BOLETAS()

        txtstatus.String = "Creando Vista Libro Boletas Resumen. Espere ..."
        LIBRO_BOLETAS_Resumen()

        ' The six book views get no status text of their own, so the box keeps the Libro Boletas
        ' Resumen message while they run. Libro_Ventas is created when its count is not 1; the
        ' other five are created only when the count is 0.
        Libro_Ventas()
        Libro_Ventas_SY()
        Libro_Compras()
        Libro_Compras_SY()
        Libro_Honorarios()
        Libro_Honorarios_SY()

        txtstatus.String = "Creando Vista Comprobantes. Espere ..."
        Comprobantes()
        txtstatus.String = "Creando Vista Comprobantes Balance. Espere ..."
        Comprobantes_BALANCE()
        txtstatus.String = "Creando Vista Balance 8 columnas. Espere ..."
        Balance8()
        txtstatus.String = "Creando Vista Kardex. Espere ..."
        Kardex()
        txtstatus.String = "Creando Vista Inv. Balance. Espere ..."
        Inv_Balance()
        txtstatus.String = "Creando Vista ARONPNFIL. Espere ..."
        AROPNFIL_V1()
        txtstatus.String = "Creando Vista APONPNFIL. Espere ..."
        APOPNFIL_V1()
        txtstatus.String = "Creando Vista GLANATRX. Espere ..."
        GLANATRX_V1()
        txtstatus.String = "Creando Vista Saldos por Bodega. Espere ..."
        ' From SaldosXBodega through CM_Agrupa_Ord_Produc, each of the six steps reports failure
        ' as 32, so the returned value does not tell these steps apart.
        SaldosXBodega()
        txtstatus.String = "Creando Vista Saldos por Compañía. Espere ..."
        SaldosXCompañia()

        txtstatus.String = "Creando Vista Ord Prod Corecc. Espere ..."
        Ord_Prod_Correc()
        txtstatus.String = "Creando Vista Ord Prod por Bodega. Espere ..."
        Ord_ProdXBodega()
        txtstatus.String = "Creando Vista Ord Prod por Bodega Detalle. Espere ..."
        Ord_ProdXBodega_Detalle()
        txtstatus.String = "Creando Vista CM Agrupa Ord Produc. Espere ..."
        CM_Agrupa_Ord_Produc()

        txtstatus.String = "Creando Vista OINM_EXX. Espere ..."
        ' OINM_EXX reports failure as 18, the same code as the two boleta views.
        OINM_EXX()

        txtstatus.String = "Creando Procedimientos almacenados. Espere ..."
        ' Procedures are built after every view. Their failures show a message but never change
        ' errores, and ActualizarBranch swallows its own errors, so the returned value reflects
        ' the view steps only.
        crea_proced_almacenados(Version_SQL)
        ' ActualizarBranch empties @ZBPL1 and refills it from OBPL and OADM on every run. It uses
        ' its own statements and does not call the SBO_SP_ACTUALIZA_BRANCH procedure just created.
        ActualizarBranch()
        frm_sql.Close()
        frm_sql = Nothing
        ' Example: if Kardex fails (24) and GLANATRX_V1 fails later (31), 31 is returned. If only
        ' Kardex fails, 24 is returned. With no failure, 0 is returned.
        Return errores
    End Function
    Public Sub Poblar_Busquedas()
        Str = ""
        ' The count is 1 when @ZSCH1 exists and 0 when it does not. With 0, the routine writes
        ' nothing.
        Dim Query As String = "Select COUNT(*) AS A  from Information_Schema.tables where table_name = '@ZSCH1'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)

        If A <> 0 Then
            ' Each row describes one search. U_Tabla holds a table, U_InSelect a column list,
            ' U_InWhere a filter, U_InOrder a sort column and U_Devuelve the one column returned.
            ' Code and U_Nombre carry the same key, and U_Opcion is empty in every row. A new
            ' search needs its code in the delete list as well.
            Try
                ' The delete names exactly the codes inserted below, so each insert recreates its
                ' row instead of colliding with an old one.
                Str = "delete  from [@ZSCH1] WHERE code in ('CODBOD1','CODCTA1','CODCUS1','CODCUS2','CODGRP1','CODICF1','CODICF2','CODIDF1','CODIDF2','CODITM1','CODMON1','CODVEN1','CODVEN2')"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                ' If the delete fails, the inserts below still run. A code that is still present
                ' then fails its insert silently and keeps its old definition.
                LiberarObjetos(oRss4)
            End Try
            ' Each insert has its own Try, so one failing row does not stop the rest. Failures are
            ' ignored and errores is not set.
            Try

                ' The doubled quotes escape a literal in a plain statement that does not go
                ' through SP_PROCEDIMIENTO_SQL, so the stored filter reads Postable = 'Y'.
                Str = "insert into [@ZSCH1](Code,Name,U_Nombre,U_Opcion,U_Tabla,U_InSelect,U_InWhere,U_InOrder,U_Descrip,U_Devuelve,U_Observ) " _
            & "VALUES ('CODCTA1','Búsqueda Cuentas','CODCTA1','','OACT','FormatCode,AcctName','Postable = ''Y''','FormatCode','Búsqueda de Cuentas','FormatCode','Cuentas SBO')"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                LiberarObjetos(oRss4)
            End Try
            ' CODCUS1 and CODCUS2 both list customers (CardType 'C') with the same columns and
            ' sort. They differ only in the column returned: CardCode here, Lictradnum in CODCUS2.
            Try

                Str = "insert into [@ZSCH1](Code,Name,U_Nombre,U_Opcion,U_Tabla,U_InSelect,U_InWhere,U_InOrder,U_Descrip,U_Devuelve,U_Observ) " _
            & "VALUES ('CODCUS1','Búsqueda Clientes x Código','CODCUS1','','OCRD','CardCode,Lictradnum,Cardname','CardType = ''C''','Cardname','Búsqueda de Clientes por Código','CardCode','Clientes SBO')"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                LiberarObjetos(oRss4)
            End Try
            ' CODVEN1 mirrors CODCUS1 for suppliers, filtering CardType 'S' and returning
            ' CardCode.
            Try

                Str = "insert into [@ZSCH1](Code,Name,U_Nombre,U_Opcion,U_Tabla,U_InSelect,U_InWhere,U_InOrder,U_Descrip,U_Devuelve,U_Observ) " _
            & "VALUES ('CODVEN1','Búsqueda Proveedores x Código','CODVEN1','','OCRD','CardCode,Lictradnum,Cardname','CardType = ''S''','Cardname','Búsqueda de Proveedores por Código','CardCode','Proveedores SBO')"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                LiberarObjetos(oRss4)
            End Try
            ' CODCUS2 returns Lictradnum but still sorts by Cardname, like CODCUS1.
            Try

                Str = "insert into [@ZSCH1](Code,Name,U_Nombre,U_Opcion,U_Tabla,U_InSelect,U_InWhere,U_InOrder,U_Descrip,U_Devuelve,U_Observ) " _
            & "VALUES ('CODCUS2','Búsqueda Clientes x RUT','CODCUS2','','OCRD','CardCode,Lictradnum,Cardname','CardType = ''C''','Cardname','Búsqueda de Clientes por RUT','Lictradnum','Clientes SBO')"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                LiberarObjetos(oRss4)
            End Try
            ' CODVEN2 is the supplier counterpart of CODCUS2: CardType 'S', returning Lictradnum.
            Try

                Str = "insert into [@ZSCH1](Code,Name,U_Nombre,U_Opcion,U_Tabla,U_InSelect,U_InWhere,U_InOrder,U_Descrip,U_Devuelve,U_Observ) " _
            & "VALUES ('CODVEN2','Búsqueda Proveedores x RUT','CODVEN2','','OCRD','CardCode,Lictradnum,Cardname','CardType = ''S''','Cardname','Búsqueda de Proveedores por RUT','Lictradnum','Proveedores SBO')"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                LiberarObjetos(oRss4)
            End Try
            Try

                ' This search reads @ZWHS1 and lists only rows with U_KardexFg = 'Y'.
                ' Poblar_Bodegas inserts new warehouses with 'N'.
                Str = "insert into [@ZSCH1](Code,Name,U_Nombre,U_Opcion,U_Tabla,U_InSelect,U_InWhere,U_InOrder,U_Descrip,U_Devuelve,U_Observ) " _
            & "VALUES ('CODBOD1','Búsqueda de Bodegas','CODBOD1','','[@ZWHS1]','Code,Name','U_KardexFg = ''Y''','name','Búsqueda de Bodegas','Code','Bodegas SBO')"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                LiberarObjetos(oRss4)
            End Try
            ' CODITM1 has an empty U_InWhere, so its search puts no filter on OITM and lists every
            ' item ordered by Itemname.
            Try

                Str = "insert into [@ZSCH1](Code,Name,U_Nombre,U_Opcion,U_Tabla,U_InSelect,U_InWhere,U_InOrder,U_Descrip,U_Devuelve,U_Observ) " _
            & "VALUES ('CODITM1','Búsqueda de Artículos','CODITM1','','OITM','ItemCode,ItemName','','Itemname','Búsqueda de Artículos','ItemCode','Artículos SBO')"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                LiberarObjetos(oRss4)
            End Try
            Try

                ' Tax code searches filter @ZTAX1 by U_Type ('OSTA' or 'OWHT', as
                ' Poblar_CodigosImpuestos writes it) and by U_lv_fg or U_lc_fg.
                Str = "insert into [@ZSCH1](Code,Name,U_Nombre,U_Opcion,U_Tabla,U_InSelect,U_InWhere,U_InOrder,U_Descrip,U_Devuelve,U_Observ) " _
            & "VALUES ('CODIDF1','Búsqueda de IDF','CODIDF1','','[@ZTAX1]','Code,Name,U_Rate,U_Lname','U_lv_fg = ''Y'' AND U_Type = ''OSTA''','Code','Búsqueda IDF','Code','Codigos IDF')"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                LiberarObjetos(oRss4)
            End Try
            ' CODIDF2 differs from CODIDF1 only in U_Type, 'OWHT' instead of 'OSTA', so it lists
            ' the withholding codes that Poblar_CodigosImpuestos copies from OWHT.
            Try

                Str = "insert into [@ZSCH1](Code,Name,U_Nombre,U_Opcion,U_Tabla,U_InSelect,U_InWhere,U_InOrder,U_Descrip,U_Devuelve,U_Observ) " _
            & "VALUES ('CODIDF2','Búsqueda Retencion IDF','CODIDF2','','[@ZTAX1]','Code,Name,U_Rate,U_Lname','U_lv_fg = ''Y'' AND U_Type = ''OWHT''','Code','Búsqueda Retención IDF','Code','Codigos IDF')"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                LiberarObjetos(oRss4)
            End Try
            ' The ICF pair filters on U_lc_fg where the IDF pair uses U_lv_fg. The split by U_Type
            ' is the same in both pairs.
            Try

                Str = "insert into [@ZSCH1](Code,Name,U_Nombre,U_Opcion,U_Tabla,U_InSelect,U_InWhere,U_InOrder,U_Descrip,U_Devuelve,U_Observ) " _
            & "VALUES ('CODICF1','Búsqueda de ICF','CODICF1','','[@ZTAX1]','Code,Name,U_Rate,U_Lname','U_lc_fg = ''Y'' AND U_Type = ''OSTA''','Code','Búsqueda ICF','Code','Codigos ICF')"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                LiberarObjetos(oRss4)
            End Try
            Try

                Str = "insert into [@ZSCH1](Code,Name,U_Nombre,U_Opcion,U_Tabla,U_InSelect,U_InWhere,U_InOrder,U_Descrip,U_Devuelve,U_Observ) " _
            & "VALUES ('CODICF2','Busqueda Retencion ICF','CODICF2','','[@ZTAX1]','Code,Name,U_Rate,U_Lname','U_lc_fg = ''Y'' AND U_Type = ''OWHT''','Code','Búsqueda Retención ICF','Code','Codigos ICF')"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                LiberarObjetos(oRss4)
            End Try
            ' CODGRP1 and CODMON1 have empty filters, so every item group in OITB and every
            ' currency in OCRN is listed. The bracketed table names refer to the same tables as
            ' the bare names.
            Try

                Str = "insert into [@ZSCH1](Code,Name,U_Nombre,U_Opcion,U_Tabla,U_InSelect,U_InWhere,U_InOrder,U_Descrip,U_Devuelve,U_Observ) " _
            & "VALUES ('CODGRP1','Busqueda Grupo Items','CODGRP1','','[OITB]','ItmsGrpCod,ItmsGrpNam','','ItmsGrpCod','Búsqueda Grupo de Items','ItmsGrpCod','Codigos Grupos')"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                LiberarObjetos(oRss4)
            End Try
            Try

                Str = "insert into [@ZSCH1](Code,Name,U_Nombre,U_Opcion,U_Tabla,U_InSelect,U_InWhere,U_InOrder,U_Descrip,U_Devuelve,U_Observ) " _
            & "VALUES ('CODMON1','Busqueda Códigos de Monedas','CODMON1','','[OCRN]','CurrCode,CurrName','','CurrCode','Búsqueda Códigos de Monedas','CurrCode','Codigos Monedas')"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                LiberarObjetos(oRss4)
            End Try
        End If
    End Sub
    Public Sub Poblar_ZCLA1()
        Str = ""
        Str = ""
        ' Name column length of @ZCLA1, read before the table check. Only the first insert uses
        ' it, as the substring length.
        Dim largo_name_OIDC As Integer = OBJSCORE.largo_name_tabla("@ZCLA1")
        Dim Query As String = "Select count(*) as A  from Information_Schema.tables where table_name = '@ZCLA1'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)
        ' When @ZCLA1 is missing, the first two steps are skipped. The table is checked again
        ' before the U_LIBRO update.
        If A <> 0 Then
            Try
                ' Name is cut to the column length of @ZCLA1.Name, so with a length of 30 a
                ' 45-character OIDC name keeps its first 30 characters. A null name is stored as
                ' 'Nulo'. Only codes not yet in @ZCLA1 are added.
                Str = "insert into [@ZCLA1](Code,Name,U_Libro,U_Clasif) " _
                    & "SELECT O.Code, case when o.name is null then 'Nulo' else substring(O.Name,1," & largo_name_OIDC & ") END AS Name,'C' AS U_Libro,1 AS U_Clasif " _
                    & "FROM OIDC O LEFT JOIN [@ZCLA1] Z ON O.code = Z.Code WHERE Z.code is NULL "
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                ' Doubling turns 'Nulo' and 'C' into ''Nulo'' and ''C'', so the whole INSERT
                ' survives as one literal argument of SP_PROCEDIMIENTO_SQL.
                Str = Replace(Str, "'", "''")
                Str = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
                Dim Tabla As New DataTable
                ' The DataTable must carry the columns Code, OIDC_Name, U_Libro and U_Clasif. An
                ' empty table skips the loop.
                Tabla = OBJSCORE.GetZCLA_Cambia_Name("")
                If Tabla.Rows.Count <> 0 Then
                    Dim ii As Integer
                    For ii = 0 To Tabla.Rows.Count - 1
                        ' A DBNull in OIDC_Name cannot be converted to String. Such a row throws
                        ' before the inner Try, leaves the loop through the outer catch and sets
                        ' errores to 5.
                        Dim Name As String = Tabla.Rows(ii)("OIDC_Name")
                        ' Names from GetZCLA_Cambia_Name are cut to 30 characters before insert.
                        ' Each value is quote-doubled once for its own literal, and the whole
                        ' statement again for the wrapper.
                        Name = Mid(Name, 1, 30)
                        Try
                            ' U_Clasif is concatenated without quotes, so it must be numeric.
                            ' Example: the name a'b becomes a''b in VALUES, then a''''b after the
                            ' second doubling. SP_PROCEDIMIENTO_SQL receives a''b, which stores
                            ' a'b.
                            Str = "insert into [@ZCLA1] " _
                                & " ([Code],[Name],[U_Libro],[U_Clasif])" _
                                & " Values ( '" & Replace(Tabla.Rows(ii)("Code").ToString(), "'", "''") & "', '" & Replace(Name, "'", "''") & "','" & Replace(Tabla.Rows(ii)("U_Libro").ToString(), "'", "''") & "' , " & Tabla.Rows(ii)("U_Clasif") & " ) "
                            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                            Str = Replace(Str, "'", "''")
                            Str = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
                            oRss4.DoQuery(Str)
                            LiberarObjetos(oRss4)
                        Catch ex As Exception
                            ' A failed row shows its code, name and book, and the loop goes on
                            ' with the next row. errores is not changed here.
                            App.MessageBox("Error en : " & Tabla.Rows(ii)("Code") & " Nombre : " & Name & " En libro : " & Tabla.Rows(ii)("U_Libro"))
                        End Try
                        ' This release runs after every row, whether the insert succeeded or
                        ' failed.
                        LiberarObjetos(oRss4)
                    Next
                End If
            Catch ex As Exception
                App.MessageBox(ex.Message)
                ' A failure in the bulk insert, in fetching the DataTable or in a name conversion
                ' stops the remaining rows and sets 5.
                errores = 5
                LiberarObjetos(oRss4)

            End Try

        End If
        ' The table is checked again so that the U_LIBRO update depends only on its own check, not
        ' on the outcome of the inserts.
        Query = "Select count(*) as A  from Information_Schema.tables where table_name = '@ZCLA1'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        A = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)
        If A <> 0 Then
            Try
                ' The subquery must return at most one row, or the UPDATE fails and errores
                ' becomes 5. An empty @ZCON1 or a null U_Ind_BRV updates nothing.
                Str = "UPDATE [@ZCLA1] Set U_LIBRO = 'N' WHERE [@ZCLA1].code = (select U_Ind_BRV FROM [@ZCON1]) "
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                Str = Replace(Str, "'", "''")
                Str = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                App.MessageBox(ex.Message)
                LiberarObjetos(oRss4)
                errores = 5
            End Try
        End If
    End Sub

    Public Sub Poblar_Bodegas()
        Dim Query As String
        ' Read before the table check. Only the insert below uses it.
        Dim largo_name_Bodegas As Integer = OBJSCORE.largo_name_tabla("@ZWHS1")
        Str = ""
        Query = "Select count(*) as A  from Information_Schema.tables where table_name = '@ZWHS1'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)
        If A <> 0 Then
            Try
                trunco = True
                ' Names are cut to 30 characters here, and a null name becomes a single space.
                Str = "UPDATE [@ZWHS1] set Name = ISNULL(substring(O.WhsName,1,30),' ') " _
                      & "FROM OWHS O INNER  JOIN [@ZWHS1] Z ON O.Whscode = Z.Code "
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                Str = Replace(Str, "'", "''")
                Str = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
                ' If this update fails, for example with the duplicate key error handled below,
                ' the insert and delete are never reached and @ZWHS1 keeps its old rows.
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
                ' New warehouses start with U_KardexFg and U_LvBodFg at 'N'. The CODBOD1 search
                ' lists only U_KardexFg = 'Y', so a new warehouse is not offered there until
                ' flagged. A warehouse without a branch gets U_BPLId -1, the value
                ' ActualizarBranch stores for its company-wide row. The name is cut to the column
                ' length read from the table.
                Str = "insert into [@ZWHS1](Code,Name,U_KardexFg,U_LvBodFg,U_BPLId) " _
                    & "SELECT O.WhsCode,ISNULL(substring(O.WhsName,1," & largo_name_Bodegas & "),' '),'N'AS U_KardexFg,'N' AS U_LvBodFg,ISNULL(O.BPLId,-1) AS U_BPLId " _
                    & "FROM OWHS O LEFT JOIN [@ZWHS1] Z ON O.Whscode = Z.Code WHERE Z.Code is NULL"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                Str = Replace(Str, "'", "''")
                Str = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
                ' Rows whose Code is no longer in OWHS are removed, and the flags set on them go
                ' with them.
                Str = "DELETE  [@ZWHS1]  FROM [@ZWHS1]  LEFT JOIN OWHS O ON O.Whscode = Code " _
                                & "WHERE O.Whscode is NULL "
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                Str = Replace(Str, "'", "''")
                Str = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
                ' A warehouse removed from OWHS loses its row here even when it was flagged for
                ' Kardex. If it comes back later, it is inserted again with both flags at 'N'.
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As SqlException
                ' 2601 is SQL Server's duplicate key error on a unique index, and the message
                ' reports it as two warehouses sharing a name. Both branches set errores to 8.
                Select Case ex.Number
                    Case 2601
                        App.MessageBox("Existe más de un Almacen en B1 con el mismo nombre." & vbCrLf & "Modifique esta situación en B1 y vuelva a ingresar al modulo")
                        errores = 8
                    Case Else
                        errores = 8
                        App.MessageBox(ex.Message & vbCrLf & ex.Number)
                End Select
                LiberarObjetos(oRss4)
            Catch ex As Exception
                ' Exceptions of other types land here and set the same code, 8, so a caller cannot
                ' tell them from the SQL errors above.
                errores = 8
                App.MessageBox(ex.Message)
                LiberarObjetos(oRss4)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Reads largo_de_serie again because this public routine does not depend on Verifica_Catalogo
    ''' having run. Only the main insert sets errores (11); the fixed rows never do.
    ''' </summary>
    Public Sub Poblar_Folios()
        largo_de_serie = OBJSCORE.GetLargo_serie("")
        Str = ""
        ' @ZFOL1 must exist. Without it, neither the series insert nor the two fixed rows are
        ' attempted.
        Dim Query As String = "Select COUNT(*) AS A from Information_Schema.tables where table_name = '@ZFOL1'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)
        If A <> 0 Then
            ' The branch insert and its wrapper share this Try. The statement is a single
            ' INSERT...SELECT, so a failure adds no rows at all.
            Try

                ' Both branches map object code and subtype to Tipo alike: 0/-- gives '0', 13/--
                ' '1', 14/-- '2', 13/DN '3', 13/IE '4', 13/IX '5', 13/IB '6', 13/EB '7', 203/--
                ' '8', and anything else '9' with Descripcion '*********'. A null FolioPref
                ' becomes '*'. The LEFT JOIN on U_Tipo and U_Series inserts only pairs not yet
                ' present.
                If Eventos.DocVinculados = False Then


                    ' This branch runs when Eventos.DocVinculados is False, taking series and
                    ' subtype from NNM1 alone. Code is the series padded to eight digits, so
                    ' Series 42 gives '00000042'. Name is the series, a dash and the series name,
                    ' for example '42-Facturas', with the series converted to
                    ' nvarchar(largo_de_serie).
                    Str = " insert into dbo.[@ZFOL1](Code,Name,U_Tipo,U_SerName,U_FolPref,U_Descrip,U_WhsCode,U_Series,U_ObjCode,U_Status) " _
                    & vbCrLf & " SELECT N.* FROM (SELECT right('0000000' + convert(varchar(8),Series),8) as code, " _
                          & vbCrLf & " (Convert(nvarchar(" & largo_de_serie & "),N.Series) + '-' + N.SeriesName) as Name, " _
                          & vbCrLf & " case  " _
                          & vbCrLf & " when N.ObjectCode = '0' and N.docsubtype = '--' then '0' " _
                          & vbCrLf & " else case " _
                          & vbCrLf & " when N.ObjectCode = '13' and N.docsubtype = '--' then '1' " _
                          & vbCrLf & " else case " _
                          & vbCrLf & " WHEN N.ObjectCode = '14' and N.docsubtype = '--' then '2' " _
                          & vbCrLf & " else case " _
                          & vbCrLf & " WHEN N.ObjectCode = '13' and N.docsubtype = 'DN' then '3' " _
                          & vbCrLf & " else case " _
                          & vbCrLf & " when N.ObjectCode = '13' and N.docsubtype = 'IE' then '4' " _
                          & vbCrLf & " else case " _
                          & vbCrLf & " when N.ObjectCode = '13' and N.docsubtype = 'IX' then '5' " _
                          & vbCrLf & " else case " _
                          & vbCrLf & " when N.ObjectCode = '13' and N.docsubtype = 'IB' then '6' " _
                          & vbCrLf & " else case " _
                          & vbCrLf & " when N.ObjectCode = '13' and N.docsubtype = 'EB' then '7' " _
                          & vbCrLf & " else case " _
                          & vbCrLf & " when N.ObjectCode = '203' and N.docsubtype = '--' then '8' " _
                          & vbCrLf & " else '9' " _
                          & vbCrLf & " END END END END END END end END END as Tipo,N.SeriesName, " _
                          & vbCrLf & " case when N.FolioPref IS NULL THEN '*' " _
                          & vbCrLf & "  ELSE N.Foliopref end as FolioPref, " _
                          & vbCrLf & " case when N.ObjectCode = '0' and N.docsubtype = '--' then 'Documento por vincular' " _
                          & vbCrLf & " else case " _
                          & vbCrLf & " when N.ObjectCode = '13' and N.docsubtype = '--' then 'Factura Nacional' " _
                          & vbCrLf & " else case " _
                          & vbCrLf & " WHEN N.ObjectCode = '14' and N.docsubtype = '--' then 'Nota Crédito' " _
                          & vbCrLf & " else case " _
                          & vbCrLf & " WHEN N.ObjectCode = '13' and N.docsubtype = 'DN' then 'Nota Débito' " _
                          & vbCrLf & " else case " _
                          & vbCrLf & " when N.ObjectCode = '13' and N.docsubtype = 'IE' then 'Factura Exenta' " _
                          & vbCrLf & " else case " _
                          & vbCrLf & " when N.ObjectCode = '13' and N.docsubtype = 'IX' then 'Factura Exportación' " _
                          & vbCrLf & " else case when " _
                          & vbCrLf & " N.ObjectCode = '13' and N.docsubtype = 'IB' then 'Boleta' " _
                          & vbCrLf & " else case " _
                          & vbCrLf & " when N.ObjectCode = '13' and N.docsubtype = 'EB' then 'Boleta Exenta' " _
                          & vbCrLf & " else case " _
                          & vbCrLf & " when N.ObjectCode = '203' and N.docsubtype = '--' then 'Factura Anticipada' " _
                          & vbCrLf & " else '*********' " _
                          & vbCrLf & " END END END END END END END END END     as Descripcion, " _
                          & vbCrLf & " ' '  as WhsCode, N.Series as Series, N.Objectcode as ObjectCode, " _
                          & vbCrLf & " ' ' as Status from NNM1 N  WHERE N.ObjectCode IN ('13', '14', '203', '0') " _
                          & vbCrLf & " GROUP BY  N.ObjectCode,N.SeriesName,N.Docsubtype,N.FolioPref,N.Series ) AS N " _
                          & vbCrLf & " LEFT JOIN [@ZFOL1] Z ON Z.U_Tipo = N.Tipo AND Z.U_Series = N.Series WHERE Z.U_TIPO IS NULL "

                Else
                    ' With linked documents, the object code and subtype come from NNM3 joined on
                    ' Series. Code is ObjectCode, a dash, the series and the Tipo digit: object
                    ' 13, series 5, Tipo 1 gives '13-51'. Name appends a dash and the series name,
                    ' giving '13-51-Facturas'. The three Tipo CASE copies here must match each
                    ' other and the other branch.
                    Str = "insert into dbo.[@ZFOL1](Code,Name,U_Tipo,U_SerName,U_FolPref,U_Descrip,U_WhsCode,U_Series,U_ObjCode,U_Status) " _
                    & " " _
                    & vbCrLf & " SELECT N.* FROM (SELECT (CONVERT(nvarchar(3),N3.ObjectCode) + '-' + Convert(nvarchar(3),N.Series) + " _
                     & vbCrLf & "  (case when N3.ObjectCode = '0' and N3.docsubtype = '--' then '0'  " _
                     & vbCrLf & "  else case when N3.ObjectCode = '13' and N3.docsubtype = '--' then '1'  " _
                     & vbCrLf & "   else case WHEN N3.ObjectCode = '14' and N3.docsubtype = '--' then '2'  " _
                     & vbCrLf & "    else case WHEN N3.ObjectCode = '13' and N3.docsubtype = 'DN' then '3'  " _
                     & vbCrLf & "     else case when N3.ObjectCode = '13' and N3.docsubtype = 'IE' then '4'  " _
                     & vbCrLf & "      else case when N3.ObjectCode = '13' and N3.docsubtype = 'IX' then '5'  " _
                     & vbCrLf & "       else case when N3.ObjectCode = '13' and N3.docsubtype = 'IB' then '6'  " _
                     & vbCrLf & "        else case when N3.ObjectCode = '13' and N3.docsubtype = 'EB' then '7'  " _
                     & vbCrLf & "         else case when N3.ObjectCode = '203' and N3.docsubtype = '--' then '8'  " _
                     & vbCrLf & "          else '9'  " _
                     & vbCrLf & "          END " _
                     & vbCrLf & "         END " _
                     & vbCrLf & "        END " _
                     & vbCrLf & "       END " _
                     & vbCrLf & "      END " _
                     & vbCrLf & "     END " _
                     & vbCrLf & "    END " _
                     & vbCrLf & "   END " _
                     & vbCrLf & "  END ) ) as code,  " _
                     & vbCrLf & " (Convert(nvarchar(3),N3.ObjectCode) + '-' + Convert(nvarchar(3),N.Series) + " _
                     & vbCrLf & "  (case when N3.ObjectCode = '0' and N3.docsubtype = '--' then '0'  " _
                     & vbCrLf & "  else case when N3.ObjectCode = '13' and N3.docsubtype = '--' then '1'  " _
                     & vbCrLf & "   else case WHEN N3.ObjectCode = '14' and N3.docsubtype = '--' then '2'  " _
                     & vbCrLf & "    else case WHEN N3.ObjectCode = '13' and N3.docsubtype = 'DN' then '3'  " _
                     & vbCrLf & "     else case when N3.ObjectCode = '13' and N3.docsubtype = 'IE' then '4'  " _
                     & vbCrLf & "      else case when N3.ObjectCode = '13' and N3.docsubtype = 'IX' then '5'  " _
                     & vbCrLf & "       else case when N3.ObjectCode = '13' and N3.docsubtype = 'IB' then '6'  " _
                     & vbCrLf & "        else case when N3.ObjectCode = '13' and N3.docsubtype = 'EB' then '7'  " _
                     & vbCrLf & "         else case when N3.ObjectCode = '203' and N3.docsubtype = '--' then '8'  " _
                     & vbCrLf & "          else '9'  " _
                     & vbCrLf & "          END " _
                     & vbCrLf & "         END " _
                     & vbCrLf & "        END " _
                     & vbCrLf & "       END " _
                     & vbCrLf & "      END " _
                     & vbCrLf & "     END " _
                     & vbCrLf & "    END " _
                     & vbCrLf & "   END " _
                     & vbCrLf & "  END ) + '-' + N.SeriesName) as Name,  " _
                     & vbCrLf & " case when N3.ObjectCode = '0' and N3.docsubtype = '--' then '0'  " _
                     & vbCrLf & "  else case when N3.ObjectCode = '13' and N3.docsubtype = '--' then '1'  " _
                     & vbCrLf & "   else case WHEN N3.ObjectCode = '14' and N3.docsubtype = '--' then '2'  " _
                     & vbCrLf & "    else case WHEN N3.ObjectCode = '13' and N3.docsubtype = 'DN' then '3'  " _
                     & vbCrLf & "     else case when N3.ObjectCode = '13' and N3.docsubtype = 'IE' then '4'  " _
                     & vbCrLf & "      else case when N3.ObjectCode = '13' and N3.docsubtype = 'IX' then '5'  " _
                     & vbCrLf & "       else case when N3.ObjectCode = '13' and N3.docsubtype = 'IB' then '6'  " _
                     & vbCrLf & "        else case when N3.ObjectCode = '13' and N3.docsubtype = 'EB' then '7'  " _
                     & vbCrLf & "         else case when N3.ObjectCode = '203' and N3.docsubtype = '--' then '8'  " _
                     & vbCrLf & "          else '9'  " _
                     & vbCrLf & "          END " _
                     & vbCrLf & "         END " _
                     & vbCrLf & "        END " _
                     & vbCrLf & "       END " _
                     & vbCrLf & "      END " _
                     & vbCrLf & "     END " _
                     & vbCrLf & "    END " _
                     & vbCrLf & "   END " _
                     & vbCrLf & "  END as Tipo,N.SeriesName,  " _
                     & vbCrLf & " case when N.FolioPref IS NULL THEN '*'  " _
                     & vbCrLf & "  ELSE N.Foliopref end as FolioPref,  " _
                     & vbCrLf & " case when N3.ObjectCode = '0' and N3.docsubtype = '--' then 'Documento por vincular'  " _
                     & vbCrLf & "  else case when N3.ObjectCode = '13' and N3.docsubtype = '--' then 'Factura Nacional'  " _
                     & vbCrLf & "   else case WHEN N3.ObjectCode = '14' and N3.docsubtype = '--' then 'Nota Crédito'  " _
                     & vbCrLf & "    else case WHEN N3.ObjectCode = '13' and N3.docsubtype = 'DN' then 'Nota Débito'  " _
                     & vbCrLf & "     else case when N3.ObjectCode = '13' and N3.docsubtype = 'IE' then 'Factura Exenta'  " _
                     & vbCrLf & "      else case when N3.ObjectCode = '13' and N3.docsubtype = 'IX' then 'Factura Exportación'  " _
                     & vbCrLf & "       else case when N3.ObjectCode = '13' and N3.docsubtype = 'IB' then 'Boleta'  " _
                     & vbCrLf & "        else case when N3.ObjectCode = '13' and N3.docsubtype = 'EB' then 'Boleta Exenta'  " _
                     & vbCrLf & "         else case when N3.ObjectCode = '203' and N3.docsubtype = '--' then 'Factura Anticipada'  " _
                     & vbCrLf & "          else '*********'  " _
                     & vbCrLf & "          END " _
                     & vbCrLf & "         END " _
                     & vbCrLf & "        END " _
                     & vbCrLf & "       END " _
                     & vbCrLf & "      END " _
                     & vbCrLf & "     END " _
                     & vbCrLf & "    END " _
                     & vbCrLf & "   END " _
                     & vbCrLf & "  END  as Descripcion,  " _
                     & vbCrLf & " ' '  as WhsCode, N.Series as Series, N3.Objectcode as ObjectCode,  " _
                     & vbCrLf & " ' ' as Status from NNM1 N " _
                     & vbCrLf & "      INNER JOIN NNM3 N3 ON  N.Series = N3.Series " _
                     & vbCrLf & "  WHERE N3.ObjectCode IN ('13', '14', '203', '0')  " _
                     & vbCrLf & " GROUP BY  N3.ObjectCode,N.SeriesName,N3.Docsubtype,N.FolioPref,N.Series ) AS N  " _
                     & vbCrLf & " LEFT JOIN [@ZFOL1] Z ON Z.U_Tipo = N.Tipo AND Z.U_Series = N.Series WHERE Z.U_TIPO IS NULL "

                End If

                ' Both branches share this wrapper: the statement is quote-doubled and passed as
                ' one literal to SP_PROCEDIMIENTO_SQL. A failure shows the message and sets
                ' errores to 11.
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                Str = Replace(Str, "'", "''")
                Str = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                App.MessageBox(ex.Message)
                errores = 11
                LiberarObjetos(oRss4)
            End Try
            Try
                ' These fixed rows are inserted on every call. Code is the key of a B1 user table,
                ' so a repeat insert fails and the empty catches ignore it; each row ends up
                ' written once.
                Str = "insert into dbo.[@ZFOL1] ( [Code],[Name],[U_Tipo],[U_SerName],[U_FolPref],[U_Descrip],[U_WhsCode],[U_Series], " _
                        & " [U_ObjCode],[U_Status] ) " _
                        & " VALUES " _
                        & "('A-14','A-Nulas','A','Nulas','*','Nota Crédito Export','',0,'13','Activa')"
                ' Tipo 'A' in this fixed row is outside the digits '0' to '9' the mapping
                ' produces, so the main insert's LEFT JOIN never matches it to a series.
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                Str = Replace(Str, "'", "''")
                Str = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As SqlException
                LiberarObjetos(oRss4)
            Catch ex As Exception
                LiberarObjetos(oRss4)
            End Try
            Try
                ' Same once-only pattern as the row above, with the key '9-13'. The failure is
                ' swallowed and errores is left as it was.
                Str = "insert into dbo.[@ZFOL1] ( [Code],[Name],[U_Tipo],[U_SerName],[U_FolPref],[U_Descrip],[U_WhsCode],[U_Series], " _
                            & " [U_ObjCode],[U_Status] ) " _
                            & "VALUES " _
                            & "('9-13','9-Nulas','9','Nulas','*','Nota Débito Export','',0,'13','Activa')"
                ' Because this row has U_Tipo '9' and U_Series 0, the main insert on a later run
                ' skips an unmapped series numbered 0.
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                Str = Replace(Str, "'", "''")
                Str = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As SqlException
                LiberarObjetos(oRss4)
            Catch ex As Exception
                LiberarObjetos(oRss4)
            End Try

        End If
    End Sub
    Public Sub Poblar_CodigosImpuestos()
        Str = ""
        Dim Query As String = "Select count(*) as A  from Information_Schema.tables where table_name = '@ZTAX1'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)
        ' Uses > 0 where the other routines use <> 0. For a COUNT the two tests agree.
        If A > 0 Then
            Try
                ' Example: OSTA code X1 with a null Rate becomes Code X1, Name X1, U_Rate 0,
                ' U_lh_fg 'N', U_Type 'OSTA'. UNION drops only rows identical in every column, so
                ' an OSTA code equal to an OWHT code still gives two rows with one Code. The whole
                ' insert then fails on the key and sets 14.
                Str = "INSERT INTO dbo.[@ZTAX1](Code,Name,U_Name,U_Rate,U_lh_fg,U_Type)" _
                      & "(select O.code as code,O.Code as Name,O.Name as U_name, case when O.Rate is null then 0 else O.Rate END as U_rate,'N','OSTA'" _
                      & "from OSTA O LEFT JOIN [@ZTAX1] Z ON O.CODE = Z.Code WHERE Z.Code IS NULL " _
                      & "union " _
                      & "select W.wtcode as Code,W.wtcode as NAme,W.wtname as U_Name,CASE WHEN W.rate IS NULL THEN 0 ELSE W.rate END as U_rate,'N','OWHT' " _
                      & "from OWHT W LEFT JOIN [@ZTAX1] z on W.wtcode = Z.code WHERE Z.Code IS NULL)"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                Str = Replace(Str, "'", "''")
                Str = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
                oRss4.DoQuery(Str)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                errores = 14
                App.MessageBox(ex.Message)
                LiberarObjetos(oRss4)
            End Try
        End If
    End Sub
    Public Sub ActualizarBranch()
        Dim Query As String
        Try
            ' TRUNCATE has no quotes, so it is wrapped without doubling.
            Query = "TRUNCATE TABLE [@ZBPL1] "
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Query & "'"
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            LiberarObjetos(oRss4)
        End Try

        Try
            ' Code, Name and U_BPLId all carry the BPLId. The statement has no quotes and runs
            ' directly.
            Query = " INSERT INTO [@ZBPL1]" _
                    & " ([Code],[Name],[U_BPLId],[U_BPLName])" _
                    & " SELECT T0.BPLId,T0.BPLId,T0.BPLId,T0.BPLName" _
                    & " FROM OBPL T0 ORDER BY T0.BPLId "
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            ' For a branch with BPLId 3, the row gets Code 3, Name 3 and U_BPLId 3. ORDER BY only
            ' sets the order of the insert.
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            LiberarObjetos(oRss4)
        End Try

        Try
            ' The -1 row stands for no branch. Poblar_Bodegas stores -1 for warehouses without
            ' BPLId, and SBO_SP_AROPNFIL_HISTORICO treats a -1 row as matching every branch. Its
            ' name is the company name from OADM.
            Query = " INSERT INTO [@ZBPL1]" _
                    & " ([Code],[Name],[U_BPLId],[U_BPLName])" _
                    & " SELECT '-1','-1','-1',CompnyName" _
                    & " FROM OADM"
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            ' Doubling gives ''-1'' inside the EXEC literal, which the procedure receives back as
            ' '-1'.
            Query = Replace(Query, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Query & "'"
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            LiberarObjetos(oRss4)
        End Try
    End Sub
    ''' <summary>
    ''' Pattern used by every view below. A view is listed in Information_Schema.tables, so a count
    ''' of 0 means CREATE and any other count means ALTER. The frmVistas text holds the definition
    ''' without its leading verb. The view name inside it must equal the name checked here, or
    ''' CREATE runs against an existing view or ALTER against a missing one. ALTER keeps permissions
    ''' already granted on the view.
    ''' </summary>
    Private Sub Analisis()
        Str = ""
        txtstatus.String = "Verificando Vistas. Espere ..."
        ' The check compares table_name only, not schema, so an object named Analisis in any
        ' schema counts as present.
        Dim Query As String = "Select count(*) as A from Information_Schema.tables where table_name = 'Analisis'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)

        If A = 0 Then
            Str = "CREATE " & frmVistas.Analisis.Text
        Else
            Str = "ALTER " & frmVistas.Analisis.Text
        End If
        Try
            ' Analisis is the one view whose text goes into the literal without quote doubling.
            ' Its frmVistas text must therefore contain no single quotes, or contain them already
            ' doubled.
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            ' 26 is shared with Certificados.
            errores = 26
            App.MessageBox(ex.Message)
            LiberarObjetos(oRss4)
        End Try
    End Sub
    Private Sub Certificados()
        Str = ""
        Dim Query As String = "Select COUNT(*) AS A  from Information_Schema.tables where table_name = 'Certificados'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)

        If A = 0 Then
            Str = "CREATE " & frmVistas.Certificados.Text
        Else
            Str = "ALTER " & frmVistas.Certificados.Text
        End If
        ' The inner catch takes every exception from the query. The outer handlers, which set 17,
        ' are reached only when the inner catch itself throws.
        Try
            Try
                ' The whole definition travels as one string literal to SP_PROCEDIMIENTO_SQL, so
                ' each single quote is doubled once: 'N' becomes ''N''.
                Str = Replace(Str, "'", "''")
                Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Query)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                errores = 26
                App.MessageBox(ex.Message)
                LiberarObjetos(oRss4)
            End Try
        Catch ex As SqlException
            errores = 17
            App.MessageBox(ex.Message)
        Catch ex As Exception
            errores = 17
            App.MessageBox(ex.Message)
        End Try
    End Sub
    Private Sub LIBRO_BOLETAS()
        Str = ""
        Dim Query As String = "Select COUNT(*) AS A  from Information_Schema.tables where table_name = 'LIBRO_BOLETAS'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)
        If A = 0 Then
            Str = "CREATE " & frmVistas.Libro_Boletas.Text
        Else
            Str = "ALTER " & frmVistas.Libro_Boletas.Text
        End If
        Try
            ' Only the query can fail inside this Try. A failure sets 18, the same code as
            ' LIBRO_BOLETAS_Resumen and OINM_EXX.
            Str = Replace(Str, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            errores = 18
            App.MessageBox(ex.Message)
            LiberarObjetos(oRss4)
        End Try
    End Sub
    Private Sub LIBRO_BOLETAS_Resumen()
        Str = ""
        Dim Query As String = "Select count(*) as A  from Information_Schema.tables where table_name = 'LIBRO_BOLETAS_Resumen'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)

        ' The frmVistas.Libro_Boletas_Resumen text must define LIBRO_BOLETAS_Resumen, the name
        ' checked above.
        If A = 0 Then
            Str = "CREATE " & frmVistas.Libro_Boletas_Resumen.Text
        Else
            Str = "ALTER " & frmVistas.Libro_Boletas_Resumen.Text
        End If
        Try
            Str = Replace(Str, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"

            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            errores = 18
            LiberarObjetos(oRss4)
            App.MessageBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' The view is created only when the count is not one, and an existing view is never altered.
    ''' Changing this text has no effect on databases that already have the view.
    ''' </summary>
    Private Sub Libro_Ventas()
        Str = ""
        Dim Query As String = "Select COUNT(*) AS A from Information_Schema.tables where table_name = 'Libro_Ventas'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)

        If A <> 1 Then
            ' TIPO is '3' for subtype DN and doctype otherwise. NUMERO is folionum, falling back
            ' to docnum. NETO is doctotal minus vatsum rounded to a whole bigint: 119000 - 19000 =
            ' 100000. NO_AFECTO repeats NETO only for subtype IE and is 0 otherwise.
            Str = " CREATE VIEW dbo.Libro_Ventas " _
                & "as SELECT TOP 100 PERCENT * FROM (SELECT CASE WHEN docsubtype = 'DN' THEN '3' " _
                & "ELSE doctype END AS TIPO, docentry AS DOCUM, CASE WHEN folionum IS NULL " _
                & "THEN docnum ELSE folionum END AS NUMERO, docdate AS FECHA, Lictradnum " _
                & "AS RUT, Cardname AS DESCRIPCION, CONVERT(Bigint, round((doctotal - vatsum), 0)) " _
                & "AS NETO,CASE WHEN docsubtype = 'IE' THEN CONVERT(Bigint, round((doctotal - vatsum), 0)) " _
                & "ELSE 0 END as NO_AFECTO FROM OINV)" _
                & " " _
                & " AS a ORDER BY TIPO, FECHA"
            ' Literals in the view such as 'DN' and 'IE' become ''DN'' and ''IE'' inside the EXEC
            ' argument. The ORDER BY is kept only together with TOP 100 PERCENT, as SQL Server
            ' requires for ORDER BY in a view.
            Str = Replace(Str, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
            Try
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Query)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                App.MessageBox(ex.Message)
                LiberarObjetos(oRss4)
                ' 19 is shared with Libro_Ventas_SY.
                errores = 19
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Same definition as Libro_Ventas under another name. It is created only when missing and
    ''' never altered.
    ''' </summary>
    Private Sub Libro_Ventas_SY()
        Str = ""
        Dim Query As String = "Select  COUNT(*) AS A  from Information_Schema.tables where table_name = 'Libro_Ventas_SY'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)

        ' The test here is A = 0, while Libro_Ventas uses A <> 1. With two objects of this name in
        ' different schemas, this routine creates nothing, but Libro_Ventas would still try.
        If A = 0 Then
            Try
                Str = "CREATE VIEW dbo.Libro_Ventas_SY " _
                    & "as SELECT TOP 100 PERCENT * FROM (SELECT CASE WHEN docsubtype = 'DN' THEN '3' " _
                    & "ELSE doctype END AS TIPO, docentry AS DOCUM, CASE WHEN folionum IS NULL " _
                    & "THEN docnum ELSE folionum END AS NUMERO, docdate AS FECHA, Lictradnum " _
                    & "AS RUT, Cardname AS DESCRIPCION, CONVERT(Bigint, round((doctotal - vatsum), 0)) " _
                    & "AS NETO,CASE WHEN docsubtype = 'IE' THEN CONVERT(Bigint, round((doctotal - vatsum), 0)) " _
                    & "ELSE 0 END as NO_AFECTO FROM OINV)" _
                    & " " _
                    & " AS a ORDER BY TIPO, FECHA"
                Str = Replace(Str, "'", "''")
                Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Query)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                App.MessageBox(ex.Message)
                errores = 19
                LiberarObjetos(oRss4)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Created only when missing. FECHA and FECHACON both come from taxdate, not docdate.
    ''' </summary>
    Private Sub Libro_Compras()
        Str = ""
        Dim Query As String = "Select COUNT(*) AS A  from Information_Schema.tables where table_name = 'Libro_Compras'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)
        If A = 0 Then
            Try
                ' Example: a purchase invoice with doctotal 59500 and vatsum 9500 gives NETO
                ' 50000, and a null folionum falls back to docnum in NUMERO. Rows sort by TIPO,
                ' FECHA and NUMERO.
                Str = "CREATE VIEW dbo.Libro_Compras " _
                    & "as SELECT TOP 100 PERCENT * FROM (SELECT CASE WHEN docsubtype = 'DN' THEN '3' " _
                    & "ELSE doctype END AS TIPO, docentry AS DOCUM, CASE WHEN folionum IS NULL " _
                    & "THEN docnum ELSE folionum END AS NUMERO, taxdate AS FECHA, Lictradnum " _
                    & "AS RUT, Cardname AS DESCRIPCION, CONVERT(Bigint, round((doctotal - vatsum), 0)) " _
                    & "AS NETO,taxdate as FECHACON FROM OPCH)" _
                    & " " _
                    & " AS a ORDER BY TIPO,FECHA, NUMERO"
                Str = Replace(Str, "'", "''")
                Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Query)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                App.MessageBox(ex.Message)
                ' 20 is shared with Libro_Compras_SY.
                errores = 20
                LiberarObjetos(oRss4)
            End Try
        End If
    End Sub
    Private Sub Libro_Compras_SY()
        Str = ""
        Dim Query As String = "Select count(*) as A  from Information_Schema.tables where table_name = 'Libro_Compras_SY'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)
        ' The text matches Libro_Compras apart from the view name. Neither view is altered later,
        ' so a change to one text does not reach the other.
        If A = 0 Then
            Try
                Str = "CREATE VIEW dbo.Libro_Compras_SY " _
                    & "as SELECT TOP 100 PERCENT * FROM (SELECT CASE WHEN docsubtype = 'DN' THEN '3' " _
                    & "ELSE doctype END AS TIPO, docentry AS DOCUM, CASE WHEN folionum IS NULL " _
                    & "THEN docnum ELSE folionum END AS NUMERO, taxdate AS FECHA, Lictradnum " _
                    & "AS RUT, Cardname AS DESCRIPCION, CONVERT(Bigint, round((doctotal - vatsum), 0)) " _
                    & "AS NETO,taxdate as FECHACON FROM OPCH)" _
                    & " " _
                    & " AS a ORDER BY TIPO,FECHA, NUMERO"
                Str = Replace(Str, "'", "''")
                Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Query)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                App.MessageBox(ex.Message)
                errores = 20
                LiberarObjetos(oRss4)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Reads OPCH like Libro_Compras, but FECHA is docdate and the amount column is BRUTO, doctotal
    ''' minus vatsum rounded. Created only when missing.
    ''' </summary>
    Private Sub Libro_Honorarios()
        Str = ""
        Dim Query As String = "Select COUNT(*) AS A  from Information_Schema.tables where table_name = 'Libro_Honorarios'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)
        If A = 0 Then
            Try

                ' Example: doctotal 111111 with vatsum 11111 gives BRUTO 100000. Doctotal 100.4
                ' with vatsum 0 rounds to 100.
                Str = "CREATE VIEW dbo.Libro_Honorarios " _
                    & "as SELECT TOP 100 PERCENT * FROM (SELECT CASE WHEN docsubtype = 'DN' THEN '3' " _
                    & "ELSE doctype END AS TIPO, docentry AS DOCUM, CASE WHEN folionum IS NULL " _
                    & "THEN docnum ELSE folionum END AS NUMERO, docdate AS FECHA, Lictradnum " _
                    & "AS RUT, Cardname AS DESCRIPCION, CONVERT(Bigint, round((doctotal - vatsum), 0)) " _
                    & "AS BRUTO FROM OPCH)" _
                    & " " _
                    & " AS a ORDER BY TIPO, FECHA,NUMERO"
                Str = Replace(Str, "'", "''")
                Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Query)
                LiberarObjetos(oRss4)
            Catch ex As Exception
                App.MessageBox(ex.Message)
                LiberarObjetos(oRss4)
                errores = 21
            End Try
        End If
    End Sub
    Private Sub Libro_Honorarios_SY()
        Str = ""
        Dim Query As String = "Select COUNT(*) AS A from Information_Schema.tables where table_name = 'Libro_Honorarios_SY'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)

        If A = 0 Then
            Try
                ' Same text as Libro_Honorarios under the _SY name. A failure also gives 21.
                Str = "CREATE VIEW dbo.Libro_Honorarios_SY " _
                    & "as SELECT TOP 100 PERCENT * FROM (SELECT CASE WHEN docsubtype = 'DN' THEN '3' " _
                    & "ELSE doctype END AS TIPO, docentry AS DOCUM, CASE WHEN folionum IS NULL " _
                    & "THEN docnum ELSE folionum END AS NUMERO, docdate AS FECHA, Lictradnum " _
                    & "AS RUT, Cardname AS DESCRIPCION, CONVERT(Bigint, round((doctotal - vatsum), 0)) " _
                    & "AS BRUTO FROM OPCH)" _
                    & " " _
                    & " AS a ORDER BY TIPO, FECHA,NUMERO"
                Str = Replace(Str, "'", "''")
                Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
                oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRss4.DoQuery(Query)
                LiberarObjetos(oRss4)

            Catch ex As Exception
                App.MessageBox(ex.Message)
                errores = 21
                LiberarObjetos(oRss4)
            End Try
        End If
    End Sub
    Private Sub Comprobantes()
        Str = ""
        Dim Query As String = "Select COUNT(*) AS A from Information_Schema.tables where table_name = 'Comprobantes'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)

        ' Line breaks become spaces before wrapping, so the definition cannot hold -- comments.
        ' After joining, everything from -- to the end of the text would become a comment. Quotes
        ' are doubled before CREATE or ALTER is prefixed, which works because the prefix has none.
        Str = frmVistas.Comprobantes.Text.Replace(vbCrLf, " ")
        Str = Replace(Str, "'", "''")

        If A = 0 Then
            Proc = "CREATE " & Str
        Else
            Proc = "ALTER  " & Str
        End If
        ' The final text is held in Proc. Str still holds the doubled body after this routine
        ' returns.
        Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Proc & "'"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            LiberarObjetos(oRss4)
            App.MessageBox(ex.Message)
            ' 22 is shared with Comprobantes_BALANCE.
            errores = 22

        End Try
    End Sub

    Private Sub Comprobantes_BALANCE()
        Str = ""
        Dim Query As String = "Select COUNT(*) as A  from Information_Schema.tables where table_name = 'Comprobantes_BALANCE'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)
        If A = 0 Then
            ' Unlike Comprobantes, this routine does not replace line breaks, so the frmVistas
            ' text is sent with them.
            Str = "CREATE " & frmVistas.Comprobantes_BALANCE.Text
        Else
            Str = "ALTER  " & frmVistas.Comprobantes_BALANCE.Text
        End If
        Try
            Str = Replace(Str, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            App.MessageBox(ex.Message)
            errores = 22
            LiberarObjetos(oRss4)
        End Try

    End Sub
    ''' <summary>
    ''' The check is for the view 'Balance8' while the text comes from Balance8_IFRS, so that text
    ''' must define a view named Balance8.
    ''' </summary>
    Private Sub Balance8()
        Str = ""
        Dim Query As String = "Select COUNT(*) AS A from Information_Schema.tables where table_name = 'Balance8'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)

        If A = 0 Then
            Proc = "CREATE " & frmVistas.Balance8_IFRS.Text
        Else
            Proc = "ALTER " & frmVistas.Balance8_IFRS.Text
        End If

        Try
            ' Quotes are doubled in Proc after the verb is added. 23 is used by this step alone.
            Proc = Replace(Proc, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Proc & "'"

            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)

            LiberarObjetos(oRss4)
        Catch ex As Exception
            App.MessageBox(ex.Message)
            LiberarObjetos(oRss4)
            errores = 23
        End Try
    End Sub
    Private Sub Kardex()
        Str = ""
        Dim Query As String = "Select count(*) as A from Information_Schema.tables where table_name = 'Kardex'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)
        If A = 0 Then
            ' Kardex and Inv_Balance both report failure as 24.
            Str = "CREATE " & frmVistas.Kardex.Text
        Else
            Str = "ALTER " & frmVistas.Kardex.Text
        End If
        Try
            Str = Replace(Str, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            App.MessageBox(ex.Message)
            errores = 24
            LiberarObjetos(oRss4)
        End Try
    End Sub
    Private Sub Inv_Balance()
        Str = ""
        Dim Query As String = "Select COUNT(*) AS A  from Information_Schema.tables where table_name = 'Inv_Balance'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)
        ' The frmVistas.Inv_Balance text must define a view named Inv_Balance for the CREATE and
        ' ALTER choice to hold.
        If A = 0 Then
            Str = "CREATE " & frmVistas.Inv_Balance.Text
        Else
            Str = "ALTER " & frmVistas.Inv_Balance.Text
        End If
        Try
            Str = Replace(Str, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            App.MessageBox(ex.Message)
            LiberarObjetos(oRss4)
            errores = 24
        End Try
    End Sub
    Private Sub AROPNFIL_V1()
        Str = ""
        Dim Query As String = "Select COUNT(*) AS A from Information_Schema.tables where table_name = 'AROPNFIL_V1'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)
        ' The same text serves CREATE and ALTER; only the verb in front changes with the count.
        If Version_SQL > 800000 Then
            Proc = frmVistas.AROPNFIL_V1.Text
        Else
            Proc = frmVistas.AROPNFIL_V1.Text
        End If

        If A = 0 Then
            Proc = "CREATE " & Proc
        Else
            Proc = "ALTER  " & Proc
        End If
        Try
            Proc = Replace(Proc, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Proc & "'"
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            App.MessageBox(ex.Message)
            ' 28 is used by this step alone.
            errores = 28
            LiberarObjetos(oRss4)
        End Try
    End Sub
    Private Sub APOPNFIL_V1()
        Str = ""
        Dim Query As String = "Select COUNT(*) AS A  from Information_Schema.tables where table_name = 'APOPNFIL_V1'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)
        ' Both branches read frmVistas.APOPNFIL_V1, so the version has no effect on the text.
        If Version_SQL > 800000 Then
            Proc = frmVistas.APOPNFIL_V1.Text
        Else
            Proc = frmVistas.APOPNFIL_V1.Text
        End If
        If A = 0 Then
            Proc = "CREATE " & Proc
        Else
            Proc = "ALTER " & Proc
        End If


        Try
            Proc = Replace(Proc, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Proc & "'"
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            App.MessageBox(ex.Message)
            ' 29 is used by this step alone.
            errores = 29
            LiberarObjetos(oRss4)
        End Try
    End Sub
    Private Sub GLANATRX_V1()
        Str = ""
        Dim Query As String = "Select COUNT(*) as A from Information_Schema.tables where table_name = 'GLANATRX_V1'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)

        ' Both branches read frmVistas.GLANATRX_V1, so Version_SQL does not change the text.
        If Version_SQL > 800000 Then
            Proc = frmVistas.GLANATRX_V1.Text
        Else
            Proc = frmVistas.GLANATRX_V1.Text
        End If
        If A = 0 Then

            Proc = "CREATE " & Proc
        Else
            Proc = "ALTER " & Proc
        End If

        Try
            Proc = Replace(Proc, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Proc & "'"
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            App.MessageBox(ex.Message)
            LiberarObjetos(oRss4)
            ' 31 is used by this step alone.
            errores = 31
        End Try
    End Sub
    Private Sub SaldosXBodega()

        Str = ""
        Dim Query As String = "Select COUNT(*) AS A from Information_Schema.tables where table_name = 'SaldosXBodega'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)

        If A = 0 Then
            ' The frmVistas.SaldosXBodega text must define SaldosXBodega, the name checked above.
            Proc = "CREATE " & frmVistas.SaldosXBodega.Text
        Else
            Proc = "ALTER " & frmVistas.SaldosXBodega.Text
        End If
        Try
            Proc = Replace(Proc, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Proc & "'"
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            ' These steps report through a Windows Forms message box instead of the B1
            ' application. errores 32 is shared by the remaining view steps.
            MessageBox.Show(ex.Message)
            errores = 32
            LiberarObjetos(oRss4)
        End Try
    End Sub
    Private Sub SaldosXCompañia()
        Str = ""
        ' The name checked contains ñ. The frmVistas.SaldosXCompañia text must use the same
        ' spelling, or the CREATE and ALTER choice no longer matches the object.
        Dim Query As String = "Select count(*) as A  from Information_Schema.tables where table_name = 'SaldosXCompañia'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)

        If A = 0 Then
            Proc = "CREATE " & frmVistas.SaldosXCompañia.Text
        Else
            Proc = "ALTER " & frmVistas.SaldosXCompañia.Text
        End If
        Try
            Proc = Replace(Proc, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Proc & "'"
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            LiberarObjetos(oRss4)
            errores = 32
        End Try
    End Sub
    Private Sub Ord_Prod_Correc()
        Str = ""
        Dim Query As String = "Select COUNT(*) AS A  from Information_Schema.tables where table_name = 'Ord_Prod_Correc'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)

        If A = 0 Then
            ' The frmVistas.Ord_Prod_Correc text must define Ord_Prod_Correc.
            Proc = "CREATE " & frmVistas.Ord_Prod_Correc.Text
        Else
            Proc = "ALTER " & frmVistas.Ord_Prod_Correc.Text
        End If
        Try
            Proc = Replace(Proc, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Proc & "'"
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            LiberarObjetos(oRss4)
            errores = 32
        End Try
    End Sub
    Private Sub Ord_ProdXBodega()
        Str = ""
        Dim Query As String = "Select COUNT(*) AS A  from Information_Schema.tables where table_name = 'Ord_ProdXBodega'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)

        If A = 0 Then
            ' VB identifiers are case-insensitive, so Ord_Prodxbodega names the same frmVistas
            ' member however it is cased.
            Proc = "CREATE " & frmVistas.Ord_Prodxbodega.Text
        Else
            Proc = "ALTER " & frmVistas.Ord_Prodxbodega.Text
        End If
        Try
            Proc = Replace(Proc, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Proc & "'"
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            errores = 32
            LiberarObjetos(oRss4)
        End Try
    End Sub
    Private Sub Ord_ProdXBodega_Detalle()
        Str = ""
        Dim Query As String = "Select COUNT(*) AS A  from Information_Schema.tables where table_name = 'Ord_ProdXBodega_Detalle'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)

        If A = 0 Then
            ' The frmVistas.Ord_Prodxbodega_detalle text must define Ord_ProdXBodega_Detalle, the
            ' name checked above.
            Proc = "CREATE " & frmVistas.Ord_Prodxbodega_detalle.Text
        Else
            Proc = "ALTER " & frmVistas.Ord_Prodxbodega_detalle.Text
        End If
        Try
            Proc = Replace(Proc, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Proc & "'"
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            errores = 32
            LiberarObjetos(oRss4)
        End Try
    End Sub
    Private Sub CM_Agrupa_Ord_Produc()
        Str = ""
        Dim Query As String = "Select count(*) as A  from Information_Schema.tables where table_name = 'CM_Agrupa_Ord_Produc'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)

        If A = 0 Then
            ' The frmVistas.CM_Agrupa_Ord_Produc text must define CM_Agrupa_Ord_Produc.
            Proc = "CREATE " & frmVistas.CM_Agrupa_Ord_Produc.Text
        Else
            Proc = "ALTER " & frmVistas.CM_Agrupa_Ord_Produc.Text
        End If
        Try
            Proc = Replace(Proc, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Proc & "'"
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            LiberarObjetos(oRss4)
            errores = 32
        End Try
    End Sub
    Private Sub OINM_EXX()
        Str = ""
        Dim Query As String = "Select count(*) as A  from Information_Schema.tables where table_name = 'OINM_EXX'"
        oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        oRss4.DoQuery(Query)
        Dim A As Integer = oRss4.Fields.Item("A").Value
        LiberarObjetos(oRss4)
        If A = 0 Then
            ' The frmVistas.OINM_EXX text must define OINM_EXX for the CREATE and ALTER choice to
            ' hold.
            Str = "CREATE " & frmVistas.OINM_EXX.Text
        Else
            Str = "ALTER " & frmVistas.OINM_EXX.Text
        End If


        Try
            Str = Replace(Str, "'", "''")
            Query = "EXEC SP_PROCEDIMIENTO_SQL '" & Str & "'"
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            errores = 18
            App.MessageBox(ex.Message)
            LiberarObjetos(oRss4)
        End Try
    End Sub

    ''' <summary>
    ''' The first five procedures are created on every server; the remaining seven only when
    ''' Version_SQL is above 800000.
    ''' </summary>
    Private Sub crea_proced_almacenados(ByVal Version_SQL As Integer)
        ' DELETE_ZCIN1 and CARGA_SDO_ZCIN1 are sent as plain batches; the others go through
        ' SP_PROCEDIMIENTO_SQL. Each routine drops its procedure before creating it, so a failed
        ' CREATE leaves the procedure absent until the next run.
        crea_proced_SBO_SP_DELETE_ZCIN1()
        crea_proced_SP_CARGA_SDO_ZCIN1()
        crea_proced_SP_LIBRO_DIARIO()
        crea_proced_SP_LIBROMAYOR_MONEDA_LOCAL()
        crea_proced_SP_BALANCE_MONEDA_LOCAL()
        ' The parameter shadows the field of the same name. Verifica_Catalogo passes the field, so
        ' both hold the same value there. Example: 800001 builds all twelve procedures; 800000
        ' builds five.
        If Version_SQL > 800000 Then
            crea_proced_SP_AROPNFIL_ANALITICO()
            crea_proced_SP_AROPNFIL_ANALITICO_RUT()
            crea_proced_SP_AROPNFIL_HISTORICO()
            crea_proced_SP_LIBROMAYOR_MONEDA_SISTEMA()
            crea_proced_SP_BALANCE_MONEDA_SISTEMA()
            crea_proced_SP_GLANATRX_CUENTA_MAYOR()
            crea_proced_SP_ACTUALIZA_BRANCH()
        End If
    End Sub

    ''' <summary>
    ''' Builds SBO_SP_COMPROBANTES from inline text rather than from frmVistas. It is not in the
    ''' crea_proced_almacenados sequence, so Verifica_Catalogo does not rebuild it; a caller must
    ''' invoke it directly.
    ''' </summary>
    Public Sub crea_proced_SP_COMPROBANTES()
        ' Dropping first lets CREATE run on every pass. When the procedure does not exist yet, the
        ' drop fails and the error is ignored.
        Dim Query As String = " drop procedure [dbo].[SBO_SP_COMPROBANTES]"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            LiberarObjetos(oRss4)
        End Try
        ' RefDate must be strictly after @fecha_desde, so the start date itself is excluded here,
        ' while SBO_SP_AROPNFIL_HISTORICO uses >=. On @fecha_hasta, TransType -3 lines are
        ' dropped.
        Query = " CREATE  PROCEDURE [dbo].[SBO_SP_COMPROBANTES] " & vbCrLf _
             & " (@Cuenta_Desde nvarchar(210), @Cuenta_Hasta nvarchar(210), " & vbCrLf _
             & " @fecha_desde  nvarchar(12), @fecha_hasta  nvarchar(12), @Nro_dec int ) AS " & vbCrLf _
             & " SELECT O.GroupMask AS tipo, O.AcctCode AS Account, " & vbCrLf _
             & " O.FormatCode, O.AcctName, J.TransId, J.RefDate, " & vbCrLf _
             & " CASE WHEN round(J.credit,@Nro_dec) < 0 THEN round(J.credit,@Nro_dec) * - 1 " & vbCrLf _
             & "      ELSE CASE WHEN round(J.debit,@Nro_dec)  < 0 THEN 0 " & vbCrLf _
             & "                ELSE round(J.debit,@Nro_dec) END END AS debit, " & vbCrLf _
             & " CASE WHEN round(J.debit,@Nro_dec) < 0 THEN round(J.debit,@Nro_dec) * - 1 " & vbCrLf _
             & "      ELSE CASE WHEN round(J.credit,@Nro_dec) < 0 THEN 0 " & vbCrLf _
             & "           ELSE round(J.credit,@Nro_dec) END END AS credit, " & vbCrLf _
             & " CASE WHEN round(J.SYScred, @Nro_dec) < 0 THEN round(J.SYScred, @Nro_dec) * - 1 " & vbCrLf _
             & "      ELSE CASE WHEN round(J.SYSdeb, @Nro_dec) < 0 THEN 0 " & vbCrLf _
             & "           ELSE round(J.SYSdeb, @Nro_dec) END END AS SYSdebit, " & vbCrLf _
             & " CASE WHEN round(J.SYSdeb, @Nro_dec) < 0 THEN round(J.SYSdeb, @Nro_dec) * - 1 " & vbCrLf _
             & "      ELSE CASE WHEN round(J.SYScred, @Nro_dec) < 0 THEN 0 " & vbCrLf _
             & "                ELSE round(J.SYScred, @Nro_dec) END END AS SYScredit, " & vbCrLf _
             & " J.LineMemo, J.Transtype FROM  dbo.JDT1 J INNER JOIN dbo.OACT O ON J.Account = O.AcctCode " & vbCrLf _
             & " WHERE ((J.RefDate > @Fecha_desde and J.RefDate < @fecha_hasta )  OR ( refdate = @fecha_hasta  and J.Transtype <> -3))" & vbCrLf _
             & " AND ( formatcode BETWEEN @Cuenta_desde and  @Cuenta_hasta  )" & vbCrLf _
             & " ORDER BY tipo, O.formatcode"
        ' The text has no single quotes, so it runs as a plain batch. Example with @Nro_dec 0: a
        ' line with credit -50 and debit 0 reports debit 50 and credit 0, and a normal line keeps
        ' its values. SYSdebit and SYScredit follow the same rule on SYScred and SYSdeb.
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            ' A failure only shows a message. errores is not changed.
            MessageBox.Show(ex.Message)

            LiberarObjetos(oRss4)
        End Try
    End Sub
    ''' <summary>
    ''' Procedures are dropped and recreated rather than altered, and a failed drop (procedure
    ''' absent) is ignored. The dropped name must match the name in the frmVistas text, or the next
    ''' run's CREATE meets an existing procedure.
    ''' </summary>
    Public Sub crea_proced_SP_LIBRO_DIARIO()
        Dim Procedimiento As String

        Dim Query As String = " drop procedure [dbo].[SBO_SP_LIBRO_DIARIO]"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            LiberarObjetos(oRss4)
        End Try


        ' Area_trabajo is a shared scratch box. Each procedure routine overwrites it with its own
        ' quote-doubled text before wrapping.
        frmVistas.Area_trabajo.Text = "CREATE PROCEDURE " & frmVistas.SBO_SP_LIBRO_DIARIO.Text

        frmVistas.Area_trabajo.Text = Replace(frmVistas.Area_trabajo.Text, "'", "''")
        Procedimiento = "EXEC SP_PROCEDIMIENTO_SQL '" & frmVistas.Area_trabajo.Text & "'"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Procedimiento)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            LiberarObjetos(oRss4)
        End Try
    End Sub
    Public Sub crea_proced_SBO_SP_DELETE_ZCIN1()
        Dim Query As String = " drop procedure [dbo].[SBO_SP_DELETE_ZCIN1]"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            LiberarObjetos(oRss4)
        End Try
        ' This text runs as a plain batch, not through SP_PROCEDIMIENTO_SQL, so its quotes stay
        ' single.
        Query = "CREATE PROCEDURE " & frmVistas.SBO_SP_DELETE_ZCIN1.Text

        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            MessageBox.Show(ex.Message)

            LiberarObjetos(oRss4)
        End Try
    End Sub
    Public Sub crea_proced_SP_CARGA_SDO_ZCIN1()
        Dim Query As String = " drop procedure [dbo].[SBO_SP_CARGA_SDO_ZCIN1]"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            LiberarObjetos(oRss4)
        End Try
        ' Plain batch as well; quotes in the frmVistas text are sent unchanged.
        Query = "CREATE PROCEDURE " & frmVistas.SBO_SP_CARGA_SDO_ZCIN1.Text
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            MessageBox.Show(ex.Message)

            LiberarObjetos(oRss4)
        End Try
    End Sub
    ''' <summary>
    ''' Runs only when Version_SQL is above 800000. The procedure is dropped and created as
    ''' SBO_SP_AROPNFIL_ANALITICO, with its body taken from frmVistas through Area_trabajo.
    ''' </summary>
    Public Sub crea_proced_SP_AROPNFIL_ANALITICO()
        Dim Procedimiento As String
        Dim Query As String = "  drop procedure [dbo].[SBO_SP_AROPNFIL_ANALITICO]"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            LiberarObjetos(oRss4)
        End Try
        frmVistas.Area_trabajo.Text = "CREATE PROCEDURE " & frmVistas.SBO_SP_AROPNFIL_ANALITICO.Text
        frmVistas.Area_trabajo.Text = Replace(frmVistas.Area_trabajo.Text, "'", "''")
        Procedimiento = "EXEC SP_PROCEDIMIENTO_SQL '" & frmVistas.Area_trabajo.Text & "'"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Procedimiento)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            MessageBox.Show(ex.Message)

            LiberarObjetos(oRss4)
        End Try
    End Sub
    ''' <summary>
    ''' Runs only when Version_SQL is above 800000. It follows the same drop, copy to Area_trabajo,
    ''' double and wrap sequence as the ANALITICO routine, under the _RUT name.
    ''' </summary>
    Public Sub crea_proced_SP_AROPNFIL_ANALITICO_RUT()
        Dim Procedimiento As String
        Dim Query As String = "  drop procedure [dbo].[SBO_SP_AROPNFIL_ANALITICO_RUT]"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            LiberarObjetos(oRss4)
        End Try
        frmVistas.Area_trabajo.Text = "CREATE PROCEDURE " & frmVistas.SBO_SP_AROPNFIL_ANALITICO_RUT.Text
        frmVistas.Area_trabajo.Text = Replace(frmVistas.Area_trabajo.Text, "'", "''")
        Procedimiento = "EXEC SP_PROCEDIMIENTO_SQL '" & frmVistas.Area_trabajo.Text & "'"

        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Procedimiento)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            MessageBox.Show(ex.Message)

            LiberarObjetos(oRss4)
        End Try
    End Sub
    Public Sub crea_proced_SP_LIBROMAYOR_MONEDA_LOCAL()

        Dim Procedimiento As String

        ' The procedure dropped is SBO_SP_LIBROMAYOR_LOCAL, so the frmVistas text must create
        ' exactly that name.
        Dim Query As String = " drop procedure [dbo].[SBO_SP_LIBROMAYOR_LOCAL]"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            LiberarObjetos(oRss4)
        End Try

        ' Both branches prepend CREATE PROCEDURE to the same text, so Version_SQL_2000 does not
        ' change what is created.
        If Version_SQL_2000 = "8.00" Then
            frmVistas.Area_trabajo.Text = "CREATE PROCEDURE " & frmVistas.SBO_SP_LIBROMAYOR_LOCAL.Text
        Else
            frmVistas.Area_trabajo.Text = "CREATE PROCEDURE " & frmVistas.SBO_SP_LIBROMAYOR_LOCAL.Text
        End If
        frmVistas.Area_trabajo.Text = Replace(frmVistas.Area_trabajo.Text, "'", "''")
        Procedimiento = "EXEC SP_PROCEDIMIENTO_SQL '" & frmVistas.Area_trabajo.Text & "'"

        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Procedimiento)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            MessageBox.Show(ex.Message)

            LiberarObjetos(oRss4)
        End Try
    End Sub
    ''' <summary>
    ''' Built only on servers above 800000. Its local counterpart is built on every server.
    ''' </summary>
    Public Sub crea_proced_SP_LIBROMAYOR_MONEDA_SISTEMA()
        Dim Procedimiento As String

        ' The procedure dropped is SBO_SP_LIBROMAYOR_SISTEMA; the frmVistas text must create that
        ' name.
        Dim Query As String = " drop procedure [dbo].[SBO_SP_LIBROMAYOR_SISTEMA]"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            LiberarObjetos(oRss4)
        End Try


        ' As in the local routine, both branches produce the same text.
        If Version_SQL_2000 = "8.00" Then
            frmVistas.Area_trabajo.Text = "CREATE PROCEDURE " & frmVistas.SBO_SP_LIBROMAYOR_SISTEMA.Text
        Else
            frmVistas.Area_trabajo.Text = "CREATE PROCEDURE " & frmVistas.SBO_SP_LIBROMAYOR_SISTEMA.Text
        End If

        frmVistas.Area_trabajo.Text = Replace(frmVistas.Area_trabajo.Text, "'", "''")
        Procedimiento = "EXEC SP_PROCEDIMIENTO_SQL '" & frmVistas.Area_trabajo.Text & "'"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Procedimiento)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            MessageBox.Show(ex.Message)

            LiberarObjetos(oRss4)
        End Try
    End Sub
    ''' <summary>
    ''' Built on every server. The leading space and the double space before PROCEDURE do not change
    ''' the statement.
    ''' </summary>
    Public Sub crea_proced_SP_BALANCE_MONEDA_LOCAL()
        Dim Procedimiento As String

        Dim Query As String = "  drop procedure [dbo].[SBO_SP_BALANCE_MONEDA_LOCAL]"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            LiberarObjetos(oRss4)
        End Try
        frmVistas.Area_trabajo.Text = " CREATE  PROCEDURE " & frmVistas.SBO_SP_BALANCE_MONEDA_LOCAL.Text

        frmVistas.Area_trabajo.Text = Replace(frmVistas.Area_trabajo.Text, "'", "''")
        Procedimiento = "EXEC SP_PROCEDIMIENTO_SQL '" & frmVistas.Area_trabajo.Text & "'"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Procedimiento)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            MessageBox.Show(ex.Message)

            LiberarObjetos(oRss4)
        End Try
    End Sub
    ''' <summary>
    ''' Built only above 800000, after the LIBROMAYOR_SISTEMA procedure.
    ''' </summary>
    Public Sub crea_proced_SP_BALANCE_MONEDA_SISTEMA()
        Dim Procedimiento As String

        Dim Query As String = " drop procedure [dbo].[SBO_SP_BALANCE_MONEDA_SISTEMA]"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            LiberarObjetos(oRss4)
        End Try

        frmVistas.Area_trabajo.Text = " CREATE  PROCEDURE " & frmVistas.SBO_SP_BALANCE_MONEDA_SISTEMA.Text

        frmVistas.Area_trabajo.Text = Replace(frmVistas.Area_trabajo.Text, "'", "''")
        Procedimiento = "EXEC SP_PROCEDIMIENTO_SQL '" & frmVistas.Area_trabajo.Text & "'"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Procedimiento)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            MessageBox.Show(ex.Message)

            LiberarObjetos(oRss4)
        End Try
    End Sub

    ''' <summary>
    ''' Built only above 800000. Its body comes from frmVistas.SBO_SP_GLANATRX_CUENTA_MAYOR through
    ''' Area_trabajo.
    ''' </summary>
    Public Sub crea_proced_SP_GLANATRX_CUENTA_MAYOR()
        Dim Procedimiento As String

        Dim Query As String = " drop procedure [dbo].[SBO_SP_GLANATRX_CUENTA_MAYOR]"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            LiberarObjetos(oRss4)
        End Try
        frmVistas.Area_trabajo.Text = " CREATE  PROCEDURE " & frmVistas.SBO_SP_GLANATRX_CUENTA_MAYOR.Text

        frmVistas.Area_trabajo.Text = Replace(frmVistas.Area_trabajo.Text, "'", "''")
        Procedimiento = "EXEC SP_PROCEDIMIENTO_SQL '" & frmVistas.Area_trabajo.Text & "'"

        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Procedimiento)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            MessageBox.Show(ex.Message)

            LiberarObjetos(oRss4)
        End Try
    End Sub


    ''' <summary>
    ''' This procedure's body is inline text rather than frmVistas. It is built only above 800000.
    ''' </summary>
    Public Sub crea_proced_SP_AROPNFIL_HISTORICO()
        Dim Procedimiento As String

        Dim Query As String = " drop procedure [dbo].[SBO_SP_AROPNFIL_HISTORICO]"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            LiberarObjetos(oRss4)
        End Try
        ' The text holds single quotes ('C', 'AR', '') and is sent through SP_PROCEDIMIENTO_SQL,
        ' so every quote is doubled below before wrapping. Write new literals here with plain
        ' single quotes, never pre-doubled.
        Query = " CREATE  PROCEDURE [dbo].[SBO_SP_AROPNFIL_HISTORICO] " & vbCrLf _
            & " ( @Tipo nvarchar(2), @Cuenta_Desde nvarchar(210), @Cuenta_Hasta nvarchar(210),  @fecha_desde  nvarchar(30), @fecha_hasta  nvarchar(30),  @CarCode_desde nvarchar(20), " & vbCrLf _
            & " @CarCode_hasta nvarchar(20), @LicTradNum_desde nvarchar(20), @LicTradNum_hasta nvarchar(20) ) AS " & vbCrLf _
            & " SELECT CASE WHEN  @Tipo = 'C' THEN 'AR' ELSE 'AP' END " & vbCrLf _
            & " AS Modulo, CASE WHEN T0.TransType = 13 THEN  'Fact_Bol' ELSE " & vbCrLf _
            & " CASE WHEN T0.TransType = 14 THEN 'N.Cred.' ELSE  CASE WHEN T0.TransType = 203 THEN 'Fact-Ant' ELSE " & vbCrLf _
            & " CASE WHEN T0.TransType = 24 THEN 'Rec.Caj' ELSE  CASE WHEN T0.TransType = 46 THEN 'Sal.Caj' ELSE " & vbCrLf _
            & " 'Movto' END END END END END  AS Tipo,T0.IntrnMatch as IntrnMatch, T0.TransType as TransType, T0.TransId as TransID, " & vbCrLf _
            & " T1.BaseRef as DocNum, T1.CreatedBy as CreatedBy, T1.[FolioPref] AS FolioPref, T1.[FolioNum] AS FolioNum, " & vbCrLf _
            & " isnull(T0.[TaxDate], T1.[TaxDate]) AS TaxDate," & vbCrLf _
            & " isnull(T0.[DueDate], T1.[DueDate]) AS DocDUeDate," & vbCrLf _
            & " ISNULL(DATEDIFF(DAY, T0.[TaxDate], T0.[DueDate]),0) AS dias_Pago, ISNULL(DATEDIFF(DAY, T0.[TaxDate], GETDATE()),0) AS dias_doc," & vbCrLf _
            & " CASE WHEN ISNULL(DATEDIFF(DAY, T0.[TaxDate], GETDATE()),0) > 0 AND  ISNULL(DATEDIFF(DAY, T0.[TaxDate], GETDATE()),0) < 31  THEN '<30' ELSE CASE WHEN " & vbCrLf _
            & " ISNULL(DateDiff(Day, T0.[TaxDate], GETDATE()), 0) >= 31  AND ISNULL(DATEDIFF(DAY, T0.[TaxDate], GETDATE()),0) < 61  THEN '<60' ELSE CASE WHEN " & vbCrLf _
            & " ISNULL(DATEDIFF(DAY, T0.[TaxDate], GETDATE()),0) >= 61 AND  ISNULL(DATEDIFF(DAY, T0.[TaxDate], GETDATE()),0) < 91  THEN '<90' ELSE CASE WHEN  " & vbCrLf _
            & " ISNULL(DATEDIFF(DAY, T0.[TaxDate], GETDATE()),0) >= 91 THEN '>90'  ELSE NULL END END END END AS Edad, T0.ShortName AS CardCode, " & vbCrLf _
            & " T5.CardName AS CardName, 0 as GroupCode, '' as GroupName, T0.[LineMemo] AS Memo, ( CASE WHEN @Tipo = 'C' THEN ((T0.[Credit] - T0.[Debit]) * -1) " & vbCrLf _
            & " ELSE (T0.[Credit] - T0.[Debit])  END ) As MontoDoc, " & vbCrLf _
            & " ( CASE WHEN @Tipo = 'C' THEN (( T0.[BalDueCred] - T0.[BalDueDeb]) * -1) " & vbCrLf _
            & "  else ( T0.[BalDueCred] - T0.[BalDueDeb])  END ) as DocTotal, " & vbCrLf _
            & " 0 AS SysTotal,  " & vbCrLf _
            & " ( CASE WHEN @Tipo = 'C' THEN (( T0.[SYSCred] - T0.[SYSDeb]) * -1) " & vbCrLf _
            & " else ( T0.[SYSCred] - T0.[SYSDeb]) END ) as SCTotal,  " & vbCrLf _
            & " ( CASE WHEN @Tipo = 'C' THEN (( T0.[FCCredit] - T0.[FCDebit]) * -1) " & vbCrLf _
            & " else ( T0.[FCCredit] - T0.[FCDebit])  END ) as FCTotal,  " & vbCrLf _
            & " (isnull((T0.[FCCurrency]),'')) as DocCur, (isnull((T0.[FCCurrency]),'')) as MainCurncy, " & vbCrLf _
            & " (isnull((T0.[FCCurrency]),'')) as SysCurrncy,  0 as Docrate, T4.[FormatCode]  as FormatCode, T4.[AcctName] as AcctName, " & vbCrLf _
            & " T0.[RefDate] as RefDate, T5.[LicTradNum] as Lictradnum, 0 as FCTotal_ME   FROM  [dbo].[JDT1] T0 " & vbCrLf _
            & " INNER  JOIN [dbo].[OJDT] T1  ON  T1.[TransId]  = T0.[TransId] " & vbCrLf _
            & " INNER  JOIN [dbo].[OACT] T4  ON  T4.[AcctCode] = T0.[Account] " & vbCrLf _
            & " LEFT JOIN (SELECT U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 ON (CASE WHEN ISNULL(ZB1.U_BPLId,(-1)) = (-1) THEN (-1) ELSE T4.BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr " & vbCrLf _
            & " INNER  JOIN [dbo].[OCRD] T5  ON  T5.[CardCode] = T0.[ShortName] " & vbCrLf _
            & " WHERE  ((T0.[RefDate] >= @fecha_desde AND T0.[RefDate] < @fecha_hasta)  OR " & vbCrLf _
            & "        ( T0.[RefDate] = @fecha_hasta AND T0.TransType <> -3))  " & vbCrLf _
            & " AND  ( T5.[CardType] = @Tipo ) " & vbCrLf _
            & " AND  ( T4.[LocManTran] = 'Y' ) " & vbCrLf _
            & " AND (T4.[FormatCode] between @Cuenta_Desde AND @Cuenta_Hasta)  " & vbCrLf _
            & " AND (T0.[ShortName] between @CarCode_desde AND @CarCode_hasta) " & vbCrLf _
            & " AND (T5.[LicTradNum] between @LicTradNum_desde AND @LicTradNum_hasta) " & vbCrLf _
            & " ORDER BY 3,9,5 "
        ' Edad buckets the days from TaxDate to today: 1 to 30 gives '<30', 31 to 60 '<60', 61 to
        ' 90 '<90', 91 or more '>90', and 0 or a future TaxDate gives NULL. Example: a TaxDate 45
        ' days ago falls in '<60'.
        Try
            ' For @Tipo 'C', the credit minus debit amounts are negated. A customer line with
            ' debit 1000 and credit 0 gives MontoDoc 1000; with any other @Tipo the same line
            ' gives -1000. DocTotal, SCTotal and FCTotal follow the same sign rule.
            Query = Replace(Query, "'", "''")
            ' ORDER BY 3,9,5 sorts by column position: IntrnMatch, then FolioNum, then TransID.
            Procedimiento = "EXEC SP_PROCEDIMIENTO_SQL '" & Query & "'"
            ' The join to @ZBPL2 is inner, so a line appears only when a matching @ZBPL1 row has a
            ' U_BPLUsr present in @ZBPL2. Each matching pair of rows yields its own output row.
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            ' Lines are kept from @fecha_desde inclusive up to @fecha_hasta. They must also
            ' satisfy CardType = @Tipo, LocManTran 'Y' on the account, and the three BETWEEN
            ' ranges on account, card code and Lictradnum.
            oRss4.DoQuery(Procedimiento)
            LiberarObjetos(oRss4)

        Catch ex As Exception
            MessageBox.Show(ex.Message)

            LiberarObjetos(oRss4)
        End Try

    End Sub

    Public Sub crea_proced_SP_ACTUALIZA_BRANCH()
        Dim Query As String = "  drop procedure [dbo].[SBO_SP_ACTUALIZA_BRANCH]"
        Try
            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            LiberarObjetos(oRss4)
        End Try
        ' Plain batch, no quote doubling; the text must start with the procedure name so that it
        ' follows CREATE PROCEDURE.
        Query = " CREATE  PROCEDURE " & frmVistas.SBO_SP_ACTUALIZA_BRANCH.Text
        Try

            oRss4 = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss4.DoQuery(Query)
            LiberarObjetos(oRss4)
        Catch ex As Exception
            MessageBox.Show(ex.Message)

            LiberarObjetos(oRss4)
        End Try
    End Sub

End Class
