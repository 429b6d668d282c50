''' <summary>
''' Runs one report job without ever showing a visible window: the constructor keeps the Report
''' request and creates a fresh OBJSREPORTS object, and the Load handler does all the work. Load
''' first refuses to run when no printer is installed. It then reads the request's text fields by
''' report type code into local variables, replacing empty strings with defaults. Next it pulls the
''' generated DataTables from the request, turns the "Y" text flags into Booleans, and dispatches on
''' the same type code to one OBJSREPORTS print method. The form closes itself at the end of Load,
''' so constructing and showing it is the whole call sequence.
''' </summary>
Public Class frmReport

    ''' <summary>
    ''' The request whose fields and tables drive Load; set once by the constructor and only read
    ''' afterwards.
    ''' </summary>
    Dim oReport As Report
    ''' <summary>
    ''' Shared by every frmReport instance, so each constructor replaces the object for all of them;
    ''' several dispatch branches in Load set it to Nothing after printing, and the next constructor
    ''' recreates it.
    ''' </summary>
    Shared OBJREPORT As OBJSREPORTS
    Private WithEvents PD As Printing.PrintDocument

    ''' <summary>
    ''' Stores the request and builds a new OBJSREPORTS before Load runs, so Load always calls
    ''' through OBJREPORT on a fresh object even if an earlier form released it.
    ''' </summary>
    Public Sub New(_Report As Report)
        MyBase.New
        ' Llamada necesaria para el Diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        oReport = _Report
        OBJREPORT = New OBJSREPORTS
    End Sub

    ''' <summary>
    ''' Runs when the form is shown and does the whole job in three stages: read the request fields
    ''' per type code, fetch the data tables, then dispatch to a print method; every path ends by
    ''' closing the form.
    ''' </summary>
    Private Sub frmReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' With no installed printer the job stops here and the form closes before any field is
        ' read, so nothing is printed or exported.
        If Printing.PrinterSettings.InstalledPrinters.Count = 0 Then
            MessageBox.Show("ERROR, NO EXISTEN IMPRESORAS INSTALADAS.....PROCESO ABORTADO")
            Me.Close()
        Else
            ' Fully transparent, so the form stays invisible while the print routines run and only
            ' their own output or dialogs appear.
            Me.Opacity = 0.0

            Dim dts As DataSet = New DataSet
            Dim dt0 As DataTable = New DataTable
            Dim dttSaldo As DataTable = New DataTable

            Dim ltipo As String = oReport.ltipo
            ' Each report type fills only the variables it needs; the rest keep their defaults
            ' (Nothing for strings, False for Booleans, 0 for integers), and that is what later
            ' flag tests and calls receive for those types.
            Dim lexcelflag, lempresa, lborrador, lboleta, ltitulo1, ltitulo2, ltitulo3, llbodega As String
            Dim lfechaini, lCostoPorBodega As String
            Dim lPantalla, lGeneraCert, lDropTabla, lborrada, lconcorrec As Boolean
            Dim lsucursal, lconcorreccion As String
            Dim ldesde, lhasta, lrut, lname, ldir, lcom, lciu, lgiro, lrep, ltit, lpan, lrec As String
            Dim lfecha, lgen, lpor, ltiposoc As String
            Dim lano, lrute, lrutr As String
            Dim lIcono As Icon
            Dim lDecimales As Integer
            Dim IVAant, IVAPost As String
            Dim TipoInf As String
            Dim lMoneda As String
            Dim lVersionBD, lLibroxMoneda As String

            Dim lgeneral_depreciacion As String
            Dim lCorxbodega As Boolean
            ' Constant True used as the comparison value in the KAR and COR branches below.
            Dim lVerdadero As Boolean = True

            ' First pass: copy the request's text fields for this type code, one IIf per field,
            ' substituting a default when the field is an empty string. For example an empty
            ' excelflag becomes "N" and an empty borrador becomes "Y", so by default output does
            ' not go to Excel and the historic flag is on. A type code with no case here leaves
            ' all locals at their defaults.
            Select Case ltipo

                ' Accounting books and tax forms share one field set: Excel flag, company,
                ' historic flag, receipt flag, three title lines, report subtype, decimal count
                ' and currency.
                Case "BOL", "VTA", "COM", "F29", "H62", "HON", "DIA", "NUL", "BA4", "BA8", "VXB", "BXB", "MAY", "3323"

                    'cuerpo del informe
                    lexcelflag = IIf(oReport.excelflag = String.Empty, "N", oReport.excelflag)
                    lempresa = IIf(oReport.empresa = String.Empty, " ", oReport.empresa)
                    lborrador = IIf(oReport.borrador = String.Empty, "Y", oReport.borrador)
                    lboleta = IIf(oReport.boleta = String.Empty, "N", oReport.boleta)
                    ltitulo1 = IIf(oReport.titulo1 = String.Empty, " ", oReport.titulo1)
                    ltitulo2 = IIf(oReport.titulo2 = String.Empty, " ", oReport.titulo2)
                    ltitulo3 = IIf(oReport.titulo3 = String.Empty, " ", oReport.titulo3)

                    TipoInf = IIf(oReport.tipo_inf = String.Empty, " ", oReport.tipo_inf)
                    ' nro_dec is copied without a default, so a request with zero decimals passes
                    ' zero on.
                    lDecimales = oReport.nro_dec
                    lMoneda = IIf(oReport.Moneda = String.Empty, " ", oReport.Moneda)

                    ' Type 3323 also reads a depreciation selector, defaulting to "4"; only with
                    ' that value are the two IVA text fields read, each defaulting to "0".
                    If ltipo = "3323" Then

                        lgeneral_depreciacion = IIf(oReport.TipoInf = String.Empty, "4", oReport.TipoInf) '<----- PARA QUE TOME SOLO LAS CUENTA DE IMPUESTOS

                        If lgeneral_depreciacion = "4" Then
                            IVAant = IIf(oReport.IVAant = String.Empty, "0", oReport.IVAant)
                            IVAPost = IIf(oReport.IVAPost = String.Empty, "0", oReport.IVAPost)
                        End If
                    End If

                ' Kardex reads the common titles plus the warehouse, the start date and the
                ' per-warehouse cost switch.
                Case "KAR"

                    'cuerpo del informe
                    lexcelflag = IIf(oReport.excelflag = String.Empty, "N", oReport.excelflag)
                    lempresa = IIf(oReport.empresa = String.Empty, " ", oReport.empresa)
                    lborrador = IIf(oReport.borrador = String.Empty, "Y", oReport.borrador)
                    ltitulo1 = IIf(oReport.titulo1 = String.Empty, " ", oReport.titulo1)
                    ltitulo2 = IIf(oReport.titulo2 = String.Empty, " ", oReport.titulo2)
                    ltitulo3 = IIf(oReport.titulo3 = String.Empty, " ", oReport.titulo3)
                    llbodega = IIf(oReport.lbodega = String.Empty, " ", oReport.lbodega)
                    lfechaini = IIf(oReport.fechaini = String.Empty, " ", oReport.fechaini)
                    lCostoPorBodega = IIf(oReport.CostoPorBodega = String.Empty, " ", oReport.CostoPorBodega)

                    ' Only the exact text "Y" selects per-warehouse costing; the default " " and
                    ' any other value give False, which later picks the per-article Kardex.
                    If lCostoPorBodega = "Y" Then
                        lCorxbodega = True
                    Else
                        lCorxbodega = False
                    End If

                ' Folio printing reads a desde..hasta range, both ends defaulting to "1", plus the
                ' header identity fields; it reads no Excel or historic flag, so those stay unset
                ' for this type.
                Case "FOL"

                    ldesde = IIf(oReport.desde = String.Empty, "1", oReport.desde)
                    lhasta = IIf(oReport.hasta = String.Empty, "1", oReport.hasta)
                    lrut = IIf(oReport.rut = String.Empty, " ", oReport.rut)
                    lname = IIf(oReport.name = String.Empty, " ", oReport.name)
                    ldir = IIf(oReport.dir = String.Empty, " ", oReport.dir)
                    lcom = IIf(oReport.com = String.Empty, " ", oReport.com)
                    lciu = IIf(oReport.ciu = String.Empty, " ", oReport.ciu)
                    lgiro = IIf(oReport.giro = String.Empty, " ", oReport.giro)
                    lrep = IIf(oReport.rep = String.Empty, " ", oReport.rep)
                    ltit = IIf(oReport.tit = String.Empty, " ", oReport.tit)
                    lpan = IIf(oReport.pan = String.Empty, " ", oReport.pan)
                    lDecimales = oReport.nro_dec

                    ' pan = "Y" sends the folios to the screen; any other value, including the
                    ' default " ", sets lPantalla False.
                    If lpan = "Y" Then
                        lPantalla = True
                    Else
                        lPantalla = False
                    End If
                Case "CER"
                    'cuerpo del informe
                    lano = IIf(oReport.ano = String.Empty, "0", oReport.ano)        '<------Año de consulta
                    lrut = IIf(oReport.rut = String.Empty, "Todos", oReport.rut)    '<------rut del informe 
                    lrute = IIf(oReport.rute = String.Empty, " ", oReport.rute)     '<------digito del rut
                    lname = IIf(oReport.name = String.Empty, " ", oReport.name)     '<------Titulo+nombres
                    ' lempresa is filled from the request's name field, the same value as lname,
                    ' not from its empresa field.
                    lempresa = IIf(oReport.name = String.Empty, " ", oReport.name)  '<------Nombre de la empresa
                    ldir = IIf(oReport.dir = String.Empty, " ", oReport.dir)        '<------Direccion de la empresa
                    lcom = IIf(oReport.com = String.Empty, " ", oReport.com)        '<------Comuna de la empresa
                    lciu = IIf(oReport.ciu = String.Empty, " ", oReport.ciu)        '<------Ciudad de la empresa
                    lgiro = IIf(oReport.giro = String.Empty, " ", oReport.giro)     '<------Giro de la empresa
                    lrep = IIf(oReport.rep = String.Empty, " ", oReport.rep)        '<------Representante legal
                    lrutr = IIf(oReport.rutr = String.Empty, " ", oReport.rutr)     '<------rut representante legal
                    lpan = IIf(oReport.pan = String.Empty, " ", oReport.pan)        '<------pantalla de visualisacion
                    lrec = IIf(oReport.rec = String.Empty, " ", oReport.rec)        '<------detalle de recibos
                    lpor = IIf(oReport.por = String.Empty, "C", oReport.por)
                    ltiposoc = IIf(oReport.tiposoc = String.Empty, " ", oReport.tiposoc)
                    lfecha = IIf(oReport.fecha = String.Empty, " ", oReport.fecha)
                    lgen = IIf(oReport.gen = String.Empty, " ", oReport.gen)
                    lDecimales = oReport.nro_dec

                    If lpan = "Y" Then
                        lPantalla = True
                    Else
                        lPantalla = False
                    End If
                    ' rec and gen map to the table-drop and certificate-generation switches passed
                    ' to Imprimir_Certificado; as with pan, only "Y" turns them on.
                    If lrec = "Y" Then
                        lDropTabla = True
                    Else
                        lDropTabla = False
                    End If
                    If lgen = "Y" Then
                        lGeneraCert = True
                    Else
                        lGeneraCert = False
                    End If

                ' Unlike the other types, an empty excelflag defaults to "Y" here, so the
                ' consolidated report goes to Excel unless the request says otherwise.
                Case "CON"
                    'cuerpo del informe
                    lano = IIf(oReport.ano = String.Empty, "0", oReport.ano)        '<------Año de consulta
                    lempresa = IIf(oReport.empresa = String.Empty, " ", oReport.empresa)  '<------Nombre de la empresa
                    lborrador = IIf(oReport.borrador = String.Empty, "Y", oReport.borrador)
                    lexcelflag = IIf(oReport.excelflag = String.Empty, "Y", oReport.excelflag)
                    lDecimales = oReport.nro_dec
                ' Account and RUT ledgers take their historic flag from the request's Historico
                ' field rather than borrador, and read the database version switch that later
                ' picks the classic or V2007 print method.
                Case "CXC", "PXC", "CXR", "PXR", "MXC"
                    'cuerpo del informe
                    lexcelflag = IIf(oReport.excelflag = String.Empty, "N", oReport.excelflag)
                    lempresa = IIf(oReport.empresa = String.Empty, " ", oReport.empresa)
                    lborrador = IIf(oReport.Historico = String.Empty, "Y", oReport.Historico)
                    ltitulo1 = IIf(oReport.titulo1 = String.Empty, " ", oReport.titulo1)
                    ltitulo2 = IIf(oReport.titulo2 = String.Empty, " ", oReport.titulo2)
                    ltitulo3 = IIf(oReport.titulo3 = String.Empty, " ", oReport.titulo3)
                    lVersionBD = IIf(oReport.Version_bd = String.Empty, "N", oReport.Version_bd)
                    lDecimales = oReport.nro_dec
                    ' Ledger-by-currency is read from Moneda only for the non-MXC types; MXC
                    ' always gets "N".
                    If ltipo <> "MXC" Then
                        lLibroxMoneda = IIf(oReport.Moneda = String.Empty, "N", oReport.Moneda)
                    Else
                        lLibroxMoneda = "N"
                    End If

                    ' lborrada is the Boolean form passed to the ledger print methods; an empty
                    ' Historico defaults to "Y" and so to True.
                    If lborrador = "Y" Then
                        lborrada = True
                    Else
                        lborrada = False
                    End If

                ' LIBI reads just the common Excel, company, historic, title and decimal fields.
                Case "LIBI"

                    lexcelflag = IIf(oReport.excelflag = String.Empty, "N", oReport.excelflag)
                    lempresa = IIf(oReport.empresa = String.Empty, " ", oReport.empresa)
                    lborrador = IIf(oReport.borrador = String.Empty, "Y", oReport.borrador)
                    ltitulo1 = IIf(oReport.titulo1 = String.Empty, " ", oReport.titulo1)
                    ltitulo2 = IIf(oReport.titulo2 = String.Empty, " ", oReport.titulo2)
                    ltitulo3 = IIf(oReport.titulo3 = String.Empty, " ", oReport.titulo3)
                    lDecimales = oReport.nro_dec

                ' Monetary correction reads the branch, the per-warehouse switch and the
                ' correction switch, both switches defaulting to "N"; each becomes a Boolean that
                ' is True only for "Y".
                Case "COR"

                    lexcelflag = IIf(oReport.excelflag = String.Empty, "N", oReport.excelflag)
                    lempresa = IIf(oReport.empresa = String.Empty, " ", oReport.empresa)
                    lborrador = IIf(oReport.borrador = String.Empty, "Y", oReport.borrador)
                    ltitulo1 = IIf(oReport.titulo1 = String.Empty, " ", oReport.titulo1)
                    ltitulo2 = IIf(oReport.titulo2 = String.Empty, " ", oReport.titulo2)
                    ltitulo3 = IIf(oReport.titulo3 = String.Empty, " ", oReport.titulo3)
                    lsucursal = IIf(oReport.sucursal = String.Empty, " ", oReport.sucursal)
                    lCostoPorBodega = IIf(oReport.LCostoPorBodega = String.Empty, "N", oReport.LCostoPorBodega)
                    lconcorreccion = IIf(oReport.lconcorreccion = String.Empty, "N", oReport.lconcorreccion)
                    lDecimales = oReport.nro_dec

                    If lCostoPorBodega = "Y" Then
                        lCorxbodega = True
                    Else
                        lCorxbodega = False
                    End If
                    If lconcorreccion = "Y" Then
                        lconcorrec = True
                    Else
                        lconcorrec = False
                    End If

                ' The correction voucher forces the historic flag on and blanks both switches
                ' instead of reading them.
                Case "CBE"

                    lexcelflag = IIf(oReport.excelflag = String.Empty, "N", oReport.excelflag)
                    lempresa = IIf(oReport.empresa = String.Empty, " ", oReport.empresa)
                    lborrador = "Y"
                    ltitulo1 = IIf(oReport.titulo1 = String.Empty, " ", oReport.titulo1)
                    ltitulo2 = IIf(oReport.titulo2 = String.Empty, " ", oReport.titulo2)
                    ltitulo3 = IIf(oReport.titulo3 = String.Empty, " ", oReport.titulo3)
                    lsucursal = IIf(oReport.sucursal = String.Empty, " ", oReport.sucursal)
                    lDecimales = oReport.nro_dec

                    lCostoPorBodega = ""
                    lconcorreccion = ""

                ' LOR reads no Excel flag, so lexcelflag stays Nothing and the later Excel test
                ' yields False.
                Case "LOR"
                    lempresa = IIf(oReport.empresa = String.Empty, " ", oReport.empresa)
                    lborrador = IIf(oReport.borrador = String.Empty, "Y", oReport.borrador)
                    ltitulo1 = IIf(oReport.titulo1 = String.Empty, " ", oReport.titulo1)
                    ltitulo2 = IIf(oReport.titulo2 = String.Empty, " ", oReport.titulo2)
                    ltitulo3 = IIf(oReport.titulo3 = String.Empty, " ", oReport.titulo3)
                    lsucursal = IIf(oReport.sucursal = String.Empty, " ", oReport.sucursal)
                    lCostoPorBodega = IIf(oReport.LCostoPorBodega = String.Empty, "N", oReport.LCostoPorBodega)
                    lDecimales = oReport.nro_dec
                ' CFC reads only the Excel flag, company, titles and decimals.
                Case "CFC"

                    lexcelflag = IIf(oReport.excelflag = String.Empty, "N", oReport.excelflag)
                    lempresa = IIf(oReport.empresa = String.Empty, " ", oReport.empresa)
                    ltitulo1 = IIf(oReport.titulo1 = String.Empty, " ", oReport.titulo1)
                    ltitulo2 = IIf(oReport.titulo2 = String.Empty, " ", oReport.titulo2)
                    ltitulo3 = IIf(oReport.titulo3 = String.Empty, " ", oReport.titulo3)
                    lDecimales = oReport.nro_dec

                ' CORCTA reads the same fields as LOR plus the Excel flag.
                Case "CORCTA"

                    lexcelflag = IIf(oReport.excelflag = String.Empty, "N", oReport.excelflag)
                    lempresa = IIf(oReport.empresa = String.Empty, " ", oReport.empresa)
                    lborrador = IIf(oReport.borrador = String.Empty, "Y", oReport.borrador)
                    ltitulo1 = IIf(oReport.titulo1 = String.Empty, " ", oReport.titulo1)
                    ltitulo2 = IIf(oReport.titulo2 = String.Empty, " ", oReport.titulo2)
                    ltitulo3 = IIf(oReport.titulo3 = String.Empty, " ", oReport.titulo3)
                    lsucursal = IIf(oReport.sucursal = String.Empty, " ", oReport.sucursal)
                    lCostoPorBodega = IIf(oReport.LCostoPorBodega = String.Empty, "N", oReport.LCostoPorBodega)
                    lDecimales = oReport.nro_dec

            End Select

            ' Second pass: fetch the generated data. Every type except FOL takes its main table
            ' from dtt, and the four account and RUT ledgers also take the dttSALDO table; MXC
            ' does not, so its dttSaldo stays the empty table created above.
            Try
                If ltipo <> "FOL" Then

                    dt0 = oReport.dtt

                    If ltipo = "CXC" OrElse ltipo = "CXR" OrElse ltipo = "PXC" OrElse ltipo = "PXR" Then
                        dttSaldo = oReport.dttSALDO
                    End If

                End If

            Catch ex As Exception

                ' A failure reading the tables ends the whole program, not just this form: after
                ' the message the form closes and Application.Exit shuts the application down.
                MessageBox.Show("Error al rescatar información Generada : " + vbCrLf + ex.Message)
                Me.Close()
                Application.Exit()

            End Try

            '-------------------------------------------------------------------------------------
            '>>>> VARIABLES DEL REPORTE 435 PARA AGREGAR AL REPORTE GENERAL
            '-------------------------------------------------------------------------------------
            Dim lExcelCrystal As Boolean
            Dim lhistorico As Boolean
            Dim lBoletaVenta As Boolean

            ' Text flags become Booleans only after the Select, so every type goes through the
            ' same tests; a Nothing string compares equal to an empty string in VB, so types that
            ' never set a flag get False rather than an error.
            If lexcelflag = "Y" Then
                lExcelCrystal = True
            Else
                lExcelCrystal = False
            End If

            If lborrador = "Y" Then
                lhistorico = True
            Else
                lhistorico = False
            End If

            If lboleta = "Y" Then
                lBoletaVenta = True
            Else
                lBoletaVenta = False
            End If

            ' Dispatch pass: the type code picks one OBJSREPORTS method and receives the locals
            ' prepared above. A code handled in the first pass but not here, such as 3323, prints
            ' nothing and falls through to the close.
            Select Case ltipo

                ' Sales and receipts by warehouse pass the VTA and BOL codes on as the book type
                ' instead of their own codes.
                Case "VXB"
                    'VENTAS CON IVA TERCEROS
                    OBJREPORT.Imprimir_Libro_x_Bodega(lExcelCrystal, "VTA", lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, lBoletaVenta, TipoInf, lDecimales)
                Case "BXB"
                    OBJREPORT.Imprimir_Libro_Bol_x_Bodega(lExcelCrystal, "BOL", lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, TipoInf, lDecimales)

                Case "HON", "NUL"
                    OBJREPORT.Imprimir_Libro(lExcelCrystal, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, lBoletaVenta, TipoInf, lDecimales)
                    ' Releasing the shared object leaves OBJREPORT as Nothing until the next
                    ' frmReport is constructed; branches without this line keep the instance
                    ' alive.
                    OBJREPORT = Nothing
                Case "COM", "VTA"
                    OBJREPORT.Imprimir_Libro_VTA_COM(lExcelCrystal, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, lBoletaVenta, TipoInf, lDecimales)
                    OBJREPORT = Nothing
                Case "F29"
                    OBJREPORT.Imprimir_Libro_F29(lExcelCrystal, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, lDecimales)
                    OBJREPORT = Nothing
                Case "H62"
                    OBJREPORT.Imprimir_Libro_H62(lExcelCrystal, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, lDecimales)
                    OBJREPORT = Nothing
                Case "DIA"
                    ' gral_Diario = "Y" selects the typed variant of the journal and any other
                    ' value the plain one; MAY below makes the same choice.
                    If gral_Diario = "Y" Then
                        OBJREPORT.Imprimir_Diario_TIPO(lExcelCrystal, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, lDecimales)
                    Else
                        OBJREPORT.Imprimir_Diario(lExcelCrystal, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, lDecimales)
                    End If
                    OBJREPORT = Nothing
                Case "BOL"
                    OBJREPORT.Imprimir_LIBRO_BOLETAS(lExcelCrystal, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, lDecimales)
                    OBJREPORT = Nothing
                Case "MAY"
                    If gral_Diario = "Y" Then
                        OBJREPORT.Imprimir_Mayor_tipo(lExcelCrystal, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, lDecimales)
                    Else
                        OBJREPORT.Imprimir_Mayor(lExcelCrystal, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, lDecimales)
                    End If
                    OBJREPORT = Nothing
                ' KXA always prints per article and KXB per warehouse, passing False and True
                ' directly instead of a switch read from the request.
                Case "KXA"
                    OBJREPORT.Imprimir_Kardex_Articulo(lExcelCrystal, llbodega, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, False, lfechaini, lDecimales)
                Case "KXB"
                    OBJREPORT.Imprimir_Kardex_Bodega(lExcelCrystal, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, True, lfechaini, lDecimales)
                Case "BA8", "BA4"
                    OBJREPORT.Imprimir_balance(lExcelCrystal, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, lDecimales)
                Case "KAR"
                    ' Because lCorxbodega is a Boolean and lVerdadero is True, exactly one branch
                    ' runs: "Y" in CostoPorBodega gives the per-warehouse Kardex, anything else
                    ' the per-article one with the warehouse filter.
                    If lCorxbodega = False Then
                        OBJREPORT.Imprimir_Kardex_Articulo(lExcelCrystal, llbodega, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, lCorxbodega, lfechaini, lDecimales)
                    ElseIf lCorxbodega = lVerdadero Then
                        OBJREPORT.Imprimir_Kardex_Bodega(lExcelCrystal, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, lCorxbodega, lfechaini, lDecimales)
                    End If
                Case "FOL"
                    ' Folios use no data table; the range and header text go straight to the print
                    ' method.
                    OBJREPORT.Imprimir_Foleador(lIcono, ldesde, lhasta, lPantalla, lrut, lname, ldir, lcom, lciu, lgiro, lrep, ltit, lDecimales)
                Case "CER"

                    Dim dtt1 As DataTable = New DataTable
                    dtt1 = oReport.dttIPC

                    ' The certificate prints only when the dttIPC table has rows; with zero rows
                    ' the branch does nothing and the form just closes.
                    If dtt1.Rows.Count <> 0 Then
                        OBJREPORT.Imprimir_Certificado(ltiposoc, lano, dtt1, dt0, lDropTabla, lGeneraCert,
                                                   ltipo, lIcono, lPantalla, lempresa, lrute, ldir, lcom, lciu, lgiro,
                                                   lfecha, lrep, lrutr, lDecimales)
                    End If

                Case "CON"
                    Dim dtt1 As DataTable = New DataTable
                    dtt1 = oReport.dttIPC

                    ' The consolidated report receives the dttIPC table without a row check, so an
                    ' empty table is passed on as is.
                    OBJREPORT.Imprimir_Consolidado(lExcelCrystal, lano, dtt1, dt0, ltipo, lIcono, lhistorico, lempresa, lDecimales)
                Case "CXC", "PXC"

                    ' The database version switch picks the method: "N" the classic one, "Y" the
                    ' V2007 one, which also takes the currency switch; any other value prints
                    ' nothing.
                    If lVersionBD = "N" Then
                        OBJREPORT.Imprimir_Auxiliar_Cuenta(lExcelCrystal, ltipo, lIcono, dt0, dttSaldo, lempresa, ltitulo1, ltitulo2, ltitulo3, lborrada, lVersionBD, lDecimales)
                    ElseIf lVersionBD = "Y" Then
                        OBJREPORT.Imprimir_Auxiliar_Cuenta_V2007(lExcelCrystal, ltipo, lIcono, dt0, dttSaldo, lempresa, ltitulo1, ltitulo2, ltitulo3, lborrada, lVersionBD, lLibroxMoneda, lDecimales)
                    End If

                Case "CXR", "PXR"

                    If lVersionBD = "N" Then
                        ' RUT ledgers follow the same version rule but receive no balance table.
                        OBJREPORT.Imprimir_Auxiliar_RUT(lExcelCrystal, ltipo, lIcono, dt0, lempresa, ltitulo1, ltitulo2, ltitulo3, lborrada, lVersionBD, lDecimales)
                    ElseIf lVersionBD = "Y" Then
                        OBJREPORT.Imprimir_Auxiliar_RUT_V2007(lExcelCrystal, ltipo, lIcono, dt0, lempresa, ltitulo1, ltitulo2, ltitulo3, lborrada, lVersionBD, lLibroxMoneda, lDecimales)
                    End If

                Case "MXC"

                    ' MXC passes lVersionBD but has no version branch, so one method serves both
                    ' values.
                    OBJREPORT.Imprimir_Auxiliar_Mayor(lExcelCrystal, ltipo, lIcono, dt0, lempresa, ltitulo1, ltitulo2, ltitulo3, lborrada, lVersionBD, lDecimales)

                Case "LIBI"
                    OBJREPORT.Imprimir_LIB(lExcelCrystal, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, lDecimales)

                Case "COR"
                    If lCorxbodega = False Then
                        OBJREPORT.Imprimir_COR_Articulo(lExcelCrystal, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, lCorxbodega, lconcorrec, lsucursal, lDecimales)
                    ElseIf lCorxbodega = lVerdadero Then
                        OBJREPORT.Imprimir_COR_Bodega(lExcelCrystal, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, lCorxbodega, lconcorrec, lsucursal, lDecimales)
                    End If

                Case "LOR"
                    ' LOR passes neither an icon nor a historic flag, only the Excel flag, titles
                    ' and branch.
                    OBJREPORT.Correc_Productos_En_OrdenProduc(lExcelCrystal, ltipo, dt0, lempresa, ltitulo1, ltitulo2, ltitulo3, lsucursal, lDecimales)

                Case "CBE"
                    OBJREPORT.Comprobante_correc_monetaria(ltipo, dt0, lempresa, ltitulo1, ltitulo2, lfecha, lsucursal, lDecimales)

                Case "CFC"
                    OBJREPORT.Imprimir_Factores_de_Correccion(lExcelCrystal, ltipo, lIcono, dt0, lempresa, ltitulo1, ltitulo2, ltitulo3, lsucursal, lDecimales)

                Case "CORCTA"   'REPORTE DE CORRECCION DE CUENTAS EN SERIE
                    ' CORCTA passes lCorxbodega and the branch straight through, without choosing
                    ' between article and warehouse methods.
                    OBJREPORT.Imprimir_Correc_x_cuenta(lExcelCrystal, ltipo, lIcono, dt0, lhistorico, lempresa, ltitulo1, ltitulo2, ltitulo3, lCorxbodega, lsucursal, lDecimales)

            End Select
            ' Reached by every printer-present path after dispatch, including unmatched type
            ' codes, so the hidden form never stays open.
            Me.Close()

        End If

    End Sub

End Class
