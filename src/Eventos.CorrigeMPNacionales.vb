' Corrects inventory costs of national and of mixed raw materials for row i of a DataTable and
' saves them through OBJSCORE's update methods. Corrige_MP_Nacionales leaves its corrected unit
' cost in the class field Costo_corr_nac. Corrige_MP_Mixtas then scales that field and
' Costo_corr_imp by the item's national and imported shares and overwrites both, so they must hold
' fresh, unscaled costs before it runs.
Imports System.Data.SqlClient
Imports SAP_Libros_50.DataTableExtensions



Partial Public Class Eventos
    ''' <summary>
    ''' Returns -1 when a row dated on or before fecha_1er_semestre has no currency factor.
    ''' Otherwise it returns the update's code, or 0 when tipo_proceso is not 0.
    ''' </summary>
    Function Corrige_MP_Nacionales(dtt, i, fecha_1er_semestre, fecha_periodo_anterior, origen, tipo_proceso, ano, OBJSCORE) As Integer
        Dim err_code As Integer

        Dim Codigo_Material As String
        Dim TipoMoneda As String
        Dim Direccion_Bodega As String
        Dim W_tipo_costo As String

        Dim U_factor As Double
        Dim costo_total_corregido As Decimal
        Dim W_UnitCost_rec As Double
        Dim Costo_rec As Double
        Dim Qty_movim As Double
        Dim Costo_movim As Double
        Dim Costo_Unit As Double

        Dim Fecha_recep As Date
        Dim t_mov As Integer
        Dim W_dt_factor As DataTable
        Dim M_N_Curr As String
        Dim s_situac As String = "1"

        Dim w_diferencia As Double
        Dim Diferencia As Double

        Codigo_Material = dtt.Rows(i).Item("U_ItemCode")
        ' Doubles single quotes so the code can sit inside a SQL string literal, e.g. A'B becomes
        ' A''B.
        Codigo_Material = Replace(Codigo_Material, "'", "''")
        M_N_Curr = dtt.Rows(i).Item("U_N_Currcy")

        Fecha_recep = fecha_1er_semestre
        If dtt.Rows(i).Item("U_N_date") <= Fecha_recep Then
            s_situac = dtt.Rows(i).Item("U_N_Situac")
            ' Only the first character of the situation code, as an integer, selects the factor
            ' set.
            W_dt_factor = OBJSCORE.Getfactores(CInt(ano), M_N_Curr, CInt(Mid(s_situac, 1, 1)), SepDecimalB1)
            If W_dt_factor.Rows.Count = 0 Then       ' No Existe Factor de Cambio de una Moneda = 1
                W_dt_factor.Clear()
                App.MessageBox("Faltan Factores de Moneda [ Año: " & ano & " Moneda : " & M_N_Curr & " Situacion : " & s_situac & "] Verifique.  Proceso Abortado")
                Return -1
            End If
        End If

        ' Rows on or before fecha_periodo_anterior restate U_UnitCost by the factor, rows up to
        ' fecha_1er_semestre restate U_N_UniCst, and later rows keep U_N_UniCst unchanged.
        Fecha_recep = fecha_periodo_anterior
        If dtt.Rows(i).Item("U_N_date") <= Fecha_recep Then    'Saldo
            U_factor = W_dt_factor.Rows(0).Item("U_factor")
            Costo_movim = dtt.Rows(i).Item("U_UnitCost") * dtt.Rows(i).Item("U_Qty")
            ' Example: U_UnitCost 100, U_Qty 5, factor 1.1 and U_C_UntCst 108 give Costo_movim
            ' 500, Costo_Unit 110, Costo_rec 540 and a difference of 40.
            Costo_Unit = dtt.Rows(i).Item("U_UnitCost") * U_factor
            Costo_rec = dtt.Rows(i).Item("U_C_UntCst") * dtt.Rows(i).Item("U_Qty")
            W_diferencia = Costo_rec - Costo_movim
        Else
            Fecha_recep = fecha_1er_semestre
            If dtt.Rows(i).Item("U_N_date") <= Fecha_recep Then    'Saldo
                U_factor = W_dt_factor.Rows(0).Item("U_factor")
                Costo_movim = dtt.Rows(i).Item("U_UnitCost") * dtt.Rows(i).Item("U_Qty")
                Costo_Unit = dtt.Rows(i).Item("U_N_UniCst") * U_factor
                Costo_rec = dtt.Rows(i).Item("U_C_UntCst") * dtt.Rows(i).Item("U_Qty")
                W_diferencia = Costo_rec - Costo_movim
            Else
                ' No factor applies here, so the difference is (U_N_UniCst - U_UnitCost) * U_Qty.
                Costo_movim = dtt.Rows(i).Item("U_UnitCost") * dtt.Rows(i).Item("U_Qty")
                Costo_Unit = dtt.Rows(i).Item("U_N_UniCst")
                Costo_rec = dtt.Rows(i).Item("U_N_UniCst") * dtt.Rows(i).Item("U_Qty")
                W_diferencia = Costo_rec - Costo_movim
            End If
        End If

        ' Being a class field, this value outlives the call and is what Corrige_MP_Mixtas scales.
        Costo_corr_nac = Costo_Unit                 'MP Nacional
        costo_total_corregido = Costo_rec           'MP Nacional
        Diferencia = W_diferencia                   'MP Nacional

        Direccion_Bodega = dtt.Rows(i).Item("U_Wh")
        W_tipo_costo = "C"
        ' Only process type 0 saves; other types just compute.
        If tipo_proceso = 0 Then
            err_code = OBJSCORE.UpdateZCIN1_MP(CInt(ano), t_mov, Codigo_Material, Direccion_Bodega, Costo_corr_nac, costo_total_corregido, CDec(Diferencia), W_tipo_costo)
        End If
        Return err_code
    End Function
    Function Corrige_MP_Mixtas(dtt, i, fecha_1er_semestre, fecha_periodo_anterior, origen, tipo_proceso, ano, moneda_cia, OBJSCORE) As Integer
        Dim err_code As Integer
        Dim Codigo_Material As String
        Dim Direccion_Bodega As String
        Dim W_tipo_costo As String

        Dim T_Mov As Integer

        Dim W_dt_LC As DataTable
        Dim W_neto_Nacional As Decimal
        Dim W_neto_Imported As Decimal
        Dim W_neto_Total As Decimal

        Dim W_Linetotal As Decimal
        Dim UnitCost As Decimal
        Dim Qty As Decimal
        Dim Balance As Decimal

        Dim Fac_NAC As Decimal
        Dim Fac_Imp As Decimal


        Codigo_Material = dtt.Rows(i).Item("U_ItemCode")
        Codigo_Material = Replace(Codigo_Material, "'", "''")

        W_neto_Nacional = 0
        W_neto_Imported = 0

        W_dt_LC = OBJSCORE.Gettotmixto_nuevo(Codigo_Material, CInt(ano))

        If W_dt_LC.Rows.Count <> 0 Then
            For j = 0 To W_dt_LC.Rows.Count - 1
                ' National rows with TransType "69" count as imported, like every non-national
                ' row.
                If W_dt_LC.Rows(j).Item("U_Tipo") = "N" And W_dt_LC.Rows(j).Item("TransType") <> "69" Then
                    W_neto_Nacional = W_neto_Nacional + W_dt_LC.Rows(j).Item("LineTotal")
                Else
                    W_neto_Imported = W_neto_Imported + W_dt_LC.Rows(j).Item("LineTotal")
                End If
            Next
        End If
        W_neto_Total = W_neto_Nacional + W_neto_Imported

        W_Linetotal = dtt.Rows(i).Item("U_UnitCost") * dtt.Rows(i).Item("U_Qty")
        ' Replacing a zero total by 1 avoids division by zero and makes both shares 0.
        If W_neto_Total = 0 Then
            W_neto_Total = 1
        End If

        ' Example: national 300 and imported 700 give Fac_NAC 0.3 and Fac_Imp 0.7.
        Fac_NAC = W_neto_Nacional / W_neto_Total
        Fac_Imp = W_neto_Imported / W_neto_Total

        ' Overwrites the shared fields, so a second call without resetting them scales twice.
        Costo_corr_nac = Costo_corr_nac * Fac_NAC
        Costo_corr_imp = Costo_corr_imp * Fac_Imp

        UnitCost = Costo_corr_nac + Costo_corr_imp

        W_Linetotal = (Costo_corr_nac + Costo_corr_imp) * dtt.Rows(i).Item("U_Qty")

        ' Example: unit cost 50 times quantity 4 is 200, which against a stored U_Balance of 180
        ' gives 20.
        Balance = W_Linetotal - dtt.Rows(i).Item("U_Balance")

        Direccion_Bodega = dtt.Rows(i).Item("U_Wh")
        W_tipo_costo = "C"

        ' Runs whatever tipo_proceso holds, unlike the national correction.
        err_code = OBJSCORE.UpdateZCIN1_MIXTA(CInt(ano), T_Mov, Codigo_Material, Direccion_Bodega, UnitCost, W_Linetotal, Balance, W_tipo_costo, Fac_NAC, Fac_Imp)

        Return err_code
    End Function

End Class 'fin de la clase
