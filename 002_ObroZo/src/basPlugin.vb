Module basPlugin
    ''' <summary>
    ''' Set from the ActDebug registry value; frmMain then lists each command it receives.
    ''' </summary>
    Public bDebug As Boolean

    Public Sub DealError(ByVal errl As String)
        ' Logging failures are ignored so reporting never raises.
        On Error Resume Next
        Dim intFileNumber As Integer = FreeFile()
        FileOpen(intFileNumber, "c:\oak.log", OpenMode.Append)
        PrintLine(intFileNumber, "ObroZo - " & Now() & "   " & Err.Description & " @ " & errl)
        FileClose(intFileNumber)
        Console.WriteLine(errl)
    End Sub
End Module
