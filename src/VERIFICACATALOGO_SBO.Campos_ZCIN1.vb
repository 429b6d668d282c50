#Region "Imports"
Imports System.Data.SqlClient
Imports SAPbobsCOM
#End Region


Partial Public Class VERIFICACATALOGO_SBO

#Region "Funciones para creacion de campos"

    Function Crear_Campos_ZCIN1() As Integer

        ' RetVal takes the code returned by Add or Update. ErrCode is filled by GetLastError
        ' together with ErrMsg, and only the message is shown to the user.
        Dim RetVal, ErrCode As Integer
        ' Value returned on the failure paths. It starts at 0 and is raised only inside a failure
        ' path, right before that path returns it, so a returned count is 1 at most.
        Dim contCampos As Integer = 0
        Dim oRecordSet As SAPbobsCOM.Recordset
        ' Every recordset and metadata object below is requested from this company object, so the
        ' query and all the field changes run against the connection held in dicnn.
        Dim sCmp As SAPbobsCOM.Company = dicnn
        ' One variable is reused for every field. Each block requests a new metadata object, uses
        ' it for one GetByKey and at most one Add or Update, and then releases it before the next
        ' block requests its own.
        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
        Dim strSql As String
        ' SizeID of ItemCode as stored before this run. It stays 0 when the query returns no row,
        ' and it is read only by the existing-field branch of index 2.
        Dim longitud As Integer
        ' Row count of the size query. A value of 0 means no field with alias ItemCode was found
        ' for @ZCIN1.
        Dim total As Integer
        Dim ErrMsg As String

        ' Both engine branches below overwrite this value, so the blank string is never sent to
        ' the database.
        strSql = " "

        ' The stored size of ItemCode is read once, before any field is touched, so it reflects
        ' the state before this run.
        oRecordSet = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' The two branches differ only in quoting. Any Motor value other than "SQL" gets the
        ' double-quoted identifier form.
        If Generales.Motor = "SQL" Then
            ' Only ItemCode's size is read from the database. Every other field is checked by
            ' index alone, and its stored definition is never compared with the values set below.
            strSql = "SELECT SizeID from CUFD where TableID = '@ZCIN1' AND AliasID = 'ItemCode' "
        Else
            ' Quoted identifiers are matched with their exact case, so the table and column names
            ' must keep the case written here.
            strSql = "select ""SizeID"" from ""CUFD"" where ""TableID"" = '@ZCIN1' AND ""AliasID"" = 'ItemCode' "
        End If

        ' DoQuery runs the statement at once and leaves its rows in the recordset for the loop
        ' below.
        oRecordSet.DoQuery(strSql)
        ' Moves back to the first row so the loop below reads the result from its start.
        oRecordSet.MoveLast()
        oRecordSet.MoveFirst()

        total = oRecordSet.RecordCount

        ' With no row, longitud stays 0, which the check at index 2 treats as a size other than
        ' 50.
        If Not total = 0 Then
            ' TableID and AliasID together name one field, so at most one row is expected. If more
            ' came back, the loop would keep the last value read.
            While Not oRecordSet.EoF
                ' Item(0) is the only selected column, SizeID. Its value comes back as an object
                ' and is converted to Integer on assignment. For example, a stored size of 20
                ' leaves longitud at 20, and that later sends an existing ItemCode field into the
                ' Update branch.
                longitud = oRecordSet.Fields.Item(0).Value
                ' Without this step EoF would never become true and the loop would not end.
                oRecordSet.MoveNext()
            End While
        End If

        ' The recordset is released and collected before the first metadata object is requested.
        ' Metadata changes through the DI API can fail while other objects from the same company
        ' are still referenced.
        Consultas.LiberarObjetos(oRecordSet)
        ' Waits for finalizers already queued and then collects. Objects that this Collect finds
        ' unreachable are finalized afterwards and are not waited for here.
        GC.WaitForPendingFinalizers()
        GC.Collect()

        'campo 0
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Fields are looked up by table and field index, not by name, so index N only matches the
        ' Nth field added to @ZCIN1. Keep the blocks in this order and append new fields at the
        ' end. A field inserted in the middle would make the later lookups find existing fields at
        ' the wrong index and skip creating the fields that are really missing.
        If Not oUserFieldsMD.GetByKey("@ZCIN1", 0) Then
            ' TableName is set without the leading @, while the lookups in this method use
            ' "@ZCIN1". Both forms name the same user table here.
            oUserFieldsMD.TableName = "ZCIN1"
            ' The database column for a user field carries the U_ prefix, so this one is stored as
            ' U_Year.
            oUserFieldsMD.Name = "Year"
            ' The description is only the label users see. Lookups go by index and columns go by
            ' Name, so the description can be changed without affecting either.
            oUserFieldsMD.Description = "Año Proceso"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            ' st_None keeps the numeric field a plain whole-number column.
            oUserFieldsMD.SubType = BoFldSubTypes.st_None
            ' Four digits wide, which is enough for any four-digit year.
            oUserFieldsMD.EditSize = 4
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO
            ' The default is fixed when the field is created and is not recomputed. A field
            ' created during year Y defaults to Y-1, and later runs keep that value because the
            ' field already exists.
            oUserFieldsMD.DefaultValue = Today.Year - 1

            ' The Try covers only the Add call and its result check. A COM exception from Add
            ' takes the Catch path and a nonzero return takes the other path, and both end the
            ' method by returning 1.
            Try
                ' Add returns 0 on success. Any other value is an error code, and its text is
                ' fetched with GetLastError.
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    ' GetLastError reads the last error recorded on the company object, so it has
                    ' to run before any other DI call that could replace that error.
                    sCmp.GetLastError(ErrCode, ErrMsg)
                    ' MessageBox.Show is modal, so the run halts here until the user closes the
                    ' dialog.
                    MessageBox.Show(ErrMsg)
                    ' contCampos never goes above 1, because each failure returns at once.
                    contCampos = contCampos + 1

                    ' On the failure paths the reference is dropped and a collection is forced,
                    ' instead of calling LiberarObjetos as the success path does.
                    oUserFieldsMD = Nothing
                    GC.Collect()

                    ' Returning here leaves every later index unchecked. A later run resumes at
                    ' this point, because the fields already added are found by GetByKey and
                    ' skipped.
                    Return contCampos
                End If
            Catch ex As Exception
                ' ToString gives the exception type, message and stack trace, not only the
                ' message.
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                ' This returns the same 1 as the nonzero-return path, so the caller gets the same
                ' value whether Add threw or reported an error code.
                Return contCampos
            End Try
        End If

        ' Each metadata object is released before the next one is requested, for the same reason
        ' as the recordset above.
        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 1
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        ' GetByKey returns False when no field exists at this index for the table. Only then is
        ' the definition filled in and Add called, so an existing field at index 1 is left
        ' untouched whatever its current settings are.
        If Not oUserFieldsMD.GetByKey("@ZCIN1", 1) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' Stored as the column U_Month.
            oUserFieldsMD.Name = "Month"
            oUserFieldsMD.Description = "Mes Proceso"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            ' Two digits, which covers the months 1 to 12 and the default of 0.
            oUserFieldsMD.EditSize = 2
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO
            ' 0 is outside the months 1 to 12, so a row that never sets the month can be told
            ' apart.
            oUserFieldsMD.DefaultValue = 0

            Try
                ' The Add result and exception handling match the Year block, so a failure at
                ' index 1 returns 1 and leaves indexes 2 to 34 unchecked.
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        ' Here the collection runs before the release, which is the reverse of the order used
        ' after the recordset at the top.
        System.GC.Collect()
        Consultas.LiberarObjetos(oUserFieldsMD)

        ' Index 2 is the only block with an Update path, and that path is where the longitud value
        ' read at the top is used.
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        ' Index 2 is expected to be ItemCode. The size check below works only if the alias query
        ' above and this index lookup name the same field.
        If Not oUserFieldsMD.GetByKey("@ZCIN1", 2) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' The Name must stay ItemCode, because the SizeID query at the top finds this field
            ' through that alias.
            oUserFieldsMD.Name = "ItemCode"
            oUserFieldsMD.Description = "Codigo de Articulo"
            ' db_Alpha is a text column, and its EditSize is the length in characters.
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' This size and the one in the update branch must match the value tested against
            ' longitud. Otherwise every run would issue another update.
            oUserFieldsMD.EditSize = 50
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                ' On a table where index 2 does not exist yet, this Add path runs and longitud is
                ' never consulted.
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        Else
            ' This runs only when a field already exists at index 2. Any stored size other than 50
            ' rewrites the field definition with Update instead of Add. That includes a smaller
            ' size, a larger size, and the 0 left when the alias query found no row.
            If Not longitud = 50 Then
                ' GetByKey has loaded the existing field, so these assignments restate the whole
                ' definition, not only the size.
                oUserFieldsMD.TableName = "ZCIN1"
                ' The same values as the Add branch are used, so an updated field ends up with the
                ' definition a newly created one would have.
                oUserFieldsMD.Name = "ItemCode"
                oUserFieldsMD.Description = "Codigo de Articulo"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                ' Worked case: the stored SizeID is 20, so longitud is 20. The check against 50
                ' fails, and this Update sets the size to 50. On the next run longitud reads 50
                ' and no Update is made.
                oUserFieldsMD.EditSize = 50
                oUserFieldsMD.DefaultValue = ""
                oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

                Try
                    ' Update writes the changed definition of the field that GetByKey loaded. As
                    ' with Add, a return of 0 means success.
                    RetVal = oUserFieldsMD.Update()
                    If RetVal <> 0 Then

                        sCmp.GetLastError(ErrCode, ErrMsg)
                        MessageBox.Show(ErrMsg)
                        contCampos = contCampos + 1

                        oUserFieldsMD = Nothing
                        GC.Collect()

                        ' A failed Update ends the run the same way a failed Add does, returning 1
                        ' after the message is shown.
                        Return contCampos
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End Try
            End If
        End If

        ' This is reached after an Add, after a successful Update, or when the stored size was
        ' already 50 and nothing was written.
        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 3
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        ' Index 3 is processed only after indexes 0 to 2 succeeded or already existed, because any
        ' earlier failure has already returned.
        If Not oUserFieldsMD.GetByKey("@ZCIN1", 3) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' Stored as U_Wh, with up to eight characters per warehouse code.
            oUserFieldsMD.Name = "Wh"
            oUserFieldsMD.Description = "Codigo de Bodega"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 8
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    ' For example, a failure here at index 3 leaves indexes 4 to 34 for a later
                    ' run, while indexes 0 to 2 stay in place.
                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 4
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        ' Indexes 4 to 6 share one shape: a db_Float column with the st_Sum subtype and no default
        ' value.
        If Not oUserFieldsMD.GetByKey("@ZCIN1", 4) Then
            oUserFieldsMD.TableName = "ZCIN1"
            oUserFieldsMD.Name = "Qty"
            oUserFieldsMD.Description = "Saldo Unidades"
            oUserFieldsMD.Type = BoFieldTypes.db_Float
            ' st_Sum is the amount subtype of a float field. It is used here for a unit count as
            ' well as for the cost fields.
            oUserFieldsMD.SubType = BoFldSubTypes.st_Sum
            oUserFieldsMD.EditSize = 10
            ' No DefaultValue is assigned in this block, unlike most of the text and numeric
            ' fields in this method.
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 5
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 5) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' Stored as U_UnitCost, the per-unit counterpart of U_Balance at index 6.
            oUserFieldsMD.Name = "UnitCost"
            oUserFieldsMD.Description = "Costo Unitario"
            oUserFieldsMD.Type = BoFieldTypes.db_Float
            oUserFieldsMD.SubType = BoFldSubTypes.st_Sum
            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 6
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 6) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' The Name is Balance while the description says Costo Total. Code that reads the
            ' column must use U_Balance, not the label.
            oUserFieldsMD.Name = "Balance"
            oUserFieldsMD.Description = "Costo Total"
            oUserFieldsMD.Type = BoFieldTypes.db_Float
            oUserFieldsMD.SubType = BoFldSubTypes.st_Sum
            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 7
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 7) Then
            oUserFieldsMD.TableName = "ZCIN1"
            oUserFieldsMD.Name = "Origin"
            ' The letters in the description are not enforced. This block adds no valid values, so
            ' any single character is accepted.
            oUserFieldsMD.Description = "Origen del producto N,I,M,P"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.SubType = BoFldSubTypes.st_None
            ' One character holds a single origin code.
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 8
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 8) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' Indexes 8 to 14 form the national set with the N_ prefix. Indexes 15 to 21 repeat
            ' the same seven fields in the same order for the imported side with the F_ prefix.
            oUserFieldsMD.Name = "N_Rcp_No"
            oUserFieldsMD.Description = "Nro. Orden de Compra"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            ' Eight digits, so order numbers up to 99999999.
            oUserFieldsMD.EditSize = 8
            ' Rows that supply no order number hold 0.
            oUserFieldsMD.DefaultValue = 0
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 9
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 9) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' Stored as U_N_date.
            oUserFieldsMD.Name = "N_date"
            oUserFieldsMD.Description = "Fecha Remision Nacional"
            ' EditSize is not set for this date field, unlike the text and numeric fields.
            oUserFieldsMD.Type = BoFieldTypes.db_Date
            ' The date default is fixed at creation time, the same as the Year default.
            oUserFieldsMD.DefaultValue = Today
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 10
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 10) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' Three characters per currency code. The default here is a single space, while
            ' F_Currcy at index 17 defaults to an empty string.
            oUserFieldsMD.Name = "N_Currcy"
            oUserFieldsMD.Description = "Moneda nacional"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 3
            oUserFieldsMD.DefaultValue = " "
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 11
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 11) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' The received quantity uses the same float amount shape as the cost fields.
            oUserFieldsMD.Name = "N_Qty"
            oUserFieldsMD.Description = "Cantidad recibida Nacional"
            oUserFieldsMD.Type = BoFieldTypes.db_Float
            oUserFieldsMD.SubType = BoFldSubTypes.st_Sum
            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 12
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 12) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' Spelled N_UniCst, while its imported twin at index 19 is F_UntCst. Code that reads
            ' these columns has to use each exact name.
            oUserFieldsMD.Name = "N_UniCst"
            oUserFieldsMD.Description = "Costo Unitario Nacional"
            oUserFieldsMD.Type = BoFieldTypes.db_Float
            oUserFieldsMD.SubType = BoFldSubTypes.st_Sum
            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 13
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 13) Then
            oUserFieldsMD.TableName = "ZCIN1"
            oUserFieldsMD.Name = "N_Percnt"
            oUserFieldsMD.Description = "Porcentaje Nacional"
            oUserFieldsMD.Type = BoFieldTypes.db_Float
            ' Uses the percentage subtype. EditSize and Mandatory are not assigned, so the values
            ' the new metadata object starts with apply.
            oUserFieldsMD.SubType = BoFldSubTypes.st_Percentage
            ' New rows start at 0 percent.
            oUserFieldsMD.DefaultValue = 0

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 14
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 14) Then
            oUserFieldsMD.TableName = "ZCIN1"
            oUserFieldsMD.Name = "N_Situac"
            oUserFieldsMD.Description = "Situacion Nacional"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = BoFldSubTypes.st_None
            ' One digit, so the situation code can hold values 0 to 9.
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 15
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 15) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' Mirrors N_Rcp_No at index 8, with the same eight-digit size and 0 default.
            oUserFieldsMD.Name = "F_Rcp_No"
            oUserFieldsMD.Description = "Nro. OC.Importada"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.EditSize = 8
            oUserFieldsMD.DefaultValue = 0
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 16
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 16) Then
            oUserFieldsMD.TableName = "ZCIN1"
            oUserFieldsMD.Name = "F_date"
            oUserFieldsMD.Description = "Fecha Remision Importada"
            oUserFieldsMD.Type = BoFieldTypes.db_Date
            ' Fixed at creation time, the same way as the N_date default at index 9.
            oUserFieldsMD.DefaultValue = Today
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 17
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 17) Then
            oUserFieldsMD.TableName = "ZCIN1"
            oUserFieldsMD.Name = "F_Currcy"
            oUserFieldsMD.Description = "Moneda Importacion"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' Three characters, matching N_Currcy at index 10.
            oUserFieldsMD.EditSize = 3
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 18
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 18) Then
            oUserFieldsMD.TableName = "ZCIN1"
            oUserFieldsMD.Name = "F_Qty"
            oUserFieldsMD.Description = "Cantidad recibida Importacion"
            ' Mirrors N_Qty at index 11 as a float amount.
            oUserFieldsMD.Type = BoFieldTypes.db_Float
            oUserFieldsMD.SubType = BoFldSubTypes.st_Sum
            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 19
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 19) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' See the spelling note on N_UniCst. This column is U_F_UntCst.
            oUserFieldsMD.Name = "F_UntCst"
            oUserFieldsMD.Description = "Costo Unitario Importacion"
            oUserFieldsMD.Type = BoFieldTypes.db_Float
            oUserFieldsMD.SubType = BoFldSubTypes.st_Sum
            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 20
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 20) Then
            oUserFieldsMD.TableName = "ZCIN1"
            oUserFieldsMD.Name = "F_Percnt"
            oUserFieldsMD.Description = "Porcentaje Importacion"
            oUserFieldsMD.Type = BoFieldTypes.db_Float
            ' Has the same percentage shape as N_Percnt at index 13, with EditSize and Mandatory
            ' left unassigned.
            oUserFieldsMD.SubType = BoFldSubTypes.st_Percentage
            oUserFieldsMD.DefaultValue = 0

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 21
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 21) Then
            oUserFieldsMD.TableName = "ZCIN1"
            oUserFieldsMD.Name = "F_Situac"
            oUserFieldsMD.Description = "Situacion Importacion"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = BoFldSubTypes.st_None
            ' One digit, the same as N_Situac at index 14.
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 22
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 22) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' Indexes 22 to 24 hold corrected values, again as float amounts with no default.
            oUserFieldsMD.Name = "C_UntCst"
            oUserFieldsMD.Description = "Costo Unitario Corregido"
            oUserFieldsMD.Type = BoFieldTypes.db_Float
            oUserFieldsMD.SubType = BoFldSubTypes.st_Sum
            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 23
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 23) Then
            oUserFieldsMD.TableName = "ZCIN1"
            oUserFieldsMD.Name = "C_Balanc"
            ' The description keeps a trailing space. Descriptions are only labels, so this
            ' affects display and not lookups.
            oUserFieldsMD.Description = "Monto Total Corregido "
            oUserFieldsMD.Type = BoFieldTypes.db_Float
            oUserFieldsMD.SubType = BoFldSubTypes.st_Sum
            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 24
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 24) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' Stored as U_C_Amount, the last of the three corrected-value fields.
            oUserFieldsMD.Name = "C_Amount"
            oUserFieldsMD.Description = "Monto a distribuir "
            oUserFieldsMD.Type = BoFieldTypes.db_Float
            oUserFieldsMD.SubType = BoFldSubTypes.st_Sum
            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 25
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 25) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' Stored as U_Status, one character wide, with no valid values added in this block.
            oUserFieldsMD.Name = "Status"
            oUserFieldsMD.Description = "Estado del registro"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.SubType = BoFldSubTypes.st_None
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 26
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 26) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' Stored as U_Version_ll, with up to twenty characters.
            oUserFieldsMD.Name = "Version_ll"
            oUserFieldsMD.Description = "Version de Libros Legales"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.SubType = BoFldSubTypes.st_None
            oUserFieldsMD.EditSize = 20
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 27
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 27) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' TrnsType_N here and TrnsType_I at index 28 are three-digit numeric fields, so each
            ' holds values up to 999.
            oUserFieldsMD.Name = "TrnsType_N"
            oUserFieldsMD.Description = "Tipo Nacional"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = BoFldSubTypes.st_None
            oUserFieldsMD.EditSize = 3
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 28
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 28) Then
            oUserFieldsMD.TableName = "ZCIN1"
            oUserFieldsMD.Name = "TrnsType_I"
            oUserFieldsMD.Description = "Tipo Importado"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = BoFldSubTypes.st_None
            oUserFieldsMD.EditSize = 3
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 29
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 29) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' CreatedByN and CreatedByI at index 30 are ten-digit numeric fields, wide enough for
            ' the document entry numbers named in their descriptions.
            oUserFieldsMD.Name = "CreatedByN"
            oUserFieldsMD.Description = "DocEntry Nacional"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = BoFldSubTypes.st_None
            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 30
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 30) Then
            oUserFieldsMD.TableName = "ZCIN1"
            oUserFieldsMD.Name = "CreatedByI"
            oUserFieldsMD.Description = "DocEntry Importado"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = BoFldSubTypes.st_None
            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 31
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 31) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' Stored as U_BPLId, eight digits wide.
            oUserFieldsMD.Name = "BPLId"
            oUserFieldsMD.Description = "Codigo Sucursal"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.EditSize = 8
            ' The only mandatory field; -1 is the value a row gets when it supplies no branch.
            oUserFieldsMD.DefaultValue = -1
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    ' A failure at index 31 leaves the three account fields at indexes 32 to 34
                    ' for a later run.
                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 32
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 32) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' Indexes 32 to 34 hold account codes as text of up to 15 characters, each defaulting
            ' to a single space.
            oUserFieldsMD.Name = "StockAct"
            oUserFieldsMD.Description = "Cuenta Inventario"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 15
            oUserFieldsMD.DefaultValue = " "
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 33
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 33) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' Stored as U_StockRvAct, the account used when a revaluation increases inventory.
            oUserFieldsMD.Name = "StockRvAct"
            oUserFieldsMD.Description = "Cuenta Reval. Incrementa Inv."
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 15
            oUserFieldsMD.DefaultValue = " "
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        'campo 34
        oUserFieldsMD = sCmp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        If Not oUserFieldsMD.GetByKey("@ZCIN1", 34) Then
            oUserFieldsMD.TableName = "ZCIN1"
            ' Stored as U_StkRvOfAct, the account used when a revaluation decreases inventory.
            oUserFieldsMD.Name = "StkRvOfAct"
            oUserFieldsMD.Description = "Cuenta Reval. Disminuye Inv."
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 15
            oUserFieldsMD.DefaultValue = " "
            oUserFieldsMD.Mandatory = BoYesNoEnum.tNO

            Try
                RetVal = oUserFieldsMD.Add()
                If RetVal <> 0 Then

                    sCmp.GetLastError(ErrCode, ErrMsg)
                    MessageBox.Show(ErrMsg)
                    contCampos = contCampos + 1

                    oUserFieldsMD = Nothing
                    GC.Collect()

                    Return contCampos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contCampos = contCampos + 1

                oUserFieldsMD = Nothing
                GC.Collect()

                Return contCampos
            End Try
        End If

        ' Index 34 is the highest index handled here, so a new field belongs after this block as
        ' index 35.
        Consultas.LiberarObjetos(oUserFieldsMD)

        ' Cleared after its final release so this method keeps no reference to the last metadata
        ' object.
        oUserFieldsMD = Nothing

        ' Clears only this method's reference; the connection held in dicnn stays open for the
        ' caller.
        sCmp = Nothing

        ' Collects after the last release so the dropped COM wrappers can be reclaimed before the
        ' caller continues.
        System.GC.Collect()

    End Function


#End Region

End Class
