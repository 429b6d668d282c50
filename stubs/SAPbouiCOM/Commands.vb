' Stand-in for the SAP Business One client: the commands a person types, one a line.
'   menu UID                          a menu click (MenuEvent)
'   set FORM ITEM VALUE               type into an edit text (then its validate and lost-focus events)
'   select FORM ITEM VALUE            choose a combo value (et_COMBO_SELECT, then its lost-focus event)
'   check FORM ITEM                   tick or untick a check box / choose an option button
'   click FORM ITEM                   press a button or item (et_CLICK and et_ITEM_PRESSED)
'   cell FORM MATRIX COLUMN ROW VALUE type into a matrix cell
'   rightclick FORM ITEM [COLUMN ROW] right click (RightClickEvent)
'   close FORM                        close a form (et_FORM_CLOSE)
'   show FORM / forms / menus         print a form with its items and values, the open forms, the menus
'   quit                              the client shuts down
Imports System.Text.RegularExpressions

Namespace SAPbouiCOM

    Friend Module Commands

        ''' <summary>Splits a line into words; "double quotes" keep spaces in one word.</summary>
        Private Function Words(ByVal line As String) As List(Of String)
            Dim result As New List(Of String)
            For Each m As Match In Regex.Matches(line, """([^""]*)""|(\S+)")
                result.Add(If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value))
            Next
            Return result
        End Function

        Private Function Rest(ByVal w As List(Of String), ByVal from As Integer) As String
            Return If(w.Count > from, String.Join(" ", w.Skip(from)), "")
        End Function

        Public Function Run(ByVal app As Application, ByVal line As String) As Boolean
            Dim w = Words(line)
            If w.Count = 0 OrElse w(0).StartsWith("#") Then Return True
            Dim verb = w(0).ToLowerInvariant()
            ' A context menu left open by a right click closes first, or after the entry chosen from it.
            If verb <> "menu" Then app.CloseContextMenu()
            Select Case verb
                Case "quit", "exit"
                    Return False
                Case "menu"
                    Need(w, 2, "menu UID")
                    Try
                        app.Menus.Item(w(1)).Activate()
                    Finally
                        app.CloseContextMenu()
                    End Try
                Case "menus"
                    Console.Out.Write(app.Menus.Describe(""))
                Case "forms"
                    For Each f As Form In app.Forms
                        Console.Out.WriteLine(f.UniqueID & " """ & f.Title & """")
                    Next
                Case "show"
                    Need(w, 2, "show FORM")
                    Console.Out.WriteLine(app.Forms.Item(w(1)).Describe())
                Case "close"
                    Need(w, 2, "close FORM")
                    app.Forms.Item(w(1)).Close()
                Case "set"
                    Need(w, 3, "set FORM ITEM VALUE")
                    Dim f = app.Forms.Item(w(1))
                    Dim it = f.Items.Item(w(2))
                    Dim e = TryCast(it.Specific, EditText)
                    If e Is Nothing Then Throw New ArgumentException(it.UniqueID & " is not an edit text")
                    Enter(app, f, it.UniqueID, "", -1, Sub() e.String = Rest(w, 3))
                Case "select"
                    Need(w, 4, "select FORM ITEM VALUE")
                    Dim f = app.Forms.Item(w(1))
                    Dim it = f.Items.Item(w(2))
                    Dim c = TryCast(it.Specific, ComboBox)
                    If c Is Nothing Then Throw New ArgumentException(it.UniqueID & " is not a combo box")
                    Dim text = Rest(w, 3)
                    Dim v = If(c.ValidValues.Locate(text, BoSearchKey.psk_ByValue), c.ValidValues.Locate(text, BoSearchKey.psk_ByDescription))
                    If v Is Nothing Then Throw New ArgumentException("no value " & text & " in " & it.UniqueID)
                    ' The person then leaves the combo.
                    If app.RaiseItem(f, BoEventTypes.et_COMBO_SELECT, it.UniqueID, action:=Sub() c.Select(v.Value), itemChanged:=True) Then
                        app.RaiseItem(f, BoEventTypes.et_LOST_FOCUS, it.UniqueID, itemChanged:=True)
                    End If
                Case "check"
                    Need(w, 3, "check FORM ITEM")
                    Dim f = app.Forms.Item(w(1))
                    Press(f, f.Items.Item(w(2)))
                Case "click"
                    Need(w, 3, "click FORM ITEM")
                    Dim f = app.Forms.Item(w(1))
                    Press(f, f.Items.Item(w(2)))
                Case "cell"
                    Need(w, 6, "cell FORM MATRIX COLUMN ROW VALUE")
                    Dim f = app.Forms.Item(w(1))
                    Dim m = TryCast(f.Items.Item(w(2)).Specific, Matrix)
                    If m Is Nothing Then Throw New ArgumentException(w(2) & " is not a matrix")
                    Dim row = CInt(w(4))
                    Dim spec = m.Columns.Item(w(3)).Cells.Item(row).Specific
                    Dim text = Rest(w, 5)
                    If TypeOf spec Is CellComboBox Then
                        app.RaiseItem(f, BoEventTypes.et_COMBO_SELECT, w(2), w(3), row, Sub() CType(spec, CellComboBox).Select(text, BoSearchKey.psk_ByValue), True)
                    Else
                        Enter(app, f, w(2), w(3), row, Sub() spec.String = text)
                    End If
                Case "rightclick"
                    Need(w, 3, "rightclick FORM ITEM [COLUMN ROW]")
                    Dim f = app.Forms.Item(w(1))
                    ' A right click on a row's number cell (the matrix's first column) selects that row.
                    Dim m = TryCast(f.Items.Item(w(2)).Specific, Matrix)
                    Dim row = If(w.Count > 4, CInt(w(4)), -1)
                    If m IsNot Nothing AndAlso row >= 1 AndAlso row <= m.RowCount AndAlso m.Columns.Item(0).UniqueID = w(3) Then m.SelectRow(row, True, False)
                    app.RaiseRightClick(f, w(2), If(w.Count > 3, w(3), ""), row)
                Case Else
                    Throw New ArgumentException("unknown command: " & verb)
            End Select
            Return True
        End Function

        Private Sub Need(ByVal w As List(Of String), ByVal n As Integer, ByVal usage As String)
            If w.Count < n Then Throw New ArgumentException("usage: " & usage)
        End Sub

        ''' <summary>Typing into a field: a key press, the value changes, then the validate and lost-focus events.</summary>
        Private Sub Enter(ByVal app As Application, ByVal f As Form, ByVal item As String, ByVal col As String, ByVal row As Integer, ByVal change As Action)
            app.RaiseItem(f, BoEventTypes.et_GOT_FOCUS, item, col, row)
            If Not app.RaiseItem(f, BoEventTypes.et_KEY_DOWN, item, col, row) Then Return
            change()
            If app.RaiseItem(f, BoEventTypes.et_VALIDATE, item, col, row, itemChanged:=True) Then
                app.RaiseItem(f, BoEventTypes.et_LOST_FOCUS, item, col, row, itemChanged:=True)
            End If
        End Sub

        ''' <summary>A click on an item: et_CLICK, then et_ITEM_PRESSED, with what the item does in between.</summary>
        Public Sub Press(ByVal f As Form, ByVal it As Item)
            Dim app = f.App
            If Not it.Enabled OrElse Not it.Visible Then Throw New ArgumentException(it.UniqueID & " is " & If(it.Visible, "disabled", "hidden"))
            If Not app.RaiseItem(f, BoEventTypes.et_CLICK, it.UniqueID) Then Return
            ' A form the click closed gets no further events.
            If app.Forms.Find(f.UniqueID) IsNot f Then Return
            Dim toggle As Action = Nothing
            If TypeOf it.Specific Is CheckBox Then
                Dim c = CType(it.Specific, CheckBox)
                toggle = Sub() c.Checked = Not c.Checked
            ElseIf TypeOf it.Specific Is OptionBtn Then
                Dim o = CType(it.Specific, OptionBtn)
                toggle = Sub() o.Selected = True
            ElseIf TypeOf it.Specific Is Folder Then
                Dim fo = CType(it.Specific, Folder)
                toggle = Sub() fo.Select()
            End If
            If Not app.RaiseItem(f, BoEventTypes.et_ITEM_PRESSED, it.UniqueID, action:=toggle) Then Return
            ' The client closes a form by itself on its Cancel button.
            If it.UniqueID = "2" AndAlso TypeOf it.Specific Is Button Then f.Close()
        End Sub

    End Module

End Namespace
