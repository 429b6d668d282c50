' Cancels, before they run, the form data events and report data events that the SAP Business One
' UI raises for a fixed set of form UIDs, by setting BubbleEvent to False in the before-action
' phase. The two handlers share no state and carry identical UID lists, so a form stays covered by
' both only if it is added to both.
Imports SAP_Libros_50.FuncionesComunes
Imports SAPbobsCOM
Imports SAPbouiCOM

Partial Public Class Eventos
    ''' <summary>
    ''' Only the before-action pass can veto the event; after-action notifications and unlisted UIDs
    ''' pass through with BubbleEvent left as received.
    ''' </summary>
    Private Sub App_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles App.FormDataEvent
        If BusinessObjectInfo.BeforeAction Then
            Select Case BusinessObjectInfo.FormUID
                Case "frmsrch", "frmConfig", "frmtaxmnt", "frmbodmnt", "frmfolmnt", "frmclamnt", "frmnulmnt", "frmdsfmnt", "frmIPCmnt", _
                     "frmlibro", "frmbalance", "frmbalancexx", "frmlibbod", "frmlibmay", "frmlibkar", "frmlib3323", "frmlibfol", "frmlibcer", _
                     "frmlibcon", "frmlibCXC", "frmlibCLB", "frmlibmnt", "frmlibPRT", "frmsplash", "frmcarpro", "frmcormp", "frmcorpt", _
                     "frmfacmnt", "frmlstfac", "frmmntcor", "frmlstcor", "frmlstcbe", "frmactcor", "frmlstinc", "frmlstcom", "frmlstord", _
                     "frmAcercade", "frmcorcta", "20700"
                    BubbleEvent = False
            End Select
        End If
    End Sub

    ''' <summary>
    ''' For a listed UID, the application's default report data handling does not run; any other UID
    ''' leaves BubbleEvent unchanged.
    ''' </summary>
    Private Sub App_ReportDataEvent(ByRef eventInfo As SAPbouiCOM.ReportDataInfo, ByRef BubbleEvent As Boolean) Handles App.ReportDataEvent
        If eventInfo.BeforeAction Then
            Select Case eventInfo.FormUID
                Case "frmsrch", "frmConfig", "frmtaxmnt", "frmbodmnt", "frmfolmnt", "frmclamnt", "frmnulmnt", "frmdsfmnt", "frmIPCmnt", _
                     "frmlibro", "frmbalance", "frmbalancexx", "frmlibbod", "frmlibmay", "frmlibkar", "frmlib3323", "frmlibfol", "frmlibcer", _
                     "frmlibcon", "frmlibCXC", "frmlibCLB", "frmlibmnt", "frmlibPRT", "frmsplash", "frmcarpro", "frmcormp", "frmcorpt", _
                     "frmfacmnt", "frmlstfac", "frmmntcor", "frmlstcor", "frmlstcbe", "frmactcor", "frmlstinc", "frmlstcom", "frmlstord", _
                     "frmAcercade", "frmcorcta", "20700"
                    BubbleEvent = False
            End Select
        End If
    End Sub

End Class
