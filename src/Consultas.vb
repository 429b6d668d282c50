' Builds SQL text for the SAP Business One company database and runs it through DI API recordsets
' on Eventos.diCnn, returning results as DataTables. The query text uses HANA syntax
' (schema-qualified, double-quoted names) or SQL Server syntax depending on Generales.Motor. The
' lookup functions go through DoQueryResultDT1, which turns a recordset's XML into a DataSet
' table, or returns a column-only table from CreaColumnas when no rows come back. Valida_040_Mtx
' reads the selected rows of a form matrix and calls getnombre_codetax for each one, building a
' SUM expression in the shared Generales.str_tax. Recordsets are released through LiberarObjetos,
' and query errors are shown in message boxes.
Imports SAPbobsCOM
Imports System.Text
Imports System.Xml
Imports System.Runtime.InteropServices
Public Class Consultas

    ''' <summary>
    ''' Set from Eventos.diCnn when an instance is created; the shared methods below call
    ''' Eventos.diCnn directly instead.
    ''' </summary>
    Public SAP As SAPbobsCOM.Company = Eventos.diCnn
    Public oRecordSet As SAPbobsCOM.Recordset
    Public Shared m_sSQL As StringBuilder = New StringBuilder
   
    ''' <summary>
    ''' condicion is appended after WHERE exactly as given, so it must be a valid predicate for the
    ''' active engine; an empty string returns every OADM row.
    ''' </summary>
    Public Shared Function GetCompanyName(ByVal condicion As String) As DataTable
        Dim qry As String

        ' On HANA the table is qualified with the Generales.BaseHANA schema and every name is
        ' wrapped in Chr(34) double quotes.
        If Generales.Motor = "HANA" Then
            If condicion = "" Then
                qry = "SELECT * FROM " & Chr(34) & Generales.BaseHANA & Chr(34) & "." & Chr(34) & "OADM" & Chr(34)
            Else
                qry = "SELECT * FROM " & Chr(34) & Generales.BaseHANA & Chr(34) & "." & Chr(34) & "OADM" & Chr(34) & " WHERE " & condicion
            End If

        Else
            If condicion = "" Then
                qry = "Select * from OADM"
            Else
                qry = "Select * from OADM WHERE " & condicion
            End If
        End If

        Dim oTable = New DataTable()

        ' DoQueryResultDT1 catches its own query errors and returns Nothing, so the caller can
        ' receive Nothing rather than the empty table created above.
        Try
            oTable = DoQueryResultDT1(qry)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message & " GetCompanyName")
        End Try

        Return oTable
    End Function

    Public Shared Function GETZTAX1() As DataTable
        Dim SQL As String
        GETZTAX1 = New DataTable

        If Generales.Motor = "HANA" Then
            SQL = "SELECT * FROM " & Generales.BaseHANA & "." & Chr(34) & "@ZTAX1" & Chr(34) & "  WHERE " & Chr(34) & "U_Lh_fg" & Chr(34) & " = 'Y'"
        Else
            SQL = "SELECT  * from [@ZTAX1] WHERE U_Lh_fg = 'Y' "
        End If

        GETZTAX1 = DoQueryResultDT1(SQL)
    End Function

    ''' <summary>
    ''' Returns the active ODMC rows sorted by Priority; the query text does not include Condicion.
    ''' </summary>
    Public Shared Function GetPrioridad_Cuentas_ampliada(ByVal Condicion As String) As DataTable
        Dim SQL As String

        GetPrioridad_Cuentas_ampliada = New DataTable

        If Generales.Motor = "HANA" Then
            SQL = "SELECT * FROM " & Generales.BaseHANA & "." & Chr(34) & "ODMC" & Chr(34) & "  WHERE " & Chr(34) & "Active" & Chr(34) & " = 'Y' Order BY " & Chr(34) & "Priority" & Chr(34) & " "
        Else
            SQL = "SELECT * FROM ODMC  WHERE Active = 'Y' Order BY Priority "
        End If

        GetPrioridad_Cuentas_ampliada = DoQueryResultDT1(SQL)

    End Function

    ''' <summary>
    ''' Returns how many matrix rows are ticked in c_selec and leaves a SUM expression over their
    ''' tax columns in Generales.str_tax.
    ''' </summary>
    Public Shared Function Valida_040_Mtx(ByVal frm As SAPbouiCOM.Form) As Integer

        Dim smatrix As SAPbouiCOM.Matrix
        Dim oSource As SAPbouiCOM.UserDataSources
        Dim i, confirma As Integer

        Dim Taxcode, str_taxcode As String

        Taxcode = ""
        str_taxcode = ""
        ' Reset so an expression from a previous call does not carry over.
        Generales.str_tax = " "

        oSource = frm.DataSources.UserDataSources
        smatrix = DirectCast(frm.Items.Item("mtx").Specific, SAPbouiCOM.Matrix)
        For i = 1 To smatrix.RowCount
            ' GetLineData loads matrix row i (1-based) into the form's user data sources, so the
            ' values are read from oSource, not from the matrix cells.
            smatrix.GetLineData(i)
            If oSource.Item("c_selec").Value = "Y" Then
                Taxcode = oSource.Item("c_codigo").Value
                str_taxcode = getnombre_codetax(Taxcode)
                ' When the lookup returns an empty string, the raw code is used as the column
                ' name; otherwise U_Lname is used, uppercased.
                If str_taxcode <> "" Then
                    Taxcode = str_taxcode.ToUpper
                End If
                confirma = confirma + 1
                ' Example: two ticked codes resolving to X and Y give ( SUM("X") + SUM("Y") ).
                ' With no ticked rows, str_tax ends as a space followed by " ) " and the function
                ' returns 0.
                If confirma > 1 Then
                    Generales.str_tax = Generales.str_tax & " + SUM(" & Chr(34) & Taxcode & Chr(34) & ")"
                Else
                    Generales.str_tax = " ( SUM(" & Chr(34) & Taxcode & Chr(34) & ")"
                End If
            End If
        Next

        Generales.str_tax = Generales.str_tax & " ) "

        Return confirma
    End Function

    Public Shared Function getnombre_codetax(ByVal Taxcode As String) As String

        Dim sSQL, oRss As Object
        Dim tax_c As String

        oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)

        Select Case Generales.Motor
            Case "SQL"
                sSQL = " Select U_Lname FROM [@ZTAX1] WHERE Code = '" & Replace(Taxcode, "'", "''") & "'"
            Case "HANA"
                sSQL = " Select " & Chr(34) & "U_Lname" & Chr(34) & " FROM " & Chr(34) & Generales.BaseHANA & Chr(34) & "." & Chr(34) & "@ZTAX1" & Chr(34) & " WHERE " & Chr(34) & "Code" & Chr(34) & " = '" & Replace(Taxcode, "'", "''") & "'"
        End Select

        Try
            oRss.DoQuery(sSQL)
            ' If the query or the field read throws, a message box is shown and an empty string is
            ' returned.
            tax_c = oRss.Fields.Item("U_Lname").Value.ToString
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("error en [@ZTAX1] ....favor Verificar impuestos de honorarios")
            tax_c = ""
        End Try


        LiberarObjetos(oRss)
        Return tax_c

    End Function

    ''' <summary>
    ''' Releases the COM recordset and forces a garbage collection so DI API objects do not pile up;
    ''' a Nothing argument is accepted.
    ''' </summary>
    Public Shared Function LiberarObjetos(oObject As Object)
        Try
            If Not oObject Is Nothing Then
                Marshal.ReleaseComObject(oObject)
            End If
            oObject = Nothing
            GC.Collect()
        Catch ex As Exception
            oObject = Nothing
            GC.Collect()
        End Try
    End Function

    ''' <summary>
    ''' Same flow as DoQueryResultDT1, except rows are copied one by one through ConvertRS2DT into
    ''' typed columns.
    ''' </summary>
    Public Shared Function DoQueryResultDT(ByVal QueryStr As String) As DataTable

        Dim oRS As SAPbobsCOM.Recordset
        oRS = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oTable As DataTable
        Try
            oRS.DoQuery(QueryStr)
            ' An empty result still yields a table with the query's columns, so callers can bind
            ' it; only a failed query returns Nothing.
            If oRS.RecordCount > 0 Then
                oTable = ConvertRS2DT(oRS)
            Else
                oTable = CreaColumnas(oRS)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            LiberarObjetos(oRS)
            Return Nothing
        End Try

        LiberarObjetos(oRS)
        Return oTable

    End Function

    Public Shared Function DoQueryResultDT1(ByVal QueryStr As String) As DataTable

        Dim oRS = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oTable As DataTable
        Dim oDS As DataSet = New DataSet()
        Try
            oRS.DoQuery(QueryStr)
            If oRS.RecordCount > 0 Then
                ' ReadXml infers the schema from the XML, and the data rows appear under the
                ' element named "row", which becomes the table name.
                Dim oReader As New XmlTextReader(New System.IO.StringReader(oRS.GetAsXML()))
                ' Clearing the resolver stops the reader from fetching external resources named in
                ' the XML.
                oReader.XmlResolver = Nothing
                oDS.ReadXml(oReader)
                oTable = oDS.Tables("row")
            Else
                oTable = CreaColumnas(oRS)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
            LiberarObjetos(oRS)
            Return Nothing
        End Try

        LiberarObjetos(oRS)
        Return oTable

    End Function

    ''' <summary>
    ''' Maps each field type name to a .NET type: Date to DateTime, Float to Double, Numeric to
    ''' Decimal, and Alpha, Memo and any other type to String.
    ''' </summary>
    Private Shared Function ConvertRS2DT(ByVal RS As SAPbobsCOM.Recordset) As DataTable
        Dim oTable As New DataTable
        Try

            'Copia campos del Recordset al Datatable
            For i As Integer = 0 To RS.Fields.Count - 1
                Dim sTipo As String = "System."
                Select Case RS.Fields.Item(i).Type
                    Case BoFieldTypes.db_Alpha
                        sTipo += "String"
                    Case BoFieldTypes.db_Date
                        sTipo += "DateTime"
                    Case BoFieldTypes.db_Float
                        sTipo += "Double"
                    Case BoFieldTypes.db_Memo
                        sTipo += "String"
                    Case BoFieldTypes.db_Numeric
                        sTipo += "Decimal"
                    Case Else
                        sTipo += "String"
                End Select
                Dim oColumn As New DataColumn(RS.Fields.Item(i).Name, System.Type.GetType(sTipo))
                oTable.Columns.Add(oColumn)
            Next

            'Copia datos del Recordset al Datatable 
            Dim oRow As DataRow
            ' Relies on the recordset sitting on its first row after DoQuery and walks forward to
            ' EoF, copying each field into the column of the same name.
            While Not RS.EoF
                oRow = oTable.NewRow                          'crear un nuevo registro vacío
                For i As Integer = 0 To RS.Fields.Count - 1         'llenar cada campo
                    oRow.Item(RS.Fields.Item(i).Name) = RS.Fields.Item(i).Value
                Next
                oTable.Rows.Add(oRow)                           'agregarlo a la tabla
                RS.MoveNext()                                 'Pasar al sig 
            End While
            Return oTable
        Catch ex As Exception
            MsgBox(ex.ToString + vbLf + "Error converting SAP Recordset to DataTable", MsgBoxStyle.Exclamation)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same type mapping as ConvertRS2DT but adds no rows; the two must stay in step so
    ''' empty and non-empty results share one schema.
    ''' </summary>
    Private Shared Function CreaColumnas(ByVal RS As SAPbobsCOM.Recordset) As DataTable
        Dim oTable As New DataTable
        Try
            'Copia campos del Recordset al Datatable
            For i As Integer = 0 To RS.Fields.Count - 1
                Dim sTipo As String = "System."
                Select Case RS.Fields.Item(i).Type
                    Case BoFieldTypes.db_Alpha
                        sTipo += "String"
                    Case BoFieldTypes.db_Date
                        sTipo += "DateTime"
                    Case BoFieldTypes.db_Float
                        sTipo += "Double"
                    Case BoFieldTypes.db_Memo
                        sTipo += "String"
                    Case BoFieldTypes.db_Numeric
                        sTipo += "Decimal"
                    Case Else
                        sTipo += "String"
                End Select
                Dim oColumn As New DataColumn(RS.Fields.Item(i).Name, System.Type.GetType(sTipo))
                oTable.Columns.Add(oColumn)
            Next
            Return oTable
        Catch ex As Exception
            MsgBox(ex.ToString + vbLf + "Error crear columnas DataTable", MsgBoxStyle.Exclamation)
            Return Nothing
        End Try
    End Function

End Class
