Partial Public Class OBJSCORE_HANA

    ''' <summary>
    ''' Rebuilds the purchase and sales book views and their procedures, in local and in system
    ''' currency, from the tax codes flagged in @ZTAX1. Each builder reports its own errors.
    ''' </summary>
    Public Sub crea_vistas()
        Dim vistas As New OBJSCORE_HANA_ANALYTICS
        vistas.CrearVistas_Libro_Compras()
        vistas.CrearVistas_Libro_Compras_SY()
        vistas.CrearVistas_Libro_Ventas()
        vistas.CrearVistas_Libro_Ventas_SY()
    End Sub

End Class
