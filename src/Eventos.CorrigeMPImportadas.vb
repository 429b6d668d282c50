' Computes an import cost correction for one purchased raw-material row, and checks that the
' currency factors for a year are complete. Corrige_MP_Importadas reads row i of the given table
' and picks a currency factor by comparing the purchase date with two cutoff dates. From that it
' derives a corrected base, an import cost and a margin, sets the shared Costo_corr_imp, and for
' process type 0 passes these values to OBJSCORE.UpdateZCIN1_MP. Valida_factores_zcin1 appends
' each missing or zero factor it finds to a log TextBox and returns whether none were found.
Option Explicit On

Imports System
Imports System.Data
Imports System.Math
Imports System.Windows.Forms


Partial Public Class Eventos


#Region "corrige_MP_importadas"

    ''' <summary>
    ''' Returns -1 after a message box when a needed factor is missing, the update result when
    ''' tipo_proceso is 0, and otherwise 0, because respuesta is never set on that path.
    ''' </summary>
    Public Function Corrige_MP_Importadas(ByVal dtt, ByVal i, ByVal fecha_1er_semestre, ByVal fecha_periodo_anterior, ByVal origen, ByVal tipo_proceso, ByVal ano, ByVal OBJSCORE) As Integer
        Dim situacion As String = "1"
        Dim itemcode As String
        Dim moneda As String
        Dim dt_fecha As Date
        Dim base_anterior As Double
        Dim base_adj_imp_elim As Double
        Dim costo_imp As Double
        Dim costo_adj As Double
        Dim margen_adj_imp As Double
        Dim dt_FACTOR_1er_semestre As DataTable = Nothing

        itemcode = dtt.Rows.Item(i).Item("U_ItemCode")
        ' Doubles single quotes, the usual SQL escaping for a value placed inside a quoted
        ' literal.
        itemcode = Replace(itemcode, "'", "''")

        '********** Obtengo factores vigentes de monedas (si existen en el periodo)

        moneda = dtt.Rows.Item(i).Item("U_F_Currcy")

        ' An empty or single-space foreign currency falls back to U_N_Currcy.
        If moneda = "" Or moneda = " " Then moneda = dtt.Rows.Item(i).Item("U_N_Currcy")

        dt_fecha = CDate(fecha_1er_semestre)

        ' Factors are loaded only for purchases dated on or before the first-semester cutoff. The
        ' first character of the situation becomes the situation number, e.g. "2x" gives 2.
        If dtt.Rows.Item(i).Item("U_F_date") <= dt_fecha Then
            situacion = dtt.Rows.Item(i).Item("U_F_Situac")
            dt_FACTOR_1er_semestre = OBJSCORE.Getfactores(CInt(ano), moneda, CInt(Mid(situacion, 1, 1)), SepDecimalB1)
            If dt_FACTOR_1er_semestre.Rows.Count = 0 Then

                dt_FACTOR_1er_semestre.Clear()
                App.MessageBox("Faltan Factores de Moneda [ Año : " & ano & " Moneda : " & moneda & " Situacion : " & situacion & "] Verifique.  Proceso Abortado")
                Return (-1)
            End If
        End If

        dt_fecha = CDate(fecha_periodo_anterior)

        If dtt.Rows.Item(i).Item("U_F_date") <= dt_fecha Then             'si la compra es del periodo anterior, se ajusta contra 1er semestre

            Dim factor_per_ant As Double = dt_FACTOR_1er_semestre.Rows(0).Item("U_factor")

            ' Example: U_UnitCost 10, U_Qty 5, U_C_UntCst 12 and factor 1.1 give base_anterior 50,
            ' base_adj_imp_elim 11, costo_imp 60 and margen_adj_imp 10. The adjusted base is per
            ' unit and is not multiplied by quantity.
            base_anterior = dtt.Rows.Item(i).Item("U_UnitCost") * dtt.Rows.Item(i).Item("U_Qty")
            base_adj_imp_elim = dtt.Rows.Item(i).Item("U_UnitCost") * factor_per_ant
            costo_imp = dtt.Rows.Item(i).Item("U_C_UntCst") * dtt.Rows.Item(i).Item("U_Qty")

            margen_adj_imp = costo_imp - base_anterior

        Else

            dt_fecha = CDate(fecha_1er_semestre)  'La compra ocurrio antes del 1er semestre del periodo, se ajusta contra 1er semestre

            If dtt.Rows.Item(i).Item("U_F_date") <= dt_fecha Then

                Dim factor_per_ant As Double = dt_FACTOR_1er_semestre.Rows(0).Item("U_factor")

                base_anterior = dtt.Rows.Item(i).Item("U_UnitCost") * dtt.Rows.Item(i).Item("U_Qty")
                ' Same as the branch above, except the adjusted base starts from the foreign unit
                ' cost U_F_UntCst instead of U_UnitCost.
                base_adj_imp_elim = dtt.Rows.Item(i).Item("U_F_UntCst") * factor_per_ant
                costo_imp = dtt.Rows.Item(i).Item("U_C_UntCst") * dtt.Rows.Item(i).Item("U_Qty")
                margen_adj_imp = costo_imp - base_anterior

            Else

                ' Purchases after both cutoffs use no factor. The foreign unit cost serves as the
                ' base as it is, and times quantity as the import cost, so the margin is
                ' (U_F_UntCst - U_UnitCost) * U_Qty.
                base_anterior = dtt.Rows.Item(i).Item("U_UnitCost") * dtt.Rows.Item(i).Item("U_Qty")
                base_adj_imp_elim = dtt.Rows.Item(i).Item("U_F_UntCst")
                costo_imp = dtt.Rows.Item(i).Item("U_F_UntCst") * dtt.Rows.Item(i).Item("U_Qty")
                margen_adj_imp = costo_imp - base_anterior

            End If

        End If

        ' Costo_corr_imp is not declared in this method, so after each call it holds the per-unit
        ' corrected base of the last row processed.
        Costo_corr_imp = base_adj_imp_elim 'está contabilizado en cta Importaciones

        ' The Double results are converted to Decimal for the update call. fuente is never
        ' assigned, so 0 is passed.
        Dim cos_imp As Decimal = costo_imp
        Dim mar_adj_imp As Decimal = margen_adj_imp
        Dim whscode As String = dtt.Rows.Item(i).Item("U_Wh")

        Dim origen_ai As String = "C"
        Dim respuesta As Integer
        Dim fuente As Integer

        If tipo_proceso = 0 Then
            respuesta = OBJSCORE.UpdateZCIN1_MP(CInt(ano), fuente, itemcode, whscode, Costo_corr_imp, cos_imp, mar_adj_imp, origen_ai)
        End If

        Return respuesta

    End Function

#End Region

    ''' <summary>
    ''' Returns True only when all three local-currency situations have factors, Getfactor_ext
    ''' returns no rows and no zero factor is found. Each problem is appended to txtbitacora, which
    ''' is switched to multiline first.
    ''' </summary>
    Public Function Valida_factores_zcin1(ByVal año As Integer, ByVal moneda_local As String, ByRef txtbitacora As TextBox) As Boolean
        'muestra todos los factores con error y si los hay en cero

        txtbitacora.Multiline = True
        Dim chequea As Boolean = True
        Dim dt_factLoc As New DataTable
        Dim dt_cero As DataTable
        Dim dt As New DataTable
        Dim x As Integer = 0
        Dim i As Integer = 3
        Dim k As Integer

        For k = 1 To 3

            dt_factLoc = OBJSCORE.Getfactores(año, moneda_local, k, SepDecimalB1)
            If dt_factLoc.Rows.Count = 0 Then
                txtbitacora.Text += "**Factores no ingresados** Año : " & año & " Moneda : " & moneda_local & " Situacion : " & k & Chr(13) + Chr(10) 'Para generar CRLF
                txtbitacora.ScrollToCaret()
                ' DoEvents lets the form repaint the log while the checks run.
                Application.DoEvents()
                chequea = False
            End If

            dt_factLoc.Clear()
            GC.Collect()

        Next

        dt_cero = New DataTable

        ' Each returned row is logged as a missing factor, showing its currency and situation.
        dt_cero = OBJSCORE.Getfactor_ext(año)
        ' A missing local currency factor above must still fail the check.
        If dt_cero.Rows.Count <> 0 Then
            chequea = False
            For k = 0 To dt_cero.Rows.Count - 1
                Application.DoEvents()
                txtbitacora.Text += "**Factor no existe para  Año : " & año & " Moneda : " & dt_cero.Rows.Item(k).Item("U_F_Currcy").ToString & " Situacion : " & dt_cero.Rows.Item(k).Item("U_F_Situac").ToString & Chr(13) + Chr(10)
                txtbitacora.ScrollToCaret()
                Application.DoEvents()
            Next k
        End If

        ' The zero-factor query runs only when nothing was reported missing, so zero factors show
        ' up only after the missing ones are entered.
        If chequea = True Then
            dt_cero.Clear()
            'Si no hay errores verifica si hay factores en cero 
            Dim filtro As String = ""

            ' The HANA filter wraps column names in double quotes. A Motor value other than SQL or
            ' HANA leaves the filter empty.
            Select Case Generales.Motor
                Case "SQL"
                    ' Only situations below 3 are checked for zero factors.
                    filtro = "U_factor = 0 AND U_situac < 3 AND U_ano = " & año & " "
                Case "HANA"
                    filtro = """U_factor"" = 0 AND ""U_situac"" < 3 AND ""U_ano"" = " & año & " "
            End Select
            dt_cero = OBJSCORE.Getfactores(filtro)

            If dt_cero.Rows.Count <> 0 Then
                chequea = False
                For k = 0 To dt_cero.Rows.Count - 1
                    Application.DoEvents()
                    txtbitacora.Text += "**Factor en cero para  Año : " & año & " Moneda : " & dt_cero.Rows.Item(k).Item("U_Moneda").ToString & " Situacion : " & dt_cero.Rows.Item(k).Item("U_Situac").ToString & Chr(13) + Chr(10)
                    txtbitacora.ScrollToCaret()
                    Application.DoEvents()
                Next k
            End If

        End If

        If chequea Then
            Return True
        Else
            Return False
        End If

    End Function


End Class
