' Adds a numeric user field called Lock_fg to the OITW table through the SAP Business One DI API,
' but only when the existence check reports it missing. The method first asks OBJSCORE about the
' field, then probes the next sequence key with GetByKey, and only then fills in the field's
' metadata and calls Add. It returns 0 when nothing failed, and 1 after showing a message when Add
' reports an error or throws.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports SAPbobsCOM
Imports System

Partial Public Class VERIFICACATALOGO_SBO

    Public Function Crear_Campos_OITW() As Integer

        Crear_Campos_OITW = 0
        Dim cont As Integer = 0
        Dim lRetCode As Integer
        Dim oCompany As SAPbobsCOM.Company = dicnn
        Dim oUsrFields As SAPbobsCOM.UserFieldsMD
        oUsrFields = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' Only a result of -1 leads to creation; any other value goes straight to cleanup, and the
        ' method returns 0.
        If OBJSCORE.Verifica_Existe_Campo("OITW", "Lock_fg") = -1 Then

            Consultas.LiberarObjetos(oUsrFields)
            oUsrFields = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' The probed key is the last sequence plus one. If a field already sits under that
            ' key, nothing is added and the method returns 0.
            If oUsrFields.GetByKey("OITW", OBJSCORE.Rescata_ultima_Secuencia("OITW") + 1) = False Then
                oUsrFields.TableName = "OITW"
                oUsrFields.Name = "Lock_fg"
                oUsrFields.Description = "Flag respaldo bloqueo"
                oUsrFields.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
                oUsrFields.SubType = SAPbobsCOM.BoFldSubTypes.st_None
                oUsrFields.EditSize = 1
                oUsrFields.ValidValues.Value = 1
                oUsrFields.ValidValues.Description = "Bloqueado"
                ' ValidValues.Add stores 1/Bloqueado, and the next assignments fill a new entry
                ' with 0/Desbloqueado.
                oUsrFields.ValidValues.Add()
                oUsrFields.ValidValues.Value = 0
                oUsrFields.ValidValues.Description = "Desbloqueado"
                oUsrFields.DefaultValue = "0"
                oUsrFields.Mandatory = SAPbobsCOM.BoYesNoEnum.tNO

                Try
                    lRetCode = oUsrFields.Add()

                    If lRetCode <> 0 Then
                        Dim errstr As String
                        ' Add returned a nonzero code, so GetLastError fetches that code's
                        ' message.
                        oCompany.GetLastError(lRetCode, errstr)
                        MessageBox.Show(errstr)
                        cont = cont + 1
                        Consultas.LiberarObjetos(oUsrFields)
                        oUsrFields = Nothing
                        GC.Collect()
                        Return cont
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.ToString())
                    cont = cont + 1
                    Consultas.LiberarObjetos(oUsrFields)
                    oUsrFields = Nothing
                    GC.Collect()
                    Return cont
                End Try
            End If
        End If

        ' Each exit releases the COM object and forces a collection; the early returns above
        ' repeat this.
        Consultas.LiberarObjetos(oUsrFields)
        oUsrFields = Nothing

        oCompany = Nothing

        GC.Collect()

    End Function

End Class
