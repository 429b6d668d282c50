' Runs the stored procedure SBO_SP_CARGA_SDO_ZCIN1 through a DI recordset, calling
' ACTUALIZAR_TABLA_BRANCH before and after building the command text, and reports success as a
' Boolean.
Imports System.Data.SqlClient
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports SAP_Libros_50.Dialogo

Partial Public Class OBJSCORE_SQL

    Public Function SBO_SP_CARGA_SDO_ZCIN1(ByVal costo_tipo As String, ByVal ano As Integer, ByVal mes As Integer, ByVal Prox_num_val As Integer, ByVal moneda_local As String, ByVal Version As String, ByVal qty As Decimal) As Boolean
        Try
            ACTUALIZAR_TABLA_BRANCH()
            ' Doubling apostrophes keeps text values inside their quotes, so O'X becomes O''X.
            ' Replacing commas turns qty 1,5 from a comma-decimal culture into 1.5, which SQL
            ' reads as a number.
            Dim sql As String = " EXEC  SBO_SP_CARGA_SDO_ZCIN1 '" & Replace(costo_tipo, "'", "''") & "', '" & ano & "','" & mes & "','" & Prox_num_val & "','" & Replace(moneda_local, "'", "''") & "','" _
                    & Replace(Version, "'", "''") & "'," & Replace(CStr(qty), ",", ".")
            ACTUALIZAR_TABLA_BRANCH()

            Try
                ' oRss is a shared field, so it is released on both the success and failure paths.
                oRss = CType(Eventos.diCnn, SAPbobsCOM.ICompany).GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRss.DoQuery(sql)
                Consultas.LiberarObjetos(oRss)
                Return True
            Catch ex As System.Exception
                System.Windows.Forms.MessageBox.Show(ex.Message & "  SBO_SP_CARGA_SDO_ZCIN1")
                Consultas.LiberarObjetos(oRss)
                Return False
            End Try
        Catch ex As System.Exception
            ' Failures raised outside the query are reported here.
            App.MessageBox(ex.Message)
            Return False
        End Try
    End Function


End Class
