' Runs SQL against the HANA schema named by BaseHANA through the SAPbobsCOM DI API, and returns
' single values, counts, flags or DataTables. The data covers account names, production-order
' component costs, @ZCIN1 cost rows, @ZFAC1 rows, RPD1 quantities and opening-entry years. The
' queries depend on shared state: the diCnn connection, the oRss recordset field that each method
' reassigns before use, the Branch filter, str_valid_for and ResultDt_XML. Table results go
' through DoQueryResultDT, which copies rows with ConvertRS2DT or returns an empty schema from
' CreaColumnas. Errors are shown in a message box and turned into default return values instead of
' being rethrown.
Imports System.Runtime.InteropServices
Imports SAP_Libros_50.Generales
Imports SAP_Libros_50.Eventos
Imports SAPbobsCOM
Imports System.IO
Imports System.Xml
Partial Public Class OBJSCORE_HANA

#Region "Consultas auxiliares"
    ''' <summary>
    ''' Looks up the name of one chart-of-accounts entry by its exact code.
    ''' </summary>
    Public Function GetCuenta_Nombre(ByVal AcctCode As String) As String
        oRss = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        Dim SQLString As String
        Dim str_reto As String
        ' Apostrophes are doubled so that a code such as A'1 becomes the literal 'A''1' and does
        ' not end the string early.
        SQLString = "SELECT ""AcctName"" FROM """ & BaseHANA & """.""OACT"" WHERE ""AcctCode"" = '" & Replace(AcctCode, "'", "''") & "'"
        Try
            oRss.DoQuery(SQLString)
            If oRss.RecordCount > 0 Then
                str_reto = oRss.Fields.Item("AcctName").Value
            Else
                ' A single space, not an empty string, stands for "not found" and for a failed
                ' query, so callers cannot tell the two apart.
                str_reto = " "
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & "   GetCuenta_Nombre ")
            str_reto = " "
        End Try
        ' Runs after both the success path and the catch path, so the recordset is passed on for
        ' release in either case.
        Consultas.LiberarObjetos(oRss)
        Return str_reto
    End Function
    ''' <summary>
    ''' Returns one row per component line of production order docum, with two unit costs chosen by
    ''' the company price system and the component's U_Origin.
    ''' </summary>
    Public Function GetdetProd_recursivo(ByVal docum As Integer, ByVal ano As Integer) As DataTable
        Dim SQLString As String
        Dim oDT_STR_EVAL As New DataTable
        ' Trace for Costo: if OADM.PriceSys is 'N' and the component has U_Origin 'L', the
        ' item-level OITM.AvgPrice is used; any other origin takes @ZCIN1.U_UnitCost for the item
        ' and year across all warehouses. If PriceSys is anything else, 'L' uses the OITW average
        ' price of the line's warehouse, and other origins use @ZCIN1 filtered by warehouse too.
        ' Costo_corr follows the same pattern with U_C_UntCst, except that 'L' always reads OITW.
        ' A missing cost becomes 0 through IFNULL.
        SQLString = " SELECT a.""DocEntry"", a.""DocNum"", a.""Series"", a.""ItemCode"", a.""PlannedQty"", a.""CmpltQty"", " & _
    " ""WOR1"".""ItemCode"" AS w1_ItemCode, ""WOR1"".""BaseQty"", ""WOR1"".""PlannedQty"" AS wor1_PlannedQty, ""WOR1"".""IssuedQty"", ""WOR1"".""wareHouse"", b.""U_Origin"", " & _
    " CASE (SELECT TOP 1 ""PriceSys"" FROM """ & BaseHANA & """.""OADM"") WHEN 'N'  THEN CASE b.""U_Origin"" WHEN 'L' THEN IFNULL(b.""AvgPrice"" ,0) ELSE IFNULL((SELECT ""@ZCIN1"".""U_UnitCost"" FROM """ & BaseHANA & """.""@ZCIN1"" WHERE ""U_ItemCode"" = ""WOR1"".""ItemCode"" AND ""U_Year"" = " & ano & "),0) END " & _
     " ELSE CASE b.""U_Origin"" WHEN 'L' THEN IFNULL((SELECT ""OITW"".""AvgPrice"" FROM """ & BaseHANA & """.""OITW"" WHERE ""OITW"".""ItemCode"" = ""WOR1"".""ItemCode"" AND ""OITW"".""WhsCode"" = ""WOR1"".""wareHouse"" ),0) " & _
     "  ELSE IFNULL((SELECT ""@ZCIN1"".""U_UnitCost"" FROM """ & BaseHANA & """.""@ZCIN1"" WHERE ""U_ItemCode"" = ""WOR1"".""ItemCode"" AND ""U_Wh"" = ""WOR1"".""wareHouse"" AND ""U_Year"" = " & ano & "),0) " & _
     " End " & _
     " END AS Costo, CASE (SELECT TOP 1 ""PriceSys"" FROM """ & BaseHANA & """.""OADM"") WHEN 'N' THEN CASE b.""U_Origin"" WHEN 'L' THEN " & _
     " IFNULL((SELECT ""OITW"".""AvgPrice"" FROM """ & BaseHANA & """.""OITW"" WHERE ""OITW"".""ItemCode"" = ""WOR1"".""ItemCode"" AND ""OITW"".""WhsCode"" = ""WOR1"".""wareHouse"" ),0) " & _
     " ELSE IFNULL((SELECT ""@ZCIN1"".""U_C_UntCst"" FROM """ & BaseHANA & """.""@ZCIN1"" WHERE ""U_ItemCode"" = ""WOR1"".""ItemCode"" AND ""U_Year"" = " & ano & "),0) END" & _
     " ELSE CASE b.""U_Origin"" WHEN 'L' THEN IFNULL((SELECT ""OITW"".""AvgPrice"" FROM """ & BaseHANA & """.""OITW"" WHERE ""OITW"".""ItemCode"" = ""WOR1"".""ItemCode"" AND ""OITW"".""WhsCode"" = ""WOR1"".""wareHouse"" ),0) " & _
     " ELSE IFNULL((SELECT ""@ZCIN1"".""U_C_UntCst"" FROM """ & BaseHANA & """.""@ZCIN1"" WHERE ""U_ItemCode"" = ""WOR1"".""ItemCode"" AND ""U_Wh"" = ""WOR1"".""wareHouse"" AND ""U_Year"" = " & ano & "),0) END " & _
     " END AS Costo_corr FROM """ & BaseHANA & """.""OWOR"" a " & _
     " INNER JOIN """ & BaseHANA & """.""WOR1"" ON a.""DocEntry"" = ""WOR1"".""DocEntry"" INNER JOIN """ & BaseHANA & """.""OITM"" b ON ""WOR1"".""ItemCode"" = b.""ItemCode"" " & _
     " WHERE a.""DocEntry"" = " & docum & ""

        ' DoQueryResultDT shows its own query errors and returns Nothing, so this method can
        ' return Nothing instead of the empty table created above.
        Try
            oDT_STR_EVAL = DoQueryResultDT(SQLString)
        Catch ex As Exception
            MessageBox.Show(ex.Message + "  GetdetProd_recursivo")
        End Try
        Return oDT_STR_EVAL
    End Function
    Public Function GetZCIN1_OITM_PT(ByVal codigo As String, ByVal Bodega As String, ByVal ano As Integer) As DataTable
        Dim SQLString As String
        Dim oDT_STR_EVAL As New DataTable
        Dim str_branch_where As String
        ' A Branch of "-1" means no branch filter; any other value is inserted unquoted, so it
        ' must be a numeric BPLId.
        If Branch <> "-1" Then
            str_branch_where = " AND  (a.""U_BPLId"" = " & Branch & " ) "
        Else
            str_branch_where = ""
        End If
        codigo = Replace(codigo, "'", "''")
        ' "Todas" and an empty string both mean every warehouse, so only the first query variant
        ' omits the U_Wh condition.
        If Bodega = "Todas" Then
            Bodega = ""
        End If
        If Bodega = "" Then
            SQLString = "SELECT a.* FROM """ & BaseHANA & """.""@ZCIN1"" a INNER JOIN """ & BaseHANA & """.""OITM"" b ON a.""U_ItemCode"" = b.""ItemCode"" WHERE a.""U_ItemCode"" = '" & codigo & "' AND a.""U_Year"" = " & ano & " AND a.""U_Status"" <> 'P' AND b.""U_Origin"" = 'P' " & str_branch_where
        Else
            SQLString = "SELECT a.* FROM """ & BaseHANA & """.""@ZCIN1"" a INNER JOIN """ & BaseHANA & """.""OITM"" b ON a.""U_ItemCode"" = b.""ItemCode"" WHERE a.""U_ItemCode"" = '" & codigo & "' AND a.""U_Year"" = " & ano & " AND a.""U_Wh"" = '" & Replace(Bodega, "'", "''") & "' AND a.""U_Status"" <> 'P' AND b.""U_Origin"" = 'P' " & str_branch_where

        End If
        Try
            oDT_STR_EVAL = DoQueryResultDT(SQLString)
        Catch ex As Exception
            MessageBox.Show(ex.Message + "  GetZCIN1_OITM_PT")
        End Try
        Return oDT_STR_EVAL
    End Function
    Public Function GetZCIN1_TIPO_COSTEO(ByVal ano As Integer, ByVal costoporbodega As Boolean) As DataTable
        Dim SQLString As String
        Dim oDT_STR_EVAL As New DataTable

        SQLString = "SELECT TOP 1 ""@ZCIN1"".* FROM """ & BaseHANA & """.""@ZCIN1"" INNER JOIN  """ & BaseHANA & """.""OITM"" ON ""@ZCIN1"".""U_ItemCode"" = ""OITM"".""ItemCode""  WHERE (""@ZCIN1"".""U_Qty"" > 0) "
        ' str_valid_for is appended between two fragments, and the next fragment starts with "AND"
        ' and no leading space, so str_valid_for must be empty or end in whitespace.
        SQLString &= str_valid_for
        ' A row qualifies only when the stored and corrected unit costs differ by at least 1 in
        ' either direction. For example, U_UnitCost 100.40 against U_C_UntCst 99.90 differs by
        ' 0.50 and is skipped, while 101.00 against 99.90 differs by 1.10 and is kept. Frozen
        ' items, origin 'L', a zero corrected cost and EvalSystem 'A' are also excluded.
        SQLString &= "AND (""OITM"".""frozenFor"" = 'N') AND (""@ZCIN1"".""U_UnitCost"" <> ROUND(""@ZCIN1"".""U_C_UntCst"",2)) AND (""@ZCIN1"".""U_C_UntCst"" <> 0 ) " & _
            " AND (""@ZCIN1"".""U_Origin"" <> 'L') AND (""@ZCIN1"".""U_Year"" = " & ano & ") AND ((""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") >= 1 OR (""@ZCIN1"".""U_UnitCost"" - ""@ZCIN1"".""U_C_UntCst"") <= -1) AND ""OITM"".""EvalSystem"" <> 'A'"
        Try
            oDT_STR_EVAL = DoQueryResultDT(SQLString)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetZCIN1_TIPO_COSTEO")
        End Try
        Return oDT_STR_EVAL
    End Function
#End Region
#Region "Eliminar Apertura"
    Public Function DeleteZFAC1(ByVal ano As Integer, ByVal moneda As String, ByVal situac As Integer, ByVal factor As Double) As Integer
        Dim SQLString As String, str_reto As Integer
        SQLString = "DELETE FROM """ & BaseHANA & """.""@ZFAC1"" WHERE ""U_moneda"" = '" & Replace(moneda, "'", "''") & "' AND ""U_ano"" = " & ano & " AND ""U_situac"" = " & situac
        oRss = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(SQLString)
            str_reto = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & " DeleteZFAC1")
            str_reto = 0
        End Try
        Consultas.LiberarObjetos(oRss)
        Return str_reto
    End Function
    Public Function ExisteZFAC1(ByVal ano As Integer, ByVal moneda As String, ByVal situac As Integer) As Integer
        Dim SQLString As String, str_reto As Integer
        SQLString = "SELECT COUNT(*) as ""Contador"" FROM """ & BaseHANA & """.""@ZFAC1"" WHERE ""U_moneda"" = '" & Replace(moneda, "'", "''") & "' AND ""U_ano"" = " & ano & " AND ""U_situac"" = " & situac

        Try
            oRss = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss.DoQuery(SQLString)
            ' COUNT(*) always yields one row, so the else branch is reached only if the recordset
            ' reports none.
            If oRss.RecordCount > 0 Then
                str_reto = oRss.Fields.Item("Contador").Value
            Else
                str_reto = 0
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & " ExisteZFAC1")
            str_reto = 0
        End Try
        Consultas.LiberarObjetos(oRss)
        Return str_reto
    End Function
    Public Function UpdateZCIN1_Imp(ByVal Year As Integer, ByVal codigo As String, ByVal bodega As String, ByVal costo_unitario As Double, ByVal Qty As Double, ByVal docum As Integer, ByVal BaseRef As Integer, ByVal situac As String, ByVal fecha_69 As String, ByVal Transtype As Integer) As Integer
        Dim SQLString As String, str_reto As Integer

        If Transtype <> 69 Then
            ' Doubles are turned to text and any comma becomes a dot, so 12,5 produced under a
            ' decimal-comma culture is sent as 12.5, as SQL expects.
            SQLString = "UPDATE """ & BaseHANA & """.""@ZCIN1"" SET ""U_F_Rcp_No"" = " & BaseRef & ", " & _
                          " ""U_CreatedByI"" = " & docum & ", " & _
                          " ""U_F_Qty"" = " & Qty.ToString.Replace(",", ".") & ", ""U_F_UntCst"" = " & costo_unitario.ToString.Replace(",", ".") & " , ""U_TrnsType_I"" = " & Transtype & " " & _
                          "WHERE ""U_ItemCode"" = '" & Replace(codigo, "'", "''") & "' AND ""U_Year"" = " & Year & " AND ""U_Wh"" = '" & Replace(bodega, "'", "''") & "' "
            If Branch <> "-1" Then
                SQLString = SQLString & " AND ""U_BPLId"" = " & Branch
            End If
        Else
            ' Transaction type 69 also sets U_F_Situac and U_F_date. fecha_69 is inserted as it
            ' stands, so the caller must pass a complete SQL date expression, quotes included.
            SQLString = " UPDATE """ & BaseHANA & """.""@ZCIN1"" SET ""U_F_Rcp_No"" = " & BaseRef & ", " & _
                         " ""U_CreatedByI"" = " & docum & ", " & _
                         " ""U_F_Qty"" = " & Qty.ToString.Replace(",", ".") & ", ""U_F_UntCst"" = " & costo_unitario.ToString.Replace(",", ".") & ", ""U_F_Situac"" = '" & Replace(situac, "'", "''") & "', ""U_F_date"" = " & fecha_69 & " , ""U_TrnsType_I"" = " & Transtype & " " & _
                         "WHERE ""U_ItemCode"" = '" & Replace(codigo, "'", "''") & "' AND ""U_Year"" = " & Year & " AND ""U_Wh"" = '" & Replace(bodega, "'", "''") & "' "
            If Branch <> "-1" Then
                SQLString = SQLString & " AND ""U_BPLId"" = " & Branch
            End If
        End If


        Try
            oRss = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss.DoQuery(SQLString)
            str_reto = 1
        Catch ex As Exception
            MessageBox.Show(ex.Message & " UpdateZCIN1_Imp")
            str_reto = 0
        End Try
        Consultas.LiberarObjetos(oRss)
        Return str_reto
    End Function
    ''' <summary>
    ''' Returns the RPD1 quantity of the item on the line whose base document matches Transtype and
    ''' CreatedBy; if several lines match, the first row read is used.
    ''' </summary>
    Function GET_RPD1_QTY(ByVal ItemCode As String, ByVal Transtype As Integer, ByVal CreatedBy As Integer) As Double
        Dim SQLString As String
        Dim str_reto As Decimal
        SQLString = "SELECT (""Quantity"") AS ""qty"" FROM """ & BaseHANA & """.""RPD1"" WHERE ""ItemCode"" = '" & Replace(ItemCode, "'", "''") & "' AND ""BaseType"" = " & Transtype & " AND ""BaseEntry"" = " & CreatedBy


        oRss = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(SQLString)
            If oRss.RecordCount > 0 Then
                str_reto = oRss.Fields.Item("qty").Value
            Else
                ' A missing line yields 1, not 0; after a query error the value stays at the
                ' Decimal default of 0.
                str_reto = 1
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GET_RPD1_QTY")
        End Try
        Consultas.LiberarObjetos(oRss)
        Return Convert.ToDouble(str_reto)
    End Function
    ''' <summary>
    ''' Reports whether COMPROBANTES holds any transaction of type -2 dated in the year taken from
    ''' fecha_inicio; a query error gives False.
    ''' </summary>
    Public Function Getapertura(ByVal fecha_inicio As String) As Boolean
        Dim SQLString As String
        Dim str_reto As Decimal
        Dim ano As Integer
        ' Mid is 1-based, so the four characters from position 4 are read: "03/2024" gives 2024.
        ' Val stops at the first non-digit, so "15/03/2024" would give 3.
        ano = Val(Mid(fecha_inicio, 4, 4))
        SQLString = "SELECT COUNT(*) as ""qty"" FROM """ & BaseHANA & """.""COMPROBANTES"" WHERE ""TransType"" = -2 AND YEAR(""RefDate"") = " & ano
        oRss = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(SQLString)
            If oRss.RecordCount > 0 Then
                str_reto = oRss.Fields.Item("qty").Value
            Else
                str_reto = 0
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  Getapertura")
        End Try
        Consultas.LiberarObjetos(oRss)
        If str_reto > 0 Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Returns the year of the most recent type -2 transaction, or 0 when there is none or the
    ''' query fails.
    ''' </summary>
    Public Function Getapertura_ult_año_con_apertura() As Integer
        Dim SQLString As String
        Dim str_reto As Decimal


        ' Sorting by RefDate descending with TOP 1 picks the latest date, and YEAR then reduces it
        ' to its year.
        SQLString = "SELECT TOP 1 YEAR(""RefDate"") as ""qty"" FROM """ & BaseHANA & """.""COMPROBANTES"" WHERE ""TransType"" = -2 ORDER BY ""RefDate"" DESC"
        Try
            oRss = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss.DoQuery(SQLString)
            If oRss.RecordCount > 0 Then
                str_reto = oRss.Fields.Item("qty").Value
            Else
                str_reto = 0
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  Getapertura_ult_año_con_apertura")
        End Try
        Consultas.LiberarObjetos(oRss)
        Return str_reto
    End Function
    ''' <summary>
    ''' Sums OINM_EXX.TransValue for one item and year over transaction types 18, 20 and 69, split
    ''' by type, base currency and the business partner's U_Tipo.
    ''' </summary>
    Function Gettotmixto_nuevo(ByVal Codigo As String, ByVal ano As Integer) As DataTable
        Dim SQLString As String
        Dim dt_TOT_MIXTO_NUEV As New DataTable

        ' The inner join to OCRD drops movements whose CardCode has no partner record. Grouping by
        ' ItemCode adds no rows, because only one item is selected.
        SQLString = " SELECT a.""TransType"", a.""BaseCurr"", SUM(a.""TransValue"") AS ""LineTotal"", b.""U_Tipo"" FROM """ & BaseHANA & """.""OINM_EXX"" a" & _
" INNER JOIN """ & BaseHANA & """.""OCRD"" b ON a.""CardCode"" = b.""CardCode"" " & _
" WHERE a.""ItemCode"" = '" & Replace(Codigo, "'", "''") & "' AND YEAR(a.""DocDate"") = " & ano & " AND a.""TransType"" IN (18,20,69) " & _
" GROUP BY a.""ItemCode"", a.""TransType"", a.""BaseCurr"", b.""U_Tipo"" "
        Try
            dt_TOT_MIXTO_NUEV = DoQueryResultDT(SQLString)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Gettotmixto_nuevo")
        End Try
        Return dt_TOT_MIXTO_NUEV
    End Function
#End Region

#Region "Configurar DataTable"
    ''' <summary>
    ''' Alternative to DoQueryResultDT that builds the table from the recordset's XML export and
    ''' sets ResultDt_XML to "Y" for shared code that checks which path was used.
    ''' </summary>
    Public Shared Function DoQueryResultDT1(ByVal QueryStr As String) As DataTable
        Dim results As DataSet
        Dim dt As DataTable
        ResultDt_XML = "Y"
        oRss = CType(diCnn.GetBusinessObject(BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        results = New DataSet

        Try
            oRss.DoQuery(QueryStr)
            If oRss.RecordCount > 0 Then
                ' The GetAsXML output is loaded into a DataSet, and the element named "row"
                ' becomes the table, so column types come from the XML reader rather than from the
                ' field types.
                results.ReadXml(New XmlTextReader(New System.IO.StringReader(oRss.GetAsXML)))
                dt = results.Tables("row")
            Else

                ' With no rows, a schema-only table is returned so callers can still address
                ' columns by name.
                dt = CreaColumnas(oRss)
            End If
        Catch ex As Exception
            Consultas.LiberarObjetos(oRss)
            MessageBox.Show(ex.ToString)
            Return Nothing
        End Try
        Consultas.LiberarObjetos(oRss)

        Return dt
    End Function
    ''' <summary>
    ''' Main query helper: sets ResultDt_XML to "N", runs the query on a fresh recordset and returns
    ''' a typed DataTable. After an error it shows the exception and returns Nothing.
    ''' </summary>
    Public Shared Function DoQueryResultDT(ByVal QueryStr As String) As DataTable
        ' Declared as Object, so the DoQuery and RecordCount calls below are late-bound.
        Dim rs As Object
        rs = diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
        ResultDt_XML = "N"
        Dim dt As DataTable

        Try
            rs.DoQuery(QueryStr)

            ' Rows are copied only when some exist; otherwise CreaColumnas returns the same
            ' columns with no rows.
            If rs.RecordCount > 0 Then
                dt = ConvertRS2DT(rs)
            Else
                dt = CreaColumnas(rs)
            End If
        Catch ex As Exception
            Consultas.LiberarObjetos(rs)
            MessageBox.Show(ex.ToString)
            Return Nothing
        End Try
        Consultas.LiberarObjetos(rs)

        Return dt
    End Function

    'Convert Recordset to DataTable
    Public Shared Function ConvertRS2DT(ByVal RS As SAPbobsCOM.Recordset) As DataTable
        Dim DT As DataTable
        Dim Column As DataColumn
        Dim Row As DataRow
        Dim FieldType As String

        ' Columns are created from the recordset fields first, then the rows are copied from the
        ' current position to EoF.
        DT = New DataTable
        Try
            'AÒadir columnas en el datatable; Aunque no haya registros da error
            For i As Integer = 0 To RS.Fields.Count - 1
                FieldType = "System."
                ' Maps DI field types to .NET types: db_Numeric to Decimal, db_Float to Double,
                ' db_Date to DateTime, and db_Alpha, db_Memo and any other type to String.
                Select Case RS.Fields.Item(i).Type
                    Case SAPbobsCOM.BoFieldTypes.db_Alpha
                        FieldType += "String"
                    Case SAPbobsCOM.BoFieldTypes.db_Date
                        FieldType += "DateTime"
                    Case SAPbobsCOM.BoFieldTypes.db_Float
                        FieldType += "Double"
                    Case SAPbobsCOM.BoFieldTypes.db_Memo
                        FieldType += "String"
                    Case SAPbobsCOM.BoFieldTypes.db_Numeric
                        FieldType += "Decimal"
                    Case Else
                        FieldType += "String"
                End Select

                Column = New DataColumn(RS.Fields.Item(i).Name, Type.GetType(FieldType))
                DT.Columns.Add(Column)

            Next


            ' DoQuery leaves the recordset on its first record, so this loop copies each remaining
            ' record by column name until EoF.
            While Not RS.EoF
                Row = DT.NewRow
                For i As Integer = 0 To RS.Fields.Count - 1
                    Row(RS.Fields.Item(i).Name) = RS.Fields.Item(i).Value
                Next
                DT.Rows.Add(Row)
                RS.MoveNext()
            End While

            Return DT
        Catch ex As Exception
            MsgBox(ex.ToString + vbLf & "Error converting SAP Recordset to DataTable", MsgBoxStyle.Exclamation)
            ' On a conversion error the recordset is passed on for release here, and Nothing is
            ' returned to the caller.
            Consultas.LiberarObjetos(RS)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds an empty DataTable whose columns match the recordset fields, using the same type
    ''' mapping as ConvertRS2DT. On error it returns Nothing and leaves the recordset to the caller.
    ''' </summary>
    Private Shared Function CreaColumnas(ByVal RS As SAPbobsCOM.Recordset) As DataTable
        Dim FieldType As String
        Dim DTResult As New DataTable
        Dim Column As DataColumn
        Dim Row As DataRow

        Try
            For i As Integer = 0 To RS.Fields.Count - 1
                FieldType = "System."
                Select Case RS.Fields.Item(i).Type
                    Case SAPbobsCOM.BoFieldTypes.db_Alpha
                        FieldType += "String"
                    Case SAPbobsCOM.BoFieldTypes.db_Date
                        FieldType += "DateTime"
                    Case SAPbobsCOM.BoFieldTypes.db_Float
                        FieldType += "Double"
                    Case SAPbobsCOM.BoFieldTypes.db_Memo
                        FieldType += "String"
                    Case SAPbobsCOM.BoFieldTypes.db_Numeric
                        FieldType += "Decimal"
                    Case Else
                        FieldType += "String"
                End Select

                Column = New DataColumn(RS.Fields.Item(i).Name, Type.GetType(FieldType))
                DTResult.Columns.Add(Column)

            Next

            Return DTResult
        Catch ex As Exception
            MsgBox(ex.ToString + vbLf & "Error crear columnas DataTable", MsgBoxStyle.Exclamation)
            Return Nothing
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Decrements the runtime-callable wrapper's COM reference count for the object, then forces a
    ''' garbage collection. Any exception is swallowed.
    ''' </summary>
    Public Shared Sub LiberarObjetos(ByVal oObject As Object)
        Try
            If Not oObject Is Nothing Then
                Marshal.ReleaseComObject(oObject)
            End If

            ' The parameter is ByVal, so this clears only the local copy; the caller's variable
            ' still refers to the released object.
            oObject = Nothing
            ' A full collection runs on every call, which adds a pause each time a recordset is
            ' released.
            GC.Collect()
        Catch
            oObject = Nothing
            GC.Collect()
        End Try
    End Sub
End Class
