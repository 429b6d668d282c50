Imports System.Windows.Forms

''' <summary>
''' Implementation of IWin32Window.
''' </summary>
''' <seealso href="http://msdn.microsoft.com/en-us/library/system.windows.forms.iwin32window.handle.aspx"/>
Public Class WindowWrapper
    Implements IWin32Window

    Private _hwnd As IntPtr

    ''' <param name="handle">Handle to wrap.</param>
    Public Sub New(handle As IntPtr)
        _hwnd = handle
    End Sub

    Public ReadOnly Property Handle() As IntPtr Implements IWin32Window.Handle
        Get
            Return _hwnd
        End Get
    End Property
End Class
