Partial Public Class OBJSCORE_SQL

    ''' <summary>
    ''' Builds and runs one EXEC of SBO_SP_AROPNFIL_ANALITICO and returns its result set. On any
    ''' error the message is shown with the suffix " GetConfig" and an empty DataTable is returned,
    ''' so callers cannot tell a failure from an account with no rows.
    ''' </summary>
    Public Function Carga_Analisis_V2007(Criterio As String, Informe As String, Cuenta As String, rut As String, desde As String, hasta As String, condicion As String, decimales As Boolean, Historico As String, hasta1 As String, tipoLibro As String) As DataTable
        Dim query As String
        ' estado starts as "1" so that CInt(estado) can pass 1 to the four GetCuenta_v2007 lookups
        ' below. It is then overwritten with a quoted letter before the query is built.
        Dim estado = "1"
        ' Cuenta is quoted with its apostrophes doubled, and the same literal is sent as both the
        ' code and the name arguments of the procedure.
        Dim codigoCta = "'" & Replace(Cuenta, "'", "''") & "'"
        Dim nombrecta = "'" & Replace(Cuenta, "'", "''") & "'"
        ' Each of these four values comes from GetCuenta_v2007 and is wrapped in single quotes,
        ' but apostrophes inside it are not doubled.
        Dim rutmenorigual = "'" & GetCuenta_v2007("Rutmenor", CInt(estado), "") & "'"
        Dim rutmayorigual = "'" & GetCuenta_v2007("Rutmayor", CInt(estado), "") & "'"
        Dim licmenorigual = "'" & GetCuenta_v2007("Licmenor", CInt(estado), "") & "'"
        Dim licmayorigual = "'" & GetCuenta_v2007("Licmayor", CInt(estado), "") & "'"


        ' Only slashes are turned into dashes. hasta1 and hasta go into the EXEC unquoted, so
        ' callers must pass them already in a form the procedure's argument list accepts.
        hasta1 = Replace(hasta1, "/", "-")
        ' Position 2 is the first character of Cuenta, because codigoCta begins with the opening
        ' quote. For example, Cuenta "1105" gives "'1105'", Mid returns "1" and estado becomes
        ' 'C', while "2105" gives 'S'.
        If Mid(codigoCta, 2, 1) = "1" Then
            estado = "'C'"
        Else
            estado = "'S'"
        End If
        Dim Codautomaticos As String
        ' The chosen list fills the last three procedure arguments: two codes plus an empty
        ' literal, with '02CM' common to both book types.
        Select Case tipoLibro
            Case "TR" 'TRASLADO 
                Codautomaticos = "'01TR','02CM',''"
            Case "IF" 'INICIO DE FOLIO
                Codautomaticos = "'03IF','02CM',''"
        End Select


        ACTUALIZAR_TABLA_BRANCH()
        ' The argument order must match the procedure: estado, code, name, hasta1, hasta, the four
        ' GetCuenta_v2007 values, then the three automatic codes.
        query = " EXEC SBO_SP_AROPNFIL_ANALITICO " & estado & "," & codigoCta & "," & nombrecta & "," & hasta1 & "," & hasta & "," & rutmenorigual & "," & rutmayorigual & "," & licmenorigual & "," & licmayorigual & "," & Codautomaticos
        Dim Tabla As New DataTable
        Try
            Tabla = DoQueryResultDT(query)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetConfig")
        End Try

        Return Tabla
    End Function

    Public Function DeleteZLIB(ano As Integer, condicion As String) As Integer
        Dim res As Integer
        Dim sqlstr As String
        If condicion = "" Then
            ' The left join matches a [@ZBPL1] row when its U_BPLId equals J.U_BPLId, and matches
            ' every J row when U_BPLId is NULL or -1. The inner join to [@ZBPL2] then drops J rows
            ' that matched nothing or whose user is not listed there. For example, with a single
            ' [@ZBPL1] row (U_BPLId 3, user present in [@ZBPL2]), only year rows with U_BPLId 3
            ' are deleted.
            sqlstr = " DELETE [@ZLIB1] FROM   [@ZLIB1] J Left Join (Select U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 On (Case When ISNULL(ZB1.U_BPLId, (-1)) = (-1) Then (-1)  Else J.U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr  WHERE  U_ano = " & ano
        Else
            ' condicion is appended as raw SQL after " And ", so it must be a complete predicate
            ' that may use the aliases J, ZB1 and ZB2.
            sqlstr = " DELETE [@ZLIB1] FROM   [@ZLIB1] J Left Join(Select U_BPLId, U_BPLUsr FROM [@ZBPL1]) ZB1 On (Case When ISNULL(ZB1.U_BPLId, (-1)) = (-1) Then (-1)  Else J.U_BPLId END) = ISNULL(ZB1.U_BPLId,(-1)) JOIN (SELECT U_BPLUsr FROM [@ZBPL2]) ZB2 ON ZB1.U_BPLUsr = ZB2.U_BPLUsr  WHERE  U_ano = " & ano & " And " & condicion
        End If
        ACTUALIZAR_TABLA_BRANCH()
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(sqlstr)
            res = 1
        Finally
            Consultas.LiberarObjetos(oRss)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Invariant culture keeps the decimal separator a dot whatever the regional settings are.
    ''' 1234.5 becomes "1234.5" rather than "1234,5", which would split into two values in a VALUES
    ''' list.
    ''' </summary>
    Private Function NumSql(valor As Decimal) As String
        Return valor.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns 1 when the insert runs and 0 on any error. The exception is swallowed, and the
    ''' recordset is released on both paths.
    ''' </summary>
    Public Function InsertZHON(ano As Integer, rut As String, nombre As String, Bruto_01 As Decimal, Reten_01 As Decimal, Bruto_02 As Decimal, Reten_02 As Decimal, Bruto_03 As Decimal, Reten_03 As Decimal, Bruto_04 As Decimal, Reten_04 As Decimal, Bruto_05 As Decimal, Reten_05 As Decimal, Bruto_06 As Decimal, Reten_06 As Decimal, Bruto_07 As Decimal, Reten_07 As Decimal, Bruto_08 As Decimal, Reten_08 As Decimal, Bruto_09 As Decimal, Reten_09 As Decimal, Bruto_10 As Decimal, Reten_10 As Decimal, Bruto_11 As Decimal, Reten_11 As Decimal, Bruto_12 As Decimal, Reten_12 As Decimal, Bruto_Acum As Decimal, Reten_Acum As Decimal, certif As Integer) As Integer
        ' Code joins the four-digit year and the eight-digit certificate number, so ano 7 and
        ' certif 15 give 000700000015. Name is the year, a dash and the trimmed rut. The twelve
        ' monthly Bruto/Reten pairs and the two totals then follow in column order.
        Dim sqlstr As String = "INSERT INTO [@ZHON1] " &
            "([Code],[Name],[U_ano],[U_rut],[U_Nombre],[U_Bruto_01],[U_Reten_01],[U_Bruto_02],[U_Reten_02],[U_Bruto_03],[U_Reten_03],[U_Bruto_04],[U_Reten_04],[U_Bruto_05],[U_Reten_05],[U_Bruto_06],[U_Reten_06],[U_Bruto_07],[U_Reten_07],[U_Bruto_08],[U_Reten_08],[U_Bruto_09],[U_Reten_09],[U_Bruto_10],[U_Reten_10],[U_Bruto_11],[U_Reten_11],[U_Bruto_12],[U_Reten_12],[U_Bruto_Ac],[U_Reten_Ac],[U_Certif]) " &
            "VALUES (" & Format(ano, "0000") & Format(certif, "00000000") & ",'" & Format(ano, "0000") & "-" & Replace(Trim(rut), "'", "''") & "'," & ano & ",'" & Replace(Trim(rut), "'", "''") & "','" & Replace(Trim(nombre), "'", "''") & "'," & NumSql(Bruto_01) & "," & NumSql(Reten_01) & "," & NumSql(Bruto_02) & "," & NumSql(Reten_02) & "," & NumSql(Bruto_03) & "," & NumSql(Reten_03) & "," & NumSql(Bruto_04) & "," & NumSql(Reten_04) & "," & NumSql(Bruto_05) & "," & NumSql(Reten_05) & "," & NumSql(Bruto_06) & "," & NumSql(Reten_06) & "," & NumSql(Bruto_07) & "," & NumSql(Reten_07) & "," & NumSql(Bruto_08) & "," & NumSql(Reten_08) & "," & NumSql(Bruto_09) & "," & NumSql(Reten_09) & "," & NumSql(Bruto_10) & "," & NumSql(Reten_10) & "," & NumSql(Bruto_11) & "," & NumSql(Reten_11) & "," & NumSql(Bruto_12) & "," & NumSql(Reten_12) & "," & NumSql(Bruto_Acum) & "," & NumSql(Reten_Acum) & "," & certif & ")"
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The statement is passed to SP_PROCEDIMIENTO_SQL as a string literal, so every
            ' apostrophe is doubled a second time. A name A'B, already written as A''B, reaches
            ' the EXEC as A''''B and is unescaped once by each SQL parse.
            sqlstr = Replace(sqlstr, "'", "''")
            sqlstr = "EXEC SP_PROCEDIMIENTO_SQL '" & sqlstr & "'"
            oRss.DoQuery(sqlstr)
            Consultas.LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            Consultas.LiberarObjetos(oRss)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Condicion becomes the whole WHERE clause, so a non-empty predicate is required. Returns True
    ''' whenever the delete runs; database errors propagate after the recordset is released.
    ''' </summary>
    Public Function DeleteZHON(Condicion As String) As Boolean
        Dim sqlstr As String = "Delete FROM [@ZHON1] where " & Condicion
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(sqlstr)
        Finally
            Consultas.LiberarObjetos(oRss)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' tabla is prefixed with dbo. and inserted unquoted. Any error, including a missing table,
    ''' yields False rather than an exception.
    ''' </summary>
    Public Function TruncarTabla(tabla As String) As Boolean
        Dim sqlstr As String = "Truncate table dbo." & tabla
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sqlstr)
            Consultas.LiberarObjetos(oRss)
            Return True
        Catch ex As Exception
            Consultas.LiberarObjetos(oRss)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other getters, condicion is appended after the join without a WHERE keyword. It
    ''' must therefore carry its own WHERE or ORDER BY clause, and it can refer to the aliases F and
    ''' W.
    ''' </summary>
    Public Function GetPrefijos(condicion As String) As DataTable
        Dim sqlstr As String
        If condicion = "" Then
            sqlstr = "select F.*,W.Name as Name2 from [@ZFOL1] F JOIN [@ZWHS1] W on F.U_WhsCode = W.Code"
        Else
            sqlstr = "select F.*,W.Name as Name2 from [@ZFOL1] F JOIN [@ZWHS1] W on F.U_WhsCode = W.Code " & condicion
        End If
        Dim Tabla As New DataTable
        Try
            Tabla = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetPrefijos")
        End Try
        Return Tabla
    End Function

    ''' <summary>
    ''' condicion is placed after WHERE, and an empty string returns every warehouse row. On error
    ''' the message is shown and an empty table is returned.
    ''' </summary>
    Public Function GetBodegas(condicion As String) As DataTable
        Dim sqlstr As String
        If condicion = "" Then
            sqlstr = "Select * from dbo.[@ZWHS1]"
        Else
            sqlstr = "Select * from dbo.[@ZWHS1] WHERE " & condicion
        End If
        Dim Tabla As New DataTable
        Try
            Tabla = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & " GetBodegas")
        End Try
        Return Tabla
    End Function


    ''' <summary>
    ''' Looks up the warehouse name in OWHS and returns "** No Registrada **" when no row matches.
    ''' Query errors propagate after the recordset is released.
    ''' </summary>
    Public Function GetDescBodega(Bodega As String) As String
        Dim sqlstr As String = "Select * from dbo.OWHS WHERE WhsCode = '" & Replace(Bodega, "'", "''") & "'"
        Dim Descripcion As String = "** No Registrada **"
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            oRss.DoQuery(sqlstr)
            If oRss.RecordCount > 0 Then
                Descripcion = oRss.Fields.Item("WhsName").Value
            End If
        Finally
            Consultas.LiberarObjetos(oRss)
        End Try
        Return Descripcion
    End Function

    ''' <summary>
    ''' Returns 1 after a successful update. When an exception is caught, the message is shown, and
    ''' since that path has no Return the function yields the Integer default 0.
    ''' </summary>
    Public Function UpdateBodegas(Bodega As String, Kardex_fg As String, lvBod_fg As String) As Integer
        Try
            Dim sqlstr As String = "UPDATE [@ZWHS1] set U_KardexFg = '" & Replace(Kardex_fg, "'", "''") & "', U_lvBodFg = '" & Replace(lvBod_fg, "'", "''") & "' WHERE Code = '" & Replace(Bodega, "'", "''") & "'"
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Apostrophes are doubled again because the whole UPDATE travels as a quoted argument
            ' of SP_PROCEDIMIENTO_SQL.
            sqlstr = Replace(sqlstr, "'", "''")
            sqlstr = "EXEC SP_PROCEDIMIENTO_SQL '" & sqlstr & "'"
            oRss.DoQuery(sqlstr)
            Consultas.LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            Consultas.LiberarObjetos(oRss)
            MessageBox.Show(ex.Message)
        End Try
    End Function


    Public Function GetZCON1() As DataTable
        Dim sqlstr As String = "Select * from dbo.[@ZCON1]"
        Dim Tabla As New DataTable
        Try
            Tabla = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetZCON1")
        End Try
        Return Tabla
    End Function

    Public Function GetZTAX(condicion As String) As DataTable
        Dim sqlstr As String = "Select TOP 1 Code from dbo.[@ZTAX1] WHERE U_Rate = 0 and U_Lc_fg = 'Y' "
        Dim Tabla As New DataTable
        Try
            Tabla = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetZTAX")
        End Try
        Return Tabla
    End Function

    Public Function GetZCLA(condicion As String) As DataTable
        Dim sqlstr As String
        If condicion = "" Then
            sqlstr = "Select * from dbo.[@ZCLA1]"
        Else
            sqlstr = "Select * from dbo.[@ZCLA1] WHERE " & condicion
        End If
        Dim Tabla As New DataTable
        Try
            Tabla = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetZCLA")
        End Try
        Return Tabla
    End Function

    Public Function GetZCLA_Cambia_Name(condicion As String) As DataTable
        Dim sqlstr As String
        sqlstr = " Select a.Code, a.Name, a.U_Libro, a.U_Clasif, b.Name AS OIDC_Name  from dbo.[@ZCLA1] a  left  join OIDC  b on b.code = a.Code where a.Name <>  b.Name "
        Dim Tabla As New DataTable
        Try
            Tabla = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetZCLA_Cambia_Name")
        End Try
        Return Tabla
    End Function


    ''' <summary>
    ''' orden goes in unquoted as an integer. Returns 1 when the update runs; database errors
    ''' propagate after the recordset is released.
    ''' </summary>
    Public Function UpdateZCLA(codigo As String, libro As String, orden As Integer) As Integer
        Dim sqlstr As String = "UPDATE [@ZCLA1] set U_libro = '" & Replace(libro, "'", "''") & "',U_clasif = " & orden & " WHERE code = '" & Replace(codigo, "'", "''") & "'"
        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        sqlstr = Replace(sqlstr, "'", "''")
        sqlstr = "EXEC SP_PROCEDIMIENTO_SQL '" & sqlstr & "'"
        Try
            oRss.DoQuery(sqlstr)
        Finally
            Consultas.LiberarObjetos(oRss)
        End Try
        Return 1
    End Function

    Public Function GetZFOL(condicion As String) As DataTable
        Dim sqlstr As String
        If condicion = "" Then
            sqlstr = "Select * from dbo.[@ZFOL1]"
        Else
            sqlstr = "Select * from dbo.[@ZFOL1] WHERE " & condicion
        End If
        Dim Tabla As New DataTable
        Try
            Tabla = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetZFOLe")
        End Try
        Return Tabla
    End Function


    Public Function UpdatezZFOL(tipoDoc As String, SerieName As String, folio As String, bodega As String, Status As String) As Integer
        Dim sqlstr As String
        If bodega <> "" Then
            sqlstr = "UPDATE dbo.[@ZFOL1] set U_Status = '" & Replace(Status, "'", "''") & "', U_Whscode = '" & Replace(bodega, "'", "''") & "', U_FolPref = '" & Replace(folio, "'", "''") & "' WHERE U_Tipo = '" & Replace(tipoDoc, "'", "''") & "' and U_SerName = '" & Replace(SerieName, "'", "''") & "'"
        Else
            sqlstr = "UPDATE dbo.[@ZFOL1] set U_Status = '" & Replace(Status, "'", "''") & "', U_FolPref = '" & Replace(folio, "'", "''") & "' WHERE U_Tipo = '" & Replace(tipoDoc, "'", "''") & "' and U_SerName = '" & Replace(SerieName, "'", "''") & "'"
        End If

        oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        sqlstr = Replace(sqlstr, "'", "''")
        sqlstr = "EXEC SP_PROCEDIMIENTO_SQL '" & sqlstr & "'"
        Try
            oRss.DoQuery(sqlstr)
        Finally
            Consultas.LiberarObjetos(oRss)
        End Try
        Return 1
    End Function


    ''' <summary>
    ''' condicion goes between WHERE and ORDER BY, so it must be a bare predicate. Results are
    ''' ordered by U_Lname in both branches.
    ''' </summary>
    Public Function GetTaxCodes(condicion As String) As DataTable
        Dim sqlstr As String
        If condicion = "" Then
            sqlstr = "Select * from dbo.[@ZTAX1] ORDER BY U_Lname "
        Else
            sqlstr = "Select * from dbo.[@ZTAX1] WHERE " & condicion & " ORDER BY U_Lname "
        End If
        Dim Tabla As New DataTable
        Try
            Tabla = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetTaxCodes")
        End Try
        Return Tabla

    End Function

    Public Function GetTaxCode(code As String) As DataTable
        Dim sqlstr As String = "Select * from dbo.[@ZTAX1] WHERE code = '" & Replace(code, "'", "''") & "'"
        Dim Tabla As New DataTable
        Try
            Tabla = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetTaxCode")
        End Try
        Return Tabla

    End Function
    ''' <summary>
    ''' Returns 0 with the message shown on any error, otherwise 1. The flag values are written as
    ''' given, without checking them.
    ''' </summary>
    Public Function UpdateTaxCodes(code As String, lc As String, lh As String, lv As String, lr As String, Lname As String, F3323 As String, Credito As String) As Integer
        Try
            Dim sqlstr As String = "UPDATE [@ZTAX1] set U_lc_fg = '" & Replace(lc, "'", "''") & "', U_lv_fg = '" & Replace(lv, "'", "''") & "', U_lh_fg = '" & Replace(lh, "'", "''") & "', U_lr_fg = '" & Replace(lr, "'", "''") & "', U_Lname = '" & Replace(Lname, "'", "''") & "', U_F3323 = '" & Replace(F3323, "'", "''") & "', U_Credito = '" & Replace(Credito, "'", "''") & "'  WHERE code = '" & Replace(code, "'", "''") & "'"
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            sqlstr = Replace(sqlstr, "'", "''")
            sqlstr = "EXEC SP_PROCEDIMIENTO_SQL '" & sqlstr & "'"
            oRss.DoQuery(sqlstr)
            Consultas.LiberarObjetos(oRss)
        Catch ex As Exception
            Consultas.LiberarObjetos(oRss)
            MessageBox.Show(ex.Message & "  UpdateTaxCodes")
            Return 0
        End Try
        Return 1
    End Function


    Public Function GetZFOL_Descrip(condicion As String) As DataTable
        Dim sqlstr As String
        ' Two parallel CASE chains map each ObjectCode/DocSubType pair to a type number and a
        ' label. For example, 13 with '--' gives '1' Factura Nacional, 14 with '--' gives '2' Nota
        ' Crédito, 203 with '--' gives '8', and any other pair gives '9' with 'XXXXXXXXX'. GROUP
        ' BY collapses duplicate series rows. The left join on U_Tipo and U_Series keeps series
        ' that have no @ZFOL1 row, with NULL Code and U_Descrip.
        sqlstr = " SELECT tipo, Descripcion,  NN.Series as Series, NN.Objectcode as ObjectCode , Z.Code, Z.U_Descrip FROM (SELECT (case when N.ObjectCode = '13' and N.docsubtype = '--' then '1' else case WHEN N.ObjectCode = '14' and N.docsubtype = '--' then '2' else case WHEN N.ObjectCode = '13' and N.docsubtype = 'DN' then '3' else case when N.ObjectCode = '13' and N.docsubtype = 'IE' then '4'  else case when N.ObjectCode = '13' and N.docsubtype = 'IX' then '5' else case when N.ObjectCode = '13' and N.docsubtype = 'IB' then '6' else case when N.ObjectCode = '13' and N.docsubtype = 'EB' then '7' else case when N.ObjectCode = '203' and N.docsubtype = '--' then '8' Else '9' End End End End End End End END) as Tipo, case when N.ObjectCode = '13' and N.docsubtype = '--' then 'Factura Nacional' else case WHEN N.ObjectCode = '14' and N.docsubtype = '--' then 'Nota Crédito' else case WHEN N.ObjectCode = '13' and N.docsubtype = 'DN' then 'Nota Débito'  else case when N.ObjectCode = '13' and N.docsubtype = 'IE' then 'Factura Exenta' else case when N.ObjectCode = '13' and N.docsubtype = 'IX' then 'Factura Exportación' else case when N.ObjectCode = '13' and N.docsubtype = 'IB' then 'Boleta' else case when N.ObjectCode = '13' and N.docsubtype = 'EB' then 'Boleta Exenta'  else case when N.ObjectCode = '203' and N.docsubtype = '--' then 'Factura Anticipada'  Else 'XXXXXXXXX'  End End End End End End End END as Descripcion,  N.Series as Series, N.Objectcode as ObjectCode from NNM1 N  WHERE N.ObjectCode = '13' or N.ObjectCode = '14' or N.ObjectCode = '203'  GROUP BY  N.ObjectCode,N.SeriesName,N.Docsubtype,N.FolioPref,N.Series ) AS NN LEFT JOIN [@ZFOL1] Z ON Z.U_Tipo = NN.Tipo And Z.U_Series = NN.Series "
        Dim Tabla As New DataTable
        Try
            Tabla = DoQueryResultDT(sqlstr)
        Catch ex As Exception
            MessageBox.Show(ex.Message & "  GetZFOL_Descrip")
        End Try
        Return Tabla

    End Function
    Public Function UpdatezZFOL_Descripcion(Descripcion As String, Codigo As String) As Integer
        Dim sqlstr As String = "UPDATE dbo.[@ZFOL1] set U_Descrip = '" & Replace(Descripcion, "'", "''") & "'  WHERE Code = '" & Replace(Codigo, "'", "''") & "'"
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            sqlstr = Replace(sqlstr, "'", "''")
            sqlstr = "EXEC SP_PROCEDIMIENTO_SQL '" & sqlstr & "'"
            oRss.DoQuery(sqlstr)
            Consultas.LiberarObjetos(oRss)
            Return 1
        Catch ex As Exception
            Consultas.LiberarObjetos(oRss)
            MessageBox.Show(ex.Message)
            Return 0
        End Try


    End Function


End Class
