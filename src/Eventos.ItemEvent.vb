' Routes each item event from the SAP Business One UI API to a form-specific handler, chosen only
' by the unique ID of the form that raised it. The event object and the BubbleEvent flag are
' passed on by reference, so what a handler sets there decides whether the client continues its
' own processing. Events from unlisted forms pass through untouched. Any exception a handler
' throws is caught here and shown, so one failing form does not stop event handling for the
' others.
Imports SAPbobsCOM
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports SAPbouiCOM
Partial Public Class Eventos

    ''' <summary>
    ''' Bound through Handles to App's ItemEvent, so it runs for every item event on every open
    ''' form, and each handler must inspect pVal itself to tell event types and phases apart.
    ''' </summary>
    Private Sub App_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles App.ItemEvent

        Dim active_form As SAPbouiCOM.Form

        Try
            ' Matching is exact and case-sensitive, e.g. "frmlibCXC" reaches its handler while
            ' "frmlibcxc" matches no case and is ignored.
            Select Case FormUID


                Case "frmsrch" : Call Admin_busqueda_frmsrcch(FormUID, pVal, BubbleEvent)

                Case "frmConfig" : Call Admin_Configuracion_frmconfig(FormUID, pVal, BubbleEvent)

                Case "frmtaxmnt" : Call Admin_frmtaxmnt(FormUID, pVal, BubbleEvent)
                Case "frmbodmnt" : Call Admin_frmbodmnt(FormUID, pVal, BubbleEvent)
                Case "frmfolmnt" : Call Admin_frmfolmnt(FormUID, pVal, BubbleEvent)
                Case "frmclamnt" : Call Admin_frmclamnt(FormUID, pVal, BubbleEvent)
                Case "frmnulmnt" : Call Admin_frmnulmnt(FormUID, pVal, BubbleEvent)
                Case "frmdsfmnt" : Call Admin_frmdstmnt(FormUID, pVal, BubbleEvent)
                Case "frmIPCmnt" : Call Admin_frmIPCmnt(FormUID, pVal, BubbleEvent)
                Case "frmlibro" : Call Admin_frmlibro(FormUID, pVal, BubbleEvent)

                Case "frmbalance" : Call Admin_frmbalance(FormUID, pVal, BubbleEvent)
                Case "frmbalancexx" : Call Admin_frmbalancexx(FormUID, pVal, BubbleEvent)
                Case "frmlibbod" : Call Admin_frmlibbod(FormUID, pVal, BubbleEvent)
                Case "frmlibmay" : Call Admin_frmlibmay(FormUID, pVal, BubbleEvent)
                Case "frmlibkar" : Call Admin_frmlibkar(FormUID, pVal, BubbleEvent)
                Case "frmlib3323" : Call Admin_frmlib3323(FormUID, pVal, BubbleEvent)

                Case "frmlibfol" : Call Admin_frmlibfol(FormUID, pVal, BubbleEvent)
                Case "frmlibcer" : Call Admin_frmlibcer(FormUID, pVal, BubbleEvent)
                ' Passes the literal UID rather than FormUID; this case matches only when they are
                ' equal, so the handler receives the same value.
                Case "frmtaxsel" : Call Tax_020_Admin_frmtaxsel("frmtaxsel", pVal, BubbleEvent)
                Case "frmlibcon" : Call Admin_frmlibcon(FormUID, pVal, BubbleEvent)
                Case "frmlibCXC" : Call Admin_frmlibCXC(FormUID, pVal, BubbleEvent)
                Case "frmlibCLB" : Call Admin_frmlibCLB(FormUID, pVal, BubbleEvent)
                Case "frmlibmnt" : Call Admin_frmlibmnt(FormUID, pVal, BubbleEvent)
                Case "frmlibPRT" : Call Admin_frmlibPRT(FormUID, pVal, BubbleEvent)
                Case "frmsplash" : Call Admin_frmsplash(FormUID, pVal, BubbleEvent)
                Case "frmcarpro" : Call Admin_frmcarpro(FormUID, pVal, BubbleEvent)
                Case "frmcormp" : Call Admin_frmcormp(FormUID, pVal, BubbleEvent)
                Case "frmcorpt" : Call Admin_frmcorpt(FormUID, pVal, BubbleEvent)
                Case "frmfacmnt" : Call Admin_frmfacmnt(FormUID, pVal, BubbleEvent)
                Case "frmlstfac" : Call Admin_frmlstfac(FormUID, pVal, BubbleEvent)
                Case "frmmntcor" : Call Admin_frmmntcor(FormUID, pVal, BubbleEvent)
                Case "frmlstcor" : Call Admin_frmlstcor(FormUID, pVal, BubbleEvent)
                Case "frmcorcta" : Call Admin_frmcorcta(FormUID, pVal, BubbleEvent)
                Case "frmlstcbe" : Call Admin_frmlstcbe(FormUID, pVal, BubbleEvent)
                Case "frmactcor" : Call Admin_frmactcor(FormUID, pVal, BubbleEvent)
                Case "frmlstcom" : Call Admin_frmlstcom(FormUID, pVal, BubbleEvent)
                Case "frmlstord" : Call Admin_frmlstord(FormUID, pVal, BubbleEvent)
                Case "frmchkprev" : Call Admin_frmchkprev(FormUID, pVal, BubbleEvent)
                ' These handlers carry an App_ItemEvent_ prefix but are dispatched the same way as
                ' the Admin_ ones.
                Case "SBOFrmAsigSII" : Call App_ItemEvent_SBOFrmAsigSII(FormUID, pVal, BubbleEvent)
                Case "frmAcercade" : Call Admin_frmAcercade(FormUID, pVal, BubbleEvent)
                Case "frmmnt3327" : Call App_ItemEvent_frmmnt3327(FormUID, pVal, BubbleEvent)
                Case "frmmnt3328" : Call App_ItemEvent_frmmnt3328(FormUID, pVal, BubbleEvent)
            End Select

            ' Leaves before the Catch block when no handler throws.
            Exit Sub


        Catch ex As Exception
            ' The message joins the exception's description and its stack trace with line breaks;
            ' BubbleEvent keeps whatever value it held when the exception was thrown.
            MessageBox.Show("error : " & ControlChars.NewLine & ex.ToString & ControlChars.NewLine & ex.StackTrace)
            Exit Sub

        End Try

    End Sub


End Class
