' Ensures SAP Business One user-defined fields exist on the users table (OUSR) and the journal
' entry header table (OJDT), creating any that are missing through the DI API's UserFieldsMD
' metadata object. Each field follows the same sequence: check for it with Verifica_Existe_Campo,
' probe GetByKey with the next sequence number so a blank object is left to fill, set its
' properties, call Add, and on failure show the message and return at once. Both methods take the
' company from the shared dicnn and return an error count, which is 0 when nothing fails and 1
' after the first failed field, since later fields are then skipped. The metadata object is
' released before another is fetched, and GC.Collect is run so the COM handle is dropped.
Imports System.Data.SqlClient
Imports SAPbobsCOM

Partial Public Class VERIFICACATALOGO_SBO

    ''' <summary>
    ''' Creates LlUser, LlPassword and LlAdm in that order. A failure on one returns 1 and leaves
    ''' the rest unattempted: if LlUser already exists and adding LlPassword fails, LlAdm is never
    ''' tried. Reaching End Function without a Return gives the Integer default of 0.
    ''' </summary>
    Public Function Crear_Campos_OUSR() As Integer
        Dim RetVal As Integer
        Dim TotalErr As Integer = 0
        Dim oUserField As SAPbobsCOM.UserFieldsMD
        Dim oCompany As SAPbobsCOM.Company

        ' The company connection is taken from dicnn. Nothing here opens or closes it, so it must
        ' already be connected.
        oCompany = dicnn
        oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Only a result of -1 leads to creation. Any other value skips this field and moves on to
        ' the next.
        If OBJSCORE.Verifica_Existe_Campo("OUSR", "LlUser") = -1 Then
            ' GetByKey returns False when no field has that ID, leaving the object empty so the
            ' properties below describe a new field. If it returns True, nothing is added.
            If Not oUserField.GetByKey("OUSR", OBJSCORE.Rescata_ultima_Secuencia("OUSR") + 1) Then
                '###########################################################################
                oUserField.TableName = "OUSR"
                oUserField.Name = "LlUser"
                oUserField.Description = "Usuario Libros Legales"
                oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_None
                ' Size is the database column width and EditSize the width shown on the form, both
                ' 30 characters here.
                oUserField.Size = 30
                oUserField.EditSize = 30
                oUserField.DefaultValue = "SapLlUser"
                oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
                Try
                    RetVal = oUserField.Add()
                    If RetVal <> 0 Then
                        Dim errMsg As String
                        ' GetLastError fills both arguments by reference, so RetVal is replaced
                        ' with the error code and errMsg receives the text that is shown.
                        oCompany.GetLastError(RetVal, errMsg)
                        MessageBox.Show(errMsg)
                        TotalErr = TotalErr + 1
                        Consultas.LiberarObjetos(oUserField)
                        oUserField = Nothing
                        GC.Collect() 'Release the handle to the User Fields
                        Return TotalErr
                    End If
                    '#############################
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                    TotalErr = TotalErr + 1
                    Consultas.LiberarObjetos(oUserField)
                    oUserField = Nothing
                    GC.Collect() 'Release the handle to the User Fields
                    Return TotalErr
                End Try
            End If
        End If

        ' A fresh metadata object is fetched for each field so properties set for LlUser do not
        ' carry over into LlPassword.
        Consultas.LiberarObjetos(oUserField)
        oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If OBJSCORE.Verifica_Existe_Campo("OUSR", "LlPassword") = -1 Then
            If Not oUserField.GetByKey("OUSR", OBJSCORE.Rescata_ultima_Secuencia("OUSR") + 1) Then
                '###########################################################################
                oUserField.TableName = "OUSR"
                oUserField.Name = "LlPassword"
                oUserField.Description = "Clave Libros Legales"
                oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_None
                oUserField.Size = 30
                oUserField.EditSize = 30
                ' An empty default means no password value is preset for users.
                oUserField.DefaultValue = ""
                oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
                Try
                    RetVal = oUserField.Add()
                    If RetVal <> 0 Then
                        Dim errMsg As String
                        oCompany.GetLastError(RetVal, errMsg)
                        MessageBox.Show(errMsg)
                        TotalErr = TotalErr + 1
                        oUserField = Nothing
                        GC.Collect() 'Release the handle to the User Fields
                        Return TotalErr
                    End If
                    '#############################
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                    TotalErr = TotalErr + 1
                    oUserField = Nothing
                    GC.Collect() 'Release the handle to the User Fields
                    Return TotalErr
                End Try
            End If
        End If

        Consultas.LiberarObjetos(oUserField)
        oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If OBJSCORE.Verifica_Existe_Campo("OUSR", "LlAdm") = -1 Then
            If Not oUserField.GetByKey("OUSR", OBJSCORE.Rescata_ultima_Secuencia("OUSR") + 1) Then
                '###########################################################################
                oUserField.TableName = "OUSR"
                oUserField.Name = "LlAdm"
                oUserField.Description = "Empresa Adm. clave Addon L.L."
                oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_None
                ' A one-character column, enough for the Y or N codes listed below.
                oUserField.Size = 1
                oUserField.ValidValues.SetCurrentLine(0)
                oUserField.ValidValues.Value = "Y"
                oUserField.ValidValues.Description = "Administra Addon Lib. Legales"
                oUserField.ValidValues.Add()
                oUserField.ValidValues.SetCurrentLine(1)
                oUserField.ValidValues.Value = "N"
                oUserField.ValidValues.Description = "No Administra Addon Lib. Legales"
                oUserField.ValidValues.Add()
                oUserField.EditSize = 1
                ' Users are treated as non-administrators of the add-on unless changed.
                oUserField.DefaultValue = "N"
                oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
                Try
                    RetVal = oUserField.Add()
                    If RetVal <> 0 Then
                        Dim errMsg As String
                        oCompany.GetLastError(RetVal, errMsg)
                        MessageBox.Show(errMsg)
                        TotalErr = TotalErr + 1
                        oUserField = Nothing
                        GC.Collect() 'Release the handle to the User Fields
                        Return TotalErr
                    End If
                    '#############################
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                    TotalErr = TotalErr + 1
                    oUserField = Nothing
                    GC.Collect() 'Release the handle to the User Fields
                    Return TotalErr
                End Try
            End If
        End If


        ' Final release of whichever metadata object is still held, whether the last field was
        ' created or already existed.
        Consultas.LiberarObjetos(oUserField)
        oUserField = Nothing
        oCompany = Nothing
        GC.Collect()
    End Function

    ''' <summary>
    ''' Creates the single field Libro on OJDT with the same check, fill, add and report sequence.
    ''' It returns 1 on failure, and reaching End Function otherwise yields 0.
    ''' </summary>
    Public Function Crear_Campos_OJDT() As Integer
        Dim RetVal As Integer
        Dim TotalErr As Integer = 0
        Dim oUserField As SAPbobsCOM.UserFieldsMD
        Dim oCompany As SAPbobsCOM.Company

        oCompany = dicnn
        oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If OBJSCORE.Verifica_Existe_Campo("OJDT", "Libro") = -1 Then
            ' The object fetched above is released and a new one is fetched inside the branch.
            ' When Libro already exists, only the first object is released below.
            Consultas.LiberarObjetos(oUserField)
            oUserField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            If Not oUserField.GetByKey("OJDT", OBJSCORE.Rescata_ultima_Secuencia("OJDT") + 1) Then
                '###########################################################################
                oUserField.TableName = "OJDT"
                oUserField.Name = "Libro"
                oUserField.Description = "Tipo Libro"
                oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_None
                oUserField.EditSize = 10
                ' Three codes are offered: 01TR, 02CM and 03IF. Each Value and Description pair is
                ' committed with Add before the next is set.
                oUserField.ValidValues.Value = "01TR"
                oUserField.ValidValues.Description = "TRIBUTARIO"
                oUserField.ValidValues.Add()
                oUserField.ValidValues.Value = "02CM"
                oUserField.ValidValues.Description = "COMUN"
                oUserField.ValidValues.Add()
                oUserField.ValidValues.Value = "03IF"
                oUserField.ValidValues.Description = "IFRS"
                oUserField.ValidValues.Add()
                ' 02CM is one of the codes listed above, so new journal entries default to that
                ' option.
                oUserField.DefaultValue = "02CM"
                oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
                Try
                    RetVal = oUserField.Add()
                    If RetVal <> 0 Then
                        Dim errMsg As String
                        oCompany.GetLastError(RetVal, errMsg)
                        MessageBox.Show(errMsg)
                        TotalErr = TotalErr + 1
                        ' The object is released before returning so its handle is not held after
                        ' the method exits.
                        Consultas.LiberarObjetos(oUserField)
                        oUserField = Nothing
                        GC.Collect() 'Release the handle to the User Fields
                        Return TotalErr
                    End If
                    '#############################
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                    TotalErr = TotalErr + 1
                    Consultas.LiberarObjetos(oUserField)
                    oUserField = Nothing
                    GC.Collect() 'Release the handle to the User Fields
                    Return TotalErr
                End Try
            End If
        End If

        ' Releases the object still held on every path that reaches here, including when the field
        ' already existed.
        Consultas.LiberarObjetos(oUserField)
        oUserField = Nothing
        oCompany = Nothing
        GC.Collect()
    End Function

End Class
