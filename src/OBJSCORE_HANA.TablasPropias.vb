Partial Public Class OBJSCORE_HANA

    ''' <summary>
    ''' Doubles every single quote, so a value placed between single quotes in the SQL below stays
    ''' one string literal; for example, O'Hara becomes O''Hara. Nothing is returned unchanged, and
    ''' VB concatenation then adds no text, so the column receives the empty literal ''.
    ''' </summary>
    Private Shared Function SqlLiteral(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    Public Function UpdateBodegas(Bodega As String, Kardex_fg As String, lvBod_fg As String) As Integer
        Dim SQLpB As String = "UPDATE """ & Generales.BaseHANA & """.""@ZWHS1"" SET ""U_KardexFg"" = '" & SqlLiteral(Kardex_fg) & "', ""U_LvBodFg"" = '" & SqlLiteral(lvBod_fg) & "' WHERE ""Code"" = '" & SqlLiteral(Bodega) & "'"

        ' oRss is a field shared by the query methods of this class. Each update puts a fresh
        ' recordset into it, and the Finally releases it whether or not DoQuery throws.
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(SQLpB)
        Finally
            Consultas.LiberarObjetos(oRss)
        End Try
        Return 1
    End Function

    Public Function GetZCON1() As DataTable
        Dim sql As String = "SELECT * FROM """ & Generales.BaseHANA & """.""@ZCON1"""

        Dim dataTable As New DataTable
        Try
            dataTable = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetZCON1")
        End Try
        Return dataTable
    End Function

    ''' <summary>
    ''' condicion is not used. The query returns at most one Code, taken from tax codes with rate 0
    ''' and U_Lc_fg 'Y'. When several rows match, the query sets no order among them.
    ''' </summary>
    Public Function GetZTAX(condicion As String) As DataTable
        Dim sql As String = "SELECT TOP 1 ""Code"" FROM """ & Generales.BaseHANA & """.""@ZTAX1"" WHERE ""U_Rate"" = 0 AND ""U_Lc_fg"" = 'Y' "

        Dim dataTable As New DataTable
        Try
            dataTable = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetZTAX")
        End Try
        Return dataTable
    End Function

    '-----------------------------------------------------------ZCLA-------------------------------------------------
    Public Function GetZCLA(condicion As String) As DataTable
        ' condicion is appended unchanged after WHERE, so callers pass a complete SQL predicate
        ' and quote their own literals. An empty string, or Nothing (which equals "" in VB), reads
        ' the whole table.
        Dim sql As String = "SELECT * FROM """ & Generales.BaseHANA & """.""@ZCLA1"" " & IIf(condicion = "", "", " WHERE " & condicion)

        Dim dataTable As New DataTable
        Try
            dataTable = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetZCLA")
        End Try
        Return dataTable
    End Function

    Public Function GetZCLA_Cambia_Name(condicion As String) As DataTable
        Dim sql As String = " SELECT a.""Code"", a.""Name"", a.""U_Libro"", a.""U_Clasif"", b.""Name"" AS OIDC_Name FROM """ & Generales.BaseHANA & """.""@ZCLA1"" a LEFT JOIN """ & Generales.BaseHANA & """.""OIDC""  b ON b.""Code"" = a.""Code"" WHERE a.""Name"" <> b.""Name"" "

        Dim dataTable As New DataTable
        Try
            dataTable = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetZCLA_Cambia_Name")
        End Try
        Return dataTable
    End Function

    Public Function UpdateZCLA(codigo As String, libro As String, orden As Integer) As Integer
        ' orden is an Integer written unquoted into U_Clasif, so it can carry no SQL text. libro
        ' and codigo go through SqlLiteral.
        Dim SQLpB As String = "UPDATE """ & Generales.BaseHANA & """.""@ZCLA1"" SET ""U_Libro"" = '" & SqlLiteral(libro) & "',""U_Clasif"" = " & orden & " WHERE ""Code"" = '" & SqlLiteral(codigo) & "'"

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(SQLpB)
        Finally
            Consultas.LiberarObjetos(oRss)
        End Try
        Return 1
    End Function

    '---------------------------------------------------------------------ZFOL-----------------------------
    Public Function GetZFOL(condicion As String) As DataTable
        ' Same filter contract as GetZCLA: condicion is raw SQL placed after WHERE, and an empty
        ' value reads the whole table.
        Dim sql As String = "SELECT * FROM """ & Generales.BaseHANA & """.""@ZFOL1"" " & IIf(condicion = "", "", " WHERE " & condicion)

        Dim dataTable As New DataTable
        Try
            dataTable = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetZFOLe")
        End Try
        Return dataTable
    End Function

    ''' <summary>
    ''' Rows are chosen by the pair U_Tipo and U_SerName, not by Code, so every row with that pair
    ''' is updated.
    ''' </summary>
    Public Function UpdatezZFOL(tipoDoc As String, SerieName As String, folio As String, bodega As String, Status As String) As Integer
        Dim SQLpB As String

        ' An empty or Nothing bodega leaves U_WhsCode as stored instead of blanking it. In that
        ' branch only the status and the folio prefix change.
        If bodega <> "" Then
            SQLpB = "UPDATE """ & Generales.BaseHANA & """.""@ZFOL1"" SET ""U_Status"" = '" & SqlLiteral(Status) & "', ""U_WhsCode"" = '" & SqlLiteral(bodega) & "', ""U_FolPref"" = '" & SqlLiteral(folio) & "' WHERE ""U_Tipo"" = '" & SqlLiteral(tipoDoc) & "' AND ""U_SerName"" = '" & SqlLiteral(SerieName) & "'"
        Else
            SQLpB = "UPDATE """ & Generales.BaseHANA & """.""@ZFOL1"" SET ""U_Status"" = '" & SqlLiteral(Status) & "', ""U_FolPref"" = '" & SqlLiteral(folio) & "' WHERE ""U_Tipo"" = '" & SqlLiteral(tipoDoc) & "' AND ""U_SerName"" = '" & SqlLiteral(SerieName) & "'"
        End If

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(SQLpB)
        Finally
            Consultas.LiberarObjetos(oRss)
        End Try
        Return 1
    End Function

    '-------------------------------------------Impuestos-------------------------------------------------------------------------
    Public Function GetTaxCodes(condicion As String) As DataTable
        Dim sql As String = "SELECT * FROM """ & Generales.BaseHANA & """.""@ZTAX1"" " & IIf(condicion = "", "", " WHERE " & condicion)
        ' ORDER BY is added after the optional WHERE, so condicion must be a bare predicate
        ' without its own ORDER BY.
        sql += " ORDER BY ""U_Lname"" "
        Dim dataTable As New DataTable
        Try
            dataTable = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetTaxCodes")
        End Try
        Return dataTable
    End Function

    Public Function GetTaxCode(code As String) As DataTable
        Dim sql As String = "SELECT * FROM """ & Generales.BaseHANA & """.""@ZTAX1"" WHERE ""Code"" = '" & SqlLiteral(code) & "'"
        Dim dataTable As New DataTable
        Try
            dataTable = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetTaxCode")
        End Try
        Return dataTable
    End Function

    ''' <summary>
    ''' Unlike the other updates in this file, errors are caught here. The result is 1 after DoQuery
    ''' succeeds and 0 after the message is shown.
    ''' </summary>
    Public Function UpdateTaxCodes(code As String, lc As String, lh As String, lv As String, lr As String, Lname As String, F3323 As String, Credito As String) As Integer
        Dim SQLpB As String

        Try
            SQLpB = "UPDATE """ & Generales.BaseHANA & """.""@ZTAX1"" SET ""U_Lc_fg"" = '" & SqlLiteral(lc) & "', ""U_Lv_fg"" = '" & SqlLiteral(lv) & "', ""U_Lh_fg"" = '" & SqlLiteral(lh) & "', ""U_Lr_fg"" = '" & SqlLiteral(lr) & "', ""U_Lname"" = '" & SqlLiteral(Lname) & "', ""U_F3323"" = '" & SqlLiteral(F3323) & "', ""U_Credito"" = '" & SqlLiteral(Credito) & "' WHERE ""Code"" = '" & SqlLiteral(code) & "'"

            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                oRss.DoQuery(SQLpB)
            Finally
                Consultas.LiberarObjetos(oRss)
            End Try
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  UpdateTaxCodes")
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' condicion is not used.
    ''' </summary>
    Public Function GetZFOL_Descrip(condicion As String) As DataTable
        ' The inner query keeps NNM1 series of object codes 13, 14 and 203, one row per
        ' ObjectCode, SeriesName, DocSubType, FolioPref and Series, and turns the code pair into a
        ' TIPO and a description. For example, ObjectCode 13 with DocSubType IB gives TIPO 6,
        ' Boleta, and any pair not listed gives 9, Sin Descripcion. The LEFT JOIN then looks up
        ' @ZFOL1 by TIPO and Series; a series with no entry shows '-' as its Code and U_Descrip.
        Dim sql As String = " SELECT N.*, IFNULL(Z.""Code"",'-') as ""Code"", IFNULL(Z.""U_Descrip"",'-') as ""U_Descrip"" FROM (SELECT (CASE WHEN N.""ObjectCode"" = '13' AND N.""DocSubType"" = '--' THEN '1' ELSE CASE WHEN N.""ObjectCode"" = '14' AND N.""DocSubType"" = '--' THEN '2' ELSE CASE WHEN N.""ObjectCode"" = '13' AND N.""DocSubType"" = 'DN' THEN '3' ELSE CASE WHEN N.""ObjectCode"" = '13' AND N.""DocSubType"" = 'IE' THEN '4' ELSE CASE WHEN N.""ObjectCode"" = '13' AND N.""DocSubType"" = 'IX' THEN '5' ELSE CASE WHEN N.""ObjectCode"" = '13' AND N.""DocSubType"" = 'IB' THEN '6' ELSE CASE WHEN N.""ObjectCode"" = '13' AND N.""DocSubType"" = 'EB' THEN '7' ELSE CASE WHEN N.""ObjectCode"" = '203' AND N.""DocSubType"" = '--' THEN '8' ELSE '9' END END END END END END END END) AS ""TIPO"", CASE WHEN N.""ObjectCode"" = '13' AND N.""DocSubType"" = '--' THEN 'Factura Nacional' ELSE CASE WHEN N.""ObjectCode"" = '14' AND N.""DocSubType"" = '--' THEN 'Nota Crédito'  ELSE CASE WHEN N.""ObjectCode"" = '13' AND N.""DocSubType"" = 'DN' THEN 'Nota Débito'  ELSE CASE WHEN N.""ObjectCode"" = '13' AND N.""DocSubType"" = 'IE' THEN 'Factura Exenta'  ELSE CASE WHEN N.""ObjectCode"" = '13' AND N.""DocSubType"" = 'IX' THEN 'Factura Exportación'  ELSE CASE WHEN N.""ObjectCode"" = '13' AND N.""DocSubType"" = 'IB' THEN 'Boleta'  ELSE CASE WHEN N.""ObjectCode"" = '13' AND N.""DocSubType"" = 'EB' THEN 'Boleta Exenta'  ELSE CASE WHEN N.""ObjectCode"" = '203' AND N.""DocSubType"" = '--' THEN 'Factura Anticipada'  ELSE 'Sin Descripcion'  END END END END END END END END AS ""Descripcion"",  N.""Series"" AS ""Series"", N.""ObjectCode"" AS ""ObjectCode"" FROM """ & Generales.BaseHANA & """.""NNM1"" N WHERE N.""ObjectCode"" = '13' OR N.""ObjectCode"" = '14' OR N.""ObjectCode"" = '203' GROUP BY  N.""ObjectCode"",N.""SeriesName"",N.""DocSubType"",N.""FolioPref"",N.""Series"" ) AS N LEFT JOIN """ & Generales.BaseHANA & """.""@ZFOL1"" Z ON Z.""U_Tipo"" = N.""TIPO"" AND Z.""U_Series"" = N.""Series"" "

        Dim dataTable As New DataTable
        Try
            dataTable = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetZFOL_Descrip")
        End Try
        Return dataTable
    End Function

    Public Function UpdatezZFOL_Descripcion(Descripcion As String, Codigo As String) As Integer
        Dim SQLpB As String = "UPDATE """ & Generales.BaseHANA & """.""@ZFOL1"" SET ""U_Descrip"" = '" & SqlLiteral(Descripcion) & "' WHERE ""Code"" = '" & SqlLiteral(Codigo) & "'"

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                oRss.DoQuery(SQLpB)
            Finally
                Consultas.LiberarObjetos(oRss)
            End Try
            Return 1
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return 0
        End Try
    End Function

End Class
