Imports System.Data.SqlClient
Imports System.Data
Partial Public Class OBJSCORE_SQL

#Region "Variables"
#End Region

#Region "Ventas 3328"
    Public Function GetVentas3328(IDF As String, IDFret As String, ICF As String, ICFret As String, tipofecha As String, desde As String, hasta As String, condicion As String, FECHA As String) As DataTable
        Dim dtVentas As New DataTable
        Dim SqlComm As New SqlClient.SqlCommand
        ' 13052020 CLASIF
        Dim valorNulo As String = GetINdicadorNulo()
        Dim sql As String
        ' UNION matches columns by position. Each summary select must therefore produce as many
        ' columns as a.*, CodSII and dias: six leading values, one SUM per column returned here,
        ' and six trailing values.
        Dim dtColsTOT As DataTable = GetColumnasTotVista3328()

        sql = " select a.*, isnull(b.u_codsii, '') CodSII , DATEDIFF ( day, a.FECHA , a.FechaCon ) dias " & _
             " from Libro_Ventas a left join dbo.[@ZOIDCSII] b on a.CLASIF = b.u_indicador and b.u_tipo = 'V' " & _
             " where ( FOLIO IS NOT NULL ) " & _
             " and  "

        If tipofecha = "E" Then
            sql &= " a.FECHA between " & desde & " and " & hasta
        Else
            sql &= " a.FECHACON between " & desde & " and " & hasta
        End If
        ' The ordinary part excludes TIPO 6 and 7, requires DOCUM > 0 and drops rows whose CLASIF
        ' equals valorNulo.
        sql &= " and (a.TIPO <> '6' and a.TIPO <> '7') AND A.DOCUM > 0 and isnull(a.CLASIF, '') <> '" & valorNulo & "' "

        sql &= " union "

        sql &= " select a.*, isnull(b.u_codsii, '') CodSII , DATEDIFF ( day, a.FECHA , a.FechaCon ) dias  "
        sql &= " from Libro_Ventas a left join dbo.[@ZOIDCSII] b on a.CLASIF = b.u_indicador and b.u_tipo = 'V'  "
        ' The inner join keeps only documents that have a [@ZNUL1] entry with a positive U_NUMERO,
        ' matched on NUMERO and TIPO. This part has no FOLIO or DOCUM condition and always filters
        ' on FECHA, whatever tipofecha is.
        sql &= " JOIN [@ZNUL1] AS Z on a.NUMERO = Z.U_NUMERO and a.TIPO = Z.U_TIPO and isnull(z.U_NUMERO, 0) > 0 "
        sql &= " where   a.FECHA between " & desde & " and " & hasta
        sql &= " and (a.TIPO <> '6' and a.TIPO <> '7') and isnull(a.CLASIF, '') <> '" & valorNulo & "' "

        ' 20200123 EXENTO POR CENTRO DE COSTO 
        sql &= " UNION "
        ' The leading values of a summary row are TIPO, the literal '0', an empty string, hasta,
        ' another empty string and a label chosen by TIPO.
        sql &= " select TIPO,'0',''," & hasta & ",'', "
        sql &= " Case TIPO "
        sql &= " when '6' then '** RESUMEN BOLETAS IVA_AFECTO **' "
        sql &= " when '7' then '** RESUMEN BOLETAS IVA_EXENTO **' "
        sql &= " ELSE '' END, "

        For i = 0 To dtColsTOT.Rows.Count - 1
            ' Amounts are summed as absolute values. For example, rows of -100 and 50 give 150.
            sql &= " SUM(ABS(" & dtColsTOT.Rows(i)(0) & "))"
            sql &= ","
        Next

        ' The trailing values are an empty string, the grouped CLASIF, hasta again, 0, the grouped
        ' CodSII and 0 in the dias position.
        sql &= " '',CLASIF," & hasta & ",0,CodSII,0 "

        sql &= " from "
        sql &= " ( "
        sql &= " select a.*, isnull(b.u_codsii, '') CodSII , DATEDIFF ( day, a.FECHA , a.FechaCon ) dias " & _
               " from Libro_Ventas a left join dbo.[@ZOIDCSII] b on a.CLASIF = b.u_indicador and b.u_tipo = 'V' " & _
               " where ( FOLIO IS NOT NULL ) " & _
               " and  "

        If tipofecha = "E" Then
            sql &= " a.FECHA between " & desde & " and " & hasta
        Else
            sql &= " a.FECHACON between " & desde & " and " & hasta
        End If
        ' This subquery applies the same date and DOCUM filters as the ordinary part but keeps
        ' only TIPO 6 and 7.
        sql &= " and (a.TIPO in ('6','7')) AND A.DOCUM > 0 and isnull(a.CLASIF, '') <> '" & valorNulo & "' "
        sql &= " ) X "
        ' One summary row is produced per distinct combination of TIPO, CLASIF and CodSII.
        sql &= " group by TIPO,CLASIF,CodSII "

        ' 20200123 NULAS

        sql &= " UNION "
        sql &= " select TIPO,'0',''," & hasta & ",'', "
        sql &= " Case TIPO "
        sql &= " when '6' then '** RESUMEN BOLETAS NULAS IVA_AFECTO **' "
        sql &= " when '7' then '** RESUMEN BOLETAS NULAS IVA_EXENTO **' "
        sql &= " ELSE '' END, "

        For i = 0 To dtColsTOT.Rows.Count - 1
            sql &= " SUM(ABS(" & dtColsTOT.Rows(i)(0) & "))"
            sql &= ","
        Next

        sql &= " '',CLASIF," & hasta & ",0,CodSII,0 "

        sql &= " from "
        sql &= " ( "
        sql &= " select a.*, isnull(b.u_codsii, '') CodSII , DATEDIFF ( day, a.FECHA , a.FechaCon ) dias  "
        sql &= " from Libro_Ventas a left join dbo.[@ZOIDCSII] b on a.CLASIF = b.u_indicador and b.u_tipo = 'V'  "
        sql &= " JOIN [@ZNUL1] AS Z on a.NUMERO = Z.U_NUMERO and a.TIPO = Z.U_TIPO and isnull(z.U_NUMERO, 0) > 0 "
        sql &= " where   a.FECHA between " & desde & " and " & hasta
        ' The voided-ticket totals take no CLASIF filter and always use FECHA.
        sql &= " and (a.TIPO in ('6','7')) "
        sql &= " ) X "
        sql &= " group by TIPO,CLASIF,CodSII "

        Try
            ' The combined query has no ORDER BY, so row order is whatever the server returns.
            dtVentas = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetVentas3328")
        End Try

        Return dtVentas
    End Function

    ''' <summary>
    ''' Lists the Libro_Ventas columns, in ordinal order, that are not in the excluded set of key,
    ''' text and date fields. These are the columns GetVentas3328 sums.
    ''' </summary>
    Public Function GetColumnasTotVista3328() As DataTable

        Dim sql As String
        sql = ""
        sql = " select Column_NAme from information_schema.columns " & _
              " where TABLE_NAME = 'libro_ventas'  " & _
              " and column_name not in " & _
              " ('TIPO', 'DOCUM', 'NUMERO', 'FECHA', 'RUT', 'DESCRIPCION', 'FOLIO', 'CLASIF', 'FECHACON', 'DOCENTRY', 'DUMMY' ) " & _
              " order by ORDINAL_POSITION  "

        Dim dt As New DataTable
        Try
            dt = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetColumnasTotVista3328")
        End Try

        Return dt
    End Function
#End Region

#Region "Ventas 3328_SY"
    ''' <summary>
    ''' Gives the same column list for Libro_Ventas_SY; it drives the sums in GetVentas3328_SY.
    ''' </summary>
    Public Function GetColumnasTotVista3328_SY() As DataTable

        Dim sql As String
        sql = ""
        sql = " select Column_NAme from information_schema.columns " & _
              " where TABLE_NAME = 'libro_ventas_sy'  " & _
              " and column_name not in " & _
              " ('TIPO', 'DOCUM', 'NUMERO', 'FECHA', 'RUT', 'DESCRIPCION', 'FOLIO', 'CLASIF', 'FECHACON', 'DOCENTRY', 'DUMMY' ) " & _
              " order by ORDINAL_POSITION  "

        Dim dt As New DataTable
        Try
            dt = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetColumnasTotVista3328")
        End Try

        Return dt
    End Function

    Public Function GetCompras3327_SY(IDF As String, IDFret As String, ICF As String, ICFret As String, tipofecha As String, desde As String, hasta As String, condicion As String, FECHA As String) As DataTable
        Dim dtVentas As New DataTable
        Dim SqlComm As New SqlClient.SqlCommand
        ' 20200513 Centro de costo 'Situación Precaria'
        Dim valorNulo As String = GetINdicadorNulo()

        Dim sql As String
        sql = " select a.*  " & _
             " , isnull(b.u_codsii, '') CodSII , a.FechaCon , DATEDIFF ( day, a.FECHA , a.FechaCon ) dias " & _
             " from Libro_Compras_SY a left join dbo.[@ZOIDCSII] b on a.CLASIF = b.u_indicador and b.u_tipo = 'C' " & _
             " where ( a.clasif <> '" & valorNulo & "' or a.CLASIF IS NULL ) " & _
             "and ( "

        If tipofecha = "E" Then
            sql &= " a.FECHA between " & desde & " and " & hasta
        Else
            sql &= " a.FECHACON between " & desde & " and " & hasta
        End If
        sql &= " ) ORDER BY 1, 2, 3  "

        Try
            dtVentas = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetColumnasTotVista3328")
        End Try

        Return dtVentas
    End Function

    ''' <summary>
    ''' Builds the same four-part union as GetVentas3328, but over Libro_Ventas_SY and that table's
    ''' own total columns.
    ''' </summary>
    Public Function GetVentas3328_SY(IDF As String, IDFret As String, ICF As String, ICFret As String, tipofecha As String, desde As String, hasta As String, condicion As String, FECHA As String) As DataTable
        Dim dtVentas As New DataTable
        Dim SqlComm As New SqlClient.SqlCommand
        ' 13052020 CLASIF
        Dim valorNulo As String = GetINdicadorNulo()
        Dim sql As String
        Dim dtColsTOT As DataTable = GetColumnasTotVista3328_SY()

        sql = " select a.*, isnull(b.u_codsii, '') CodSII , DATEDIFF ( day, a.FECHA , a.FechaCon ) dias " & _
             " from Libro_Ventas_SY a left join dbo.[@ZOIDCSII] b on a.CLASIF = b.u_indicador and b.u_tipo = 'V' " & _
             " where ( FOLIO IS NOT NULL ) " & _
             " and  "

        If tipofecha = "E" Then
            sql &= " a.FECHA between " & desde & " and " & hasta
        Else
            sql &= " a.FECHACON between " & desde & " and " & hasta
        End If
        sql &= " and (a.TIPO <> '6' and a.TIPO <> '7') AND A.DOCUM > 0 and isnull(a.CLASIF, '') <> '" & valorNulo & "' "

        sql &= " union "

        sql &= " select a.*, isnull(b.u_codsii, '') CodSII , DATEDIFF ( day, a.FECHA , a.FechaCon ) dias  "
        sql &= " from Libro_Ventas_SY a left join dbo.[@ZOIDCSII] b on a.CLASIF = b.u_indicador and b.u_tipo = 'V'  "
        sql &= " JOIN [@ZNUL1] AS Z on a.NUMERO = Z.U_NUMERO and a.TIPO = Z.U_TIPO and isnull(z.U_NUMERO, 0) > 0 "
        sql &= " where   a.FECHA between " & desde & " and " & hasta
        sql &= " and (a.TIPO <> '6' and a.TIPO <> '7') and isnull(a.CLASIF, '') <> '" & valorNulo & "' "


        ' 20200123 EXENTO POR CENTRO DE COSTO 
        sql &= " UNION "
        sql &= " select TIPO,'0',''," & hasta & ",'', "
        sql &= " Case TIPO "
        sql &= " when '6' then '** RESUMEN BOLETAS IVA_AFECTO **' "
        sql &= " when '7' then '** RESUMEN BOLETAS IVA_EXENTO **' "
        sql &= " ELSE '' END, "

        ' One absolute-value SUM is emitted per total column, in the order returned by
        ' GetColumnasTotVista3328_SY.
        For i = 0 To dtColsTOT.Rows.Count - 1
            sql &= " SUM(ABS(" & dtColsTOT.Rows(i)(0) & "))"
            sql &= ","
        Next

        sql &= " '',CLASIF," & hasta & ",0,CodSII,0 "

        sql &= " from "
        sql &= " ( "
        sql &= " select a.*, isnull(b.u_codsii, '') CodSII , DATEDIFF ( day, a.FECHA , a.FechaCon ) dias " & _
               " from Libro_Ventas_SY a left join dbo.[@ZOIDCSII] b on a.CLASIF = b.u_indicador and b.u_tipo = 'V' " & _
               " where ( FOLIO IS NOT NULL ) " & _
               " and  "

        If tipofecha = "E" Then
            sql &= " a.FECHA between " & desde & " and " & hasta
        Else
            sql &= " a.FECHACON between " & desde & " and " & hasta
        End If
        sql &= " and (a.TIPO in ('6','7')) AND A.DOCUM > 0 and isnull(a.CLASIF, '') <> '" & valorNulo & "' "
        sql &= " ) X "
        sql &= " group by TIPO,CLASIF,CodSII "

        ' 20200123 NULAS

        sql &= " UNION "
        sql &= " select TIPO,'0',''," & hasta & ",'', "
        sql &= " Case TIPO "
        sql &= " when '6' then '** RESUMEN BOLETAS NULAS IVA_AFECTO **' "
        sql &= " when '7' then '** RESUMEN BOLETAS NULAS IVA_EXENTO **' "
        sql &= " ELSE '' END, "

        ' This loop repeats the same column sums for the voided-ticket totals, keeping the union
        ' widths equal.
        For i = 0 To dtColsTOT.Rows.Count - 1
            sql &= " SUM(ABS(" & dtColsTOT.Rows(i)(0) & "))"
            sql &= ","
        Next

        sql &= " '',CLASIF," & hasta & ",0,CodSII,0 "

        sql &= " from "
        sql &= " ( "
        sql &= " select a.*, isnull(b.u_codsii, '') CodSII , DATEDIFF ( day, a.FECHA , a.FechaCon ) dias  "
        sql &= " from Libro_Ventas_SY a left join dbo.[@ZOIDCSII] b on a.CLASIF = b.u_indicador and b.u_tipo = 'V'  "
        sql &= " JOIN [@ZNUL1] AS Z on a.NUMERO = Z.U_NUMERO and a.TIPO = Z.U_TIPO and isnull(z.U_NUMERO, 0) > 0 "
        sql &= " where   a.FECHA between " & desde & " and " & hasta
        sql &= " and (a.TIPO in ('6','7')) "
        sql &= " ) X "
        sql &= " group by TIPO,CLASIF,CodSII "

        Try
            dtVentas = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetVentas3328_SY")
        End Try

        Return dtVentas
    End Function
#End Region

#Region "IVA Compras Año Anterior/posterior"
    ''' <summary>
    ''' Sums the tax column for ICF over LIBRO_COMPRAS rows booked (FECHACON) inside the period
    ''' whose document date is before FECHA. The column is the code's U_lname when the code is found
    ''' and that name is non-blank; otherwise ICF itself is used as the column name.
    ''' </summary>
    Public Function GetIVAComprasAñoAnterior(ICF As String, desde As String, hasta As String, FECHA As String) As Decimal
        Dim campo As String
        Dim dt As New DataTable

        ' 13052020 CLASIF
        Dim valorNulo As String = GetINdicadorNulo()

        If ICF <> "" Then
            dt = GetTaxCode(ICF)
            If dt.Rows.Count <> 0 AndAlso Trim(dt.Rows(0).Item("U_lname").ToString) <> "" Then
                campo = Trim(dt.Rows(0).Item("U_lname").ToString)
            Else
                campo = ICF
            End If
            dt.Clear()
        Else
            campo = ""
        End If

        Dim sql As String
        sql = "SELECT SUM(" & campo & ") AS IVA FROM LIBRO_COMPRAS WHERE FECHACON BETWEEN " & desde & "  AND " & hasta & " AND FECHA < " & FECHA & " and (CLASIF <> '" & valorNulo & "' or CLASIF IS NULL) "
        Dim total As Decimal
        Dim aux As Long
        oRss = DirectCast(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

        Try
            oRss.DoQuery(sql)
            ' total is truncated to a whole number through Val and the Long aux. Val yields a
            ' Double, and assigning it to Long rounds to the nearest integer, with ties going to
            ' even: 1234.5 becomes 1234 and 1235.5 becomes 1236. If the query throws, 0 is
            ' returned.
            total = oRss.Fields.Item("IVA").Value
            aux = Val(total)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetIVAComprasAñoAnterior")
        End Try
        ' The recordset is released whether or not the query failed.
        LiberarObjetos(oRss)

        Return aux
    End Function

    ''' <summary>
    ''' Mirror of the previous method: it sums documents dated (FECHA) inside the period but booked
    ''' (FECHACON) after FECHA, with the same column lookup and rounding.
    ''' </summary>
    Public Function GetIVAComprasAñoPosterior(ICF As String, desde As String, hasta As String, FECHA As String) As Decimal
        Dim campo As String
        Dim dt As New DataTable

        ' 13052020 CLASIF
        Dim valorNulo As String = GetINdicadorNulo()

        If ICF <> "" Then
            dt = GetTaxCode(ICF)
            If dt.Rows.Count <> 0 AndAlso Trim(dt.Rows(0).Item("U_lname").ToString) <> "" Then
                campo = Trim(dt.Rows(0).Item("U_lname").ToString)
            Else
                campo = ICF
            End If
            dt.Clear()
        Else
            campo = ""
        End If

        Dim sql As String
        sql = "SELECT SUM(" & campo & ") AS IVA FROM LIBRO_COMPRAS WHERE FECHA BETWEEN " & desde & "  AND " & hasta & " AND FECHACON > " & FECHA & " and (CLASIF <> '" & valorNulo & "' or CLASIF IS NULL)"
        Dim total As Decimal
        Dim aux As Long
        oRss = DirectCast(diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)

        Try
            oRss.DoQuery(sql)
            total = oRss.Fields.Item("IVA").Value
            aux = Val(total)

        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetIVAComprasAñoPosterior")
        End Try
        LiberarObjetos(oRss)
        Return aux
    End Function

#End Region

#Region "GLANATRX"
    ''' <summary>
    ''' Returns one opening-balance row per account, summing Debit, Credit and DocTotal of
    ''' GLANATRX_V1 rows dated before al. criterio "D" compares Taxdate and "C" compares Refdate;
    ''' any other value leaves sql as Nothing. All other columns are constants, with al as Refdate
    ''' and the fixed fecha literal as Taxdate and Duedate.
    ''' </summary>
    Public Function GetSaldosGLANATRX(criterio As String, Informe As String, Cuenta As String, al As String, condicion As String) As DataTable

        Dim sql As String = Nothing
        Dim fecha As String = "{d'1900-01-01'}"

        Select Case criterio
            Case "D"
                sql = "Select 0 as IntrnMatch, NULL as MthDate, 0 as Transtype,0 as Folionum,' ' as FolioPref, " & al & " as Refdate, " & fecha & " as Taxdate, " & fecha & " as Duedate, 0 as TransID, Account as Account, FormatCode as FormatCode," & _
                " Acctname as Acctname, 'Saldo Inicial' as memo,0 as MontoDoc, sum(Debit) as Debit, sum(credit) as Credit, sum(DOctotal) as Doctotal, 0 as SYSTotal, 0 as FCTotal, ' ' as FCcurrency, 0 as BaseRef, 0 as Createdby, ' ' as CardCode, ' ' as Lictradnum, ' ' as Cardname" & _
                " from GLANATRX_V1 WHERE  Taxdate < " & al
            Case "C"
                sql = "Select 0 as IntrnMatch, NULL as MthDate, 0 as Transtype,0 as Folionum,' ' as FolioPref, " & al & " as Refdate, " & fecha & " as Taxdate, " & fecha & " as Duedate, 0 as TransID, Account as Account, FormatCode as FormatCode," & _
                " Acctname as Acctname, 'Saldo Inicial' as memo,0 as MontoDoc, sum(Debit) as Debit, sum(credit) as Credit, sum(DOctotal) as Doctotal, 0 as SYSTotal, 0 as FCTotal, ' ' as FCcurrency, 0 as BaseRef, 0 as Createdby, ' ' as CardCode, ' ' as Lictradnum, ' ' as Cardname" & _
                " from GLANATRX_V1 WHERE  Refdate < " & al
        End Select

        ' Only Informe "GL" adds filters. Cuenta is matched against FormatCode with its quotes
        ' doubled, and condicion is appended after AND exactly as given.
        Select Case Informe
            Case "GL"
                If Cuenta <> "" Then
                    sql &= " AND FormatCode = '" & Cuenta.Replace("'", "''") & "'"
                End If
                If condicion <> "" Then
                    sql &= " AND " & condicion
                End If
        End Select

        ' Grouping by Account, FormatCode and Acctname yields one balance row per account.
        sql &= "GROUP BY Account, FormatCode, Acctname"

        Dim dt As New DataTable

        Try
            dt = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetSaldosGLANATRX")
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns the detail rows of GLANATRX_V1 in the range, using the same criterio date choice and
    ''' GL filters as GetSaldosGLANATRX. The result has no ORDER BY.
    ''' </summary>
    Public Function GetGLANATRX(criterio As String, Informe As String, Cuenta As String, desde As String, hasta As String, condicion As String) As DataTable

        Dim sql As String = Nothing
        Select Case criterio
            Case "D"
                sql = "Select * FROM GLANATRX_V1 WHERE  Taxdate BETWEEN " & desde & " and " & hasta
            Case "C"
                sql = "Select * FROM GLANATRX_V1 WHERE  Refdate BETWEEN " & desde & " and " & hasta
        End Select

        Select Case Informe
            Case "GL"

                If Cuenta <> "" Then
                    sql &= " AND FormatCode = '" & Cuenta.Replace("'", "''") & "'"
                End If
                If condicion <> "" Then
                    sql &= " AND " & condicion
                End If
        End Select

        Dim dt As New DataTable
        Try
            dt = DoQueryResultDT(sql)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetGLANATRX")
        End Try

        Return dt
    End Function

#End Region

End Class
