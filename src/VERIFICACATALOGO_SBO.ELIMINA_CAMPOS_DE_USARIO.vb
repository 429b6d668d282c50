' Removes user key ZHON1_K0 from table ZHON1 through the shared DI API connection, returning a
' failure count and releasing the COM metadata object on each exit path.
Partial Public Class VERIFICACATALOGO_SBO
    ' Declarations
    ''''Para la conexion SQL

    ''' <summary>
    ''' Returns 1 if removal throws or fails, otherwise 0.
    ''' </summary>
    Function Elimina_Indices_ZHON1() As Integer
        Dim contador As Integer = 0
        Dim dicnn As SAPbobsCOM.Company = VERIFICACATALOGO_SBO.dicnn
        Dim llaves As SAPbobsCOM.UserKeysMD = dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
        ' If no key exists at index 0, removal is skipped and 0 is returned.
        If llaves.GetByKey("@ZHON1", 0) Then
            contador = 0
            Try
                llaves.TableName = "ZHON1"
                llaves.KeyName = "ZHON1_K0"
                If llaves.Remove() <> 0 Then contador = 1
            Catch excepcion As Exception
                App.MessageBox(excepcion.ToString)
                contador += 1
                ' Released here because this path returns before the shared cleanup below.
                Consultas.LiberarObjetos(llaves)
                llaves = Nothing
                GC.Collect()
                Return contador
            End Try
        End If
        Consultas.LiberarObjetos(llaves)
        llaves = Nothing
        dicnn = Nothing
        GC.Collect()
        Return contador
    End Function
End Class
