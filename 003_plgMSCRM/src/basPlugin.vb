' Holds shared form instances, a public string, three constant XML attribute lists for account,
' lead and contact fields, and two helpers. DealError appends a line with the plugin description,
' the current time, Err.Description and a caller-given location to a log file, then echoes the
' location to the console. WordsMatch checks that every comma-separated item of one string
' appears, preceded by a comma, inside another, and reports its own errors through DealError.
Option Strict Off
Option Explicit On
Module basPlugin
    Public Action As New frmAction
    Public Config As New frmConfig
    Public TempVars As String

    ''' <summary>
    ''' Each constant is only a run of attribute elements with no enclosing element, so callers must
    ''' place it inside one.
    ''' </summary>
    Public Const fsAccounts As String = "<attribute name='accountid'/>" & _
        "<attribute name='primarycontactid'/>" & _
        "<attribute name='name'/>" & _
        "<attribute name='telephone1'/>" & _
        "<attribute name='telephone2'/>" & _
        "<attribute name='fax'/>" & _
        "<attribute name='websiteurl'/>" & _
        "<attribute name='emailaddress1'/>" & _
        "<attribute name='address1_telephone1'/>" & _
        "<attribute name='address1_line1'/>" & _
        "<attribute name='address1_line2'/>" & _
        "<attribute name='address1_line3'/>" & _
        "<attribute name='address1_postalcode'/>" & _
        "<attribute name='address1_city'/>" & _
        "<attribute name='address1_country'/>" & _
        "<attribute name='customertypecode'/>" & _
        "<attribute name='statuscodename'/>" & _
        "<attribute name='description'/>"

    Public Const fsLeads As String = "<attribute name='leadid'/>" & _
        "<attribute name='subject'/>" & _
        "<attribute name='fullname'/>" & _
        "<attribute name='companyname'/>" & _
        "<attribute name='telephone1'/>" & _
        "<attribute name='telephone2'/>" & _
        "<attribute name='telephone3'/>" & _
        "<attribute name='mobilephone'/>" & _
        "<attribute name='fax'/>" & _
        "<attribute name='emailaddress1'/>" & _
        "<attribute name='description'/>" & _
        "<attribute name='address1_line1'/>" & _
        "<attribute name='address1_line2'/>" & _
        "<attribute name='address1_line3'/>" & _
        "<attribute name='address1_postalcode'/>" & _
        "<attribute name='address1_city'/>" & _
        "<attribute name='address1_country'/>"

    Public Const fsContacts As String = "<attribute name='contactid'/>" & _
        "<attribute name='department'/>" & _
        "<attribute name='managername'/>" & _
        "<attribute name='fullname'/>" & _
        "<attribute name='telephone1'/>" & _
        "<attribute name='accountid'/>" & _
        "<attribute name='telephone2'/>" & _
        "<attribute name='mobilephone'/>" & _
        "<attribute name='address1_telephone1'/>" & _
        "<attribute name='fax'/>" & _
        "<attribute name='emailaddress1'/>" & _
        "<attribute name='address1_line1'/>" & _
        "<attribute name='address1_line2'/>" & _
        "<attribute name='address1_line3'/>" & _
        "<attribute name='address1_postalcode'/>" & _
        "<attribute name='address1_city'/>" & _
        "<attribute name='address1_country'/>" & _
        "<attribute name='gendercodename'/>" & _
        "<attribute name='statuscodename'/>" & _
        "<attribute name='description'/>"

	Sub DealError(ByVal errl As String)
        ' Resume Next keeps a failure to open or write the log from raising out of the error
        ' reporter itself, which WordsMatch's handler calls.
        On Error Resume Next

        Dim fh As Integer = FreeFile()
        FileOpen(fh, "c:\oak.log", OpenMode.Append)
        PrintLine(fh, PluginDescription & " - " & Now() & "   " & Err.Description & " @ " & errl)
        FileClose(fh)
		System.Console.WriteLine(errl)
	End Sub

	Function WordsMatch(ByVal Words As String, ByVal Txts As String) As Boolean
		On Error GoTo Error_Handler

		' An empty Txts skips the loop and returns True.
		While Len(Txts) > 0
			' Appending a comma makes the last item end at a comma too: for Txts "a,b" the first
			' pass takes "a" and leaves "b", the second takes "b" and leaves "".
			Dim Txt As String = Left(Txts, InStr(Txts & ",", ",") - 1)
			' The search needs a leading comma, so Words like ",a,b" match; it checks prefixes
			' only, so ",abc" also matches "ab". Exiting here leaves the default False.
			If InStr(Words, "," & Txt) = 0 Then Exit Function
			Txts = Mid(Txts, InStr(Txts & ",", ",") + 1)
		End While
		WordsMatch = True

		Exit Function
Error_Handler:
		' Resume Next carries on at the statement after the failing one.
		DealError(Err.Description & "  @  Plugin.WordsMatch") : Resume Next
	End Function
End Module
