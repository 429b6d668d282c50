Imports System
Imports System.Data.SqlClient

Partial Public Class VERIFICACATALOGO_SBO

    ''' <summary>
    ''' Adds the fields of user table ZTAX1 one at a time, positions 0 through 9, and skips any
    ''' position that GetByKey already finds. Each block fetches a UserFieldsMD from dicnn, fills it
    ''' in, calls Add and releases it. The first failure, whether a nonzero Add result or an
    ''' exception, shows a message box and returns 1 at once. Later fields are then not attempted,
    ''' and OBJSCORE.UpdateZTAX1_Credito_Null is not called. When every block passes, that call runs
    ''' last and the function reaches End Function with no Return, which yields the Integer default
    ''' 0.
    ''' </summary>
    Function Crear_Campos_ZTAX1() As Integer

        ' These hold the output of GetLastError for every field block. Each failure overwrites
        ' them, so they only ever hold the most recent error.
        Dim sErrDesc As String
        Dim lError As Integer
        ' This holds each Add result, where 0 means the field was created. It is overwritten block
        ' by block, and last by the OBJSCORE call, whose value is never examined.
        Dim lRetCode As Integer
        ' Each failure path adds 1 and returns straight away, so the function never returns more
        ' than 1.
        Dim iError As Integer = 0
        ' The local variable only aliases the shared connection. Setting it to Nothing later
        ' leaves dicnn and its connection intact.
        Dim oCompany As SAPbobsCOM.Company = dicnn

        ' One variable serves all ten blocks. Before each lookup it is pointed at a newly fetched
        ' object, so a block never inherits the previous block's lookup result.
        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

        ' Each field gets its own metadata object. Reusing one after Add would carry over the
        ' previous field's properties.
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        'Codigo _______________________________________________________________________________________

        If oUserFieldsMD.GetByKey("@ZTAX1", 0) = False Then

            ' Existence is checked by field position (0 to 8 on "@ZTAX1"), not by name, so these
            ' blocks must stay in this order. Each check assumes the fields before it were created
            ' in the same sequence. A new field belongs after the last block, with the next index.
            oUserFieldsMD.TableName = "ZTAX1"
            ' Position 0 is a 100-character text field whose default is a single space.
            oUserFieldsMD.Name = "Name"
            oUserFieldsMD.Description = "Descripción"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            oUserFieldsMD.EditSize = 100
            oUserFieldsMD.DefaultValue = " "
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                ' Add writes the field definition to the company database. A result of 0 is
                ' success, and anything else goes to GetLastError below. An exception from the COM
                ' call skips that check and lands in the Catch.
                lRetCode = oUserFieldsMD.Add()

                If lRetCode <> 0 Then
                    ' Fills lError and sErrDesc with the DI API's last error. Only the text is
                    ' shown.
                    oCompany.GetLastError(lError, sErrDesc)
                    ' The message box blocks until the user closes it, so a failing run pauses
                    ' here before it returns.
                    MessageBox.Show(sErrDesc)
                    iError += 1
                    ' The failure path releases the metadata object before dropping the reference,
                    ' so it is freed before the caller goes on.
                    Consultas.LiberarObjetos(oUserFieldsMD)
                    oUserFieldsMD = Nothing
                    ' GC.Collect runs on every failure path, so wrappers that are no longer
                    ' referenced can be finalized before control leaves the method.
                    GC.Collect()
                    ' Positions after this one stay uncreated. A later run starts again at
                    ' position 0, finds the earlier fields with GetByKey, skips them, and tries
                    ' the first missing one again.
                    Return iError
                End If
            Catch ex As System.Exception
                ' ex.ToString includes the exception type and stack trace, which is more than the
                ' text that GetLastError reports.
                MessageBox.Show(ex.ToString)
                iError += 1
                ' This path drops the reference without calling LiberarObjetos and relies only on
                ' GC.Collect.
                oUserFieldsMD = Nothing
                GC.Collect()
                Return iError
            End Try

        End If

        ' The metadata object is released before the next GetBusinessObject, because the DI API
        ' expects only one such object alive at a time. Dropping this line makes the next field's
        ' Add fail.
        Consultas.LiberarObjetos(oUserFieldsMD)
        ' Clearing the variable right after the release keeps it from pointing at a released
        ' object until GetBusinessObject assigns the next one.
        oUserFieldsMD = Nothing

        ' A new object is fetched even when position 0 already existed, because a successful
        ' GetByKey loads that field's definition into the object just released.
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        '  Codigo________________________________________________________________________________________________

        If oUserFieldsMD.GetByKey("@ZTAX1", 1) = False Then

            oUserFieldsMD.TableName = "ZTAX1"
            ' Position 1 is the only Float field in either method.
            oUserFieldsMD.Name = "Rate"
            oUserFieldsMD.Description = "Porcentaje Impuesto"
            ' Float with the percentage subtype. No EditSize is set, because the size comes from
            ' the type.
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Percentage
            ' New rows get a rate of 0 when none is supplied.
            oUserFieldsMD.DefaultValue = 0
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lRetCode = oUserFieldsMD.Add()

                If lRetCode <> 0 Then
                    oCompany.GetLastError(lError, sErrDesc)
                    MessageBox.Show(sErrDesc)
                    iError += 1
                    ' From this block on, neither failure path calls LiberarObjetos. Both just
                    ' clear the reference and run GC.Collect.
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return iError
                End If
            Catch ex As System.Exception
                MessageBox.Show(ex.ToString)
                iError += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return iError
            End Try

        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = Nothing

        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        '  Codigo_________________________________________________________________________________

        If oUserFieldsMD.GetByKey("@ZTAX1", 2) = False Then

            oUserFieldsMD.TableName = "ZTAX1"
            ' Positions 2 through 5 and position 9 are one-character flag fields. Positions 6 to 8
            ' sit between them with other sizes.
            oUserFieldsMD.Name = "Lv_fg"
            oUserFieldsMD.Description = "Afecta Libro de Ventas"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            ' One character holds the "N" default of this flag. The same size and default are
            ' repeated for each single-character flag below.
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.DefaultValue = "N"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lRetCode = oUserFieldsMD.Add()

                If lRetCode <> 0 Then
                    oCompany.GetLastError(lError, sErrDesc)
                    MessageBox.Show(sErrDesc)
                    iError += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return iError
                End If
            Catch ex As System.Exception
                MessageBox.Show(ex.ToString)
                iError += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return iError
            End Try

        End If

        ' This release is reached in both cases, when position 2 already existed and when Add
        ' succeeded.
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = Nothing

        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        '  Codigo___________________________________________________________________________________

        If oUserFieldsMD.GetByKey("@ZTAX1", 3) = False Then

            oUserFieldsMD.TableName = "ZTAX1"
            ' Position 3.
            oUserFieldsMD.Name = "Lc_fg"
            oUserFieldsMD.Description = "Afecta Libro de Compras"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' SubType is not set from here on. The object was freshly fetched, so nothing is
            ' carried over from the previous field's settings.
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.DefaultValue = "N"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lRetCode = oUserFieldsMD.Add()

                If lRetCode <> 0 Then

                    oCompany.GetLastError(lError, sErrDesc)
                    MessageBox.Show(sErrDesc)
                    iError += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return iError

                End If
            Catch ex As System.Exception
                MessageBox.Show(ex.ToString)
                iError += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return iError
            End Try

        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = Nothing

        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        '  Codigo__________________________________________________________________________________

        If oUserFieldsMD.GetByKey("@ZTAX1", 4) = False Then

            oUserFieldsMD.TableName = "ZTAX1"
            ' Position 4.
            oUserFieldsMD.Name = "Lh_fg"
            oUserFieldsMD.Description = "Afecta Libro de Honorarios"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.DefaultValue = "N"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lRetCode = oUserFieldsMD.Add()

                If lRetCode <> 0 Then

                    oCompany.GetLastError(lError, sErrDesc)
                    MessageBox.Show(sErrDesc)
                    iError += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return iError

                End If
            Catch ex As System.Exception
                MessageBox.Show(ex.ToString)
                iError += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return iError
            End Try

        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = Nothing

        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        '  Codigo__________________________________________________________________________________

        If oUserFieldsMD.GetByKey("@ZTAX1", 5) = False Then

            oUserFieldsMD.TableName = "ZTAX1"
            ' Position 5, the last of the consecutive flag fields.
            oUserFieldsMD.Name = "Lr_fg"
            oUserFieldsMD.Description = "Afecta Libro de Retenciones"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.DefaultValue = "N"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lRetCode = oUserFieldsMD.Add()

                If lRetCode <> 0 Then

                    oCompany.GetLastError(lError, sErrDesc)
                    MessageBox.Show(sErrDesc)
                    iError += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return iError

                End If
            Catch ex As System.Exception
                MessageBox.Show(ex.ToString)
                iError += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return iError
            End Try

        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = Nothing

        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        '  Codigo__________________________________________________________________________________

        If oUserFieldsMD.GetByKey("@ZTAX1", 6) = False Then

            oUserFieldsMD.TableName = "ZTAX1"
            ' Position 6 is 30 characters wide, the same width as F3323 at position 8.
            oUserFieldsMD.Name = "Lname"
            oUserFieldsMD.Description = "Nombre de Columna en Libro"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 30
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lRetCode = oUserFieldsMD.Add()

                If lRetCode <> 0 Then

                    oCompany.GetLastError(lError, sErrDesc)
                    MessageBox.Show(sErrDesc)
                    iError += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return iError

                End If
            Catch ex As System.Exception
                MessageBox.Show(ex.ToString)
                iError += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return iError
            End Try

        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = Nothing

        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        '  Codigo__________________________________________________________________________________

        If oUserFieldsMD.GetByKey("@ZTAX1", 7) = False Then

            oUserFieldsMD.TableName = "ZTAX1"
            ' "Type" here is the user field's own name. The metadata Type property on the next
            ' line is what makes it alphanumeric.
            oUserFieldsMD.Name = "Type"
            oUserFieldsMD.Description = "Tabla Origen"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The default "OSTA" is 4 characters and exactly fills this size. A longer default or
            ' a smaller size would not fit.
            oUserFieldsMD.EditSize = 4
            oUserFieldsMD.DefaultValue = "OSTA"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lRetCode = oUserFieldsMD.Add()

                If lRetCode <> 0 Then

                    oCompany.GetLastError(lError, sErrDesc)
                    MessageBox.Show(sErrDesc)
                    iError += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return iError

                End If
            Catch ex As System.Exception
                MessageBox.Show(ex.ToString)
                iError += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return iError
            End Try

        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = Nothing

        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        '  Codigo__________________________________________________________________________________

        If oUserFieldsMD.GetByKey("@ZTAX1", 8) = False Then

            oUserFieldsMD.TableName = "ZTAX1"
            ' Position 8 uses a 30-character width and a single-space default, the same default as
            ' position 0.
            oUserFieldsMD.Name = "F3323"
            oUserFieldsMD.Description = "Asigna Impto. a Form.3323"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 30
            oUserFieldsMD.DefaultValue = " "
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lRetCode = oUserFieldsMD.Add()

                If lRetCode <> 0 Then

                    oCompany.GetLastError(lError, sErrDesc)
                    MessageBox.Show(sErrDesc)
                    iError += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return iError

                End If
            Catch ex As System.Exception
                MessageBox.Show(ex.ToString)
                iError += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return iError
            End Try

        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = Nothing

        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        '  Codigo__________________________________________________________________________________

        If oUserFieldsMD.GetByKey("@ZTAX1", 9) = False Then

            oUserFieldsMD.TableName = "ZTAX1"
            ' Position 9 is the last field block. Its name also appears in the OBJSCORE method
            ' that is called after the final release.
            oUserFieldsMD.Name = "Credito"
            oUserFieldsMD.Description = "Impto. Otorga Credito"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.DefaultValue = "N"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lRetCode = oUserFieldsMD.Add()

                If lRetCode <> 0 Then

                    oCompany.GetLastError(lError, sErrDesc)
                    MessageBox.Show(sErrDesc)
                    iError += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    ' Returning from this block also skips the final OBJSCORE call.
                    Return iError
                End If
            Catch ex As System.Exception
                MessageBox.Show(ex.ToString)
                iError += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return iError
            End Try


        End If

        ' This releases the last object, whether position 9 was found or added.
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = Nothing
        ' The shared connection stays open. Only the local reference and any leftover wrappers are
        ' let go here.
        oCompany = Nothing
        GC.Collect()

        ' On success the code falls through to End Function with no Return, so the caller receives
        ' the Integer default 0.
        Try
            ' This runs only after every field exists or was just created, since each failure
            ' returned earlier. OBJSCORE is declared as Object, so the call is resolved at run
            ' time. A missing member, or OBJSCORE being Nothing, throws and ends up in the Catch
            ' below.
            lRetCode = OBJSCORE.UpdateZTAX1_Credito_Null()
        Catch ex As System.Exception
            ' Only an exception counts as a failure here, and the fields already created stay in
            ' place. A later run finds every field present, skips all the Adds and makes this call
            ' again.
            MessageBox.Show(ex.ToString)
            iError += 1
            Return iError
        End Try

    End Function

    ''' <summary>
    ''' Adds three fields to user table ZWHS1 at positions 0 to 2, using the same fetch, check, add
    ''' and release cycle as Crear_Campos_ZTAX1. It returns 1 on the first failed Add or exception.
    ''' Otherwise it reaches End Function and returns 0. No OBJSCORE call follows the fields in this
    ''' method.
    ''' </summary>
    Function Crear_Campos_ZWHS1() As Integer

        Dim sErrDesc As String
        Dim lError As Integer
        Dim lRetCode As Integer
        ' As in Crear_Campos_ZTAX1, returning on the first failure keeps this at 0 or 1.
        Dim iError As Integer = 0
        Dim oCompany As SAPbobsCOM.Company = dicnn

        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        'Codigo _______________________________________________________________________________________

        If oUserFieldsMD.GetByKey("@ZWHS1", 0) = False Then

            oUserFieldsMD.TableName = "ZWHS1"
            ' Positions 0 and 1 on ZWHS1 are one-character flags that default to "N".
            oUserFieldsMD.Name = "KardexFg"
            oUserFieldsMD.Description = "Se Considera en Kardex"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.DefaultValue = "N"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lRetCode = oUserFieldsMD.Add()

                If lRetCode <> 0 Then
                    oCompany.GetLastError(lError, sErrDesc)
                    MessageBox.Show(sErrDesc)
                    iError += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return iError
                End If
            Catch ex As System.Exception
                ' The exception path reports the full ex.ToString instead of the DI API error
                ' text.
                MessageBox.Show(ex.ToString)
                iError += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return iError
            End Try

        End If

        ' A new object is fetched for position 1 after this release, for the same reason as in the
        ' ZTAX1 blocks.
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = Nothing

        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        '  Codigo________________________________________________________________________________________________

        If oUserFieldsMD.GetByKey("@ZWHS1", 1) = False Then

            oUserFieldsMD.TableName = "ZWHS1"
            ' Position 1.
            oUserFieldsMD.Name = "LvBodFg"
            oUserFieldsMD.Description = "Se Considera Libro VtasxBod"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.DefaultValue = "N"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

            Try
                lRetCode = oUserFieldsMD.Add()

                If lRetCode <> 0 Then

                    oCompany.GetLastError(lError, sErrDesc)
                    MessageBox.Show(sErrDesc)
                    iError += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return iError

                End If
            Catch ex As System.Exception
                MessageBox.Show(ex.ToString)
                iError += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return iError
            End Try

        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = Nothing

        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        '  Codigo________________________________________________________________________________________________

        If oUserFieldsMD.GetByKey("@ZWHS1", 2) = False Then

            oUserFieldsMD.TableName = "ZWHS1"
            ' Position 2 is the only db_Numeric field and the only mandatory field in either
            ' method.
            oUserFieldsMD.Name = "BPLId"
            oUserFieldsMD.Description = "Codigo Sucursal"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldsMD.EditSize = 8
            ' The field is mandatory, so -1 supplies the value that rows without a branch code
            ' receive. BPLId and its default must stay numeric together. Its EditSize of 8 bounds
            ' the digits stored.
            oUserFieldsMD.DefaultValue = -1
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES

            Try
                lRetCode = oUserFieldsMD.Add()

                If lRetCode <> 0 Then

                    oCompany.GetLastError(lError, sErrDesc)
                    MessageBox.Show(sErrDesc)
                    iError += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return iError

                End If
            Catch ex As System.Exception
                MessageBox.Show(ex.ToString)
                iError += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return iError
            End Try

        End If

        ' This releases whichever object the last block held, whether the field was added or
        ' already found.
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = Nothing
        ' The function falls through to return 0 after this, because every failure path returned
        ' before reaching it.
        oCompany = Nothing
        ' Forces a collection, so wrappers dropped during the method can be finalized before it
        ' returns.
        GC.Collect()

    End Function


End Class
