''' <summary>
''' Keeps shared form instances and a scratch string, and checks comma lists; WordsMatch passes its
''' errors to DealError, which appends a line to a log file and echoes it to the console.
''' </summary>
Module basPlugin
    Public Action As New frmAction
    Public Config As New frmConfig
    Public TempVars As String

    Public Sub DealError(ByVal errl As String)
        ' Any failure while logging is ignored, so reporting an error never raises another.
        On Error Resume Next
        Dim intFileNumber As Integer = FreeFile()
        FileOpen(intFileNumber, "c:\oak.log", OpenMode.Append)
        PrintLine(intFileNumber, PluginDescription & " - " & Now() & "   " & Err.Description & " @ " & errl)
        FileClose(intFileNumber)
        Console.WriteLine(errl)
    End Sub
    Function WordsMatch(ByVal Words As String, ByVal Txts As String) As Boolean
        On Error GoTo DealErrors
        ' Returns True only if every comma-separated item of Txts is found in Words right after a
        ' comma; an empty Txts gives True, e.g. Words ",a,b" with Txts "b,a".
        Do Until Len(Txts) <= 0
            Dim w As String = Left(Txts, InStr(Txts & ",", ",") - 1)
            If InStr(Words, "," & w) = 0 Then Exit Function
            Txts = Mid(Txts, InStr(Txts & ",", ",") + 1)
        Loop
        WordsMatch = True
        Exit Function
DealErrors:
        Call DealError(Err.Description & "  @  Plugin.WordsMatch")
        Resume Next
    End Function
End Module
