Imports System.Data.SqlClient

Partial Public Class VERIFICACATALOGO_SBO
    ''' <summary>
    ''' Adds any missing user field to ZSCH1 and returns how many errors occurred. The first failure
    ''' is shown to the user and stops the method, so the result is either 0 or 1. When every field
    ''' exists or is added, execution falls off the end, which returns the Integer default of 0.
    ''' </summary>
    Function Crear_Campos_ZSCH1() As Integer

        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
        Dim lErrCode As Integer
        Dim errMsg As String
        Dim Cant_Erro As Integer
        Cant_Erro = 0
        ' Local alias of the shared connection. Clearing it at the end does not disconnect dicnn.
        Dim oCompany As SAPbobsCOM.Company = dicnn
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        ' The key is the table with its "@" prefix plus the field ID. IDs follow creation order,
        ' so field n is expected to be the nth one added. Reordering these blocks would make each
        ' check look at the wrong field. Existing fields are skipped, so a rerun only adds what is
        ' still missing.
        If oUserFieldsMD.GetByKey("@ZSCH1", 0) = False Then

            ' Add takes the table name without the "@" that GetByKey uses.
            oUserFieldsMD.TableName = "ZSCH1"
            ' The DI API stores the field with a "U_" prefix, so this becomes U_Nombre.
            oUserFieldsMD.Name = "Nombre"
            oUserFieldsMD.Description = "Nombre de Búsqueda"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha

            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                ' Add returns 0 on success. Any other value is an error code whose text must be
                ' fetched from the company.
                lErrCode = oUserFieldsMD.Add()
                If lErrCode <> 0 Then
                    ' Both arguments are filled by reference with the last DI API error.
                    oCompany.GetLastError(lErrCode, errMsg)
                    MessageBox.Show(errMsg)
                    Cant_Erro = Cant_Erro + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    ' Later fields are not attempted after a failure. Running the method again
                    ' resumes from here because fields already created are skipped.
                    Return Cant_Erro
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString())
                Cant_Erro = Cant_Erro + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Cant_Erro
            End Try
        End If
        ' The DI API expects each metadata object to be released before another one is created. A
        ' fresh object is therefore obtained for every field instead of reusing this one.
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If oUserFieldsMD.GetByKey("@ZSCH1", 1) = False Then

            oUserFieldsMD.TableName = "ZSCH1"
            oUserFieldsMD.Name = "Opcion"
            oUserFieldsMD.Description = "Opcion"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha

            oUserFieldsMD.EditSize = 50
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lErrCode = oUserFieldsMD.Add()
                If lErrCode <> 0 Then
                    oCompany.GetLastError(lErrCode, errMsg)
                    MessageBox.Show(errMsg)
                    Cant_Erro = Cant_Erro + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Cant_Erro
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString())
                Cant_Erro = Cant_Erro + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Cant_Erro
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If oUserFieldsMD.GetByKey("@ZSCH1", 2) = False Then

            oUserFieldsMD.TableName = "ZSCH1"
            oUserFieldsMD.Name = "Tabla"
            oUserFieldsMD.Description = "Nombre de Tabla"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha

            oUserFieldsMD.EditSize = 50
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lErrCode = oUserFieldsMD.Add()
                If lErrCode <> 0 Then
                    oCompany.GetLastError(lErrCode, errMsg)
                    MessageBox.Show(errMsg)
                    Cant_Erro = Cant_Erro + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Cant_Erro
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString())
                Cant_Erro = Cant_Erro + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Cant_Erro
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If oUserFieldsMD.GetByKey("@ZSCH1", 3) = False Then

            oUserFieldsMD.TableName = "ZSCH1"
            oUserFieldsMD.Name = "InSelect"
            oUserFieldsMD.Description = "Campos de Select"
            ' Memo type holds the SELECT field list, which may be longer than an alphanumeric
            ' field allows.
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo

            oUserFieldsMD.EditSize = 1500
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lErrCode = oUserFieldsMD.Add()
                If lErrCode <> 0 Then
                    oCompany.GetLastError(lErrCode, errMsg)
                    MessageBox.Show(errMsg)
                    Cant_Erro = Cant_Erro + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Cant_Erro
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString())
                Cant_Erro = Cant_Erro + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Cant_Erro
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        ' The WHERE text stored here is free text. Whatever reads it supplies the rest of the
        ' query.
        If oUserFieldsMD.GetByKey("@ZSCH1", 4) = False Then

            oUserFieldsMD.TableName = "ZSCH1"
            oUserFieldsMD.Name = "InWhere"
            oUserFieldsMD.Description = "Condición WHere"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo

            oUserFieldsMD.EditSize = 800
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lErrCode = oUserFieldsMD.Add()
                If lErrCode <> 0 Then
                    oCompany.GetLastError(lErrCode, errMsg)
                    MessageBox.Show(errMsg)
                    Cant_Erro = Cant_Erro + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Cant_Erro
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString())
                Cant_Erro = Cant_Erro + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Cant_Erro
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If oUserFieldsMD.GetByKey("@ZSCH1", 5) = False Then

            oUserFieldsMD.TableName = "ZSCH1"
            oUserFieldsMD.Name = "InOrder"
            oUserFieldsMD.Description = "Clausula Order By"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo

            oUserFieldsMD.EditSize = 500
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lErrCode = oUserFieldsMD.Add()
                If lErrCode <> 0 Then
                    oCompany.GetLastError(lErrCode, errMsg)
                    MessageBox.Show(errMsg)
                    Cant_Erro = Cant_Erro + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Cant_Erro
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString())
                Cant_Erro = Cant_Erro + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Cant_Erro
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If oUserFieldsMD.GetByKey("@ZSCH1", 6) = False Then

            oUserFieldsMD.TableName = "ZSCH1"
            oUserFieldsMD.Name = "Descrip"
            oUserFieldsMD.Description = "Descripción de Búsqueda"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha

            oUserFieldsMD.EditSize = 50
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lErrCode = oUserFieldsMD.Add()
                If lErrCode <> 0 Then
                    oCompany.GetLastError(lErrCode, errMsg)
                    MessageBox.Show(errMsg)
                    Cant_Erro = Cant_Erro + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Cant_Erro
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString())
                Cant_Erro = Cant_Erro + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Cant_Erro
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If oUserFieldsMD.GetByKey("@ZSCH1", 7) = False Then

            oUserFieldsMD.TableName = "ZSCH1"
            oUserFieldsMD.Name = "Devuelve"
            oUserFieldsMD.Description = "Campo que Retorna"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha

            oUserFieldsMD.EditSize = 50
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lErrCode = oUserFieldsMD.Add()
                If lErrCode <> 0 Then
                    oCompany.GetLastError(lErrCode, errMsg)
                    MessageBox.Show(errMsg)
                    Cant_Erro = Cant_Erro + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Cant_Erro
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString())
                Cant_Erro = Cant_Erro + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Cant_Erro
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If oUserFieldsMD.GetByKey("@ZSCH1", 8) = False Then

            oUserFieldsMD.TableName = "ZSCH1"
            oUserFieldsMD.Name = "Observ"
            oUserFieldsMD.Description = "Comentario"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo

            ' No EditSize is set for this memo field, so the DI API default size applies.
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lErrCode = oUserFieldsMD.Add()
                If lErrCode <> 0 Then
                    oCompany.GetLastError(lErrCode, errMsg)
                    MessageBox.Show(errMsg)
                    Cant_Erro = Cant_Erro + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Cant_Erro
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString())
                Cant_Erro = Cant_Erro + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Cant_Erro
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = Nothing
        oCompany = Nothing
        ' Forces a collection so that wrappers dropped without an explicit release can give up
        ' their COM references.
        GC.Collect()
    End Function
End Class
