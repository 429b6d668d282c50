Partial Public Class frmBarraEst
    Inherits System.Windows.Forms.Form
    Friend WithEvents lblestado As System.Windows.Forms.Label
    Friend WithEvents pbestado As System.Windows.Forms.ProgressBar

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.pbestado = New System.Windows.Forms.ProgressBar
        Me.lblestado = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'pbestado
        '
        Me.pbestado.Location = New System.Drawing.Point(8, 28)
        Me.pbestado.Name = "pbestado"
        Me.pbestado.Size = New System.Drawing.Size(376, 23)
        Me.pbestado.Step = 1
        Me.pbestado.TabIndex = 0
        '
        'lblestado
        '
        Me.lblestado.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblestado.Location = New System.Drawing.Point(8, 8)
        Me.lblestado.Name = "lblestado"
        Me.lblestado.Size = New System.Drawing.Size(376, 16)
        Me.lblestado.TabIndex = 1
        '
        'frmBarraEst
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(216, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(197, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(392, 61)
        Me.ControlBox = False
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblestado, Me.pbestado})
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmBarraEst"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
