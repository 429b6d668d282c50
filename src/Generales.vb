''' <summary>
''' Holds program-wide public settings that any code can change; Motor starts as "SQL" and the other
''' three start empty.
''' </summary>
Module Generales
    Public Motor As String = "SQL"
    Public BaseHANA As String = ""
    Public str_tax As String = ""
    Public str_libro_hon As String = ""

End Module
