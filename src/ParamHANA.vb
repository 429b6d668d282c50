' Reads and writes appSettings values in the running executable's own configuration file, opening
' it fresh on every call. Reads fall back to a default when the stored value is blank, and writes
' save at once and report success as a Boolean.
Imports System.Configuration

Public Class ParamHANA
    Public Shared Function GetHanaParam(ByVal sKey As String, ByVal sRef As String) As String

        Dim sRetorno As String = ""
        Dim myConfig As Configuration = ConfigurationManager.OpenExeConfiguration(Windows.Forms.Application.ExecutablePath)

        ' A key absent from appSettings yields Nothing here, so reading Value throws to the
        ' caller.
        sRetorno = myConfig.AppSettings.Settings(sKey).Value

        ' A value of only spaces counts as blank, so "  " returns sRef.
        If Trim(sRetorno) = "" Then
            sRetorno = sRef
        End If

        Return sRetorno

    End Function

    Public Shared Function SetHanaParam(ByVal sKey As String, ByVal sRef As String) As Boolean
        Dim bRetorno As Boolean = False

        Try
            Dim myConfig As Configuration = ConfigurationManager.OpenExeConfiguration(Windows.Forms.Application.ExecutablePath)
            ' Only an existing key can be updated; a missing key or a failed save returns False.
            myConfig.AppSettings.Settings(sKey).Value = sRef
            myConfig.Save()
            bRetorno = True
        Catch ex As Exception
            bRetorno = False
        End Try

        Return bRetorno

    End Function
End Class
