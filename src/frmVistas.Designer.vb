<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVistas
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmVistas))
        Me.Balance8_IFRS = New System.Windows.Forms.RichTextBox()
        Me.Comprobantes = New System.Windows.Forms.RichTextBox()
        Me.Comprobantes_BALANCE = New System.Windows.Forms.RichTextBox()
        Me.Analisis = New System.Windows.Forms.RichTextBox()
        Me.Certificados = New System.Windows.Forms.RichTextBox()
        Me.Libro_Boletas_Resumen = New System.Windows.Forms.RichTextBox()
        Me.Kardex = New System.Windows.Forms.RichTextBox()
        Me.Inv_Balance = New System.Windows.Forms.RichTextBox()
        Me.AROPNFIL_V1 = New System.Windows.Forms.RichTextBox()
        Me.APOPNFIL_V1 = New System.Windows.Forms.RichTextBox()
        Me.GLANATRX_V1 = New System.Windows.Forms.RichTextBox()
        Me.SaldosXBodega = New System.Windows.Forms.RichTextBox()
        Me.SaldosXCompañia = New System.Windows.Forms.RichTextBox()
        Me.Ord_Prod_Correc = New System.Windows.Forms.RichTextBox()
        Me.Ord_Prodxbodega = New System.Windows.Forms.RichTextBox()
        Me.Ord_Prodxbodega_detalle = New System.Windows.Forms.RichTextBox()
        Me.CM_Agrupa_Ord_Produc = New System.Windows.Forms.RichTextBox()
        Me.OINM_EXX = New System.Windows.Forms.RichTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SBO_SP_LIBRO_DIARIO = New System.Windows.Forms.RichTextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SBO_SP_DELETE_ZCIN1 = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_CARGA_SDO_ZCIN1 = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_AROPNFIL_ANALITICO = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_LIBROMAYOR_LOCAL = New System.Windows.Forms.RichTextBox()
        Me.Libro_Boletas = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_BALANCE_MONEDA_LOCAL = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_BALANCE_MONEDA_SISTEMA = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_LIBROMAYOR_SISTEMA = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_GLANATRX_CUENTA_MAYOR = New System.Windows.Forms.RichTextBox()
        Me.Balance8 = New System.Windows.Forms.RichTextBox()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_ACTUALIZA_BRANCH = New System.Windows.Forms.RichTextBox()
        Me.Area_trabajo = New System.Windows.Forms.RichTextBox()
        Me.PROC_SQL = New System.Windows.Forms.RichTextBox()
        Me.SaldosXCopañia_CM = New System.Windows.Forms.RichTextBox()
        Me.SaldosxBodega_CM = New System.Windows.Forms.RichTextBox()
        Me.Libro_Boletas_Sys = New System.Windows.Forms.RichTextBox()
        Me.Libro_Boletas_Resumen_Sys = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_AROPNFIL_ANALITICO_RUT = New System.Windows.Forms.RichTextBox()
        Me.SuspendLayout()
        '
        'Balance8_IFRS
        '
        Me.Balance8_IFRS.Location = New System.Drawing.Point(16, 39)
        Me.Balance8_IFRS.Margin = New System.Windows.Forms.Padding(4)
        Me.Balance8_IFRS.Name = "Balance8_IFRS"
        Me.Balance8_IFRS.Size = New System.Drawing.Size(307, 24)
        Me.Balance8_IFRS.TabIndex = 0
        Me.Balance8_IFRS.Text = resources.GetString("Balance8_IFRS.Text")
        '
        'Comprobantes
        '
        Me.Comprobantes.Location = New System.Drawing.Point(16, 71)
        Me.Comprobantes.Margin = New System.Windows.Forms.Padding(4)
        Me.Comprobantes.Name = "Comprobantes"
        Me.Comprobantes.Size = New System.Drawing.Size(307, 22)
        Me.Comprobantes.TabIndex = 1
        Me.Comprobantes.Text = resources.GetString("Comprobantes.Text")
        '
        'Comprobantes_BALANCE
        '
        Me.Comprobantes_BALANCE.Location = New System.Drawing.Point(16, 102)
        Me.Comprobantes_BALANCE.Margin = New System.Windows.Forms.Padding(4)
        Me.Comprobantes_BALANCE.Name = "Comprobantes_BALANCE"
        Me.Comprobantes_BALANCE.Size = New System.Drawing.Size(307, 21)
        Me.Comprobantes_BALANCE.TabIndex = 2
        Me.Comprobantes_BALANCE.Text = resources.GetString("Comprobantes_BALANCE.Text")
        '
        'Analisis
        '
        Me.Analisis.Location = New System.Drawing.Point(16, 132)
        Me.Analisis.Margin = New System.Windows.Forms.Padding(4)
        Me.Analisis.Name = "Analisis"
        Me.Analisis.Size = New System.Drawing.Size(307, 21)
        Me.Analisis.TabIndex = 3
        Me.Analisis.Text = resources.GetString("Analisis.Text")
        '
        'Certificados
        '
        Me.Certificados.Location = New System.Drawing.Point(16, 460)
        Me.Certificados.Margin = New System.Windows.Forms.Padding(4)
        Me.Certificados.Name = "Certificados"
        Me.Certificados.Size = New System.Drawing.Size(307, 21)
        Me.Certificados.TabIndex = 4
        Me.Certificados.Text = resources.GetString("Certificados.Text")
        '
        'Libro_Boletas_Resumen
        '
        Me.Libro_Boletas_Resumen.Location = New System.Drawing.Point(16, 412)
        Me.Libro_Boletas_Resumen.Margin = New System.Windows.Forms.Padding(4)
        Me.Libro_Boletas_Resumen.Name = "Libro_Boletas_Resumen"
        Me.Libro_Boletas_Resumen.Size = New System.Drawing.Size(307, 21)
        Me.Libro_Boletas_Resumen.TabIndex = 5
        Me.Libro_Boletas_Resumen.Text = resources.GetString("Libro_Boletas_Resumen.Text")
        '
        'Kardex
        '
        Me.Kardex.Location = New System.Drawing.Point(16, 337)
        Me.Kardex.Margin = New System.Windows.Forms.Padding(4)
        Me.Kardex.Name = "Kardex"
        Me.Kardex.Size = New System.Drawing.Size(307, 21)
        Me.Kardex.TabIndex = 6
        Me.Kardex.Text = resources.GetString("Kardex.Text")
        '
        'Inv_Balance
        '
        Me.Inv_Balance.Location = New System.Drawing.Point(16, 161)
        Me.Inv_Balance.Margin = New System.Windows.Forms.Padding(4)
        Me.Inv_Balance.Name = "Inv_Balance"
        Me.Inv_Balance.Size = New System.Drawing.Size(307, 21)
        Me.Inv_Balance.TabIndex = 7
        Me.Inv_Balance.Text = resources.GetString("Inv_Balance.Text")
        '
        'AROPNFIL_V1
        '
        Me.AROPNFIL_V1.Location = New System.Drawing.Point(16, 191)
        Me.AROPNFIL_V1.Margin = New System.Windows.Forms.Padding(4)
        Me.AROPNFIL_V1.Name = "AROPNFIL_V1"
        Me.AROPNFIL_V1.Size = New System.Drawing.Size(307, 21)
        Me.AROPNFIL_V1.TabIndex = 8
        Me.AROPNFIL_V1.Text = resources.GetString("AROPNFIL_V1.Text")
        '
        'APOPNFIL_V1
        '
        Me.APOPNFIL_V1.Location = New System.Drawing.Point(16, 220)
        Me.APOPNFIL_V1.Margin = New System.Windows.Forms.Padding(4)
        Me.APOPNFIL_V1.Name = "APOPNFIL_V1"
        Me.APOPNFIL_V1.Size = New System.Drawing.Size(307, 21)
        Me.APOPNFIL_V1.TabIndex = 9
        Me.APOPNFIL_V1.Text = resources.GetString("APOPNFIL_V1.Text")
        '
        'GLANATRX_V1
        '
        Me.GLANATRX_V1.Location = New System.Drawing.Point(16, 250)
        Me.GLANATRX_V1.Margin = New System.Windows.Forms.Padding(4)
        Me.GLANATRX_V1.Name = "GLANATRX_V1"
        Me.GLANATRX_V1.Size = New System.Drawing.Size(307, 21)
        Me.GLANATRX_V1.TabIndex = 10
        Me.GLANATRX_V1.Text = resources.GetString("GLANATRX_V1.Text")
        '
        'SaldosXBodega
        '
        Me.SaldosXBodega.Location = New System.Drawing.Point(16, 308)
        Me.SaldosXBodega.Margin = New System.Windows.Forms.Padding(4)
        Me.SaldosXBodega.Name = "SaldosXBodega"
        Me.SaldosXBodega.Size = New System.Drawing.Size(307, 21)
        Me.SaldosXBodega.TabIndex = 11
        Me.SaldosXBodega.Text = resources.GetString("SaldosXBodega.Text")
        '
        'SaldosXCompañia
        '
        Me.SaldosXCompañia.Location = New System.Drawing.Point(16, 278)
        Me.SaldosXCompañia.Margin = New System.Windows.Forms.Padding(4)
        Me.SaldosXCompañia.Name = "SaldosXCompañia"
        Me.SaldosXCompañia.Size = New System.Drawing.Size(307, 21)
        Me.SaldosXCompañia.TabIndex = 12
        Me.SaldosXCompañia.Text = resources.GetString("SaldosXCompañia.Text")
        '
        'Ord_Prod_Correc
        '
        Me.Ord_Prod_Correc.Location = New System.Drawing.Point(16, 489)
        Me.Ord_Prod_Correc.Margin = New System.Windows.Forms.Padding(4)
        Me.Ord_Prod_Correc.Name = "Ord_Prod_Correc"
        Me.Ord_Prod_Correc.Size = New System.Drawing.Size(307, 21)
        Me.Ord_Prod_Correc.TabIndex = 13
        Me.Ord_Prod_Correc.Text = resources.GetString("Ord_Prod_Correc.Text")
        '
        'Ord_Prodxbodega
        '
        Me.Ord_Prodxbodega.Location = New System.Drawing.Point(16, 518)
        Me.Ord_Prodxbodega.Margin = New System.Windows.Forms.Padding(4)
        Me.Ord_Prodxbodega.Name = "Ord_Prodxbodega"
        Me.Ord_Prodxbodega.Size = New System.Drawing.Size(307, 21)
        Me.Ord_Prodxbodega.TabIndex = 14
        Me.Ord_Prodxbodega.Text = resources.GetString("Ord_Prodxbodega.Text")
        '
        'Ord_Prodxbodega_detalle
        '
        Me.Ord_Prodxbodega_detalle.Location = New System.Drawing.Point(16, 549)
        Me.Ord_Prodxbodega_detalle.Margin = New System.Windows.Forms.Padding(4)
        Me.Ord_Prodxbodega_detalle.Name = "Ord_Prodxbodega_detalle"
        Me.Ord_Prodxbodega_detalle.Size = New System.Drawing.Size(307, 21)
        Me.Ord_Prodxbodega_detalle.TabIndex = 15
        Me.Ord_Prodxbodega_detalle.Text = resources.GetString("Ord_Prodxbodega_detalle.Text")
        '
        'CM_Agrupa_Ord_Produc
        '
        Me.CM_Agrupa_Ord_Produc.Location = New System.Drawing.Point(16, 578)
        Me.CM_Agrupa_Ord_Produc.Margin = New System.Windows.Forms.Padding(4)
        Me.CM_Agrupa_Ord_Produc.Name = "CM_Agrupa_Ord_Produc"
        Me.CM_Agrupa_Ord_Produc.Size = New System.Drawing.Size(307, 21)
        Me.CM_Agrupa_Ord_Produc.TabIndex = 16
        Me.CM_Agrupa_Ord_Produc.Text = "  View  [dbo].[CM_Agrupa_Ord_Produc] as " & Global.Microsoft.VisualBasic.ChrW(10) & "SELECT " & Global.Microsoft.VisualBasic.ChrW(10) & "U_" &
    "N_Rcp_No, " & Global.Microsoft.VisualBasic.ChrW(10) & "U_Year, " & Global.Microsoft.VisualBasic.ChrW(10) & "U_Origin  " & Global.Microsoft.VisualBasic.ChrW(10) & "FROM dbo.[@ZC" &
    "IN1] " & Global.Microsoft.VisualBasic.ChrW(10) & "GROUP BY U_N_Rcp_No, U_Year,U_Origin HAVING (U_Origin = 'P') "
        '
        'OINM_EXX
        '
        Me.OINM_EXX.Location = New System.Drawing.Point(16, 608)
        Me.OINM_EXX.Margin = New System.Windows.Forms.Padding(4)
        Me.OINM_EXX.Name = "OINM_EXX"
        Me.OINM_EXX.Size = New System.Drawing.Size(307, 21)
        Me.OINM_EXX.TabIndex = 17
        Me.OINM_EXX.Text = resources.GetString("OINM_EXX.Text")
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(11, 11)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(243, 25)
        Me.Label1.TabIndex = 18
        Me.Label1.Text = "Vistas Libros Iniciales"
        '
        'SBO_SP_LIBRO_DIARIO
        '
        Me.SBO_SP_LIBRO_DIARIO.Location = New System.Drawing.Point(349, 40)
        Me.SBO_SP_LIBRO_DIARIO.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_LIBRO_DIARIO.Name = "SBO_SP_LIBRO_DIARIO"
        Me.SBO_SP_LIBRO_DIARIO.Size = New System.Drawing.Size(350, 24)
        Me.SBO_SP_LIBRO_DIARIO.TabIndex = 19
        Me.SBO_SP_LIBRO_DIARIO.Text = resources.GetString("SBO_SP_LIBRO_DIARIO.Text")
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(341, 11)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(322, 25)
        Me.Label2.TabIndex = 20
        Me.Label2.Text = "Procedimientos Almacenados"
        '
        'SBO_SP_DELETE_ZCIN1
        '
        Me.SBO_SP_DELETE_ZCIN1.Location = New System.Drawing.Point(347, 71)
        Me.SBO_SP_DELETE_ZCIN1.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_DELETE_ZCIN1.Name = "SBO_SP_DELETE_ZCIN1"
        Me.SBO_SP_DELETE_ZCIN1.Size = New System.Drawing.Size(352, 24)
        Me.SBO_SP_DELETE_ZCIN1.TabIndex = 21
        Me.SBO_SP_DELETE_ZCIN1.Text = resources.GetString("SBO_SP_DELETE_ZCIN1.Text")
        '
        'SBO_SP_CARGA_SDO_ZCIN1
        '
        Me.SBO_SP_CARGA_SDO_ZCIN1.Location = New System.Drawing.Point(347, 102)
        Me.SBO_SP_CARGA_SDO_ZCIN1.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_CARGA_SDO_ZCIN1.Name = "SBO_SP_CARGA_SDO_ZCIN1"
        Me.SBO_SP_CARGA_SDO_ZCIN1.Size = New System.Drawing.Size(352, 24)
        Me.SBO_SP_CARGA_SDO_ZCIN1.TabIndex = 22
        Me.SBO_SP_CARGA_SDO_ZCIN1.Text = resources.GetString("SBO_SP_CARGA_SDO_ZCIN1.Text")
        '
        'SBO_SP_AROPNFIL_ANALITICO
        '
        Me.SBO_SP_AROPNFIL_ANALITICO.Location = New System.Drawing.Point(347, 132)
        Me.SBO_SP_AROPNFIL_ANALITICO.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_AROPNFIL_ANALITICO.Name = "SBO_SP_AROPNFIL_ANALITICO"
        Me.SBO_SP_AROPNFIL_ANALITICO.Size = New System.Drawing.Size(352, 24)
        Me.SBO_SP_AROPNFIL_ANALITICO.TabIndex = 23
        Me.SBO_SP_AROPNFIL_ANALITICO.Text = resources.GetString("SBO_SP_AROPNFIL_ANALITICO.Text")
        '
        'SBO_SP_LIBROMAYOR_LOCAL
        '
        Me.SBO_SP_LIBROMAYOR_LOCAL.Location = New System.Drawing.Point(347, 191)
        Me.SBO_SP_LIBROMAYOR_LOCAL.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_LIBROMAYOR_LOCAL.Name = "SBO_SP_LIBROMAYOR_LOCAL"
        Me.SBO_SP_LIBROMAYOR_LOCAL.Size = New System.Drawing.Size(352, 24)
        Me.SBO_SP_LIBROMAYOR_LOCAL.TabIndex = 24
        Me.SBO_SP_LIBROMAYOR_LOCAL.Text = resources.GetString("SBO_SP_LIBROMAYOR_LOCAL.Text")
        '
        'Libro_Boletas
        '
        Me.Libro_Boletas.Location = New System.Drawing.Point(16, 362)
        Me.Libro_Boletas.Margin = New System.Windows.Forms.Padding(4)
        Me.Libro_Boletas.Name = "Libro_Boletas"
        Me.Libro_Boletas.Size = New System.Drawing.Size(307, 21)
        Me.Libro_Boletas.TabIndex = 25
        Me.Libro_Boletas.Text = resources.GetString("Libro_Boletas.Text")
        '
        'SBO_SP_BALANCE_MONEDA_LOCAL
        '
        Me.SBO_SP_BALANCE_MONEDA_LOCAL.Location = New System.Drawing.Point(347, 247)
        Me.SBO_SP_BALANCE_MONEDA_LOCAL.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_BALANCE_MONEDA_LOCAL.Name = "SBO_SP_BALANCE_MONEDA_LOCAL"
        Me.SBO_SP_BALANCE_MONEDA_LOCAL.Size = New System.Drawing.Size(352, 24)
        Me.SBO_SP_BALANCE_MONEDA_LOCAL.TabIndex = 26
        Me.SBO_SP_BALANCE_MONEDA_LOCAL.Text = resources.GetString("SBO_SP_BALANCE_MONEDA_LOCAL.Text")
        '
        'SBO_SP_BALANCE_MONEDA_SISTEMA
        '
        Me.SBO_SP_BALANCE_MONEDA_SISTEMA.Location = New System.Drawing.Point(347, 277)
        Me.SBO_SP_BALANCE_MONEDA_SISTEMA.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_BALANCE_MONEDA_SISTEMA.Name = "SBO_SP_BALANCE_MONEDA_SISTEMA"
        Me.SBO_SP_BALANCE_MONEDA_SISTEMA.Size = New System.Drawing.Size(352, 24)
        Me.SBO_SP_BALANCE_MONEDA_SISTEMA.TabIndex = 27
        Me.SBO_SP_BALANCE_MONEDA_SISTEMA.Text = resources.GetString("SBO_SP_BALANCE_MONEDA_SISTEMA.Text")
        '
        'SBO_SP_LIBROMAYOR_SISTEMA
        '
        Me.SBO_SP_LIBROMAYOR_SISTEMA.Location = New System.Drawing.Point(347, 218)
        Me.SBO_SP_LIBROMAYOR_SISTEMA.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_LIBROMAYOR_SISTEMA.Name = "SBO_SP_LIBROMAYOR_SISTEMA"
        Me.SBO_SP_LIBROMAYOR_SISTEMA.Size = New System.Drawing.Size(352, 24)
        Me.SBO_SP_LIBROMAYOR_SISTEMA.TabIndex = 28
        Me.SBO_SP_LIBROMAYOR_SISTEMA.Text = resources.GetString("SBO_SP_LIBROMAYOR_SISTEMA.Text")
        '
        'SBO_SP_GLANATRX_CUENTA_MAYOR
        '
        Me.SBO_SP_GLANATRX_CUENTA_MAYOR.Location = New System.Drawing.Point(347, 309)
        Me.SBO_SP_GLANATRX_CUENTA_MAYOR.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_GLANATRX_CUENTA_MAYOR.Name = "SBO_SP_GLANATRX_CUENTA_MAYOR"
        Me.SBO_SP_GLANATRX_CUENTA_MAYOR.Size = New System.Drawing.Size(352, 24)
        Me.SBO_SP_GLANATRX_CUENTA_MAYOR.TabIndex = 29
        Me.SBO_SP_GLANATRX_CUENTA_MAYOR.Text = resources.GetString("SBO_SP_GLANATRX_CUENTA_MAYOR.Text")
        '
        'Balance8
        '
        Me.Balance8.Location = New System.Drawing.Point(347, 585)
        Me.Balance8.Margin = New System.Windows.Forms.Padding(4)
        Me.Balance8.Name = "Balance8"
        Me.Balance8.Size = New System.Drawing.Size(352, 24)
        Me.Balance8.TabIndex = 30
        Me.Balance8.Text = resources.GetString("Balance8.Text")
        '
        'RichTextBox1
        '
        Me.RichTextBox1.Location = New System.Drawing.Point(347, 364)
        Me.RichTextBox1.Margin = New System.Windows.Forms.Padding(4)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.Size = New System.Drawing.Size(352, 24)
        Me.RichTextBox1.TabIndex = 31
        Me.RichTextBox1.Text = resources.GetString("RichTextBox1.Text")
        '
        'SBO_SP_ACTUALIZA_BRANCH
        '
        Me.SBO_SP_ACTUALIZA_BRANCH.Location = New System.Drawing.Point(347, 401)
        Me.SBO_SP_ACTUALIZA_BRANCH.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_ACTUALIZA_BRANCH.Name = "SBO_SP_ACTUALIZA_BRANCH"
        Me.SBO_SP_ACTUALIZA_BRANCH.Size = New System.Drawing.Size(352, 24)
        Me.SBO_SP_ACTUALIZA_BRANCH.TabIndex = 32
        Me.SBO_SP_ACTUALIZA_BRANCH.Text = resources.GetString("SBO_SP_ACTUALIZA_BRANCH.Text")
        '
        'Area_trabajo
        '
        Me.Area_trabajo.Location = New System.Drawing.Point(16, 638)
        Me.Area_trabajo.Margin = New System.Windows.Forms.Padding(4)
        Me.Area_trabajo.Name = "Area_trabajo"
        Me.Area_trabajo.Size = New System.Drawing.Size(307, 21)
        Me.Area_trabajo.TabIndex = 33
        Me.Area_trabajo.Text = resources.GetString("Area_trabajo.Text")
        '
        'PROC_SQL
        '
        Me.PROC_SQL.Location = New System.Drawing.Point(347, 433)
        Me.PROC_SQL.Margin = New System.Windows.Forms.Padding(4)
        Me.PROC_SQL.Name = "PROC_SQL"
        Me.PROC_SQL.Size = New System.Drawing.Size(352, 24)
        Me.PROC_SQL.TabIndex = 34
        Me.PROC_SQL.Text = "  [dbo].[SP_PROCEDIMIENTO_SQL]  @wsvar as nvarchar(max)  as " & Global.Microsoft.VisualBasic.ChrW(10) & " begin " & Global.Microsoft.VisualBasic.ChrW(10) & "  EXECUTE SP_EXEC" &
    "UTESQL  @wsvar " & Global.Microsoft.VisualBasic.ChrW(10) & "  end"
        '
        'SaldosXCopañia_CM
        '
        Me.SaldosXCopañia_CM.Location = New System.Drawing.Point(349, 474)
        Me.SaldosXCopañia_CM.Margin = New System.Windows.Forms.Padding(4)
        Me.SaldosXCopañia_CM.Name = "SaldosXCopañia_CM"
        Me.SaldosXCopañia_CM.Size = New System.Drawing.Size(352, 21)
        Me.SaldosXCopañia_CM.TabIndex = 46
        Me.SaldosXCopañia_CM.Text = resources.GetString("SaldosXCopañia_CM.Text")
        '
        'SaldosxBodega_CM
        '
        Me.SaldosxBodega_CM.Location = New System.Drawing.Point(347, 503)
        Me.SaldosxBodega_CM.Margin = New System.Windows.Forms.Padding(4)
        Me.SaldosxBodega_CM.Name = "SaldosxBodega_CM"
        Me.SaldosxBodega_CM.Size = New System.Drawing.Size(352, 23)
        Me.SaldosxBodega_CM.TabIndex = 47
        Me.SaldosxBodega_CM.Text = resources.GetString("SaldosxBodega_CM.Text")
        '
        'Libro_Boletas_Sys
        '
        Me.Libro_Boletas_Sys.Location = New System.Drawing.Point(16, 383)
        Me.Libro_Boletas_Sys.Margin = New System.Windows.Forms.Padding(4)
        Me.Libro_Boletas_Sys.Name = "Libro_Boletas_Sys"
        Me.Libro_Boletas_Sys.Size = New System.Drawing.Size(307, 21)
        Me.Libro_Boletas_Sys.TabIndex = 48
        Me.Libro_Boletas_Sys.Text = resources.GetString("Libro_Boletas_Sys.Text")
        '
        'Libro_Boletas_Resumen_Sys
        '
        Me.Libro_Boletas_Resumen_Sys.Location = New System.Drawing.Point(16, 436)
        Me.Libro_Boletas_Resumen_Sys.Margin = New System.Windows.Forms.Padding(4)
        Me.Libro_Boletas_Resumen_Sys.Name = "Libro_Boletas_Resumen_Sys"
        Me.Libro_Boletas_Resumen_Sys.Size = New System.Drawing.Size(307, 21)
        Me.Libro_Boletas_Resumen_Sys.TabIndex = 49
        Me.Libro_Boletas_Resumen_Sys.Text = resources.GetString("Libro_Boletas_Resumen_Sys.Text")
        '
        'SBO_SP_AROPNFIL_ANALITICO_RUT
        '
        Me.SBO_SP_AROPNFIL_ANALITICO_RUT.Location = New System.Drawing.Point(346, 158)
        Me.SBO_SP_AROPNFIL_ANALITICO_RUT.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_AROPNFIL_ANALITICO_RUT.Name = "SBO_SP_AROPNFIL_ANALITICO_RUT"
        Me.SBO_SP_AROPNFIL_ANALITICO_RUT.Size = New System.Drawing.Size(353, 24)
        Me.SBO_SP_AROPNFIL_ANALITICO_RUT.TabIndex = 50
        Me.SBO_SP_AROPNFIL_ANALITICO_RUT.Text = resources.GetString("SBO_SP_AROPNFIL_ANALITICO_RUT.Text")
        '
        'frmVistas
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1176, 728)
        Me.ControlBox = False
        Me.Controls.Add(Me.SBO_SP_AROPNFIL_ANALITICO_RUT)
        Me.Controls.Add(Me.Libro_Boletas_Resumen_Sys)
        Me.Controls.Add(Me.Libro_Boletas_Sys)
        Me.Controls.Add(Me.SaldosxBodega_CM)
        Me.Controls.Add(Me.SaldosXCopañia_CM)
        Me.Controls.Add(Me.PROC_SQL)
        Me.Controls.Add(Me.Area_trabajo)
        Me.Controls.Add(Me.SBO_SP_ACTUALIZA_BRANCH)
        Me.Controls.Add(Me.RichTextBox1)
        Me.Controls.Add(Me.Balance8)
        Me.Controls.Add(Me.SBO_SP_GLANATRX_CUENTA_MAYOR)
        Me.Controls.Add(Me.SBO_SP_LIBROMAYOR_SISTEMA)
        Me.Controls.Add(Me.SBO_SP_BALANCE_MONEDA_SISTEMA)
        Me.Controls.Add(Me.SBO_SP_BALANCE_MONEDA_LOCAL)
        Me.Controls.Add(Me.Libro_Boletas)
        Me.Controls.Add(Me.SBO_SP_LIBROMAYOR_LOCAL)
        Me.Controls.Add(Me.SBO_SP_AROPNFIL_ANALITICO)
        Me.Controls.Add(Me.SBO_SP_CARGA_SDO_ZCIN1)
        Me.Controls.Add(Me.SBO_SP_DELETE_ZCIN1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.SBO_SP_LIBRO_DIARIO)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.OINM_EXX)
        Me.Controls.Add(Me.CM_Agrupa_Ord_Produc)
        Me.Controls.Add(Me.Ord_Prodxbodega_detalle)
        Me.Controls.Add(Me.Ord_Prodxbodega)
        Me.Controls.Add(Me.Ord_Prod_Correc)
        Me.Controls.Add(Me.SaldosXCompañia)
        Me.Controls.Add(Me.SaldosXBodega)
        Me.Controls.Add(Me.GLANATRX_V1)
        Me.Controls.Add(Me.APOPNFIL_V1)
        Me.Controls.Add(Me.AROPNFIL_V1)
        Me.Controls.Add(Me.Inv_Balance)
        Me.Controls.Add(Me.Kardex)
        Me.Controls.Add(Me.Libro_Boletas_Resumen)
        Me.Controls.Add(Me.Certificados)
        Me.Controls.Add(Me.Analisis)
        Me.Controls.Add(Me.Comprobantes_BALANCE)
        Me.Controls.Add(Me.Comprobantes)
        Me.Controls.Add(Me.Balance8_IFRS)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmVistas"
        Me.Opacity = 0R
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "frmVistas"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Balance8_IFRS As System.Windows.Forms.RichTextBox
    Friend WithEvents Comprobantes As System.Windows.Forms.RichTextBox
    Friend WithEvents Comprobantes_BALANCE As System.Windows.Forms.RichTextBox
    Friend WithEvents Analisis As System.Windows.Forms.RichTextBox
    Friend WithEvents Certificados As System.Windows.Forms.RichTextBox
    Friend WithEvents Libro_Boletas_Resumen As System.Windows.Forms.RichTextBox
    Friend WithEvents Kardex As System.Windows.Forms.RichTextBox
    Friend WithEvents Inv_Balance As System.Windows.Forms.RichTextBox
    Friend WithEvents AROPNFIL_V1 As System.Windows.Forms.RichTextBox
    Friend WithEvents APOPNFIL_V1 As System.Windows.Forms.RichTextBox
    Friend WithEvents GLANATRX_V1 As System.Windows.Forms.RichTextBox
    Friend WithEvents SaldosXBodega As System.Windows.Forms.RichTextBox
    Friend WithEvents SaldosXCompañia As System.Windows.Forms.RichTextBox
    Friend WithEvents Ord_Prod_Correc As System.Windows.Forms.RichTextBox
    Friend WithEvents Ord_Prodxbodega As System.Windows.Forms.RichTextBox
    Friend WithEvents Ord_Prodxbodega_detalle As System.Windows.Forms.RichTextBox
    Friend WithEvents CM_Agrupa_Ord_Produc As System.Windows.Forms.RichTextBox
    Friend WithEvents OINM_EXX As System.Windows.Forms.RichTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SBO_SP_LIBRO_DIARIO As System.Windows.Forms.RichTextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents SBO_SP_DELETE_ZCIN1 As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_CARGA_SDO_ZCIN1 As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_AROPNFIL_ANALITICO As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_LIBROMAYOR_LOCAL As System.Windows.Forms.RichTextBox
    Friend WithEvents Libro_Boletas As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_BALANCE_MONEDA_LOCAL As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_BALANCE_MONEDA_SISTEMA As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_LIBROMAYOR_SISTEMA As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_GLANATRX_CUENTA_MAYOR As System.Windows.Forms.RichTextBox
    Friend WithEvents Balance8 As System.Windows.Forms.RichTextBox
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_ACTUALIZA_BRANCH As System.Windows.Forms.RichTextBox
    Friend WithEvents Area_trabajo As System.Windows.Forms.RichTextBox
    Friend WithEvents PROC_SQL As System.Windows.Forms.RichTextBox
    Friend WithEvents SaldosXCopañia_CM As System.Windows.Forms.RichTextBox
    Friend WithEvents SaldosxBodega_CM As System.Windows.Forms.RichTextBox
    Friend WithEvents Libro_Boletas_Sys As System.Windows.Forms.RichTextBox
    Friend WithEvents Libro_Boletas_Resumen_Sys As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_AROPNFIL_ANALITICO_RUT As System.Windows.Forms.RichTextBox
End Class
