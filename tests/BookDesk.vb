Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports SAP_Libros_50

''' <summary>
''' Around the books: the add-on's own Windows Forms windows, answered as a person would; the
''' printer's PDF; and the way past a job's gate, on the client's UI thread.
''' </summary>
Friend Module BookDesk
    Private ReadOnly mShown As New ConcurrentQueue(Of String)
    Private mWatcher As Thread
    Private mGated As Action

    ''' <summary>
    ''' Text of every add-on window seen so far. A moment after it shows, a window is answered with
    ''' its OK button or closed (the hidden report window and the progress bar close themselves).
    ''' </summary>
    Public Function Shown() As String()
        SyncLock mShown
            If mWatcher Is Nothing Then
                mWatcher = New Thread(AddressOf Answer) With {.IsBackground = True}
                mWatcher.Start()
            End If
        End SyncLock
        Return mShown.ToArray()
    End Function

    Private Sub Answer()
        Dim seen As New Dictionary(Of Form, DateTime)
        Do
            Thread.Sleep(300)
            Dim open As Form()
            Try
                open = Application.OpenForms.Cast(Of Form)().ToArray()
            Catch
                Continue Do
            End Try
            For Each f In open.Where(Function(x) x.Visible AndAlso x.Name <> "frmReport" AndAlso x.Name <> "frmBarraEst")
                Dim first As DateTime
                If Not seen.TryGetValue(f, first) Then
                    seen(f) = DateTime.UtcNow
                    mShown.Enqueue(Read(f))
                ElseIf DateTime.UtcNow - first > TimeSpan.FromSeconds(1) Then
                    seen(f) = DateTime.UtcNow
                    f.BeginInvoke(New Action(Sub() Close(f)))
                End If
            Next
        Loop
    End Sub

    Private Function Read(ByVal f As Form) As String
        Dim texts As New List(Of String) From {f.Text}
        ' A message box draws its text itself.
        Dim message = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If message IsNot Nothing Then texts.Add(CStr(message.GetValue(f)))
        texts.AddRange(Controls(f).Select(Function(c) c.Text).Where(Function(t) Not String.IsNullOrWhiteSpace(t)))
        Return String.Join(" | ", texts)
    End Function

    Private Function Controls(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(Controls(x)))
    End Function

    Private Sub Close(ByVal f As Form)
        Dim ok = Controls(f).OfType(Of Button)().FirstOrDefault(Function(b) b.DialogResult = DialogResult.OK OrElse b.Text = "OK")
        If ok IsNot Nothing Then ok.PerformClick() Else f.Close()
    End Sub

    Public Function IsOpen(ByVal name As String) As Boolean
        Return Application.OpenForms.Cast(Of Form)().Any(Function(f) f.Name = name)
    End Function

    ''' <summary>Types the lines and answers every client message box with its default button.</summary>
    Public Function Typed(ParamArray lines() As String) As String
        Shown()
        Dim output = AddOn.Current.Type(lines)
        Dim last = output
        While last.TrimEnd().Split(ControlChars.Lf).Last().StartsWith("[buttons]")
            last = AddOn.Current.Type("")
            output &= last
        End While
        Return output
    End Function

    ''' <summary>What a job's menu entry runs once its gate passed: Tipo, then the opener (Carga_Libro("DIA")).</summary>
    Public Function Behind(ByVal opener As String, ByVal tipo As String) As String
        ' The last job's title mark turns on for a moment after it ends; it would write over the new form's title.
        If Eventos.ProcessADOThread IsNot Nothing Then Eventos.ProcessADOThread.Join(5000)
        Return OnClient(Sub(target)
                            Eventos.Tipo = tipo
                            GetType(Eventos).GetMethod(opener, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {tipo})
                        End Sub)
    End Function

    ''' <summary>
    ''' Starts the work on the client's UI thread and keeps that thread until it is done: Mono's X11
    ''' driver deadlocks when a report dialog scrolls while another UI thread reads the X events.
    ''' </summary>
    Public Sub Hold(ByVal start As Action, ByVal done As Func(Of Boolean))
        OnClient(Sub(target)
                     start()
                     Dim deadline = DateTime.UtcNow.AddSeconds(90)
                     While Not done() AndAlso DateTime.UtcNow < deadline
                         Thread.Sleep(200)
                     End While
                 End Sub)
    End Sub

    ''' <summary>The user's regional settings (es-CL: dates dd-MM-yyyy, as the add-on expects); Nothing: the machine's.</summary>
    Public Sub Regional(ByVal name As String)
        TheAddOn()
        Dim culture = If(name Is Nothing, Nothing, Globalization.CultureInfo.GetCultureInfo(name))
        Globalization.CultureInfo.DefaultThreadCurrentCulture = culture
        OnClient(Sub(target) Thread.CurrentThread.CurrentCulture = If(culture, Globalization.CultureInfo.InvariantCulture))
    End Sub

    Private Function OnClient(ByVal work As Action(Of Eventos)) As String
        Dim target = TheAddOn()
        Dim app = Eventos.App1
        If Not app.Menus.Exists("tests.gate") Then
            app.Menus.Item("MyMenu01").SubMenus.Add("tests.gate", "", SAPbouiCOM.BoMenuType.mt_STRING, -1)
            AddHandler app.MenuEvent, Sub(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef bubble As Boolean)
                                          If pVal.MenuUID = "tests.gate" AndAlso Not pVal.BeforeAction Then mGated()
                                      End Sub
        End If
        mGated = Sub() work(target)
        Return Typed("menu tests.gate")
    End Function

    Private Function TheAddOn() As Eventos
        Dim client = AddOn.Current
        Dim field = GetType(SAPbouiCOM.Application).GetField("MenuEventEvent", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return CType(field.GetValue(Eventos.App1), [Delegate]).GetInvocationList().Select(Function(d) d.Target).OfType(Of Eventos)().First()
    End Function

    Public Function Routine(ByVal name As String, ParamArray args() As Object) As Object
        Return GetType(Eventos).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(TheAddOn(), args)
    End Function

    ''' <summary>
    ''' A finished PDF that the cups-pdf printer wrote (in its "Out" folder, under the printing user's
    ''' home from the user database, whatever HOME says) after the time.
    ''' </summary>
    Public Function PrintedPdf(ByVal since As DateTime) As String
        Dim homes = File.ReadAllLines("/etc/passwd").Select(Function(l) l.Split(":"c)).Where(Function(f) f.Length > 5).Select(Function(f) f(5))
        Dim dirs = File.ReadAllLines("/etc/cups/cups-pdf.conf").Where(Function(l) l.StartsWith("Out ")).SelectMany(Function(l) homes.Select(Function(h) l.Substring(4).Trim().Replace("${HOME}", h)))
        Return dirs.Concat({"/var/spool/cups-pdf/ANONYMOUS"}).Where(AddressOf Directory.Exists).SelectMany(Function(d) Directory.GetFiles(d, "*.pdf")) _
            .FirstOrDefault(Function(f) File.GetLastWriteTimeUtc(f) > since AndAlso File.GetLastWriteTimeUtc(f) < DateTime.UtcNow.AddSeconds(-1))
    End Function

    ''' <summary>Pages of a PDF, from its page tree.</summary>
    Public Function Pages(ByVal pdf As String) As Integer
        Dim body = File.ReadAllText(pdf, System.Text.Encoding.GetEncoding(28591))
        Return Regex.Matches(body, "/Count (\d+)").Cast(Of Match)().Select(Function(m) CInt(m.Groups(1).Value)).DefaultIfEmpty(0).Max()
    End Function
End Module
