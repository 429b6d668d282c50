' Nets dttF rows against dttP rows that share a match number and CardCode, then merges what is
' left with balance rows into one sorted table. AnalizaPagosC does the netting. It and
' IncorporaSaldosR both append the rows of the class-level dttSALDO table and rebuild the result
' in sort order. Both change the tables passed in: callers see rows removed from dttF and dttP and
' rows added to dtt. Rows are copied one column position at a time, so each source table must list
' its columns in the same order as the target.
Imports System.Data.SqlClient


Partial Public Class Eventos

    ''' <summary>
    ''' ltipo picks the netting rule, "PXC" or "CXC". With any other value, matched pairs stay
    ''' unchanged and simply pass through to the output.
    ''' </summary>
    Private Function AnalizaPagosC(ltipo As String, dttF As DataTable, dttP As DataTable, dtt As DataTable) As DataTable
        Dim aa, bb As Integer
        Dim decimales As Boolean
        ' When this flag is false, each amount is rounded to whole units before it is summed or
        ' stored.
        decimales = OBJSCORE.Imprime_decimales
        Dim dtt01 As New DataTable
        ' dtt serves as the working output buffer, so any earlier contents are dropped.
        If dtt.Rows.Count <> 0 Then
            dtt.Rows.Clear()
        End If
        ' Rows with IntrnMatch 0 have no partner, so they go straight to the output and are marked
        ' deleted. AcceptChanges then removes them from dttF.
        For aa = 0 To dttF.Rows.Count - 1
            If dttF.Rows(aa)("IntrnMatch") = 0 Then
                Dim r As DataRow = dtt.NewRow
                For bb = 0 To dttF.Columns.Count - 1
                    r(bb) = dttF.Rows(aa)(bb)
                Next
                dtt.Rows.Add(r)
                dttF.Rows(aa).Delete()
            End If
        Next
        dttF.AcceptChanges()

        ' The unmatched rows of dttP are handled the same way.
        For aa = 0 To dttP.Rows.Count - 1
            If dttP.Rows(aa)("IntrnMatch") = 0 Then
                Dim r As DataRow = dtt.NewRow
                For bb = 0 To dttP.Columns.Count - 1
                    r(bb) = dttP.Rows(aa)(bb)
                Next
                dtt.Rows.Add(r)
                dttP.Rows(aa).Delete()
            End If
        Next
        dttP.AcceptChanges()


        Dim LPagos, LFacturas As Integer
        LPagos = dttP.Rows.Count
        LFacturas = dttF.Rows.Count
        Dim tDoctotal As Decimal
        ' Each remaining dttF row is netted against the dttP rows whose Intrnmatch and CardCode
        ' match, compared as strings.
        For aa = 0 To dttF.Rows.Count - 1
            For bb = 0 To dttP.Rows.Count - 1
                If dttP.Rows(bb)("Intrnmatch").ToString = dttF.Rows(aa)("Intrnmatch").ToString And dttP.Rows(bb)("CardCode").ToString = dttF.Rows(aa)("CardCode").ToString Then


                    ' Under PXC a positive net stays on the dttP row and a negative net on the
                    ' dttF row. Example: 100 and -30 give 70, so the dttP row becomes 70, the dttF
                    ' row is deleted and the scan stops. With -100 and 30 the dttF row becomes
                    ' -70, the dttP row is deleted and scanning goes on to the next dttP row.
                    If ltipo = "PXC" Then
                        If decimales Then
                            tDoctotal = dttF.Rows(aa)("Doctotal") + dttP.Rows(bb)("Doctotal")
                        Else
                            tDoctotal = Math.Round(dttF.Rows(aa)("Doctotal"), 0) + Math.Round(dttP.Rows(bb)("Doctotal"), 0)
                        End If
                        ' A zero net cancels both rows of the pair.
                        Select Case tDoctotal
                            Case Is = 0
                                dttF.Rows(aa).Delete()
                                dttP.Rows(bb).Delete()
                                Exit For
                            Case Is > 0
                                If decimales Then
                                    dttP.Rows(bb)("Doctotal") = dttF.Rows(aa)("Doctotal") + dttP.Rows(bb)("Doctotal")
                                Else
                                    dttP.Rows(bb)("Doctotal") = Math.Round(dttF.Rows(aa)("Doctotal"), 0) + Math.Round(dttP.Rows(bb)("Doctotal"), 0)
                                End If
                                dttF.Rows(aa).Delete()
                                Exit For
                            Case Is < 0
                                If decimales Then
                                    dttF.Rows(aa)("Doctotal") = dttP.Rows(bb)("Doctotal") + dttF.Rows(aa)("Doctotal")
                                Else
                                    dttF.Rows(aa)("Doctotal") = Math.Round(dttP.Rows(bb)("Doctotal"), 0) + Math.Round(dttF.Rows(aa)("Doctotal"), 0)
                                End If

                                dttP.Rows(bb).Delete()
                        End Select
                    End If
                    ' CXC mirrors PXC. A positive net stays on the dttF row and scanning goes on;
                    ' a negative net moves to the dttP row and ends the scan. Example: 100 and -30
                    ' leave 70 on the dttF row, and the dttP row is deleted.
                    If ltipo = "CXC" Then
                        If decimales Then
                            tDoctotal = dttF.Rows(aa)("Doctotal") + dttP.Rows(bb)("Doctotal")
                        Else
                            tDoctotal = Math.Round(dttF.Rows(aa)("Doctotal"), 0) + Math.Round(dttP.Rows(bb)("Doctotal"), 0)
                        End If

                        Select Case tDoctotal
                            Case Is = 0
                                dttF.Rows(aa).Delete()
                                dttP.Rows(bb).Delete()
                                Exit For
                            Case Is > 0
                                If decimales Then
                                    dttF.Rows(aa)("Doctotal") = dttF.Rows(aa)("Doctotal") + dttP.Rows(bb)("Doctotal")
                                Else
                                    dttF.Rows(aa)("Doctotal") = Math.Round(dttF.Rows(aa)("Doctotal"), 0) + Math.Round(dttP.Rows(bb)("Doctotal"), 0)
                                End If
                                dttP.Rows(bb).Delete()
                            Case Is < 0
                                If decimales Then
                                    dttP.Rows(bb)("Doctotal") = dttP.Rows(bb)("Doctotal") + dttF.Rows(aa)("Doctotal")
                                Else
                                    dttP.Rows(bb)("Doctotal") = Math.Round(dttP.Rows(bb)("Doctotal"), 0) + Math.Round(dttF.Rows(aa)("Doctotal"), 0)
                                End If

                                dttF.Rows(aa).Delete()
                                Exit For
                        End Select
                    End If
                End If

            Next
            ' Committing after each dttF row removes the consumed dttP rows. Later dttF rows then
            ' neither match them again nor read a deleted row, which would throw.
            dttP.AcceptChanges()
        Next

        ' This removes the dttF rows deleted during netting; the rows that survive hold partial
        ' balances.
        dttF.AcceptChanges()

        ' Leftover rows from both sides go to the output. dttF keeps its rows, while dttP rows are
        ' only marked deleted and not committed.
        If dttF.Rows.Count > 0 Then
            For aa = 0 To dttF.Rows.Count - 1
                Dim r As DataRow = dtt.NewRow
                For bb = 0 To dttF.Columns.Count - 1
                    r(bb) = dttF.Rows(aa)(bb)
                Next
                dtt.Rows.Add(r)
            Next
        End If

        If dttP.Rows.Count > 0 Then
            For aa = 0 To dttP.Rows.Count - 1
                Dim r As DataRow = dtt.NewRow
                For bb = 0 To dttP.Columns.Count - 1
                    r(bb) = dttP.Rows(aa)(bb)
                Next
                dtt.Rows.Add(r)
                dttP.Rows(aa).Delete()
            Next
        End If

        ' dttSALDO is class-level state filled elsewhere, and its rows are appended as they are.
        If dttSALDO.Rows.Count > 0 Then
            For aa = 0 To dttSALDO.Rows.Count - 1
                Dim r As DataRow = dtt.NewRow
                For bb = 0 To dttSALDO.Columns.Count - 1
                    r(bb) = dttSALDO.Rows(aa)(bb)
                Next
                dtt.Rows.Add(r)
            Next
        End If

        ' Sorting the view does not reorder dtt.Rows, so rows are copied in view order into a
        ' fresh table. Copy followed by Clear gives the same schema with no rows. The sort also
        ' stays set on the caller's dtt view.
        Dim dvt As DataView = dtt.DefaultView
        dvt.Sort = "FormatCode,CardCode,Taxdate,DocNum, DocDuedate"
        dtt01 = dtt.Copy
        dtt01.Rows.Clear()
        For aa = 0 To dvt.Count - 1
            Dim r As DataRow = dtt01.NewRow
            For bb = 0 To dtt01.Columns.Count - 1
                r(bb) = dvt(aa)(bb)
            Next
            dtt01.Rows.Add(r)
        Next
        ' After this, every returned row has the Unchanged state.
        dtt01.AcceptChanges()
        Return dtt01


    End Function

    ''' <summary>
    ''' Runs the same balance merge and sort as the end of AnalizaPagosC, but without netting and
    ''' ordered by Lictradnum first. The caller's dtt itself gains the dttSALDO rows.
    ''' </summary>
    Private Function IncorporaSaldosR(dtt As DataTable) As DataTable
        Dim aa, bb As Integer
        Dim dtt01 As New DataTable
        Dim dvt As DataView
        Dim lMoneda As String


        If dttSALDO.Rows.Count > 0 Then
            For aa = 0 To dttSALDO.Rows.Count - 1
                Dim r As DataRow = dtt.NewRow
                For bb = 0 To dttSALDO.Columns.Count - 1
                    r(bb) = dttSALDO.Rows(aa)(bb)
                Next
                dtt.Rows.Add(r)
            Next
        End If

        ' Setting Sort on DefaultView leaves this order on the caller's table view as well.
        dvt = dtt.DefaultView
        dvt.Sort = "Lictradnum,FormatCode,Taxdate,DocNum,DocDueDate"


        dtt01 = dtt.Copy
        dtt01.Rows.Clear()
        For aa = 0 To dvt.Count - 1
            Dim r As DataRow = dtt01.NewRow
            For bb = 0 To dtt01.Columns.Count - 1
                r(bb) = dvt(aa)(bb)
            Next
            dtt01.Rows.Add(r)
        Next
        dtt01.AcceptChanges()
        Return dtt01



    End Function

End Class
