Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' What the add-on's file search asks of the machine: the client's process, which it looks up by
''' name ("SAP Business One") to own its open-file dialog, and a person answering that dialog on
''' the X display.
''' </summary>
Public NotInheritable Class ClientFileDialog
    Implements IDisposable
    Private ReadOnly mClient As Process

    ''' <summary>A process under the client's name runs for as long as this object lives.</summary>
    Public Sub New()
        Dim exe = Path.Combine(Path.GetTempPath(), "SAP Business One")
        If Not File.Exists(exe) Then File.Copy("/bin/sleep", exe)
        mClient = Process.Start(exe, "600")
    End Sub

    ''' <summary>Waits for the open-file dialog, types the file name into it and presses Open.</summary>
    Public Sub Choose(ByVal fileName As String)
        Dim deadline = DateTime.UtcNow.AddSeconds(60)
        Do
            Dim dialog = OpenForms().FirstOrDefault(Function(f) f.AcceptButton IsNot Nothing AndAlso NameBox(f) IsNot Nothing)
            If dialog IsNot Nothing Then
                dialog.Invoke(New Action(Sub()
                                             NameBox(dialog).Text = fileName
                                             CType(dialog.AcceptButton, Button).PerformClick()
                                         End Sub))
                Return
            End If
            If DateTime.UtcNow > deadline Then Throw New TimeoutException("no open-file dialog")
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>Shows the form until it holds the text: the chosen file is read on the dialog's thread.</summary>
    Public Shared Function ShownWith(ByVal form As String, ByVal text As String) As String
        For i = 1 To 100
            Dim shown = AddOn.Current.Type("show " & form)
            If shown.Contains(text) Then Return shown
            Thread.Sleep(100)
        Next
        Throw New TimeoutException(form & " never showed " & text)
    End Function

    Private Shared Function OpenForms() As List(Of Form)
        Try
            Return Application.OpenForms.Cast(Of Form)().ToList()
        Catch ex As InvalidOperationException
            Return New List(Of Form)
        End Try
    End Function

    Private Shared Function NameBox(ByVal c As Control) As ComboBox
        For Each child As Control In c.Controls
            If child.GetType() Is GetType(ComboBox) AndAlso CType(child, ComboBox).DropDownStyle = ComboBoxStyle.DropDown Then Return CType(child, ComboBox)
            Dim inner = NameBox(child)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mClient.Kill()
        mClient.Dispose()
    End Sub
End Class
