Partial Public Class frmMessageBox
    Inherits System.Windows.Forms.Form
    Friend WithEvents cmdAceptar As System.Windows.Forms.Button
    Friend WithEvents txttexto As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label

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
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMessageBox))
        Me.cmdAceptar = New System.Windows.Forms.Button
        Me.txttexto = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'cmdAceptar
        '
        Me.cmdAceptar.AccessibleDescription = CType(resources.GetObject("cmdAceptar.AccessibleDescription"), String)
        Me.cmdAceptar.AccessibleName = CType(resources.GetObject("cmdAceptar.AccessibleName"), String)
        Me.cmdAceptar.Anchor = CType(resources.GetObject("cmdAceptar.Anchor"), System.Windows.Forms.AnchorStyles)
        Me.cmdAceptar.BackColor = System.Drawing.Color.FromArgb(CType(CType(216, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(197, Byte), Integer))
        Me.cmdAceptar.BackgroundImage = CType(resources.GetObject("cmdAceptar.BackgroundImage"), System.Drawing.Image)
        Me.cmdAceptar.Dock = CType(resources.GetObject("cmdAceptar.Dock"), System.Windows.Forms.DockStyle)
        Me.cmdAceptar.Enabled = CType(resources.GetObject("cmdAceptar.Enabled"), Boolean)
        Me.cmdAceptar.FlatStyle = CType(resources.GetObject("cmdAceptar.FlatStyle"), System.Windows.Forms.FlatStyle)
        Me.cmdAceptar.Font = CType(resources.GetObject("cmdAceptar.Font"), System.Drawing.Font)
        Me.cmdAceptar.Image = CType(resources.GetObject("cmdAceptar.Image"), System.Drawing.Image)
        Me.cmdAceptar.ImageAlign = CType(resources.GetObject("cmdAceptar.ImageAlign"), System.Drawing.ContentAlignment)
        Me.cmdAceptar.ImageIndex = CType(resources.GetObject("cmdAceptar.ImageIndex"), Integer)
        Me.cmdAceptar.ImeMode = CType(resources.GetObject("cmdAceptar.ImeMode"), System.Windows.Forms.ImeMode)
        Me.cmdAceptar.Location = CType(resources.GetObject("cmdAceptar.Location"), System.Drawing.Point)
        Me.cmdAceptar.Name = "cmdAceptar"
        Me.cmdAceptar.RightToLeft = CType(resources.GetObject("cmdAceptar.RightToLeft"), System.Windows.Forms.RightToLeft)
        Me.cmdAceptar.Size = CType(resources.GetObject("cmdAceptar.Size"), System.Drawing.Size)
        Me.cmdAceptar.TabIndex = CType(resources.GetObject("cmdAceptar.TabIndex"), Integer)
        Me.cmdAceptar.Text = resources.GetString("cmdAceptar.Text")
        Me.cmdAceptar.TextAlign = CType(resources.GetObject("cmdAceptar.TextAlign"), System.Drawing.ContentAlignment)
        Me.cmdAceptar.Visible = CType(resources.GetObject("cmdAceptar.Visible"), Boolean)
        '
        'txttexto
        '
        Me.txttexto.AccessibleDescription = CType(resources.GetObject("txttexto.AccessibleDescription"), String)
        Me.txttexto.AccessibleName = CType(resources.GetObject("txttexto.AccessibleName"), String)
        Me.txttexto.Anchor = CType(resources.GetObject("txttexto.Anchor"), System.Windows.Forms.AnchorStyles)
        Me.txttexto.AutoSize = CType(resources.GetObject("txttexto.AutoSize"), Boolean)
        Me.txttexto.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.txttexto.BackgroundImage = CType(resources.GetObject("txttexto.BackgroundImage"), System.Drawing.Image)
        Me.txttexto.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txttexto.Dock = CType(resources.GetObject("txttexto.Dock"), System.Windows.Forms.DockStyle)
        Me.txttexto.Enabled = CType(resources.GetObject("txttexto.Enabled"), Boolean)
        Me.txttexto.Font = CType(resources.GetObject("txttexto.Font"), System.Drawing.Font)
        Me.txttexto.ImeMode = CType(resources.GetObject("txttexto.ImeMode"), System.Windows.Forms.ImeMode)
        Me.txttexto.Location = CType(resources.GetObject("txttexto.Location"), System.Drawing.Point)
        Me.txttexto.MaxLength = CType(resources.GetObject("txttexto.MaxLength"), Integer)
        Me.txttexto.Multiline = CType(resources.GetObject("txttexto.Multiline"), Boolean)
        Me.txttexto.Name = "txttexto"
        Me.txttexto.PasswordChar = CType(resources.GetObject("txttexto.PasswordChar"), Char)
        Me.txttexto.ReadOnly = True
        Me.txttexto.RightToLeft = CType(resources.GetObject("txttexto.RightToLeft"), System.Windows.Forms.RightToLeft)
        Me.txttexto.ScrollBars = CType(resources.GetObject("txttexto.ScrollBars"), System.Windows.Forms.ScrollBars)
        Me.txttexto.Size = CType(resources.GetObject("txttexto.Size"), System.Drawing.Size)
        Me.txttexto.TabIndex = CType(resources.GetObject("txttexto.TabIndex"), Integer)
        Me.txttexto.Text = resources.GetString("txttexto.Text")
        Me.txttexto.TextAlign = CType(resources.GetObject("txttexto.TextAlign"), System.Windows.Forms.HorizontalAlignment)
        Me.txttexto.Visible = CType(resources.GetObject("txttexto.Visible"), Boolean)
        Me.txttexto.WordWrap = CType(resources.GetObject("txttexto.WordWrap"), Boolean)
        '
        'Label1
        '
        Me.Label1.AccessibleDescription = CType(resources.GetObject("Label1.AccessibleDescription"), String)
        Me.Label1.AccessibleName = CType(resources.GetObject("Label1.AccessibleName"), String)
        Me.Label1.Anchor = CType(resources.GetObject("Label1.Anchor"), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = CType(resources.GetObject("Label1.AutoSize"), Boolean)
        Me.Label1.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(115, Byte), Integer))
        Me.Label1.Dock = CType(resources.GetObject("Label1.Dock"), System.Windows.Forms.DockStyle)
        Me.Label1.Enabled = CType(resources.GetObject("Label1.Enabled"), Boolean)
        Me.Label1.Font = CType(resources.GetObject("Label1.Font"), System.Drawing.Font)
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(216, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(197, Byte), Integer))
        Me.Label1.Image = CType(resources.GetObject("Label1.Image"), System.Drawing.Image)
        Me.Label1.ImageAlign = CType(resources.GetObject("Label1.ImageAlign"), System.Drawing.ContentAlignment)
        Me.Label1.ImageIndex = CType(resources.GetObject("Label1.ImageIndex"), Integer)
        Me.Label1.ImeMode = CType(resources.GetObject("Label1.ImeMode"), System.Windows.Forms.ImeMode)
        Me.Label1.Location = CType(resources.GetObject("Label1.Location"), System.Drawing.Point)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = CType(resources.GetObject("Label1.RightToLeft"), System.Windows.Forms.RightToLeft)
        Me.Label1.Size = CType(resources.GetObject("Label1.Size"), System.Drawing.Size)
        Me.Label1.TabIndex = CType(resources.GetObject("Label1.TabIndex"), Integer)
        Me.Label1.Text = resources.GetString("Label1.Text")
        Me.Label1.TextAlign = CType(resources.GetObject("Label1.TextAlign"), System.Drawing.ContentAlignment)
        Me.Label1.Visible = CType(resources.GetObject("Label1.Visible"), Boolean)
        '
        'frmMessageBox
        '
        Me.AccessibleDescription = CType(resources.GetObject("$this.AccessibleDescription"), String)
        Me.AccessibleName = CType(resources.GetObject("$this.AccessibleName"), String)
        Me.Anchor = CType(resources.GetObject("$this.Anchor"), System.Windows.Forms.AnchorStyles)
        Me.AutoScaleBaseSize = CType(resources.GetObject("$this.AutoScaleBaseSize"), System.Drawing.Size)
        Me.AutoScroll = CType(resources.GetObject("$this.AutoScroll"), Boolean)
        Me.AutoScrollMargin = CType(resources.GetObject("$this.AutoScrollMargin"), System.Drawing.Size)
        Me.AutoScrollMinSize = CType(resources.GetObject("$this.AutoScrollMinSize"), System.Drawing.Size)
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(216, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(197, Byte), Integer))
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.CausesValidation = False
        Me.ClientSize = CType(resources.GetObject("$this.ClientSize"), System.Drawing.Size)
        Me.ControlBox = False
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label1, Me.txttexto, Me.cmdAceptar})
        Me.Dock = CType(resources.GetObject("$this.Dock"), System.Windows.Forms.DockStyle)
        Me.Enabled = CType(resources.GetObject("$this.Enabled"), Boolean)
        Me.Font = CType(resources.GetObject("$this.Font"), System.Drawing.Font)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.ImeMode = CType(resources.GetObject("$this.ImeMode"), System.Windows.Forms.ImeMode)
        Me.Location = CType(resources.GetObject("$this.Location"), System.Drawing.Point)
        Me.MaximizeBox = False
        Me.MaximumSize = CType(resources.GetObject("$this.MaximumSize"), System.Drawing.Size)
        Me.MinimizeBox = False
        Me.MinimumSize = CType(resources.GetObject("$this.MinimumSize"), System.Drawing.Size)
        Me.Name = "frmMessageBox"
        Me.RightToLeft = CType(resources.GetObject("$this.RightToLeft"), System.Windows.Forms.RightToLeft)
        Me.StartPosition = CType(resources.GetObject("$this.StartPosition"), System.Windows.Forms.FormStartPosition)
        Me.Text = resources.GetString("$this.Text")
        Me.Visible = CType(resources.GetObject("$this.Visible"), Boolean)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
