' Makes sure the user table @ZLIB1 in the SAP Business One company has its set of user-defined
' fields, adding any that are missing through the DI API UserFieldsMD object. Before any field
' work, it reads the stored size of the ItemCode field from CUFD and keeps it in LargoCampo.
' Generales.Motor decides the SQL dialect of that read. The checks then go by field position 0 to
' 24, not by name, each on a fresh metadata object, and a definition is added only when its
' position is empty. The first failed Add or Update shows a message box and ends the run with 1,
' while a full pass returns 0.
Imports System.Data.SqlClient

Partial Public Class VERIFICACATALOGO_SBO

    ''' <summary>
    ''' Returns the number of failures met. That number can only be 0 or 1, because every failure
    ''' path returns at once. Fields added before a failure stay in the company, and a later call
    ''' skips them because their positions then exist.
    ''' </summary>
    Public Function Crear_Campos_ZLIB1() As Integer
        ' Pasos goes from 0 to 1 only just before an early return, so the final Return always
        ' gives 0.
        Dim Pasos As Integer = 0
        ' Works on the company connection held in dicnn. Setting oCompany to Nothing at the end
        ' clears only this local variable, not dicnn.
        Dim oCompany As SAPbobsCOM.Company = dicnn
        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
        Dim rset As SAPbobsCOM.Recordset
        Dim total As Integer
        Dim strSQL As String = " "
        ' LargoCampo holds the stored width of the ItemCode column. It stays 0 when the query
        ' finds no row, and the ItemCode block treats 0 as a width that differs from 50.
        Dim LargoCampo As Integer
        Dim lRetCode As Integer
        ' This one Recordset serves only the size query. It is handed to Consultas.LiberarObjetos
        ' before any field metadata object is requested.
        rset = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        'Validar Largo Campo ItemCode
        If Generales.Motor = "SQL" Then
            strSQL = "SELECT SizeID from CUFD where TableID = '@ZLIB1' AND AliasID = 'ItemCode' "
        Else
            strSQL = "select ""SizeID"" from ""CUFD"" where ""TableID"" = '@ZLIB1' AND ""AliasID"" = 'ItemCode' "
        End If
        rset.DoQuery(strSQL)
        ' Moving to the last row and back leaves the cursor on the first row, so the loop below
        ' reads the result from its start.
        rset.MoveLast()
        rset.MoveFirst()
        ' total is used only to decide whether the loop runs at all. The loop itself stops on EoF.
        total = rset.RecordCount

        ' With no rows the loop is skipped and LargoCampo keeps 0. With more than one row each
        ' pass overwrites it, so the value from the last row is the one kept.
        If total <> 0 Then
            Do While rset.EoF = False
                ' Example: if CUFD reports SizeID 20, LargoCampo becomes 20, and the ItemCode
                ' block later updates the field to a width of 50.
                LargoCampo = rset.Fields.Item(0).Value
                rset.MoveNext()
            Loop
        End If
        Consultas.LiberarObjetos(rset)
        ' GC.WaitForPendingFinalizers followed by GC.Collect runs any pending finalizers and then
        ' collects what they released. This happens before the metadata object is requested.
        GC.WaitForPendingFinalizers()
        GC.Collect()

        ' GetByKey takes the table name with its '@' prefix and a numeric field position.
        ' TableName below is set without the prefix, so both spellings of the same table appear in
        ' every block.
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

        ' Position 0 is numeric and four digits wide. Its default is the year before the one in
        ' which the field is added: a run during year N stores N - 1. That value is fixed when the
        ' field is created, not worked out again for each row.
        If oUserFieldsMD.GetByKey("@ZLIB1", 0) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "ano"
            oUserFieldsMD.Description = "Año"
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldsMD.EditSize = 4
            oUserFieldsMD.DefaultValue = Today.Year - 1
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                ' Add returns 0 on success. Any other code is turned into text by GetLastError,
                ' which fills serr through its second argument.
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    ' Reaching this point stops the whole run: later positions are not checked and
                    ' the caller gets 1. Earlier positions that were added in this run remain.
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    ' This exit path clears the reference and calls GC.Collect, instead of passing
                    ' the object to Consultas.LiberarObjetos as the normal path does.
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        ' Each position gets its own metadata object, so properties set for one field, such as
        ' EditSize or DefaultValue, cannot carry over into the next definition.
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 1 is a text field 210 characters wide with an empty default, the widest text
        ' field defined in this method.
        If oUserFieldsMD.GetByKey("@ZLIB1", 1) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "Cuenta"
            oUserFieldsMD.Description = "Cuenta Contable"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            oUserFieldsMD.EditSize = 210
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 2 is a 15-character text field with no default set. It is defined separately
        ' from the 210-character field at position 1.
        If oUserFieldsMD.GetByKey("@ZLIB1", 2) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "AcctCode"
            oUserFieldsMD.Description = "Cuenta Contable SY"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            oUserFieldsMD.EditSize = 15
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 3 sets no SubType and no default. It keeps whatever subtype and default a new
        ' UserFieldsMD object starts with, as do the later blocks that skip those properties.
        If oUserFieldsMD.GetByKey("@ZLIB1", 3) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "Docum"
            oUserFieldsMD.Description = "Nro.Documento"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 4 is a date field. Date fields set no EditSize. Its default is the date on
        ' which the field is added, not the date each row is written.
        If oUserFieldsMD.GetByKey("@ZLIB1", 4) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "Dt"
            oUserFieldsMD.Description = "Fecha"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Date
            oUserFieldsMD.DefaultValue = Today
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 5 is an eight-digit numeric field whose default is 0.
        If oUserFieldsMD.GetByKey("@ZLIB1", 5) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "Seq"
            oUserFieldsMD.Description = "Secuencia"
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldsMD.EditSize = 8
            oUserFieldsMD.DefaultValue = 0
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 6 is a one-character text field whose default is "N". Any wider value would be
        ' rejected by the width of 1.
        If oUserFieldsMD.GetByKey("@ZLIB1", 6) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "Analisis"
            oUserFieldsMD.Description = "Flag Analisis"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.DefaultValue = "N"
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 7 is a 100-character text field with an empty default.
        If oUserFieldsMD.GetByKey("@ZLIB1", 7) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "AcctName"
            oUserFieldsMD.Description = "Nombre de Cuenta"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 100
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 8 is a two-character text field with an empty default.
        If oUserFieldsMD.GetByKey("@ZLIB1", 8) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "PkgID"
            oUserFieldsMD.Description = "Codigo Modulo"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 2
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Positions 9, 10 and 11 are float fields with the st_Sum subtype and a default of 0,
        ' described as debit, credit and balance amounts. None of them sets EditSize, leaving the
        ' width to the type.
        If oUserFieldsMD.GetByKey("@ZLIB1", 9) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "GlDBAmt"
            oUserFieldsMD.Description = "Monto Debito Balance"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserFieldsMD.DefaultValue = 0
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If oUserFieldsMD.GetByKey("@ZLIB1", 10) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "GlCRAmt"
            oUserFieldsMD.Description = "Monto Crédito Balance"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserFieldsMD.DefaultValue = 0
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 11 completes the three amount fields. Its definition differs from positions 9
        ' and 10 only in name and description.
        If oUserFieldsMD.GetByKey("@ZLIB1", 11) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "GlBalAmt"
            oUserFieldsMD.Description = "Monto Saldo Balance"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserFieldsMD.DefaultValue = 0
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 12 is the only position also checked when it already exists. If it is missing,
        ' it is added 50 characters wide. If it is present, the width read earlier into LargoCampo
        ' is compared with 50.
        If oUserFieldsMD.GetByKey("@ZLIB1", 12) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "ItemCode"
            oUserFieldsMD.Description = "Código Artículo"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.EditSize = 50
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        Else
            ' Example: a stored width of 20, or 0 when the CUFD query found nothing, differs from
            ' 50 and leads to Update. A stored width of 50 leaves the field untouched and skips
            ' straight to position 13.
            If LargoCampo <> 50 Then
                ' The loaded definition is overwritten with the same values used when adding it,
                ' so Update sends those properties with a width of 50. Mandatory is not set here
                ' and keeps its stored value.
                oUserFieldsMD.TableName = "ZLIB1"
                oUserFieldsMD.Name = "ItemCode"
                oUserFieldsMD.Description = "Código Artículo"
                oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
                oUserFieldsMD.DefaultValue = ""
                oUserFieldsMD.EditSize = 50
                Try
                    ' Update failures take the same exit as Add failures: a message, Pasos set to
                    ' 1, and an immediate return.
                    lRetCode = oUserFieldsMD.Update()
                    If lRetCode <> 0 Then
                        Dim serr As String
                        oCompany.GetLastError(lRetCode, serr)
                        MessageBox.Show(serr)
                        Pasos = Pasos + 1
                        oUserFieldsMD = Nothing
                        GC.Collect()
                        Return Pasos
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End Try
            End If
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Positions 13 and 14 are float fields with st_Sum and a default of 0, described as the
        ' item balance and the average cost.
        If oUserFieldsMD.GetByKey("@ZLIB1", 13) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "IM_Saldo"
            oUserFieldsMD.Description = "Saldo Artículo"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserFieldsMD.DefaultValue = 0
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        If oUserFieldsMD.GetByKey("@ZLIB1", 14) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "IMAvgCst"
            oUserFieldsMD.Description = "Costo Promedio"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
            oUserFieldsMD.DefaultValue = 0
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 15 is an eight-character text field with an empty default and an explicit
        ' st_None subtype.
        If oUserFieldsMD.GetByKey("@ZLIB1", 15) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "IM_Whs"
            oUserFieldsMD.Description = "Código Bodega"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_None
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.EditSize = 8
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 16 is a 15-character text field, the same width as position 2.
        If oUserFieldsMD.GetByKey("@ZLIB1", 16) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "CardCode"
            oUserFieldsMD.Description = "Código BP"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.EditSize = 15
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 17 is an eight-digit numeric field whose default is 0.
        If oUserFieldsMD.GetByKey("@ZLIB1", 17) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "DocNum"
            oUserFieldsMD.Description = "Número Docum SBO"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldsMD.EditSize = 8
            oUserFieldsMD.DefaultValue = 0
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Positions 18 and 19 pair a two-character text prefix with an eight-digit number
        ' defaulting to 0.
        If oUserFieldsMD.GetByKey("@ZLIB1", 18) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "FolPref"
            oUserFieldsMD.Description = "Prefijo Folio"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 2
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 19 uses the same numeric shape as position 17: eight digits, default 0.
        If oUserFieldsMD.GetByKey("@ZLIB1", 19) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "FolioNum"
            oUserFieldsMD.Description = "Número de Folio"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldsMD.EditSize = 8
            oUserFieldsMD.DefaultValue = 0
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 20 is a second date field. Like position 4, its default is fixed to the date on
        ' which the field is added.
        If oUserFieldsMD.GetByKey("@ZLIB1", 20) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "DocDate"
            oUserFieldsMD.Description = "Fecha Documento"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Date
            oUserFieldsMD.DefaultValue = Today
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 21 is a 20-character text field with an empty default.
        If oUserFieldsMD.GetByKey("@ZLIB1", 21) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "DocType"
            oUserFieldsMD.Description = "Tipo de Documento"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.EditSize = 20
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 22 is a 10-character text field with an empty default.
        If oUserFieldsMD.GetByKey("@ZLIB1", 22) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "Status"
            oUserFieldsMD.Description = "Estado"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If

        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 23 is a 100-character text field, the same width as position 7.
        If oUserFieldsMD.GetByKey("@ZLIB1", 23) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "Refer"
            oUserFieldsMD.Description = "Referencia"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 100
            oUserFieldsMD.DefaultValue = ""
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If


        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Position 24 is numeric, 10 digits wide, with a default of -1, the only negative default
        ' in this table.
        If oUserFieldsMD.GetByKey("@ZLIB1", 24) = False Then
            oUserFieldsMD.TableName = "ZLIB1"
            oUserFieldsMD.Name = "BPLId"
            oUserFieldsMD.Description = "Sucursal"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oUserFieldsMD.EditSize = 10
            oUserFieldsMD.DefaultValue = -1
            oUserFieldsMD.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            Try
                lRetCode = oUserFieldsMD.Add()
                If lRetCode <> 0 Then
                    Dim serr As String
                    oCompany.GetLastError(lRetCode, serr)
                    MessageBox.Show(serr)
                    Pasos = Pasos + 1
                    oUserFieldsMD = Nothing
                    GC.Collect()
                    Return Pasos
                End If
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                Pasos = Pasos + 1
                oUserFieldsMD = Nothing
                GC.Collect()
                Return Pasos
            End Try
        End If


        ' This point is reached only when every position was either present or added without
        ' error. Here the last metadata object is released and the local references are cleared.
        Consultas.LiberarObjetos(oUserFieldsMD)
        oUserFieldsMD = Nothing
        oCompany = Nothing
        GC.Collect()

        ' Pasos is still 0 here, because every path that sets it to 1 has already returned.
        Return Pasos


    End Function



End Class
