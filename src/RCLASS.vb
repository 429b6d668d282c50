''' <summary>
''' Picks the SQL or HANA implementation of each data-access class from Generales.Motor. Exactly
''' "SQL" selects the _SQL class and any other value the _HANA class. Results are returned as
''' untyped Object.
''' </summary>
Public Class RCLASS

    Public Function RetornaClase()

        If Generales.Motor = "SQL" Then
            Return New OBJSCORE_SQL
        Else
            Return New OBJSCORE_HANA
        End If

    End Function

    Public Function RetornaClase_Verifica()

        If Generales.Motor = "SQL" Then
            Return New VERIFICACATALOGO_SQL
        Else
            Return New VERIFICACATALOGO_HANA
        End If

    End Function

    Public Function RetornaClase_Reports()

        If Generales.Motor = "SQL" Then
            Return New OBJSCOREREPORTS_SQL
        Else
            Return New OBJSCOREREPORTS_HANA
        End If

    End Function


End Class
