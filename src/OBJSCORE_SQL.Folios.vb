Imports SAPbobsCOM
Imports System.Data.SqlClient

Partial Public Class OBJSCORE_SQL

    ''' <summary>
    ''' Finds purchase documents in a date range and writes folio prefix, folio number and indicator
    ''' back onto one document. GetSinFolios builds one of six queries from Tipo and returns the
    ''' rows through DoQueryResultDT. UpdateFoliosConBO sends types 2, 4 and 5 through a DI API
    ''' document object. Types 1 and 3 go to UpdateOpchFolioNum, which updates the table by SQL and
    ''' then calls Update_ADOC_log, which calls Update_ADO1_Log: each adds a new log instance
    ''' holding the new values. Every SQL step reuses the class-level oRss recordset and releases it
    ''' afterwards, so these calls must not overlap.
    ''' </summary>
    Public Function GetSinFolios(Tipo As String, SoloSinDatos As Boolean, desde As String, hasta As String) As System.Data.DataTable
        Dim q As String
        Dim DtSinfolio As New DataTable
        Dim i As Integer
        Dim DtConfig As New DataTable
        ' Without a configuration row the method stops here and returns an empty table with no
        ' columns. Only the first configuration row is read below.
        DtConfig = GetConfig("1")
        If DtConfig.Rows.Count = 0 Then
            MessageBox.Show("Configuración no encontrada", "Verifique ...", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return DtSinfolio

        End If

        ' This indicator marks an OPCH invoice as a debit note. Type 2 keeps rows whose Indicator
        ' differs from it or is null, and type 6 keeps only rows that carry it.
        Dim VInd_Ndeb As String = DtConfig.Rows(0).Item("U_Ind_Ndeb").ToString
        ' Tipo picks the source: 1 is ODPI/203, 2, 5 and 6 are OPCH/18, 3 is ODPO/204 and 4 is
        ' ORPC/19. SoloSinDatos keeps only rows with a null FolioPref or FolioNum. Types 2 to 5
        ' also keep rows with a null Indicator, while type 1 does not check Indicator and type 6
        ' requires it.
        Select Case Tipo
            Case "1" ' Facturas Proveedor Anticipadas o de Inversión
                If SoloSinDatos = True Then
                    ' desde and hasta are placed into the SQL as given, with no quoting added, so
                    ' they must already be valid expressions to compare with TaxDate. The three
                    ' OR'd VatSum/WTSum pairs allow every case except VatSum = 0 with WTSum <> 0,
                    ' and that case is exactly what type 5 selects.
                    q = "SELECT 'F.Ant'  AS TIPO,O.Docnum AS DOCUM,O.Docentry,O.TaxDate AS FECHA,O.LicTradNum AS RUT,O.CardName AS DESCRIPCION,O.DocTotal AS TOTAL,O.FolioPref AS PREFIJO,O.FolioNum AS FOLIO,O.Indicator AS CLASIF,Z.Name AS CLA_DESC FROM ODPI O LEFT JOIN [@ZCLA1] Z ON O.Indicator = Z.Code WHERE (O.Objtype = 203 and DocSubType = '--' and O.Posted = 'Y') and (O.FolioPref IS NULL OR O.FolioNum IS NULL) AND ((O.Vatsum = 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum <> 0))AND O.Taxdate >= " & desde & " and O.Taxdate <= " & hasta & " ORDER BY O.Taxdate"
                Else
                    q = "SELECT 'F.Ant'  AS TIPO,O.Docnum AS DOCUM,O.Docentry,O.TaxDate AS FECHA,O.LicTradNum AS RUT,O.CardName AS DESCRIPCION,O.DocTotal AS TOTAL,O.FolioPref AS PREFIJO,O.FolioNum AS FOLIO,O.Indicator AS CLASIF,Z.Name AS CLA_DESC FROM ODPI O LEFT JOIN [@ZCLA1] Z ON O.Indicator = Z.Code WHERE (O.Objtype = 203 and DocSubType = '--' and O.Posted = 'Y')  AND ((O.Vatsum = 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum <> 0))AND O.Taxdate >= " & desde & " and O.Taxdate <= " & hasta & " ORDER BY O.Taxdate"
                End If
            Case "2" 'Facturas de Proveedores
                If SoloSinDatos = True Then
                    q = "SELECT 'Fact'  AS TIPO,O.Docnum AS DOCUM,O.Docentry,O.TaxDate AS FECHA,O.LicTradNum AS RUT,O.CardName AS DESCRIPCION,O.DocTotal AS TOTAL,O.FolioPref AS PREFIJO,O.FolioNum AS FOLIO,O.Indicator AS CLASIF,Z.Name AS CLA_DESC FROM 	OPCH O LEFT JOIN [@ZCLA1] Z ON O.Indicator = Z.Code WHERE (O.Indicator IS NULL  OR O.FolioPref IS NULL OR O.FolioNum IS NULL) and (O.Objtype = 18 and DocSubType = '--' AND (O.Indicator <> '" & VInd_Ndeb & "' OR O.Indicator IS NULL)) and ((O.Vatsum = 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum <> 0)) AND O.Taxdate >= " & desde & " and O.Taxdate <= " & hasta & " ORDER BY O.Taxdate"
                Else
                    q = "SELECT 'Fact'  AS TIPO,O.Docnum AS DOCUM,O.Docentry,O.TaxDate AS FECHA,O.LicTradNum AS RUT,O.CardName AS DESCRIPCION,O.DocTotal AS TOTAL,O.FolioPref AS PREFIJO,O.FolioNum AS FOLIO,O.Indicator AS CLASIF,Z.Name AS CLA_DESC FROM 	OPCH O LEFT JOIN [@ZCLA1] Z ON O.Indicator = Z.Code WHERE (O.Objtype = 18 and DocSubType = '--' AND (O.Indicator <> '" & VInd_Ndeb & "' OR O.Indicator IS NULL)) and  ((O.Vatsum = 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum <> 0)) AND O.TaxDate >= " & desde & " and O.TaxDate <= " & hasta & " ORDER BY O.Taxdate"
                End If
            ' Type 3 reads ODPO but labels its rows 'F.Ant', the same label as type 1, and also
            ' requires Posted = 'Y'.
            Case "3" 'Facturas de Inversión
                If SoloSinDatos = True Then
                    q = "SELECT 'F.Ant'  AS TIPO,O.Docnum AS DOCUM,O.Docentry,O.TaxDate AS FECHA,O.LicTradNum AS RUT,O.CardName AS DESCRIPCION,O.DocTotal AS TOTAL,O.FolioPref AS PREFIJO,O.FolioNum AS FOLIO,O.Indicator AS CLASIF,Z.Name AS CLA_DESC FROM ODPO O LEFT JOIN [@ZCLA1] Z ON O.Indicator = Z.Code WHERE (O.Objtype = 204 and DocSubType = '--' and O.Posted = 'Y') and (O.Indicator IS NULL OR O.FolioPref IS NULL OR O.FolioNum IS NULL) AND ((O.Vatsum = 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum <> 0))AND O.Taxdate >= " & desde & " and O.Taxdate <= " & hasta & " ORDER BY O.Taxdate"
                Else
                    q = "SELECT 'F.Ant'  AS TIPO,O.Docnum AS DOCUM,O.Docentry,O.TaxDate AS FECHA,O.LicTradNum AS RUT,O.CardName AS DESCRIPCION,O.DocTotal AS TOTAL,O.FolioPref AS PREFIJO,O.FolioNum AS FOLIO,O.Indicator AS CLASIF,Z.Name AS CLA_DESC FROM ODPO O LEFT JOIN [@ZCLA1] Z ON O.Indicator = Z.Code WHERE (O.Objtype = 204 and DocSubType = '--' and O.Posted = 'Y') AND ((O.Vatsum = 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum <> 0))AND O.Taxdate >= " & desde & " and O.Taxdate <= " & hasta & " ORDER BY O.Taxdate"
                End If
            Case "4" 'Notas de crédito
                If SoloSinDatos = True Then

                    ' Credit notes report DocDate as FECHA, but they still filter and sort on
                    ' TaxDate, so FECHA can fall outside the desde to hasta range.
                    q = "SELECT 'N.Cred' AS TIPO,O.Docnum AS DOCUM,O.DocEntry,O.DocDate AS FECHA,O.LicTradNum AS RUT,O.CardName AS DESCRIPCION,O.DocTotal AS TOTAL,O.FolioPref AS PREFIJO,O.FolioNum AS FOLIO,O.Indicator AS CLASIF,Z.Name AS CLA_DESC FROM ORPC O LEFT JOIN [@ZCLA1] Z ON O.Indicator = Z.Code WHERE (O.Objtype = 19 and DocSubType = '--') AND (O.Indicator IS NULL OR O.FolioPref IS NULL OR O.FolioNum IS NULL) AND   ((O.Vatsum = 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum <> 0))AND O.TaxDate >= " & desde & " and O.TaxDate <= " & hasta & " ORDER BY O.Taxdate"
                Else
                    q = "SELECT 'N.Cred' AS TIPO,O.Docnum AS DOCUM,O.DocEntry,O.DocDate AS FECHA,O.LicTradNum AS RUT,O.CardName AS DESCRIPCION,O.DocTotal AS TOTAL,O.FolioPref AS PREFIJO,O.FolioNum AS FOLIO,O.Indicator AS CLASIF,Z.Name AS CLA_DESC FROM ORPC O LEFT JOIN [@ZCLA1] Z ON O.Indicator = Z.Code WHERE (O.Objtype = 19 and DocSubType = '--')  and ((O.Vatsum = 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum <> 0))AND O.TaxDate >= " & desde & " and O.TaxDate <= " & hasta & " ORDER BY O.Taxdate"
                End If
            Case "5" 'Holeria
                If SoloSinDatos = True Then
                    ' The no-VAT, with-withholding OPCH rows are the only combination the other
                    ' types' VAT filter leaves out.
                    q = "SELECT 'Hon'  AS TIPO,O.Docnum AS DOCUM,O.Docentry,O.TaxDate AS FECHA,O.LicTradNum AS RUT,O.CardName AS DESCRIPCION,O.DocTotal AS TOTAL,O.FolioPref AS PREFIJO,O.FolioNum AS FOLIO,O.Indicator AS CLASIF,Z.Name AS CLA_DESC FROM 	OPCH O LEFT JOIN [@ZCLA1] Z ON O.Indicator = Z.Code WHERE  (O.Objtype = 18 and DocSubType = '--') and (O.Indicator IS NULL OR O.FolioPref IS NULL OR O.FolioNum IS NULL) AND (O.Vatsum = 0 AND O.WTSum <> 0) AND O.TaxDate >= " & desde & " and O.TaxDate <= " & hasta & " ORDER BY O.Taxdate"
                Else
                    q = "SELECT 'Hon'  AS TIPO,O.Docnum AS DOCUM,O.Docentry,O.TaxDate AS FECHA,O.LicTradNum AS RUT,O.CardName AS DESCRIPCION,O.DocTotal AS TOTAL,O.FolioPref AS PREFIJO,O.FolioNum AS FOLIO,O.Indicator AS CLASIF,Z.Name AS CLA_DESC FROM 	OPCH O LEFT JOIN [@ZCLA1] Z ON O.Indicator = Z.Code WHERE (O.Objtype = 18 and DocSubType = '--') AND (O.Vatsum = 0 AND O.WTSum <> 0) AND O.TaxDate >= " & desde & " and O.TaxDate <= " & hasta & " ORDER BY O.Taxdate"
                End If
            Case "6" 'Notas de debito
                If SoloSinDatos = True Then
                    q = "SELECT 'N.Deb'  AS TIPO,O.Docnum AS DOCUM,O.Docentry,O.TaxDate AS FECHA,O.LicTradNum AS RUT,O.CardName AS DESCRIPCION,O.DocTotal AS TOTAL,O.FolioPref AS PREFIJO,O.FolioNum AS FOLIO,O.Indicator AS CLASIF,Z.Name AS CLA_DESC FROM 	OPCH O LEFT JOIN [@ZCLA1] Z ON O.Indicator = Z.Code WHERE (O.Indicator = '" & VInd_Ndeb & "' AND (O.FolioPref IS NULL OR O.FolioNum IS NULL)) and (O.Objtype = 18 and DocSubType = '--')  AND ((O.Vatsum = 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum <> 0)) AND O.Taxdate >= " & desde & " and O.Taxdate <= " & hasta & " ORDER BY O.Taxdate"
                Else
                    q = "SELECT 'N.Deb'  AS TIPO,O.Docnum AS DOCUM,O.Docentry,O.TaxDate AS FECHA,O.LicTradNum AS RUT,O.CardName AS DESCRIPCION,O.DocTotal AS TOTAL,O.FolioPref AS PREFIJO,O.FolioNum AS FOLIO,O.Indicator AS CLASIF,Z.Name AS CLA_DESC FROM 	OPCH O LEFT JOIN [@ZCLA1] Z ON O.Indicator = Z.Code WHERE (O.Indicator = '" & VInd_Ndeb & "' and O.Objtype = 18 and DocSubType = '--') and  ((O.Vatsum = 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum = 0) OR (O.Vatsum <> 0 AND O.WTSum <> 0)) AND O.TaxDate >= " & desde & " and O.TaxDate <= " & hasta & " ORDER BY O.Taxdate"
                End If
            Case Else
        End Select

        Try
            ' DoQueryResultDT shows its own errors and returns Nothing on failure, which replaces
            ' the empty table, so callers must allow for Nothing.
            DtSinfolio = DoQueryResultDT(q)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetSinFolios")
        Finally
        End Try
        Return DtSinfolio
    End Function

    ''' <summary>
    ''' Returns 1 when Update succeeds, 0 when Update returns a nonzero code and -1 when GetByKey
    ''' finds no document with that entry. For types 1 and 3 it returns whatever UpdateOpchFolioNum
    ''' gave.
    ''' </summary>
    Public Function UpdateFoliosConBO(Tipo As String, AbsEntry As Integer, Prefijo As String, Folio As Integer, Indicator As String) As Integer
        Dim oCompany As SAPbobsCOM.Company
        oCompany = Eventos.diCnn
        Dim oDocument As SAPbobsCOM.Documents
        Dim Resultado As Integer
        Select Case Tipo
            ' Types 1 and 3 skip the document object and write by SQL. Their result is held until
            ' the last Select Case returns it.
            Case "1", "3"
                Resultado = UpdateOpchFolioNum(Tipo, AbsEntry, Prefijo, Folio, Indicator)
        End Select
        Select Case Tipo
            Case "2", "5"
                ' Types 2 and 5 both load purchase invoices, matching the OPCH queries
                ' GetSinFolios runs for them, and type 4 loads purchase credit notes (ORPC).
                oDocument = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseInvoices)
            Case "4"
                oDocument = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oPurchaseCreditNotes)
        End Select
        Select Case Tipo
            Case "2", "4", "5"
                Dim lRetCode As Integer
                ' GetByKey loads the document by its DocEntry. The three fields are then set, and
                ' Update writes them, with a return code of 0 meaning success.
                If oDocument.GetByKey(AbsEntry) Then
                    oDocument.FolioNumber = Folio
                    oDocument.FolioPrefixString = Prefijo
                    oDocument.Indicator = Indicator
                    lRetCode = oDocument.Update()
                    If lRetCode <> 0 Then
                        UpdateFoliosConBO = 0
                    Else
                        UpdateFoliosConBO = 1
                    End If
                Else
                    UpdateFoliosConBO = -1
                End If
            Case "1", "3"
                UpdateFoliosConBO = Resultado
        End Select
        Consultas.LiberarObjetos(oDocument)

    End Function

    ''' <summary>
    ''' Builds an UPDATE on ODPI for type 1 or on ODPO for type 3, keyed by DocEntry, runs it, then
    ''' adds the log copy. It returns Update_ADOC_log's result, or 0 when an exception is caught.
    ''' </summary>
    Public Function UpdateOpchFolioNum(tipo As String, DocEntry As Integer, Prefijo As String, folio As Integer, Indicator As String) As Integer
        Dim q As String
        Dim Resultado As Integer
        ' When Indicator is empty it is left out of the SET list, so the stored Indicator stays
        ' unchanged.
        If Indicator <> "" Then

            Select Case tipo
                Case "1"
                    q = "UPDATE ODPI set foliopref = '" & Replace(Prefijo, "'", "''") & "', Folionum = " & folio & ",Indicator = '" & Replace(Indicator, "'", "''") & "' WHERE Docentry = " & DocEntry
                Case "3"
                    q = "UPDATE ODPO set foliopref = '" & Replace(Prefijo, "'", "''") & "', Folionum = " & folio & ",Indicator = '" & Replace(Indicator, "'", "''") & "' WHERE Docentry = " & DocEntry
            End Select
        Else
            Select Case tipo
                Case "1"
                    q = "UPDATE ODPI set foliopref = '" & Replace(Prefijo, "'", "''") & "', Folionum = " & folio & " WHERE Docentry = " & DocEntry
                Case "3"
                    q = "UPDATE ODPO set foliopref = '" & Replace(Prefijo, "'", "''") & "', Folionum = " & folio & " WHERE Docentry = " & DocEntry
            End Select
        End If
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The whole statement is quote-doubled a second time so it fits inside one string
            ' literal for SP_PROCEDIMIENTO_SQL. For example, a prefix A'B becomes A''B in the
            ' UPDATE and A''''B in the EXEC, and the two levels of SQL parsing reduce it back to
            ' A'B.
            q = Replace(q, "'", "''")
            q = "EXEC SP_PROCEDIMIENTO_SQL '" & q & "'"
            oRss.DoQuery(q)
            Consultas.LiberarObjetos(oRss)
            ' Only an exception from DoQuery counts as a failure here, so once DoQuery returns,
            ' the log copy always runs.
            Resultado = 1
            If Resultado > 0 Then
                Resultado = Update_ADOC_log(tipo, DocEntry, Prefijo, folio, Indicator)
                Return Resultado
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & " UpdateOpchFolioNum")
            Consultas.LiberarObjetos(oRss)
        End Try
    End Function

    ''' <summary>
    ''' Maps tipo to object type 203 or 204, finds the document's highest ADOC LogInstanc, and
    ''' inserts a copy of that row as LogInstanc + 1 carrying the new folio data. It then copies the
    ''' matching ADO1 lines. It returns 1 on success and 0 on failure.
    ''' </summary>
    Public Function Update_ADOC_log(tipo As String, DocEntry As Integer, Prefijo As String, folio As Integer, Indicator As String) As Integer
        Dim Objtype As Integer
        Dim q As String
        Dim DtADOC As New DataTable
        Dim DtMaxLogInstanc As New DataTable
        Select Case tipo
            Case "1"
                Objtype = 203
            Case "3"
                Objtype = 204
        End Select

        ' MAX always returns one row, so RecordCount > 0 holds even when the document has no log
        ' rows yet.
        q = "SELECT MAX(Loginstanc) as LogInstanc  FROM ADOC WHERE DOCENTRY = " & DocEntry & " AND OBJTYPE = " & Objtype
        Dim LogInstanc As Integer

        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(q)
            If oRss.RecordCount > 0 Then
                LogInstanc = oRss.Fields.Item("LogInstanc").Value

            End If
            Consultas.LiberarObjetos(oRss)

        Catch exc As Exception
            MessageBox.Show(exc.Message & " Update_ADOC_lo **  ")
            Update_ADOC_log = 0
            Exit Function
        End Try

        ' The columns are read in ordinal order so that the INSERT column list and the SELECT list
        ' line up position by position.
        q = "SELECT Column_Name from Information_Schema.Columns where Table_name = 'ADOC' ORDER BY ORDINAL_POSITION"
        Dim DtADOC2 As New DataTable
        Try
            DtADOC = DoQueryResultDT(q)

        Catch exc As Exception
            MessageBox.Show(exc.Message & " Update_ADOC_lo ***")
            Update_ADOC_log = 0
            Exit Function
        End Try

        q = "INSERT INTO ADOC ("
        Dim i As Integer
        ' Every column but the last is followed by ", ", and the last one closes the parenthesis,
        ' so columns A, B, C give "INSERT INTO ADOC (A, B, C) ".
        For i = 0 To DtADOC.Rows.Count - 1
            If i = DtADOC.Rows.Count - 1 Then
                q += DtADOC.Rows(i).Item("Column_Name").ToString & ") "
                Exit For
            End If
            q += DtADOC.Rows(i).Item("Column_Name").ToString & ", "
        Next

        q += " SELECT "
        For i = 0 To DtADOC.Rows.Count - 1
            ' The last column is always copied as it is, because this last-index check runs before
            ' the Select Case.
            If i = DtADOC.Rows.Count - 1 Then
                q += DtADOC.Rows(i).Item("Column_Name").ToString & " "
                Exit For
            End If

            ' Named columns take new values and every other column selects itself, copying the old
            ' row. If the current LogInstanc is 4, the new row gets 5 along with the new prefix,
            ' folio and indicator.
            Select Case DtADOC.Rows(i).Item("Column_Name").ToString
                Case "LogInstanc"
                    q += LogInstanc + 1 & ", "
                Case "DocEntry"
                    q += DocEntry & ", "
                Case "FolioPref"
                    q += "'" & Replace(Prefijo, "'", "''") & "', "
                Case "FolioNum"
                    q += folio & ", "
                Case "Indicator"
                    q += "'" & Replace(Indicator, "'", "''") & "', "
                Case Else
                    q += DtADOC.Rows(i).Item("Column_Name").ToString & ", "
            End Select
        Next

        ' The source is the row at the maximum LogInstanc found above for this document and object
        ' type.
        q += "FROM ADOC WHERE DOCENTRY = " & DocEntry & " AND OBJTYPE = " & Objtype & " and Loginstanc = " & LogInstanc

        Try

            ' The INSERT runs through DoQueryResultDT and the returned table is not used
            ' afterwards. i is set to 1, so the ADO1 copy always follows.
            DtADOC = DoQueryResultDT(q)
            i = 1
            If i > 0 Then
                ' The old LogInstanc is passed on. Update_ADO1_Log uses it to choose its source
                ' lines and adds 1 for the copies, matching the new ADOC row.
                i = Update_ADO1_Log(Objtype, DocEntry, LogInstanc)
            End If
            Update_ADOC_log = i
        Catch exc As Exception
            MessageBox.Show(exc.Message & " Update_ADOC_log")
            Update_ADOC_log = 0
        End Try
    End Function

    ''' <summary>
    ''' Copies every ADO1 line of the document at the given LogInstanc into new lines at LogInstanc
    ''' + 1, leaving all other columns unchanged. It returns 1 on success and 0 on any error.
    ''' </summary>
    Public Function Update_ADO1_Log(Objtype As Integer, Docentry As Integer, LogInstanc As Integer) As Integer
        Dim g2 As New DataTable
        Dim oCmd As New Data.SqlClient.SqlCommand

        Dim q As String
        q = "SELECT Column_Name from Information_Schema.Columns where Table_name = 'ADO1' ORDER BY ORDINAL_POSITION"

        Dim DtADO As New DataTable
        Try
            DtADO = DoQueryResultDT(q)

        Catch exc As Exception
            MessageBox.Show(exc.Message & " Update_ADO1_Log")
            Update_ADO1_Log = 0
            Exit Function
        End Try

        q = "INSERT INTO ADO1 ("
        Dim i As Integer
        For i = 0 To DtADO.Rows.Count - 1
            If i = DtADO.Rows.Count - 1 Then
                q += DtADO.Rows(i).Item("Column_Name").ToString & ") "
                Exit For
            End If
            q += DtADO.Rows(i).Item("Column_Name").ToString & ", "
        Next

        q += " SELECT "
        For i = 0 To DtADO.Rows.Count - 1
            If i = DtADO.Rows.Count - 1 Then
                q += DtADO.Rows(i).Item("Column_Name").ToString & " "
                Exit For
            End If

            ' Only LogInstanc changes, so a log instance with n lines yields n new lines with
            ' identical content.
            Select Case DtADO.Rows(i).Item("Column_Name").ToString
                Case "LogInstanc"
                    q += LogInstanc + 1 & ", "
                Case Else
                    q += DtADO.Rows(i).Item("Column_Name").ToString & ", "
            End Select
        Next
        q += "FROM ADO1 WHERE DocEntry = " & Docentry & " AND OBJTYPE = " & Objtype & " and Loginstanc = " & LogInstanc
        Try
            ' This INSERT runs directly on a recordset, unlike the ADOC copy, so a failure raises
            ' and the Catch returns 0.
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(q)
            Consultas.LiberarObjetos(oRss)
            Update_ADO1_Log = 1
        Catch exc As Exception
            MessageBox.Show(exc.Message & " Update_ADO1_Log")
            Consultas.LiberarObjetos(oRss)
            Update_ADO1_Log = 0
        End Try
    End Function
End Class
