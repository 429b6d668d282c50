' Registers user-defined fields on two user tables, ZFAC1 and ZOIDCSII, through the SAP Business
' One DI API, with one function per table. Each function works through field positions 0 to 3 in
' order: it fetches a fresh UserFieldsMD object, checks whether a field already exists at that
' position, and only when none does sets name, type, size and default and calls Add. The previous
' metadata object is passed to Consultas.LiberarObjetos before the next one is fetched, so the
' steps run strictly one after another on the shared company object. The first failure, whether an
' error code from Add or an exception, is shown in a message box and ends the function with 1;
' otherwise it falls through and returns 0.
Partial Public Class VERIFICACATALOGO_SBO

#Region "TABLAS"


#Region "CAMPOS DE LAS TABLAS"


    '================================================================
    '   FUNCION QUE CREA CAMPOS EN LA TABLA ZFAC1
    '================================================================
    Function Crear_Campos_ZFAC1() As Integer
        Dim i As Integer
        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
        ' Failure counter; because every failure path returns at once, it can only reach 1, and a
        ' run where all fields are added or already exist returns the Integer default of 0.
        Dim k As Integer = 0
        ' The company connection comes from dicnn and is used both to create metadata objects and
        ' to read the last DI error.
        Dim oCompany As SAPbobsCOM.Company = dicnn
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFieldsMD)

        ' GetByKey returns a Boolean that is compared with 0, so the field is created only when no
        ' field exists at index 0 of the table. The lookup is by position, not by name, so any
        ' field already at this index skips the step.
        If oUserFieldsMD.GetByKey("@ZFAC1", 0) = 0 Then
            ' TableName is set without the @ prefix that GetByKey needs, because user tables are
            ' addressed by their full @ name when looked up.
            oUserFieldsMD.TableName = "ZFAC1"
            oUserFieldsMD.Name = "ano"
            oUserFieldsMD.Description = "Año Proceso"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldsMD.EditSize = 4
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            ' The default is computed when this runs: a run during year Y stores Y - 1 as the
            ' default.
            oUserFieldsMD.DefaultValue = Today.Year - 1
            Try
                ' Add returns 0 on success and a nonzero DI error code otherwise.
                i = oUserFieldsMD.Add()

                If i <> 0 Then
                    Dim errmsg As String
                    ' GetLastError fills both arguments, replacing i with the error code and
                    ' loading the text into errmsg.
                    oCompany.GetLastError(i, errmsg)
                    MessageBox.Show(errmsg)
                    k = k + 1
                    Consultas.LiberarObjetos(oUserFieldsMD)
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    ' The remaining fields are not attempted after a failure, so a later run
                    ' creates whatever is still missing at positions 1 to 3.
                    Return k
                End If
            Catch ex As Exception
                ' Exceptions raised by Add are handled like an error code: shown, counted,
                ' released, and the function returns 1.
                MessageBox.Show(ex.ToString)
                k = k + 1
                Consultas.LiberarObjetos(oUserFieldsMD)
                oUserFieldsMD = Nothing
                GC.Collect()

                Return k

            End Try
        End If
        ' The metadata object is released here whether the field existed or was just added, before
        ' a new one is fetched for the next position.
        Consultas.LiberarObjetos(oUserFieldsMD)

        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFieldsMD)

        ' Position 1 is checked only after position 0 has either existed or been added, so fields
        ' are attempted in index order.
        If oUserFieldsMD.GetByKey("@ZFAC1", 1) = 0 Then
            oUserFieldsMD.TableName = "ZFAC1"
            oUserFieldsMD.Name = "moneda"
            oUserFieldsMD.Description = "Moneda Compra"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 3
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserFieldsMD.DefaultValue = " "
            Try
                i = oUserFieldsMD.Add()

                If i <> 0 Then
                    Dim errmsg As String
                    oCompany.GetLastError(i, errmsg)
                    MessageBox.Show(errmsg)
                    k = k + 1
                    Consultas.LiberarObjetos(oUserFieldsMD)
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return k
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                k = k + 1
                Consultas.LiberarObjetos(oUserFieldsMD)
                oUserFieldsMD = Nothing
                GC.Collect()

                Return k

            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)

        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFieldsMD)
        ' Same pattern for index 2, a one-digit numeric field defaulting to 0.
        If oUserFieldsMD.GetByKey("@ZFAC1", 2) = 0 Then
            oUserFieldsMD.TableName = "ZFAC1"
            oUserFieldsMD.Name = "situac"
            oUserFieldsMD.Description = "Situacion"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserFieldsMD.DefaultValue = 0
            Try
                i = oUserFieldsMD.Add()

                If i <> 0 Then
                    Dim errmsg As String
                    oCompany.GetLastError(i, errmsg)
                    MessageBox.Show(errmsg)
                    k = k + 1
                    Consultas.LiberarObjetos(oUserFieldsMD)
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return k
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                k = k + 1
                Consultas.LiberarObjetos(oUserFieldsMD)
                oUserFieldsMD = Nothing
                GC.Collect()

                Return k

            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFieldsMD)
        ' Index 3 is a float field with the percentage subtype, so the value is stored and shown
        ' as a percentage.
        If oUserFieldsMD.GetByKey("@ZFAC1", 3) = 0 Then
            oUserFieldsMD.TableName = "ZFAC1"
            oUserFieldsMD.Name = "factor"
            oUserFieldsMD.Description = "factor de calculo"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Percentage
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserFieldsMD.DefaultValue = 0
            Try
                i = oUserFieldsMD.Add()

                If i <> 0 Then
                    Dim errmsg As String
                    oCompany.GetLastError(i, errmsg)
                    MessageBox.Show(errmsg)
                    k = k + 1
                    Consultas.LiberarObjetos(oUserFieldsMD)
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return k
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                k = k + 1
                Consultas.LiberarObjetos(oUserFieldsMD)
                oUserFieldsMD = Nothing
                GC.Collect()

                Return k

            End Try
        End If
        ' Final cleanup for the success path; no Return follows, so the function yields 0.
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = Nothing
        oCompany = Nothing
        ' Forces a collection after the last reference to the company object in this function is
        ' cleared.
        GC.Collect()
    End Function
    '================================================================
    '   FUNCION QUE CREA CAMPOS EN LA TABLA ZOIDCSII
    '================================================================
    Function Crear_Campos_ZOIDCSII() As Integer
        Dim i As Integer
        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
        Dim k As Integer = 0
        ' Uses the same dicnn connection as Crear_Campos_ZFAC1, so the two functions must not run
        ' at the same time on it.
        Dim oCompany As SAPbobsCOM.Company = dicnn
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFieldsMD)

        ' Position 0 of ZOIDCSII becomes a one-character field limited to the values V and C.
        If oUserFieldsMD.GetByKey("@ZOIDCSII", 0) = 0 Then
            oUserFieldsMD.TableName = "ZOIDCSII"
            oUserFieldsMD.Name = "TIPO"
            oUserFieldsMD.Description = "TIPO"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.ValidValues.SetCurrentLine(0)
            oUserFieldsMD.ValidValues.Value = "V"
            oUserFieldsMD.ValidValues.Description = "VENTA"
            ' Add appends a second line; without it, SetCurrentLine(1) would have no line to
            ' select.
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.SetCurrentLine(1)
            oUserFieldsMD.ValidValues.Value = "C"
            oUserFieldsMD.ValidValues.Description = "COMPRA"
            ' The default V is one of the two listed values, so the field has a valid value when
            ' the user leaves it blank.
            oUserFieldsMD.DefaultValue = "V"
            ' This is the only mandatory field in either function; all the others use tNO.
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            Try
                i = oUserFieldsMD.Add()

                If i <> 0 Then
                    Dim errmsg As String
                    oCompany.GetLastError(i, errmsg)
                    MessageBox.Show(errmsg)
                    k = k + 1
                    Consultas.LiberarObjetos(oUserFieldsMD)
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return k
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                k = k + 1
                Consultas.LiberarObjetos(oUserFieldsMD)
                oUserFieldsMD = Nothing
                GC.Collect()

                Return k

            End Try
        End If
        ' Released before the next position is processed, even when the field already existed.
        Consultas.LiberarObjetos(oUserFieldsMD)

        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFieldsMD)

        If oUserFieldsMD.GetByKey("@ZOIDCSII", 1) = 0 Then
            oUserFieldsMD.TableName = "ZOIDCSII"
            oUserFieldsMD.Name = "CODSII"
            oUserFieldsMD.Description = "CODSII"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Position 1 is a five-character text field with an empty default.
            oUserFieldsMD.EditSize = 5
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserFieldsMD.DefaultValue = ""
            Try
                i = oUserFieldsMD.Add()

                If i <> 0 Then
                    Dim errmsg As String
                    oCompany.GetLastError(i, errmsg)
                    MessageBox.Show(errmsg)
                    k = k + 1
                    Consultas.LiberarObjetos(oUserFieldsMD)
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return k
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                k = k + 1
                Consultas.LiberarObjetos(oUserFieldsMD)
                oUserFieldsMD = Nothing
                GC.Collect()

                Return k

            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)

        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFieldsMD)
        If oUserFieldsMD.GetByKey("@ZOIDCSII", 2) = 0 Then
            oUserFieldsMD.TableName = "ZOIDCSII"
            oUserFieldsMD.Name = "DEPCRIPSII"
            oUserFieldsMD.Description = "DEPCRIPSII"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Position 2 allows up to 200 characters of text.
            oUserFieldsMD.EditSize = 200
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserFieldsMD.DefaultValue = ""
            Try
                i = oUserFieldsMD.Add()

                If i <> 0 Then
                    Dim errmsg As String
                    oCompany.GetLastError(i, errmsg)
                    MessageBox.Show(errmsg)
                    k = k + 1
                    Consultas.LiberarObjetos(oUserFieldsMD)
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return k
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                k = k + 1
                Consultas.LiberarObjetos(oUserFieldsMD)
                oUserFieldsMD = Nothing
                GC.Collect()

                Return k

            End Try
        End If
        Consultas.LiberarObjetos(oUserFieldsMD)

        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFieldsMD)
        ' Position 3 is a two-character text field; it is reached only if positions 0 to 2 all
        ' existed or were added without error.
        If oUserFieldsMD.GetByKey("@ZOIDCSII", 3) = 0 Then
            oUserFieldsMD.TableName = "ZOIDCSII"
            oUserFieldsMD.Name = "INDICADOR"
            oUserFieldsMD.Description = "INDICADOR"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 2
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            oUserFieldsMD.DefaultValue = ""
            Try
                i = oUserFieldsMD.Add()

                If i <> 0 Then
                    Dim errmsg As String
                    oCompany.GetLastError(i, errmsg)
                    MessageBox.Show(errmsg)
                    k = k + 1
                    Consultas.LiberarObjetos(oUserFieldsMD)
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return k
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                k = k + 1
                Consultas.LiberarObjetos(oUserFieldsMD)
                oUserFieldsMD = Nothing
                GC.Collect()

                Return k

            End Try
        End If
        ' Success-path cleanup; the function ends without a Return statement, so its result is 0.
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = Nothing
        oCompany = Nothing
        GC.Collect()
    End Function

#End Region


#End Region


End Class
