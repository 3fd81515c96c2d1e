' Stand-in for Internet Explorer's automation object (ProgId "InternetExplorer.Application"), which
' CreateObject finds by that ProgId. There is no browser here: it prints the address it is asked to
' open.
<System.Runtime.InteropServices.ProgId("InternetExplorer.Application")>
Public Class Application
    Public fullscreen As Boolean
    Public Visible As Boolean

    Public Sub Navigate(ByVal Url As String)
        Console.WriteLine("Navigate: " & Url)
    End Sub
End Class
