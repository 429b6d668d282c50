' Prepares a report for print preview. It copies the caller's arguments into class-level fields
' and creates a new PrintDocument. It then sets orientation and margins, and leads the user
' through font, page-setup and printer dialogs in that order. Each dialog must be accepted for the
' next one to appear, and any other answer ends the method without a preview.
Option Strict Off

Imports System.Drawing.Printing
Imports System.Globalization

Partial Public Class PlistView
    Inherits System.Windows.Forms.ListView


    Private r As Integer

  
#Region "Libros Monedas Extranjeras"

   

    Public Sub Print_Libros_Monedas(tipo As String, icono As Icon, borrador As Boolean, Empresa As String, titulo1 As String, titulo2 As String, titulo3 As String, col_dtt As Integer, nro_dec As Integer)
        ldecimales = OBJSCOREREPORT.Imprime_decimales
        lIndicador = OBJSCOREREPORT.Imprime_Indicador

        ' col is reset on every call and is changed only for "VTA" or "COM" when the indicator
        ' flag is on; for example, col_dtt = 5 gives col = 4.
        col = 0
        If tipo = "VTA" Or tipo = "COM" Then
            If lIndicador Then
                col = col_dtt - 1
            End If


        End If


        Dim result As DialogResult = DialogResult.OK

        lborrador = borrador
        lempresa = Empresa
        ltipo = tipo
        ltitulo1 = titulo1
        ltitulo2 = titulo2
        ltitulo3 = titulo3
        lnro_dec = nro_dec

        'Set the printer and page settings using the print document
        LIBMON = New PrintDocument
        pSetup.PageSettings = LIBMON.DefaultPageSettings

        ' Only "CER" reports default to portrait, and every other tipo starts in landscape.
        If ltipo = "CER" Then
            pSetup.PageSettings.Landscape = False
        Else
            pSetup.PageSettings.Landscape = True
        End If

        ' The margins are chosen by whether the current region uses the metric system.
        If RegionInfo.CurrentRegion.IsMetric Then
            pSetup.PageSettings.Margins.Top = TopBotMetrico
            pSetup.PageSettings.Margins.Bottom = TopBotMetrico
            pSetup.PageSettings.Margins.Left = LeftRightMetrico
            pSetup.PageSettings.Margins.Right = LeftRightMetrico
        Else
            pSetup.PageSettings.Margins.Top = TopBotPulgada
            pSetup.PageSettings.Margins.Bottom = TopBotPulgada
            pSetup.PageSettings.Margins.Left = LeftRightPulgada
            pSetup.PageSettings.Margins.Right = LeftRightPulgada
        End If

        ppview.Icon = icono

        'Check if the font setup succeded
        result = pFontSetup.ShowDialog()
        If result = DialogResult.OK Then
            'Set the font for the list and show the page
            Me.Font = pFontSetup.Font

            'Check if the page setup succeded
            result = pSetup.ShowDialog()
            ' For a portrait "KAR" report, the Yes/No warning's answer replaces the page-setup
            ' result, so No stops here.
            If pSetup.PageSettings.Landscape = False And ltipo = "KAR" Then
                result = MessageBox.Show("Informe debe ser Generado Horizontal" & vbNewLine & _
                                    "Por la Cantidad de Columnas. Continua ? ", "Informe de Kardex", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            End If

            ' OK comes from page setup and Yes from the warning; either one continues.
            If result = DialogResult.OK Or result = DialogResult.Yes Then
                'Print or view page.
                lpt.AllowSelection = False
                lpt.AllowSomePages = False
                lpt.AllowPrintToFile = False
                lpt.Document = LIBMON

                result = lpt.ShowDialog()

                If result = DialogResult.OK Or result = DialogResult.Yes Then
                    ppview.Document = LIBMON

                    ppview.WindowState = FormWindowState.Maximized
                    ppview.ShowDialog()
                End If
            End If
        End If

    End Sub

#End Region


  
End Class
