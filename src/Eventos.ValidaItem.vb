' Looks up an item's name in table OITM by its code, returning an empty string when no row
' matches, and passes account formatting through to OBJSCORE.
Partial Public Class Eventos

#Region "Validaciones"

    Private Function Valida_Item(ByVal stritm As String) As String
        Dim dt_tmp As DataTable

        ' Doubling apostrophes keeps a code like A'B inside the quoted literal.
        stritm = Replace(stritm, "'", "''")

        If Generales.Motor = "SQL" Then
            dt_tmp = OBJSCORE.GetUnaTabla("OITM", "ItemCode = '" & stritm & "'")
        Else
            ' Other engines get the column name in double quotes.
            dt_tmp = OBJSCORE.GetUnaTabla("OITM", """ItemCode"" = '" & stritm & "'")
        End If

        If dt_tmp.Rows.Count <> 0 Then
            Valida_Item = dt_tmp.Rows(0).Item("ItemName")
        Else
            Valida_Item = ""
        End If
    End Function

#End Region


    Private Function Getcta_formateada(ByVal val)
        Return OBJSCORE.Getcta_formateada(CStr(val))

    End Function

End Class
