Public Class RCLASS

    Public Function RetornaClase()

        If Generales.Motor = "SQL" Then
            Dim clase As New OBJSCORE_SQL
            Return clase
        Else
            Dim clase As New OBJSCORE_HANA
            Return clase
        End If

    End Function

    Public Function RetornaClase_Verifica()

        If Generales.Motor = "SQL" Then
            Dim clase As New VERIFICACATALOGO_SQL
            Return clase
        Else
            Dim clase As New VERIFICACATALOGO_HANA
            Return clase
        End If

    End Function

    Public Function RetornaClase_Reports()

        If Generales.Motor = "SQL" Then
            Dim clase As New OBJSCOREREPORTS_SQL
            Return clase
        Else
            Dim clase As New OBJSCOREREPORTS_HANA
            Return clase
        End If

    End Function


End Class
