' Stand-in for the Windows Script runtime's Scripting.FileSystemObject and TextStream: plain file
' writing and reading.
Imports System.IO
Imports System.Text

Namespace Scripting

    Public Class FileSystemObject
        Public Function CreateTextFile(ByVal FileName As String, Optional ByVal Overwrite As Boolean = True, Optional ByVal Unicode As Boolean = False) As TextStream
            If Not Overwrite AndAlso File.Exists(FileName) Then Throw New IOException("File already exists: " & FileName)
            Return New TextStream(New StreamWriter(FileName, False, If(Unicode, Encoding.Unicode, Encoding.Default)))
        End Function
        Public Function OpenTextFile(ByVal FileName As String, Optional ByVal IOMode As Integer = 1, Optional ByVal Create As Boolean = False, Optional ByVal Format As Integer = 0) As TextStream
            If IOMode = 1 Then Return New TextStream(New StreamReader(FileName, Encoding.Default))
            Return New TextStream(New StreamWriter(FileName, IOMode = 8, Encoding.Default))
        End Function
        Public Function FolderExists(ByVal FolderSpec As String) As Boolean
            Return Directory.Exists(FolderSpec)
        End Function
        Public Function FileExists(ByVal FileSpec As String) As Boolean
            Return File.Exists(FileSpec)
        End Function
    End Class

    Public Class TextStream
        Private ReadOnly mWriter As TextWriter
        Private ReadOnly mReader As TextReader
        Friend Sub New(ByVal writer As TextWriter)
            mWriter = writer
        End Sub
        Friend Sub New(ByVal reader As TextReader)
            mReader = reader
        End Sub
        Public Sub WriteLine(Optional ByVal Text As String = "")
            mWriter.Write(Text & vbCrLf)
        End Sub
        Public Sub Write(ByVal Text As String)
            mWriter.Write(Text)
        End Sub
        Public Function ReadLine() As String
            Return mReader.ReadLine()
        End Function
        Public ReadOnly Property AtEndOfStream As Boolean
            Get
                Return mReader.Peek() < 0
            End Get
        End Property
        Public Sub Close()
            If mWriter IsNot Nothing Then mWriter.Close()
            If mReader IsNot Nothing Then mReader.Close()
        End Sub
    End Class

End Namespace
