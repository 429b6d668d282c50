' Adds user-defined fields to company tables through the SAP Business One DI API connection held
' in dicnn, with one function each for OCRD, ORDR, OITM, OWHS and OPCH. Each function runs the
' same steps: it asks OBJSCORE whether the field exists, gets a fresh UserFieldsMD object, checks
' that no field sits at the next index after the table's last sequence, sets the name, type, size,
' valid values and default, and then calls Add. A failed Add or an exception shows the message and
' returns 1 at once. Otherwise the function returns 0, which includes the cases where the field is
' already present or the next index is taken. The OCRD function also marks matching business
' partners as foreign once its field is created, and on the normal exit each function releases its
' metadata object through Consultas.LiberarObjetos and forces a collection.
Partial Public Class VERIFICACATALOGO_SBO

    ''' <summary>
    ''' Returns 0 when the field already existed or was added, and 1 after the first failed add or
    ''' after any failed partner update. The error is shown to the user before returning.
    ''' </summary>
    Public Function Crear_Campos_OCRD() As Integer
        Dim lRetCode As Integer
        Dim nErr As String
        ' loCmpSrv, and oCompany further down, both refer to the shared connection dicnn, so
        ' GetBusinessObject, GetLastError and the partner updates all go through the same company
        ' session.
        Dim loCmpSrv = dicnn
        Dim loUserFieldsMD As SAPbobsCOM.UserFieldsMD
        Dim country As String

        Dim Provedores_OCRD As DataTable

        ' The result is raised only by a failed Add, an exception or a failed partner update. The
        ' first two exit immediately, so the value never goes above 1.
        Crear_Campos_OCRD = 0
        ' A metadata object is obtained up front so that the final release below always has an
        ' object to free, even when the field already exists.
        loUserFieldsMD = loCmpSrv.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' A return of -1 from Verifica_Existe_Campo is taken as field not found. Any other value
        ' skips both the creation and the partner update.
        If OBJSCORE.Verifica_Existe_Campo("OCRD", "Tipo") = -1 Then
            ' The first object is released and replaced so that the field is defined on a fresh
            ' UserFieldsMD rather than one already used.
            Consultas.LiberarObjetos(loUserFieldsMD)
            loUserFieldsMD = loCmpSrv.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' GetByKey probes the index one past the table's last used sequence, and creation goes
            ' ahead only when nothing is found there. If that index is occupied, nothing is added
            ' and 0 is returned. For example, a last sequence of 4 means key 5 is probed.
            If loUserFieldsMD.GetByKey("OCRD", OBJSCORE.Rescata_ultima_Secuencia("OCRD") + 1) = False Then
                loUserFieldsMD.TableName = "OCRD"
                loUserFieldsMD.Name = "Tipo"
                loUserFieldsMD.Description = "Tipo socio negocio"
                loUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                loUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
                ' The field allows two values, N and E, with N as the one-character default.
                ' ValidValues.Add() moves to a new entry so that the second pair does not
                ' overwrite the first.
                loUserFieldsMD.ValidValues.Value = "N"
                loUserFieldsMD.ValidValues.Description = "Nacional"
                loUserFieldsMD.ValidValues.Add()
                loUserFieldsMD.ValidValues.Value = "E"
                loUserFieldsMD.ValidValues.Description = "Extranjero"
                loUserFieldsMD.EditSize = 1
                loUserFieldsMD.DefaultValue = "N"
                loUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
                Try
                    ' Add returns 0 on success. Any other code is turned into readable text by
                    ' GetLastError on the same connection, shown, and counted as one failure.
                    lRetCode = loUserFieldsMD.Add
                    If lRetCode <> 0 Then
                        loCmpSrv.GetLastError(lRetCode, nErr)
                        MessageBox.Show(nErr)
                        Crear_Campos_OCRD = Crear_Campos_OCRD + 1
                        Consultas.LiberarObjetos(loUserFieldsMD)
                        loUserFieldsMD = Nothing
                        GC.Collect() 'Release the handle to the User Fields
                        Exit Function
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                    Crear_Campos_OCRD = Crear_Campos_OCRD + 1
                    Consultas.LiberarObjetos(loUserFieldsMD)
                    loUserFieldsMD = Nothing
                    GC.Collect() 'Release the handle to the User Fields
                    Exit Function
                End Try

                ' This runs only right after the field was created, so existing partners receive
                ' their U_Tipo value exactly once. If GetOadmCountry returns an empty country, the
                ' update is skipped.
                country = OBJSCORE.GetOadmCountry(country)
                If country <> "" Then
                    ' getprovOcrd supplies the partners to flag for this country. Each row must
                    ' carry a CardCode column, and an empty table skips the loop.
                    Provedores_OCRD = OBJSCORE.getprovOcrd(country)
                    If Provedores_OCRD.Rows.Count <> 0 Then
                        Dim BuisnessPartner As SAPbobsCOM.BusinessPartners
                        Dim oCompany As SAPbobsCOM.Company
                        Dim res As Boolean

                        oCompany = dicnn
                        ' One BusinessPartners object is reused for every row: GetByKey loads the
                        ' partner, the user field is set, and Update writes it back.
                        BuisnessPartner = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)

                        For i = 0 To Provedores_OCRD.Rows.Count - 1
                            ' A CardCode that cannot be loaded is skipped silently and does not
                            ' change the result.
                            res = BuisnessPartner.GetByKey(Provedores_OCRD.Rows(i).Item("CardCode").ToString)
                            If res = True Then
                                ' User fields are addressed with the U_ prefix that the DI API
                                ' adds to the name given at creation, so Tipo is read and written
                                ' as U_Tipo.
                                BuisnessPartner.UserFields.Fields.Item("U_Tipo").Value = "E"
                                lRetCode = BuisnessPartner.Update()
                                ' A failed update is reported and sets the result to 1, but the
                                ' loop continues with the remaining partners.
                                If lRetCode <> 0 Then
                                    loCmpSrv.GetLastError(lRetCode, nErr)
                                    MessageBox.Show(nErr)
                                    Crear_Campos_OCRD = 1
                                End If
                            End If
                        Next
                        ' The partner object is released once after the loop, not once per row.
                        Consultas.LiberarObjetos(BuisnessPartner)
                        BuisnessPartner = Nothing
                        oCompany = Nothing
                    End If
                End If
            End If
        End If
        ' This is the normal exit, reached whether or not a field was created.
        Consultas.LiberarObjetos(loUserFieldsMD)
        loUserFieldsMD = Nothing
        loCmpSrv = Nothing
        GC.Collect() 'Release the handle to the User Fields
    End Function

    Public Function Crear_Campos_ORDR() As Integer
        Dim lRetCode As Integer
        Dim nErr As String
        Dim loCmpSrv = dicnn
        Dim loUserFieldsMD As SAPbobsCOM.UserFieldsMD

        ' Two numeric fields, Bol_Ini and Bol_Fin, are checked and created independently. A
        ' failure on the first returns before the second is tried.
        Crear_Campos_ORDR = 0
        loUserFieldsMD = loCmpSrv.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If OBJSCORE.Verifica_Existe_Campo("ORDR", "Bol_Ini") = -1 Then
            Consultas.LiberarObjetos(loUserFieldsMD)
            loUserFieldsMD = loCmpSrv.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            If loUserFieldsMD.GetByKey("ORDR", OBJSCORE.Rescata_ultima_Secuencia("ORDR") + 1) = False Then
                loUserFieldsMD.TableName = "ORDR"
                loUserFieldsMD.Name = "Bol_Ini"
                loUserFieldsMD.Description = "Rango Boleta Inicial"
                loUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                loUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
                loUserFieldsMD.EditSize = 8
                ' DefaultValue is set from the integer 0, which Visual Basic converts to the text
                ' 0.
                loUserFieldsMD.DefaultValue = 0
                loUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
                Try
                    ' The return-code handling matches the other functions: non-zero means
                    ' failure, the message comes from GetLastError, and the function stops with 1.
                    lRetCode = loUserFieldsMD.Add
                    If lRetCode <> 0 Then
                        loCmpSrv.GetLastError(lRetCode, nErr)
                        MessageBox.Show(nErr)
                        Crear_Campos_ORDR = Crear_Campos_ORDR + 1
                        loUserFieldsMD = Nothing
                        GC.Collect() 'Release the handle to the User Fields
                        Exit Function
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                    Crear_Campos_ORDR = Crear_Campos_ORDR + 1
                    loUserFieldsMD = Nothing
                    GC.Collect() 'Release the handle to the User Fields
                    Exit Function
                End Try

            End If
        End If
        ' This check runs whether Bol_Ini was just added or already existed.
        If OBJSCORE.Verifica_Existe_Campo("ORDR", "Bol_Fin") = -1 Then
            Consultas.LiberarObjetos(loUserFieldsMD)
            loUserFieldsMD = loCmpSrv.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' Rescata_ultima_Secuencia is called again here so that the probe takes into account a
            ' field added just above, instead of reusing the index computed for Bol_Ini.
            If loUserFieldsMD.GetByKey("ORDR", OBJSCORE.Rescata_ultima_Secuencia("ORDR") + 1) = False Then
                loUserFieldsMD.TableName = "ORDR"
                loUserFieldsMD.Name = "Bol_Fin"
                loUserFieldsMD.Description = "Rango Boleta Final"
                loUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                loUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
                loUserFieldsMD.EditSize = 8
                loUserFieldsMD.DefaultValue = 0
                loUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
                Try
                    lRetCode = loUserFieldsMD.Add
                    If lRetCode <> 0 Then
                        loCmpSrv.GetLastError(lRetCode, nErr)
                        MessageBox.Show(nErr)
                        Crear_Campos_ORDR = Crear_Campos_ORDR + 1
                        loUserFieldsMD = Nothing
                        GC.Collect() 'Release the handle to the User Fields
                        Exit Function
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                    Crear_Campos_ORDR = Crear_Campos_ORDR + 1
                    loUserFieldsMD = Nothing
                    GC.Collect() 'Release the handle to the User Fields
                    Exit Function
                End Try
            End If
        End If
        ' This is the normal exit for both fields, reached also when neither needed creating.
        Consultas.LiberarObjetos(loUserFieldsMD)
        loUserFieldsMD = Nothing
        loCmpSrv = Nothing
        GC.Collect() 'Release the handle to the User Fields
    End Function


    Public Function Crear_Campos_OITM() As Integer
        Dim lRetCode As Integer
        Dim nErr As String
        Dim loCmpSrv = dicnn
        Dim loUserFieldsMD As SAPbobsCOM.UserFieldsMD
        Dim moneda As String

        ' Two text fields, Currency and Origin, are handled in turn. Currency is created first,
        ' and a failure there returns before Origin is checked.
        Crear_Campos_OITM = 0
        loUserFieldsMD = loCmpSrv.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If OBJSCORE.Verifica_Existe_Campo("OITM", "Currency") = -1 Then
            Consultas.LiberarObjetos(loUserFieldsMD)
            loUserFieldsMD = loCmpSrv.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            If loUserFieldsMD.GetByKey("OITM", OBJSCORE.Rescata_ultima_Secuencia("OITM") + 1) = False Then

                ' The default for the new field is the currency returned by OBJSCORE.Getmonedacia,
                ' read before the definition is filled. EditSize 3 sizes the field for a
                ' three-character currency code.
                moneda = OBJSCORE.Getmonedacia(moneda)
                loUserFieldsMD.TableName = "OITM"
                loUserFieldsMD.Name = "Currency"
                loUserFieldsMD.Description = "Codigo de Moneda"
                loUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                loUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
                loUserFieldsMD.EditSize = 3
                loUserFieldsMD.DefaultValue = moneda
                loUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
                Try
                    lRetCode = loUserFieldsMD.Add
                    If lRetCode <> 0 Then
                        loCmpSrv.GetLastError(lRetCode, nErr)
                        MessageBox.Show(nErr)
                        Crear_Campos_OITM = Crear_Campos_OITM + 1
                        loUserFieldsMD = Nothing
                        GC.Collect() 'Release the handle to the User Fields
                        Exit Function
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                    Crear_Campos_OITM = Crear_Campos_OITM + 1
                    loUserFieldsMD = Nothing
                    GC.Collect() 'Release the handle to the User Fields
                    Exit Function
                End Try

            End If
        End If

        ' Origin is checked independently of whether Currency was just added or already existed.
        If OBJSCORE.Verifica_Existe_Campo("OITM", "Origin") = -1 Then
            Consultas.LiberarObjetos(loUserFieldsMD)
            loUserFieldsMD = loCmpSrv.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' The last sequence is read again so that the probe reflects Currency if it was added
            ' just above.
            If loUserFieldsMD.GetByKey("OITM", OBJSCORE.Rescata_ultima_Secuencia("OITM") + 1) = False Then
                loUserFieldsMD.TableName = "OITM"
                loUserFieldsMD.Name = "Origin"
                loUserFieldsMD.Description = "Origen Artículo"
                loUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                loUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
                ' The field allows four values, N, I, L and P, each followed by ValidValues.Add(),
                ' with N as the default.
                loUserFieldsMD.ValidValues.Value = "N"
                loUserFieldsMD.ValidValues.Description = "Nacional"
                loUserFieldsMD.ValidValues.Add()
                loUserFieldsMD.ValidValues.Value = "I"
                loUserFieldsMD.ValidValues.Description = "Importado"
                loUserFieldsMD.ValidValues.Add()
                loUserFieldsMD.ValidValues.Value = "L"
                loUserFieldsMD.ValidValues.Description = "Mano de Obra"
                loUserFieldsMD.ValidValues.Add()
                loUserFieldsMD.ValidValues.Value = "P"
                loUserFieldsMD.ValidValues.Description = "Producido"
                loUserFieldsMD.ValidValues.Add()
                loUserFieldsMD.EditSize = 1
                loUserFieldsMD.DefaultValue = "N"
                loUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
                Try
                    lRetCode = loUserFieldsMD.Add
                    If lRetCode <> 0 Then
                        loCmpSrv.GetLastError(lRetCode, nErr)
                        MessageBox.Show(nErr)
                        Crear_Campos_OITM = Crear_Campos_OITM + 1
                        loUserFieldsMD = Nothing
                        GC.Collect() 'Release the handle to the User Fields
                        Exit Function
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                    Crear_Campos_OITM = Crear_Campos_OITM + 1
                    loUserFieldsMD = Nothing
                    GC.Collect() 'Release the handle to the User Fields
                    Exit Function
                End Try
            End If
        End If

        ' This is the normal exit for both OITM fields.
        Consultas.LiberarObjetos(loUserFieldsMD)
        loUserFieldsMD = Nothing
        loCmpSrv = Nothing
        GC.Collect() 'Release the handle to the User Fields
    End Function

    Public Function Crear_Campos_OWHS() As Integer
        Dim lRetCode As Integer
        Dim nErr As String
        Dim loCmpSrv = dicnn
        Dim loUserFieldsMD As SAPbobsCOM.UserFieldsMD

        Crear_Campos_OWHS = 0
        loUserFieldsMD = loCmpSrv.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' A single one-character flag is created, with allowed values Y and N and a default of Y.
        If OBJSCORE.Verifica_Existe_Campo("OWHS", "InRev_fg") = -1 Then
            Consultas.LiberarObjetos(loUserFieldsMD)
            loUserFieldsMD = loCmpSrv.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            If loUserFieldsMD.GetByKey("OWHS", OBJSCORE.Rescata_ultima_Secuencia("OWHS") + 1) = False Then
                loUserFieldsMD.TableName = "OWHS"
                loUserFieldsMD.Name = "InRev_fg"
                loUserFieldsMD.Description = "Flag Correccion Monetaria"
                loUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                loUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
                loUserFieldsMD.EditSize = 1
                loUserFieldsMD.ValidValues.Value = "Y"
                loUserFieldsMD.ValidValues.Description = "Se Corrige"
                loUserFieldsMD.ValidValues.Add()
                loUserFieldsMD.ValidValues.Value = "N"
                loUserFieldsMD.ValidValues.Description = "No se Corrige"
                loUserFieldsMD.ValidValues.Add()
                loUserFieldsMD.DefaultValue = "Y"
                loUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
                Try
                    ' A non-zero return or an exception is shown and returns 1 immediately. A
                    ' field that already exists, or an occupied next index, leaves the result at
                    ' 0.
                    lRetCode = loUserFieldsMD.Add
                    If lRetCode <> 0 Then
                        loCmpSrv.GetLastError(lRetCode, nErr)
                        MessageBox.Show(nErr)
                        Crear_Campos_OWHS = Crear_Campos_OWHS + 1
                        loUserFieldsMD = Nothing
                        GC.Collect() 'Release the handle to the User Fields
                        Exit Function
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                    Crear_Campos_OWHS = Crear_Campos_OWHS + 1
                    loUserFieldsMD = Nothing
                    GC.Collect() 'Release the handle to the User Fields
                    Exit Function
                End Try
            End If
        End If

        ' This is the normal exit, releasing the metadata object whether or not the flag was
        ' added.
        Consultas.LiberarObjetos(loUserFieldsMD)
        loUserFieldsMD = Nothing
        loCmpSrv = Nothing
        GC.Collect() 'Release the handle to the User Fields
    End Function


    Public Function Crear_Campos_OPCH() As Integer
        Dim lRetCode As Integer
        Dim nErr As String
        Dim loCmpSrv = dicnn
        Dim loUserFieldsMD As SAPbobsCOM.UserFieldsMD

        Crear_Campos_OPCH = 0
        loUserFieldsMD = loCmpSrv.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' A single free-text field of up to 25 characters is created, with an empty default.
        If OBJSCORE.Verifica_Existe_Campo("OPCH", "NUMFACT") = -1 Then
            Consultas.LiberarObjetos(loUserFieldsMD)
            loUserFieldsMD = loCmpSrv.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            If loUserFieldsMD.GetByKey("OPCH", OBJSCORE.Rescata_ultima_Secuencia("OPCH") + 1) = False Then
                loUserFieldsMD.TableName = "OPCH"
                loUserFieldsMD.Name = "NUMFACT"
                loUserFieldsMD.Description = "Numero Folio Importacion"
                loUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                loUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
                loUserFieldsMD.EditSize = 25
                loUserFieldsMD.DefaultValue = ""
                loUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
                Try
                    ' Failure handling matches the other functions: show the message, return 1 and
                    ' stop.
                    lRetCode = loUserFieldsMD.Add
                    If lRetCode <> 0 Then
                        loCmpSrv.GetLastError(lRetCode, nErr)
                        MessageBox.Show(nErr)
                        Crear_Campos_OPCH = Crear_Campos_OPCH + 1
                        loUserFieldsMD = Nothing
                        GC.Collect() 'Release the handle to the User Fields
                        Exit Function
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                    Crear_Campos_OPCH = Crear_Campos_OPCH + 1
                    loUserFieldsMD = Nothing
                    GC.Collect() 'Release the handle to the User Fields
                    Exit Function
                End Try
            End If
        End If

        ' This is the normal exit, reached when the field existed, the next index was taken, or
        ' the Add succeeded.
        Consultas.LiberarObjetos(loUserFieldsMD)
        loUserFieldsMD = Nothing
        loCmpSrv = Nothing
        GC.Collect() 'Release the handle to the User Fields
    End Function

End Class
