' Loads one stored record of quantities, costs and imported and national purchase data into the
' form for the year, item and warehouse held in its user data sources, or prepares blank values
' when no record exists. The three keys go to OBJSCORE.GetZCIN1_MNT, and only the first returned
' row is read. Its columns are copied field by field into the user data sources, with decimal
' separators swapped for the form. The shared TrnType_N, TrnType_I and sw_modif are reset on every
' call, and the transaction types are set again only from a found row. The return value tells the
' caller which case ran: "A" for blank values, "M" for a found row.
Partial Public Class Eventos

    Private Function Valida_frmmntcor(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) As String
        Dim StrMsgRegAct As String = "Registros Actualizados"

        Dim oForm As SAPbouiCOM.Form = App.Forms.Item(FormUID)
        Dim EtextBox1 As SAPbouiCOM.EditText
        Dim EtextBox2 As SAPbouiCOM.EditText
        Dim EtextBox3 As SAPbouiCOM.EditText
        Dim StrAno As String
        Dim StrItemCode As String
        Dim StrBodega As String
        Dim StrOrigen As String

        Dim oDs As SAPbouiCOM.UserDataSources = oForm.DataSources.UserDataSources

        ' The keys are read from the user data sources bound to these items. For the year, the
        ' data source value replaces the text first read from the edit box.
        EtextBox1 = oForm.Items.Item("txtano").Specific
        StrAno = EtextBox1.String
        StrAno = oDs.Item("txtano").Value

        EtextBox2 = oForm.Items.Item("txtitem").Specific
        StrItemCode = oDs.Item("txtitem").Value

        EtextBox3 = oForm.Items.Item("txtbodega").Specific
        StrBodega = oDs.Item("txtbodega").Value

        ' These are cleared before the lookup, so the blank case leaves both transaction types at
        ' zero and the modified flag off. A found row sets the types again below.
        TrnType_N = 0
        TrnType_I = 0
        sw_modif = False

        oDs = oForm.DataSources.UserDataSources
        ' CInt runs outside any Try, so an empty or non-numeric year throws here to the caller
        ' instead of showing a message. SepDecimal is passed to the query along with the three
        ' keys.
        Dim oData As System.Data.DataTable = OBJSCORE.GetZCIN1_MNT(CInt(StrAno), StrItemCode, StrBodega, SepDecimal)

        ' No row means blank values: every amount starts at zero, origin at "N", status at a
        ' single space and both situations at "1".
        If oData.Rows.Count = 0 Then
            oDs.Item("txtsdounid").ValueEx = 0
            oDs.Item("txtorigen").Value = "N"
            oDs.Item("txtestado").Value = " "
            oDs.Item("txtcstouni").ValueEx = 0
            oDs.Item("txttotcsto").ValueEx = 0
            oDs.Item("txtdisctb").ValueEx = 0

            oDs.Item("txtcstunco").ValueEx = 0
            oDs.Item("txtTotcstc").ValueEx = 0

            oDs.Item("txtremisi").ValueEx = 0
            oDs.Item("txtqtyrem").ValueEx = 0
            oDs.Item("txtcosrem").ValueEx = 0
            oDs.Item("txttotrem").ValueEx = 0
            oDs.Item("txtprcimp").ValueEx = 0
            oDs.Item("txtmonimp").ValueEx = 0
            ' Both purchase dates default to the last day of the chosen year. The value is built
            ' as day/month/year text from the year string as it was read.
            oDs.Item("txtfeccom").Value = "31/12/" & StrAno
            oDs.Item("txtsituac").ValueEx = "1"

            oDs.Item("txtremnac").ValueEx = 0
            oDs.Item("txtqtynac").ValueEx = 0
            oDs.Item("txtcosnac").ValueEx = 0
            oDs.Item("txttotnac").ValueEx = 0
            oDs.Item("txtprcnac").ValueEx = 0
            oDs.Item("txtmonnac").Value = " "
            oDs.Item("txtfecnac").Value = "31/12/" & StrAno
            oDs.Item("txtsitnac").ValueEx = "1"

            oDs.Item("txtdocentI").ValueEx = 0
            oDs.Item("txtdocentN").ValueEx = 0
            ' The blank case returns "A" and leaves buttons and links as they were. Only a found
            ' row reaches the enabling logic and the final "M".
            Return "A"
        Else
            ' An error not caught by a field's own handler ends loading with a message. Fields
            ' filled before it stay, and the function still returns "M".
            Try
                Dim strCosto As String

                strCosto = oDs.Item("txtcstouni").Value
                strCosto = oDs.Item("txtcstouni").ValueEx

                ' Only row 0 is read, even if the query returns more rows. The transaction types
                ' are kept in the class's shared fields, not in the form.
                TrnType_N = oData.Rows(0)("U_TrnsType_N")
                TrnType_I = oData.Rows(0)("U_TrnsType_I")
                Dim value2 As String = oDs.Item("txtano").ValueEx
                ' The keys are written back from the row, so the form shows them as stored.
                oDs.Item("txtano").ValueEx = oData.Rows(0)("U_Year")
                value2 = "ItemCode"
                oDs.Item("txtitem").Value = oData.Rows(0)("U_ItemCode")
                value2 = "Bodega"
                oDs.Item("txtbodega").Value = oData.Rows(0)("U_Wh")
                value2 = "Origen"
                oDs.Item("txtorigen").Value = oData.Rows(0)("U_Origin")
                value2 = "Estado"
                oDs.Item("txtestado").Value = oData.Rows(0)("U_Status")
                Dim valor As String
                Dim monto As String
                Try
                    ' Each numeric column gets its own Try. A DBNull cannot be converted to String
                    ' and throws, and catching it here lets the remaining fields still load.
                    valor = oData.Rows(0)("U_Qty")
                    ' The stored text uses SepDecimal, and the form receives SepDecimalB1. For
                    ' example, with "," and "." the text "12,5" becomes "12.5" before it is set.
                    monto = Replace(valor, SepDecimal, SepDecimalB1)
                    oDs.Item("txtsdounid").Value = monto
                Catch ex As Exception
                    App.MessageBox("Error en Cantidad.....verifique valor")
                    oDs.Item("txtsdounid").Value = 0
                End Try

                Try
                    valor = oData.Rows(0)("U_UnitCost")
                    monto = Replace(valor, SepDecimal, SepDecimalB1)
                    oDs.Item("txtcstouni").Value = monto
                Catch ex As Exception
                    App.MessageBox("Error en Costo Unitario.....verifique valor")
                    oDs.Item("txtcstouni").Value = 0
                End Try

                Try
                    valor = oData.Rows(0)("U_Balance")
                    monto = Replace(valor, SepDecimal, SepDecimalB1)
                    oDs.Item("txttotcsto").Value = monto
                Catch ex As Exception
                    App.MessageBox("Error en Costo Total.....verifique valor")
                    oDs.Item("txttotcsto").Value = 0
                End Try

                Try
                    valor = oData.Rows(0)("U_C_Amount")
                    monto = Replace(valor, SepDecimal, SepDecimalB1)
                    oDs.Item("txtdisctb").Value = monto
                Catch ex As Exception
                    App.MessageBox("Error en Monto a contabilizar.....verifique valor")
                    oDs.Item("txtdisctb").Value = 0
                End Try

                Try
                    valor = oData.Rows(0)("U_C_UntCst")
                    monto = Replace(valor, SepDecimal, SepDecimalB1)
                    oDs.Item("txtcstunco").Value = monto
                Catch ex As Exception
                    App.MessageBox("Error en costo Unitario Corregido.....verifique valor")
                    oDs.Item("txtcstunco").Value = 0
                End Try

                Try
                    valor = oData.Rows(0)("U_C_Balanc")
                    monto = Replace(valor, SepDecimal, SepDecimalB1)
                    oDs.Item("txtTotcstc").Value = monto
                Catch ex As Exception
                    App.MessageBox("Error en Total costo Corregido.....verifique valor")
                    oDs.Item("txtTotcstc").Value = 0
                End Try

                ' Receipt numbers, currencies and situations are copied without their own Try. A
                ' bad value there goes to the outer handler and stops loading at that point.
                oDs.Item("txtremisi").Value = oData.Rows(0)("U_F_Rcp_No")

                oDs.Item("txtdocentI").Value = oData.Rows(0)("U_CreatedByI")
                ' The link for the imported side is shown and usable only when its stored creator
                ' value is nonzero. A zero hides and disables it.
                If oDs.Item("txtdocentI").Value = 0 Then
                    oForm.Items.Item("lnk_remimp").Visible = False
                    oForm.Items.Item("lnk_remimp").Enabled = False
                Else
                    oForm.Items.Item("lnk_remimp").Visible = True
                    oForm.Items.Item("lnk_remimp").Enabled = True
                End If

                Try
                    valor = oData.Rows(0)("U_F_Qty")
                    monto = Replace(valor, SepDecimal, SepDecimalB1)
                    oDs.Item("txtqtyrem").Value = monto
                Catch ex As Exception
                    App.MessageBox("Error en Cantidad Importada.....verifique valor")
                    oDs.Item("txtqtyrem").Value = 0
                End Try

                Try
                    valor = oData.Rows(0)("U_F_UntCst")
                    monto = Replace(valor, SepDecimal, SepDecimalB1)
                    oDs.Item("txtcosrem").Value = monto
                Catch ex As Exception
                    App.MessageBox("Error en Costo unitario Importado.....verifique valor")
                    oDs.Item("txtcosrem").Value = 0
                End Try

                Try
                    valor = oData.Rows(0)("Tot_remi_imp")
                    monto = Replace(valor, SepDecimal, SepDecimalB1)
                    oDs.Item("txttotrem").Value = monto
                Catch ex As Exception
                    App.MessageBox("Error en Total remision Importada.....verifique valor")
                    oDs.Item("txttotrem").Value = 0
                End Try

                Try
                    valor = oData.Rows(0)("U_F_Percnt")
                    monto = Replace(valor, SepDecimal, SepDecimalB1)
                    oDs.Item("txtprcimp").Value = monto
                Catch ex As Exception
                    App.MessageBox("Error en porcentaje Importacion.....verifique valor")
                    oDs.Item("txtprcimp").Value = 0
                End Try

                oDs.Item("txtmonimp").Value = oData.Rows(0)("U_F_Currcy")
                Try
                    ' A date that cannot be set only shows a message, and the field keeps whatever
                    ' it held before.
                    oDs.Item("txtfeccom").Value = oData.Rows(0)("U_F_date")
                Catch ex As Exception
                    App.MessageBox("Error en fecha Importacion.....verifique valor")
                End Try

                oDs.Item("txtsituac").Value = oData.Rows(0)("U_F_Situac")
                oDs.Item("txtremnac").Value = oData.Rows(0)("U_N_Rcp_No")

                oDs.Item("txtdocentN").Value = oData.Rows(0)("U_CreatedByN")
                ' The national link follows the same rule as the imported one, driven by
                ' U_CreatedByN.
                If oDs.Item("txtdocentN").Value = 0 Then
                    oForm.Items.Item("lnk_remnac").Visible = False
                    oForm.Items.Item("lnk_remnac").Enabled = False
                Else
                    oForm.Items.Item("lnk_remnac").Visible = True
                    oForm.Items.Item("lnk_remnac").Enabled = True
                End If

                ' Unlike the imported amounts, a failure in the national amounts below shows a
                ' message but leaves the field holding its previous value instead of zero.
                Try
                    valor = oData.Rows(0)("U_N_Qty")
                    monto = Replace(valor, SepDecimal, SepDecimalB1)
                    oDs.Item("txtqtynac").Value = monto
                Catch ex As Exception
                    App.MessageBox("Error en Cantidad Nacional.....verifique valor")
                End Try

                Try
                    valor = oData.Rows(0)("U_N_UniCst")
                    monto = Replace(valor, SepDecimal, SepDecimalB1)
                    oDs.Item("txtcosnac").Value = monto
                Catch ex As Exception
                    App.MessageBox("Error en Costo Unitario Nacional.....verifique valor")
                End Try

                Try
                    valor = oData.Rows(0)("Tot_remi_nac")
                    monto = Replace(valor, SepDecimal, SepDecimalB1)
                    oDs.Item("txttotnac").Value = monto
                Catch ex As Exception
                    App.MessageBox("Error en Costo Total Nacional.....verifique valor")
                End Try

                Try
                    valor = oData.Rows(0)("U_N_Percnt")
                    monto = Replace(valor, SepDecimal, SepDecimalB1)
                    oDs.Item("txtprcnac").Value = monto
                Catch ex As Exception
                    App.MessageBox("Error en porcentaje Nacional.....verifique valor")
                End Try

                oDs.Item("txtmonnac").Value = oData.Rows(0)("U_N_Currcy")
                Try
                    oDs.Item("txtfecnac").Value = oData.Rows(0)("U_N_date")
                Catch ex As Exception
                    App.MessageBox("Error en fecha compra Nacional.....verifique valor")
                End Try

                oDs.Item("txtsitnac").Value = oData.Rows(0)("U_N_Situac")

                ' Status "P" makes the loaded record read-only: OK is disabled, and delete is
                ' hidden and disabled. Any other status enables OK and shows delete with its
                ' caption set. The status field itself is disabled in both branches.
                If oData.Rows(0)("U_Status") = "P" Then
                    oForm.Items.Item("cmdOK").Enabled = False
                    oForm.Items.Item("txtestado").Enabled = False
                    oForm.Items.Item("cmdElim").Enabled = False
                    oForm.Items.Item("cmdElim").Visible = False

                Else
                    oForm.Items.Item("txtestado").Enabled = False
                    oForm.Items.Item("cmdOK").Enabled = True

                    oForm.Items.Item("cmdElim").Visible = True
                    oForm.Items.Item("cmdElim").Enabled = True

                    Dim oButtona As SAPbouiCOM.Button
                    oButtona = oForm.Items.Item("cmdElim").Specific()
                    oButtona.Caption = "Eliminar"
                End If

            Catch ex As Exception
                App.MessageBox("Error al cargar registro.....verifique valor" & vbNewLine & ex.Message)
            End Try

        End If

        ' This line is reached after a row was found, whether every field loaded or the outer
        ' handler caught an error partway through.
        Return "M"

    End Function

End Class
