' Stand-in for a Mono defect: Process.Start(url or folder) throws "Cannot find the specified file"
' under Linux. This hands the url or folder to the desktop's opener, xdg-open, as Windows' shell does,
' with the folder's backslashes as slashes.
Public Class Process

    Public Shared Function Start(ByVal fileName As String) As System.Diagnostics.Process
        Return System.Diagnostics.Process.Start(New ProcessStartInfo("xdg-open", """" & fileName.Replace("\", "/") & """") With {.UseShellExecute = False})
    End Function

End Class
