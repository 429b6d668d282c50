Partial Public Class OBJSCORE_HANA

#Region "ZLIB"
    ''' <summary>
    ''' Deletes the analysis rows (every package but "GL") of one account and year from @ZLIB1,
    ''' limited to the branches the user may see, as GetCuentasAnalisis lists them.
    ''' </summary>
    Public Function DeleteZLIB_Analisis(ByVal ano As Integer, ByVal cuenta As String) As Integer
        Dim sql As String
        sql = "DELETE FROM """ & Generales.BaseHANA & """.""@ZLIB1"" " &
              " WHERE ""U_ano"" = " & ano & " AND ""U_Cuenta"" = '" & Replace(Trim(cuenta), "'", "''") & "' AND ""U_PkgID"" <> 'GL' " &
              " AND ""Code"" IN (SELECT J.""Code"" FROM """ & Generales.BaseHANA & """.""@ZLIB1"" J " &
              " LEFT JOIN (SELECT ""U_BPLId"", ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL1"") ZB1 " &
              " ON (CASE WHEN IFNULL(ZB1.""U_BPLId"",(-1)) = (-1) THEN (-1) ELSE J.""U_BPLId"" END) = IFNULL(ZB1.""U_BPLId"",(-1)) " &
              " JOIN (SELECT ""U_BPLUsr"" FROM """ & Generales.BaseHANA & """.""@ZBPL2"") ZB2 " &
              " ON ZB1.""U_BPLUsr"" = ZB2.""U_BPLUsr"" " &
              " WHERE J.""U_ano"" = " & ano & ")"

        ACTUALIZAR_TABLA_BRANCH()
        Try
            oRss = Eventos.diCnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRss.DoQuery(sql)
            LiberarObjetos(oRss)
        Catch ex As Exception
            LiberarObjetos(oRss)
            MessageBox.Show(ex.Message & " DeleteZLIB_Analisis")
            Return 0
        End Try
        Return 1
    End Function
#End Region

End Class
