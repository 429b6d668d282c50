' Rebuilds an SAP Business One add-on's HANA objects and fills several of its user tables.
' Verifica_Catalogo runs the main pass. It creates helper procedures, then drops and recreates
' each view and stored procedure from SQL texts stored in frmVistasHANA controls, with every exact
' "BASEDATO" token replaced by Generales.BaseHANA. Last, it rebuilds @ZBPL1. The public Poblar_*
' methods sync lookup, classification, warehouse, folio and tax tables from SAP tables, each only
' when SYS.TABLES lists the table in that schema. Every statement runs on the single recordset
' field Orss1 taken from SAP1. Failures go to message boxes and often to the shared errores code.
Imports System.Data.Odbc

Public Class VERIFICACATALOGO_HANA
    '' Descripcion : Verifica Catalogo de Base de Datos y Crea objetos de usuario si es necesario
    Private Shared OBJSCORE As OBJSCORE_HANA
    ''' <summary>
    ''' Status field of the calling form, bound in Verifica_Catalogo from the item "txtstatus".
    ''' Analisis also writes to it, so it must be bound before any view step runs, or the assignment
    ''' throws NullReferenceException.
    ''' </summary>
    Private txtstatus As SAPbouiCOM.EditText
    ''' <summary>
    ''' Shared scratch buffer for SQL text. Nearly every method overwrites it, so its value only
    ''' means something right after it is built. ActualizarBranch and DeleteObjectDB declare a local
    ''' Str that hides this field.
    ''' </summary>
    Dim Str As String
    ''' <summary>
    ''' Shared, so every instance sees the company set by the most recent constructor call. The
    ''' instance methods run their statements through SAP1 instead.
    ''' </summary>
    Public Shared dicnn As SAPbobsCOM.Company
    ''' <summary>
    ''' Filled from OBJSCORE at the start of each Verifica_Catalogo run, together with
    ''' Version_SQL_2000 and largo_de_serie.
    ''' </summary>
    Public Version_SQL As Integer
    Public Version_SQL_2000 As String
    Dim trunco As Boolean = False
    Public Shared gLigrosFull As Boolean = False
    ''' <summary>
    ''' Shared failure code for the current run. A failing step assigns its own number instead of
    ''' adding to it, so a later failure overwrites an earlier one. Verifica_Catalogo therefore
    ''' returns the code of the last failing step, or 0. Several steps share a code: 18 for
    ''' LIBRO_BOLETAS, LIBRO_BOLETAS_Resumen and OINM_EXX, and 32 for six of the stock and
    ''' production-order views.
    ''' </summary>
    Public Shared errores As Integer = 0
    Dim Proc As String

    Private WithEvents App As SAPbouiCOM.Application
    ''' <summary>
    ''' The one recordset slot that every query uses. Each statement fetches a fresh recordset from
    ''' SAP1 into it, runs DoQuery and releases it. The field must therefore be reassigned before
    ''' each DoQuery, and calls into this class must not overlap.
    ''' </summary>
    Private WithEvents Orss1 As SAPbobsCOM.Recordset
    Private WithEvents SAP1 As SAPbobsCOM.Company
    ''' <summary>
    ''' Length used in Poblar_Folios when casting a series number to NVARCHAR for the folio Name. It
    ''' is read from OBJSCORE in Verifica_Catalogo and again at the start of Poblar_Folios, so that
    ''' method does not depend on a prior catalog run.
    ''' </summary>
    Dim largo_de_serie As Integer
    ''' <summary>
    ''' Takes the DI API company and the UI application from Eventos, so Eventos must already hold a
    ''' connected company. OBJSCORE is shared, so each new instance replaces the helper for all
    ''' instances.
    ''' </summary>
    Public Sub New()
        SAP1 = Eventos.diCnn
        App = Eventos.App1
        dicnn = Eventos.diCnn
        OBJSCORE = New OBJSCORE_HANA
    End Sub
    ''' <summary>
    ''' Returns 0 when every step that records errores succeeds, otherwise the last failure code.
    ''' Order matters. EXISTSTABLE and EXISTS_VIEW are recreated before the views because each view
    ''' step's DeleteObjectDB calls EXISTS_VIEW. crea_proced_almacenados creates EXISTS_PROCEDURE
    ''' before the other procedures for the same reason. FormUID must name an open form that has an
    ''' item "txtstatus".
    ''' </summary>
    Public Function Verifica_Catalogo(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As Integer
        Dim SubmensajeOK As String = "Registros Actualizados"
        ' errores is shared, so it is cleared here to keep codes from an earlier run, or from
        ' another instance, out of this run's result.
        errores = 0
        Dim mensaje As String
        Dim counter As Integer
        ' A new frmVistasHANA instance is shown for the duration of the run and closed at the end.
        ' The SQL texts themselves are read from My.Forms.frmVistasHANA, the project's default
        ' instance of that form.
        Dim Formulario As New frmVistasHANA
        Formulario.Show()
        '------------- Procedimientos ------------------
        If Generales.Motor = "HANA" Then
            ' LIBRO_BOLETAS_Resumen and ActualizarBranch later CALL SP_PROCEDIMIENTO_HANA, so it
            ' has to exist in the schema before they run.
            crea_SP_PROCEDIMIENTO_HANA()
        End If

        ' The three OBJSCORE lookups are each passed an empty string. largo_de_serie is later
        ' needed by Poblar_Folios, which also rereads it itself.
        Version_SQL = OBJSCORE.GetVersion_SQL("")
        Version_SQL_2000 = OBJSCORE.GetVersion_SQL_2000("")
        largo_de_serie = OBJSCORE.GetLargo_serie("")

        trunco = False

        '--- Cargando Views ------
        Dim oform As SAPbouiCOM.Form = App.Forms.Item(FormUID)
        ' Binds the status field that every following step writes progress to. A missing
        ' "txtstatus" item fails here, after SP_PROCEDIMIENTO_HANA but before any view or other
        ' helper procedure is touched.
        Me.txtstatus = oform.Items.Item("txtstatus").Specific

        Me.txtstatus.String = "Creando Vistas del AddOn. Espere ..."

        '------------- Funciones Generales ---------------------------
        crea_proced_EXISTSTABLE()
        ' Both helper procedures are recreated before any view, because every view step starts
        ' with DeleteObjectDB("VIEW", ...), which calls EXISTS_VIEW in this schema.
        crea_proced_EXISTS_VIEW()

        '------------ Views ----------------------------
        Me.txtstatus.String = "Creando Vista Analisis. Espere ..."
        ' Each view step drops its view and runs its CREATE text. A failure shows a message and
        ' sets errores, and the sequence then continues with the next view, so one broken view
        ' does not block the rest.
        Analisis()
        Me.txtstatus.String = "Creando Vista Certificados. Espere ..."
        Certificados()
        Me.txtstatus.String = "Creando Vista Libro Boletas. Espere ..."
        LIBRO_BOLETAS()
        Me.txtstatus.String = "Creando Vista Libro Boletas Resumen. Espere ..."
        ' Unlike the other view steps, this one passes its view text through CALL
        ' SP_PROCEDIMIENTO_HANA instead of running it directly, so that procedure must exist at
        ' this point.
        LIBRO_BOLETAS_Resumen()
        Me.txtstatus.String = "Creando Vista Comprobantes. Espere ..."
        Comprobantes()
        Me.txtstatus.String = "Creando Vista Comprobantes Balance. Espere ..."
        Comprobantes_BALANCE()
        Me.txtstatus.String = "Creando Vista Balance 8 columnas. Espere ..."
        ' Balance8 builds the view named BALANCE8 from the Balance8_IFRS text.
        Balance8()
        Me.txtstatus.String = "Creando Vista Kardex. Espere ..."
        Kardex()
        Me.txtstatus.String = "Creando Vista Inv. Balance. Espere ..."
        Inv_Balance()

        Me.txtstatus.String = "Creando Vista ARONPNFIL. Espere ..."
        AROPNFIL_V1()
        Me.txtstatus.String = "Creando Vista APONPNFIL. Espere ..."
        APOPNFIL_V1()
        Me.txtstatus.String = "Creando Vista GLANATRX. Espere ..."
        GLANATRX_V1()

        Me.txtstatus.String = "Creando Vista Saldos por Bodega. Espere ..."
        SaldosXBodega()

        Me.txtstatus.String = "Creando Vista Saldos por Compañía. Espere ..."
        SaldosXCompania()


        Me.txtstatus.String = "Creando Vista Ord Prod Corecc. Espere ..."
        Ord_Prod_Correc()

        Me.txtstatus.String = "Creando Vista Ord Prod por Bodega. Espere ..."
        Ord_ProdXBodega()

        Me.txtstatus.String = "Creando Vista Ord Prod por Bodega Detalle. Espere ..."
        Ord_ProdXBodega_Detalle()

        Me.txtstatus.String = "Creando Vista CM Agrupa Ord Produc. Espere ..."
        CM_Agrupa_Ord_Produc()

        Me.txtstatus.String = "Creando Vista OINM_EXX. Espere ..."
        ' OINM_EXX tries two alternative view texts in turn; its own summary describes the
        ' fallback.
        OINM_EXX()
        Me.txtstatus.String = "Creando Procedimientos almacenados. Espere ..."

        ' Failures inside crea_proced_almacenados only show Windows message boxes and do not
        ' change errores, so they never affect the value returned below.
        crea_proced_almacenados()
        ' Rebuilt last, after all views and procedures. Its own failures are swallowed and do not
        ' reach errores either.
        ActualizarBranch()
        ' Reached only when no exception escaped a step's own handling. An exception from an
        ' unguarded query, such as a helper's existence count or the EXISTSTABLE drop, leaves the
        ' method with the progress form still open.
        Formulario.Close()
        Formulario = Nothing
        ' A result of 0 says nothing about the procedure steps or ActualizarBranch, which never
        ' set errores.
        Return errores
    End Function
    Public Sub Poblar_Busquedas()
        Str = ""
        Str = " SELECT  COUNT(*) AS ""A"" " & _
              " FROM ""SYS"".""TABLES"" where ""SCHEMA_NAME""='" & Generales.BaseHANA & "' and ""TABLE_NAME""='@ZSCH1'"
        ' Existence check. COUNT(*) over SYS.TABLES for this schema and table name, aliased "A",
        ' so the field read next is 0 when the table is missing.
        Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Orss1.DoQuery(Str)
        ' With a count of 0, nothing is written; the Else branch only releases the recordset.
        If Orss1.Fields.Item("A").Value > 0 Then
            OBJSCORE_HANA.LiberarObjetos(Orss1)
            ''' Borrando
            Str = "delete  from """ & Generales.BaseHANA & """.""@ZSCH1"" WHERE ""Code"" in ('CODBOD1','CODCTA1','CODCUS1','CODCUS2','CODGRP1','CODICF1','CODICF2','CODIDF1','CODIDF2','CODITM1','CODMON1','CODVEN1','CODVEN2')"
            ' The delete is not inside a Try, so a failure here leaves the method before any
            ' insert runs. Its Code list matches the thirteen inserts below. A Code inserted below
            ' but missing from this list would still be present when the method is rerun.
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
            ' Each row has its own Try with an empty catch, so a failing insert is skipped
            ' silently and the remaining rows are still attempted. Inside the SQL literal, a
            ' doubled single quote stores one quote, so U_InWhere is saved as "Postable" = 'Y'.
            Try
                ''''''''''''''''''''''CODCTA1'''''''''''''''''''''''''''''
                Str = "insert into """ & Generales.BaseHANA & """.""@ZSCH1"" (""Code"",""Name"",""U_Nombre"",""U_Opcion"",""U_Tabla"",""U_InSelect"",""U_InWhere"",""U_InOrder"",""U_Descrip"",""U_Devuelve"",""U_Observ"") " & _
                        "VALUES ('CODCTA1','Búsqueda Cuentas','CODCTA1','','OACT','""FormatCode"",""AcctName""','""Postable"" = ''Y''','""FormatCode""','Búsqueda de Cuentas','""FormatCode""','Cuentas SBO')"
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
            End Try

            ' CODCUS1 and CODCUS2 read the same OCRD columns with the same CardType 'C' filter.
            ' They differ only in the column they hand back: CardCode here, LicTradNum for
            ' CODCUS2.
            Try
                ''''''''''''''''''''''CODCUS1'''''''''''''''''''''''''''''
                Str = "insert into """ & Generales.BaseHANA & """.""@ZSCH1"" (""Code"",""Name"",""U_Nombre"",""U_Opcion"",""U_Tabla"",""U_InSelect"",""U_InWhere"",""U_InOrder"",""U_Descrip"",""U_Devuelve"",""U_Observ"") " & _
                 "VALUES ('CODCUS1','Búsqueda Clientes x Código','CODCUS1','','OCRD','""CardCode"",""LicTradNum"",""CardName""','""CardType"" = ''C''','""CardName""','Búsqueda de Clientes por Código','""CardCode""','Clientes SBO')"
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
            End Try
            ' CODVEN1 and CODVEN2 mirror the customer pair but filter on CardType 'S', again
            ' returning CardCode or LicTradNum respectively.
            Try
                ''''''''''''''''''''''CODVEN1'''''''''''''''''''''''''''''
                Str = "insert into """ & Generales.BaseHANA & """.""@ZSCH1"" (""Code"",""Name"",""U_Nombre"",""U_Opcion"",""U_Tabla"",""U_InSelect"",""U_InWhere"",""U_InOrder"",""U_Descrip"",""U_Devuelve"",""U_Observ"") " & _
                 "VALUES ('CODVEN1','Búsqueda Proveedores x Código','CODVEN1','','OCRD','""CardCode"",""LicTradNum"",""CardName""','""CardType"" = ''S''','""CardName""','Búsqueda de Proveedores por Código','""CardCode""','Proveedores SBO')"
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
            End Try
            Try
                ''''''''''''''''''''''CODCUS2'''''''''''''''''''''''''''''
                Str = "insert into """ & Generales.BaseHANA & """.""@ZSCH1"" (""Code"",""Name"",""U_Nombre"",""U_Opcion"",""U_Tabla"",""U_InSelect"",""U_InWhere"",""U_InOrder"",""U_Descrip"",""U_Devuelve"",""U_Observ"") " & _
                "VALUES ('CODCUS2','Búsqueda Clientes x RUT','CODCUS2','','OCRD','""CardCode"",""LicTradNum"",""CardName""','""CardType"" = ''C''','""CardName""','Búsqueda de Clientes por RUT','""LicTradNum""','Clientes SBO')"
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
            End Try
            Try
                ''''''''''''''''''''''CODVEN2'''''''''''''''''''''''''''''
                Str = "insert into """ & Generales.BaseHANA & """.""@ZSCH1"" (""Code"",""Name"",""U_Nombre"",""U_Opcion"",""U_Tabla"",""U_InSelect"",""U_InWhere"",""U_InOrder"",""U_Descrip"",""U_Devuelve"",""U_Observ"") " & _
                "VALUES ('CODVEN2','Búsqueda Proveedores x RUT','CODVEN2','','OCRD','""CardCode"",""LicTradNum"",""CardName""','""CardType"" = ''S''','""CardName""','Búsqueda de Proveedores por RUT','""LicTradNum""','Proveedores SBO')"
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
            End Try
            ' CODBOD1 reads the add-on's own @ZWHS1 and keeps only rows with U_KardexFg 'Y'.
            ' Poblar_Bodegas inserts new warehouses with 'N', so a newly added warehouse is absent
            ' from this search until its flag is changed.
            Try
                ''''''''''''''''''''''CODBOD1'''''''''''''''''''''''''''''
                Str = "insert into """ & Generales.BaseHANA & """.""@ZSCH1"" (""Code"",""Name"",""U_Nombre"",""U_Opcion"",""U_Tabla"",""U_InSelect"",""U_InWhere"",""U_InOrder"",""U_Descrip"",""U_Devuelve"",""U_Observ"") " & _
                "VALUES ('CODBOD1','Búsqueda de Bodegas','CODBOD1','','@ZWHS1','""Code"",""Name""','""U_KardexFg"" = ''Y''','""Name""','Búsqueda de Bodegas','""Code""','Bodegas SBO')"
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
            End Try
            ' An empty U_InWhere, as here, stores no filter at all; CODGRP1 and CODMON1 do the
            ' same.
            Try
                ''''''''''''''''''''''CODITM1'''''''''''''''''''''''''''''
                Str = "insert into """ & Generales.BaseHANA & """.""@ZSCH1"" (""Code"",""Name"",""U_Nombre"",""U_Opcion"",""U_Tabla"",""U_InSelect"",""U_InWhere"",""U_InOrder"",""U_Descrip"",""U_Devuelve"",""U_Observ"") " & _
                "VALUES ('CODITM1','Búsqueda de Artículos','CODITM1','','OITM','""ItemCode"",""ItemName""','','""ItemName""','Búsqueda de Artículos','""ItemCode""','Artículos SBO')"
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
            End Try
            ' The four tax searches read @ZTAX1, which Poblar_CodigosImpuestos fills. The IDF rows
            ' filter on U_Lv_fg and the ICF rows on U_Lc_fg. The 1 and 2 variants select U_Type
            ' 'OSTA' or 'OWHT', the two type values that method writes.
            Try
                ''''''''''''''''''''''CODIDF1'''''''''''''''''''''''''''''
                Str = "insert into """ & Generales.BaseHANA & """.""@ZSCH1"" (""Code"",""Name"",""U_Nombre"",""U_Opcion"",""U_Tabla"",""U_InSelect"",""U_InWhere"",""U_InOrder"",""U_Descrip"",""U_Devuelve"",""U_Observ"") " & _
                "VALUES ('CODIDF1','Búsqueda de IDF','CODIDF1','','@ZTAX1','""Code"",""Name"",""U_Rate"",""U_LName""','""U_Lv_fg"" = ''Y'' AND ""U_Type"" = ''OSTA''','""Code""','Búsqueda IDF','""Code""','Codigos IDF')"
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
            End Try
            Try
                '''''''''''''''''''''''CODIDF2''''''''''''''''''''''''''
                Str = "insert into """ & Generales.BaseHANA & """.""@ZSCH1"" (""Code"",""Name"",""U_Nombre"",""U_Opcion"",""U_Tabla"",""U_InSelect"",""U_InWhere"",""U_InOrder"",""U_Descrip"",""U_Devuelve"",""U_Observ"") " & _
                "VALUES ('CODIDF2','Búsqueda Retencion IDF','CODIDF2','','@ZTAX1','""Code"",""Name"",""U_Rate"",""U_LName""','""U_Lv_fg"" = ''Y'' AND ""U_Type"" = ''OWHT''','""Code""','Búsqueda Retención IDF','""Code""','Codigos IDF')"
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
            End Try
            Try
                '''''''''''''''''''''''CODICF1'''''''''''''''''''''''''
                Str = "insert into """ & Generales.BaseHANA & """.""@ZSCH1"" (""Code"",""Name"",""U_Nombre"",""U_Opcion"",""U_Tabla"",""U_InSelect"",""U_InWhere"",""U_InOrder"",""U_Descrip"",""U_Devuelve"",""U_Observ"") " & _
                "VALUES ('CODICF1','Búsqueda de ICF','CODICF1','','@ZTAX1','""Code"",""Name"",""U_Rate"",""U_LName""','""U_Lc_fg"" = ''Y'' AND ""U_Type"" = ''OSTA''','""Code""','Búsqueda ICF','""Code""','Codigos ICF')"
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
            End Try
            Try
                '''''''''''''''''''''''CODICF2''''''''''''''''''''''''''
                Str = "insert into """ & Generales.BaseHANA & """.""@ZSCH1"" (""Code"",""Name"",""U_Nombre"",""U_Opcion"",""U_Tabla"",""U_InSelect"",""U_InWhere"",""U_InOrder"",""U_Descrip"",""U_Devuelve"",""U_Observ"") " & _
                "VALUES ('CODICF2','Busqueda Retencion ICF','CODICF2','','@ZTAX1','""Code"",""Name"",""U_Rate"",""U_LName""','""U_Lc_fg"" = ''Y'' AND ""U_Type"" = ''OWHT''','""Code""','Búsqueda Retención ICF','""Code""','Codigos ICF')"
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
            End Try
            Try
                ''''''''''''''''''''''CODGRP1''''''''''''''''''''''''''''''
                Str = "insert into """ & Generales.BaseHANA & """.""@ZSCH1"" (""Code"",""Name"",""U_Nombre"",""U_Opcion"",""U_Tabla"",""U_InSelect"",""U_InWhere"",""U_InOrder"",""U_Descrip"",""U_Devuelve"",""U_Observ"") " & _
                "VALUES ('CODGRP1','Busqueda Grupo Items','CODGRP1','','OITB','""ItmsGrpCod"",""ItmsGrpNam""','','""ItmsGrpCod""','Búsqueda Grupo de Items','""ItmsGrpCod""','Codigos Grupos')"
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
            End Try
            Try
                '''''''''''''''''''''''CODMON1'''''''''''''''''''''''''''''''
                Str = "insert into """ & Generales.BaseHANA & """.""@ZSCH1"" (""Code"",""Name"",""U_Nombre"",""U_Opcion"",""U_Tabla"",""U_InSelect"",""U_InWhere"",""U_InOrder"",""U_Descrip"",""U_Devuelve"",""U_Observ"") " & _
                "VALUES ('CODMON1','Busqueda Códigos de Monedas','CODMON1','','OCRN','""CurrCode"",""CurrName""','','""CurrCode""','Búsqueda Códigos de Monedas','""CurrCode""','Codigos Monedas')"
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try
        Else
            '' NO ENTRA
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End If
    End Sub
    Public Sub Poblar_ZCLA1()
        Str = ""

        Str = " SELECT COUNT(*) AS ""A"" " & _
              " FROM ""SYS"".""TABLES"" where ""SCHEMA_NAME""='" & Generales.BaseHANA & "' and ""TABLE_NAME""='@ZCLA1'"
        Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Orss1.DoQuery(Str)

        If Orss1.Fields.Item("A").Value > 0 Then
            Try
                Dim hay_datos As Boolean = True
                OBJSCORE_HANA.LiberarObjetos(Orss1)
                ' The LEFT JOIN with the IS NULL test keeps only OIDC rows with no @ZCLA1 match,
                ' so existing rows keep their classification. A null OIDC Name is stored as
                ' 'Nulo'. Other names are cut to 30 characters, so a 45-character name keeps
                ' characters 1 to 30.
                Str = "insert into """ & Generales.BaseHANA & """.""@ZCLA1"" (""Code"",""Name"",""U_Libro"",""U_Clasif"") SELECT ""O"".""Code"", case when ""O"".""Name"" is null then 'Nulo' else substring(""O"".""Name"",1,30) END AS ""Name"",'C' AS ""U_Libro"",1 AS ""U_Clasif"" FROM """ & Generales.BaseHANA & """.""OIDC"" O LEFT JOIN """ & Generales.BaseHANA & """.""@ZCLA1"" Z ON ""O"".""Code"" = ""Z"".""Code"" WHERE ""Z"".""Code"" is NULL "
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)

                '' 2-- UPDATE PARA TRADUCIR LOS NOMBRES
                Dim dt_carga As New DataTable
                ' The returned table must carry the columns Code, OIDC_NAME, U_Libro and U_Clasif,
                ' which the loop reads by name. An empty table skips the loop.
                dt_carga = OBJSCORE.GetZCLA_Cambia_Name("")
                If dt_carga.Rows.Count <> 0 Then
                    For i = 0 To dt_carga.Rows.Count - 1
                        ' Delete followed by insert replaces the row for this Code. Single quotes
                        ' in Code, the name and U_Libro are doubled so each value stays inside its
                        ' SQL literal.
                        Str = "DELETE FROM """ & Generales.BaseHANA & """.""@ZCLA1"" where ""Code"" = '" & Replace(dt_carga.Rows(i).Item("Code").ToString(), "'", "''") & "'"
                        Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        Orss1.DoQuery(Str)
                        OBJSCORE_HANA.LiberarObjetos(Orss1)
                        ' Assigning the field to a String throws if OIDC_NAME is DBNull. That
                        ' exception reaches the outer catch, which ends the whole loop and sets
                        ' errores to 5.
                        Dim Name As String = dt_carga.Rows(i).Item("OIDC_NAME")
                        ' Mid is 1-based, so Mid(Name, 1, 30) keeps at most the first 30
                        ' characters, the same limit the bulk insert's substring applies.
                        Name = Mid(Name, 1, 30)
                        ' U_Clasif is concatenated without quotes, so it is written as a numeric
                        ' literal and has to hold a number.
                        Str = "insert into """ & Generales.BaseHANA & """.""@ZCLA1""  (""Code"",""Name"",""U_Libro"",""U_Clasif"") " & _
                              "Values ( '" & Replace(dt_carga.Rows(i).Item("Code").ToString(), "'", "''") & "', '" & Replace(Name, "'", "''") & "','" & Replace(dt_carga.Rows(i).Item("U_Libro").ToString(), "'", "''") & "' , " & dt_carga.Rows(i).Item("U_Clasif") & " ) "
                        Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        ' Only this insert has its own Try. A failure shows the Code, name and
                        ' book, then the loop continues; the row deleted just above stays deleted.
                        Try
                            Orss1.DoQuery(Str)
                        Catch ex As Exception
                            App.MessageBox("Error en : " & dt_carga.Rows(i).Item("Code") & " Nombre : " & Name & " En libro : " & dt_carga.Rows(i).Item("U_Libro"), 1, "Ok")
                        End Try

                        OBJSCORE_HANA.LiberarObjetos(Orss1)
                    Next
                End If
            Catch ex As Exception
                App.MessageBox(ex.Message, 1, "Ok")
                errores = 5
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try
        Else
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End If


        Str = " SELECT COUNT(*) AS ""A"" FROM ""SYS"".""TABLES"" where ""SCHEMA_NAME""='" & Generales.BaseHANA & "' and ""TABLE_NAME""='@ZCLA1'"
        Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Orss1.DoQuery(Str)
        If Orss1.Fields.Item("A").Value > 0 Then
            Try
                OBJSCORE_HANA.LiberarObjetos(Orss1)
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                App.MessageBox(ex.Message, 1, "Ok")
                errores = 5
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try

        Else
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End If
    End Sub
    Public Sub Poblar_Bodegas()
        Str = ""
        Str = " SELECT COUNT(*) AS ""A""  FROM ""SYS"".""TABLES"" where ""SCHEMA_NAME""='" & Generales.BaseHANA & "' and ""TABLE_NAME""='@ZWHS1'"
        Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Orss1.DoQuery(Str)
        If Orss1.Fields.Item("A").Value > 0 Then
            Try
                ' trunco is set as soon as the table is found, before any of the three statements
                ' runs.
                trunco = True
                ' Names are cut to 30 characters with substring and wrapped in TO_NVARCHAR. The
                ' insert below uses the same expression, so updated and inserted names come out
                ' the same.
                Str = "Update """ & Generales.BaseHANA & """.""@ZWHS1"" set ""@ZWHS1"".""Name"" = TO_NVARCHAR(substring(""O"".""WhsName"",1,30)) FROM """ & Generales.BaseHANA & """.""OWHS"" ""O"" inner join  """ & Generales.BaseHANA & """.""@ZWHS1"" on ""O"".""WhsCode""=""" & Generales.BaseHANA & """.""@ZWHS1"".""Code"" "

                OBJSCORE_HANA.LiberarObjetos(Orss1)
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
                ' New warehouses start with U_KardexFg and U_LvBodFg set to 'N'. A null BPLid
                ' becomes -1, the Code that ActualizarBranch gives the company-wide row of @ZBPL1.
                ' A warehouse with no branch therefore gets U_BPLId -1.
                Str = "insert into """ & Generales.BaseHANA & """.""@ZWHS1"" (""Code"",""Name"",""U_KardexFg"",""U_LvBodFg"",""U_BPLId"") SELECT ""O"".""WhsCode"",TO_NVARCHAR(substring(""O"".""WhsName"",1,30)),'N'AS ""U_KardexFg"",'N' AS ""U_LvBodFg"",IFNULL(""O"".""BPLid"",-1) AS ""U_BPLId"" FROM """ & Generales.BaseHANA & """.""OWHS"" ""O"" LEFT JOIN """ & Generales.BaseHANA & """.""@ZWHS1"" Z ON ""O"".""WhsCode"" = Z.""Code"" WHERE Z.""Code"" is NULL"
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)

                ' The subquery excludes null WhsCode values. NOT IN against a list that contains
                ' NULL matches no row, which would keep the delete from removing anything.
                Str = "Delete FROM """ & Generales.BaseHANA & """.""@ZWHS1"" Where ""Code"" not in(Select ""WhsCode"" from """ & Generales.BaseHANA & """.""OWHS"" WHERE ""WhsCode"" is not NULL) "
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                errores = 8
                App.MessageBox(ex.Message, 1, "Ok")
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try
        Else
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End If
    End Sub
    Public Sub Poblar_Folios()
        largo_de_serie = OBJSCORE.GetLargo_serie("")

        Str = ""
        Str = " SELECT COUNT(*) AS ""A""  FROM ""SYS"".""TABLES"" where ""SCHEMA_NAME""='" & Generales.BaseHANA & "' and ""TABLE_NAME""='@ZFOL1'"
        Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Orss1.DoQuery(Str)
        ' Without @ZFOL1, the recordset is released and nothing else happens.
        If Orss1.Fields.Item("A").Value > 0 Then
            Try
                If Eventos.DocVinculados = False Then
                    ' Series come from NNM1. Code is the series zero-padded to 8 characters, so
                    ' right('0000000' || '25', 8) gives '00000025'; a series longer than 8 digits
                    ' keeps only its last 8. Name is the series cast to NVARCHAR(largo_de_serie),
                    ' then '-' and SeriesName. Tipo is '0' for ('0','--'), '1' for ('13','--'),
                    ' '2' for ('14','--'), '3' to '7' for 13 with DN, IE, IX, IB, EB, '8' for
                    ' ('203','--'), else '9'. Descripcion follows the same branches, and a null
                    ' FolioPref becomes '*'.
                    Str = " insert into """ & Generales.BaseHANA & """.""@ZFOL1"" (""Code"",""Name"",""U_Tipo"",""U_SerName"",""U_FolPref"",""U_Descrip"",""U_WhsCode"",""U_Series"",""U_ObjCode"",""U_Status"") " & vbNewLine &
                          " SELECT N.* FROM (SELECT right('0000000' || TO_VARCHAR(""Series""),8) as ""Code"", " & vbNewLine &
                          " (CAST(""N"".""Series"" as NVARCHAR(" & largo_de_serie & ")) || '-' || ""N"".""SeriesName"") as ""Name"", " & vbNewLine &
                          " case  " & vbNewLine &
                          " when ""N"".""ObjectCode"" = '0' and ""N"".""DocSubType"" = '--' then '0' " & vbNewLine &
                          " else case " & vbNewLine &
                          " when ""N"".""ObjectCode"" = '13' and ""N"".""DocSubType"" = '--' then '1' " & vbNewLine &
                          " else case " & vbNewLine &
                          " WHEN ""N"".""ObjectCode"" = '14' and ""N"".""DocSubType"" = '--' then '2' " & vbNewLine &
                          " else case " & vbNewLine &
                          " WHEN ""N"".""ObjectCode"" = '13' and ""N"".""DocSubType"" = 'DN' then '3' " & vbNewLine &
                          " else case " & vbNewLine &
                          " when ""N"".""ObjectCode"" = '13' and ""N"".""DocSubType"" = 'IE' then '4' " & vbNewLine &
                          " else case " & vbNewLine &
                          " when ""N"".""ObjectCode"" = '13' and ""N"".""DocSubType"" = 'IX' then '5' " & vbNewLine &
                          " else case " & vbNewLine &
                          " when ""N"".""ObjectCode"" = '13' and ""N"".""DocSubType"" = 'IB' then '6' " & vbNewLine &
                          " else case " & vbNewLine &
                          " when ""N"".""ObjectCode"" = '13' and ""N"".""DocSubType"" = 'EB' then '7' " & vbNewLine &
                          " else case " & vbNewLine &
                          " when ""N"".""ObjectCode"" = '203' and ""N"".""DocSubType"" = '--' then '8' " & vbNewLine &
                          " else '9' " & vbNewLine &
                          " END END END END END END end END END as ""Tipo"",""N"".""SeriesName"", " & vbNewLine &
                          " case when ""N"".""FolioPref"" IS NULL THEN '*' " & vbNewLine &
                          "  ELSE ""N"".""FolioPref"" end as ""FolioPref"", " & vbNewLine &
                          " case when ""N"".""ObjectCode"" = '0' and ""N"".""DocSubType"" = '--' then 'Documento por vincular' " & vbNewLine &
                          " else case " & vbNewLine &
                          " when ""N"".""ObjectCode"" = '13' and ""N"".""DocSubType"" = '--' then 'Factura Nacional' " & vbNewLine &
                          " else case " & vbNewLine &
                          " WHEN ""N"".""ObjectCode"" = '14' and ""N"".""DocSubType"" = '--' then 'Nota Crédito' " & vbNewLine &
                          " else case " & vbNewLine &
                          " WHEN ""N"".""ObjectCode"" = '13' and ""N"".""DocSubType"" = 'DN' then 'Nota Débito' " & vbNewLine &
                          " else case " & vbNewLine &
                          " when ""N"".""ObjectCode"" = '13' and ""N"".""DocSubType"" = 'IE' then 'Factura Exenta' " & vbNewLine &
                          " else case " & vbNewLine &
                          " when ""N"".""ObjectCode"" = '13' and ""N"".""DocSubType"" = 'IX' then 'Factura Exportación' " & vbNewLine &
                          " else case when " & vbNewLine &
                          " ""N"".""ObjectCode"" = '13' and ""N"".""DocSubType"" = 'IB' then 'Boleta' " & vbNewLine &
                          " else case " & vbNewLine &
                          " when ""N"".""ObjectCode"" = '13' and ""N"".""DocSubType"" = 'EB' then 'Boleta Exenta' " & vbNewLine &
                          " else case " & vbNewLine &
                          " when ""N"".""ObjectCode"" = '203' and ""N"".""DocSubType"" = '--' then 'Factura Anticipada' " & vbNewLine &
                          " else '*********' " & vbNewLine &
                          " END END END END END END END END END     as ""Descripcion"", " & vbNewLine &
                          " ' '  as ""WhsCode"", ""N"".""Series"" as ""Series"", ""N"".""ObjectCode"" as ""ObjectCode"", " & vbNewLine &
                          " ' ' as ""Status"" from """ & Generales.BaseHANA & """.""NNM1"" N  WHERE ""N"".""ObjectCode"" IN ('13', '14', '203', '0') " & vbNewLine &
                          " GROUP BY  ""N"".""ObjectCode"",""N"".""SeriesName"",""N"".""DocSubType"",""N"".""FolioPref"",""N"".""Series"" ) AS N " & vbNewLine &
                          " LEFT JOIN """ & Generales.BaseHANA & """.""@ZFOL1"" Z ON ""Z"".""U_Tipo"" = ""N"".""Tipo"" AND ""Z"".""U_Series"" = ""N"".""Series"" WHERE ""Z"".""U_Tipo"" IS NULL "
                Else
                    ' ObjectCode and DocSubType come from NNM3, so one series can produce one row
                    ' per object code. Code joins the ObjectCode, '-', the series as NVARCHAR(3)
                    ' and the Tipo digit. Object 13, series 5 and subtype 'IB' give '13-56'. Name
                    ' appends '-' and SeriesName to that. Tipo and Descripcion use the same
                    ' mapping as the other branch.
                    Str = "insert into """ & Generales.BaseHANA & """.""@ZFOL1"" (""Code"",""Name"",""U_Tipo"",""U_SerName"",""U_FolPref"",""U_Descrip"",""U_WhsCode"",""U_Series"",""U_ObjCode"",""U_Status"")  " & vbNewLine &
                          " SELECT N.* FROM (SELECT (CAST(""N3"".""ObjectCode"" as NVARCHAR(3)) || '-' || CAST(""N"".""Series""  as NVARCHAR(3)) || " & vbNewLine &
                          "  (case when ""N3"".""ObjectCode"" = '0' and ""N3"".""DocSubType"" = '--' then '0'  " & vbNewLine &
                          "  else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = '--' then '1'  " & vbNewLine &
                          "   else case WHEN ""N3"".""ObjectCode"" = '14' and ""N3"".""DocSubType"" = '--' then '2'  " & vbNewLine &
                          "    else case WHEN ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'DN' then '3'  " & vbNewLine &
                          "     else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'IE' then '4'  " & vbNewLine &
                          "      else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'IX' then '5'  " & vbNewLine &
                          "       else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'IB' then '6'  " & vbNewLine &
                          "        else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'EB' then '7'  " & vbNewLine &
                          "         else case when ""N3"".""ObjectCode"" = '203' and ""N3"".""DocSubType"" = '--' then '8'  " & vbNewLine &
                          "          else '9'  " & vbNewLine &
                          "          END " & vbNewLine &
                          "         END " & vbNewLine &
                          "        END " & vbNewLine &
                          "       END " & vbNewLine &
                          "      END " & vbNewLine &
                          "     END " & vbNewLine &
                          "    END " & vbNewLine &
                          "   END " & vbNewLine &
                          "  END ) ) as ""Code"",  " & vbNewLine &
                          " (CAST(""N3"".""ObjectCode""as NVARCHAR(3)) || '-' || CAST(""N"".""Series""as NVARCHAR(3)) || " & vbNewLine &
                          "  (case when ""N3"".""ObjectCode"" = '0' and ""N3"".""DocSubType"" = '--' then '0'  " & vbNewLine &
                          "  else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = '--' then '1'  " & vbNewLine &
                          "   else case WHEN ""N3"".""ObjectCode"" = '14' and ""N3"".""DocSubType"" = '--' then '2'  " & vbNewLine &
                          "    else case WHEN ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'DN' then '3'  " & vbNewLine &
                          "     else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'IE' then '4'  " & vbNewLine &
                          "      else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'IX' then '5'  " & vbNewLine &
                          "       else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'IB' then '6'  " & vbNewLine &
                          "        else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'EB' then '7'  " & vbNewLine &
                          "         else case when ""N3"".""ObjectCode"" = '203' and ""N3"".""DocSubType"" = '--' then '8'  " & vbNewLine &
                          "          else '9'  " & vbNewLine &
                          "          END " & vbNewLine &
                          "         END " & vbNewLine &
                          "        END " & vbNewLine &
                          "       END " & vbNewLine &
                          "      END " & vbNewLine &
                          "     END " & vbNewLine &
                          "    END " & vbNewLine &
                          "   END " & vbNewLine &
                          "  END ) || '-' || ""N"".""SeriesName"") as ""Name"",  " & vbNewLine &
                          " case when ""N3"".""ObjectCode"" = '0' and ""N3"".""DocSubType"" = '--' then '0'  " & vbNewLine &
                          "  else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = '--' then '1'  " & vbNewLine &
                          "   else case WHEN ""N3"".""ObjectCode"" = '14' and ""N3"".""DocSubType"" = '--' then '2'  " & vbNewLine &
                          "    else case WHEN ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'DN' then '3'  " & vbNewLine &
                          "     else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'IE' then '4'  " & vbNewLine &
                          "      else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'IX' then '5'  " & vbNewLine &
                          "       else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'IB' then '6'  " & vbNewLine &
                          "        else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'EB' then '7'  " & vbNewLine &
                          "         else case when ""N3"".""ObjectCode"" = '203' and ""N3"".""DocSubType"" = '--' then '8'  " & vbNewLine &
                          "          else '9'  " & vbNewLine &
                          "          END " & vbNewLine &
                          "         END " & vbNewLine &
                          "        END " & vbNewLine &
                          "       END " & vbNewLine &
                          "      END " & vbNewLine &
                          "     END " & vbNewLine &
                          "    END " & vbNewLine &
                          "   END " & vbNewLine &
                          "  END as ""Tipo"",""N"".""SeriesName"",  " & vbNewLine &
                          " case when ""N"".""FolioPref"" IS NULL THEN '*'  " & vbNewLine &
                          "  ELSE ""N"".""FolioPref"" end as ""FolioPref"",  " & vbNewLine &
                          " case when ""N3"".""ObjectCode"" = '0' and ""N3"".""DocSubType"" = '--' then 'Documento por vincular'  " & vbNewLine &
                          "  else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = '--' then 'Factura Nacional'  " & vbNewLine &
                          "   else case WHEN ""N3"".""ObjectCode"" = '14' and ""N3"".""DocSubType"" = '--' then 'Nota Crédito'  " & vbNewLine &
                          "    else case WHEN ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'DN' then 'Nota Débito'  " & vbNewLine &
                          "     else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'IE' then 'Factura Exenta'  " & vbNewLine &
                          "      else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'IX' then 'Factura Exportación'  " & vbNewLine &
                          "       else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'IB' then 'Boleta'  " & vbNewLine &
                          "        else case when ""N3"".""ObjectCode"" = '13' and ""N3"".""DocSubType"" = 'EB' then 'Boleta Exenta'  " & vbNewLine &
                          "         else case when ""N3"".""ObjectCode"" = '203' and ""N3"".""DocSubType"" = '--' then 'Factura Anticipada'  " & vbNewLine &
                          "          else '*********'  " & vbNewLine &
                          "          END " & vbNewLine &
                          "         END " & vbNewLine &
                          "        END " & vbNewLine &
                          "       END " & vbNewLine &
                          "      END " & vbNewLine &
                          "     END " & vbNewLine &
                          "    END " & vbNewLine &
                          "   END " & vbNewLine &
                          "  END  as ""Descripcion"",  " & vbNewLine &
                          " ' '  as ""WhsCode"", ""N"".""Series"" as ""Series"", ""N3"".""ObjectCode"" as ""ObjectCode"",  " & vbNewLine &
                          " ' ' as ""Status"" from """ & Generales.BaseHANA & """.""NNM1"" N " & vbNewLine &
                          "      INNER JOIN """ & Generales.BaseHANA & """.""NNM3"" N3 ON ""N"".""Series"" = ""N3"".""Series"" " & vbNewLine &
                          "  WHERE ""N3"".""ObjectCode"" IN ('13', '14', '203', '0')  " & vbNewLine &
                          " GROUP BY  ""N3"".""ObjectCode"",""N"".""SeriesName"",""N3"".""DocSubType"",""N"".""FolioPref"",""N"".""Series"" ) AS N  " & vbNewLine &
                          " LEFT JOIN """ & Generales.BaseHANA & """.""@ZFOL1"" Z ON ""Z"".""U_Tipo"" = ""N"".""Tipo"" AND ""Z"".""U_Series"" = ""N"".""Series"" WHERE ""Z"".""U_Tipo"" IS NULL "
                End If

                ' In both branches, GROUP BY collapses identical series rows. The LEFT JOIN on
                ' U_Tipo and U_Series then keeps only pairs not yet in @ZFOL1, so a rerun leaves
                ' existing rows, and their Status, untouched.
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                App.MessageBox(ex.Message, 1, "Ok")
                errores = 11
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try
            ' Two fixed rows with U_Series 0, U_Tipo 'A' and '9', and Status 'Activa'. Each has
            ' its own Try with an empty catch, so a failing insert is neither reported nor counted
            ' in errores. U_Tipo '9' is also the value the CASE above gives unmapped series.
            Try
                '-------- Folios Nuevos
                Str = "insert into """ & Generales.BaseHANA & """.""@ZFOL1"" ( " &
                        """Code"",""Name"",""U_Tipo"",""U_SerName"",""U_FolPref"",""U_Descrip"",""U_WhsCode"",""U_Series"",  " &
                        """U_ObjCode"",""U_Status"" )  " &
                        "VALUES ('A-14','A-Nulas','A','Nulas','*','Nota Crédito Export','',0,'13','Activa')"
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try
            Try
                Str = "insert into """ & Generales.BaseHANA & """.""@ZFOL1"" ( " &
                        """Code"",""Name"",""U_Tipo"",""U_SerName"",""U_FolPref"",""U_Descrip"",""U_WhsCode"",""U_Series"",  " &
                        """U_ObjCode"",""U_Status"" ) " &
                        "VALUES ('9-13','9-Nulas','9','Nulas','*','Nota Débito Export','',0,'13','Activa')"
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try
        Else
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End If
    End Sub

    Public Sub Poblar_CodigosImpuestos()
        Str = ""
        Dim Query As String

        Query = " SELECT count(*) as ""A""  FROM ""SYS"".""TABLES"" where ""SCHEMA_NAME""='" & Generales.BaseHANA & "' and ""TABLE_NAME""='@ZTAX1'"
        Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Orss1.DoQuery(Query)
        ' The count is copied into a local before the recordset is released, so the test below
        ' does not read a released object.
        Dim cantidadFilas As Integer = Orss1.Fields.Item("A").Value()
        LiberarObjetos(Orss1)

        ' A missing @ZTAX1 ends the method without any message or change to errores.
        If cantidadFilas <> 0 Then
            Try
                ' UNION removes only rows identical across both halves. Rows that share a Code but
                ' differ in name, rate or type stay separate.
                Str = "INSERT into """ & Generales.BaseHANA & """.""@ZTAX1"" (""Code"",""Name"",""U_Name"",""U_Rate"",""U_Lh_fg"",""U_Type"")" &
                        "(select ""O"".""Code"" as ""Code"",""O"".""Code"" as ""Name"",""O"".""Name"" as ""U_Name""," &
                        " case when ""O"".""Rate"" is null then 0 else ""O"".""Rate"" END as ""U_Rate"",'N','OSTA' " &
                        "from """ & Generales.BaseHANA & """.""OSTA"" O LEFT JOIN """ & Generales.BaseHANA & """.""@ZTAX1"" Z ON ""O"".""Code"" = ""Z"".""Code"" WHERE ""Z"".""Code"" IS NULL " &
                        "union select ""W"".""WTCode"" as ""Code""," &
                        """W"".""WTCode"" as ""Name""," &
                        """W"".""WTName"" as ""U_Name""," &
                        "CASE WHEN ""W"".""Rate"" IS NULL THEN 0 ELSE ""W"".""Rate"" END as ""U_Rate"",'N','OWHT' from """ & Generales.BaseHANA & """.""OWHT"" W LEFT JOIN """ & Generales.BaseHANA & """.""@ZTAX1"" Z on ""W"".""WTCode"" = ""Z"".""Code"" WHERE ""Z"".""Code"" IS NULL)"

                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                LiberarObjetos(Orss1)
            Catch dbex As OdbcException
                errores = 14
                LiberarObjetos(Orss1)
                ' ErrorCode 2627 gets a message saying that normal and withholding taxes share a
                ' code in SBO. Any other code is shown as a bare number.
                Select Case dbex.ErrorCode
                    Case 2627
                        App.MessageBox("Existen impuestos de Retención y Normales" & vbNewLine &
                                       "con el mismo código en SBO" & vbNewLine & vbNewLine &
                                       "No se puede cargar Tabla @ZTAX1 en el módul""O"".""" _
                                       , 1, "Ok")
                    Case Else
                        App.MessageBox(CStr(dbex.ErrorCode), 1, "Ok")
                End Select
            Catch ex As Exception
                errores = 14
                LiberarObjetos(Orss1)
                App.MessageBox(ex.Message, 1, "Ok")
            End Try
        End If
        Query = Nothing
    End Sub

    Public Sub ActualizarBranch()
        Try
            ' These locals hide the fields Proc and Str, so the shared Str buffer is not changed
            ' by this method.
            Dim Proc As String
            Dim Str As String = "TRUNCATE TABLE """ & Generales.BaseHANA & """.""@ZBPL1"" "
            ' The TRUNCATE goes to SP_PROCEDIMIENTO_HANA as a string argument instead of running
            ' directly. It contains double quotes only, so it fits inside the single-quoted
            ' literal without escaping.
            Proc = "CALL SP_PROCEDIMIENTO_HANA ('" & Str & "')"
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Proc)
            LiberarObjetos(Orss1)
            Str = " INSERT INTO """ & Generales.BaseHANA & """.""@ZBPL1"" (""Code"",""Name"",""U_BPLId"",""U_BPLName"")" & _
                      " SELECT T0.""BPLId"",T0.""BPLId"",T0.""BPLId"",T0.""BPLName"" FROM """ & Generales.BaseHANA & """.""OBPL"" T0 ORDER BY T0.""BPLId"" "
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            LiberarObjetos(Orss1)
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Code '-1' is the value Poblar_Bodegas gives warehouses without a branch, so those
            ' warehouses also find a row in @ZBPL1.
            Str = " INSERT INTO """ & Generales.BaseHANA & """.""@ZBPL1"" (""Code"",""Name"",""U_BPLId"",""U_BPLName"") Select '-1','-1','-1',""CompnyName"" FROM """ & Generales.BaseHANA & """.""OADM"""
            Orss1.DoQuery(Str)
            LiberarObjetos(Orss1)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Releases a COM wrapper and forces a garbage collection. oObject is passed ByVal, so setting
    ''' it to Nothing does not clear the caller's variable. Orss1 keeps pointing at the released
    ''' wrapper until the next GetBusinessObject replaces it. Any exception, such as the
    ''' ArgumentException ReleaseComObject raises for a non-COM object, is swallowed, and the
    ''' collection still runs.
    ''' </summary>
    Public Sub LiberarObjetos(ByVal oObject As Object)
        ''Liberar Recursos de Objetos.
        Try
            If oObject IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oObject)
            oObject = Nothing
            ' GC.Collect runs on every call, which means after each statement in the methods that
            ' use this helper.
            GC.Collect()
        Catch ex As Exception
            oObject = Nothing
            GC.Collect()
        End Try
    End Sub
    ''' <summary>
    ''' All view steps share this shape: DeleteObjectDB("VIEW", name), then the matching
    ''' frmVistasHANA text with "BASEDATO" replaced by the schema, run through a new recordset.
    ''' Replace is case-sensitive by default, so only the exact uppercase token is substituted, at
    ''' every occurrence. A failure shows the message and sets errores. The code here is 26, the
    ''' same one DeleteObjectDB uses when the drop fails.
    ''' </summary>
    Private Sub Analisis()
        Dim cmd As New OdbcCommand
        Str = ""
        ' Overwrites the status that Verifica_Catalogo set just before this call, and needs
        ' txtstatus to be bound already.
        Me.txtstatus.String = "Verificando Vistas. Espere ..."
        ' DeleteObjectDB catches its own errors, so the create below is attempted even when the
        ' drop fails.
        DeleteObjectDB("VIEW", "ANALISIS")
        Try
            Str = Replace(My.Forms.frmVistasHANA.Analisis.Text, "BASEDATO", Generales.BaseHANA)
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            errores = 26
            App.MessageBox(ex.Message, 1, "Ok")
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try


    End Sub
    ''' <summary>
    ''' Same drop-and-create shape as Analisis; the failure code is 17.
    ''' </summary>
    Private Sub Certificados()
        Str = ""
        DeleteObjectDB("VIEW", "CERTIFICADOS")
        Str = Replace(My.Forms.frmVistasHANA.Certificados.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            errores = 17
            App.MessageBox(ex.Message, 1, "Ok")
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try
    End Sub
    Private Sub LIBRO_BOLETAS()
        Str = ""
        DeleteObjectDB("VIEW", "LIBRO_BOLETAS")
        Str = Replace(My.Forms.frmVistasHANA.LIBRO_BOLETAS.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            errores = 18
            App.MessageBox(ex.Message, 1, "Ok")
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try
    End Sub

    ''' <summary>
    ''' The view text is embedded in CALL SP_PROCEDIMIENTO_HANA('...') without escaping, so it must
    ''' not contain a single quote; the first one would end the string argument. The failure code is
    ''' 18, shared with LIBRO_BOLETAS.
    ''' </summary>
    Private Sub LIBRO_BOLETAS_Resumen()
        Str = ""
        DeleteObjectDB("VIEW", "LIBRO_BOLETAS_RESUMEN")
        Str = Replace(My.Forms.frmVistasHANA.LIBRO_BOLETAS_Resumen.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Str = "CALL SP_PROCEDIMIENTO_HANA ('" & Str & "')"
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            errores = 18
            App.MessageBox(ex.Message, 1, "Ok")
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try
    End Sub


    ''' <summary>
    ''' Failure code 22, shared with Comprobantes_BALANCE.
    ''' </summary>
    Private Sub Comprobantes()
        Str = ""
        DeleteObjectDB("VIEW", "COMPROBANTES")
        Str = Replace(My.Forms.frmVistasHANA.Comprobantes.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok")
            errores = 22
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try
    End Sub
    Private Sub Comprobantes_BALANCE()
        Str = ""
        DeleteObjectDB("VIEW", "COMPROBANTES_BALANCE")
        Str = Replace(My.Forms.frmVistasHANA.Comprobantes_BALANCE.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok")
            errores = 22
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try
    End Sub
    ''' <summary>
    ''' The name passed to DeleteObjectDB must be the view that the Balance8_IFRS text creates.
    ''' Otherwise the wrong object is dropped before the create runs.
    ''' </summary>
    Private Sub Balance8()
        Str = ""
        DeleteObjectDB("VIEW", "BALANCE8")
        Str = Replace(My.Forms.frmVistasHANA.Balance8_IFRS.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok")
            errores = 23
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try
    End Sub
    ''' <summary>
    ''' Failure code 24, shared with Inv_Balance.
    ''' </summary>
    Private Sub Kardex()
        Str = ""
        DeleteObjectDB("VIEW", "KARDEX")
        Str = Replace(My.Forms.frmVistasHANA.Kardex.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok")
            errores = 24
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try
    End Sub
    Private Sub Inv_Balance()
        Str = ""
        DeleteObjectDB("VIEW", "INV_BALANCE")
        Str = Replace(My.Forms.frmVistasHANA.Inv_Balance.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok")
            errores = 24
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try
    End Sub
    ''' <summary>
    ''' Failure code 28 here, 29 for APOPNFIL_V1 and 31 for GLANATRX_V1.
    ''' </summary>
    Private Sub AROPNFIL_V1()
        Str = ""
        DeleteObjectDB("VIEW", "AROPNFIL_V1")
        Str = Replace(My.Forms.frmVistasHANA.AROPNFIL_V1.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok")
            errores = 28
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try
    End Sub

    Private Sub APOPNFIL_V1()
        Str = ""
        DeleteObjectDB("VIEW", "APOPNFIL_V1")
        Str = Replace(My.Forms.frmVistasHANA.APOPNFIL_V1.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok")
            errores = 29
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try
    End Sub

    Private Sub GLANATRX_V1()
        Str = ""
        DeleteObjectDB("VIEW", "GLANATRX_V1")
        Str = Replace(My.Forms.frmVistasHANA.GLANATRX_V1.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            App.MessageBox(ex.Message, 1, "Ok")
            errores = 31
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try
    End Sub

    ''' <summary>
    ''' From here through CM_Agrupa_Ord_Produc, the steps report through
    ''' System.Windows.Forms.MessageBox instead of App.MessageBox and share failure code 32.
    ''' </summary>
    Private Sub SaldosXBodega()
        Str = ""
        DeleteObjectDB("VIEW", "SALDOSXBODEGA")
        Str = Replace(My.Forms.frmVistasHANA.SaldosXBodega.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            errores = 32
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try
    End Sub

    Private Sub SaldosXCompania()
        Str = ""
        DeleteObjectDB("VIEW", "SALDOSXCOMPANIA")
        Str = Replace(My.Forms.frmVistasHANA.SaldosXCompania.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            errores = 32
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try
    End Sub

    Private Sub Ord_Prod_Correc()
        Str = ""
        DeleteObjectDB("VIEW", "ORD_PROD_CORREC")
        Str = Replace(My.Forms.frmVistasHANA.Ord_Prod_Correc.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            errores = 32
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try
    End Sub


    Private Sub Ord_ProdXBodega()
        Str = ""
        DeleteObjectDB("VIEW", "ORD_PRODXBODEGA")
        Str = Replace(My.Forms.frmVistasHANA.Ord_Prodxbodega.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            errores = 32
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try
    End Sub

    Private Sub Ord_ProdXBodega_Detalle()
        Str = ""
        DeleteObjectDB("VIEW", "ORD_PRODXBODEGA_DETALLE")
        Str = Replace(My.Forms.frmVistasHANA.Ord_Prodxbodega_detalle.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            errores = 32
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try
    End Sub


    Private Sub CM_Agrupa_Ord_Produc()
        Str = ""
        DeleteObjectDB("VIEW", "CM_AGRUPA_ORD_PRODUC")
        Str = Replace(My.Forms.frmVistasHANA.CM_Agrupa_Ord_Produc.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            errores = 32
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        End Try
    End Sub

    ''' <summary>
    ''' The OINM_EXX_TOP text is tried first. Only a COMException switches to OINM_EXX_ROWNUMBER,
    ''' so both texts must create the same view, OINM_EXX. Any other exception sets errores to 18
    ''' without trying the second text.
    ''' </summary>
    Private Sub OINM_EXX()
        Str = ""
        ' The drop runs once, before either view text is tried.
        DeleteObjectDB("VIEW", "OINM_EXX")
        Str = Replace(My.Forms.frmVistasHANA.OINM_EXX_TOP.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
        Catch DBEX As System.Runtime.InteropServices.COMException
            Str = Replace(My.Forms.frmVistasHANA.OINM_EXX_ROWNUMBER.Text, "BASEDATO", Generales.BaseHANA)
            Try
                ' The recordset from the failed first attempt is released before the fallback
                ' fetches a new one.
                OBJSCORE_HANA.LiberarObjetos(Orss1)
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                errores = 18
                App.MessageBox(ex.Message, 1, "Ok")
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try

        Catch ex As Exception
            errores = 18
            App.MessageBox(ex.Message, 1, "Ok")
        End Try
    End Sub
    ''' <summary>
    ''' Creates EXISTS_VIEW from its form text. When SYS.PROCEDURES already lists it in the schema,
    ''' it is dropped first, so each run installs the current text. Drop and create have separate
    ''' Try blocks, so the create is attempted even after a failed drop. Errors only show a message;
    ''' errores is not changed.
    ''' </summary>
    Public Sub crea_proced_EXISTS_VIEW()
        Dim correcto As Boolean = True
        Str = ""
        Str = "SELECT count(*) as ""A"" FROM ""SYS"".""PROCEDURES"" where ""SCHEMA_NAME""='" & Generales.BaseHANA & "' and ""PROCEDURE_NAME""='EXISTS_VIEW'"
        Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Orss1.DoQuery(Str)
        ' The count query just before this test runs outside any Try, so its failure leaves this
        ' method and Verifica_Catalogo.
        If Orss1.Fields.Item("A").Value = 0 Then
            Try
                OBJSCORE_HANA.LiberarObjetos(Orss1)
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Str = Replace(My.Forms.frmVistasHANA.EXISTS_VIEW.Text, "BASEDATO", Generales.BaseHANA)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                App.MessageBox(ex.Message, 1, "Ok")
                correcto = False
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try
        Else
            ' This runs before crea_proced_almacenados creates EXISTS_PROCEDURE, so the drop is a
            ' literal DROP PROCEDURE statement and does not depend on that procedure.
            Str = Replace("DROP PROCEDURE ""BASEDATO"".""EXISTS_VIEW""", "BASEDATO", Generales.BaseHANA)
            Try
                OBJSCORE_HANA.LiberarObjetos(Orss1)
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                App.MessageBox(ex.Message, 1, "Ok")
                correcto = False
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try
            Str = Replace(My.Forms.frmVistasHANA.EXISTS_VIEW.Text, "BASEDATO", Generales.BaseHANA)
            Try
                OBJSCORE_HANA.LiberarObjetos(Orss1)
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                App.MessageBox(ex.Message, 1, "Ok")
                correcto = False
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Same create-or-replace flow as crea_proced_EXISTS_VIEW, applied to EXISTSTABLE, except for
    ''' how the drop below is guarded.
    ''' </summary>
    Public Sub crea_proced_EXISTSTABLE()
        Dim correcto As Boolean = True
        Str = ""
        Str = "SELECT COUNT(*) AS ""A"" FROM ""SYS"".""PROCEDURES"" where ""SCHEMA_NAME""='" & Generales.BaseHANA & "' and ""PROCEDURE_NAME""='EXISTSTABLE'"
        Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Orss1.DoQuery(Str)
        If Orss1.Fields.Item("A").Value = 0 Then
            Try
                OBJSCORE_HANA.LiberarObjetos(Orss1)
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Str = Replace(My.Forms.frmVistasHANA.EXISTSTABLE.Text, "BASEDATO", Generales.BaseHANA)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                App.MessageBox(ex.Message, 1, "Ok")
                correcto = False
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try
        Else
            OBJSCORE_HANA.LiberarObjetos(Orss1)
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' This DROP runs outside any Try. If it throws, the exception leaves this method and
            ' Verifica_Catalogo at once, skipping all later steps and leaving the progress form
            ' open.
            Str = Replace("DROP PROCEDURE ""BASEDATO"".""EXISTSTABLE""", "BASEDATO", Generales.BaseHANA)
            Orss1.DoQuery(Str)
            OBJSCORE_HANA.LiberarObjetos(Orss1)
            Try
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Str = Replace(My.Forms.frmVistasHANA.EXISTSTABLE.Text, "BASEDATO", Generales.BaseHANA)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                App.MessageBox(ex.Message, 1, "Ok")
                correcto = False
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' EXISTS_PROCEDURE is created first because every later step starts with DeleteObjectDB("SP",
    ''' ...), which calls it. Each step reports its own failure in a message box without stopping
    ''' the sequence.
    ''' </summary>
    Private Sub crea_proced_almacenados()
        crea_proced_EXISTS_PROCEDURE()
        crea_proced_SBO_SP_DELETE_ZCIN1()
        crea_proced_SP_CARGA_SDO_ZCIN1()
        crea_proced_SP_LIBRO_DIARIO()
        crea_proced_SP_LIBROMAYOR_MONEDA_LOCAL()
        crea_proced_SP_BALANCE_MONEDA_LOCAL()
        crea_proced_SP_AROPNFIL_ANALITICO()
        crea_proced_SP_AROPNFIL_ANALITICO_RUT()
        crea_proced_SP_AROPNFIL_HISTORICO()
        crea_proced_SP_LIBROMAYOR_MONEDA_SISTEMA()
        crea_proced_SP_BALANCE_MONEDA_SISTEMA()
        crea_proced_SP_GLANATRX_CUENTA_MAYOR()
        ' Created last among the procedures, just before Verifica_Catalogo runs ActualizarBranch,
        ' which fills @ZBPL1 with its own SQL instead of calling this procedure.
        crea_proced_SP_ACTUALIZA_BRANCH()
    End Sub

    ''' <summary>
    ''' Create-or-replace for SP_PROCEDIMIENTO_HANA from the PROC_HANA text. LIBRO_BOLETAS_Resumen
    ''' and ActualizarBranch pass it a whole SQL statement as its single string argument.
    ''' </summary>
    Public Sub crea_SP_PROCEDIMIENTO_HANA()
        Dim correcto As Boolean = True
        Str = "" & _
                "SELECT count(*) as ""A"" " & _
                "FROM ""SYS"".""PROCEDURES"" " & _
                "where ""SCHEMA_NAME""='" & Generales.BaseHANA & "' and ""PROCEDURE_NAME""='SP_PROCEDIMIENTO_HANA'"
        Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Orss1.DoQuery(Str)
        If Orss1.Fields.Item("A").Value = 0 Then
            Str = Replace(My.Forms.frmVistasHANA.PROC_HANA.Text, "BASEDATO", Generales.BaseHANA)
            Try
                OBJSCORE_HANA.LiberarObjetos(Orss1)
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                App.MessageBox(ex.Message, 1, "Ok")
                OBJSCORE_HANA.LiberarObjetos(Orss1)
                correcto = False
            End Try
        Else
            OBJSCORE_HANA.LiberarObjetos(Orss1)
            ' Dropped and recreated rather than kept, so a changed PROC_HANA text takes effect on
            ' the next run.
            Str = Replace("DROP PROCEDURE ""BASEDATO"".""SP_PROCEDIMIENTO_HANA""", "BASEDATO", Generales.BaseHANA)
            Try
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                App.MessageBox(ex.Message, 1, "Ok")
                correcto = False
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try
            Str = Replace(My.Forms.frmVistasHANA.PROC_HANA.Text, "BASEDATO", Generales.BaseHANA)
            Try
                OBJSCORE_HANA.LiberarObjetos(Orss1)
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                App.MessageBox(ex.Message, 1, "Ok")
                correcto = False
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Create-or-replace for EXISTS_PROCEDURE, which DeleteObjectDB calls for every "SP" drop. The
    ''' Else branch drops it with a literal DROP PROCEDURE statement, because going through
    ''' DeleteObjectDB would call EXISTS_PROCEDURE itself.
    ''' </summary>
    Public Sub crea_proced_EXISTS_PROCEDURE()
        Dim correcto As Boolean = True
        Str = "" & _
                "SELECT count(*) as ""A"" " & _
                "FROM ""SYS"".""PROCEDURES"" " & _
                "where ""SCHEMA_NAME""='" & Generales.BaseHANA & "' and ""PROCEDURE_NAME""='EXISTS_PROCEDURE'"
        Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Orss1.DoQuery(Str)
        If Orss1.Fields.Item("A").Value = 0 Then
            Str = Replace(My.Forms.frmVistasHANA.EXISTS_PROCEDURE.Text, "BASEDATO", Generales.BaseHANA)
            Try
                OBJSCORE_HANA.LiberarObjetos(Orss1)
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                App.MessageBox(ex.Message, 1, "Ok")
                correcto = False
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try
        Else
            OBJSCORE_HANA.LiberarObjetos(Orss1)
            Str = Replace("DROP PROCEDURE ""BASEDATO"".""EXISTS_PROCEDURE""", "BASEDATO", Generales.BaseHANA)
            Try
                OBJSCORE_HANA.LiberarObjetos(Orss1)
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                App.MessageBox(ex.Message, 1, "Ok")
                correcto = False
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try
            Str = Replace(My.Forms.frmVistasHANA.EXISTS_PROCEDURE.Text, "BASEDATO", Generales.BaseHANA)
            Try
                OBJSCORE_HANA.LiberarObjetos(Orss1)
                Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Orss1.DoQuery(Str)
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            Catch ex As Exception
                App.MessageBox(ex.Message, 1, "Ok")
                correcto = False
                OBJSCORE_HANA.LiberarObjetos(Orss1)
            End Try
        End If
    End Sub
    Public Sub crea_proced_SP_COMPROBANTES()
        Dim correcto As Boolean = True
        Dim Sp As String
        DeleteObjectDB("SP", "SBO_SP_COMPROBANTES")

        Sp = " CREATE  PROCEDURE """ & Generales.BaseHANA & """.""SBO_SP_COMPROBANTES"" " & vbNewLine &
             " (@Cuenta_Desde nvarchar(210), @Cuenta_Hasta nvarchar(210), " & vbNewLine &
             " @fecha_desde  nvarchar(12), @fecha_hasta  nvarchar(12), @Nro_dec int ) AS " & vbNewLine &
             " SELECT ""O"".""GroupMask AS tipo, ""O"".""AcctCode AS Account, " & vbNewLine &
             " ""O"".""FormatCode, ""O"".""AcctName, J.TransId, J.RefDate, " & vbNewLine &
             " CASE WHEN round(J.credit,@Nro_dec) < 0 THEN round(J.credit,@Nro_dec) * - 1 " & vbNewLine &
             "      ELSE CASE WHEN round(J.debit,@Nro_dec)  < 0 THEN 0 " & vbNewLine &
             "                ELSE round(J.debit,@Nro_dec) END END AS debit, " & vbNewLine &
             " CASE WHEN round(J.debit,@Nro_dec) < 0 THEN round(J.debit,@Nro_dec) * - 1 " & vbNewLine &
             "      ELSE CASE WHEN round(J.credit,@Nro_dec) < 0 THEN 0 " & vbNewLine &
             "           ELSE round(J.credit,@Nro_dec) END END AS credit, " & vbNewLine &
             " CASE WHEN round(J.SYScred, @Nro_dec) < 0 THEN round(J.SYScred, @Nro_dec) * - 1 " & vbNewLine &
             "      ELSE CASE WHEN round(J.SYSdeb, @Nro_dec) < 0 THEN 0 " & vbNewLine &
             "           ELSE round(J.SYSdeb, @Nro_dec) END END AS SYSdebit, " & vbNewLine &
             " CASE WHEN round(J.SYSdeb, @Nro_dec) < 0 THEN round(J.SYSdeb, @Nro_dec) * - 1 " & vbNewLine &
             "      ELSE CASE WHEN round(J.SYScred, @Nro_dec) < 0 THEN 0 " & vbNewLine &
             "                ELSE round(J.SYScred, @Nro_dec) END END AS SYScredit, " & vbNewLine &
             " J.LineMemo, J.Transtype FROM  db""O"".""JDT1 J INNER JOIN db""O"".""OACT O ON J.Account = ""O"".""AcctCode " & vbNewLine &
             " WHERE ((J.RefDate > @Fecha_desde and J.RefDate < @fecha_hasta ) " &
             " OR ( refdate = @fecha_hasta  and J.Transtype <> -3))" & vbNewLine &
             " AND ( formatCode BETWEEN @Cuenta_desde and  @Cuenta_hasta  )" & vbNewLine &
             " ORDER BY tipo, ""O"".""formatCode""  "

        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Sp)
            LiberarObjetos(Orss1)
        Catch dbex As OdbcException
            System.Windows.Forms.MessageBox.Show(dbex.Message)
            correcto = False
            LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            correcto = False
            LiberarObjetos(Orss1)
        End Try
    End Sub

    ''' <summary>
    ''' Procedure steps share this shape: DeleteObjectDB("SP", name), then the form text with
    ''' "BASEDATO" replaced by the schema. The name passed must be the procedure the text creates,
    ''' or the old one is not removed first. Failures show a Windows message box only and never
    ''' touch errores.
    ''' </summary>
    Public Sub crea_proced_SP_LIBRO_DIARIO()
        Dim correcto As Boolean = True
        Dim Sp As String
        DeleteObjectDB("SP", "SBO_SP_LIBRO_DIARIO")
        Sp = Replace(My.Forms.frmVistasHANA.SBO_SP_LIBRO_DIARIO.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Sp)
            LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            correcto = False
            LiberarObjetos(Orss1)
        End Try
    End Sub

    Public Sub crea_proced_SBO_SP_DELETE_ZCIN1()
        Dim correcto As Boolean = True
        Dim Sp As String
        Dim Error_SP As String = " Error en proc. SBO_SP_DELETE_ZCIN1"
        DeleteObjectDB("SP", "SBO_SP_DELETE_ZCIN1")
        Sp = Replace(My.Forms.frmVistasHANA.SBO_SP_DELETE_ZCIN1.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Sp)
            LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            correcto = False
            LiberarObjetos(Orss1)
        End Try
    End Sub

    Public Sub crea_proced_SP_CARGA_SDO_ZCIN1()
        Dim correcto As Boolean = True
        Dim Sp As String
        DeleteObjectDB("SP", "SBO_SP_CARGA_SDO_ZCIN1")
        Sp = Replace(My.Forms.frmVistasHANA.SBO_SP_CARGA_SDO_ZCIN1.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Sp)
            LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            correcto = False
            LiberarObjetos(Orss1)
        End Try
    End Sub

    Public Sub crea_proced_SP_AROPNFIL_ANALITICO()
        Dim correcto As Boolean = True
        Dim Sp As String
        DeleteObjectDB("SP", "SBO_SP_AROPNFIL_ANALITICO")
        Sp = Replace(My.Forms.frmVistasHANA.SBO_SP_AROPNFIL_ANALITICO.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Sp)
            LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            correcto = False
            LiberarObjetos(Orss1)
        End Try
    End Sub

    Public Sub crea_proced_SP_AROPNFIL_ANALITICO_RUT()
        Dim correcto As Boolean = True
        Dim Sp As String
        DeleteObjectDB("SP", "SBO_SP_AROPNFIL_ANALITICO_RUT")
        Sp = Replace(My.Forms.frmVistasHANA.SBO_SP_AROPNFIL_ANALITICO_RUT.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Sp)
            LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            correcto = False
            LiberarObjetos(Orss1)
        End Try
    End Sub

    ''' <summary>
    ''' Drops and recreates SBO_SP_LIBROMAYOR_LOCAL from the form text of the same name; the SISTEMA
    ''' variant below works the same way.
    ''' </summary>
    Public Sub crea_proced_SP_LIBROMAYOR_MONEDA_LOCAL()
        Dim correcto As Boolean = True
        Dim Sp As String

        DeleteObjectDB("SP", "SBO_SP_LIBROMAYOR_LOCAL")
        Sp = Replace(My.Forms.frmVistasHANA.SBO_SP_LIBROMAYOR_LOCAL.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Sp)
            LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            LiberarObjetos(Orss1)
            correcto = False
        End Try
    End Sub

    Public Sub crea_proced_SP_LIBROMAYOR_MONEDA_SISTEMA()
        Dim correcto As Boolean = True
        Dim Sp As String

        '------ libro mayor sistema -----
        DeleteObjectDB("SP", "SBO_SP_LIBROMAYOR_SISTEMA")
        Sp = Replace(My.Forms.frmVistasHANA.SBO_SP_LIBROMAYOR_SISTEMA.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Sp)
            LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            correcto = False
            LiberarObjetos(Orss1)
        End Try
    End Sub

    Public Sub crea_proced_SP_BALANCE_MONEDA_LOCAL()
        Dim correcto As Boolean = True
        Dim Sp As String

        DeleteObjectDB("SP", "SBO_SP_BALANCE_MONEDA_LOCAL")
        Sp = Replace(My.Forms.frmVistasHANA.SBO_SP_BALANCE_MONEDA_LOCAL.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Sp)
            LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            correcto = False
            LiberarObjetos(Orss1)
        End Try
    End Sub

    Public Sub crea_proced_SP_BALANCE_MONEDA_SISTEMA()
        Dim correcto As Boolean = True
        Dim Sp As String
        DeleteObjectDB("SP", "SBO_SP_BALANCE_MONEDA_SISTEMA")
        Sp = Replace(My.Forms.frmVistasHANA.SBO_SP_BALANCE_MONEDA_SISTEMA.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Sp)
            LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            correcto = False
            LiberarObjetos(Orss1)
        End Try
    End Sub

    Public Sub crea_proced_SP_GLANATRX_CUENTA_MAYOR()
        Dim correcto As Boolean = True
        Dim Sp As String
        DeleteObjectDB("SP", "SBO_SP_GLANATRX_CUENTA_MAYOR")
        Sp = Replace(My.Forms.frmVistasHANA.SBO_SP_GLANATRX_CUENTA_MAYOR.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Sp)
            LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            correcto = False
            LiberarObjetos(Orss1)
        End Try
    End Sub
    Public Sub crea_proced_SP_AROPNFIL_HISTORICO()
        Dim correcto As Boolean = True
        Dim Sp As String
        DeleteObjectDB("SP", "SBO_SP_AROPNFIL_HISTORICO")
        Sp = Replace(My.Forms.frmVistasHANA.SBO_SP_AROPNFIL_HISTORICO.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Sp)
            LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            correcto = False
            LiberarObjetos(Orss1)
        End Try
    End Sub
    Public Sub crea_proced_SP_ACTUALIZA_BRANCH()

        Dim correcto As Boolean = True
        Dim Sp As String
        DeleteObjectDB("SP", "SBO_SP_ACTUALIZA_BRANCH")
        Sp = Replace(My.Forms.frmVistasHANA.SBO_SP_ACTUALIZA_BRANCH.Text, "BASEDATO", Generales.BaseHANA)
        Try
            Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Orss1.DoQuery(Sp)
            LiberarObjetos(Orss1)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
            correcto = False
            LiberarObjetos(Orss1)
        End Try
    End Sub
    ''' <summary>
    ''' Drops a view or procedure by name by calling the schema's EXISTS_VIEW or EXISTS_PROCEDURE
    ''' with the object name and schema as string literals. Any Type other than "VIEW" or "SP" does
    ''' nothing. Name is placed inside single quotes without escaping, so it must not contain one.
    ''' Only a failed VIEW call sets errores, to 26.
    ''' </summary>
    Public Sub DeleteObjectDB(ByVal Type As String, ByVal Name As String)
        Dim cmd As New OdbcCommand
        ' The local Str hides the shared buffer, so SQL text that a caller holds in the field
        ' survives this call.
        Dim Str As String

        Select Case Type
            Case "VIEW"
                Try
                    Str = "Call """ & Generales.BaseHANA & """.EXISTS_VIEW ('" & Name & "', '" & Generales.BaseHANA & "')"
                    Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    Orss1.DoQuery(Str)
                    LiberarObjetos(Orss1)
                Catch ex As Exception
                    errores = 26
                    Eventos.App1.MessageBox("Borrar Vista Error:" & ex.Message, 1, "Ok")
                    LiberarObjetos(Orss1)
                End Try
            Case "SP"
                Try
                    ' A failure here shows a Windows message box only and is not recorded in
                    ' errores.
                    Str = "Call """ & Generales.BaseHANA & """.EXISTS_PROCEDURE ('" & Name & "', '" & Generales.BaseHANA & "')"
                    Orss1 = SAP1.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    Orss1.DoQuery(Str)
                    LiberarObjetos(Orss1)
                Catch ex As Exception
                    System.Windows.Forms.MessageBox.Show("Borrar Vista Error:" & ex.Message)
                    LiberarObjetos(Orss1)
                End Try
        End Select
    End Sub
End Class
