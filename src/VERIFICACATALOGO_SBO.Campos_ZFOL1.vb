' Part of VERIFICACATALOGO_SBO that makes sure the user table @ZFOL1 has eight user-defined
' fields, using the SAP Business One DI API and creating only the fields whose lookup by field ID
' fails. Crear_Campos_ZFOL1 walks field IDs 0 to 7 in a fixed order. For each one it takes a fresh
' UserFieldsMD object from the company connection held in dicnn, fills it in and calls Add. The
' first failure is shown in a message box and ends the method with 1, and fields added before it
' stay in place, so a rerun skips them and resumes at the one that failed. When FolPref already
' exists and Generales.Motor is "SQL", the method resizes that column and its CUFD definition
' directly through Eventos.cnn instead of through the DI API.
Partial Public Class VERIFICACATALOGO_SBO

    ''' <summary>
    ''' The result is 0 when every field already existed or was added, because the function reaches
    ''' End Function without a Return and an Integer result defaults to 0. It is 1 on the first
    ''' nonzero Add result or exception. Example: if Add for FolPref (ID 2) returns an error code,
    ''' Tipo and SerName stay created, pasos goes from 0 to 1, and the method returns 1 without
    ''' touching IDs 3 to 7.
    ''' </summary>
    Public Function Crear_Campos_ZFOL1() As Integer
        Dim i As Integer
        ' This is only incremented right before an early return, so the value returned is never
        ' above 1.
        Dim pasos As Integer = 0
        Dim oCompany As SAPbobsCOM.Company = dicnn
        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' GetByKey takes the stored table name with its @ prefix plus a field ID, while TableName
        ' below is set without the prefix. Lookups go by ID rather than by field name, so the ID
        ' probed in each block and the field that block creates must stay paired across runs; the
        ' FolPref SQL later also filters on FieldID=2.
        If oUserFieldsMD.GetByKey("@ZFOL1", 0) = False Then
            oUserFieldsMD.TableName = "ZFOL1"
            oUserFieldsMD.Name = "Tipo"
            oUserFieldsMD.Description = "Tipo Documento"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserFieldsMD.DefaultValue = "1"
            Try
                ' Add returns 0 on success; any other value is an error code, and GetLastError
                ' then writes its text into mensaje for the message box.
                i = oUserFieldsMD.Add
                If i <> 0 Then
                    Dim mensaje As String
                    oCompany.GetLastError(i, mensaje)
                    MessageBox.Show(mensaje)
                    pasos += 1
                    ' Clearing the reference and forcing a collection here is the same cleanup the
                    ' method does at its end, so each early exit leaves the metadata object in the
                    ' same state as a full run.
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                pasos += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return pasos
            End Try
        End If

        ' No UserFieldsMD is reused across fields: the previous one is passed to
        ' Consultas.LiberarObjetos and then a new one is requested from the company for the next
        ' ID.
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If oUserFieldsMD.GetByKey("@ZFOL1", 1) = False Then
            oUserFieldsMD.TableName = "ZFOL1"
            oUserFieldsMD.Name = "SerName"
            oUserFieldsMD.Description = "Nombre de Serie"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 8
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                i = oUserFieldsMD.Add
                If i <> 0 Then
                    Dim mensaje As String
                    oCompany.GetLastError(i, mensaje)
                    MessageBox.Show(mensaje)
                    pasos += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                pasos += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If oUserFieldsMD.GetByKey("@ZFOL1", 2) = False Then
            oUserFieldsMD.TableName = "ZFOL1"
            oUserFieldsMD.Name = "FolPref"
            oUserFieldsMD.Description = "Prefijo Folio"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 4
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                i = oUserFieldsMD.Add
                If i <> 0 Then
                    Dim mensaje As String
                    oCompany.GetLastError(i, mensaje)
                    MessageBox.Show(mensaje)
                    pasos += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                pasos += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return pasos
            End Try
        Else
            ' This branch runs only when FolPref already exists and the engine is SQL Server. It
            ' forces the existing column to nvarchar(4) with the given collation, then sets SizeID
            ' and EditSize to 4 in that field's CUFD row so the stored field definition matches
            ' the new width, the same width used when the field is created above.
            If Generales.Motor = "SQL" Then
                Dim cSQL As String
                Dim cmd As New SqlClient.SqlCommand
                Try
                    cSQL = "ALTER TABLE [@ZFOL1] " & vbCrLf &
                                    "ALTER COLUMN [U_FolPref] nvarchar(4) COLLATE SQL_Latin1_General_CP850_CI_AS " & vbCrLf &
                                    "; " & vbCrLf &
                                    "UPDATE [CUFD] SET [SizeID]=4, [EditSize]=4 WHERE [TableID]='@ZFOL1' AND [AliasID]='FolPref' AND [FieldID]=2 " & vbCrLf &
                                    "; "
                    ' The batch runs on Eventos.cnn outside the DI API. Any exception it raises is
                    ' swallowed, so a failed resize neither shows a message nor changes the
                    ' result, and the method goes on to the next field.
                    cmd = New SqlClient.SqlCommand(cSQL, Eventos.cnn)
                    cmd.ExecuteNonQuery()
                Catch ex As Exception

                End Try
            End If

        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Descrip sets no DefaultValue, unlike the blocks around it; everything else follows the
        ' same create-if-missing pattern.
        If oUserFieldsMD.GetByKey("@ZFOL1", 3) = False Then
            oUserFieldsMD.TableName = "ZFOL1"
            oUserFieldsMD.Name = "Descrip"
            oUserFieldsMD.Description = "Descripción"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 60
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                i = oUserFieldsMD.Add
                If i <> 0 Then
                    Dim mensaje As String
                    oCompany.GetLastError(i, mensaje)
                    MessageBox.Show(mensaje)
                    pasos += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                pasos += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If oUserFieldsMD.GetByKey("@ZFOL1", 4) = False Then
            oUserFieldsMD.TableName = "ZFOL1"
            oUserFieldsMD.Name = "WhsCode"
            oUserFieldsMD.Description = "Código Bodega"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 8
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                i = oUserFieldsMD.Add
                If i <> 0 Then
                    Dim mensaje As String
                    oCompany.GetLastError(i, mensaje)
                    MessageBox.Show(mensaje)
                    pasos += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                pasos += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Series is the only numeric field; every other field is db_Alpha with its EditSize as the
        ' character width.
        If oUserFieldsMD.GetByKey("@ZFOL1", 5) = False Then
            oUserFieldsMD.TableName = "ZFOL1"
            oUserFieldsMD.Name = "Series"
            oUserFieldsMD.Description = "Número de Serie"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldsMD.EditSize = 4
            ' The integer 1 is implicitly converted to the string "1" when it is assigned to
            ' DefaultValue.
            oUserFieldsMD.DefaultValue = 1
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                i = oUserFieldsMD.Add
                If i <> 0 Then
                    Dim mensaje As String
                    oCompany.GetLastError(i, mensaje)
                    MessageBox.Show(mensaje)
                    pasos += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                pasos += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' ObjCode, like Tipo, sets SubType explicitly to st_None before Add.
        If oUserFieldsMD.GetByKey("@ZFOL1", 6) = False Then
            oUserFieldsMD.TableName = "ZFOL1"
            oUserFieldsMD.Name = "ObjCode"
            oUserFieldsMD.Description = "Código de Objeto"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            oUserFieldsMD.EditSize = 20
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                i = oUserFieldsMD.Add
                If i <> 0 Then
                    Dim mensaje As String
                    oCompany.GetLastError(i, mensaje)
                    MessageBox.Show(mensaje)
                    pasos += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                pasos += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Status at ID 7 is the last field checked, so a failure here leaves all seven earlier
        ' fields in place.
        If oUserFieldsMD.GetByKey("@ZFOL1", 7) = False Then
            oUserFieldsMD.TableName = "ZFOL1"
            oUserFieldsMD.Name = "Status"
            oUserFieldsMD.Description = "Estado Serie"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 50
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                i = oUserFieldsMD.Add
                If i <> 0 Then
                    Dim mensaje As String
                    oCompany.GetLastError(i, mensaje)
                    MessageBox.Show(mensaje)
                    pasos += 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                pasos += 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return pasos
            End Try
        End If
        ' On the success path, the metadata object from the last step is released here; the
        ' failure branches skip this call and only clear the reference.
        Consultas.LiberarObjetos(oUserFieldsMD)

        oUserFieldsMD = Nothing
        oCompany = Nothing
        GC.Collect()
    End Function
End Class
