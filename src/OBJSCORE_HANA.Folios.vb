Imports SAPbobsCOM
Imports System.Runtime.InteropServices.Marshal

Partial Public Class OBJSCORE_HANA

    Public Function GetSinFolios(ByVal Tipo As String, ByVal SoloSinDatos As Boolean, ByVal desde As String, ByVal hasta As String) As DataTable
        Dim sQuery As String
        Dim dtResultado As New DataTable
        Dim oTitu As DataTable
        Dim j As Integer

        oTitu = New DataTable
        oTitu = GetConfig("1")
        ' Every query needs the debit-note indicator from configuration "1". Without it the method
        ' stops and returns an empty table with no columns.
        If oTitu.Rows.Count = 0 Then
            MessageBox.Show("Configuración no encontrada", "Verifique ...", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return dtResultado
        End If

        ' Quotes are doubled so the indicator can sit inside the single-quoted SQL literals used
        ' by cases 2 and 6.
        Dim VInd_Ndeb As String = oTitu.Rows(0).Item("U_Ind_Ndeb").ToString.Replace("'", "''")

        ' The Tipo cases read ODPI for "1", OPCH for "2", "5" and "6", ODPO for "3" and ORPC for
        ' "4". Cases "1" and "3" both label their rows 'F.Ant'.
        Select Case Tipo
            Case "1"
                ' In case "1" a missing folio means only a null FolioPref or FolioNum. Here
                ' Indicator is not checked, unlike in cases 2 to 5.
                If SoloSinDatos Then
                    ' desde and hasta go into the SQL as written, with no quoting, so the caller
                    ' must pass them as date expressions HANA accepts. The VatSum/WTSum clause
                    ' keeps every combination except VatSum = 0 with WTSum <> 0. That combination
                    ' is the one case "5" selects.
                    sQuery = "SELECT 'F.Ant' AS ""TIPO"",O.""DocNum"" AS ""Docum"",O.""DocEntry"",O.""TaxDate"" AS ""FECHA"",O.""LicTradNum"" AS ""RUT"",O.""CardName"" AS ""Descripcion"",O.""DocTotal"" AS ""TOTAL"",O.""FolioPref"" AS PREFIJO,O.""FolioNum"" AS ""FOLIO"",O.""Indicator"" AS ""CLASIF"",Z.""Name"" AS CLA_DESC FROM """ & BaseHANA & """.""ODPI"" O LEFT JOIN """ & BaseHANA & """.""@ZCLA1"" Z ON O.""Indicator"" = Z.""Code"" WHERE (O.""ObjType"" = 203 AND ""DocSubType"" = '--' AND O.""Posted"" = 'Y') AND (O.""FolioPref"" IS NULL OR O.""FolioNum"" IS NULL) AND ((O.""VatSum"" = 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" <> 0))AND O.""TaxDate"" >= " & desde & " AND O.""TaxDate"" <= " & hasta & " ORDER BY O.""TaxDate"""
                Else
                    sQuery = "SELECT 'F.Ant' AS ""TIPO"",O.""DocNum"" AS ""Docum"",O.""DocEntry"",O.""TaxDate"" AS ""FECHA"",O.""LicTradNum"" AS ""RUT"",O.""CardName"" AS ""Descripcion"",O.""DocTotal"" AS ""TOTAL"",O.""FolioPref"" AS PREFIJO,O.""FolioNum"" AS ""FOLIO"",O.""Indicator"" AS ""CLASIF"",Z.""Name"" AS CLA_DESC FROM """ & BaseHANA & """.""ODPI"" O LEFT JOIN """ & BaseHANA & """.""@ZCLA1"" Z ON O.""Indicator"" = Z.""Code"" WHERE (O.""ObjType"" = 203 AND ""DocSubType"" = '--' AND O.""Posted"" = 'Y') AND ((O.""VatSum"" = 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" <> 0))AND O.""TaxDate"" >= " & desde & " AND O.""TaxDate"" <= " & hasta & " ORDER BY O.""TaxDate"""
                End If

            Case "2"
                If SoloSinDatos Then
                    ' These are purchase invoices that are not debit notes: Indicator differs from
                    ' the configured value or is null. For example, an OPCH row with VatSum 0 and
                    ' WTSum 120 is left out here and shows up only under Tipo "5".
                    sQuery = "SELECT 'Fact' AS ""TIPO"",O.""DocNum"" AS ""Docum"",O.""DocEntry"",O.""TaxDate"" AS ""FECHA"",O.""LicTradNum"" AS ""RUT"",O.""CardName"" AS ""Descripcion"",O.""DocTotal"" AS ""TOTAL"",O.""FolioPref"" AS PREFIJO,O.""FolioNum"" AS ""FOLIO"",O.""Indicator"" AS ""CLASIF"",Z.""Name"" AS CLA_DESC FROM """ & BaseHANA & """.""OPCH"" O LEFT JOIN """ & BaseHANA & """.""@ZCLA1"" Z ON O.""Indicator"" = Z.""Code"" WHERE (O.""Indicator"" IS NULL OR O.""FolioPref"" IS NULL OR O.""FolioNum"" IS NULL) AND (O.""ObjType"" = 18 AND ""DocSubType"" = '--' AND (O.""Indicator"" <> '" & VInd_Ndeb & "' OR O.""Indicator"" IS NULL)) AND ((O.""VatSum"" = 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" <> 0)) AND O.""TaxDate"" >= " & desde & " AND O.""TaxDate"" <= " & hasta & " ORDER BY O.""TaxDate"""
                Else
                    sQuery = "SELECT 'Fact' AS ""TIPO"",O.""DocNum"" AS ""Docum"",O.""DocEntry"",O.""TaxDate"" AS ""FECHA"",O.""LicTradNum"" AS ""RUT"",O.""CardName"" AS ""Descripcion"",O.""DocTotal"" AS ""TOTAL"",O.""FolioPref"" AS PREFIJO,O.""FolioNum"" AS ""FOLIO"",O.""Indicator"" AS ""CLASIF"",Z.""Name"" AS CLA_DESC FROM """ & BaseHANA & """.""OPCH"" O LEFT JOIN """ & BaseHANA & """.""@ZCLA1"" Z ON O.""Indicator"" = Z.""Code"" WHERE (O.""ObjType"" = 18 AND ""DocSubType"" = '--' AND (O.""Indicator"" <> '" & VInd_Ndeb & "' OR O.""Indicator"" IS NULL)) AND ((O.""VatSum"" = 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" <> 0)) AND O.""TaxDate"" >= " & desde & " AND O.""TaxDate"" <= " & hasta & " ORDER BY O.""TaxDate"""
                End If

            Case "3"
                If SoloSinDatos Then
                    ' Unlike case "1", this checks a null Indicator as well as the two folio
                    ' columns.
                    sQuery = "SELECT 'F.Ant' AS ""TIPO"",O.""DocNum"" AS ""Docum"",O.""DocEntry"",O.""TaxDate"" AS ""FECHA"",O.""LicTradNum"" AS ""RUT"",O.""CardName"" AS ""Descripcion"",O.""DocTotal"" AS ""TOTAL"",O.""FolioPref"" AS PREFIJO,O.""FolioNum"" AS ""FOLIO"",O.""Indicator"" AS ""CLASIF"",Z.""Name"" AS CLA_DESC FROM """ & BaseHANA & """.""ODPO"" O LEFT JOIN """ & BaseHANA & """.""@ZCLA1"" Z ON O.""Indicator"" = Z.""Code"" WHERE (O.""ObjType"" = 204 AND ""DocSubType"" = '--' AND O.""Posted"" = 'Y') AND (O.""Indicator"" IS NULL OR O.""FolioPref"" IS NULL OR O.""FolioNum"" IS NULL) AND ((O.""VatSum"" = 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" <> 0))AND O.""TaxDate"" >= " & desde & " AND O.""TaxDate"" <= " & hasta & " ORDER BY O.""TaxDate"""
                Else
                    sQuery = "SELECT 'F.Ant' AS ""TIPO"",O.""DocNum"" AS ""Docum"",O.""DocEntry"",O.""TaxDate"" AS ""FECHA"",O.""LicTradNum"" AS ""RUT"",O.""CardName"" AS ""Descripcion"",O.""DocTotal"" AS ""TOTAL"",O.""FolioPref"" AS PREFIJO,O.""FolioNum"" AS ""FOLIO"",O.""Indicator"" AS ""CLASIF"",Z.""Name"" AS CLA_DESC FROM """ & BaseHANA & """.""ODPO"" O LEFT JOIN """ & BaseHANA & """.""@ZCLA1"" Z ON O.""Indicator"" = Z.""Code"" WHERE (O.""ObjType"" = 204 AND ""DocSubType"" = '--' AND O.""Posted"" = 'Y') AND ((O.""VatSum"" = 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" <> 0))AND O.""TaxDate"" >= " & desde & " AND O.""TaxDate"" <= " & hasta & " ORDER BY O.""TaxDate"""
                End If

            Case "4"
                If SoloSinDatos Then
                    ' For credit notes FECHA shows DocDate, while the range filter and the
                    ' ordering still use TaxDate. So a row's displayed date can fall outside
                    ' desde..hasta.
                    sQuery = "SELECT 'N.Cred' AS ""TIPO"",O.""DocNum"" AS ""Docum"",O.""DocEntry"",O.""DocDate"" AS ""FECHA"",O.""LicTradNum"" AS ""RUT"",O.""CardName"" AS ""Descripcion"",O.""DocTotal"" AS ""TOTAL"",O.""FolioPref"" AS PREFIJO,O.""FolioNum"" AS ""FOLIO"",O.""Indicator"" AS ""CLASIF"",Z.""Name"" AS CLA_DESC FROM """ & BaseHANA & """.""ORPC"" O LEFT JOIN """ & BaseHANA & """.""@ZCLA1"" Z ON O.""Indicator"" = Z.""Code"" WHERE (O.""ObjType"" = 19 AND ""DocSubType"" = '--') AND (O.""Indicator"" IS NULL OR O.""FolioPref"" IS NULL OR O.""FolioNum"" IS NULL) AND ((O.""VatSum"" = 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" <> 0))AND O.""TaxDate"" >= " & desde & " AND O.""TaxDate"" <= " & hasta & " ORDER BY O.""TaxDate"""
                Else
                    sQuery = "SELECT 'N.Cred' AS ""TIPO"",O.""DocNum"" AS ""Docum"",O.""DocEntry"",O.""DocDate"" AS ""FECHA"",O.""LicTradNum"" AS ""RUT"",O.""CardName"" AS ""Descripcion"",O.""DocTotal"" AS ""TOTAL"",O.""FolioPref"" AS PREFIJO,O.""FolioNum"" AS ""FOLIO"",O.""Indicator"" AS ""CLASIF"",Z.""Name"" AS CLA_DESC FROM """ & BaseHANA & """.""ORPC"" O LEFT JOIN """ & BaseHANA & """.""@ZCLA1"" Z ON O.""Indicator"" = Z.""Code"" WHERE (O.""ObjType"" = 19 AND ""DocSubType"" = '--') AND ((O.""VatSum"" = 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" <> 0))AND O.""TaxDate"" >= " & desde & " AND O.""TaxDate"" <= " & hasta & " ORDER BY O.""TaxDate"""
                End If

            Case "5"

                If SoloSinDatos Then
                    ' 'Hon' rows are OPCH documents with no VAT but with withholding (VatSum = 0,
                    ' WTSum <> 0). Unlike case "2", this case applies no Indicator condition.
                    sQuery = "SELECT 'Hon' AS ""TIPO"",O.""DocNum"" AS ""Docum"",O.""DocEntry"",O.""TaxDate"" AS ""FECHA"",O.""LicTradNum"" AS ""RUT"",O.""CardName"" AS ""Descripcion"",O.""DocTotal"" AS ""TOTAL"",O.""FolioPref"" AS PREFIJO,O.""FolioNum"" AS ""FOLIO"",O.""Indicator"" AS ""CLASIF"",Z.""Name"" AS CLA_DESC FROM """ & BaseHANA & """.""OPCH"" O LEFT JOIN """ & BaseHANA & """.""@ZCLA1"" Z ON O.""Indicator"" = Z.""Code"" WHERE (O.""ObjType"" = 18 AND ""DocSubType"" = '--') AND (O.""Indicator"" IS NULL OR O.""FolioPref"" IS NULL OR O.""FolioNum"" IS NULL) AND (O.""VatSum"" = 0 AND O.""WTSum"" <> 0) AND O.""TaxDate"" >= " & desde & " AND O.""TaxDate"" <= " & hasta & " ORDER BY O.""TaxDate"""
                Else
                    sQuery = "SELECT 'Hon' AS ""TIPO"",O.""DocNum"" AS ""Docum"",O.""DocEntry"",O.""TaxDate"" AS ""FECHA"",O.""LicTradNum"" AS ""RUT"",O.""CardName"" AS ""Descripcion"",O.""DocTotal"" AS ""TOTAL"",O.""FolioPref"" AS PREFIJO,O.""FolioNum"" AS ""FOLIO"",O.""Indicator"" AS ""CLASIF"",Z.""Name"" AS CLA_DESC FROM """ & BaseHANA & """.""OPCH"" O LEFT JOIN """ & BaseHANA & """.""@ZCLA1"" Z ON O.""Indicator"" = Z.""Code"" WHERE (O.""ObjType"" = 18 AND ""DocSubType"" = '--') AND (O.""VatSum"" = 0 AND O.""WTSum"" <> 0) AND O.""TaxDate"" >= " & desde & " AND O.""TaxDate"" <= " & hasta & " ORDER BY O.""TaxDate"""
                End If

            Case "6"
                If SoloSinDatos Then
                    ' Debit notes are OPCH rows whose Indicator equals the configured value. The
                    ' missing-data test here covers only the folio prefix and number, because the
                    ' indicator is already known.
                    sQuery = "SELECT 'N.Deb' AS ""TIPO"",O.""DocNum"" AS ""Docum"",O.""DocEntry"",O.""TaxDate"" AS ""FECHA"",O.""LicTradNum"" AS ""RUT"",O.""CardName"" AS ""Descripcion"",O.""DocTotal"" AS ""TOTAL"",O.""FolioPref"" AS PREFIJO,O.""FolioNum"" AS ""FOLIO"",O.""Indicator"" AS ""CLASIF"",Z.""Name"" AS CLA_DESC FROM """ & BaseHANA & """.""OPCH"" O LEFT JOIN """ & BaseHANA & """.""@ZCLA1"" Z ON O.""Indicator"" = Z.""Code"" WHERE (O.""Indicator"" = '" & VInd_Ndeb & "' AND (O.""FolioPref"" IS NULL OR O.""FolioNum"" IS NULL)) AND (O.""ObjType"" = 18 AND ""DocSubType"" = '--') AND ((O.""VatSum"" = 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" <> 0)) AND O.""TaxDate"" >= " & desde & " AND O.""TaxDate"" <= " & hasta & " ORDER BY O.""TaxDate"""
                Else
                    sQuery = "SELECT 'N.Deb' AS ""TIPO"",O.""DocNum"" AS ""Docum"",O.""DocEntry"",O.""TaxDate"" AS ""FECHA"",O.""LicTradNum"" AS ""RUT"",O.""CardName"" AS ""Descripcion"",O.""DocTotal"" AS ""TOTAL"",O.""FolioPref"" AS PREFIJO,O.""FolioNum"" AS ""FOLIO"",O.""Indicator"" AS ""CLASIF"",Z.""Name"" AS CLA_DESC FROM """ & BaseHANA & """.""OPCH"" O LEFT JOIN """ & BaseHANA & """.""@ZCLA1"" Z ON O.""Indicator"" = Z.""Code"" WHERE (O.""Indicator"" = '" & VInd_Ndeb & "' AND O.""ObjType"" = 18 AND ""DocSubType"" = '--') AND ((O.""VatSum"" = 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" = 0) OR (O.""VatSum"" <> 0 AND O.""WTSum"" <> 0)) AND O.""TaxDate"" >= " & desde & " AND O.""TaxDate"" <= " & hasta & " ORDER BY O.""TaxDate"""

                End If
        End Select
        ' If the query fails, the error is shown and the empty DataTable created above is
        ' returned.
        Try
            dtResultado = DoQueryResultDT(sQuery)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetSinFolios")
        End Try
        Return dtResultado
    End Function

    ''' <summary>
    ''' Writes a folio prefix, folio number and indicator to one document. The Tipo meanings match
    ''' GetSinFolios. Returns 1 on success, 0 when the update fails, and -1 when "2", "4" or "5"
    ''' find no document for AbsEntry. For "1" and "3" it returns whatever UpdateOpchFolioNum
    ''' returns. Tipo "6" and any other value return 0 without updating anything.
    ''' </summary>
    Public Function UpdateFoliosConBO(ByVal Tipo As String, ByVal AbsEntry As Integer, ByVal Prefijo As String, ByVal Folio As Integer, ByVal Indicator As String) As Integer
        Dim Lret As Integer
        Dim Lerrcode As Integer
        Dim oDocuments As SAPbobsCOM.Documents
        Dim oCompany As SAPbobsCOM.Company = diCnn
        Dim i As Integer
        Dim sQuery As String

        ' Down-payment documents ("1" and "3") are updated by direct SQL plus a manual ADOC log
        ' row, not through a DI API document object.
        Select Case Tipo
            Case "1", "3"
                i = UpdateOpchFolioNum(Tipo, AbsEntry, Prefijo, Folio, Indicator)
        End Select

        ' Purchase invoices and honorarium rows share oPurchaseInvoices, and credit notes use
        ' oPurchaseCreditNotes. Other Tipo values never reach the block that uses oDocuments.
        Select Case Tipo
            Case "2", "5"
                oDocuments = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseInvoices)
            Case "4"
                oDocuments = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseCreditNotes)
        End Select

        Select Case Tipo
            Case "2", "4", "5"
                ' GetByKey loads the document by DocEntry, so the AbsEntry argument must be the
                ' DocEntry taken from GetSinFolios.
                If oDocuments.GetByKey(AbsEntry) Then
                    oDocuments.FolioNumber = Folio
                    oDocuments.FolioPrefixString = Prefijo
                    oDocuments.Indicator = Indicator
                    ' The DI API Update returns 0 on success and a nonzero error code otherwise.
                    ' The code maps this to 1 for success and 0 for failure.
                    Lret = oDocuments.Update()
                    LiberarObjetos(oDocuments)
                    ' The error code from Update is not returned or shown, so callers see only 0.
                    If Lret <> 0 Then
                        Lerrcode = 0
                        Return Lerrcode
                    Else
                        Lerrcode = 1
                        Return Lerrcode
                    End If
                Else
                    ' The COM object is released on both paths before returning, so no reference
                    ' to it stays open.
                    LiberarObjetos(oDocuments)
                    Lerrcode = -1
                    Return Lerrcode
                End If
            ' i was already set by the first Select for these Tipo values.
            Case "1", "3"
                Return i

        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Sets FolioPref and FolioNum, and Indicator when one is given, on an ODPI ("1") or ODPO ("3")
    ''' row by direct SQL, then adds an ADOC history row for it. Returns 1 when the UPDATE ran and 0
    ''' when it threw. The history result does not change this return value.
    ''' </summary>
    Public Function UpdateOpchFolioNum(ByVal tipo As String, ByVal DocEntry As Integer, ByVal Prefijo As String, ByVal folio As Integer, ByVal Indicator As String) As Integer
        Dim sQuery As String
        Dim lRetCode As Integer
        ' Only the SQL copies are escaped. Update_ADOC_log receives the raw values and escapes
        ' them itself, so quotes are not doubled twice.
        Dim prefijoSql As String = Replace(Prefijo, "'", "''")
        Dim indicatorSql As String = Replace(Indicator, "'", "''")
        ' An empty Indicator leaves the stored Indicator column unchanged instead of overwriting
        ' it with ''.
        If Indicator <> "" Then
            Select Case tipo
                Case "1"
                    sQuery = "UPDATE """ & BaseHANA & """.""ODPI"" SET ""FolioPref"" = '" & prefijoSql & "', ""FolioNum"" = " & folio & ",""Indicator"" = '" & indicatorSql & "' WHERE ""DocEntry"" = " & DocEntry
                Case "3"
                    sQuery = "UPDATE """ & BaseHANA & """.""ODPO"" SET ""FolioPref"" = '" & prefijoSql & "', ""FolioNum"" = " & folio & ",""Indicator"" = '" & indicatorSql & "' WHERE ""DocEntry"" = " & DocEntry
            End Select
        Else
            Select Case tipo
                Case "1"
                    sQuery = "UPDATE """ & BaseHANA & """.""ODPI"" SET ""FolioPref"" = '" & prefijoSql & "', ""FolioNum"" = " & folio & " WHERE ""DocEntry"" = " & DocEntry
                Case "3"
                    sQuery = "UPDATE """ & BaseHANA & """.""ODPO"" SET ""FolioPref"" = '" & prefijoSql & "', ""FolioNum"" = " & folio & " WHERE ""DocEntry"" = " & DocEntry
            End Select
        End If
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The inner Finally releases the recordset even when DoQuery throws. The exception
            ' then reaches the outer Catch, which shows it and returns 0.
            Try
                oRss.DoQuery(sQuery)
            Finally
                LiberarObjetos(oRss)
            End Try
            lRetCode = 1
            If lRetCode > 0 Then
                ' The log is written only after the UPDATE succeeds. Its return value is kept in
                ' iRet but never checked.
                Dim iRet As Integer = Update_ADOC_log(tipo, DocEntry, Prefijo, folio, Indicator)
                Return lRetCode
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & " UpdateOpchFolioNum")
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Records a folio change in the ADOC history table by copying the newest history row of the
    ''' document into a new row. The new row gets the next LogInstanc and the new DocEntry,
    ''' FolioPref, FolioNum and Indicator values. Returns 0 when any query fails. Otherwise it
    ''' returns -1 when Update_ADO1_Log returns 0, or that call's own result.
    ''' </summary>
    Public Function Update_ADOC_log(ByVal tipo As String, ByVal DocEntry As Integer, ByVal Prefijo As String, ByVal folio As Integer, ByVal Indicator As String) As Integer
        Dim sQuery As String
        Dim ds, dtC As DataTable
        Dim i As Integer
        Dim objType, LogInstanc As Integer
        Dim prefijoSql As String = Replace(Prefijo, "'", "''")
        Dim indicatorSql As String = Replace(Indicator, "'", "''")
        ds = New DataTable
        dtC = New DataTable

        ' Tipo "1" and "3" map to ObjType 203 and 204, the same values GetSinFolios filters on for
        ' ODPI and ODPO. With any other Tipo, objType stays 0.
        Select Case tipo
            Case "1"
                objType = 203
            Case "3"
                objType = 204
        End Select

        ' IFNULL makes LogInstanc 0 when the document has no history yet. In that case the copy
        ' query below finds a source row only if one with LogInstanc 0 exists.
        sQuery = " SELECT IFNULL(MAX(""LogInstanc""),0) as ""LogInstanc""  FROM """ & BaseHANA & """.""ADOC"" WHERE ""DocEntry"" = " & DocEntry & " And ""ObjType"" = " & objType
        Try
            oRss = diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sQuery)
            If oRss.RecordCount > 0 Then
                LogInstanc = CInt(oRss.Fields.Item("LogInstanc").Value)
            End If
            LiberarObjetos(oRss)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Update_ADOC_lo **  ")
            Return 0
        End Try

        ' Reading the ADOC column list from SYS.TABLE_COLUMNS in POSITION order lets the INSERT
        ' name every column explicitly. The column list and the SELECT list then line up by
        ' position.
        sQuery = "Select ""COLUMN_NAME"" FROM ""SYS"".""TABLE_COLUMNS"" WHERE ""SCHEMA_NAME"" = '" + BaseHANA + "' AND ""TABLE_NAME"" = 'ADOC' ORDER BY ""POSITION"""
        Dim oDt As New DataTable
        Try
            ds = DoQueryResultDT(sQuery)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Update_ADOC_lo ***")
            Return 0
        End Try

        ' The column list is closed with ") " on the last column. Each earlier column ends with a
        ' comma.
        sQuery = "INSERT INTO """ & BaseHANA & """.""ADOC"" ("
        For i = 0 To ds.Rows.Count - 1
            If i = ds.Rows.Count - 1 Then
                sQuery &= """" & ds.Rows(i)("Column_Name").ToString() & """) "
                Exit For
            End If
            sQuery &= """" & ds.Rows(i)("Column_Name").ToString() & """, "
        Next
        sQuery &= " SELECT "
        ' The last column takes the Exit For branch before the Select Case, so it is always copied
        ' unchanged, even if it is one of the replaced columns.
        For i = 0 To ds.Rows.Count - 1
            If i = ds.Rows.Count - 1 Then
                sQuery &= """" & ds.Rows(i)("Column_Name").ToString() & """ "
                Exit For
            End If

            ' For example, if the newest row has LogInstanc 3, the new row gets 4 and the new
            ' folio values. All other columns are copied from row 3 by quoting the column name in
            ' the SELECT.
            Select Case ds.Rows(i)("Column_Name").ToString()
                Case "LogInstanc"
                    sQuery &= LogInstanc + 1 & ", "
                Case "DocEntry"
                    sQuery &= DocEntry & ", "
                Case "FolioPref"
                    sQuery &= "'" & prefijoSql & "', "
                Case "FolioNum"
                    sQuery &= folio & ", "
                Case "Indicator"
                    sQuery &= "'" & indicatorSql & "', "
                Case Else
                    sQuery &= """" & ds.Rows(i)("Column_Name").ToString() & """, "
            End Select
        Next
        ' The source row is the current newest instance for this DocEntry and ObjType. It is
        ' selected by the LogInstanc value read before the insert.
        sQuery &= "FROM """ & BaseHANA & """.""ADOC"" WHERE ""DocEntry"" = " & DocEntry & " AND ""ObjType"" = " & objType & " AND ""LogInstanc"" = " & LogInstanc
        Try
            ds = DoQueryResultDT(sQuery)
            ' DoQueryResultDT runs the INSERT ... SELECT, and its table result is discarded.
            ' Update_ADO1_Log receives the LogInstanc from before the insert, not the new one.
            i = Update_ADO1_Log(objType, DocEntry, LogInstanc)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " Update_ADOC_lo 3 ***")
            Return 0
        End Try

        ' A 0 from Update_ADO1_Log becomes -1, so callers can tell it apart from the 0 that this
        ' method returns on query errors.
        If i = 0 Then
            Return -1
        Else
            Return i
        End If
    End Function

End Class
