' Looks up tax metadata for the purchase and sales ledgers in a HANA database. Four functions
' query HANA's SYS.VIEW_COLUMNS catalog for the columns of the LIBRO_COMPRAS, LIBRO_VENTAS and _SY
' ledger views, leaving out the given VAT codes and the fixed ledger columns. Three subs read a
' rate, SII code or credit setting from the @ZTAX1 user table through a DI API recordset held in
' the shared oRss field. All queries take the schema from BaseHANA, and errors are shown to the
' user instead of being raised.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Data.SqlClient
Imports SAP_Libros_50.Eventos

Partial Public Class OBJSCORE_HANA


    ''' <summary>
    ''' Shows Msg in the client's message box with a single "Ok" button.
    ''' </summary>
    Private Sub despliega_mensaje(Msg As String)
        App.MessageBox(Msg, , "Ok")
    End Sub

#Region "COMBOS"


#End Region

    ''' <summary>
    ''' Returns the LIBRO_COMPRAS column names in view position order, minus the two VAT codes
    ''' passed in and the fixed ledger columns, so only the remaining tax columns are left. On a
    ''' query error the message is shown and an empty DataTable is returned, so callers see no rows
    ''' rather than an exception.
    ''' </summary>
    Public Function ExisteOtrosImpuestos3327(ByVal dtt As System.Data.DataTable, CodIva As String, CodIvaExe As String) As System.Data.DataTable
        Dim sQuery As String = ""
        Dim dtt2 As New System.Data.DataTable

        sQuery = " SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS""  WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND ""VIEW_NAME"" = 'LIBRO_COMPRAS' " &
          " AND ""COLUMN_NAME"" NOT IN  (" &
          "'" & Replace(CodIva, "'", "''") & "', '" & Replace(CodIvaExe, "'", "''") & "', 'TIPO', 'DOCUM', 'NUMERO' " &
          " , 'FECHA', 'RUT', 'DESCRIPCION', 'NETO' " &
          " , 'NO_AFECTO', 'TOTAL', 'FECHACON','CLASIF', 'DUMMY'" &
          ") " &
          " ORDER BY ""POSITION"" "
        Try
            dtt2 = DoQueryResultDT(sQuery)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " ExisteOtrosImpuestos3327")
        End Try
        Return dtt2
    End Function

    ''' <summary>
    ''' Same column listing for LIBRO_VENTAS; FOLIO is also excluded here but not in the purchase
    ''' listing.
    ''' </summary>
    Public Function ExisteOtrosImpuestos3328(ByVal dtt As System.Data.DataTable, CodIva As String, CodIvaExe As String) As System.Data.DataTable
        Dim sQuery As String = ""
        Dim dtt2 As New System.Data.DataTable

        sQuery = " SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS""  WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND ""VIEW_NAME"" = 'LIBRO_VENTAS' " &
          " AND ""COLUMN_NAME"" NOT IN  (" &
          "'" & Replace(CodIva, "'", "''") & "', '" & Replace(CodIvaExe, "'", "''") & "', 'TIPO', 'DOCUM', 'NUMERO' " &
          " , 'FECHA', 'RUT', 'DESCRIPCION', 'NETO' " &
          " , 'NO_AFECTO', 'TOTAL', 'FECHACON','CLASIF', 'DUMMY', 'FOLIO'" &
          ") " &
          " ORDER BY ""POSITION"" "

        Try
            dtt2 = DoQueryResultDT(sQuery)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " ExisteOtrosImpuestos3328")
        End Try
        Return dtt2
    End Function

    ''' <summary>
    ''' Same listing as the LIBRO_COMPRAS version, against the LIBRO_COMPRAS_SY view.
    ''' </summary>
    Public Function ExisteOtrosImpuestos3327_SY(ByVal dtt As System.Data.DataTable, CodIva As String, CodIvaExe As String) As System.Data.DataTable
        Dim sQuery As String = ""
        Dim dtt2 As New System.Data.DataTable

        sQuery = " SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS""  WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND ""VIEW_NAME"" = 'LIBRO_COMPRAS_SY' " &
          " AND ""COLUMN_NAME"" NOT IN  (" &
          "'" & Replace(CodIva, "'", "''") & "', '" & Replace(CodIvaExe, "'", "''") & "', 'TIPO', 'DOCUM', 'NUMERO' " &
          " , 'FECHA', 'RUT', 'DESCRIPCION', 'NETO' " &
          " , 'NO_AFECTO', 'TOTAL', 'FECHACON','CLASIF', 'DUMMY'" &
          ") " &
          " ORDER BY ""POSITION"" "

        Try
            dtt2 = DoQueryResultDT(sQuery)
        Catch ex As Exception
            MessageBox.Show(ex.Message + " ExisteOtrosImpuestos3327_SY(")
        End Try
        Return dtt2
    End Function

    ''' <summary>
    ''' Same listing as the LIBRO_VENTAS version, FOLIO exclusion included, against the
    ''' LIBRO_VENTAS_SY view.
    ''' </summary>
    Public Function ExisteOtrosImpuestos3328_SY(ByVal dtt As System.Data.DataTable, CodIva As String, CodIvaExe As String) As System.Data.DataTable
        Dim sQuery As String = ""
        Dim dtt2 As New System.Data.DataTable

        sQuery = " SELECT ""COLUMN_NAME"" FROM ""SYS"".""VIEW_COLUMNS""  WHERE ""SCHEMA_NAME"" = '" & BaseHANA & "' AND ""VIEW_NAME"" = 'LIBRO_VENTAS_SY' " &
          " AND ""COLUMN_NAME"" NOT IN  (" &
          "'" & Replace(CodIva, "'", "''") & "', '" & Replace(CodIvaExe, "'", "''") & "', 'TIPO', 'DOCUM', 'NUMERO' " &
          " , 'FECHA', 'RUT', 'DESCRIPCION', 'NETO' " &
          " , 'NO_AFECTO', 'TOTAL', 'FECHACON','CLASIF', 'DUMMY', 'FOLIO'" &
          ") " &
          " ORDER BY ""POSITION"" "

        Try
            dtt2 = DoQueryResultDT(sQuery)
        Catch ex As Exception
            MessageBox.Show(ex.Message + "  ExisteOtrosImpuestos3328_SY")
        End Try
        Return dtt2
    End Function

    Public Sub CodigoTasaOtrosImpuestos3327(ByVal Codigo As String, ByRef Tasa As Integer, ByRef CodigoSII As String)
        Dim Sql As String = ""

        ' IFNULL makes a missing rate come back as 0 and a missing code as an empty string.
        Sql = "SELECT IFNULL(""U_Rate"", 0) ""U_Rate"", IFNULL(U_F3323, '') ""U_F3323"" FROM """ & BaseHANA & """.""@ZTAX1"" WHERE ""U_Lc_fg"" = 'Y' AND ""U_Lname"" = '" & Replace(Codigo, "'", "''") & "'"

        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(Sql)

            If oRss.RecordCount > 0 Then
                ' The field value is converted to Integer when it is assigned to Tasa.
                Tasa = oRss.Fields.Item("U_Rate").Value
                CodigoSII = oRss.Fields.Item("U_F3323").Value
            End If

            ' oRss is a class-level field reused by every lookup, so it is released on both the
            ' success path and the error path.
            LiberarObjetos(oRss)
        Catch ex As Exception
            MessageBox.Show(ex.Message + "  CodigoTasaOtrosImpuestos3327")
            LiberarObjetos(oRss)
        End Try
    End Sub

    ''' <summary>
    ''' Same lookup as the purchase version, but it filters on the sales flag U_Lv_fg instead of
    ''' U_Lc_fg.
    ''' </summary>
    Public Sub CodigoTasaOtrosImpuestos3328(ByVal Codigo As String, ByRef Tasa As Integer, ByRef CodigoSII As String)
        Dim Sql As String = ""

        Sql = "SELECT IFNULL(""U_Rate"", 0) ""U_Rate"", IFNULL(U_F3323, '') ""U_F3323"" FROM """ & BaseHANA & """.""@ZTAX1"" WHERE ""U_Lv_fg"" = 'Y' AND ""U_Lname"" = '" & Replace(Codigo, "'", "''") & "'"

        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(Sql)

            If oRss.RecordCount > 0 Then
                Tasa = oRss.Fields.Item("U_Rate").Value
                CodigoSII = oRss.Fields.Item("U_F3323").Value
            End If

            LiberarObjetos(oRss)
        Catch ex As Exception
            MessageBox.Show(ex.Message + "  CodigoTasaOtrosImpuestos3328")
            LiberarObjetos(oRss)
        End Try
    End Sub

    ''' <summary>
    ''' Returns U_Credito for the purchase-flagged row matching Codigo. A null value comes back as
    ''' 0, and Credito is left unchanged when no row matches.
    ''' </summary>
    Public Sub OtrosImpuestosConCredito3327(ByVal Codigo As String, ByRef Credito As String)
        Dim Sql As String = ""

        Sql = "SELECT IFNULL(""U_Credito"", 0) ""U_Credito"" FROM """ & BaseHANA & """.""@ZTAX1"" WHERE ""U_Lc_fg"" = 'Y' AND ""U_Lname"" = '" & Replace(Codigo, "'", "''") & "'"
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(Sql)
            If oRss.RecordCount > 0 Then
                ' The recordset value is converted to String when it is assigned to Credito.
                Credito = oRss.Fields.Item("U_Credito").Value
            End If
            LiberarObjetos(oRss)
        Catch ex As Exception
            MessageBox.Show(ex.Message + "  trosImpuestosConCredito3327")
            LiberarObjetos(oRss)
        End Try
    End Sub

End Class
