<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVistasHANA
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmVistasHANA))
        Me.Balance8_IFRS = New System.Windows.Forms.RichTextBox()
        Me.Comprobantes = New System.Windows.Forms.RichTextBox()
        Me.Comprobantes_BALANCE = New System.Windows.Forms.RichTextBox()
        Me.Analisis = New System.Windows.Forms.RichTextBox()
        Me.Certificados = New System.Windows.Forms.RichTextBox()
        Me.LIBRO_BOLETAS_Resumen = New System.Windows.Forms.RichTextBox()
        Me.Kardex = New System.Windows.Forms.RichTextBox()
        Me.Inv_Balance = New System.Windows.Forms.RichTextBox()
        Me.AROPNFIL_V1 = New System.Windows.Forms.RichTextBox()
        Me.APOPNFIL_V1 = New System.Windows.Forms.RichTextBox()
        Me.GLANATRX_V1 = New System.Windows.Forms.RichTextBox()
        Me.SaldosXBodega = New System.Windows.Forms.RichTextBox()
        Me.SaldosXCompania = New System.Windows.Forms.RichTextBox()
        Me.Ord_Prod_Correc = New System.Windows.Forms.RichTextBox()
        Me.Ord_Prodxbodega = New System.Windows.Forms.RichTextBox()
        Me.Ord_Prodxbodega_detalle = New System.Windows.Forms.RichTextBox()
        Me.CM_Agrupa_Ord_Produc = New System.Windows.Forms.RichTextBox()
        Me.OINM_EXX_TOP = New System.Windows.Forms.RichTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SBO_SP_LIBRO_DIARIO_NOFUNCIONA = New System.Windows.Forms.RichTextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SBO_SP_DELETE_ZCIN1 = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_CARGA_SDO_ZCIN1 = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_AROPNFIL_ANALITICO = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_LIBROMAYOR_LOCAL = New System.Windows.Forms.RichTextBox()
        Me.LIBRO_BOLETAS = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_BALANCE_MONEDA_LOCAL = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_BALANCE_MONEDA_SISTEMA = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_LIBROMAYOR_SISTEMA = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_GLANATRX_CUENTA_MAYOR = New System.Windows.Forms.RichTextBox()
        Me.EXISTS_PROCEDURE = New System.Windows.Forms.RichTextBox()
        Me.EXISTS_VIEW = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_AROPNFIL_HISTORICO = New System.Windows.Forms.RichTextBox()
        Me.OINM_EXX_ROWNUMBER = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_LIBRO_DIARIO = New System.Windows.Forms.RichTextBox()
        Me.EXISTSTABLE = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_ACTUALIZA_BRANCH = New System.Windows.Forms.RichTextBox()
        Me.PROC_HANA = New System.Windows.Forms.RichTextBox()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.LIBRO_BOLETAS_SYS = New System.Windows.Forms.RichTextBox()
        Me.LIBRO_BOLETAS_RESUMEN_SYS = New System.Windows.Forms.RichTextBox()
        Me.SBO_SP_AROPNFIL_ANALITICO_RUT = New System.Windows.Forms.RichTextBox()
        Me.SuspendLayout()
        '
        'Balance8_IFRS
        '
        Me.Balance8_IFRS.Location = New System.Drawing.Point(16, 39)
        Me.Balance8_IFRS.Margin = New System.Windows.Forms.Padding(4)
        Me.Balance8_IFRS.Name = "Balance8_IFRS"
        Me.Balance8_IFRS.Size = New System.Drawing.Size(463, 24)
        Me.Balance8_IFRS.TabIndex = 0
        Me.Balance8_IFRS.Text = resources.GetString("Balance8_IFRS.Text")
        '
        'Comprobantes
        '
        Me.Comprobantes.Location = New System.Drawing.Point(16, 100)
        Me.Comprobantes.Margin = New System.Windows.Forms.Padding(4)
        Me.Comprobantes.Name = "Comprobantes"
        Me.Comprobantes.Size = New System.Drawing.Size(463, 22)
        Me.Comprobantes.TabIndex = 1
        Me.Comprobantes.Text = resources.GetString("Comprobantes.Text")
        '
        'Comprobantes_BALANCE
        '
        Me.Comprobantes_BALANCE.Location = New System.Drawing.Point(16, 133)
        Me.Comprobantes_BALANCE.Margin = New System.Windows.Forms.Padding(4)
        Me.Comprobantes_BALANCE.Name = "Comprobantes_BALANCE"
        Me.Comprobantes_BALANCE.Size = New System.Drawing.Size(463, 21)
        Me.Comprobantes_BALANCE.TabIndex = 2
        Me.Comprobantes_BALANCE.Text = resources.GetString("Comprobantes_BALANCE.Text")
        '
        'Analisis
        '
        Me.Analisis.Location = New System.Drawing.Point(16, 162)
        Me.Analisis.Margin = New System.Windows.Forms.Padding(4)
        Me.Analisis.Name = "Analisis"
        Me.Analisis.Size = New System.Drawing.Size(463, 21)
        Me.Analisis.TabIndex = 3
        Me.Analisis.Text = resources.GetString("Analisis.Text")
        '
        'Certificados
        '
        Me.Certificados.Location = New System.Drawing.Point(16, 489)
        Me.Certificados.Margin = New System.Windows.Forms.Padding(4)
        Me.Certificados.Name = "Certificados"
        Me.Certificados.Size = New System.Drawing.Size(463, 21)
        Me.Certificados.TabIndex = 4
        Me.Certificados.Text = resources.GetString("Certificados.Text")
        '
        'LIBRO_BOLETAS_Resumen
        '
        Me.LIBRO_BOLETAS_Resumen.Location = New System.Drawing.Point(16, 441)
        Me.LIBRO_BOLETAS_Resumen.Margin = New System.Windows.Forms.Padding(4)
        Me.LIBRO_BOLETAS_Resumen.Name = "LIBRO_BOLETAS_Resumen"
        Me.LIBRO_BOLETAS_Resumen.Size = New System.Drawing.Size(463, 21)
        Me.LIBRO_BOLETAS_Resumen.TabIndex = 5
        Me.LIBRO_BOLETAS_Resumen.Text = resources.GetString("LIBRO_BOLETAS_Resumen.Text")
        '
        'Kardex
        '
        Me.Kardex.Location = New System.Drawing.Point(16, 368)
        Me.Kardex.Margin = New System.Windows.Forms.Padding(4)
        Me.Kardex.Name = "Kardex"
        Me.Kardex.Size = New System.Drawing.Size(463, 21)
        Me.Kardex.TabIndex = 6
        Me.Kardex.Text = resources.GetString("Kardex.Text")
        '
        'Inv_Balance
        '
        Me.Inv_Balance.Location = New System.Drawing.Point(16, 192)
        Me.Inv_Balance.Margin = New System.Windows.Forms.Padding(4)
        Me.Inv_Balance.Name = "Inv_Balance"
        Me.Inv_Balance.Size = New System.Drawing.Size(463, 21)
        Me.Inv_Balance.TabIndex = 7
        Me.Inv_Balance.Text = resources.GetString("Inv_Balance.Text")
        '
        'AROPNFIL_V1
        '
        Me.AROPNFIL_V1.Location = New System.Drawing.Point(16, 222)
        Me.AROPNFIL_V1.Margin = New System.Windows.Forms.Padding(4)
        Me.AROPNFIL_V1.Name = "AROPNFIL_V1"
        Me.AROPNFIL_V1.Size = New System.Drawing.Size(463, 21)
        Me.AROPNFIL_V1.TabIndex = 8
        Me.AROPNFIL_V1.Text = resources.GetString("AROPNFIL_V1.Text")
        '
        'APOPNFIL_V1
        '
        Me.APOPNFIL_V1.Location = New System.Drawing.Point(16, 251)
        Me.APOPNFIL_V1.Margin = New System.Windows.Forms.Padding(4)
        Me.APOPNFIL_V1.Name = "APOPNFIL_V1"
        Me.APOPNFIL_V1.Size = New System.Drawing.Size(463, 21)
        Me.APOPNFIL_V1.TabIndex = 9
        Me.APOPNFIL_V1.Text = resources.GetString("APOPNFIL_V1.Text")
        '
        'GLANATRX_V1
        '
        Me.GLANATRX_V1.Location = New System.Drawing.Point(16, 281)
        Me.GLANATRX_V1.Margin = New System.Windows.Forms.Padding(4)
        Me.GLANATRX_V1.Name = "GLANATRX_V1"
        Me.GLANATRX_V1.Size = New System.Drawing.Size(463, 21)
        Me.GLANATRX_V1.TabIndex = 10
        Me.GLANATRX_V1.Text = resources.GetString("GLANATRX_V1.Text")
        '
        'SaldosXBodega
        '
        Me.SaldosXBodega.Location = New System.Drawing.Point(16, 338)
        Me.SaldosXBodega.Margin = New System.Windows.Forms.Padding(4)
        Me.SaldosXBodega.Name = "SaldosXBodega"
        Me.SaldosXBodega.Size = New System.Drawing.Size(463, 21)
        Me.SaldosXBodega.TabIndex = 11
        Me.SaldosXBodega.Text = resources.GetString("SaldosXBodega.Text")
        '
        'SaldosXCompania
        '
        Me.SaldosXCompania.Location = New System.Drawing.Point(16, 309)
        Me.SaldosXCompania.Margin = New System.Windows.Forms.Padding(4)
        Me.SaldosXCompania.Name = "SaldosXCompania"
        Me.SaldosXCompania.Size = New System.Drawing.Size(463, 21)
        Me.SaldosXCompania.TabIndex = 12
        Me.SaldosXCompania.Text = resources.GetString("SaldosXCompania.Text")
        '
        'Ord_Prod_Correc
        '
        Me.Ord_Prod_Correc.Location = New System.Drawing.Point(16, 518)
        Me.Ord_Prod_Correc.Margin = New System.Windows.Forms.Padding(4)
        Me.Ord_Prod_Correc.Name = "Ord_Prod_Correc"
        Me.Ord_Prod_Correc.Size = New System.Drawing.Size(463, 21)
        Me.Ord_Prod_Correc.TabIndex = 13
        Me.Ord_Prod_Correc.Text = resources.GetString("Ord_Prod_Correc.Text")
        '
        'Ord_Prodxbodega
        '
        Me.Ord_Prodxbodega.Location = New System.Drawing.Point(16, 546)
        Me.Ord_Prodxbodega.Margin = New System.Windows.Forms.Padding(4)
        Me.Ord_Prodxbodega.Name = "Ord_Prodxbodega"
        Me.Ord_Prodxbodega.Size = New System.Drawing.Size(463, 21)
        Me.Ord_Prodxbodega.TabIndex = 14
        Me.Ord_Prodxbodega.Text = resources.GetString("Ord_Prodxbodega.Text")
        '
        'Ord_Prodxbodega_detalle
        '
        Me.Ord_Prodxbodega_detalle.Location = New System.Drawing.Point(16, 578)
        Me.Ord_Prodxbodega_detalle.Margin = New System.Windows.Forms.Padding(4)
        Me.Ord_Prodxbodega_detalle.Name = "Ord_Prodxbodega_detalle"
        Me.Ord_Prodxbodega_detalle.Size = New System.Drawing.Size(463, 21)
        Me.Ord_Prodxbodega_detalle.TabIndex = 15
        Me.Ord_Prodxbodega_detalle.Text = resources.GetString("Ord_Prodxbodega_detalle.Text")
        '
        'CM_Agrupa_Ord_Produc
        '
        Me.CM_Agrupa_Ord_Produc.Location = New System.Drawing.Point(16, 607)
        Me.CM_Agrupa_Ord_Produc.Margin = New System.Windows.Forms.Padding(4)
        Me.CM_Agrupa_Ord_Produc.Name = "CM_Agrupa_Ord_Produc"
        Me.CM_Agrupa_Ord_Produc.Size = New System.Drawing.Size(463, 21)
        Me.CM_Agrupa_Ord_Produc.TabIndex = 16
        Me.CM_Agrupa_Ord_Produc.Text = "Create  View  ""BASEDATO"".""CM_AGRUPA_ORD_PRODUC"" as " & Global.Microsoft.VisualBasic.ChrW(10) & "SELECT " & Global.Microsoft.VisualBasic.ChrW(10) & """U_N_Rcp_No"", " & Global.Microsoft.VisualBasic.ChrW(10) & """U_Year"", " & Global.Microsoft.VisualBasic.ChrW(10) & """U_Origin""  " & Global.Microsoft.VisualBasic.ChrW(10) & "FROM ""BASEDATO"".""@ZCIN1"" " & Global.Microsoft.VisualBasic.ChrW(10) & "GROUP BY ""U_N_Rcp_No"", ""U_Year"",""U_Orig" &
    "in"" " & Global.Microsoft.VisualBasic.ChrW(10) & "HAVING (""U_Origin"" = 'P') "
        '
        'OINM_EXX_TOP
        '
        Me.OINM_EXX_TOP.Location = New System.Drawing.Point(16, 638)
        Me.OINM_EXX_TOP.Margin = New System.Windows.Forms.Padding(4)
        Me.OINM_EXX_TOP.Name = "OINM_EXX_TOP"
        Me.OINM_EXX_TOP.Size = New System.Drawing.Size(463, 21)
        Me.OINM_EXX_TOP.TabIndex = 17
        Me.OINM_EXX_TOP.Text = resources.GetString("OINM_EXX_TOP.Text")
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
        'SBO_SP_LIBRO_DIARIO_NOFUNCIONA
        '
        Me.SBO_SP_LIBRO_DIARIO_NOFUNCIONA.Location = New System.Drawing.Point(529, 39)
        Me.SBO_SP_LIBRO_DIARIO_NOFUNCIONA.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_LIBRO_DIARIO_NOFUNCIONA.Name = "SBO_SP_LIBRO_DIARIO_NOFUNCIONA"
        Me.SBO_SP_LIBRO_DIARIO_NOFUNCIONA.Size = New System.Drawing.Size(580, 24)
        Me.SBO_SP_LIBRO_DIARIO_NOFUNCIONA.TabIndex = 19
        Me.SBO_SP_LIBRO_DIARIO_NOFUNCIONA.Text = resources.GetString("SBO_SP_LIBRO_DIARIO_NOFUNCIONA.Text")
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(521, 11)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(322, 25)
        Me.Label2.TabIndex = 20
        Me.Label2.Text = "Procedimientos Almacenados"
        '
        'SBO_SP_DELETE_ZCIN1
        '
        Me.SBO_SP_DELETE_ZCIN1.Location = New System.Drawing.Point(529, 100)
        Me.SBO_SP_DELETE_ZCIN1.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_DELETE_ZCIN1.Name = "SBO_SP_DELETE_ZCIN1"
        Me.SBO_SP_DELETE_ZCIN1.Size = New System.Drawing.Size(580, 24)
        Me.SBO_SP_DELETE_ZCIN1.TabIndex = 21
        Me.SBO_SP_DELETE_ZCIN1.Text = resources.GetString("SBO_SP_DELETE_ZCIN1.Text")
        '
        'SBO_SP_CARGA_SDO_ZCIN1
        '
        Me.SBO_SP_CARGA_SDO_ZCIN1.Location = New System.Drawing.Point(529, 130)
        Me.SBO_SP_CARGA_SDO_ZCIN1.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_CARGA_SDO_ZCIN1.Name = "SBO_SP_CARGA_SDO_ZCIN1"
        Me.SBO_SP_CARGA_SDO_ZCIN1.Size = New System.Drawing.Size(580, 24)
        Me.SBO_SP_CARGA_SDO_ZCIN1.TabIndex = 22
        Me.SBO_SP_CARGA_SDO_ZCIN1.Text = resources.GetString("SBO_SP_CARGA_SDO_ZCIN1.Text")
        '
        'SBO_SP_AROPNFIL_ANALITICO
        '
        Me.SBO_SP_AROPNFIL_ANALITICO.Location = New System.Drawing.Point(529, 160)
        Me.SBO_SP_AROPNFIL_ANALITICO.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_AROPNFIL_ANALITICO.Name = "SBO_SP_AROPNFIL_ANALITICO"
        Me.SBO_SP_AROPNFIL_ANALITICO.Size = New System.Drawing.Size(580, 24)
        Me.SBO_SP_AROPNFIL_ANALITICO.TabIndex = 23
        Me.SBO_SP_AROPNFIL_ANALITICO.Text = resources.GetString("SBO_SP_AROPNFIL_ANALITICO.Text")
        '
        'SBO_SP_LIBROMAYOR_LOCAL
        '
        Me.SBO_SP_LIBROMAYOR_LOCAL.Location = New System.Drawing.Point(529, 222)
        Me.SBO_SP_LIBROMAYOR_LOCAL.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_LIBROMAYOR_LOCAL.Name = "SBO_SP_LIBROMAYOR_LOCAL"
        Me.SBO_SP_LIBROMAYOR_LOCAL.Size = New System.Drawing.Size(580, 24)
        Me.SBO_SP_LIBROMAYOR_LOCAL.TabIndex = 24
        Me.SBO_SP_LIBROMAYOR_LOCAL.Text = resources.GetString("SBO_SP_LIBROMAYOR_LOCAL.Text")
        '
        'LIBRO_BOLETAS
        '
        Me.LIBRO_BOLETAS.Location = New System.Drawing.Point(16, 393)
        Me.LIBRO_BOLETAS.Margin = New System.Windows.Forms.Padding(4)
        Me.LIBRO_BOLETAS.Name = "LIBRO_BOLETAS"
        Me.LIBRO_BOLETAS.Size = New System.Drawing.Size(463, 21)
        Me.LIBRO_BOLETAS.TabIndex = 25
        Me.LIBRO_BOLETAS.Text = resources.GetString("LIBRO_BOLETAS.Text")
        '
        'SBO_SP_BALANCE_MONEDA_LOCAL
        '
        Me.SBO_SP_BALANCE_MONEDA_LOCAL.Location = New System.Drawing.Point(529, 280)
        Me.SBO_SP_BALANCE_MONEDA_LOCAL.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_BALANCE_MONEDA_LOCAL.Name = "SBO_SP_BALANCE_MONEDA_LOCAL"
        Me.SBO_SP_BALANCE_MONEDA_LOCAL.Size = New System.Drawing.Size(583, 24)
        Me.SBO_SP_BALANCE_MONEDA_LOCAL.TabIndex = 26
        Me.SBO_SP_BALANCE_MONEDA_LOCAL.Text = resources.GetString("SBO_SP_BALANCE_MONEDA_LOCAL.Text")
        '
        'SBO_SP_BALANCE_MONEDA_SISTEMA
        '
        Me.SBO_SP_BALANCE_MONEDA_SISTEMA.Location = New System.Drawing.Point(529, 309)
        Me.SBO_SP_BALANCE_MONEDA_SISTEMA.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_BALANCE_MONEDA_SISTEMA.Name = "SBO_SP_BALANCE_MONEDA_SISTEMA"
        Me.SBO_SP_BALANCE_MONEDA_SISTEMA.Size = New System.Drawing.Size(583, 24)
        Me.SBO_SP_BALANCE_MONEDA_SISTEMA.TabIndex = 27
        Me.SBO_SP_BALANCE_MONEDA_SISTEMA.Text = resources.GetString("SBO_SP_BALANCE_MONEDA_SISTEMA.Text")
        '
        'SBO_SP_LIBROMAYOR_SISTEMA
        '
        Me.SBO_SP_LIBROMAYOR_SISTEMA.Location = New System.Drawing.Point(529, 250)
        Me.SBO_SP_LIBROMAYOR_SISTEMA.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_LIBROMAYOR_SISTEMA.Name = "SBO_SP_LIBROMAYOR_SISTEMA"
        Me.SBO_SP_LIBROMAYOR_SISTEMA.Size = New System.Drawing.Size(580, 24)
        Me.SBO_SP_LIBROMAYOR_SISTEMA.TabIndex = 28
        Me.SBO_SP_LIBROMAYOR_SISTEMA.Text = resources.GetString("SBO_SP_LIBROMAYOR_SISTEMA.Text")
        '
        'SBO_SP_GLANATRX_CUENTA_MAYOR
        '
        Me.SBO_SP_GLANATRX_CUENTA_MAYOR.Location = New System.Drawing.Point(529, 341)
        Me.SBO_SP_GLANATRX_CUENTA_MAYOR.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_GLANATRX_CUENTA_MAYOR.Name = "SBO_SP_GLANATRX_CUENTA_MAYOR"
        Me.SBO_SP_GLANATRX_CUENTA_MAYOR.Size = New System.Drawing.Size(583, 24)
        Me.SBO_SP_GLANATRX_CUENTA_MAYOR.TabIndex = 29
        Me.SBO_SP_GLANATRX_CUENTA_MAYOR.Text = resources.GetString("SBO_SP_GLANATRX_CUENTA_MAYOR.Text")
        '
        'EXISTS_PROCEDURE
        '
        Me.EXISTS_PROCEDURE.Location = New System.Drawing.Point(527, 461)
        Me.EXISTS_PROCEDURE.Margin = New System.Windows.Forms.Padding(4)
        Me.EXISTS_PROCEDURE.Name = "EXISTS_PROCEDURE"
        Me.EXISTS_PROCEDURE.Size = New System.Drawing.Size(583, 21)
        Me.EXISTS_PROCEDURE.TabIndex = 32
        Me.EXISTS_PROCEDURE.Text = resources.GetString("EXISTS_PROCEDURE.Text")
        '
        'EXISTS_VIEW
        '
        Me.EXISTS_VIEW.Location = New System.Drawing.Point(527, 483)
        Me.EXISTS_VIEW.Margin = New System.Windows.Forms.Padding(4)
        Me.EXISTS_VIEW.Name = "EXISTS_VIEW"
        Me.EXISTS_VIEW.Size = New System.Drawing.Size(583, 21)
        Me.EXISTS_VIEW.TabIndex = 35
        Me.EXISTS_VIEW.Text = resources.GetString("EXISTS_VIEW.Text")
        '
        'SBO_SP_AROPNFIL_HISTORICO
        '
        Me.SBO_SP_AROPNFIL_HISTORICO.Location = New System.Drawing.Point(527, 373)
        Me.SBO_SP_AROPNFIL_HISTORICO.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_AROPNFIL_HISTORICO.Name = "SBO_SP_AROPNFIL_HISTORICO"
        Me.SBO_SP_AROPNFIL_HISTORICO.Size = New System.Drawing.Size(585, 24)
        Me.SBO_SP_AROPNFIL_HISTORICO.TabIndex = 36
        Me.SBO_SP_AROPNFIL_HISTORICO.Text = resources.GetString("SBO_SP_AROPNFIL_HISTORICO.Text")
        '
        'OINM_EXX_ROWNUMBER
        '
        Me.OINM_EXX_ROWNUMBER.Location = New System.Drawing.Point(529, 538)
        Me.OINM_EXX_ROWNUMBER.Margin = New System.Windows.Forms.Padding(4)
        Me.OINM_EXX_ROWNUMBER.Name = "OINM_EXX_ROWNUMBER"
        Me.OINM_EXX_ROWNUMBER.Size = New System.Drawing.Size(580, 21)
        Me.OINM_EXX_ROWNUMBER.TabIndex = 37
        Me.OINM_EXX_ROWNUMBER.Text = resources.GetString("OINM_EXX_ROWNUMBER.Text")
        '
        'SBO_SP_LIBRO_DIARIO
        '
        Me.SBO_SP_LIBRO_DIARIO.Location = New System.Drawing.Point(529, 71)
        Me.SBO_SP_LIBRO_DIARIO.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_LIBRO_DIARIO.Name = "SBO_SP_LIBRO_DIARIO"
        Me.SBO_SP_LIBRO_DIARIO.Size = New System.Drawing.Size(580, 24)
        Me.SBO_SP_LIBRO_DIARIO.TabIndex = 38
        Me.SBO_SP_LIBRO_DIARIO.Text = resources.GetString("SBO_SP_LIBRO_DIARIO.Text")
        '
        'EXISTSTABLE
        '
        Me.EXISTSTABLE.Location = New System.Drawing.Point(527, 512)
        Me.EXISTSTABLE.Margin = New System.Windows.Forms.Padding(4)
        Me.EXISTSTABLE.Name = "EXISTSTABLE"
        Me.EXISTSTABLE.Size = New System.Drawing.Size(583, 21)
        Me.EXISTSTABLE.TabIndex = 40
        Me.EXISTSTABLE.Text = resources.GetString("EXISTSTABLE.Text")
        '
        'SBO_SP_ACTUALIZA_BRANCH
        '
        Me.SBO_SP_ACTUALIZA_BRANCH.Location = New System.Drawing.Point(528, 401)
        Me.SBO_SP_ACTUALIZA_BRANCH.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_ACTUALIZA_BRANCH.Name = "SBO_SP_ACTUALIZA_BRANCH"
        Me.SBO_SP_ACTUALIZA_BRANCH.Size = New System.Drawing.Size(583, 21)
        Me.SBO_SP_ACTUALIZA_BRANCH.TabIndex = 41
        Me.SBO_SP_ACTUALIZA_BRANCH.Text = resources.GetString("SBO_SP_ACTUALIZA_BRANCH.Text")
        '
        'PROC_HANA
        '
        Me.PROC_HANA.Location = New System.Drawing.Point(527, 431)
        Me.PROC_HANA.Margin = New System.Windows.Forms.Padding(4)
        Me.PROC_HANA.Name = "PROC_HANA"
        Me.PROC_HANA.Size = New System.Drawing.Size(583, 21)
        Me.PROC_HANA.TabIndex = 42
        Me.PROC_HANA.Text = " CREATE PROCEDURE ""BASEDATO"".SP_PROCEDIMIENTO_HANA (wsvar nclob) AS" & Global.Microsoft.VisualBasic.ChrW(10) & "BEGIN" & Global.Microsoft.VisualBasic.ChrW(10) & "    " &
    "    exec :wsvar ;" & Global.Microsoft.VisualBasic.ChrW(10) & "END;" & Global.Microsoft.VisualBasic.ChrW(10) & " "
        '
        'RichTextBox1
        '
        Me.RichTextBox1.Location = New System.Drawing.Point(527, 568)
        Me.RichTextBox1.Margin = New System.Windows.Forms.Padding(4)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.Size = New System.Drawing.Size(583, 21)
        Me.RichTextBox1.TabIndex = 43
        Me.RichTextBox1.Text = resources.GetString("RichTextBox1.Text")
        '
        'LIBRO_BOLETAS_SYS
        '
        Me.LIBRO_BOLETAS_SYS.Location = New System.Drawing.Point(16, 415)
        Me.LIBRO_BOLETAS_SYS.Margin = New System.Windows.Forms.Padding(4)
        Me.LIBRO_BOLETAS_SYS.Name = "LIBRO_BOLETAS_SYS"
        Me.LIBRO_BOLETAS_SYS.Size = New System.Drawing.Size(463, 21)
        Me.LIBRO_BOLETAS_SYS.TabIndex = 44
        Me.LIBRO_BOLETAS_SYS.Text = resources.GetString("LIBRO_BOLETAS_SYS.Text")
        '
        'LIBRO_BOLETAS_RESUMEN_SYS
        '
        Me.LIBRO_BOLETAS_RESUMEN_SYS.Location = New System.Drawing.Point(16, 462)
        Me.LIBRO_BOLETAS_RESUMEN_SYS.Margin = New System.Windows.Forms.Padding(4)
        Me.LIBRO_BOLETAS_RESUMEN_SYS.Name = "LIBRO_BOLETAS_RESUMEN_SYS"
        Me.LIBRO_BOLETAS_RESUMEN_SYS.Size = New System.Drawing.Size(463, 21)
        Me.LIBRO_BOLETAS_RESUMEN_SYS.TabIndex = 45
        Me.LIBRO_BOLETAS_RESUMEN_SYS.Text = resources.GetString("LIBRO_BOLETAS_RESUMEN_SYS.Text")
        '
        'SBO_SP_AROPNFIL_ANALITICO_RUT
        '
        Me.SBO_SP_AROPNFIL_ANALITICO_RUT.Location = New System.Drawing.Point(526, 192)
        Me.SBO_SP_AROPNFIL_ANALITICO_RUT.Margin = New System.Windows.Forms.Padding(4)
        Me.SBO_SP_AROPNFIL_ANALITICO_RUT.Name = "SBO_SP_AROPNFIL_ANALITICO_RUT"
        Me.SBO_SP_AROPNFIL_ANALITICO_RUT.Size = New System.Drawing.Size(583, 24)
        Me.SBO_SP_AROPNFIL_ANALITICO_RUT.TabIndex = 46
        Me.SBO_SP_AROPNFIL_ANALITICO_RUT.Text = resources.GetString("SBO_SP_AROPNFIL_ANALITICO_RUT.Text")
        '
        'frmVistasHANA
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1277, 728)
        Me.ControlBox = False
        Me.Controls.Add(Me.SBO_SP_AROPNFIL_ANALITICO_RUT)
        Me.Controls.Add(Me.LIBRO_BOLETAS_RESUMEN_SYS)
        Me.Controls.Add(Me.LIBRO_BOLETAS_SYS)
        Me.Controls.Add(Me.RichTextBox1)
        Me.Controls.Add(Me.PROC_HANA)
        Me.Controls.Add(Me.SBO_SP_ACTUALIZA_BRANCH)
        Me.Controls.Add(Me.EXISTSTABLE)
        Me.Controls.Add(Me.SBO_SP_LIBRO_DIARIO)
        Me.Controls.Add(Me.OINM_EXX_ROWNUMBER)
        Me.Controls.Add(Me.SBO_SP_AROPNFIL_HISTORICO)
        Me.Controls.Add(Me.EXISTS_VIEW)
        Me.Controls.Add(Me.EXISTS_PROCEDURE)
        Me.Controls.Add(Me.SBO_SP_GLANATRX_CUENTA_MAYOR)
        Me.Controls.Add(Me.SBO_SP_LIBROMAYOR_SISTEMA)
        Me.Controls.Add(Me.SBO_SP_BALANCE_MONEDA_SISTEMA)
        Me.Controls.Add(Me.SBO_SP_BALANCE_MONEDA_LOCAL)
        Me.Controls.Add(Me.LIBRO_BOLETAS)
        Me.Controls.Add(Me.SBO_SP_LIBROMAYOR_LOCAL)
        Me.Controls.Add(Me.SBO_SP_AROPNFIL_ANALITICO)
        Me.Controls.Add(Me.SBO_SP_CARGA_SDO_ZCIN1)
        Me.Controls.Add(Me.SBO_SP_DELETE_ZCIN1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.SBO_SP_LIBRO_DIARIO_NOFUNCIONA)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.OINM_EXX_TOP)
        Me.Controls.Add(Me.CM_Agrupa_Ord_Produc)
        Me.Controls.Add(Me.Ord_Prodxbodega_detalle)
        Me.Controls.Add(Me.Ord_Prodxbodega)
        Me.Controls.Add(Me.Ord_Prod_Correc)
        Me.Controls.Add(Me.SaldosXCompania)
        Me.Controls.Add(Me.SaldosXBodega)
        Me.Controls.Add(Me.GLANATRX_V1)
        Me.Controls.Add(Me.APOPNFIL_V1)
        Me.Controls.Add(Me.AROPNFIL_V1)
        Me.Controls.Add(Me.Inv_Balance)
        Me.Controls.Add(Me.Kardex)
        Me.Controls.Add(Me.LIBRO_BOLETAS_Resumen)
        Me.Controls.Add(Me.Certificados)
        Me.Controls.Add(Me.Analisis)
        Me.Controls.Add(Me.Comprobantes_BALANCE)
        Me.Controls.Add(Me.Comprobantes)
        Me.Controls.Add(Me.Balance8_IFRS)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmVistasHANA"
        Me.Opacity = 0R
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "frmVistasHANA"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Balance8_IFRS As System.Windows.Forms.RichTextBox
    Friend WithEvents Comprobantes As System.Windows.Forms.RichTextBox
    Friend WithEvents Comprobantes_BALANCE As System.Windows.Forms.RichTextBox
    Friend WithEvents Analisis As System.Windows.Forms.RichTextBox
    Friend WithEvents Certificados As System.Windows.Forms.RichTextBox
    Friend WithEvents LIBRO_BOLETAS_Resumen As System.Windows.Forms.RichTextBox
    Friend WithEvents Kardex As System.Windows.Forms.RichTextBox
    Friend WithEvents Inv_Balance As System.Windows.Forms.RichTextBox
    Friend WithEvents AROPNFIL_V1 As System.Windows.Forms.RichTextBox
    Friend WithEvents APOPNFIL_V1 As System.Windows.Forms.RichTextBox
    Friend WithEvents GLANATRX_V1 As System.Windows.Forms.RichTextBox
    Friend WithEvents SaldosXBodega As System.Windows.Forms.RichTextBox
    Friend WithEvents SaldosXCompania As System.Windows.Forms.RichTextBox
    Friend WithEvents Ord_Prod_Correc As System.Windows.Forms.RichTextBox
    Friend WithEvents Ord_Prodxbodega As System.Windows.Forms.RichTextBox
    Friend WithEvents Ord_Prodxbodega_detalle As System.Windows.Forms.RichTextBox
    Friend WithEvents CM_Agrupa_Ord_Produc As System.Windows.Forms.RichTextBox
    Friend WithEvents OINM_EXX_TOP As System.Windows.Forms.RichTextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents SBO_SP_LIBRO_DIARIO_NOFUNCIONA As System.Windows.Forms.RichTextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents SBO_SP_DELETE_ZCIN1 As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_CARGA_SDO_ZCIN1 As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_AROPNFIL_ANALITICO As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_LIBROMAYOR_LOCAL As System.Windows.Forms.RichTextBox
    Friend WithEvents LIBRO_BOLETAS As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_BALANCE_MONEDA_LOCAL As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_BALANCE_MONEDA_SISTEMA As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_LIBROMAYOR_SISTEMA As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_GLANATRX_CUENTA_MAYOR As System.Windows.Forms.RichTextBox
    Friend WithEvents EXISTS_PROCEDURE As System.Windows.Forms.RichTextBox
    Friend WithEvents EXISTS_VIEW As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_AROPNFIL_HISTORICO As System.Windows.Forms.RichTextBox
    Friend WithEvents OINM_EXX_ROWNUMBER As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_LIBRO_DIARIO As System.Windows.Forms.RichTextBox
    Friend WithEvents EXISTSTABLE As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_ACTUALIZA_BRANCH As System.Windows.Forms.RichTextBox
    Friend WithEvents PROC_HANA As System.Windows.Forms.RichTextBox
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents LIBRO_BOLETAS_SYS As System.Windows.Forms.RichTextBox
    Friend WithEvents LIBRO_BOLETAS_RESUMEN_SYS As System.Windows.Forms.RichTextBox
    Friend WithEvents SBO_SP_AROPNFIL_ANALITICO_RUT As System.Windows.Forms.RichTextBox
End Class
