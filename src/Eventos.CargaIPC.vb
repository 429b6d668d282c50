' Builds and shows the SAP Business One form "frmIPCmnt", which has a year field and price fields
' for the twelve months, two semesters, the annual total and "txtlstyr". Each loader reads the
' form definition from frmIPCmnt.srf next to the executable and passes its XML to
' App.LoadBatchActions. It then looks the form up by its UID, registers one user data source per
' field and binds each edit text to the data source with the same name. It fills in defaults and
' only then makes the form visible. The two loaders differ in the year field's data type and in
' how they set the starting values.
Imports System.Xml

Partial Public Class Eventos

    ''' <summary>
    ''' Loads the form and binds each field directly through its EditText control. Any failure in
    ''' the outer block shows a message, closes the form and returns before the form becomes
    ''' visible.
    ''' </summary>
    Private Sub Carga_IPC_OLD()

        Dim cn As String = App.Company.ServerName
        Dim BD As String = App.Company.DatabaseName

        Dim xmlDoc As XmlDocument = New XmlDocument
        Dim oForm As SAPbouiCOM.Form

        Try
            ' Application.StartupPath is the executable's folder, so the .srf file must be
            ' deployed beside the add-in. If the file is missing or is not valid XML, xmlDoc.Load
            ' throws and the outer Catch handles it.
            Dim FileName As String = Application.StartupPath & "\frmIPCmnt.srf"
            xmlDoc.Load(FileName)
            Try
                ' LoadBatchActions creates the form described by the XML. The later lookups by UID
                ' and item name assume the XML defines a form "frmIPCmnt" with items named txtano,
                ' txtene and so on.
                App.LoadBatchActions(xmlDoc.InnerXml)
            Catch ex As Exception
                ' If batch loading fails, any form already registered under this UID is closed,
                ' and the method exits without reaching the outer message.
                App.Forms.Item("frmIPCmnt").Close()
                Exit Sub
            End Try

            ' The form is fetched by UID rather than from the batch result, so the UID here must
            ' match the one in the .srf file.
            oForm = App.Forms.Item("frmIPCmnt")

            ' The data sources must be added before the SetBound calls below, because binding
            ' refers to them by these exact names. Adding a name twice on the same form would
            ' throw and end up in the outer Catch.
            oForm.DataSources.UserDataSources.Add("txtano", SAPbouiCOM.BoDataType.dt_DATE, 254)
            oForm.DataSources.UserDataSources.Add("txtene", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtfeb", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtmar", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtabr", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtmay", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtjun", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtjul", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtago", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtsep", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtoct", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtnov", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtdic", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtanual", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txt1sem", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txt2sem", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtlstyr", SAPbouiCOM.BoDataType.dt_PRICE, 254)

            Dim txtano As SAPbouiCOM.EditText
            ' Specific returns the item's control as an untyped object. It is assigned to an
            ' EditText, which assumes each of these items is an edit text in the .srf.
            txtano = oForm.Items.Item("txtano").Specific
            ' Binding with an empty table name and a data source name links the control to the
            ' user data source, so text written to the control is stored in that source.
            txtano.DataBind.SetBound(True, "", "txtano")
            ' The integer Today.Year - 1 is converted to text implicitly, so the field starts at
            ' the previous calendar year.
            txtano.String = Today.Year - 1
            Dim anoprox As String = txtano.String

            Dim txtene As SAPbouiCOM.EditText
            txtene = oForm.Items.Item("txtene").Specific
            txtene.DataBind.SetBound(True, "", "txtene")
            ' January starts at 0, while every other month and total from here on is cleared to an
            ' empty string.
            txtene.String = 0

            Dim txtfeb As SAPbouiCOM.EditText
            txtfeb = oForm.Items.Item("txtfeb").Specific
            txtfeb.DataBind.SetBound(True, "", "txtfeb")
            txtfeb.String = ""

            Dim txtmar As SAPbouiCOM.EditText
            txtmar = oForm.Items.Item("txtmar").Specific
            txtmar.DataBind.SetBound(True, "", "txtmar")
            txtmar.String = ""

            Dim txtabr As SAPbouiCOM.EditText
            txtabr = oForm.Items.Item("txtabr").Specific
            txtabr.DataBind.SetBound(True, "", "txtabr")
            txtabr.String = ""

            Dim txtmay As SAPbouiCOM.EditText
            txtmay = oForm.Items.Item("txtmay").Specific
            txtmay.DataBind.SetBound(True, "", "txtmay")
            txtmay.String = ""

            Dim txtjun As SAPbouiCOM.EditText
            txtjun = oForm.Items.Item("txtjun").Specific
            txtjun.DataBind.SetBound(True, "", "txtjun")
            txtjun.String = ""

            Dim txtjul As SAPbouiCOM.EditText
            txtjul = oForm.Items.Item("txtjul").Specific
            txtjul.DataBind.SetBound(True, "", "txtjul")
            txtjul.String = ""

            Dim txtago As SAPbouiCOM.EditText
            txtago = oForm.Items.Item("txtago").Specific
            txtago.DataBind.SetBound(True, "", "txtago")
            txtago.String = ""

            Dim txtsep As SAPbouiCOM.EditText
            txtsep = oForm.Items.Item("txtsep").Specific
            txtsep.DataBind.SetBound(True, "", "txtsep")
            txtsep.String = ""

            Dim txtoct As SAPbouiCOM.EditText
            txtoct = oForm.Items.Item("txtoct").Specific
            txtoct.DataBind.SetBound(True, "", "txtoct")
            txtoct.String = ""

            Dim txtnov As SAPbouiCOM.EditText
            txtnov = oForm.Items.Item("txtnov").Specific
            txtnov.DataBind.SetBound(True, "", "txtnov")
            txtnov.String = ""

            Dim txtdic As SAPbouiCOM.EditText
            txtdic = oForm.Items.Item("txtdic").Specific
            txtdic.DataBind.SetBound(True, "", "txtdic")
            txtdic.String = ""

            Dim txt1sem As SAPbouiCOM.EditText
            txt1sem = oForm.Items.Item("txt1sem").Specific
            txt1sem.DataBind.SetBound(True, "", "txt1sem")
            txt1sem.String = ""

            Dim txt2sem As SAPbouiCOM.EditText
            txt2sem = oForm.Items.Item("txt2sem").Specific
            txt2sem.DataBind.SetBound(True, "", "txt2sem")
            txt2sem.String = ""

            Dim txtanual As SAPbouiCOM.EditText
            txtanual = oForm.Items.Item("txtanual").Specific
            txtanual.DataBind.SetBound(True, "", "txtanual")
            txtanual.String = ""

            Dim txtlstyr As SAPbouiCOM.EditText
            txtlstyr = oForm.Items.Item("txtlstyr").Specific
            txtlstyr.DataBind.SetBound(True, "", "txtlstyr")
            txtlstyr.String = ""

        Catch
            ' Any exception in the outer block lands here, including a missing .srf file, a
            ' missing item name or a data source that is already registered. The user sees a
            ' message saying the form could not be loaded, and the form is closed.
            App.MessageBox("No se pudo Cargar Formulario frmIPCmnt")
            App.Forms.Item("frmIPCmnt").Close()
            Exit Sub
        End Try

        ' This line is reached only when every load, add and bind step succeeded, so the form is
        ' never shown half configured.
        oForm.Visible = True

    End Sub

    ''' <summary>
    ''' Loads the same form, but sets starting values on the user data sources before binding the
    ''' controls, so every price field opens at zero. Its error path also tolerates the form not
    ''' existing when it tries to close it.
    ''' </summary>
    Private Sub Carga_IPC()

        Dim cn As String = App.Company.ServerName
        Dim BD As String = App.Company.DatabaseName

        Dim xmlDoc As XmlDocument = New XmlDocument
        Dim oForm As SAPbouiCOM.Form

        Try
            Dim FileName As String = Application.StartupPath & "\frmIPCmnt.srf"
            xmlDoc.Load(FileName)
            Try
                App.LoadBatchActions(xmlDoc.InnerXml)
            Catch ex As Exception
                App.Forms.Item("frmIPCmnt").Close()
                Exit Sub
            End Try

            oForm = App.Forms.Item("frmIPCmnt")

            ' Here the year is stored as short text, which can hold the year written as a plain
            ' number.
            oForm.DataSources.UserDataSources.Add("txtano", SAPbouiCOM.BoDataType.dt_SHORT_TEXT, 254)
            oForm.DataSources.UserDataSources.Add("txtene", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtfeb", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtmar", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtabr", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtmay", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtjun", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtjul", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtago", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtsep", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtoct", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtnov", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtdic", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtanual", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txt1sem", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txt2sem", SAPbouiCOM.BoDataType.dt_PRICE, 254)
            oForm.DataSources.UserDataSources.Add("txtlstyr", SAPbouiCOM.BoDataType.dt_PRICE, 254)

            Dim oDS As SAPbouiCOM.UserDataSources
            oDS = oForm.DataSources.UserDataSources
            ' Values are set on the data sources before binding, so each control shows its value
            ' as soon as SetBound links it.
            oDS.Item("txtano").Value = Today.Year - 1
            ' ValueEx takes the value in a locale-independent format, so 0 is read the same way
            ' under any regional decimal setting.
            oDS.Item("txtene").ValueEx = 0
            oDS.Item("txtfeb").ValueEx = 0
            oDS.Item("txtmar").ValueEx = 0
            oDS.Item("txtabr").ValueEx = 0
            oDS.Item("txtmay").ValueEx = 0
            oDS.Item("txtjun").ValueEx = 0
            oDS.Item("txtjul").ValueEx = 0
            oDS.Item("txtago").ValueEx = 0
            oDS.Item("txtsep").ValueEx = 0
            oDS.Item("txtoct").ValueEx = 0
            oDS.Item("txtnov").ValueEx = 0
            oDS.Item("txtdic").ValueEx = 0
            oDS.Item("txtanual").ValueEx = 0
            oDS.Item("txt1sem").ValueEx = 0
            oDS.Item("txt2sem").ValueEx = 0
            oDS.Item("txtlstyr").ValueEx = 0

            Dim txtano As SAPbouiCOM.EditText
            txtano = oForm.Items.Item("txtano").Specific
            txtano.DataBind.SetBound(True, "", "txtano")
            ' Writing through the bound control sets the year again and updates the txtano data
            ' source. anoprox captures the resulting text.
            txtano.String = Today.Year - 1
            Dim anoprox As String = txtano.String

            Dim txtene As SAPbouiCOM.EditText
            ' From here on the controls are only bound, with no text assigned. Each one displays
            ' the 0 already placed in its data source.
            txtene = oForm.Items.Item("txtene").Specific
            txtene.DataBind.SetBound(True, "", "txtene")

            Dim txtfeb As SAPbouiCOM.EditText
            txtfeb = oForm.Items.Item("txtfeb").Specific
            txtfeb.DataBind.SetBound(True, "", "txtfeb")

            Dim txtmar As SAPbouiCOM.EditText
            txtmar = oForm.Items.Item("txtmar").Specific
            txtmar.DataBind.SetBound(True, "", "txtmar")

            Dim txtabr As SAPbouiCOM.EditText
            txtabr = oForm.Items.Item("txtabr").Specific
            txtabr.DataBind.SetBound(True, "", "txtabr")

            Dim txtmay As SAPbouiCOM.EditText
            txtmay = oForm.Items.Item("txtmay").Specific
            txtmay.DataBind.SetBound(True, "", "txtmay")

            Dim txtjun As SAPbouiCOM.EditText
            txtjun = oForm.Items.Item("txtjun").Specific
            txtjun.DataBind.SetBound(True, "", "txtjun")

            Dim txtjul As SAPbouiCOM.EditText
            txtjul = oForm.Items.Item("txtjul").Specific
            txtjul.DataBind.SetBound(True, "", "txtjul")

            Dim txtago As SAPbouiCOM.EditText
            txtago = oForm.Items.Item("txtago").Specific
            txtago.DataBind.SetBound(True, "", "txtago")

            Dim txtsep As SAPbouiCOM.EditText
            txtsep = oForm.Items.Item("txtsep").Specific
            txtsep.DataBind.SetBound(True, "", "txtsep")

            Dim txtoct As SAPbouiCOM.EditText
            txtoct = oForm.Items.Item("txtoct").Specific
            txtoct.DataBind.SetBound(True, "", "txtoct")

            Dim txtnov As SAPbouiCOM.EditText
            txtnov = oForm.Items.Item("txtnov").Specific
            txtnov.DataBind.SetBound(True, "", "txtnov")

            Dim txtdic As SAPbouiCOM.EditText
            txtdic = oForm.Items.Item("txtdic").Specific
            txtdic.DataBind.SetBound(True, "", "txtdic")

            Dim txt1sem As SAPbouiCOM.EditText
            txt1sem = oForm.Items.Item("txt1sem").Specific
            txt1sem.DataBind.SetBound(True, "", "txt1sem")

            Dim txt2sem As SAPbouiCOM.EditText
            txt2sem = oForm.Items.Item("txt2sem").Specific
            txt2sem.DataBind.SetBound(True, "", "txt2sem")

            Dim txtanual As SAPbouiCOM.EditText
            txtanual = oForm.Items.Item("txtanual").Specific
            txtanual.DataBind.SetBound(True, "", "txtanual")

            Dim txtlstyr As SAPbouiCOM.EditText
            txtlstyr = oForm.Items.Item("txtlstyr").Specific
            txtlstyr.DataBind.SetBound(True, "", "txtlstyr")

        Catch
            ' Any failure after the batch load lands here and shows a message saying the form
            ' could not be loaded.
            App.MessageBox("No se pudo Cargar Formulario frmIPCmnt")
            ' The Close is wrapped in its own Try because the form may not exist, for example when
            ' loading the XML failed. If the lookup or Close throws, the error is ignored and the
            ' method still exits quietly.
            Try
                App.Forms.Item("frmIPCmnt").Close()
            Catch
            End Try
            Exit Sub
        End Try

        ' The form is shown only after every data source, default value and binding is in place.
        oForm.Visible = True

    End Sub

End Class
