' Builds sorted result tables for a payment analysis from DataTables. AnalizaPagosR nets rows of
' dttF against rows of dttP that share IntrnMatch and Lictradnum, then gathers unmatched rows,
' leftover balances and the class field dttSALDO into dtt and returns a sorted copy.
' IncorporaSaldosG only appends dttSALDO to a given table and returns it sorted. Both copy values
' by column position, so dtt, dttF, dttP and dttSALDO must list their columns in the same order.
Imports System.Data.SqlClient
Imports SAPbobsCOM
Imports System.Data
Imports System.Xml.Serialization

Partial Public Class Eventos

    ''' <summary>
    ''' ltipo picks which side keeps the netted amount, "PXR" or "CXR". With any other value,
    ''' matched pairs are left alone and both rows reach the result. dtt is cleared and reused as
    ''' the output buffer, and dttF and dttP lose rows as they are consumed.
    ''' </summary>
    Private Function AnalizaPagosR(ByVal ltipo As String, ByVal dttF As DataTable, ByVal dttP As DataTable, ByVal dtt As DataTable) As DataTable
        Dim Pagos_NEO As DataTable
        Dim Total As Decimal
        Dim drw As DataRow
        Dim dtv As DataView
        Dim j, i As Integer
        Pagos_NEO = New DataTable
        ' When false, each amount is rounded to whole units with Math.Round's default to-even rule
        ' before netting, so 10.5 becomes 10 and 11.5 becomes 12.
        Dim decimales As Boolean = OBJSCORE.Imprime_decimales
        If dtt.Rows.Count <> 0 Then
            dtt.Rows.Clear()
        End If
        For j = 0 To dttF.Rows.Count - 1
            ' A row with IntrnMatch 0 has no partner to net against, so it goes straight to the
            ' output and is marked deleted. The AcceptChanges after the loop drops it from dttF.
            If dttF.Rows(j)("IntrnMatch") = 0 Then
                drw = dtt.NewRow()
                For i = 0 To dttF.Columns.Count - 1
                    drw(i) = dttF.Rows(j)(i)
                Next
                dtt.Rows.Add(drw)
                dttF.Rows(j).Delete()
            End If
        Next
        dttF.AcceptChanges()
        For j = 0 To dttP.Rows.Count - 1
            If dttP.Rows(j)("IntrnMatch") = 0 Then
                drw = dtt.NewRow()
                For i = 0 To dttP.Columns.Count - 1
                    drw(i) = dttP.Rows(j)(i)
                Next
                dtt.Rows.Add(drw)
                dttP.Rows(j).Delete()
            End If
        Next
        dttP.AcceptChanges()
        ' Pairs each dttF row with every dttP row that has the same IntrnMatch and Lictradnum,
        ' comparing both keys as strings.
        For j = 0 To dttF.Rows.Count - 1
            For i = 0 To dttP.Rows.Count - 1
                If (dttP.Rows(i)("Intrnmatch").ToString = dttF.Rows(j)("Intrnmatch").ToString And dttP.Rows(i)("Lictradnum").ToString = dttF.Rows(j)("Lictradnum").ToString) Then
                    ' Under PXR a zero sum drops both rows. A positive sum is stored on the dttP
                    ' row and the dttF row is dropped. A negative sum is stored on the dttF row
                    ' and the dttP row is dropped, and the scan continues with further dttP rows.
                    ' Example: dttF 100 with dttP -30 gives 70, so the dttP row now holds 70 and
                    ' the dttF row is removed.
                    If ltipo = "PXR" Then
                        If decimales Then
                            Total = dttF.Rows(j)("Doctotal") + dttP.Rows(i)("Doctotal")
                        Else
                            Total = Math.Round(dttF.Rows(j)("Doctotal"), 0) + Math.Round(dttP.Rows(i)("Doctotal"), 0)
                        End If
                        Select Case Total
                            Case 0
                                dttF.Rows(j).Delete()
                                dttP.Rows(i).Delete()
                                ' Leaving the inner loop is required once the dttF row is deleted,
                                ' because a deleted row's values can no longer be read.
                                Exit For
                            Case Is > 0 'total positivo 
                                If decimales Then
                                    dttP.Rows(i)("Doctotal") = dttF.Rows(j)("Doctotal") + dttP.Rows(i)("Doctotal")
                                Else
                                    dttP.Rows(i).Item("Doctotal") = Math.Round(dttF.Rows(j)("Doctotal"), 0) + Math.Round(dttP.Rows(i)("Doctotal"), 0)
                                End If
                                dttF.Rows(j).Delete()
                                Exit For
                            Case Is < 0
                                If decimales Then
                                    dttF.Rows(j)("Doctotal") = dttP.Rows(i)("Doctotal") + dttF.Rows(j)("Doctotal")
                                Else
                                    dttF.Rows(j).Item("Doctotal") = Math.Round(dttP.Rows(i)("Doctotal"), 0) + Math.Round(dttF.Rows(j)("Doctotal"), 0)
                                End If

                                dttP.Rows(i).Delete()
                        End Select
                    End If
                    ' CXR swaps the roles. A positive sum stays on the dttF row and the scan goes
                    ' on, while a negative sum stays on the dttP row and the dttF row is dropped.
                    ' The same 100 and -30 leave the dttF row at 70 and delete the dttP row.
                    If ltipo = "CXR" Then
                        If decimales Then
                            Total = dttF.Rows(j)("Doctotal") + dttP.Rows(i)("Doctotal")
                        Else
                            Total = Math.Round(dttF.Rows(j)("Doctotal"), 0) + Math.Round(dttP.Rows(i)("Doctotal"), 0)
                        End If
                        Select Case Total
                            Case 0
                                dttF.Rows(j).Delete()
                                dttP.Rows(i).Delete()
                                Exit For
                            Case Is > 0 'total positivo 
                                If decimales Then
                                    dttF.Rows(j)("Doctotal") = dttF.Rows(j)("Doctotal") + dttP.Rows(i)("Doctotal")
                                Else
                                    dttF.Rows(j).Item("Doctotal") = Math.Round(dttF.Rows(j)("Doctotal"), 0) + Math.Round(dttP.Rows(i)("Doctotal"), 0)
                                End If
                                dttP.Rows(i).Delete()
                            Case Is < 0
                                If decimales Then
                                    dttP.Rows(i)("Doctotal") = dttP.Rows(i)("Doctotal") + dttF.Rows(j)("Doctotal")
                                Else
                                    dttP.Rows(i).Item("Doctotal") = Math.Round(dttP.Rows(i)("Doctotal"), 0) + Math.Round(dttF.Rows(j)("Doctotal"), 0)
                                End If
                                dttF.Rows(j).Delete()
                                Exit For
                        End Select
                    End If
                End If
            Next
            ' Purges the dttP rows deleted while handling this dttF row, so the next dttF row
            ' scans only rows that are still open.
            dttP.AcceptChanges()
        Next
        ' Removes consumed dttF rows, so only unmatched or partly netted ones are copied below.
        dttF.AcceptChanges()
        If dttF.Rows.Count > 0 Then
            For j = 0 To dttF.Rows.Count - 1
                drw = dtt.NewRow()
                For i = 0 To dttF.Columns.Count - 1
                    drw(i) = dttF.Rows(j)(i)
                Next
                dtt.Rows.Add(drw)
            Next
        End If
        If dttP.Rows.Count > 0 Then
            For j = 0 To dttP.Rows.Count - 1
                drw = dtt.NewRow()
                For i = 0 To dttP.Columns.Count - 1
                    drw(i) = dttP.Rows(j)(i)
                Next
                dtt.Rows.Add(drw)
                dttP.Rows(j).Delete()
            Next
        End If
        ' Balance rows are appended as they are, except column 15. That column is replaced by
        ' OBJSCORE.GetBPName looked up by Lictradnum, with type "C" when modulo is "AR" and "S"
        ' otherwise.
        If dttSALDO.Rows.Count > 0 Then
            For j = 0 To dttSALDO.Rows.Count - 1
                drw = dtt.NewRow()
                For i = 0 To dttSALDO.Columns.Count - 1
                    drw(i) = dttSALDO.Rows(j)(i)
                    Dim cardtype As String
                    If dttSALDO.Rows(j)("modulo") = "AR" Then
                        cardtype = "C"
                    Else
                        cardtype = "S"
                    End If
                    If i = 15 Then
                        drw(i) = OBJSCORE.GetBPName(cardtype, "", dttSALDO.Rows(j)("Lictradnum"))
                    End If
                Next
                dtt.Rows.Add(drw)
            Next
        End If
        ' The sort lives only in the view, so the structure is cloned, emptied and refilled in
        ' view order. The returned table is therefore physically sorted, and AcceptChanges leaves
        ' every row Unchanged.
        dtv = dtt.DefaultView
        dtv.Sort = "Lictradnum,FormatCode,Taxdate,DocNum,DocDueDate"
        Pagos_NEO = dtt.Copy
        Pagos_NEO.Rows.Clear()
        For j = 0 To dtv.Count - 1
            drw = Pagos_NEO.NewRow
            For i = 0 To Pagos_NEO.Columns.Count - 1
                drw(i) = dtv(j)(i)
            Next i
            Pagos_NEO.Rows.Add(drw)
        Next j
        Pagos_NEO.AcceptChanges()
        Return Pagos_NEO
    End Function
    ''' <summary>
    ''' Appends the dttSALDO rows to the caller's dtt itself, so that table grows too. No
    ''' business-partner name lookup is done here.
    ''' </summary>
    Private Function IncorporaSaldosG(ByVal dtt As DataTable) As DataTable
        Dim Pagos_NEO As DataTable
        Dim drw As DataRow
        Dim dtv As DataView
        Dim j, i As Integer
        Pagos_NEO = New DataTable

        If dttSALDO.Rows.Count > 0 Then
            For j = 0 To dttSALDO.Rows.Count - 1
                drw = dtt.NewRow()
                For i = 0 To dttSALDO.Columns.Count - 1
                    drw(i) = dttSALDO.Rows(j)(i)

                Next
                dtt.Rows.Add(drw)
            Next
        End If
        dtv = dtt.DefaultView
        ' Ordering here is by account and transaction rather than by partner, unlike the sort in
        ' AnalizaPagosR.
        dtv.Sort = "Account,Taxdate,TransID,IntrnMatch"
        Pagos_NEO = dtt.Copy
        Pagos_NEO.Rows.Clear()
        For j = 0 To dtv.Count - 1
            drw = Pagos_NEO.NewRow
            For i = 0 To Pagos_NEO.Columns.Count - 1
                drw(i) = dtv(j)(i)
            Next i
            Pagos_NEO.Rows.Add(drw)
        Next j
        Pagos_NEO.AcceptChanges()
        Return Pagos_NEO
    End Function

End Class
