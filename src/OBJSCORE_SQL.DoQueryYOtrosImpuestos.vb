Imports System.Data.SqlClient
Imports SAPbobsCOM

Partial Public Class OBJSCORE_SQL

#Region "Comunes"

#Region "Cosulta Select a Data Table"

    Public Shared Function DoQueryResultDT1(ByVal QueryStr As String) As DataTable
        ' Records in the shared Eventos.ResultDt_XML flag that the XML path is in use;
        ' DoQueryResultDT sets it to "N" instead.
        Eventos.ResultDt_XML = "Y"
        oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        Dim tabla As DataTable
        Dim DataSet1_elementos As New DataSet()
        Try
            oRss.DoQuery(QueryStr)
            If oRss.RecordCount > 0 Then
                ' The rows are read from the DataSet table named "row" that is built from the
                ' recordset's XML.
                DataSet1_elementos.ReadXml(New System.Xml.XmlTextReader(New System.IO.StringReader(oRss.GetAsXML)))
                tabla = DataSet1_elementos.Tables("row")
            Else
                ' An empty result still returns the columns, so callers can inspect Columns
                ' without checking for rows.
                tabla = CreaColumnas(oRss)
            End If
        Catch ex As Exception
            ' The recordset is released before returning Nothing, so callers must treat Nothing as
            ' a failed query.
            Consultas.LiberarObjetos(oRss)
            MessageBox.Show(ex.ToString)
            Return Nothing
        End Try
        ' The success path releases the shared recordset as well, so oRss is not reusable after
        ' this returns.
        Consultas.LiberarObjetos(oRss)
        Return tabla
    End Function

    Public Shared Function DoQueryResultDT(ByVal QueryStr As String) As DataTable
        Eventos.ResultDt_XML = "N"
        oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        ' This empty table is always replaced by one of the two branches.
        Dim tabla As New DataTable()

        Try
            oRss.DoQuery(QueryStr)
            If oRss.RecordCount > 0 Then
                ' ConvertRS2DT can itself return Nothing after showing a message, and that value
                ' is passed straight on to the caller.
                tabla = ConvertRS2DT(oRss, QueryStr)
            Else
                tabla = CreaColumnas(oRss)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            Consultas.LiberarObjetos(oRss)
            Return Nothing
        End Try
        Consultas.LiberarObjetos(oRss)
        Return tabla

    End Function

    ''' <summary>
    ''' Builds the columns from the recordset's field metadata, then copies rows from the current
    ''' cursor position until EoF. For example, a db_Float field becomes a System.Double column and
    ''' a db_Numeric field becomes System.Decimal. Unlisted field types fall to String. Any
    ''' exception is shown together with the query text, and the function then returns Nothing.
    ''' </summary>
    Public Shared Function ConvertRS2DT(ByVal RS As SAPbobsCOM.Recordset, ByVal querystr As String) As DataTable
        Dim Tabla As New DataTable()

        Dim Columna As DataColumn
        Dim Renglon As DataRow
        Try
            Dim Ncampos As Integer
            Dim i As Integer
            Ncampos = RS.Fields.Count - 1
            For i = 0 To Ncampos
                Dim tipo As String = "System."
                Select Case RS.Fields.Item(i).Type
                    Case BoFieldTypes.db_Alpha 'Enumeracion de Tipo de Campos segun SDK, consultar.
                        tipo += "String"
                    Case BoFieldTypes.db_Date
                        tipo += "DateTime"
                    Case BoFieldTypes.db_Float
                        tipo += "Double"
                    Case BoFieldTypes.db_Memo
                        tipo += "String"
                    Case BoFieldTypes.db_Numeric
                        tipo += "Decimal"
                    Case Else
                        tipo += "String"
                End Select
                ' The type name resolves because all the mapped types are core System types.
                Columna = New DataColumn(RS.Fields.Item(i).Name, Type.GetType(tipo))
                Tabla.Columns.Add(Columna)
            Next i
            ' After DoQuery the cursor is on the first record; this loop leaves the recordset at
            ' EoF.
            While Not RS.EoF
                Renglon = Tabla.NewRow()
                For i = 0 To RS.Fields.Count - 1
                    ' Values are matched by field name, so two fields with the same name would
                    ' already have made Columns.Add throw into the Catch.
                    Renglon(RS.Fields.Item(i).Name) = RS.Fields.Item(i).Value 'RellenaRenglon
                Next i
                Tabla.Rows.Add(Renglon)
                RS.MoveNext()
            End While

            Return Tabla

        Catch ex As Exception
            MsgBox(ex.ToString & vbLf & " " & querystr & " Error converting SAP Recordset to DataTable", MsgBoxStyle.Exclamation)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same type mapping as ConvertRS2DT but adds no rows and never moves the cursor,
    ''' which suits a result with zero records.
    ''' </summary>
    Private Shared Function CreaColumnas(ByVal RS As SAPbobsCOM.Recordset) As DataTable
        Dim Tabla As New DataTable()
        Dim Columna As DataColumn
        Dim Renglon As DataRow

        Try
            Dim Ncampos As Integer
            Dim i As Integer
            Ncampos = RS.Fields.Count - 1
            For i = 0 To Ncampos
                Dim tipo As String = "System."
                Select Case RS.Fields.Item(i).Type
                    Case BoFieldTypes.db_Alpha 'Enumeracion de Tipo de Campos segun SDK, consultar.
                        tipo += "String"
                    Case BoFieldTypes.db_Date
                        tipo += "DateTime"
                    Case BoFieldTypes.db_Float
                        tipo += "Double"
                    Case BoFieldTypes.db_Memo
                        tipo += "String"
                    Case BoFieldTypes.db_Numeric
                        tipo += "Decimal"
                    Case Else
                        tipo += "String"
                End Select
                Columna = New DataColumn(RS.Fields.Item(i).Name, Type.GetType(tipo))
                Tabla.Columns.Add(Columna)
            Next i
            Return Tabla

        Catch ex As Exception
            MsgBox(ex.ToString & vbLf & "Error crear columnas DataTable", MsgBoxStyle.Exclamation)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns a one-column table (Column_NAme) listing the libro_compras columns that are neither
    ''' fixed columns nor the two given VAT codes, in table order. For example, if the table holds
    ''' IVA and ILA beyond the fixed set and CodIva is "IVA", the result has one row, ILA. Single
    ''' quotes are doubled, so O'X becomes 'O''X' inside the literal.
    ''' </summary>
    Public Function ExisteOtrosImpuestos3327(ByVal dtt As DataTable, ByVal CodIva As String, ByVal CodIvaExe As String) As DataTable
        Dim sQuery As String = ""

        sQuery = " select Column_NAme from information_schema.columns " _
                     & " where TABLE_NAME = 'libro_compras'  " _
                     & " and column_name not in  ('" & Replace(CodIva, "'", "''") & "', '" & Replace(CodIvaExe, "'", "''") & "', 'TIPO', 'DOCUM', 'NUMERO'  , 'FECHA', 'RUT', 'DESCRIPCION', 'NETO' " _
                     & " , 'NO_AFECTO', 'TOTAL', 'FECHACON','CLASIF', 'DUMMY') " _
                     & " order by ORDINAL_POSITION  "

        Dim Tbl As New DataTable
        Try
            ' DoQueryResultDT catches its own errors, so a failed query yields Nothing here rather
            ' than reaching this Catch.
            Tbl = DoQueryResultDT(sQuery)
        Catch ex As Exception
            Windows.Forms.MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return Tbl

    End Function

    ''' <summary>
    ''' Works like ExisteOtrosImpuestos3327 but reads LIBRO_VENTAS and also excludes FOLIO.
    ''' </summary>
    Public Function ExisteOtrosImpuestos3328(ByVal dtt As DataTable, ByVal CodIva As String, ByVal CodIvaExe As String) As DataTable
        Dim sQuery As String = ""

        sQuery = " select Column_NAme from information_schema.columns " _
                     & " where TABLE_NAME = 'LIBRO_VENTAS'  " _
                     & " and column_name not in  ('" & Replace(CodIva, "'", "''") & "', '" & Replace(CodIvaExe, "'", "''") & "', 'TIPO', 'DOCUM', 'NUMERO'  , 'FECHA', 'RUT', 'DESCRIPCION', 'NETO' " _
                     & " , 'NO_AFECTO', 'TOTAL', 'FECHACON','CLASIF', 'DUMMY', 'FOLIO') " _
                     & " order by ORDINAL_POSITION  "

        Dim Tbl As New DataTable
        Try
            Tbl = DoQueryResultDT(sQuery)
        Catch ex As Exception
            Windows.Forms.MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return Tbl

    End Function

#End Region
    ''' <summary>
    ''' Works like ExisteOtrosImpuestos3327 with the same exclusions, but reads libro_compras_SY.
    ''' </summary>
    Public Function ExisteOtrosImpuestos3327_SY(ByVal dtt As DataTable, ByVal CodIva As String, ByVal CodIvaExe As String) As DataTable
        Dim sQuery As String = ""

        sQuery = " select Column_NAme from information_schema.columns " _
                     & " where TABLE_NAME = 'libro_compras_SY'  " _
                     & " and column_name not in  ('" & Replace(CodIva, "'", "''") & "', '" & Replace(CodIvaExe, "'", "''") & "', 'TIPO', 'DOCUM', 'NUMERO'  , 'FECHA', 'RUT', 'DESCRIPCION', 'NETO' " _
                     & " , 'NO_AFECTO', 'TOTAL', 'FECHACON','CLASIF', 'DUMMY') " _
                     & " order by ORDINAL_POSITION  "

        Dim Tbl As New DataTable
        Try
            Tbl = DoQueryResultDT(sQuery)
        Catch ex As Exception
            Windows.Forms.MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return Tbl

    End Function

    ''' <summary>
    ''' Works like ExisteOtrosImpuestos3328 with FOLIO excluded, but reads LIBRO_VENTAS_SY.
    ''' </summary>
    Public Function ExisteOtrosImpuestos3328_SY(ByVal dtt As DataTable, ByVal CodIva As String, ByVal CodIvaExe As String) As DataTable
        Dim sQuery As String = ""

        sQuery = " select Column_NAme from information_schema.columns " _
                     & " where TABLE_NAME = 'LIBRO_VENTAS_SY'  " _
                     & " and column_name not in  ('" & Replace(CodIva, "'", "''") & "', '" & Replace(CodIvaExe, "'", "''") & "', 'TIPO', 'DOCUM', 'NUMERO'  , 'FECHA', 'RUT', 'DESCRIPCION', 'NETO' " _
                     & " , 'NO_AFECTO', 'TOTAL', 'FECHACON','CLASIF', 'DUMMY', 'FOLIO') " _
                     & " order by ORDINAL_POSITION  "

        Dim Tbl As New DataTable
        Try
            Tbl = DoQueryResultDT(sQuery)
        Catch ex As Exception
            Windows.Forms.MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return Tbl

    End Function


    Public Sub CodigoTasaOtrosImpuestos3327(ByVal Codigo As String, ByRef Tasa As Integer, ByRef CodigoSII As String)

        Dim Sql As String = ""
        Sql = " select ISNULL(u_rate, 0) u_rate, isnull(U_f3323, '') U_f3323 from dbo.[@ZTAX1]  " _
                   & " where U_Lc_fg = 'Y' and U_Lname = '" & Replace(Codigo, "'", "''") & "' "

        Try
            oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss.DoQuery(Sql)
            If oRss.RecordCount > 0 Then
                ' CInt rounds a fractional rate to the nearest even integer on ties, so 2.5 gives
                ' 2 and 19.5 gives 20.
                Tasa = CInt(oRss.Fields.Item("U_Rate").Value)
                CodigoSII = CStr(oRss.Fields.Item("U_F3323").Value)
            End If

            ' Released inside the Try, so the Catch must release it as well when DoQuery or a
            ' conversion throws.
            Consultas.LiberarObjetos(oRss)
        Catch ex As Exception
            MessageBox.Show(ex.Message + "  CodigoTasaOtrosImpuestos3327")
            Consultas.LiberarObjetos(oRss)
            Return
        End Try

    End Sub

    ''' <summary>
    ''' Works like CodigoTasaOtrosImpuestos3327 but selects rows flagged U_Lv_fg = 'Y'.
    ''' </summary>
    Public Sub CodigoTasaOtrosImpuestos3328(ByVal Codigo As String, ByRef Tasa As Integer, ByRef CodigoSII As String)

        Dim Sql As String = ""
        Sql = " select ISNULL(u_rate, 0) U_Rate, isnull(U_f3323, '') U_F3323 from dbo.[@ZTAX1]  " _
                   & " where U_Lv_fg = 'Y' and U_Lname = '" & Replace(Codigo, "'", "''") & "' "

        Try
            oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss.DoQuery(Sql)
            If oRss.RecordCount > 0 Then
                Tasa = CInt(oRss.Fields.Item("U_Rate").Value)
                CodigoSII = CStr(oRss.Fields.Item("U_F3323").Value)
            End If

            Consultas.LiberarObjetos(oRss)
        Catch ex As Exception
            MessageBox.Show(ex.Message + "  CodigoTasaOtrosImpuestos3328")
            Consultas.LiberarObjetos(oRss)
            Return
        End Try

    End Sub

    ''' <summary>
    ''' Sets Credito to the U_Credito value of the matching U_Lc_fg row, or to "N" when that column
    ''' is null. When no row matches, Credito is left unchanged.
    ''' </summary>
    Public Sub OtrosImpuestosConCredito3327(ByVal Codigo As String, ByRef Credito As String)

        Dim Sql As String = ""
        Dim Cadena As String = ""

        Sql = " select isnull(U_Credito, 'N') U_Credito from dbo.[@ZTAX1]  " _
                   & " where U_Lc_fg = 'Y' and U_Lname = '" & Replace(Codigo, "'", "''") & "' "

        Try
            oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss.DoQuery(Sql)
            If oRss.RecordCount > 0 Then
                Credito = CStr(oRss.Fields.Item("U_Credito").Value)

            End If

            ' The recordset is released on the success path here; the Catch releases it on
            ' failure.
            Consultas.LiberarObjetos(oRss)
        Catch ex As Exception
            MessageBox.Show(ex.Message + "  trosImpuestosConCredito3327")
            Consultas.LiberarObjetos(oRss)
            Return
        End Try
    End Sub


#End Region

End Class
