' Calls the HANA procedure SBO_SP_CARGA_SDO_ZCIN1 through a DI API recordset, after dropping the
' #T1 and #T3 tables and calling ACTUALIZAR_TABLA_BRANCH, and returns True only when that call
' succeeds.
Imports SAPbobsCOM
Imports System.Data.SqlClient

Partial Public Class OBJSCORE_HANA

    Public Function SBO_SP_CARGA_SDO_ZCIN1(costo_tipo As String, ano As Integer, mes As Integer, Prox_num_val As Integer,
                                           moneda_local As String, Version As String, qty As Decimal) As Boolean
        Dim sql As String

        ' Errors from the drop are swallowed, so a missing table doesn't stop the load; the
        ' recordset is released on both paths.
        sql = "DROP TABLE """ & Generales.BaseHANA & """.""#T1"" "
        Try
            oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss.DoQuery(sql)
            Call Consultas.LiberarObjetos(oRss)

        Catch ex As Exception
            Call Consultas.LiberarObjetos(oRss)
        End Try

        sql = "DROP TABLE """ & Generales.BaseHANA & """.""#T3"" "
        Try
            oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss.DoQuery(sql)
            Call Consultas.LiberarObjetos(oRss)

        Catch ex As Exception
            Call Consultas.LiberarObjetos(oRss)
        End Try

        ' Single quotes are doubled, and qty's decimal comma becomes a point, so 1,5 is passed as
        ' 1.5.
        sql = "call """ & Generales.BaseHANA & """.SBO_SP_CARGA_SDO_ZCIN1('" & Replace(costo_tipo, "'", "''") & "', '" & ano & "','" & mes & "','" & Prox_num_val & "','" & Replace(moneda_local, "'", "''") & "','" & Replace(Version, "'", "''") & "'," & Replace(qty, ",", ".") & " )"

        ' Runs before the procedure call, whatever the drops did.
        ACTUALIZAR_TABLA_BRANCH()

        Try
            oRss = Eventos.diCnn.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRss.DoQuery(sql)
            Call Consultas.LiberarObjetos(oRss)
            SBO_SP_CARGA_SDO_ZCIN1 = True
        Catch ex As Exception
            ' On failure the function exits with its default of False.
            Windows.Forms.MessageBox.Show(ex.Message & "  SBO_SP_CARGA_SDO_ZCIN1")
            Call Consultas.LiberarObjetos(oRss)
            Exit Function
        End Try

    End Function

End Class
