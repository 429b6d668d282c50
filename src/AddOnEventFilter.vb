''' <summary>
''' The events the client delivers to this add-on: the item events its handlers react to, on its own
''' forms (the ones App_ItemEvent routes), plus menu clicks and right clicks.
''' </summary>
Public Class AddOnEventFilter
    ''' <summary>
    ''' Holds the filter set that the constructor fills. Nothing else in this class changes it after
    ''' construction.
    ''' </summary>
    Public oEvents As SAPbouiCOM.EventFilters

    ''' <summary>
    ''' These are the form type names that each item-event filter is limited to. A form type that is
    ''' missing here gets none of the nine item events registered below.
    ''' </summary>
    Private ReadOnly Formularios() As String = {"frmsrch", "frmConfig", "frmtaxmnt", "frmbodmnt", "frmfolmnt", "frmclamnt", "frmnulmnt", "frmdsfmnt", "frmIPCmnt", _
        "frmlibro", "frmbalance", "frmbalancexx", "frmlibbod", "frmlibmay", "frmlibkar", "frmlib3323", "frmlibfol", "frmlibcer", "frmtaxsel", "frmlibcon", "frmlibCXC", _
        "frmlibCLB", "frmlibmnt", "frmlibPRT", "frmsplash", "frmcarpro", "frmcormp", "frmcorpt", "frmfacmnt", "frmlstfac", "frmmntcor", "frmlstcor", "frmcorcta", _
        "frmlstcbe", "frmactcor", "frmlstcom", "frmlstord", "frmchkprev", "SBOFrmAsigSII", "frmAcercade", "frmmnt3327", "frmmnt3328"}

    Public Sub New()
        oEvents = New SAPbouiCOM.EventFilters
        ' Each of these nine item event types gets its own filter. AddEx is called once per form
        ' name, so every type is limited to the same list of forms.
        For Each tipo As SAPbouiCOM.BoEventTypes In New SAPbouiCOM.BoEventTypes() {SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED, SAPbouiCOM.BoEventTypes.et_CLICK, _
                SAPbouiCOM.BoEventTypes.et_COMBO_SELECT, SAPbouiCOM.BoEventTypes.et_GOT_FOCUS, SAPbouiCOM.BoEventTypes.et_LOST_FOCUS, SAPbouiCOM.BoEventTypes.et_KEY_DOWN, _
                SAPbouiCOM.BoEventTypes.et_FORM_LOAD, SAPbouiCOM.BoEventTypes.et_FORM_CLOSE, SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST}
            Dim oFilter As SAPbouiCOM.EventFilter = oEvents.Add(tipo)
            For Each sForm As String In Formularios
                oFilter.AddEx(sForm)
            Next
        Next
        ' Menu clicks and right clicks are added with no form names attached, unlike the item
        ' events above.
        oEvents.Add(SAPbouiCOM.BoEventTypes.et_MENU_CLICK)
        oEvents.Add(SAPbouiCOM.BoEventTypes.et_RIGHT_CLICK)
    End Sub
End Class
