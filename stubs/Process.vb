' Stand-in for the shell's opening of a URL by Process.Start(url), which Mono 6.8 fails on Linux:
' it hands the URL to xdg-open (Debian's xdg-utils), which opens it in the user's browser.
Public Class Process
    Public Shared Sub Start(ByVal fileName As String)
        System.Diagnostics.Process.Start("xdg-open", fileName)
    End Sub
End Class
