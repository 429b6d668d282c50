' Stand-in for the Windows Script runtime's Scripting.FileSystemObject and TextStream: plain file
' writing.
Imports System.IO
Imports System.Text

Namespace Scripting

    Public Class FileSystemObject
        Public Function CreateTextFile(ByVal FileName As String, Optional ByVal Overwrite As Boolean = True, Optional ByVal Unicode As Boolean = False) As TextStream
            If Not Overwrite AndAlso File.Exists(FileName) Then Throw New IOException("File already exists: " & FileName)
            Return New TextStream(New StreamWriter(FileName, False, If(Unicode, Encoding.Unicode, Encoding.Default)))
        End Function
        Public Function FolderExists(ByVal FolderSpec As String) As Boolean
            Return Directory.Exists(FolderSpec)
        End Function
    End Class

    Public Class TextStream
        Private ReadOnly mWriter As TextWriter
        Friend Sub New(ByVal writer As TextWriter)
            mWriter = writer
        End Sub
        Public Sub WriteLine(Optional ByVal Text As String = "")
            mWriter.Write(Text & vbCrLf)
        End Sub
        Public Function ReadLine() As String
            ' A stream created for writing cannot be read.
            Throw New IOException("Bad file mode")
        End Function
        Public Sub Close()
            mWriter.Close()
        End Sub
    End Class

End Namespace
