Imports System.IO
Imports System.Text
Imports System.Threading

' One add-on, one client: the tests type into it one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The add-on started as the client starts it (Eventos.Main with the stand-ins connected), with the
''' person at the client typing its commands: each line goes through the client stand-in's command
''' entry, and what the add-on prints (DI statements, messages, forms) is read back.
''' </summary>
Public NotInheritable Class AddOn
    Private Shared ReadOnly Started As New Lazy(Of AddOn)(Function() New AddOn())
    Private ReadOnly mKeyboard As New Keyboard()
    Private ReadOnly mScreen As New Screen()

    Public Shared ReadOnly Property Current As AddOn
        Get
            Return Started.Value
        End Get
    End Property

    Private Sub New()
        Console.SetOut(mScreen)
        Console.SetIn(mKeyboard)
        ' The company has no Excel folder, so logs and spreadsheets go to "C:\", here the folder C:.
        Directory.CreateDirectory("C:")
        Dim client As New Thread(AddressOf SAP_Libros_50.Eventos.Main)
        client.SetApartmentState(ApartmentState.STA)
        client.IsBackground = True
        client.Start()
        mKeyboard.WaitForPrompt()
    End Sub

    ''' <summary>Everything the add-on printed so far.</summary>
    Public ReadOnly Property Printed As String
        Get
            Return mScreen.Text(0)
        End Get
    End Property

    ''' <summary>Types the lines and returns what the add-on printed while carrying them out.</summary>
    Public Function Type(ParamArray lines() As String) As String
        Dim mark = mScreen.Length
        mKeyboard.Enter(lines)
        mKeyboard.WaitForPrompt()
        Return mScreen.Text(mark)
    End Function

    ''' <summary>The DI statements in a piece of printed output.</summary>
    Public Shared Function Statements(ByVal output As String) As List(Of String)
        Return output.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.TrimEnd(vbCr(0))).Where(Function(l) l.StartsWith("DI> ")).Select(Function(l) l.Substring(4)).ToList()
    End Function

    ''' <summary>Lines typed by the test; the client asks for the next one when it is done with the last.</summary>
    Private Class Keyboard
        Inherits TextReader
        Private ReadOnly mLines As New Queue(Of String)
        Private mWaiting As Boolean

        Public Sub Enter(ByVal lines() As String)
            SyncLock mLines
                For Each l In lines
                    mLines.Enqueue(l)
                Next
                mWaiting = False
                Monitor.PulseAll(mLines)
            End SyncLock
        End Sub

        Public Sub WaitForPrompt()
            Dim deadline = DateTime.UtcNow.AddSeconds(120)
            SyncLock mLines
                While Not (mWaiting AndAlso mLines.Count = 0)
                    If DateTime.UtcNow > deadline Then Throw New TimeoutException("the add-on did not finish the typed lines")
                    Monitor.Wait(mLines, 200)
                End While
            End SyncLock
        End Sub

        Public Overrides Function ReadLine() As String
            SyncLock mLines
                While mLines.Count = 0
                    mWaiting = True
                    Monitor.PulseAll(mLines)
                    Monitor.Wait(mLines)
                End While
                Return mLines.Dequeue()
            End SyncLock
        End Function
    End Class

    Private Class Screen
        Inherits TextWriter
        Private ReadOnly mText As New StringBuilder

        Public Overrides ReadOnly Property Encoding As Encoding
            Get
                Return Encoding.UTF8
            End Get
        End Property

        Public Overrides Sub Write(ByVal value As Char)
            SyncLock mText
                mText.Append(value)
            End SyncLock
        End Sub

        Public Overrides Sub Write(ByVal value As String)
            SyncLock mText
                mText.Append(value)
            End SyncLock
        End Sub

        Public ReadOnly Property Length As Integer
            Get
                SyncLock mText
                    Return mText.Length
                End SyncLock
            End Get
        End Property

        Public Function Text(ByVal from As Integer) As String
            SyncLock mText
                Return mText.ToString(from, mText.Length - from)
            End SyncLock
        End Function
    End Class
End Class
