Partial Public Class VERIFICACATALOGO_SBO

#Region "Compra Hoteles LRE"
    ''' <summary>
    ''' Adds the 31 user fields of table ZHON1 one at a time, skipping any field whose index already
    ''' exists. Returns 0 when every field exists or was added, and 1 at the first failure. A
    ''' failure ends the run, so the fields after the failing one stay uncreated. A later run
    ''' continues from that point because indexes that already exist are skipped.
    ''' </summary>
    Function Crear_Campos_ZHON1() As Integer

        ' A fresh UserFieldsMD is fetched from dicnn for every field. One object is never reused
        ' for a second Add.
        Dim oUserField As SAPbobsCOM.UserFieldsMD
        ' Holds the code returned by each Add. All 31 blocks share it, and it is read only right
        ' after Add sets it, so a value left over from an earlier block never affects a later one.
        Dim ErrCode As Integer
        ' Message buffer shared by every block. Only GetLastError writes it, on a failed Add, and
        ' only the message box that follows reads it, so on a fully successful run it is never
        ' assigned.
        Dim ErrMsg As String
        ' Error count handed back to the caller. Each failure returns at once, so it only ever
        ' goes from 0 to 1.
        Dim cont As Integer = 0

        'Inicio Tipificacion Reporte F1926
        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Existence is checked by field index, not by name, so this block owns index 0 and each
        ' later block owns the next index up to 30. The blocks must stay in the order the fields
        ' were first added. If a new block were inserted in the middle, it would test an index
        ' already held by another field and skip its own creation. Every later block would then
        ' test the wrong index, and the last one would try to add a field that already exists.
        If Not oUserField.GetByKey("@ZHON1", 0) Then
            ' The lookup key uses the table name with the @ prefix, while TableName takes it
            ' without. Both must name the same table, or the check and the Add would refer to
            ' different tables.
            oUserField.TableName = "ZHON1"
            ' The DI API stores a user field's column with the U_ prefix, so this becomes U_ano;
            ' queries and other code refer to it by that name.
            oUserField.Name = "ano"
            ' Description is the label users see for the field. The column name comes from Name
            ' above, so changing this text does not rename the column.
            oUserField.Description = "Año"
            ' Numeric with no EditSize given. BPLId at index 30 is the only numeric field in this
            ' method that sets a size explicitly, so this one takes whatever size the DI API
            ' applies when none is set.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ' Optional. Of the 31 fields defined in this method, only BPLId at index 30 is
            ' mandatory.
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            ' The default is the year before the one in which the field is created: a field
            ' created during year Y defaults to Y - 1. It is stored once with the field
            ' definition. Later runs skip this block, so the default does not move forward with
            ' the calendar.
            oUserField.DefaultValue = Today.Year - 1
            ' Only Add is guarded. An exception from GetBusinessObject, GetByKey or any of the
            ' property setters above goes to the caller without a message box and without being
            ' counted.
            Try
                ' Add writes the field definition to the company database. It returns 0 on success
                ' and an error code otherwise, and only a 0 means the field now exists at this
                ' index.
                ErrCode = oUserField.Add()

                ' Any nonzero code counts as a failure. The code is neither shown nor returned to
                ' the caller; it only serves as the first argument to GetLastError.
                If ErrCode <> 0 Then
                    ' GetLastError fills ErrMsg through its argument. ErrMsg holds no value before
                    ' this call, and the code it reports replaces the one returned by Add.
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    ' The message box is modal, so the run pauses here until the user closes it,
                    ' then the method returns.
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    ' Incremented rather than set, but since it starts at 0 and the method returns
                    ' straight after, the result is 1, the same as in the Catch below.
                    cont = cont + 1
                    ' On failure the object is released, the reference dropped and a collection
                    ' forced, and the method returns straight away. The
                    ' remaining blocks do not run in this call.
                    Consultas.LiberarObjetos(oUserField)
                    ' With the variable cleared after the release, no live reference remains, so
                    ' the collection on the next line can reclaim the wrapper.
                    oUserField = Nothing
                    ' Forces the collection before the early return, so the dropped wrapper is not
                    ' left for some later collection.
                    GC.Collect()
                    ' Returns 1 with indexes 1 to 30 not checked in this call. The caller has to
                    ' run the method again to reach them.
                    Return cont
                End If
            Catch ex As Exception
                ' ex.ToString includes the exception type and stack trace, so the user sees all of
                ' it, not just the message.
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                ' Counts the failure the same way as the error-code path, so the caller gets 1 in
                ' both cases and cannot tell an exception from an error code by the return value.
                cont = cont + 1
                ' The exception path releases the object with the same steps as the error-code
                ' path above.
                Consultas.LiberarObjetos(oUserField)
                oUserField = Nothing
                GC.Collect()
                ' Ends the run exactly as a failed Add does, leaving indexes 1 to 30 for a later
                ' call.
                Return cont
            End Try
        End If
        ' Each metadata object is released as soon as its block ends and before the next one is
        ' fetched, so at most one UserFieldsMD object is held at any moment. This happens on both
        ' paths, whether the field already existed or was just added.
        Consultas.LiberarObjetos(oUserField)


        ' New object for index 1, fetched only after the previous one was released above.
        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 1, the creditor tax ID.
        If Not oUserField.GetByKey("@ZHON1", 1) Then
            ' Table name without the @ prefix, the same as in every block of this method.
            oUserField.TableName = "ZHON1"
            ' Becomes column U_rut.
            oUserField.Name = "rut"
            oUserField.Description = "Rut Acreedor"
            ' Alpha, so the ID is stored as text rather than as a number.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Values longer than 15 characters do not fit this field.
            oUserField.EditSize = 15
            oUserField.DefaultValue = ""
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                ' If this Add fails, index 0 is already in place, so the next run skips it and
                ' starts again here.
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 2 to 30 not checked in this call.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                ' Exception path for index 1. The result is the same 1, and indexes 2 to 30 stay
                ' unchecked.
                Return cont
            End Try
        End If
        ' Reached whether rut already existed or its Add returned 0. Either way the object is
        ' released before index 2 is fetched.
        Consultas.LiberarObjetos(oUserField)


        ' Fresh object for index 2, the company name.
        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 2, the company name.
        If Not oUserField.GetByKey("@ZHON1", 2) Then
            oUserField.TableName = "ZHON1"
            ' Becomes column U_Nombre.
            oUserField.Name = "Nombre"
            oUserField.Description = "Razon Social"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Names longer than 50 characters do not fit this field.
            oUserField.EditSize = 50
            ' No DefaultValue is set for this field, unlike rut just above, which sets one.
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                ' By the time this Add runs, indexes 0 and 1 are in place, so a failure here
                ' leaves a rerun to start at index 2.
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 3 to 30 not checked in this call.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                ' Exception path for index 2. The method returns 1 before any monthly amount is
                ' looked at.
                Return cont
            End Try
        End If
        ' Released before the monthly amount fields begin.
        Consultas.LiberarObjetos(oUserField)


        ' Object for January gross, the first of the 24 monthly fields at indexes 3 to 26.
        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' The monthly amounts alternate gross and withholding. For month m from 1 to 12, Bruto
        ' sits at index 2m + 1 and Reten at index 2m + 2. For example, January is 3 and 4, June is
        ' 13 and 14, and December is 25 and 26.
        If Not oUserField.GetByKey("@ZHON1", 3) Then
            oUserField.TableName = "ZHON1"
            ' Column U_Bruto_01. The monthly names carry a two-digit month suffix, from 01 to 12.
            oUserField.Name = "Bruto_01"
            ' The label carries the month name, while the column name carries only its number.
            oUserField.Description = "Bruto Enero"
            ' Float with the Sum subtype makes this an amount field. New rows start at 0 rather
            ' than empty.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            ' The same type, subtype and default are repeated on every monthly and total amount
            ' field, so that all of them are stored alike.
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ' A failure here leaves indexes 0 to 2 in place and indexes 4 to 30 unchecked.
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1. None of the monthly withholding fields or totals have been looked
                    ' at yet.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)


        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 4, January withholding, paired with the gross amount at index 3.
        If Not oUserField.GetByKey("@ZHON1", 4) Then
            oUserField.TableName = "ZHON1"
            ' Column U_Reten_01. The withholding names use the same two-digit month suffix as the
            ' gross names.
            oUserField.Name = "Reten_01"
            oUserField.Description = "Retención Enero"
            ' Uses the same float type and Sum subtype as its gross partner at index 3.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 5 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 5, February gross, continuing the 2m + 1 pattern with m = 2.
        If Not oUserField.GetByKey("@ZHON1", 5) Then
            oUserField.TableName = "ZHON1"
            ' Column U_Bruto_02.
            oUserField.Name = "Bruto_02"
            oUserField.Description = "Bruto Febrero"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 6 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 6, February withholding, following 2m + 2 with m = 2.
        If Not oUserField.GetByKey("@ZHON1", 6) Then
            oUserField.TableName = "ZHON1"
            ' Column U_Reten_02.
            oUserField.Name = "Reten_02"
            oUserField.Description = "Retención Febrero"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 7 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 7 is March gross: m = 3 gives 2 × 3 + 1 = 7.
        If Not oUserField.GetByKey("@ZHON1", 7) Then
            oUserField.TableName = "ZHON1"
            oUserField.Name = "Bruto_03"
            oUserField.Description = "Bruto Marzo"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 8 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 8 is March withholding: 2 × 3 + 2 = 8.
        If Not oUserField.GetByKey("@ZHON1", 8) Then
            oUserField.TableName = "ZHON1"
            oUserField.Name = "Reten_03"
            oUserField.Description = "Retención Marzo"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 9 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 9 is April gross: 2 × 4 + 1 = 9.
        If Not oUserField.GetByKey("@ZHON1", 9) Then
            oUserField.TableName = "ZHON1"
            oUserField.Name = "Bruto_04"
            oUserField.Description = "Bruto Abril"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 10 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 10 is April withholding: 2 × 4 + 2 = 10.
        If Not oUserField.GetByKey("@ZHON1", 10) Then
            oUserField.TableName = "ZHON1"
            oUserField.Name = "Reten_04"
            oUserField.Description = "Retención Abril"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 11 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 11 is May gross: 2 × 5 + 1 = 11.
        If Not oUserField.GetByKey("@ZHON1", 11) Then
            oUserField.TableName = "ZHON1"
            oUserField.Name = "Bruto_05"
            oUserField.Description = "Bruto Mayo"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 12 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 12 is May withholding: 2 × 5 + 2 = 12. It is the last slot before June gross at
        ' 13.
        If Not oUserField.GetByKey("@ZHON1", 12) Then
            oUserField.TableName = "ZHON1"
            oUserField.Name = "Reten_05"
            oUserField.Description = "Retención Mayo"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 13 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
        ' Index 13, June gross, from 2m + 1 with m = 6.
        If Not oUserField.GetByKey("@ZHON1", 13) Then
            oUserField.TableName = "ZHON1"
            ' Column U_Bruto_06, halfway through the twelve gross fields.
            oUserField.Name = "Bruto_06"
            oUserField.Description = "Bruto Junio"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 14 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 14 is June withholding: 2 × 6 + 2 = 14.
        If Not oUserField.GetByKey("@ZHON1", 14) Then
            oUserField.TableName = "ZHON1"
            oUserField.Name = "Reten_06"
            oUserField.Description = "Retención Junio"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 15 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 15 is July gross: 2 × 7 + 1 = 15.
        If Not oUserField.GetByKey("@ZHON1", 15) Then
            oUserField.TableName = "ZHON1"
            oUserField.Name = "Bruto_07"
            oUserField.Description = "Bruto Julio"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 16 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 16 is July withholding: 2 × 7 + 2 = 16.
        If Not oUserField.GetByKey("@ZHON1", 16) Then
            oUserField.TableName = "ZHON1"
            oUserField.Name = "Reten_07"
            oUserField.Description = "Retención Julio"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 17 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 17 is August gross: 2 × 8 + 1 = 17.
        If Not oUserField.GetByKey("@ZHON1", 17) Then
            oUserField.TableName = "ZHON1"
            oUserField.Name = "Bruto_08"
            oUserField.Description = "Bruto Agosto"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 18 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 18 is August withholding: 2 × 8 + 2 = 18.
        If Not oUserField.GetByKey("@ZHON1", 18) Then
            oUserField.TableName = "ZHON1"
            oUserField.Name = "Reten_08"
            oUserField.Description = "Retención Agosto"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 19 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 19 is September gross: 2 × 9 + 1 = 19.
        If Not oUserField.GetByKey("@ZHON1", 19) Then
            oUserField.TableName = "ZHON1"
            oUserField.Name = "Bruto_09"
            oUserField.Description = "Bruto Septiembre"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 20 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 20 is September withholding: 2 × 9 + 2 = 20.
        If Not oUserField.GetByKey("@ZHON1", 20) Then
            oUserField.TableName = "ZHON1"
            oUserField.Name = "Reten_09"
            oUserField.Description = "Retención Septiembre"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 21 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 21 is October gross: 2 × 10 + 1 = 21.
        If Not oUserField.GetByKey("@ZHON1", 21) Then
            oUserField.TableName = "ZHON1"
            oUserField.Name = "Bruto_10"
            oUserField.Description = "Bruto Octubre"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 22 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 22 is October withholding: 2 × 10 + 2 = 22.
        If Not oUserField.GetByKey("@ZHON1", 22) Then
            oUserField.TableName = "ZHON1"
            oUserField.Name = "Reten_10"
            oUserField.Description = "Retención Octubre"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 23 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 23 is November gross: 2 × 11 + 1 = 23.
        If Not oUserField.GetByKey("@ZHON1", 23) Then
            oUserField.TableName = "ZHON1"
            oUserField.Name = "Bruto_11"
            oUserField.Description = "Bruto Noviembre"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 24 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 24 is November withholding: 2 × 11 + 2 = 24.
        If Not oUserField.GetByKey("@ZHON1", 24) Then
            oUserField.TableName = "ZHON1"
            oUserField.Name = "Reten_11"
            oUserField.Description = "Retención Noviembre"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 25 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)


        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 25, December gross, the last monthly gross field.
        If Not oUserField.GetByKey("@ZHON1", 25) Then
            oUserField.TableName = "ZHON1"
            ' Column U_Bruto_12. Its index, 25, equals 2 × 12 + 1.
            oUserField.Name = "Bruto_12"
            oUserField.Description = "Bruto Diciembre"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 26 to 30 not checked, so December withholding and
                    ' both totals are still missing.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)


        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 26, December withholding, the last monthly field; the totals start at the next
        ' index.
        If Not oUserField.GetByKey("@ZHON1", 26) Then
            oUserField.TableName = "ZHON1"
            ' Column U_Reten_12. Its index, 26, equals 2 × 12 + 2, which closes the monthly range.
            oUserField.Name = "Reten_12"
            oUserField.Description = "Retención Diciembre"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with all monthly fields in place except this one, and indexes 27
                    ' to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' The yearly totals follow the twelve months at indexes 27 and 28. This method only
        ' defines the fields; nothing here fills them or checks them against the monthly values.
        If Not oUserField.GetByKey("@ZHON1", 27) Then
            oUserField.TableName = "ZHON1"
            ' Column U_Bruto_Ac. The Ac suffix replaces the month number used by the monthly
            ' names.
            oUserField.Name = "Bruto_Ac"
            oUserField.Description = "Bruto Acumulado"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 28 to 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)


        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 28, the yearly withholding total, paired with the gross total at 27.
        If Not oUserField.GetByKey("@ZHON1", 28) Then
            oUserField.TableName = "ZHON1"
            ' Column U_Reten_Ac.
            oUserField.Name = "Reten_Ac"
            oUserField.Description = "Retención Acumulado"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 29 and 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)

        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Index 29, the certificate number.
        If Not oUserField.GetByKey("@ZHON1", 29) Then
            oUserField.TableName = "ZHON1"
            ' Column U_Certif.
            oUserField.Name = "Certif"
            oUserField.Description = "Número Certificado"
            ' Uses the same float type, Sum subtype and 0 default as the amount fields above it.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserField.DefaultValue = 0
            Try
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with only index 30 not checked.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                Return cont
            End Try
        End If
        Consultas.LiberarObjetos(oUserField)


        oUserField = DirectCast(dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)

        ' Last index, 30. Any new field has to go after this block so that the existing indexes
        ' keep their meaning.
        If Not oUserField.GetByKey("@ZHON1", 30) Then
            oUserField.TableName = "ZHON1"
            ' Column U_BPLId.
            oUserField.Name = "BPLId"
            oUserField.Description = "Codigo Sucursal"
            ' Numeric with a size of 8, with the branch code kept as a number.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ' The only numeric field in this method given an explicit EditSize; the other two
            ' sizes, 15 and 50, belong to the text fields rut and Nombre.
            oUserField.EditSize = 8
            oUserField.DefaultValue = -1
            ' Mandatory, so a default of -1 is given; a row that sets no branch gets -1.
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            Try
                ' The last Add. When it returns 0, or when the field already existed, all 31
                ' indexes from 0 to 30 are in place.
                ErrCode = oUserField.Add()

                If ErrCode <> 0 Then
                    dicnn.GetLastError(ErrCode, ErrMsg)
                    System.Windows.Forms.MessageBox.Show(ErrMsg)
                    cont = cont + 1
                    oUserField = Nothing
                    GC.Collect()
                    ' Returns 1 with indexes 0 to 29 already in place, so a rerun has only BPLId
                    ' left to add.
                    Return cont
                End If
            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.ToString())
                cont = cont + 1
                oUserField = Nothing
                GC.Collect()
                ' Exception path for the last field. As with the error-code path, a rerun only has
                ' to deal with index 30.
                Return cont
            End Try
        End If
        ' Released on the success path like every other block, before the final cleanup below.
        Consultas.LiberarObjetos(oUserField)

        'Fin Tipificacion Reporte F1926

        oUserField = Nothing
        ' The last object was already released above; clearing the variable and collecting happen
        ' once per call, at the end.
        GC.Collect() 'Libera la memoria.

        ' Every failure path returns early, so this line runs only when all 31 fields exist or
        ' were added, and the value returned here is always 0.
        Return cont 'Retornamos la cantidad de errores, para ser recogidos por el modulo invocador.

    End Function

#End Region

End Class
