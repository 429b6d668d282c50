' Creates the user-defined fields of three user tables, ZBPL1, ZBPL2 and ZNUL1, through the SAP
' Business One DI API metadata object UserFieldsMD, with one public function per table. Each
' function takes the Company held in dicnn and works through its fields in turn. For each field it
' fetches a fresh UserFieldsMD and asks GetByKey whether the table already has a field at that
' numeric index; only when it does not does it set name, type, size and defaults and call Add. The
' first failed Add shows a message box and ends the function with a result of 1, and a run where
' every field already exists or is added returns 0. The ZNUL1 function also reads Generales.Motor
' and uses Eventos.cnn to resize one existing column directly in SQL Server.
Partial Public Class VERIFICACATALOGO_SBO

#Region "Usuarios Defnidos Contables --> Tablas de Usuario"

    ''' <summary>
    ''' Adds BPLId (numeric), BPLName and BPLUsr (alpha) to ZBPL1 at field IDs 0, 1 and 2. The
    ''' function name is only assigned on the failure paths, so a successful run returns the Integer
    ''' default of 0. For example, if field 0 already exists and Add for field 1 returns nonzero,
    ''' field 0 is skipped, the error for field 1 is shown, 1 is returned, and field 2 is never
    ''' checked.
    ''' </summary>
    Public Function Crear_Campos_ZBPL1() As Integer
        Dim retval As Integer
        Dim errCode As Integer
        Dim errMsg As String
        ' Every increment of this counter is followed directly by Exit Function, so it can only be
        ' 0 or 1 when returned.
        Dim contErrores As Integer = 0
        ' Setting oCompany to Nothing at the end only clears this local reference; the shared
        ' dicnn object is left as it is.
        Dim oCompany As SAPbobsCOM.Company = dicnn
        Dim oUserFieldMD As SAPbobsCOM.UserFieldsMD
        'CAMPO 0
        oUserFieldMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' The lookup is by table and field ID, not by name. If the table already has any field at
        ' ID 0, this block is skipped without checking that field's name, type or size. The IDs
        ' therefore assume the fields were created in this same order. GetByKey takes the table
        ' name with the @ prefix, while TableName below is set without it.
        If oUserFieldMD.GetByKey("@ZBPL1", 0) = False Then
            oUserFieldMD.TableName = "ZBPL1"
            oUserFieldMD.Name = "BPLId"
            oUserFieldMD.Description = "Codigo Sucursal"
            oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldMD.EditSize = 8
            oUserFieldMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            ' Only Add sits inside the Try. An exception from GetBusinessObject or GetByKey is not
            ' caught here and goes to the caller.
            Try
                retval = oUserFieldMD.Add()
                ' Add returns 0 on success. On any other value, GetLastError fills errCode and
                ' errMsg through its ByRef arguments, and only the message is shown.
                If retval <> 0 Then
                    oCompany.GetLastError(errCode, errMsg)
                    ' MessageBox.Show is modal, so the method waits here until the user closes the
                    ' box.
                    MessageBox.Show(errMsg)
                    contErrores = contErrores + 1
                    ' On failure the reference is dropped and a collection forced before leaving,
                    ' so the wrapper can be collected. The object is released first on this path.
                    Consultas.LiberarObjetos(oUserFieldMD)
                    oUserFieldMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZBPL1 = contErrores
                    Exit Function
                End If
            Catch ex As Exception
                ' An exception from Add is counted the same way as a nonzero return code. The
                ' message shows the whole ex.ToString text, stack trace included.
                MessageBox.Show(ex.ToString)
                contErrores = contErrores + 1
                oUserFieldMD = Nothing
                GC.Collect()
                Crear_Campos_ZBPL1 = contErrores
                Exit Function
            End Try
        End If
        ' This call runs whether the field already existed or was just added, and it comes before
        ' the variable is pointed at a new object for the next field.
        Consultas.LiberarObjetos(oUserFieldMD)
        'CAMPO 1
        oUserFieldMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If oUserFieldMD.GetByKey("@ZBPL1", 1) = False Then
            oUserFieldMD.TableName = "ZBPL1"
            oUserFieldMD.Name = "BPLName"
            oUserFieldMD.Description = "Nombre Sucursal"
            oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Alpha field sized to 100 characters.
            oUserFieldMD.EditSize = 100
            oUserFieldMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                retval = oUserFieldMD.Add()
                If retval <> 0 Then
                    oCompany.GetLastError(errCode, errMsg)
                    MessageBox.Show(errMsg)
                    contErrores = contErrores + 1
                    ' From this field on, the failure paths clear the variable and force a
                    ' collection without calling Consultas.LiberarObjetos.
                    oUserFieldMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZBPL1 = contErrores
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contErrores = contErrores + 1
                oUserFieldMD = Nothing
                GC.Collect()
                Crear_Campos_ZBPL1 = contErrores
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldMD)
        'CAMPO 2
        oUserFieldMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If oUserFieldMD.GetByKey("@ZBPL1", 2) = False Then
            oUserFieldMD.TableName = "ZBPL1"
            oUserFieldMD.Name = "BPLUsr"
            oUserFieldMD.Description = "Usuario Sucursal"
            oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' BPLUsr is sized 25, the same as the BPLUsr field in ZBPL2.
            oUserFieldMD.EditSize = 25
            oUserFieldMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                retval = oUserFieldMD.Add()
                If retval <> 0 Then
                    oCompany.GetLastError(errCode, errMsg)
                    MessageBox.Show(errMsg)
                    contErrores = contErrores + 1
                    oUserFieldMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZBPL1 = contErrores
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contErrores = contErrores + 1
                oUserFieldMD = Nothing
                GC.Collect()
                Crear_Campos_ZBPL1 = contErrores
                Exit Function
            End Try
        End If
        ' Final cleanup for the normal path, after the last field has been checked.
        Consultas.LiberarObjetos(oUserFieldMD)
        oUserFieldMD = Nothing
        oCompany = Nothing
        GC.Collect()
    End Function
    ''' <summary>
    ''' Adds the single field BPLUsr (alpha, 25) to ZBPL2 at field ID 0. It returns 0 when the field
    ''' exists or is added, and 1 after a failed Add. It follows the same fetch, check, add and
    ''' release steps as the ZBPL1 function.
    ''' </summary>
    Public Function Crear_Campos_ZBPL2() As Integer
        Dim retval As Integer
        Dim errCode As Integer
        Dim errMsg As String
        Dim contErrores As Integer = 0
        Dim oCompany As SAPbobsCOM.Company = dicnn
        Dim oUserFieldMD As SAPbobsCOM.UserFieldsMD
        'CAMPO 0
        oUserFieldMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' If ZBPL2 already has a field at ID 0, nothing is changed and the method goes straight to
        ' cleanup.
        If oUserFieldMD.GetByKey("@ZBPL2", 0) = False Then
            oUserFieldMD.TableName = "ZBPL2"
            oUserFieldMD.Name = "BPLUsr"
            oUserFieldMD.Description = "Usuario"
            oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMD.EditSize = 25
            oUserFieldMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                retval = oUserFieldMD.Add()
                If retval <> 0 Then
                    oCompany.GetLastError(errCode, errMsg)
                    MessageBox.Show(errMsg)
                    contErrores = contErrores + 1
                    oUserFieldMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZBPL2 = contErrores
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contErrores = contErrores + 1
                oUserFieldMD = Nothing
                GC.Collect()
                Crear_Campos_ZBPL2 = contErrores
                Exit Function
            End Try
        End If
        ' The object is passed on and the local references are cleared whether or not a field was
        ' added.
        Consultas.LiberarObjetos(oUserFieldMD)
        oUserFieldMD = Nothing
        oCompany = Nothing
        GC.Collect()
    End Function

    ' CAMPOS DE GLOSA NOTAS DE CREDITO UNITARIA
    Public Function Crear_Campos_ZNUL1() As Integer
        ' Creates ten fields, IDs 0 to 9, in ZNUL1 in the order shown. Because the method exits at
        ' the first failure, a failed Add on field 3, for example, leaves fields 4 to 9 unchecked,
        ' and the next call resumes from whichever IDs are still missing. Only fields 8 and 9 are
        ' mandatory. Field 6 is also the only one with extra handling when it already exists.
        Dim retval As Integer
        Dim errCode As Integer
        Dim errMsg As String
        Dim contErrores As Integer = 0
        Dim oCompany As SAPbobsCOM.Company = dicnn
        Dim oUserFieldMD As SAPbobsCOM.UserFieldsMD
        ' CAMPO 0
        oUserFieldMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Field 0 keeps the text default "1" inside a 2-character alpha field.
        If oUserFieldMD.GetByKey("@ZNUL1", 0) = False Then
            oUserFieldMD.TableName = "ZNUL1"
            oUserFieldMD.Name = "TIPO"
            oUserFieldMD.Description = "Tipo de Documento"
            oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMD.EditSize = 2
            oUserFieldMD.DefaultValue = "1"
            oUserFieldMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                retval = oUserFieldMD.Add()
                If retval <> 0 Then
                    oCompany.GetLastError(errCode, errMsg)
                    MessageBox.Show(errMsg)
                    contErrores = contErrores + 1
                    oUserFieldMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZNUL1 = contErrores
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contErrores = contErrores + 1
                oUserFieldMD = Nothing
                GC.Collect()
                Crear_Campos_ZNUL1 = contErrores
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldMD)
        'CAMPO 1
        oUserFieldMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If oUserFieldMD.GetByKey("@ZNUL1", 1) = False Then
            oUserFieldMD.TableName = "ZNUL1"
            oUserFieldMD.Name = "DOCUM"
            oUserFieldMD.Description = "Nro. de Documento SBO"
            oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldMD.EditSize = 8
            ' The numeric default is set from the Integer 0 through an implicit conversion, as are
            ' the defaults of fields 2 and 9.
            oUserFieldMD.DefaultValue = 0
            oUserFieldMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                retval = oUserFieldMD.Add()
                If retval <> 0 Then
                    oCompany.GetLastError(errCode, errMsg)
                    MessageBox.Show(errMsg)
                    contErrores = contErrores + 1
                    oUserFieldMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZNUL1 = contErrores
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contErrores = contErrores + 1
                oUserFieldMD = Nothing
                GC.Collect()
                Crear_Campos_ZNUL1 = contErrores
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldMD)
        'CAMPO 2
        oUserFieldMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If oUserFieldMD.GetByKey("@ZNUL1", 2) = False Then
            oUserFieldMD.TableName = "ZNUL1"
            oUserFieldMD.Name = "NUMERO"
            oUserFieldMD.Description = "Folio de Documento"
            oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldMD.EditSize = 8
            oUserFieldMD.DefaultValue = 0
            oUserFieldMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                retval = oUserFieldMD.Add()
                If retval <> 0 Then
                    oCompany.GetLastError(errCode, errMsg)
                    MessageBox.Show(errMsg)
                    contErrores = contErrores + 1
                    oUserFieldMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZNUL1 = contErrores
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contErrores = contErrores + 1
                oUserFieldMD = Nothing
                GC.Collect()
                Crear_Campos_ZNUL1 = contErrores
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldMD)
        'CAMPO 3
        oUserFieldMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If oUserFieldMD.GetByKey("@ZNUL1", 3) = False Then
            oUserFieldMD.TableName = "ZNUL1"
            oUserFieldMD.Name = "FECHA"
            oUserFieldMD.Description = "Fecha de Documento"
            oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Date
            ' The default is the date at the moment this method runs; it is fixed into the field
            ' definition and not worked out again for each record. No EditSize is set for this
            ' date field.
            oUserFieldMD.DefaultValue = Today()
            oUserFieldMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                retval = oUserFieldMD.Add()
                If retval <> 0 Then
                    oCompany.GetLastError(errCode, errMsg)
                    MessageBox.Show(errMsg)
                    contErrores = contErrores + 1
                    oUserFieldMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZNUL1 = contErrores
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contErrores = contErrores + 1
                oUserFieldMD = Nothing
                GC.Collect()
                Crear_Campos_ZNUL1 = contErrores
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldMD)
        'CAMPO 4
        oUserFieldMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If oUserFieldMD.GetByKey("@ZNUL1", 4) = False Then
            oUserFieldMD.TableName = "ZNUL1"
            oUserFieldMD.Name = "RUT"
            oUserFieldMD.Description = "Rut"
            oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMD.EditSize = 15
            ' An empty default, used here and on fields 6 and 7.
            oUserFieldMD.DefaultValue = ""
            oUserFieldMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                retval = oUserFieldMD.Add()
                If retval <> 0 Then
                    oCompany.GetLastError(errCode, errMsg)
                    MessageBox.Show(errMsg)
                    contErrores = contErrores + 1
                    oUserFieldMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZNUL1 = contErrores
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contErrores = contErrores + 1
                oUserFieldMD = Nothing
                GC.Collect()
                Crear_Campos_ZNUL1 = contErrores
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldMD)
        'CAMPO 5
        oUserFieldMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If oUserFieldMD.GetByKey("@ZNUL1", 5) = False Then
            oUserFieldMD.TableName = "ZNUL1"
            oUserFieldMD.Name = "DESCRIP"
            oUserFieldMD.Description = "Glosa Descriptiva"
            oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMD.EditSize = 100
            ' Rows that do not set the description get this literal text as their default.
            oUserFieldMD.DefaultValue = "** N U L A **"
            oUserFieldMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                retval = oUserFieldMD.Add()
                If retval <> 0 Then
                    oCompany.GetLastError(errCode, errMsg)
                    MessageBox.Show(errMsg)
                    contErrores = contErrores + 1
                    oUserFieldMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZNUL1 = contErrores
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contErrores = contErrores + 1
                oUserFieldMD = Nothing
                GC.Collect()
                Crear_Campos_ZNUL1 = contErrores
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldMD)
        'CAMPO 6
        oUserFieldMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' The else branch of this check runs only when FOLIO already exists.
        If oUserFieldMD.GetByKey("@ZNUL1", 6) = False Then
            oUserFieldMD.TableName = "ZNUL1"
            oUserFieldMD.Name = "FOLIO"
            oUserFieldMD.Description = "Prefijo de Documento"
            oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMD.EditSize = 4
            oUserFieldMD.DefaultValue = ""
            oUserFieldMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                retval = oUserFieldMD.Add()
                If retval <> 0 Then
                    oCompany.GetLastError(errCode, errMsg)
                    MessageBox.Show(errMsg)
                    contErrores = contErrores + 1
                    oUserFieldMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZNUL1 = contErrores
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contErrores = contErrores + 1
                oUserFieldMD = Nothing
                GC.Collect()
                Crear_Campos_ZNUL1 = contErrores
                Exit Function
            End Try
        Else
            ' When FOLIO already exists and Generales.Motor is "SQL", the table column and its
            ' CUFD metadata row (SizeID and EditSize) are both set to 4. That matches the EditSize
            ' 4 used when the field is created. The batch runs on every call where the field is
            ' present, even when the size is already 4. On any other engine value the existing
            ' field is left as it is.
            If Generales.Motor = "SQL" Then
                Dim sSql As String, cSQL As New SqlClient.SqlCommand
                Try
                    ' The two statements are sent as a single command text separated by
                    ' semicolons. The CUFD update is limited to table @ZNUL1, alias FOLIO and
                    ' field ID 6, the same ID checked above.
                    sSql = "ALTER TABLE [@ZNUL1] " & vbCrLf &
                        "ALTER COLUMN [U_FOLIO] nvarchar(4) COLLATE SQL_Latin1_General_CP850_CI_AS " & vbCrLf &
                        "; " & vbCrLf &
                        "UPDATE [CUFD] SET [SizeID]=4, [EditSize]=4 WHERE [TableID]='@ZNUL1' AND [AliasID]='FOLIO' AND [FieldID]=6 " & vbCrLf &
                        "; "
                    ' This uses the ADO.NET connection Eventos.cnn, not the DI API Company. The
                    ' command runs against whatever database that connection points to, and it has
                    ' to be open for ExecuteNonQuery to work.
                    cSQL = New SqlClient.SqlCommand(sSql, Eventos.cnn)
                    ' Any exception from building or running the batch is caught and ignored.
                    ' There is no message, the failure is not counted in contErrores, and the
                    ' method goes on to field 7.
                    cSQL.ExecuteNonQuery()
                Catch ex As Exception
                End Try
            End If
        End If
        Consultas.LiberarObjetos(oUserFieldMD)
        'CAMPO 7
        oUserFieldMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If oUserFieldMD.GetByKey("@ZNUL1", 7) = False Then
            oUserFieldMD.TableName = "ZNUL1"
            oUserFieldMD.Name = "INDIC"
            oUserFieldMD.Description = "Código de Indicador"
            oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Two-character alpha code with an empty default.
            oUserFieldMD.EditSize = 2
            oUserFieldMD.DefaultValue = ""
            oUserFieldMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                retval = oUserFieldMD.Add()
                If retval <> 0 Then
                    oCompany.GetLastError(errCode, errMsg)
                    MessageBox.Show(errMsg)
                    contErrores = contErrores + 1
                    oUserFieldMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZNUL1 = contErrores
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contErrores = contErrores + 1
                oUserFieldMD = Nothing
                GC.Collect()
                Crear_Campos_ZNUL1 = contErrores
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldMD)
        'CAMPO 8
        oUserFieldMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If oUserFieldMD.GetByKey("@ZNUL1", 8) = False Then
            oUserFieldMD.TableName = "ZNUL1"
            oUserFieldMD.Name = "ORIG_DOC"
            oUserFieldMD.Description = "Origen Documento"
            oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMD.EditSize = 2
            ' ORIG_DOC is mandatory and gets "V" as its default.
            oUserFieldMD.DefaultValue = "V"
            oUserFieldMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            Try
                retval = oUserFieldMD.Add()
                If retval <> 0 Then
                    oCompany.GetLastError(errCode, errMsg)
                    MessageBox.Show(errMsg)
                    contErrores = contErrores + 1
                    oUserFieldMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZNUL1 = contErrores
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contErrores = contErrores + 1
                oUserFieldMD = Nothing
                GC.Collect()
                Crear_Campos_ZNUL1 = contErrores
                Exit Function
            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldMD)
        'CAMPO 9
        oUserFieldMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If oUserFieldMD.GetByKey("@ZNUL1", 9) = False Then
            oUserFieldMD.TableName = "ZNUL1"
            oUserFieldMD.Name = "BPLId"
            oUserFieldMD.Description = "Codigo Sucursal"
            oUserFieldMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldMD.EditSize = 8
            ' BPLId here has the same name, type and size (numeric, 8) as field 0 of ZBPL1, but it
            ' is mandatory and its default is -1.
            oUserFieldMD.DefaultValue = -1
            oUserFieldMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            Try
                retval = oUserFieldMD.Add()
                If retval <> 0 Then
                    oCompany.GetLastError(errCode, errMsg)
                    MessageBox.Show(errMsg)
                    contErrores = contErrores + 1
                    oUserFieldMD = Nothing
                    GC.Collect()
                    Crear_Campos_ZNUL1 = contErrores
                    Exit Function
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                contErrores = contErrores + 1
                oUserFieldMD = Nothing
                GC.Collect()
                Crear_Campos_ZNUL1 = contErrores
                Exit Function
            End Try
        End If
        ' Final cleanup once field 9 has been checked or added. The success path never assigns the
        ' function name, so the result is 0.
        Consultas.LiberarObjetos(oUserFieldMD)
        oUserFieldMD = Nothing
        oCompany = Nothing
        GC.Collect()
    End Function

#End Region

End Class
