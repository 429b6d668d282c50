Partial Public Class VERIFICACATALOGO_SBO

#Region "TABLAS"


#Region "CAMPOS DE LAS TABLAS"


    '================================================================
    '   FUNCION QUE CREA CAMPOS EN LA TABLA ZIPC1
    '================================================================
    ''' <summary>
    ''' Adds the user fields of the IPC factor table ZIPC1: the year (index 0), the annual, first
    ''' and second half-year and previous-year factors (1 to 4) and the twelve monthly factors
    ''' (5 to 16). Each field is looked up by its position and created only when missing, so the
    ''' order must stay as it is. Returns 0 when every field exists or was added, and 1 at the
    ''' first failure.
    ''' </summary>
    Function Crear_Campos_ZIPC1() As Integer
        Dim i As Integer
        Dim pos As Integer
        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
        Dim k As Integer = 0
        ' Uses the shared connection in dicnn, which has to be connected before this is called.
        Dim oCompany As SAPbobsCOM.Company = dicnn

        ' Names and descriptions of the factor fields, in position order from index 1.
        Dim nombres() As String = {"FacAnual", "PrimSem", "SegSem", "LstYr",
                                   "FacMen1", "FacMen2", "FacMen3", "FacMen4", "FacMen5", "FacMen6",
                                   "FacMen7", "FacMen8", "FacMen9", "FacMen10", "FacMen11", "FacMen12"}
        Dim descripciones() As String = {"Factor Anual", "Factor Primer Semestre", "Factor Segundo Semestre", "Factor Año Anterior",
                                         "Factor Enero", "Factor Febrero", "Factor Marzo", "Factor Abril", "Factor Mayo", "Factor Junio",
                                         "Factor Julio", "Factor Agosto", "Factor Septiembre", "Factor Octubre", "Factor Noviembre", "Factor Diciembre"}

        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFieldsMD)

        If Not oUserFieldsMD.GetByKey("@ZIPC1", 0) Then
            oUserFieldsMD.TableName = "ZIPC1"
            oUserFieldsMD.Name = "ano"
            oUserFieldsMD.Description = "Año Proceso"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldsMD.EditSize = 4
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                i = oUserFieldsMD.Add()

                If i <> 0 Then
                    Dim errmsg As String
                    oCompany.GetLastError(i, errmsg)
                    MessageBox.Show(errmsg)
                    k = k + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return k
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                k = k + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return k
            End Try
        End If
        ' Each metadata object is released before the next one is obtained.
        Consultas.LiberarObjetos(oUserFieldsMD)

        ' The factors are percentages, written and read with up to six decimals.
        For pos = 1 To nombres.Length
            oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFieldsMD)

            If Not oUserFieldsMD.GetByKey("@ZIPC1", pos) Then
                oUserFieldsMD.TableName = "ZIPC1"
                oUserFieldsMD.Name = nombres(pos - 1)
                oUserFieldsMD.Description = descripciones(pos - 1)
                oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
                oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Percentage
                oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
                oUserFieldsMD.DefaultValue = 0
                Try
                    i = oUserFieldsMD.Add()

                    If i <> 0 Then
                        Dim errmsg As String
                        oCompany.GetLastError(i, errmsg)
                        MessageBox.Show(errmsg)
                        k = k + 1
                        oUserFieldsMD = Nothing
                        GC.Collect()
                        Return k
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                    k = k + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return k
                End Try
            End If
            Consultas.LiberarObjetos(oUserFieldsMD)
        Next

        oUserFieldsMD = Nothing
        oCompany = Nothing
        GC.Collect()
        Return k
    End Function

#End Region


#End Region


End Class
