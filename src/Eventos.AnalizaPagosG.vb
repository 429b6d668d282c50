' Part of the Eventos class. It merges two tables of matched journal lines into one result sorted
' by account, tax date, transaction and match number, offsetting pairs that share a match number
' and match date. It also records the selected branch with its name, and loads one of two menu XML
' files from the startup folder into the App batch interface, chosen by the license check.
' OBJSCORE supplies the decimals setting and branch names, and dttSALDO supplies extra rows
' appended to every merge.
Option Strict Off
Option Explicit On
Imports System.Xml

Partial Public Class Eventos

#Region "Declaraciones"

    '*Variable para verificar licencia

#End Region

#Region "Funciones"

    ''' <summary>
    ''' The rows of dttMayor and dttMenor are copied into dtt by column position, so all three
    ''' tables, and dttSALDO, must share one column order. dttMayor and dttMenor are changed in
    ''' place, and dtt is emptied and refilled.
    ''' </summary>
    Private Function AnalizaPagosG(ByVal dttMayor As DataTable, ByVal dttMenor As DataTable, ByVal dtt As DataTable) As DataTable
        Dim i As Integer = 0
        Dim ii As Integer = 0
        Dim dttSalida As New DataTable
        Dim ldTotalCredit As Decimal
        ' When decimals are off, each Doctotal is rounded to a whole number before it is summed,
        ' so 10.6 and -3.4 give 11 + (-3) = 8.
        Dim decimales As Boolean = OBJSCORE.Imprime_decimales

        ' The row count is used as a Boolean, so any nonzero count clears dtt.
        If (dtt.Rows.Count) Then dtt.Rows.Clear()

        ' Rows with IntrnMatch 0 have no partner and pass straight to dtt. Calling AcceptChanges
        ' afterwards removes them from the source, so the pairing step never sees them.
        For i = 0 To dttMayor.Rows.Count - 1
            If dttMayor.Rows(i)("IntrnMatch") = 0 Then
                Dim drNew As DataRow = dtt.NewRow()
                For ii = 0 To dttMayor.Columns.Count - 1
                    drNew.Item(ii) = dttMayor.Rows(i).Item(ii)
                Next
                dtt.Rows.Add(drNew)
                dttMayor.Rows(i).Delete()
            End If
        Next
        dttMayor.AcceptChanges()

        For i = 0 To dttMenor.Rows.Count - 1
            If dttMenor.Rows(i)("IntrnMatch") = 0 Then
                Dim drNew As DataRow = dtt.NewRow()
                For ii = 0 To dttMenor.Columns.Count - 1
                    drNew.Item(ii) = dttMenor.Rows(i).Item(ii)
                Next
                dtt.Rows.Add(drNew)
                dttMenor.Rows(i).Delete()
            End If
        Next
        dttMenor.AcceptChanges()

        ' Each remaining dttMayor row is tried against each dttMenor row. A pair counts only when
        ' both Intrnmatch and Mthdate match as text.
        For i = 0 To dttMayor.Rows.Count - 1
            For ii = 0 To dttMenor.Rows.Count - 1
                If decimales Then
                    ldTotalCredit = dttMayor.Rows(i)("Doctotal") + dttMenor.Rows(ii)("Doctotal")
                Else
                    ldTotalCredit = Math.Round(dttMayor.Rows(i)("Doctotal"), 0) + Math.Round(dttMenor.Rows(ii)("Doctotal"), 0)
                End If
                If dttMenor.Rows(ii)("Intrnmatch").ToString() = dttMayor.Rows(i)("Intrnmatch").ToString() And _
                dttMenor.Rows(ii)("Mthdate").ToString() = dttMayor.Rows(i)("Mthdate").ToString() Then
                    ' A zero sum drops both rows, and a positive sum keeps the Mayor row with the
                    ' net amount. For example, 100 and -30 leave Doctotal and Debit at 70.
                    Select Case ldTotalCredit
                        Case Is = 0
                            dttMayor.Rows(i).Delete()
                            dttMenor.Rows(ii).Delete()
                            Exit For
                        ' The Menor row is deleted and the inner loop goes on, so one Mayor row
                        ' can absorb several Menor rows in turn.
                        Case Is > 0
                            If decimales Then
                                dttMayor.Rows(i)("Doctotal") = dttMayor.Rows(i)("Doctotal") + dttMenor.Rows(ii)("Doctotal")
                                dttMayor.Rows(i)("Debit") = dttMayor.Rows(i)("Doctotal")
                            Else
                                dttMayor.Rows(i)("Doctotal") = Math.Round(dttMayor.Rows(i)("Doctotal"), 0) + Math.Round(dttMenor.Rows(ii)("Doctotal"), 0)
                                dttMayor.Rows(i)("Debit") = Math.Round(dttMayor.Rows(i)("Doctotal"), 0)
                            End If

                            dttMenor.Rows(ii).Delete()
                        ' A negative sum keeps the Menor row instead. For example, 40 and -100
                        ' leave Doctotal at -60 and Credit at 60, and the Mayor row is dropped.
                        Case Is < 0
                            If decimales Then
                                dttMenor.Rows(ii)("Doctotal") = dttMenor.Rows(ii)("Doctotal") + dttMayor.Rows(i)("Doctotal")
                                dttMenor.Rows(ii)("Credit") = dttMenor.Rows(ii)("Doctotal") * (-1)
                            Else
                                dttMenor.Rows(ii)("Doctotal") = Math.Round(dttMenor.Rows(ii)("Doctotal"), 0) + Math.Round(dttMayor.Rows(i)("Doctotal"), 0)
                                dttMenor.Rows(ii)("Credit") = Math.Round(dttMenor.Rows(ii)("Doctotal") * (-1), 0)
                            End If

                            dttMayor.Rows(i).Delete()
                            Exit For
                    End Select
                End If
            Next
            ' Rows deleted in this pass are removed here, so the next Mayor row only sees Menor
            ' rows that are still open.
            dttMenor.AcceptChanges()
        Next
        dttMayor.AcceptChanges()

        ' Rows that survived the offsetting are appended after the unmatched ones, and the
        ' dttSALDO rows follow them.
        If dttMayor.Rows.Count > 0 Then
            For i = 0 To dttMayor.Rows.Count - 1
                Dim drNew As DataRow = dtt.NewRow()
                For ii = 0 To dttMayor.Columns.Count - 1
                    drNew.Item(ii) = dttMayor.Rows(i).Item(ii)
                Next
                dtt.Rows.Add(drNew)
            Next
        End If
        If dttMenor.Rows.Count > 0 Then
            For i = 0 To dttMenor.Rows.Count - 1
                Dim drNew As DataRow = dtt.NewRow()
                For ii = 0 To dttMenor.Columns.Count - 1
                    drNew.Item(ii) = dttMenor.Rows(i).Item(ii)
                Next
                dtt.Rows.Add(drNew)
                dttMenor.Rows(i).Delete()
            Next

        End If

        If dttSALDO.Rows.Count > 0 Then
            For i = 0 To dttSALDO.Rows.Count - 1
                Dim drNew As DataRow = dtt.NewRow()
                For ii = 0 To dttSALDO.Columns.Count - 1
                    drNew.Item(ii) = dttSALDO.Rows(i).Item(ii)
                Next
                dtt.Rows.Add(drNew)
            Next
        End If

        ' Setting the sort on dtt's DefaultView also leaves dtt sorted for any later caller.
        Dim dv As DataView = dtt.DefaultView
        dv.Sort = "Account,Taxdate,TransID,IntrnMatch"
        ' The copy keeps only dtt's schema. The rows are then re-added in view order, so the
        ' returned table is physically sorted rather than sorted through a view.
        dttSalida = dtt.Copy
        dttSalida.Rows.Clear()

        For i = 0 To dv.Count - 1
            Dim drNew As DataRow = dttSalida.NewRow()
            For ii = 0 To dttSalida.Columns.Count - 1
                drNew.Item(ii) = dv.Item(i).Item(ii)
            Next
            dttSalida.Rows.Add(drNew)
        Next
        dttSalida.AcceptChanges()

        Return dttSalida

    End Function

    ''' <summary>
    ''' The branch code and its display name are stored together, and the name is looked up through
    ''' OBJSCORE.
    ''' </summary>
    Private Sub SetSucursal(ByVal sSucursal As String)
        Branch = sSucursal
        BranchNombre = OBJSCORE.GetNombreSucursal(Branch)
    End Sub

    Private Function Leer_Opciones_Desde_XML() As Boolean
        Try
            ' Any exception from the license check is treated as no license.
            gLigrosFull = VerificaLicenciaOK()
        Catch ex As Exception
            gLigrosFull = False
        End Try

        If gLigrosFull = True Then
            Try
                Dim Path As String = System.Windows.Forms.Application.StartupPath & "\"
                Dim xmlDoc As XmlDocument = New XmlDocument
                Dim xmlNodes As XmlNodeList

                ' Clearing the resolver stops the load from fetching external DTDs or entities
                ' referenced by the file.
                xmlDoc.XmlResolver = Nothing
                ' With a license, Legales.xml is loaded. Otherwise the else branch loads
                ' Legalesap.xml and is processed identically.
                xmlDoc.Load(Path & "Legales.xml")

                xmlNodes = xmlDoc.GetElementsByTagName("Menu")
                For Each menu As XmlNode In xmlNodes
                    ' Non-empty Image paths are made absolute under the startup folder. A Menu
                    ' element without an Image attribute raises an exception, so the whole load
                    ' returns False.
                    If menu.Attributes.GetNamedItem("Image").Value <> "" Then
                        menu.Attributes.GetNamedItem("Image").Value = Path & menu.Attributes.GetNamedItem("Image").Value
                    End If
                Next
                ' The whole edited document is handed to App as one batch. The result string read
                ' back is stored in Path and not used further.
                App.LoadBatchActions(xmlDoc.InnerXml)
                Path = App.GetLastBatchResults
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Try
                Dim Path As String = System.Windows.Forms.Application.StartupPath & "\"
                Dim xmlDoc As XmlDocument = New XmlDocument
                Dim xmlNodes As XmlNodeList

                xmlDoc.XmlResolver = Nothing
                xmlDoc.Load(Path & "Legalesap.xml")

                xmlNodes = xmlDoc.GetElementsByTagName("Menu")
                For Each menu As XmlNode In xmlNodes
                    If menu.Attributes.GetNamedItem("Image").Value <> "" Then
                        menu.Attributes.GetNamedItem("Image").Value = Path & menu.Attributes.GetNamedItem("Image").Value
                    End If
                Next
                App.LoadBatchActions(xmlDoc.InnerXml)
                Path = App.GetLastBatchResults
                Return True
            Catch ex As Exception
                Return False
            End Try
        End If
    End Function

#End Region
End Class
