Partial Public Class VERIFICACATALOGO_SBO
    ''' <summary>
    ''' Creates each user field of the ZCON1 table that is not there yet, one block per field. The
    ''' first failure is shown, the method returns 1 and later fields are not attempted. When all
    ''' blocks pass, the function value is never assigned, so it returns the Integer default 0.
    ''' Fields added before a failure stay in the database, and a rerun skips them.
    ''' </summary>
    Function Crear_Campos_ZCON1() As Integer
        Dim userTableMD As SAPbobsCOM.UserFieldsMD
        Dim RetCode As Integer
        Dim oCompany As SAPbobsCOM.Company
        Dim ErrMsg As String
        Dim cont As Integer = 0
        ' Local alias of the shared connection. Clearing it at the end does not close or clear
        ' dicnn.
        oCompany = dicnn
        ' One metadata object per field. The DI API refuses a new metadata operation while an
        ' earlier metadata object is still referenced, so each block gets a fresh object only
        ' after the previous one is released.
        userTableMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Existence is checked by field ID, not by name. GetByKey uses the "@" form of the table
        ' name, and the number is the field's position in the order fields were first created on
        ' ZCON1. Each block's number must stay equal to that position, and a new field must be
        ' appended with the next number. Otherwise a block can skip a missing field or try to add
        ' one that exists.
        If Not userTableMD.GetByKey("@ZCON1", 0) Then
            ' On Add the table name is given without the "@" that GetByKey uses; the DI API adds
            ' the prefix for user tables.
            userTableMD.TableName = "ZCON1"
            userTableMD.Name = "Clave"
            userTableMD.Description = "Clave"
            userTableMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' For db_Alpha, EditSize is the maximum length in characters, so the one-character
            ' default "1" fits.
            userTableMD.EditSize = 1
            userTableMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            userTableMD.DefaultValue = "1"
            Try
                ' Add returns 0 on success. Any other value is an error whose text is read from
                ' the company connection.
                RetCode = userTableMD.Add
                If RetCode <> 0 Then
                    ' Overwrites RetCode and fills ErrMsg with the last DI API error, which is
                    ' what the user sees.
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    ' On failure the object is dropped and a collection forced so the COM
                    ' reference goes away before returning. The LiberarObjetos call after End If
                    ' is only reached on success or when the field already exists.
                    userTableMD = Nothing
                    GC.Collect()
                    ' Assigning the function name sets the return value, so the caller receives 1
                    ' here.
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                ' Exceptions thrown by Add are shown in full, including the stack trace, and
                ' counted like a nonzero return code.
                MessageBox.Show(ex.ToString)
                cont += 1
                userTableMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        ' Release before requesting the next metadata object. This runs whether the field was
        ' added or already existed.
        Consultas.LiberarObjetos(userTableMD)
        userTableMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Field ID 1. Each later block repeats the same pattern with the next ID.
        If Not userTableMD.GetByKey("@ZCON1", 1) Then
            userTableMD.TableName = "ZCON1"
            userTableMD.Name = "WHType"
            userTableMD.Description = "Tipo Retencion"
            userTableMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            userTableMD.EditSize = 1
            userTableMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            userTableMD.DefaultValue = "R"
            Try
                RetCode = userTableMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    userTableMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                userTableMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(userTableMD)
        userTableMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If Not userTableMD.GetByKey("@ZCON1", 2) Then
            userTableMD.TableName = "ZCON1"
            userTableMD.Name = "Sig_Cert"
            userTableMD.Description = "Siguiente Certificado"
            ' Numeric field with up to 10 digits, unlike the one- or two-character text flags
            ' around it.
            userTableMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            userTableMD.EditSize = 10
            userTableMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            ' Integer 1 is converted to the property's type. The next certificate number starts at
            ' 1 when no value is stored.
            userTableMD.DefaultValue = 1
            Try
                RetCode = userTableMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    userTableMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                userTableMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(userTableMD)
        userTableMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If Not userTableMD.GetByKey("@ZCON1", 3) Then
            userTableMD.TableName = "ZCON1"
            userTableMD.Name = "Ind_Nulo"
            userTableMD.Description = "Indicador Nulo"
            userTableMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Two-character indicator. Any value written to it later must not exceed 2 characters
            ' or it will not fit.
            userTableMD.EditSize = 2
            userTableMD.DefaultValue = ""
            userTableMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = userTableMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    userTableMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                userTableMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(userTableMD)
        userTableMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If Not userTableMD.GetByKey("@ZCON1", 4) Then
            userTableMD.TableName = "ZCON1"
            userTableMD.Name = "Ind_Ndeb"
            userTableMD.Description = "Indicador NDebito"
            userTableMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            userTableMD.EditSize = 2
            userTableMD.DefaultValue = ""
            userTableMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = userTableMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    userTableMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                userTableMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(userTableMD)
        userTableMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If Not userTableMD.GetByKey("@ZCON1", 5) Then
            userTableMD.TableName = "ZCON1"
            ' Yes/No style flag stored as a single character, defaulting to "N".
            userTableMD.Name = "ShowDec"
            userTableMD.Description = "Decimales en Informes"
            userTableMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            userTableMD.EditSize = 1
            userTableMD.DefaultValue = "N"
            userTableMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = userTableMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    userTableMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                userTableMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(userTableMD)
        userTableMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If Not userTableMD.GetByKey("@ZCON1", 6) Then
            userTableMD.TableName = "ZCON1"
            userTableMD.Name = "ShowInd"
            userTableMD.Description = "Habilita Indicador Libros"
            userTableMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            userTableMD.EditSize = 1
            userTableMD.DefaultValue = "N"
            userTableMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = userTableMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    userTableMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                userTableMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(userTableMD)
        userTableMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If Not userTableMD.GetByKey("@ZCON1", 7) Then
            userTableMD.TableName = "ZCON1"
            userTableMD.Name = "Ind_NDE"
            userTableMD.Description = "Indicador N.Debito Export"
            userTableMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            userTableMD.EditSize = 2
            userTableMD.DefaultValue = ""
            userTableMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = userTableMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    userTableMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                userTableMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(userTableMD)
        userTableMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If Not userTableMD.GetByKey("@ZCON1", 8) Then
            userTableMD.TableName = "ZCON1"
            userTableMD.Name = "Ind_NCE"
            userTableMD.Description = "Indicador N.Credito Export"
            userTableMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            userTableMD.EditSize = 2
            userTableMD.DefaultValue = ""
            userTableMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = userTableMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    userTableMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                userTableMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(userTableMD)
        userTableMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If Not userTableMD.GetByKey("@ZCON1", 9) Then
            userTableMD.TableName = "ZCON1"
            userTableMD.Name = "Ind_BRV"
            userTableMD.Description = "Indicador Boleta Reservada"
            userTableMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            userTableMD.EditSize = 2
            userTableMD.DefaultValue = ""
            userTableMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = userTableMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    userTableMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                userTableMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(userTableMD)
        userTableMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If Not userTableMD.GetByKey("@ZCON1", 10) Then
            userTableMD.TableName = "ZCON1"
            ' Field ID 10. From here the IDs go beyond single digits, and the order rule still
            ' applies.
            userTableMD.Name = "Ubc_Bol"
            userTableMD.Description = "Indica Ubic. Rango boletas"
            userTableMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            userTableMD.EditSize = 2
            userTableMD.DefaultValue = ""
            userTableMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = userTableMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    userTableMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                userTableMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(userTableMD)
        userTableMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If Not userTableMD.GetByKey("@ZCON1", 11) Then
            userTableMD.TableName = "ZCON1"
            userTableMD.Name = "Ind_Fcom"
            userTableMD.Description = "Indica Fact. Compras"
            userTableMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            userTableMD.EditSize = 2
            userTableMD.DefaultValue = ""
            userTableMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = userTableMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    userTableMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                userTableMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(userTableMD)
        userTableMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If Not userTableMD.GetByKey("@ZCON1", 12) Then
            userTableMD.TableName = "ZCON1"
            userTableMD.Name = "Ivaexe"
            userTableMD.Description = "Codigo iva exento"
            userTableMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Tax code field sized 10. The default "IVA_Exe" is 7 characters, so it fits, and any
            ' code stored here later is limited to 10.
            userTableMD.EditSize = 10
            userTableMD.DefaultValue = "IVA_Exe"
            userTableMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = userTableMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    userTableMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                userTableMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(userTableMD)
        userTableMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If Not userTableMD.GetByKey("@ZCON1", 13) Then
            userTableMD.TableName = "ZCON1"
            userTableMD.Name = "Iva"
            userTableMD.Description = "Codigo iva"
            userTableMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Same size as the exempt code field. The default "IVA" uses 3 of the 10 characters.
            userTableMD.EditSize = 10
            userTableMD.DefaultValue = "IVA"
            userTableMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = userTableMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    userTableMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                userTableMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(userTableMD)
        userTableMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If Not userTableMD.GetByKey("@ZCON1", 14) Then
            userTableMD.TableName = "ZCON1"
            userTableMD.Name = "Kardex"
            userTableMD.Description = "Tipo de Kardex"
            userTableMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' One character only. The default "T" fits exactly, and a longer Kardex type value
            ' would not.
            userTableMD.EditSize = 1
            userTableMD.DefaultValue = "T"
            userTableMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = userTableMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    userTableMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                userTableMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(userTableMD)
        userTableMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If Not userTableMD.GetByKey("@ZCON1", 15) Then
            userTableMD.TableName = "ZCON1"
            userTableMD.Name = "Indic_Di"
            userTableMD.Description = "Indicador Facturas Importacion"
            userTableMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            userTableMD.EditSize = 2
            ' Unlike the other indicators, this default is a single space rather than an empty
            ' string.
            userTableMD.DefaultValue = " "
            userTableMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = userTableMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    userTableMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                userTableMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(userTableMD)
        userTableMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Last field, ID 16. A new field would follow with ID 17 in a new block placed after this
        ' one.
        If Not userTableMD.GetByKey("@ZCON1", 16) Then
            userTableMD.TableName = "ZCON1"
            userTableMD.Name = "LibExx"
            userTableMD.Description = "Libros Raltevio"
            userTableMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            userTableMD.EditSize = 1
            userTableMD.DefaultValue = "N"
            userTableMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = userTableMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    userTableMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                userTableMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        ' The local references are cleared and a collection forced so the COM wrapper of the last
        ' metadata object is finalized before returning. The function value is still unassigned
        ' here, so the result is 0.
        Consultas.LiberarObjetos(userTableMD)
        userTableMD = Nothing
        oCompany = Nothing
        GC.Collect()
    End Function
End Class
