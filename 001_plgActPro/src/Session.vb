' Connects a host program to an ACT! database, passing every request and result as strings of
' {Key=Value} pairs that GetVar reads and AddVar writes. Most public methods wrap a matching Real
' method inside a common error handler. Initialize supplies the database file, user name and
' password that LoadReal logs on with, so it comes before Load. Searches and the cache walk turn
' each ACT! company and contact into a record string through GetCompany or GetContact, reading
' companies first and then contacts, and log on themselves while ACTFM is Nothing. DoAction leaves
' the database alone and sends a command string to a window of the running ACT! program, while
' Unload and Uninitialize log off and drop the cached lists.
Imports Act.Framework
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports System.Xml

Public Class Session
    Private Index As Short
    ''' <summary>
    ''' Holds the user and data settings merged by MergeVars in Initialize; InitializeReal reads
    ''' DBFile, UserName and Password from it and FindReal reads Alpha.
    ''' </summary>
    Private DataVars As String
    Private UserVars As String
    ''' <summary>
    ''' Set by Load and CacheStart when the logon result says Fail; while it is True, FindReal does
    ''' not try to log on again.
    ''' </summary>
    Private LoadFail As Boolean
    Private Busy As Boolean
    ''' <summary>
    ''' Step of the cache walk kept between calls to CacheRecordReal: START, RUN, START2 or RUN2, or
    ''' TERMINATE after CacheEnd.
    ''' </summary>
    Private CacheState As String

    ''' <summary>
    ''' The open ACT! framework session, Nothing until LoadReal creates it and again after
    ''' UnloadReal; FindReal and CacheStart test it to decide whether to log on.
    ''' </summary>
    Private ACTFM As ActFramework
    Private DbFile As String
    Private UserName As String
    Private Password As String

    ''' <summary>
    ''' Company and contact lists kept across cache calls, with iCacheNum the index of the next
    ''' record to hand out from whichever list is being read.
    ''' </summary>
    Private cmCache As CompanyList
    Private clCache As ContactList
    Private iCacheNum As Integer

    Public Function Install() As String
        On Error GoTo Error_Handler
        Return InstallReal()
' This label is reached only on an error: DealError gets the message tagged with where it
' happened, and Resume Next carries on after the statement that failed. The same pattern guards
' every method in the class.
Error_Handler:
        DealError(Err.Description & " @ Session.Install")
        Resume Next
    End Function

    Public Function Uninstall() As String
        On Error GoTo Error_Handler
        Exit Function
Error_Handler:
        DealError(Err.Description & " @ Session.Uninstall")
        Resume Next
    End Function

    Public Function Configure(ByRef rd As String, ByRef page As String) As String
        On Error GoTo Error_Handler
        ' TempVars starts as the settings passed in and gains Page in upper case. It is returned
        ' once the dialog closes, because ShowDialog blocks until then.
        TempVars = rd
        AddVar(TempVars, "Page", UCase(page))

        ' Page ACTION, in any letter case, opens the Action dialog, and every other page opens
        ' Config.
        If UCase(page) = "ACTION" Then
            Action.ShowDialog()
        Else
            Config.ShowDialog()
        End If

        Return TempVars

Error_Handler:
        DealError(Err.Description & " @ Session.Configure")
        Resume Next
    End Function

    '-------------------------------------------------------------------------------------------------------------------------------------
    Public Function Initialize(ByRef DataRd As String, ByRef UserRd As String, ByRef objCallback As Object) As String
        On Error GoTo Error_Handler
        ' objHost keeps the host callback until Uninitialize clears it.
        objHost = objCallback
        ' InitializeReal reads its settings from DataVars, so both assignments must come before it
        ' runs.
        DataVars = MergeVars(UserRd, DataRd)
        UserVars = UserRd
        Return InitializeReal()

Error_Handler:
        DealError(Err.Description & " @ Session.Initialize")
        Resume Next
    End Function

    Public Function Uninitialize() As String
        On Error GoTo Error_Handler
        ' UninitializeReal logs off through UnloadReal before the host callback is dropped.
        Uninitialize = UninitializeReal()
        objHost = Nothing
        Exit Function
Error_Handler:
        DealError(Err.Description & " @ Session.Uninitialize")
        Resume Next
    End Function

    Public Function Load(ByRef Vars As String) As String
        On Error GoTo Error_Handler
        Load = LoadReal(Vars)
        ' UCase makes the test ignore letter case, so Result=Fail from LoadReal sets LoadFail and
        ' Result=Success clears it.
        LoadFail = (UCase(GetVar(Load, "Result")) = "FAIL")
        Exit Function
Error_Handler:
        DealError(Err.Description & " @ Session.Load")
        Resume Next
    End Function

    Public Function Unload() As String
        On Error GoTo Error_Handler
        Return UnloadReal()
Error_Handler:
        DealError(Err.Description & " @ Session.Unload")
        Resume Next
    End Function

    Public Function FindContact(ByVal rd As String) As String
        On Error GoTo Error_Handler
        ' rd is taken ByVal, so the changes below touch only this copy. Tel goes through
        ' DigitsOnly, Text through WordsOnly, and Begin becomes its first character in upper case,
        ' so Begin=s becomes S. Cmd FindContact makes FindReal return a single record.
        AddVar(rd, "Cmd", "FindContact")
        AddVar(rd, "Tel", DigitsOnly(GetVar(rd, "Tel")))
        AddVar(rd, "Text", WordsOnly(GetVar(rd, "Text")))
        AddVar(rd, "Begin", UCase(Left(GetVar(rd, "Begin"), 1)))
        Return FindReal(rd)
Error_Handler:
        DealError(Err.Description & " @ Session.FindContact")
        Resume Next
    End Function

    Public Function FindList(ByVal rd As String) As String
        On Error GoTo Error_Handler
        ' Cmd FindList makes FindReal collect up to MaxFind records instead of one.
        AddVar(rd, "Cmd", "FindList")
        ' Tel falls back to the Number entry when no Tel is given, so a request that carries only
        ' Number still gets a telephone search.
        AddVar(rd, "Tel", DigitsOnly(GetVar(rd, "Tel", GetVar(rd, "Number"))))
        AddVar(rd, "Text", WordsOnly(GetVar(rd, "Text")))
        AddVar(rd, "Begin", UCase(Left(GetVar(rd, "Begin"), 1)))
        Return FindReal(rd)
Error_Handler:
        DealError(Err.Description & " @ Session.FindList")
        Resume Next
    End Function

    Public Function DoAction(ByVal rd As String) As String
        On Error GoTo Error_Handler
        Return DoActionReal(rd)
Error_Handler:
        DealError(Err.Description & " @ Session.DoAction")
        Resume Next
    End Function

    '----------------------------------------------------------------------------------------------------------------------------------------
    ' Cache Function
    '----------------------------------------------------------------------------------------------------------------------------------------
    Public Function CacheStart() As String
        On Error GoTo Error_Handler
        ' A cache walk can begin before Load. When no session is open it logs on here and stores
        ' the outcome in LoadFail. CacheRecordReal then answers Couldn't start only while ACTFM is
        ' still Nothing.
        CacheState = "START"
        If ACTFM Is Nothing Then
            LoadFail = (UCase(GetVar(LoadReal(""), "Result")) = "FAIL")
        End If
        Return CacheRecordReal()
Error_Handler:
        DealError(Err.Description & " @ Session.CacheStart")
        Resume Next
    End Function

    Public Function CacheEnd() As String
        On Error GoTo Error_Handler
        ' TERMINATE matches none of the branches in CacheRecordReal, so this call and later
        ' CacheRecord calls return an empty string until CacheStart runs again.
        CacheState = "TERMINATE"
        Return CacheRecordReal()
Error_Handler:
        DealError(Err.Description & " @ Session.CacheEnd")
        Resume Next
    End Function

    Public Function CacheRecord() As String
        On Error GoTo Error_Handler
        ' Each call returns the next step of the walk that CacheStart began; CacheRecordReal sets
        ' the order of the results.
        Return CacheRecordReal()
Error_Handler:
        DealError(Err.Description & " @ Session.CacheRecord")
        Resume Next
    End Function

    '-----------------------------------------------------------------------------------
    Public Function Capabilities() As String
        On Error GoTo Error_Handler
        Return "{Version=" & FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart & "." & _
               FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart & "}{Name=ActPro}" & _
               "{Description=Act Professional}{Comments=" & FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).Comments & "}" & CapabilitiesReal()
Error_Handler:
        DealError(Err.Description & " @ Session.Capabilities")
        Resume Next
    End Function

    Public Function Blocked() As Boolean
        On Error GoTo Error_Handler
        Blocked = Busy
        Exit Function
Error_Handler:
        DealError(Err.Description & " @ Session.Blocked")
        Resume Next
    End Function

    '*************************************************************************************************
    '   Code real
    '*************************************************************************************************
    Public Function InstallReal() As String
        On Error GoTo Error_Handler
        Exit Function
Error_Handler:
        DealError(Err.Description & " @ plgActPro.InstallReal")
        Resume Next
    End Function

    '-------------------------------------------------------------------------------------------------------------------------------------
    Public Function InitializeReal() As String
        On Error GoTo Error_Handler
        ' DBFile defaults to (Default. Appending ( before the first character is taken means an
        ' empty value, or any value starting with (, falls back to LastDBFileUsed under
        ' Software\Act. A path such as D:\db starts with D and is kept.
        DbFile = GetVar(DataVars, "DBFile", "(Default")

        If UCase(Left(DbFile & "(", 1)) = "(" Then
            DbFile = RegistryGetUser("Software\Act", "LastDBFileUsed")
        End If

        ' With no UserName setting, the LastUser value under Software\Act is used; Password has no
        ' such fallback.
        UserName = GetVar(DataVars, "UserName", RegistryGetUser("Software\Act", "LastUser"))
        Password = GetVar(DataVars, "Password")
        Exit Function
Error_Handler:
        DealError(Err.Description & " @ plgActPro.Initialize")
        Resume Next
    End Function

    '-------------------------------------------------------------------------------------------------------------------------------------
    Public Function LoadReal(ByRef rd As String) As String
        On Error GoTo Error_Handler
        Dim RetVar As String

        ' RetVar starts as success, and only a value that the error handler leaves in LoadReal
        ' turns it into a failure.
        RetVar = "{Result=Success}"

        Select Case GetVar(rd, "Server", 999)
            Case 0 ' 1Server to nowhere
            Case 999
        End Select

        ' Each call makes a new framework object, so a logon after UnloadReal starts a fresh
        ' session.
        ACTFM = New ActFramework
        ' A database that needs a user name and password refuses the first logon, so its error is
        ' passed over and only the logon with them decides the result.
        On Error Resume Next
        ACTFM.LogOn(DbFile)
        On Error GoTo Error_Handler
        ACTFM.LogOn(DbFile, UserName, Password)

        ' LoadReal stays empty unless Error_Handler has stored Err.Description in it. Resume Next
        ' then lands here, so an error raised by the second LogOn returns
        ' {Result=Fail}{Reason=...} carrying that message.
        If Len(LoadReal) Then
            RetVar = "{Result=Fail}{Reason=" & LoadReal & "}"
        End If

        LoadReal = RetVar
        Exit Function
Error_Handler:
        LoadReal = Err.Description
        DealError(Err.Description & " @ plgActPro.Load")
        Resume Next
    End Function

    '-------------------------------------------------------------------------------------------------------------------------------------
    Public Function UninitializeReal() As String
        On Error GoTo Error_Handler
        UnloadReal()
        Exit Function
Error_Handler:
        DealError(Err.Description & " @ plgActPro.UnloadReal")
        Resume Next
    End Function

    Public Function UnloadReal() As String
        On Error GoTo Error_Handler

        ' Logging off closes the database session. With ACTFM cleared, FindReal and CacheStart
        ' log on again on their next call, FindReal only while LoadFail is False.
        If Not ACTFM Is Nothing Then ACTFM.LogOff()
        ACTFM = Nothing
        ' The cached lists belong to the closed session, so they are dropped with it, and a new
        ' cache walk must begin with CacheStart.
        cmCache = Nothing
        clCache = Nothing
        Exit Function
Error_Handler:
        DealError(Err.Description & " @ plgActPro.UnloadReal")
        Resume Next
    End Function

    '----------------------------------------------------------------------------------
    Public Function FindReal(ByVal rd As String) As String
        On Error GoTo Error_Handler
        Dim s As String

        Dim AlphaFlag As Short
        Dim sBegin As String
        Dim sTel As String = GetVar(rd, "Tel")
        Dim sId As String
        Dim sText As String
        Dim sFilter As String
        Dim bList As Boolean
        Dim StartTime As Single
        Dim MaxFind As Short

        Dim ResultXML As String
        Dim People As Object
        Dim person As String
        Dim Match As Integer
        Dim rdFound As String
        Dim Yield As Boolean

        Dim Pass As Integer
        Dim Fields As String
        Dim FieldList As String
        Dim PhoneList As String
        Dim NumFound As Short

        StartTime = Microsoft.VisualBasic.Timer

        If ACTFM Is Nothing Then
            If Not LoadFail Then LoadReal("")
        End If

        ' MaxFind limits list results to 50 by default, counted across companies and contacts
        ' together. A nonzero Yield lets the host's message queue run after each record is
        ' checked.
        MaxFind = GetVar(rd, "MaxFind", 50)
        Yield = GetVar(rd, "Yield", 0)

        bList = (UCase(GetVar(rd, "Cmd")) = "FINDLIST")

        ' Alpha picks the field for a Begin search: 1, the default, uses the first letter of Name,
        ' and any other value uses the first letter of Company.
        AlphaFlag = GetVar(DataVars, "Alpha", 1)

        'Get search vars
        sBegin = GetVar(rd, "Begin", "#")
        ' # stands for a value that was not given, and it turns off that kind of match. An Id,
        ' when present, skips the search entirely.
        sTel = GetVar(rd, "Tel", "#")
        sId = GetVar(rd, "Id", "#")
        sText = GetVar(rd, "Text", "#")
        ' Speed values below are the seconds since this point, cut to whole milliseconds: 0.12345
        ' s elapsed gives Int(123.45)/1000 = 0.123.
        StartTime = Microsoft.VisualBasic.Timer

        If sId <> "#" Then
            If Right(sId, 1) <> "}" Then sId = sId & "}"
            ' CP names a company and CT a contact; the ID is the 36 characters after the prefix.
            If Left(sId, 2) = "CP" Then
                ' GetCompaniesByID returns a list and (0) takes its first record, which becomes
                ' the same record string a search would return.
                person = GetCompany(ACTFM.Companies.GetCompaniesByID(Nothing, {New Guid(Mid(sId, 3, 36))})(0))
            Else
                person = GetContact(ACTFM.Contacts.GetContactsByID(Nothing, {New Guid(Mid(sId, 3, 36))})(0))
            End If
            ResultXML = person
            AddVar(ResultXML, "Tel", sTel)
            AddVar(ResultXML, "NiceTel", GetVar(rd, "NiceTel"))
            AddVar(ResultXML, "Speed", Int((Microsoft.VisualBasic.Timer - StartTime) * 1000) / 1000)
            AddVar(ResultXML, "Matches", NumFound)
            ' An Id that names no record fails with NoFind, as a search that finds nothing does.
            AddVar(ResultXML, "Result", IIf(Len(person), "Success", "Fail"))
            If Len(person) = 0 Then AddVar(ResultXML, "Reason", "NoFind")
            FindReal = ResultXML
            Exit Function
        End If
        'Search - try telephone num match

        If sTel <> "#" Then
            ' Each digit is wrapped in % wildcards for a LIKE pattern, so 123 becomes %1%2%3% and
            ' matches those digits in order with any separators between them. The loop works on a
            ' copy, so sTel keeps the digits for the match test below.
            PhoneList = "%"
            Dim sDigits As String = sTel
            Do While Len(sDigits) > 0
                PhoneList = PhoneList & Left(sDigits, 1) & "%"
                sDigits = Mid(sDigits, 2)
            Loop
        End If

        ' Both passes share NumFound and ResultXML, so the limits below count matches from both
        ' lists together.
        For Pass = 1 To 2

            'Do filter
            If sBegin <> "#" Then
                sFilter += "<filter type='and'>" & _
                               "<condition attribute= '" & IIf(AlphaFlag = 1, Left(FieldList, InStr(FieldList & ",", ",") - 1), Mid(FieldList, InStr(FieldList & ",", ",") + 1)) & "' operator= 'like' value='" & sBegin & "%'/>" & _
                             "</filter>"
            Else
                If sTel <> "#" Then
                    sFilter += "<filter type='or'>"
                    Do While Len(Fields)
                        sFilter += "<condition attribute= '" & Left(Fields, InStr(Fields & ",", ",") - 1) & "' operator= 'like' value='" & PhoneList & "'/>"
                        Fields = Mid(Fields, InStr(Fields & ",", ",") + 1)
                    Loop
                    sFilter += "</filter>"
                Else
                    If sText <> "#" Then
                        sFilter += "<filter type='or'>" & _
                                      "<condition attribute= '" & Left(FieldList, InStr(FieldList & ",", ",") - 1) & "' operator= 'like' value='" & sText & "%'/>" & _
                                      "<condition attribute= '" & Mid(FieldList, InStr(FieldList & ",", ",") + 1) & "' operator= 'like' value='" & sText & "%'/>" & _
                                   "</filter>"
                    End If
                End If
            End If
            sFilter += "</entity></fetch>"
            ' Pass 1 reads ACT!'s companies and pass 2 its contacts, as CacheRecordReal reads them.
            People = If(Pass = 1, CObj(ACTFM.Companies.GetCompanies(Nothing, Nothing)), ACTFM.Contacts.GetContacts(Nothing))

            If People Is Nothing Then
                If Pass = 3 Then
                    ResultXML = "{Result=Fail}{Reason=" & s & "}"
                    AddVar(ResultXML, "Tel", sTel)
                    AddVar(ResultXML, "NiceTel", GetVar(rd, "NiceTel"))
                    AddVar(ResultXML, "Speed", Int((Microsoft.VisualBasic.Timer - StartTime) * 1000) / 1000)
                    FindReal = ResultXML
                    Exit Function
                End If
            End If
            For Match = 0 To People.Count - 1

                ' Each record becomes its full {Key=Value} string before any test, so a
                ' single-mode result is the whole record.
                person = If(Pass = 1, GetCompany(People(Match)), GetContact(People(Match)))
                Fields = ""
                FieldList = ""
                ' Fields joins the four phone values, each passed through DigitsOnly, with commas
                ' between them. Business2 and Home are written only by GetContact, because
                ' GetCompany writes Business and Fax alone.
                Fields = DigitsOnly(GetVar(person, "Business")) & "," & _
                         DigitsOnly(GetVar(person, "Business2")) & "," & _
                         DigitsOnly(GetVar(person, "Home")) & "," & _
                         DigitsOnly(GetVar(person, "Mobile"))
                If sText <> "#" Then

                    ' FieldList becomes ,name words,company words, with a comma at each end, and
                    ' is the string that WordsMatch checks sText against.
                    FieldList = FieldList & "," & WordsOnly(GetVar(person, "Name") & "") & ","
                    FieldList = FieldList & WordsOnly(GetVar(person, "Company") & "") & ","
                End If

                'Do word search first look for beginning
                If sBegin <> "#" Then
                    ' For a Begin search, FieldList is replaced by a single upper-case letter,
                    ' which the test below compares with sBegin. With Alpha 1 and Begin k, a
                    ' contact whose full name starts with k gives K and matches.
                    FieldList = UCase(Left(IIf(AlphaFlag = 1, GetVar(person, "Name") & "", GetVar(person, "Company") & ""), 1))
                End If

                ' Any one test is enough. InStr finds sTel anywhere inside the joined phones, so
                ' part of a number matches as well as the whole. The text test is left to
                ' WordsMatch, and the letter test needs FieldList to equal sBegin.
                If InStr(Fields, sTel) Or WordsMatch(FieldList, sText) Or FieldList = sBegin Then 'its a match
                    NumFound = NumFound + 1
                    ' In list mode each match adds a List1, List2, ... entry holding rdFound with
                    ' the record's Id, names and phones, and the pass stops once NumFound reaches
                    ' MaxFind.
                    If bList Then
                        AddVar(rdFound, "Id", GetVar(person, "Id"))
                        AddVar(rdFound, "Name", GetVar(person, "Name"))
                        AddVar(rdFound, "Company", GetVar(person, "Company"))
                        AddVar(rdFound, "Phone 1", GetVar(person, "Business"))
                        AddVar(rdFound, "Phone 2", GetVar(person, "Business2"))
                        AddVar(rdFound, "Phone 3", GetVar(person, "Home"))
                        AddVar(rdFound, "Mobile", GetVar(person, "Mobile"))
                        AddVar(ResultXML, "List" & NumFound, rdFound)
                        If NumFound >= MaxFind Then
                            Exit For
                        End If
                    Else
                        ' In single mode the first match becomes the result. A second match stops
                        ' both loops before it can replace the first, so the caller gets the first
                        ' record with Matches=2 and can tell the match was not unique.
                        If NumFound > 1 Then
                            Exit For
                        End If
                        ResultXML = person
                        AddVar(ResultXML, "Tel", sTel)
                        AddVar(ResultXML, "NiceTel", GetVar(rd, "NiceTel"))
                    End If
                End If
                If Yield Then Application.DoEvents()
            Next

            If bList Then
                ' HasName and HasCompany tell the caller that the list entries carry those keys,
                ' and they are written after each pass.
                AddVar(ResultXML, "HasName", 1)
                AddVar(ResultXML, "HasCompany", 1)
                If NumFound >= MaxFind Then
                    Exit For
                End If
            Else
                If NumFound > 1 Then
                    Exit For
                End If
            End If
        Next

        'prepare the result
        If NumFound > 0 Then
            ' A found result keeps the Tel and NiceTel from the single-mode match, and only lists
            ' get ListCount.
            If bList Then AddVar(ResultXML, "ListCount", NumFound)
            AddVar(ResultXML, "Speed", Int((Microsoft.VisualBasic.Timer - StartTime) * 1000) / 1000)
            AddVar(ResultXML, "Matches", NumFound)
            AddVar(ResultXML, "Result", "Success")
            FindReal = ResultXML
        Else
            ' A miss still carries Tel, NiceTel and Speed along with Reason=NoFind, so the caller
            ' sees what was searched for.
            AddVar(ResultXML, "Tel", sTel)
            AddVar(ResultXML, "NiceTel", GetVar(rd, "NiceTel"))
            AddVar(ResultXML, "Speed", Int((Microsoft.VisualBasic.Timer - StartTime) * 1000) / 1000)
            AddVar(ResultXML, "Result", "Fail")
            AddVar(ResultXML, "Reason", "NoFind")
            FindReal = ResultXML
        End If

        Exit Function
Error_Handler:
        s = Err.Description
        DealError(s & " @ plgActPro.Find")
        Resume Next
    End Function

    Public Function CheckRunning(ByRef Start As Boolean) As Boolean
        On Error GoTo Error_Handler
        Exit Function
Error_Handler:
        DealError(Err.Description & " @ plgActPro.CheckRunning")
        Resume Next
    End Function

    '-------------------------------------------------------------------------------------------------------------------------------------
    Public Function DoActionReal(ByRef rd As String) As String
        On Error GoTo Error_Handler
        Dim Cmd As String
        Dim Wnd As Long
        Dim vID As String
        Dim Pre As String

        ' Id arrives as CP or CT followed by the record's GUID, as GetCompany and GetContact write
        ' it. Pre keeps the two letters and vID the rest, which is what the ACT! side receives.
        vID = GetVar(rd, "Id")
        Pre = Left(vID, 2)
        vID = Mid(vID, 3)
        ' Cmd starts as a copy of the whole request, so its other entries travel with the command.
        Cmd = rd
        Select Case UCase(GetVar(rd, "Action"))
            ' These four action names all open the record: a CP Id becomes ShowCompany, and any
            ' other Id becomes ShowContact.
            Case "SHOW CONTACT", "SHOWCONTACT", "SHOW CONTACT IN LIST", "ADD CONTACT HISTORY ITEM"
                If Pre = "CP" Then
                    AddVar(Cmd, "Cmd", "ShowCompany")
                    AddVar(Cmd, "Id", vID)
                Else
                    AddVar(Cmd, "Cmd", "ShowContact")
                    AddVar(Cmd, "Id", vID)
                End If

            Case "NEW CONTACT", "NEWCONTACT"
                AddVar(Cmd, "Cmd", "NewContact")
            Case Else
                ' Any other action makes no command, so nothing is sent.
                Cmd = ""
        End Select

        If Len(Cmd) > 0 Then
            ' The window titled ObroZoAct2005 is looked up first. When it is missing, a second
            ' lookup for a title matching *Act!* only decides which warning the user sees: ACT!
            ' not running, or its plugin window not installed.
            Wnd = FindWindow(0, "ObroZoAct2005")
            If Wnd = 0 Then
                Wnd = FindWindowTitle("*Act!*")

                If Wnd = 0 Then
                    MsgBox("Could not find ACT! Please check that it is running.", MsgBoxStyle.Exclamation, "Act! connector")
                Else
                    MsgBox("Could not find ACT! plugin window.  Please check that it is installed.", MsgBoxStyle.Exclamation, "Act! connector")
                End If
            Else
                ' FindWindowTitle is given the found window as its second argument when it looks
                ' for SmartCmdAct2005. If that lookup returns 0, nothing is sent and no warning is
                ' shown.
                Wnd = FindWindowTitle("SmartCmdAct2005", Wnd)

                If Wnd Then SendMessageText(Wnd, &HC&, 0, Cmd)
            End If
        End If

        Exit Function
Error_Handler:
        DealError(Err.Description & " @ Session.DoActionReal")
        Resume Next
    End Function

    '-------------------------------------------------------------------------------------------------
    Public Function CacheRecordReal() As String
        On Error GoTo Error_Handler
        Dim s As String

        Dim rd As String

        ' Each call performs one step. START loads the companies, RUN hands out one per call,
        ' START2 loads the contacts and RUN2 hands out one per call. With two companies and one
        ' contact, the calls from CacheStart on return Ignore, company 1, company 2, Ignore,
        ' Ignore, contact 1, then Eof on every later call, because RUN2 keeps its state at the
        ' end.
        If CacheState = "START" Then ' CacheStart
            If ACTFM Is Nothing Then
                CacheRecordReal = "{Result=Fail}{Reason=Couldn't start}"
                Exit Function
            End If

            cmCache = ACTFM.Companies.GetCompanies(Nothing, Nothing)

            iCacheNum = 0
            CacheState = "RUN"
            AddVar(rd, "Result", "Ignore")
            If cmCache Is Nothing Then
                CacheRecordReal = "{Result=Fail}{Reason=No resultset}"
                Exit Function
            End If
        ElseIf CacheState = "START2" Then
            clCache = ACTFM.Contacts.GetContacts(Nothing)
            iCacheNum = 0
            CacheState = "RUN2"
            AddVar(rd, "Result", "Ignore")
            If clCache Is Nothing Then
                CacheRecordReal = "{Result=Fail}{Reason=No resultset}"
                Exit Function
            End If
        ElseIf CacheState = "RUN" Then
            ' The end of the company list is reported as Ignore rather than Eof, so the caller
            ' keeps calling and the next call moves on to contacts.
            If iCacheNum = cmCache.Count Then
                AddVar(rd, "Result", "Ignore")
                CacheState = "START2"
                CacheRecordReal = rd
                Exit Function
            End If
            AddVar(rd, "Result", "Success")

            s = GetCompany(cmCache(iCacheNum))

            AddVar(rd, "Fields", s)
            iCacheNum = iCacheNum + 1
            CacheRecordReal = rd
        ElseIf CacheState = "RUN2" Then
            If iCacheNum = clCache.Count Then
                AddVar(rd, "Result", "Eof")
                CacheState = "RUN2"
                CacheRecordReal = rd
                Exit Function
            End If
            AddVar(rd, "Result", "Success")
            s = GetContact(clCache(iCacheNum))
            AddVar(rd, "Fields", s)
            iCacheNum = iCacheNum + 1
        End If

        CacheRecordReal = rd

        Exit Function
Error_Handler:
        DealError(Err.Description & " @ plgActPro.CacheRecordReal")
        Resume Next
    End Function

    '-----------------------------------------------------------------------------------
    Public Function CapabilitiesReal() As String
        On Error GoTo Error_Handler
        ' These fixed entries follow the version and name entries that Capabilities writes.
        ' NeedContact names Show Contact, one of the actions DoActionReal handles.
        CapabilitiesReal = "{License=Contact}" & _
                           "{Version=3}" & _
                           "{Client=1}" & _
                           "{Server=1}" & _
                           "{NeedContact=Show Contact}"
        Exit Function
Error_Handler:
        DealError(Err.Description & " @ plgActPro.Capabilities")
        Resume Next
    End Function

    ' Properties not supported
    Public Function SetProperty(ByRef Prop As String, ByRef Value As Object) As String
        On Error GoTo Error_Handler
        Exit Function
Error_Handler:
        DealError(Err.Description & " @ plgActPro.SetProperty")
        Resume Next
    End Function

    ' Properties not supported
    Public Function GetProperty(ByRef Prop As String) As String
        On Error GoTo Error_Handler
        Exit Function
Error_Handler:
        DealError(Err.Description & " @ plgActPro.GetProperty")
        Resume Next
    End Function

    Public Function GetCompany(ByVal itm As Company) As String
        On Error GoTo Error_Handler

        ' FindReal and DoActionReal read the CP prefix to tell a company Id from a contact Id.
        ' Company and NiceName both take the company name, and the record gets no Name key.
        AddVar(GetCompany, "Id", "CP" & itm.ID.ToString())
        AddVar(GetCompany, "Company", itm.Name)
        AddVar(GetCompany, "NiceName", itm.Name)
        AddVar(GetCompany, "Business", itm.Fields("TBL_COMPANY.BUSINESS_PHONE", True), True)
        AddVar(GetCompany, "Fax", itm.Fields("TBL_COMPANY.FAX_PHONE", True), True)

        AddVar(GetCompany, "Address1", itm.Fields("TBL_COMPANY.BUSINESS_LINE1", True), True)
        AddVar(GetCompany, "Address2", itm.Fields("TBL_COMPANY.BUSINESS_LINE2", True), True)
        AddVar(GetCompany, "Address3", itm.Fields("TBL_COMPANY.BUSINESS_LINE3", True), True)
        AddVar(GetCompany, "Town", itm.Fields("TBL_COMPANY.BUSINESS_CITY", True), True)
        AddVar(GetCompany, "PostCode", itm.Fields("TBL_COMPANY.BUSINESS_POSTALCODE", True), True)
        AddVar(GetCompany, "Country", itm.Fields("TBL_COMPANY.BUSINESS_COUNTRYNAME", True), True)
        AddVar(GetCompany, "Web site", itm.Fields("TBL_COMPANY.WEBADDRESS", True), True)
        ' The company category goes to Type, while GetContact writes Type=Contact and puts the
        ' contact category in Position.
        AddVar(GetCompany, "Type", itm.Fields("TBL_COMPANY.CATEGORY", True), True)

        Exit Function
Error_Handler:
        DealError(Err.Description & " @ plgActPro.GetCompany")
        Resume Next
    End Function

    Public Function GetContact(ByVal itm As Contact) As String
        On Error GoTo Error_Handler

        ' Contact Ids use the CT prefix, the counterpart of CP in GetCompany.
        AddVar(GetContact, "Id", "CT" & itm.ID.ToString())
        AddVar(GetContact, "Name", itm.FullName)
        AddVar(GetContact, "Company", itm.Company, True)
        Dim NiceName As String
        NiceName = itm.FullName
        ' The full name and the company are joined by a comma only when both are non-empty: full
        ' name A and company B give A, B, and a contact with no full name gives just B.
        If Len(NiceName) > 0 And Len(itm.Company) > 0 Then NiceName = NiceName & ", "
        NiceName = NiceName & itm.Company
        AddVar(GetContact, "NiceName", NiceName, True)
        AddVar(GetContact, "Dept", itm.Fields("TBL_CONTACT.DEPARTMENT", True), True)
        AddVar(GetContact, "Business", itm.Fields("TBL_CONTACT.BUSINESS_PHONE", True), True)
        AddVar(GetContact, "Business2", itm.Fields("TBL_CONTACT.ALTERNATE_PHONE", True), True)
        AddVar(GetContact, "Mobile", itm.Fields("TBL_CONTACT.MOBILE_PHONE", True), True)
        AddVar(GetContact, "Home", itm.Fields("TBL_CONTACT.HOME_PHONE", True), True)
        AddVar(GetContact, "Fax", itm.Fields("TBL_CONTACT.FAX_PHONE", True), True)
        AddVar(GetContact, "Address1", itm.Fields("TBL_CONTACT.BUSINESS_LINE1", True), True)
        AddVar(GetContact, "Address2", itm.Fields("TBL_CONTACT.BUSINESS_LINE2", True), True)
        AddVar(GetContact, "Address3", itm.Fields("TBL_CONTACT.BUSINESS_LINE3", True), True)
        AddVar(GetContact, "Town", itm.Fields("TBL_CONTACT.BUSINESS_CITY", True), True)
        AddVar(GetContact, "PostCode", itm.Fields("TBL_CONTACT.BUSINESS_POSTALCODE", True), True)
        AddVar(GetContact, "Type", "Contact", True)
        AddVar(GetContact, "Country", itm.Fields("TBL_CONTACT.BUSINESS_COUNTRYNAME", True), True)
        AddVar(GetContact, "Web site", itm.Fields("TBL_CONTACT.CONTACTWEBADDRESS", True), True)
        AddVar(GetContact, "Position", itm.Fields("TBL_CONTACT.CATEGORY", True), True)
        Exit Function
Error_Handler:
        DealError(Err.Description & " @ plgActPro.GetContact")
        Resume Next
    End Function


End Class
