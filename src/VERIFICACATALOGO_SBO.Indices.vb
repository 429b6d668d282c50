' Creates unique user keys on user tables through the SAP Business One DI API `UserKeysMD`
' metadata object, and can drop the key on ZNUL1. Crear_Indices goes through nine tables in a
' fixed order: ZCIN1, ZFAC1, ZCON1, ZHON1, ZFOL1, ZIPC1, ZLIB1, ZNUL1, ZSCH1. For each table it
' fetches a fresh `UserKeysMD`, looks for key 0, and adds the key when it is missing. The first
' failure stops the run, so later tables are left without keys until the next call.
' Elimina_Indices_ZNUL refreshes ZNUL data through OBJSCORE and then removes ZNUL1_K0, which the
' next Crear_Indices run recreates. Both methods share the company connection `dicnn` and hand
' each metadata object to Consultas.LiberarObjetos before requesting the next one.
Partial Public Class VERIFICACATALOGO_SBO

#Region "Creación de indices para querys"

    ''' <summary>
    ''' Returns 0 when every key already existed or was added, and 1 at the first failure. On every
    ''' failure path, Err_Ret was 0 just before it is incremented. Each failure also shows a message
    ''' box prefixed with the table name, so the method is meant for an interactive session.
    ''' </summary>
    Function Crear_Indices() As Integer
        Dim i As Integer, Err_Ret As Integer = 0
        Dim descripcionErr As String
        ' All business objects here come from this one shared connection, which must already be
        ' connected before the call.
        Dim oCompany As SAPbobsCOM.Company = dicnn
        Dim oUDT As SAPbobsCOM.UserKeysMD

        '------- CONSTRUCCTION INDEX ZCIN1

        oUDT = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
        ' The lookup uses the "@"-prefixed table name with key index 0, while TableName below is
        ' set without the prefix. Only a missing key is built; an existing ZCIN1 key is left as it
        ' is, whatever its columns.
        If oUDT.GetByKey("@ZCIN1", 0) = False Then
            oUDT.TableName = "ZCIN1"
            oUDT.KeyName = "ZCIN1_K0"

            ' Each alias is set on the current element, and Elements.Add appends the next one. The
            ' last alias therefore has no Add after it, because an extra Add would leave a
            ' trailing element without a column. Unique is a property of the key as a whole, so it
            ' is the combination Year, Month, ItemCode and Wh that may not repeat.
            oUDT.Elements.ColumnAlias = "Year"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "Month"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "ItemCode"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "Wh"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES

            ' A nonzero result from Add and a thrown exception are handled alike: show the error,
            ' drop the reference, and return 1 without visiting the remaining tables.
            Try
                i = oUDT.Add
                If i <> 0 Then
                    oCompany.GetLastError(i, descripcionErr)
                    MessageBox.Show("ZCIN1: " & descripcionErr)
                    Err_Ret = Err_Ret + 1
                    oUDT = Nothing
                    GC.Collect()
                    Return Err_Ret
                End If
            Catch ex As Exception
                MessageBox.Show("ZCIN1: " & ex.ToString)
                Err_Ret = Err_Ret + 1
                oUDT = Nothing
                GC.Collect()
                Return Err_Ret
            End Try
        Else
            ' When the key already exists, this counts as success and the method moves on to the
            ' next table.
            Err_Ret = 0
        End If
        'Release so that you don|t create twice the same index
        Consultas.LiberarObjetos(oUDT)
        '------- CONSTRUCCTION INDEX ZFAC1
        oUDT = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
        ' ZFAC1 keys on ano, moneda and situac, so two rows may not share all three values.
        If oUDT.GetByKey("@ZFAC1", 0) = False Then
            oUDT.TableName = "ZFAC1"
            oUDT.KeyName = "ZFAC1_K0"

            oUDT.Elements.ColumnAlias = "ano"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "moneda"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "situac"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES

            Try
                i = oUDT.Add
                If i <> 0 Then
                    oCompany.GetLastError(i, descripcionErr)
                    MessageBox.Show("ZFAC1: " & descripcionErr)
                    Err_Ret = Err_Ret + 1
                    oUDT = Nothing
                    GC.Collect()
                    Return Err_Ret
                End If
            Catch ex As Exception
                MessageBox.Show("ZFAC1: " & ex.ToString)
                Err_Ret = Err_Ret + 1
                oUDT = Nothing
                GC.Collect()
                Return Err_Ret
            End Try
        Else
            Err_Ret = 0
        End If
        Consultas.LiberarObjetos(oUDT)
        '------- CONSTRUCCTION INDEX ZCON1
        oUDT = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
        ' ZCON1 has a single-column key, so every Clave value must be distinct once the key
        ' exists.
        If oUDT.GetByKey("@ZCON1", 0) = False Then
            oUDT.TableName = "ZCON1"
            oUDT.KeyName = "ZCON1_K0"

            oUDT.Elements.ColumnAlias = "Clave"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES

            Try
                i = oUDT.Add
                If i <> 0 Then
                    oCompany.GetLastError(i, descripcionErr)
                    MessageBox.Show("ZCON1: " & descripcionErr)
                    Err_Ret = Err_Ret + 1
                    oUDT = Nothing
                    GC.Collect()
                    Return Err_Ret
                End If
            Catch ex As Exception
                MessageBox.Show("ZCON1: " & ex.ToString)
                Err_Ret = Err_Ret + 1
                oUDT = Nothing
                GC.Collect()
                Return Err_Ret
            End Try
        Else
            Err_Ret = 0
        End If
        Consultas.LiberarObjetos(oUDT)
        '------- CONSTRUCCTION INDEX ZHON1
        oUDT = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
        ' ZHON1 is unique on ano, rut and BPLId together.
        If oUDT.GetByKey("@ZHON1", 0) = False Then
            oUDT.TableName = "ZHON1"
            oUDT.KeyName = "ZHON1_K0"

            oUDT.Elements.ColumnAlias = "ano"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "rut"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "BPLId"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES

            Try
                i = oUDT.Add
                If i <> 0 Then
                    oCompany.GetLastError(i, descripcionErr)
                    MessageBox.Show("ZHON1: " & descripcionErr)
                    Err_Ret = Err_Ret + 1
                    oUDT = Nothing
                    GC.Collect()
                    Return Err_Ret
                End If
            Catch ex As Exception
                MessageBox.Show("ZHON1: " & ex.ToString)
                Err_Ret = Err_Ret + 1
                oUDT = Nothing
                GC.Collect()
                Return Err_Ret
            End Try
        Else
            Err_Ret = 0
        End If
        Consultas.LiberarObjetos(oUDT)
        '------- CONSTRUCCTION INDEX ZFOL1
        oUDT = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
        ' ZFOL1 is unique on Tipo, SerName and Series together.
        If oUDT.GetByKey("@ZFOL1", 0) = False Then
            oUDT.TableName = "ZFOL1"
            oUDT.KeyName = "ZFOL1_K0"

            oUDT.Elements.ColumnAlias = "Tipo"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "SerName"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "Series"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES

            Try
                i = oUDT.Add
                If i <> 0 Then
                    oCompany.GetLastError(i, descripcionErr)
                    MessageBox.Show("ZFOL1: " & descripcionErr)
                    Err_Ret = Err_Ret + 1
                    oUDT = Nothing
                    GC.Collect()
                    Return Err_Ret
                End If
            Catch ex As Exception
                MessageBox.Show("ZFOL1: " & ex.ToString)
                Err_Ret = Err_Ret + 1
                oUDT = Nothing
                GC.Collect()
                Return Err_Ret
            End Try
        Else
            Err_Ret = 0
        End If
        Consultas.LiberarObjetos(oUDT)
        '------- CONSTRUCCTION INDEX ZIPC1
        oUDT = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
        ' ZIPC1 has a single-column key on ano, allowing at most one row per value.
        If oUDT.GetByKey("@ZIPC1", 0) = False Then
            oUDT.TableName = "ZIPC1"
            oUDT.KeyName = "ZIPC1_K0"

            oUDT.Elements.ColumnAlias = "ano"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES

            Try
                i = oUDT.Add
                If i <> 0 Then
                    oCompany.GetLastError(i, descripcionErr)
                    MessageBox.Show("ZIPC1: " & descripcionErr)
                    Err_Ret = Err_Ret + 1
                    oUDT = Nothing
                    GC.Collect()
                    Return Err_Ret
                End If
            Catch ex As Exception
                MessageBox.Show("ZIPC1: " & ex.ToString)
                Err_Ret = Err_Ret + 1
                oUDT = Nothing
                GC.Collect()
                Return Err_Ret
            End Try
        Else
            Err_Ret = 0
        End If
        Consultas.LiberarObjetos(oUDT)
        '------- CONSTRUCCTION INDEX ZLIB1
        oUDT = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
        ' ZLIB1 is the only table whose existing key is checked further, in the Else branch below.
        ' Its key spans seven columns: ano, Cuenta, AcctCode, Docum, Dt, Seq and BPLId.
        If oUDT.GetByKey("@ZLIB1", 0) = False Then
            oUDT.TableName = "ZLIB1"
            oUDT.KeyName = "ZLIB1_K0"

            oUDT.Elements.ColumnAlias = "ano"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "Cuenta"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "AcctCode"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "Docum"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "Dt"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "Seq"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "BPLId"
            Try
                i = oUDT.Add
                If i <> 0 Then
                    oCompany.GetLastError(i, descripcionErr)
                    MessageBox.Show("ZLIB1: " & descripcionErr)
                    Err_Ret = Err_Ret + 1
                    oUDT = Nothing
                    GC.Collect()
                    Return Err_Ret
                End If
            Catch ex As Exception
                MessageBox.Show("ZLIB1: " & ex.ToString)
                Err_Ret = Err_Ret + 1
                oUDT = Nothing
                GC.Collect()
                Return Err_Ret
            End Try
        Else
            ' With the key present, the query counts UKD1 rows for table @ZLIB1. That count
            ' decides whether the existing key is kept or replaced with the seven-column
            ' definition.
            Dim query As String

            Select Case Generales.Motor
                Case "SQL"
                    ' SQL Server form of the query, using the system table without a schema
                    ' prefix.
                    query = "SELECT COUNT(*) as ""A"" FROM  ""UKD1"" WHERE ""TableName"" = '@ZLIB1'"


                Case "HANA"
                    ' The HANA form prefixes the system table with the schema name from
                    ' Generales.BaseHANA, in double quotes.
                    query = "SELECT COUNT(*) as ""A"" FROM  " + """" + Generales.BaseHANA + """" + ".""UKD1"" WHERE ""TableName"" = '@ZLIB1'"


            End Select

            ' Err_Ret temporarily holds the row count rather than an error flag. It is overwritten
            ' with 0 at the end of this branch, or with the Remove result below.
            Err_Ret = OBJSCORE.DoQueryValor(query)

            ' A count of six or less causes the drop and rebuild; seven or more keeps the current
            ' key. For example, a count of 6 leads to Remove followed by Add of the seven-column
            ' key, while a count of 7 skips straight to the reset to 0.
            If Err_Ret <= 6 Then
                ' Remove acts on the key that GetByKey loaded into this object.
                Err_Ret = oUDT.Remove()

                ' Only a zero result from Remove leads to the rebuild; any other result shows the
                ' error and returns 1.
                If Err_Ret = 0 Then
                    ' A fresh `UserKeysMD` is fetched after the removal, so the new key is built
                    ' on an empty object rather than on the one that still holds the dropped
                    ' definition.
                    Consultas.LiberarObjetos(oUDT)
                    oUDT = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
                    ' After a successful Remove the lookup is expected to fail, so the same
                    ' seven-column definition used for a first-time creation is built here. If the
                    ' key is still found, nothing is added, and the branch ends with Err_Ret reset
                    ' to 0.
                    If oUDT.GetByKey("@ZLIB1", 0) = False Then
                        oUDT.TableName = "ZLIB1"
                        oUDT.KeyName = "ZLIB1_K0"

                        oUDT.Elements.ColumnAlias = "ano"
                        oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
                        oUDT.Elements.Add()
                        oUDT.Elements.ColumnAlias = "Cuenta"
                        oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
                        oUDT.Elements.Add()
                        oUDT.Elements.ColumnAlias = "AcctCode"
                        oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
                        oUDT.Elements.Add()
                        oUDT.Elements.ColumnAlias = "Docum"
                        oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
                        oUDT.Elements.Add()
                        oUDT.Elements.ColumnAlias = "Dt"
                        oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
                        oUDT.Elements.Add()
                        oUDT.Elements.ColumnAlias = "Seq"
                        oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
                        oUDT.Elements.Add()
                        oUDT.Elements.ColumnAlias = "BPLId"
                        Try
                            i = oUDT.Add
                            If i <> 0 Then
                                oCompany.GetLastError(i, descripcionErr)
                                MessageBox.Show("ZLIB1: " & descripcionErr)
                                Err_Ret = Err_Ret + 1
                                oUDT = Nothing
                                GC.Collect()
                                Return Err_Ret
                            End If
                        Catch ex As Exception
                            MessageBox.Show("ZLIB1: " & ex.ToString)
                            Err_Ret = Err_Ret + 1
                            oUDT = Nothing
                            GC.Collect()
                            Return Err_Ret
                        End Try
                    End If

                Else
                    ' A failed removal returns 1 at once, so ZNUL1 and ZSCH1 are not processed on
                    ' this run.
                    oCompany.GetLastError(i, descripcionErr)
                    MessageBox.Show("ZLIB1: " & descripcionErr)
                    Err_Ret = 1
                    Consultas.LiberarObjetos(oUDT)
                    oUDT = Nothing
                    GC.Collect()
                    Return Err_Ret
                End If
            End If

            ' Clears the row count or the zero Remove result, so that the ZLIB1 step counts as
            ' success.
            Err_Ret = 0
        End If
        Consultas.LiberarObjetos(oUDT)

        '------- CONSTRUCCTION INDEX ZNUL1
        oUDT = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
        ' ZNUL1 is unique on TIPO, DOCUM, NUMERO and ORIG_DOC together. This is the key that
        ' Elimina_Indices_ZNUL drops, and it is recreated here when missing.
        If oUDT.GetByKey("@ZNUL1", 0) = False Then
            oUDT.TableName = "ZNUL1"
            oUDT.KeyName = "ZNUL1_K0"

            oUDT.Elements.ColumnAlias = "TIPO"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "DOCUM"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "NUMERO"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            oUDT.Elements.Add()
            oUDT.Elements.ColumnAlias = "ORIG_DOC"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            Try
                i = oUDT.Add
                If i <> 0 Then
                    oCompany.GetLastError(i, descripcionErr)
                    MessageBox.Show("ZNUL1: " & descripcionErr)
                    Err_Ret = Err_Ret + 1
                    oUDT = Nothing
                    GC.Collect()
                    Return Err_Ret
                End If
            Catch ex As Exception
                MessageBox.Show("ZNUL1: " & ex.ToString)
                Err_Ret = Err_Ret + 1
                oUDT = Nothing
                GC.Collect()
                Return Err_Ret
            End Try
        Else
            Err_Ret = 0
        End If
        Consultas.LiberarObjetos(oUDT)

        '------- CONSTRUCCTION INDEX ZSCH1
        oUDT = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
        ' ZSCH1 has a single-column key on Nombre, allowing one row per name.
        If oUDT.GetByKey("@ZSCH1", 0) = False Then
            oUDT.TableName = "ZSCH1"
            oUDT.KeyName = "ZSCH1_K0"

            oUDT.Elements.ColumnAlias = "Nombre"
            oUDT.Unique = SAPbobsCOM.BoYesNoEnum.tYES
            Try
                i = oUDT.Add
                If i <> 0 Then
                    oCompany.GetLastError(i, descripcionErr)
                    MessageBox.Show("ZSCH1: " & descripcionErr)
                    Err_Ret = Err_Ret + 1
                    oUDT = Nothing
                    GC.Collect()
                    Return Err_Ret
                End If
            Catch ex As Exception
                MessageBox.Show("ZSCH1: " & ex.ToString)
                Err_Ret = Err_Ret + 1
                oUDT = Nothing
                GC.Collect()
                Return Err_Ret
            End Try
        Else
            Err_Ret = 0
        End If
        Consultas.LiberarObjetos(oUDT)

        ' Drops the remaining references and forces a collection after the last LiberarObjetos.
        oUDT = Nothing
        oCompany = Nothing
        GC.Collect()

        ' Reaching this point means every table passed, and Err_Ret was last set to 0 or left at
        ' 0, so the result is 0.
        Return Err_Ret
    End Function

    ''' <summary>
    ''' Refreshes ZNUL data first, then drops key ZNUL1_K0. Returns 0 when the key was dropped or
    ''' was not there, and 1 when the refresh threw or the removal failed. Crear_Indices adds the key again
    ''' the next time it runs, because the key is then missing.
    ''' </summary>
    Function Elimina_Indices_ZNUL() As Integer
        Dim i As Integer, Err_Ret As Integer = 0
        Dim oCompany As SAPbobsCOM.Company = dicnn
        Dim oUDT As SAPbobsCOM.UserKeysMD
        Dim descripcionErr As String

        Try
            ' The data refresh runs before the key is touched. If it throws, the method returns 1
            ' and the key stays in place.
            i = OBJSCORE.UpdateZNUL_orig_doc("V", "")
        Catch ex As Exception
            App.MessageBox("Error al poblar tabla ZNUL" & vbCrLf & ex.Message)
            Err_Ret = Err_Ret + 1
            Return Err_Ret
        End Try

        '------- CONSTRUCCTION INDEX ZNUL1
        oUDT = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
        ' When the key is absent, nothing is removed, and Err_Ret stays 0 from its initialisation.
        If oUDT.GetByKey("@ZNUL1", 0) Then
            Try
                ' GetByKey has already loaded the key; TableName and KeyName are set again before
                ' removing it.
                oUDT.TableName = "ZNUL1"
                oUDT.KeyName = "ZNUL1_K0"
                ' A nonzero result from Remove counts as a failure, as does an exception.
                i = oUDT.Remove()
                If i <> 0 Then
                    oCompany.GetLastError(i, descripcionErr)
                    App.MessageBox("ZNUL1: " & descripcionErr)
                    Err_Ret = Err_Ret + 1
                    Consultas.LiberarObjetos(oUDT)
                    oUDT = Nothing
                    GC.Collect()
                    Return Err_Ret
                End If
            Catch ex As Exception
                App.MessageBox(ex.ToString)
                Err_Ret = Err_Ret + 1
                oUDT = Nothing
                GC.Collect()
                Return Err_Ret
            End Try
            ' Reached only when Remove returned 0, which marks the drop as successful.
            Err_Ret = 0
        End If
        ' Releases the metadata object on both the success path and the key-absent path before the
        ' references are cleared.
        Consultas.LiberarObjetos(oUDT)
        oUDT = Nothing
        oCompany = Nothing
        GC.Collect()

        Return Err_Ret
    End Function
#End Region

End Class
