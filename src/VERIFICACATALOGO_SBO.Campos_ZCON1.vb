' Makes sure the user table ZCON1 has a fixed set of seventeen user-defined columns, using the SAP
' Business One DI API to add each one that is missing. Crear_Campos_ZCON1 walks field indexes 0 to
' 16 in order. For each index it takes a fresh UserFieldsMD object from the company connection
' held in dicnn and probes that index with GetByKey. Only when the probe fails does it fill in
' name, type, size and default and call Add. The first failing Add, whether it returns an error
' code or throws, shows a message box and ends the run, so later fields stay missing until the
' method runs again.
Partial Public Class VERIFICACATALOGO_SBO
    ''' <summary>
    ''' Returns 0 when every field already exists or is added, and 1 when an Add fails. cont is
    ''' raised once and the method exits at once, so the result never goes above 1. On the success
    ''' path the function name is never assigned, so the caller gets the Integer default 0. Example:
    ''' fields 0 and 1 exist and field 2's Add returns nonzero; the message is shown, 1 is returned,
    ''' and fields 2 through 16 are not created.
    ''' </summary>
    Function Crear_Campos_ZCON1() As Integer
        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
        Dim RetCode As Integer
        Dim oCompany As SAPbobsCOM.Company
        ' ErrMsg is filled only by GetLastError through its ByRef argument and is read only right
        ' after that call.
        Dim ErrMsg As String
        ' Failure counter and return value. Every failure path raises it from 0 to 1 and exits
        ' immediately, so it never counts more than one failure.
        Dim cont As Integer = 0
        ' Every field is created through the company object in dicnn. It must therefore be
        ' connected to the target database before this method is called.
        oCompany = dicnn
        ' Each field block gets its own metadata object from the company. The previous one is
        ' handed to Consultas.LiberarObjetos before the next is taken.
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' GetByKey looks a field up by table key and numeric field index, not by name. The key
        ' carries the '@' prefix that SAP Business One gives user tables, while TableName below is
        ' set without it. Existence is decided by index, so the blocks must keep this order. Index
        ' n must be the column that the nth block creates; otherwise a different column sitting at
        ' that index would cause this one to be skipped.
        If Not oUserFieldsMD.GetByKey("@ZCON1", 0) Then
            oUserFieldsMD.TableName = "ZCON1"
            ' The DI API stores user fields with a U_ prefix, so SQL and queries read this column
            ' as U_Clave.
            oUserFieldsMD.Name = "Clave"
            oUserFieldsMD.Description = "Clave"
            ' A db_Alpha column with EditSize 1 holds a single character, which the default "1"
            ' fits.
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserFieldsMD.DefaultValue = "1"
            Try
                ' Add returns 0 on success and an error code otherwise. The properties above are
                ' only read at this point, so the order in which they are set does not matter.
                RetCode = oUserFieldsMD.Add
                If RetCode <> 0 Then
                    ' GetLastError overwrites RetCode and ErrMsg through ByRef arguments with the
                    ' company's last error code and text, so the message shown comes from this
                    ' Add.
                    oCompany.GetLastError(RetCode, ErrMsg)
                    ' MessageBox.Show blocks until the user closes it, so a failing run waits for
                    ' someone to acknowledge the error before returning.
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    ' On failure the object is dropped and a collection forced so the COM
                    ' reference goes away before returning. The LiberarObjetos call after End If
                    ' is only reached on success or when the field already exists.
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                ' An exception from Add is handled the same way as a nonzero return code.
                ' ex.ToString shows the exception type, message and stack trace, and the method
                ' returns 1 without trying the remaining indexes.
                MessageBox.Show(ex.ToString)
                cont += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        ' Reached only when field 0 already existed or was just added. The used object is passed
        ' on here before a fresh one is taken for index 1.
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Index 1: a single-character column whose new rows default to "R".
        If Not oUserFieldsMD.GetByKey("@ZCON1", 1) Then
            oUserFieldsMD.TableName = "ZCON1"
            oUserFieldsMD.Name = "WHType"
            oUserFieldsMD.Description = "Tipo Retencion"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            ' "R" is one character and fits EditSize 1. A longer default would make Add fail and
            ' stop the run at this index.
            oUserFieldsMD.DefaultValue = "R"
            Try
                RetCode = oUserFieldsMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Index 2 is the only db_Numeric column in the set; every other block creates a db_Alpha
        ' column.
        If Not oUserFieldsMD.GetByKey("@ZCON1", 2) Then
            oUserFieldsMD.TableName = "ZCON1"
            oUserFieldsMD.Name = "Sig_Cert"
            oUserFieldsMD.Description = "Siguiente Certificado"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            ' DefaultValue is a String property, so the Integer 1 is converted implicitly to "1".
            ' This compiles only while Option Strict is off.
            oUserFieldsMD.DefaultValue = 1
            Try
                RetCode = oUserFieldsMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Indexes 3 and 4 are two-character Alpha indicators whose default is left as an empty
        ' string.
        If Not oUserFieldsMD.GetByKey("@ZCON1", 3) Then
            oUserFieldsMD.TableName = "ZCON1"
            oUserFieldsMD.Name = "Ind_Nulo"
            oUserFieldsMD.Description = "Indicador Nulo"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 2
            oUserFieldsMD.DefaultValue = ""
            ' From this block on, DefaultValue is set before Mandatory. Nothing is sent until Add,
            ' so the order has no effect.
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = oUserFieldsMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Index 4 has the same shape as index 3; only Name and Description differ.
        If Not oUserFieldsMD.GetByKey("@ZCON1", 4) Then
            oUserFieldsMD.TableName = "ZCON1"
            oUserFieldsMD.Name = "Ind_Ndeb"
            oUserFieldsMD.Description = "Indicador NDebito"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 2
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = oUserFieldsMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Indexes 5 and 6 are single-character flags that default to "N".
        If Not oUserFieldsMD.GetByKey("@ZCON1", 5) Then
            oUserFieldsMD.TableName = "ZCON1"
            oUserFieldsMD.Name = "ShowDec"
            oUserFieldsMD.Description = "Decimales en Informes"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 1
            ' "N" fits the one-character EditSize set just above.
            oUserFieldsMD.DefaultValue = "N"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = oUserFieldsMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Index 6 repeats the one-character, "N"-default shape of index 5.
        If Not oUserFieldsMD.GetByKey("@ZCON1", 6) Then
            oUserFieldsMD.TableName = "ZCON1"
            oUserFieldsMD.Name = "ShowInd"
            oUserFieldsMD.Description = "Habilita Indicador Libros"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.DefaultValue = "N"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = oUserFieldsMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Indexes 7 through 11 repeat the two-character, empty-default indicator shape of indexes
        ' 3 and 4. A new indicator of this kind belongs after index 16, not between these blocks,
        ' because the GetByKey checks rely on position.
        If Not oUserFieldsMD.GetByKey("@ZCON1", 7) Then
            oUserFieldsMD.TableName = "ZCON1"
            oUserFieldsMD.Name = "Ind_NDE"
            oUserFieldsMD.Description = "Indicador N.Debito Export"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 2
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = oUserFieldsMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Index 8: same shape as index 7, under a different name.
        If Not oUserFieldsMD.GetByKey("@ZCON1", 8) Then
            oUserFieldsMD.TableName = "ZCON1"
            oUserFieldsMD.Name = "Ind_NCE"
            oUserFieldsMD.Description = "Indicador N.Credito Export"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 2
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = oUserFieldsMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Index 9: another two-character indicator with an empty default.
        If Not oUserFieldsMD.GetByKey("@ZCON1", 9) Then
            oUserFieldsMD.TableName = "ZCON1"
            oUserFieldsMD.Name = "Ind_BRV"
            oUserFieldsMD.Description = "Indicador Boleta Reservada"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 2
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = oUserFieldsMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Index 10: same two-character, empty-default shape as indexes 7 through 9.
        If Not oUserFieldsMD.GetByKey("@ZCON1", 10) Then
            oUserFieldsMD.TableName = "ZCON1"
            oUserFieldsMD.Name = "Ubc_Bol"
            oUserFieldsMD.Description = "Indica Ubic. Rango boletas"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 2
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = oUserFieldsMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Index 11 is the last of the run of two-character indicators that started at index 7.
        If Not oUserFieldsMD.GetByKey("@ZCON1", 11) Then
            oUserFieldsMD.TableName = "ZCON1"
            oUserFieldsMD.Name = "Ind_Fcom"
            oUserFieldsMD.Description = "Indica Fact. Compras"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 2
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = oUserFieldsMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Indexes 12 and 13 hold codes rather than flags. They are ten-character Alpha columns
        ' whose defaults "IVA_Exe" (7 characters) and "IVA" (3 characters) both fit within
        ' EditSize 10.
        If Not oUserFieldsMD.GetByKey("@ZCON1", 12) Then
            oUserFieldsMD.TableName = "ZCON1"
            oUserFieldsMD.Name = "Ivaexe"
            oUserFieldsMD.Description = "Codigo iva exento"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.DefaultValue = "IVA_Exe"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = oUserFieldsMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Index 13: same size as index 12, with the three-character default "IVA".
        If Not oUserFieldsMD.GetByKey("@ZCON1", 13) Then
            oUserFieldsMD.TableName = "ZCON1"
            oUserFieldsMD.Name = "Iva"
            oUserFieldsMD.Description = "Codigo iva"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.DefaultValue = "IVA"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = oUserFieldsMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Index 14: a single-character column defaulting to "T".
        If Not oUserFieldsMD.GetByKey("@ZCON1", 14) Then
            oUserFieldsMD.TableName = "ZCON1"
            oUserFieldsMD.Name = "Kardex"
            oUserFieldsMD.Description = "Tipo de Kardex"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.DefaultValue = "T"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = oUserFieldsMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Index 15 is a two-character indicator like indexes 3 and 4 and 7 through 11, but with a
        ' different default.
        If Not oUserFieldsMD.GetByKey("@ZCON1", 15) Then
            oUserFieldsMD.TableName = "ZCON1"
            oUserFieldsMD.Name = "Indic_Di"
            oUserFieldsMD.Description = "Indicador Facturas Importacion"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 2
            ' Unlike the other two-character indicators, this default is a single space rather
            ' than an empty string. The space fits within EditSize 2.
            oUserFieldsMD.DefaultValue = " "
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = oUserFieldsMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Index 16 is the last field. A run that gets past this block leaves every index from 0 to
        ' 16 present in @ZCON1.
        If Not oUserFieldsMD.GetByKey("@ZCON1", 16) Then
            oUserFieldsMD.TableName = "ZCON1"
            oUserFieldsMD.Name = "LibExx"
            oUserFieldsMD.Description = "Libros Raltevio"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.DefaultValue = "N"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                RetCode = oUserFieldsMD.Add
                If RetCode <> 0 Then
                    oCompany.GetLastError(RetCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    cont += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZCON1 = cont
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                cont += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Crear_Campos_ZCON1 = cont
                Exit Function
            End Try
        End If
        ' Final hand-off of the metadata object. No further DI API object is taken after this.
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = Nothing
        ' Clears only this local variable. dicnn still refers to the same company object, so the
        ' connection stays available to the caller.
        oCompany = Nothing
        ' Runs a collection after the local COM references are dropped. The function then ends
        ' with its name never assigned, so it returns 0.
        GC.Collect()
    End Function
End Class
