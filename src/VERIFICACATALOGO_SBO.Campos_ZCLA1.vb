' Adds two user-defined fields, "Libro" (one character, default "C") and "Clasif" (numeric,
' default 1), to the user table ZCLA1 through the SAP Business One DI API connection dicnn. Each
' field is created only if a lookup on "@ZCLA1" does not find it. Any failure shows a message and
' returns at once, so the second field is attempted only after the first exists or is added.
Imports System.Data.SqlClient
Partial Public Class VERIFICACATALOGO_SBO
#Region "CREAR CAMPOS DE USUARIO"

    ''' <summary>
    ''' Returns 1 after the first failure, or 0 when both fields already exist or were added,
    ''' because that path reaches End Function with no Return and Visual Basic yields the Integer
    ''' default 0.
    ''' </summary>
    Public Function Crear_Campos_ZCLA1() As Integer

        Dim ret As New Integer
        Dim countC As New Integer
        Dim userField As SAPbobsCOM.UserFieldsMD

        countC = 0

        'PARAMETRO OPCIONES DE CIERRE DE EXPORTACION
        userField = dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' GetByKey takes the table name with its "@" prefix and field index 0; an existing field
        ' is left unchanged.
        If userField.GetByKey("@ZCLA1", 0) = False Then
            userField.TableName = "ZCLA1"
            userField.Name = "Libro"
            userField.Description = "Libro Destino"
            userField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            userField.EditSize = 1
            userField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            userField.DefaultValue = "C"


            Try
                ret = userField.Add()

                If ret <> 0 Then
                    Dim sErrMsg As String     ' -- Variable to catch error message in case function fails.
                    dicnn.GetLastError(ret, sErrMsg)
                    MessageBox.Show(sErrMsg)
                    ' countC is still 0 here, so any failure returns 1.
                    countC = countC + 1
                    userField = Nothing
                    GC.Collect()
                    Return countC

                End If

            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                countC = countC + 1
                Consultas.LiberarObjetos(userField)
                userField = Nothing
                ' The COM object is released explicitly before the reference is dropped.
                GC.Collect()
                Return countC
            End Try

        End If
        ' The first UserFieldsMD object is released before a new one is fetched for the second
        ' field.
        Consultas.LiberarObjetos(userField)

        userField = dicnn.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' The second field is looked up by index 1.
        If userField.GetByKey("@ZCLA1", 1) = False Then
            userField.TableName = "ZCLA1"
            userField.Name = "Clasif"
            userField.Description = "Clasificación"
            userField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            userField.EditSize = 2
            userField.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO
            ' The default value 1 fits within the two-digit EditSize.
            userField.DefaultValue = 1


            Try
                ret = userField.Add()

                If ret <> 0 Then
                    Dim sErrMsg As String     ' -- Variable to catch error message in case function fails.
                    dicnn.GetLastError(ret, sErrMsg)
                    MessageBox.Show(sErrMsg)
                    countC = countC + 1
                    userField = Nothing
                    GC.Collect()
                    Return countC

                End If

            Catch ex As Exception
                MessageBox.Show(ex.ToString)
                countC = countC + 1
                userField = Nothing
                GC.Collect()
                Return countC
            End Try

        End If
        Consultas.LiberarObjetos(userField)

        userField = Nothing
        GC.Collect()

    End Function
#End Region
End Class
