Partial Public Class frmBarraEst

    ''' <summary>
    ''' InitializeComponent creates lblestado and pbestado, so both are Nothing until this runs.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

End Class
