' Connects a telephony host to a Microsoft CRM server, so that a dialled number, a name or an
' initial can be looked up among accounts, leads and contacts, CRM pages can be opened and all
' records can be streamed out one at a time. Each public method the host calls traps errors
' through DealError and hands off to a matching Real method. Settings and results travel as
' strings of {Name=Value} pairs, read with GetVar and written with AddVar. Initialize must come
' first because it sets the shared Server and the Use flags. Load then obtains the caller identity
' in oUserAuth, which every CRM query passes along. Caching is a state machine kept in CacheState,
' objCache and CacheInd across successive calls.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Xml
Imports System.Math
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Public Class Session

''' <summary>
''' Created with the session. LoadReal shows it 10 units high at Top -50, which keeps it almost
''' entirely off the top of the screen.
''' </summary>
Public fMain As New frmMain

   Private Index As Short
   ''' <summary>
   ''' Holds the user and data strings merged by Initialize. InitializeReal reads Server and the Use
   ''' flags from it, and FindReal reads Alpha from it.
   ''' </summary>
   Private DataVars As String
   Private UserVars As String
   ''' <summary>
   ''' True after a Load whose Result was Fail. FindReal then skips its own login attempt, so a
   ''' failing login is not repeated on every search.
   ''' </summary>
   Private LoadFail As Boolean
   Private Busy As Boolean
   ''' <summary>
   ''' Holds START, RUN1, RUN2, RUN3, END or TERMINATE. CacheRecordReal uses it to decide whether to
   ''' run a query, return a record or report Eof.
   ''' </summary>
   Private CacheState As String
   ''' <summary>
   ''' Holds the result nodes of the entity being cached. CacheInd is the index of the next node to
   ''' hand out.
   ''' </summary>
   Private objCache As XmlNodeList
   ''' <summary>
   ''' When one of these flags is False, that entity's query is never sent. The empty XmlDocument
   ''' then yields zero result nodes, so searches and caching move on to the next entity.
   ''' </summary>
   Private UseAccounts As Boolean
   Private UseLeads As Boolean
   Private UseContacts As Boolean
   ''' <summary>
   ''' Built with the session and rebuilt in LoadReal after UnloadReal has set it to Nothing.
   ''' </summary>
   Private oBizUser As New Microsoft.Crm.Platform.Proxy.BizUser
   Private CacheInd As Long
   
'*****************************************************************************************************************************************
' The methods the host calls
'*****************************************************************************************************************************************

Public Function Install() As String
    ' Every method uses the same pattern. GoTo Done skips the handler, any error after Done jumps
    ' to ErrorHandler, DealError reports it tagged with the method name, and Resume Next carries
    ' on with the statement after the one that failed.
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ Session.Install")
    Resume Next
Done:
    Install = InstallReal()
End Function

Public Function Uninstall() As String
    On Error GoTo ErrorHandler

Exit Function
ErrorHandler:
    Call DealError(Err.Description & " @ Session.Uninstall")
    Resume Next
End Function

Public Function Configure(ByRef rd As String, ByRef page As String) As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ Session.Configure")
    Resume Next
Done:
    ' TempVars is the shared var string that the Action and Config dialogs read and change.
    ' Whatever they leave in it becomes the return value.
    TempVars = rd
    Call AddVar(TempVars, "Page", VB.UCase(page), False)
    ' The page name is compared upper-cased, so "action" also opens Action and any other name
    ' opens Config. ShowDialog blocks until the dialog closes, so TempVars is read back only after
    ' the user has finished.
    If UCase(page) = "ACTION" Then
        Action.ShowDialog()
    Else
        Config.ShowDialog()
    End If
    Configure = TempVars
End Function

Public Function Initialize(ByRef DataRd As String, ByRef UserRd As String, ByRef objCallback As Object) As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ Session.Initialize")
    Resume Next
Done:
    ' Kept so that other code can call back into the host. Uninitialize releases it.
    objHost = objCallback
    ' UserRd is kept alone in UserVars and also merged with DataRd, so a single GetVar on DataVars
    ' sees both sets of settings.
    DataVars = MergeVars(UserRd, DataRd)
    UserVars = UserRd
    Initialize = InitializeReal()
End Function

Public Function Uninitialize() As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ Session.Uninitialize")
    Resume Next
Done:
    ' The CRM proxy and identity are dropped before the host callback is released.
    Uninitialize = UninitializeReal()
    objHost = Nothing
End Function

Public Function Load(ByRef Vars As String) As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ Session.Load")
    Resume Next
Done:
    Load = Me.LoadReal(Vars)
    ' The returned string is inspected here rather than in LoadReal. Only a Result of Fail, in any
    ' letter case, sets LoadFail, and a Success clears it again.
    LoadFail = (VB.UCase(GetVar(Load, "Result", "")) = "FAIL")

End Function

Public Function Unload() As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ Session.Unload")
    Resume Next
Done:
    Unload = UnloadReal()
End Function

Public Function FindContact(ByVal rd As String) As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ Session.FindContact")
    Resume Next
Done:
    ' Cmd tells FindReal to work in single-match mode.
    Call AddVar(rd, "Cmd", "FindContact", False)
    Call AddVar(rd, "Tel", DigitsOnly(GetVar(rd, "Tel", ""), False), False)
    Call AddVar(rd, "Text", WordsOnly(GetVar(rd, "Text", "")), False)
    ' Begin is cut to its first character and upper-cased, so "smith" becomes "S". FindReal
    ' compares it with the upper-cased initial of each record.
    Call AddVar(rd, "Begin", UCase(Left$(GetVar(rd, "Begin", ""), 1)), False)
    FindContact = FindReal(rd)
End Function

Public Function FindList(ByVal rd As String) As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ Session.FindList")
    Resume Next
Done:
    Call AddVar(rd, "Cmd", "FindList", False)
    ' If the host sent no Tel, the Number var is used instead. FindList has this fallback and
    ' FindContact does not.
    Call AddVar(rd, "Tel", DigitsOnly(GetVar(rd, "Tel", GetVar(rd, "Number", "")), False), False)
    Call AddVar(rd, "Text", WordsOnly(GetVar(rd, "Text", "")), False)
    Call AddVar(rd, "Begin", UCase(Left$(GetVar(rd, "Begin", ""), 1)), False)
    FindList = FindReal(rd)
End Function

Public Function DoAction(ByVal rd As String) As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ Session.DoAction")
    Resume Next
Done:
    DoAction = DoActionReal(rd)
End Function

Public Function CacheStart() As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ Session.CacheStart")
    Resume Next
Done:
    ' START makes the following CacheRecordReal run the account query instead of returning a
    ' record.
    CacheState = "START"
    ' If no identity exists yet, a login is attempted with an empty var string, so LoadReal's
    ' defaults apply and the form is shown.
    If (oUserAuth Is Nothing) Then
        Dim LoadResult As String = Me.LoadReal()
        LoadFail = (VB.UCase(GetVar(LoadResult, "Result", "")) = "FAIL")
    End If
    ' The value returned here is the outcome of the START step, not a record. Records come from
    ' later CacheRecord calls.
    CacheStart = CacheRecordReal()
End Function

Public Function CacheEnd() As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ Session.CacheEnd")
    Resume Next
Done:
    ' With objCache cleared and the state set to TERMINATE, CacheRecordReal's node lookup fails.
    ' It then falls through to the Eof branch and sets CacheState to END.
    objCache = Nothing
    CacheState = "TERMINATE"
    CacheEnd = CacheRecordReal()
End Function

''' <summary>
''' Each call returns the next cached record, an Ignore while the next entity is being loaded, or
''' Eof.
''' </summary>
Public Function CacheRecord() As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ Session.CacheRecord")
    Resume Next
Done:
    CacheRecord = CacheRecordReal()
End Function

Public Function Capabilities() As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ Session.Capabilities")
    Resume Next
Done:
    ' The version comes from the file version of the running assembly, so a file version 2.5.x.x
    ' gives {Version=2.5}. CapabilitiesReal's fixed pairs are appended after the name, description
    ' and comments.
    Capabilities = "{Version=" & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMajorPart & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMinorPart & "}" & "{Name=MSCRM}{Description=Microsoft CRM}" & _
       "{Comments=" & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).Comments & "}" & CapabilitiesReal()
End Function


Public Function Blocked() As Boolean
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ Session.Blocked")
    Resume Next
Done:
    Blocked = Busy
End Function

'*****************************************************************************************************************************************
' Real methods
'*****************************************************************************************************************************************

Public Function InstallReal() As String
    On Error GoTo ErrorHandler

Exit Function
ErrorHandler:
    Call DealError(Err.Description & " @ plgMSCRM.InstallReal")
    Resume Next
End Function

Public Function InitializeReal() As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ plgMSCRM.Initialize")
    Resume Next
Done:
    'store Server in mscrm dll to have access to it from the mscrm lib
    Server = "http://" & GetVar(DataVars, "Server", "localhost")
    ' The default 1 gives True, and a stored "0" gives False. A value CBool cannot convert raises
    ' an error, and Resume Next then skips the assignment, which leaves the flag at its previous
    ' value.
    UseAccounts = CBool(GetVar(DataVars, "UseAccounts", 1))
    UseLeads = CBool(GetVar(DataVars, "UseLeads", 1))
    UseContacts = CBool(GetVar(DataVars, "UseContacts", 1))
End Function

Public Function LoadReal(Optional ByRef rd As String = "") As String
    Dim Text As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    ' The error text is kept in Text so that the check after WhoAmI can turn any earlier error
    ' into a Fail result carrying that reason.
    Text = Err.Description
    Call DealError(Text & " @ plgMSCRM.Load")
    Resume Next
Done:
    ' Success is assumed first and replaced only by the two failure checks at the end.
    LoadReal = "{Result=Success}"
    
    Select Case GetVar(rd, "Server", 999)
        Case 0
        Case 999
    End Select
    
    ' Do we want to show this window?
    If GetVar(rd, "Client", 1) <> 0 Then
        ' Top is set again after Show, in case showing the form moved it.
        fMain.Height = 10
        fMain.Top = -50
        fMain.Show()
        fMain.Top = -50
    End If
    
    ' Requests run under the Windows identity of the process user. Unload drops the proxy, so a
    ' later Load makes a new one.
    If oBizUser Is Nothing Then oBizUser = New Microsoft.Crm.Platform.Proxy.BizUser
    oBizUser.Credentials = System.Net.CredentialCache.DefaultCredentials
    oBizUser.Url = Server & "/mscrmservices/BizUser.srf"
    ' WhoAmI returns the identity object that FindReal and CacheRecordReal pass to every
    ' ExecuteQuery call. It is left as Nothing if the call fails.
    oUserAuth = oBizUser.WhoAmI()
    
    ' The error check comes before the identity check, so a real error message takes precedence
    ' over the generic "No user" reason.
    If Len(Text) Then
        LoadReal = "{Result=Fail}{Reason=" & Text & "}"
        Exit Function
    End If

    If (oUserAuth Is Nothing) Then
        LoadReal = "{Result=Fail}{Reason=No user}"
        Exit Function
    End If

End Function

Public Function UninitializeReal() As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ plgMSCRM.UnloadReal")
    Resume Next
Done:
    Call UnloadReal()
End Function

Public Function UnloadReal() As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ plgMSCRM.UnloadReal")
    Resume Next
Done:

    ' With oUserAuth cleared, the next FindReal or CacheStart logs in again.
    oBizUser = Nothing
    oUserAuth = Nothing

End Function

''' <summary>
''' Either fetches one record by a prefixed Id, or searches accounts, then leads, then contacts with
''' a single filter. Matches are then checked again on the client. In single mode the first hit is
''' returned. In list mode up to MaxFind entries are returned as List1, List2 and so on.
''' </summary>
Public Function FindReal(ByVal rd As String) As String
    Dim Text As String
    Dim Pcount As Short
    Dim FindTel As String
    Dim ListEntry As String
    Dim Xresult As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Text = Err.Description
    Call DealError(Text & " @ plgMSCRM.Find")
    Resume Next
Done:
    Dim RecordType As Integer
    Dim Begin As String
    Dim Query As String
    Dim IdQuery As String
    Dim IdRecord As String
    Dim Id As String
    Dim ResultSet As String
    Dim loop1 As Integer
    Dim Record As String
    Dim newXmlResult As XmlNodeList
    Dim oXmlDocument As XmlDocument
    
    Dim CrmQuery As Object = New Microsoft.Crm.Platform.Proxy.CRMQuery
    Dim Phones As String
    Dim Others As String
    Dim SearchText As String
    Dim StartTime As Single
    Dim Tel As String = GetVar(rd, "Tel", "")
    Dim IsFindList As Boolean
    Dim MaxFind As Short
    Dim Yield As Boolean
    Dim AlphaFlag As Short

    ' StartTime is taken again after the lazy login below, so Speed measures only the query work.
    StartTime = Timer()

    ' Logs in only when there is no identity yet and the last Load did not fail.
    If (oUserAuth Is Nothing) Then
        If Not LoadFail Then
            Call Me.LoadReal()
        End If
    End If
    
    ' MaxFind limits the rows fetched from each entity as well as the length of the list. A value
    ' above 32767 overflows CShort, and the handler then leaves MaxFind at 0.
    MaxFind = CShort(GetVar(rd, "MaxFind", 50))
    Yield = CBool(GetVar(rd, "Yield", 0))
    IsFindList = (UCase(GetVar(rd, "Cmd", "")) = "FINDLIST")
    ' Alpha comes from the configuration, not from the request. It chooses which name field is
    ' used for the initial-letter search.
    AlphaFlag = CShort(GetVar(DataVars, "Alpha", 1))
    ' "#" marks a var that is absent. Each filter and check below is active only when its value is
    ' not "#".
    Begin = GetVar(rd, "Begin", "#")
    Tel = GetVar(rd, "Tel", "#")
    Id = GetVar(rd, "Id", "#")
    SearchText = GetVar(rd, "Text", "#")

    StartTime = Timer()
    ' The first character of Id selects the entity: A for account, L for lead, and anything else
    ' for contact. Mid$(Id, 2) removes that prefix before the id is sent.
    If Id <> "#" Then
        CrmQuery.Credentials = System.Net.CredentialCache.DefaultCredentials
        CrmQuery.Url = Server & "/mscrmservices/CRMQuery.srf"
        
        ' A missing closing brace is added, so "A{guid" becomes "A{guid}" and "{guid}" is queried.
        If Microsoft.VisualBasic.Right$(Id, 1) <> "}" Then
            Id = Id & "}"
        End If
        
        If Microsoft.VisualBasic.Left$(Id, 1) = "A" Then
        RecordType = 1
        
        IdQuery = "<fetch mapping='logical'>" _
        & "<entity name='account'>" _
        & "<attribute name='accountid'/>" _
        & "<attribute name='primarycontactid'/>" _
        & "<attribute name='name'/>" _
        & "<attribute name='telephone1'/>" _
        & "<attribute name='telephone2'/>" _
        & "<attribute name='fax'/>" _
        & "<attribute name='websiteurl'/>" _
        & "<attribute name='emailaddress1'/>" _
        & "<attribute name='address1_telephone1'/>" _
        & "<attribute name='address1_line1'/>" _
        & "<attribute name='address1_line2'/>" _
        & "<attribute name='address1_line3'/>" _
        & "<attribute name='address1_postalcode'/>" _
        & "<attribute name='address1_city'/>" _
        & "<attribute name='address1_country'/>" _
        & "<attribute name='customertypecode'/>" _
        & "<attribute name='statuscodename'/>" _
        & "<attribute name='description'/>"
        
        ' Escape turns quotes, ampersands and angle brackets into entities, so the id stays inside
        ' the value attribute of the fetch XML.
        IdQuery = IdQuery & "<filter type='and'><condition attribute= 'accountid' operator= 'eq' value='" & System.Security.SecurityElement.Escape(Mid$(Id, 2)) & "'/></filter>"
        ElseIf Microsoft.VisualBasic.Left$(Id, 1) = "L" Then
        RecordType = 2
        
        IdQuery = "<fetch mapping='logical'>" _
        & "<entity name='lead'>" _
        & "<attribute name='leadid'/>" _
        & "<attribute name='subject'/>" _
        & "<attribute name='fullname'/>" _
        & "<attribute name='companyname'/>" _
        & "<attribute name='telephone1'/>" _
        & "<attribute name='telephone2'/>" _
        & "<attribute name='telephone3'/>" _
        & "<attribute name='mobilephone'/>" _
        & "<attribute name='fax'/>" _
        & "<attribute name='emailaddress1'/>" _
        & "<attribute name='description'/>" _
        & "<attribute name='address1_line1'/>" _
        & "<attribute name='address1_line2'/>" _
        & "<attribute name='address1_line3'/>" _
        & "<attribute name='address1_postalcode'/>" _
        & "<attribute name='address1_city'/>" _
        & "<attribute name='address1_country'/>"
                
        IdQuery = IdQuery & "<filter type='and'><condition attribute= 'leadid' operator= 'eq' value='" & System.Security.SecurityElement.Escape(Mid$(Id, 2)) & "'/></filter>"
        Else
        RecordType = 3
                
        IdQuery = "<fetch mapping='logical'>" _
        & "<entity name='contact'>" _
        & "<attribute name='contactid'/>" _
        & "<attribute name='department'/>" _
        & "<attribute name='managername'/>" _
        & "<attribute name='fullname'/>" _
        & "<attribute name='telephone1'/>" _
        & "<attribute name='accountid'/>" _
        & "<attribute name='telephone2'/>" _
        & "<attribute name='mobilephone'/>" _
        & "<attribute name='address1_telephone1'/>" _
        & "<attribute name='fax'/>" _
        & "<attribute name='emailaddress1'/>" _
        & "<attribute name='address1_line1'/>" _
        & "<attribute name='address1_line2'/>" _
        & "<attribute name='address1_line3'/>" _
        & "<attribute name='address1_postalcode'/>" _
        & "<attribute name='address1_city'/>" _
        & "<attribute name='address1_country'/>" _
        & "<attribute name='gendercodename'/>" _
        & "<attribute name='statuscodename'/>" _
        & "<attribute name='description'/>"
         
        IdQuery = IdQuery & "<filter type='and'><condition attribute= 'contactid' operator= 'eq' value='" & System.Security.SecurityElement.Escape(Mid$(Id, 2)) & "'/></filter>"
        End If
        
        IdQuery = IdQuery & "</entity></fetch>"
                        
        ResultSet = CrmQuery.ExecuteQuery(oUserAuth, IdQuery)
        oXmlDocument = New XmlDocument
        ' With no resolver, loading the returned XML does not fetch any external resource.
        oXmlDocument.XmlResolver = Nothing
        ' The service returns only the result fragment, so an XML declaration is put in front of
        ' it before parsing.
        oXmlDocument.LoadXml("<?xml version='1.0'?>" & ResultSet)
        newXmlResult = oXmlDocument.GetElementsByTagName("result")
        ' Choose maps RecordType 1, 2 and 3 to the type names that GetContact expects. Only the
        ' first result node is used.
        IdRecord = GetContact(Choose(RecordType, "ACCOUNT", "LEAD", "CONTACT"), newXmlResult(0))

        Xresult = IdRecord
        Call AddVar(Xresult, "Tel", Tel, False)
        Call AddVar(Xresult, "NiceTel", GetVar(rd, "NiceTel", ""), False)
        ' Speed is in seconds truncated to milliseconds. For 0.12345 s, Int(123.45) is 123, which
        ' gives 0.123.
        Call AddVar(Xresult, "Speed", Int((Timer() - StartTime) * 1000) / 1000, False)
        ' Pcount is never incremented on this path, so Matches is always 0 here. An id that matches
        ' no record fails with NoFind, as a search that finds nothing does.
        Call AddVar(Xresult, "Matches", Pcount, False)
        Call AddVar(Xresult, "Result", IIf(Len(IdRecord), "Success", "Fail"), False)
        If Len(IdRecord) = 0 Then Call AddVar(Xresult, "Reason", "NoFind", False)
        FindReal = Xresult
        Exit Function
        End If
    
    ' The dialled digits are spread out with wildcards, so "5551" becomes "%5%5%5%1%". That
    ' pattern matches stored numbers with any separators, such as "555-1" or "(555) 1". The loop
    ' works on a copy, so Tel keeps the digits for the check of each record below.
    If Tel <> "#" Then
        FindTel = "%"
        Dim TelLeft As String = Tel
        Do While Len(TelLeft) > 0
            FindTel = FindTel & Left$(TelLeft, 1) & "%"
            TelLeft = Mid$(TelLeft, 2)
        Loop
    End If
    
    ' RecordType 1, 2 and 3 stand for accounts, leads and contacts. They are searched in that
    ' order, and a search can stop early.
    RecordType = 1
    Do
    
        CrmQuery.Credentials = System.Net.CredentialCache.DefaultCredentials
        CrmQuery.Url = Server & "/mscrmservices/CRMQuery.srf"
                 
        If RecordType = 1 Then
            ' page 1 with count MaxFind asks the server for at most MaxFind rows of this entity.
            Query = "<fetch mapping='logical' page= '1' count='" & MaxFind & "'>" _
            & "<entity name='account'>" _
        & "<attribute name='accountid'/>" _
        & "<attribute name='primarycontactid'/>" _
        & "<attribute name='name'/>" _
        & "<attribute name='telephone1'/>" _
        & "<attribute name='telephone2'/>" _
        & "<attribute name='fax'/>" _
        & "<attribute name='websiteurl'/>" _
        & "<attribute name='emailaddress1'/>" _
        & "<attribute name='address1_telephone1'/>" _
        & "<attribute name='address1_line1'/>" _
        & "<attribute name='address1_line2'/>" _
        & "<attribute name='address1_line3'/>" _
        & "<attribute name='address1_postalcode'/>" _
        & "<attribute name='address1_city'/>" _
        & "<attribute name='address1_country'/>" _
        & "<attribute name='customertypecode'/>" _
        & "<attribute name='statuscodename'/>" _
        & "<attribute name='description'/>"
            ' Phones names the attributes used in the telephone filter. Others names the two name
            ' attributes used for the Begin and Text filters.
            Phones = "telephone1,telephone2,telephone3"
            Others = "address1_primarycontactname,name"
    ElseIf RecordType = 2 Then
    Query = "<fetch mapping='logical' page= '1' count='" & MaxFind & "'>" _
    & "<entity name='lead'>" _
        & "<attribute name='leadid'/>" _
        & "<attribute name='subject'/>" _
        & "<attribute name='fullname'/>" _
        & "<attribute name='companyname'/>" _
        & "<attribute name='telephone1'/>" _
        & "<attribute name='telephone2'/>" _
        & "<attribute name='telephone3'/>" _
        & "<attribute name='mobilephone'/>" _
        & "<attribute name='fax'/>" _
        & "<attribute name='emailaddress1'/>" _
        & "<attribute name='description'/>" _
         & "<attribute name='address1_line1'/>" _
        & "<attribute name='address1_line2'/>" _
        & "<attribute name='address1_line3'/>" _
        & "<attribute name='address1_postalcode'/>" _
        & "<attribute name='address1_city'/>" _
        & "<attribute name='address1_country'/>"
        Phones = "telephone1,telephone2,telephone3,mobilephone"
        Others = "fullname,address1_name"
        Else
        Query = "<fetch mapping='logical' page= '1' count='" & MaxFind & "'>" _
        & "<entity name='contact'>" _
        & "<attribute name='contactid'/>" _
        & "<attribute name='department'/>" _
        & "<attribute name='managername'/>" _
        & "<attribute name='fullname'/>" _
        & "<attribute name='telephone1'/>" _
        & "<attribute name='accountid'/>" _
        & "<attribute name='telephone2'/>" _
        & "<attribute name='mobilephone'/>" _
        & "<attribute name='address1_telephone1'/>" _
        & "<attribute name='fax'/>" _
        & "<attribute name='emailaddress1'/>" _
        & "<attribute name='address1_line1'/>" _
        & "<attribute name='address1_line2'/>" _
        & "<attribute name='address1_line3'/>" _
        & "<attribute name='address1_postalcode'/>" _
        & "<attribute name='address1_city'/>" _
        & "<attribute name='address1_country'/>" _
        & "<attribute name='gendercodename'/>" _
        & "<attribute name='statuscodename'/>" _
        & "<attribute name='description'/>"
     
        Phones = "telephone1,telephone2,telephone3,mobilephone"
        Others = "fullname,address1_name"
        End If
        
        ' Only one filter is applied. Begin wins over Tel, and Tel wins over Text. With AlphaFlag = 1
        ' the first field in Others is used, otherwise the second: for accounts that is
        ' address1_primarycontactname or name.
        If Begin <> "#" Then
            ' The first comma field is Left(Others, InStr(Others & ",", ",") - 1), and the rest is
            ' Mid from one past the comma. "fullname,address1_name" gives "fullname" and
            ' "address1_name". With Begin "S" the condition is like 'S%'.
            Query = Query & "<filter type='and'><condition attribute= '" & IIf(AlphaFlag = 1, Left(Others, InStr(Others & ",", ",") - 1), Mid(Others, InStr(Others & ",", ",") + 1)) & "' operator= 'like' value='" & System.Security.SecurityElement.Escape(Begin) & "%'/></filter>"
        ElseIf Tel <> "#" Then
            ' One like condition is built for each phone attribute, and they are ORed. The loop
            ' consumes Phones. The appended comma lets the last name be found: for "mobilephone",
            ' InStr gives 12, Left takes all 11 characters, and Mid from 13 is empty, which ends
            ' the loop.
            Query = Query & "<filter type='or'>"
            Do While Len(Phones) <> 0
                Query = Query & "<condition attribute= '" & Left(Phones, InStr(Phones & ",", ",") - 1) & "' operator= 'like' value='" & System.Security.SecurityElement.Escape(FindTel) & "'/>"
                Phones = Mid(Phones, InStr(Phones & ",", ",") + 1)
            Loop
            Query = Query & "</filter>"
        ElseIf SearchText <> "#" Then
            ' Text is matched as a prefix against either name attribute.
            Query = Query & "<filter type='or'><condition attribute= '" & Left(Others, InStr(Others & ",", ",") - 1) & "' operator= 'like' value='" & System.Security.SecurityElement.Escape(SearchText) & "%'/>" _
            & "<condition attribute= '" & Mid(Others, InStr(Others & ",", ",") + 1) & "' operator= 'like' value='" & System.Security.SecurityElement.Escape(SearchText) & "%'/></filter>"
        End If
    
        Query = Query & "</entity></fetch>"
        ' ResultSet and the document are reset for every entity, so a skipped entity does not see
        ' the previous entity's rows.
        ResultSet = ""
        oXmlDocument = New XmlDocument
        oXmlDocument.XmlResolver = Nothing

        If (RecordType = 1 And UseAccounts) Or (RecordType = 2 And UseLeads) Or (RecordType = 3 And UseContacts) Then
        ResultSet = CrmQuery.ExecuteQuery(oUserAuth, Query)
        oXmlDocument.LoadXml("<?xml version='1.0'?>" & ResultSet)
        End If
        newXmlResult = oXmlDocument.GetElementsByTagName("result")
        
        If (newXmlResult Is Nothing) Then
            If RecordType = 3 Then
                Xresult = "{Result=Fail}{Reason=" & Text & "}"
                Call AddVar(Xresult, "Tel", Tel, False)
                Call AddVar(Xresult, "NiceTel", GetVar(rd, "NiceTel", ""), False)
                Call AddVar(Xresult, "Speed", Int((Timer() - StartTime) * 1000) / 1000, False)
                FindReal = Xresult
                Exit Function
            End If
            'continue with next look up
        End If
        ' Each returned node is turned into a var string by GetContact and checked again here,
        ' because the server's wildcard match is broader than the check below.
        For loop1 = 0 To (newXmlResult.Count - 1)
        Record = GetContact(Choose(RecordType, "ACCOUNT", "LEAD", "CONTACT"), newXmlResult(loop1))
        
        Phones = ""
        Others = ""
        ' Phones is reused here to hold the record's numbers, run through DigitsOnly and joined
        ' with commas. It is rebuilt from attribute names at the top of each pass of the outer
        ' loop.
        Phones = DigitsOnly(GetVar(Record, "Phone1", ""), False) & "," & DigitsOnly(GetVar(Record, "Phone2", ""), False) & "," & DigitsOnly(GetVar(Record, "Phone3", ""), False) & "," & DigitsOnly(GetVar(Record, "Mobile", ""), False)
            If (SearchText <> "#") Then
                ' Others becomes ",name,company," from the record, for WordsMatch against the
                ' search text. This is done only when Text was given.
                Others = Others & "," & WordsOnly(GetVar(Record, "Name", "") & "") & ","
                Others = Others & WordsOnly(GetVar(Record, "Company", "") & "") & ","
        End If
        If Begin <> "#" Then
            ' Others is replaced by a single upper-case initial, taken from Name when AlphaFlag = 1
            ' and from Company otherwise, to compare with Begin.
            Others = UCase$(Left$(IIf(AlphaFlag = 1, (GetVar(Record, "Name", "") & ""), (GetVar(Record, "Company", "") & "")), 1))
        End If
    
        ' A hit needs the Tel digits to appear as one unbroken run in the record's numbers, the
        ' words to match, or the initial to equal Begin. For example, Tel "5551234" matches a
        ' stored "555-1234" only if DigitsOnly reduces it to "5551234".
        If (InStr(Phones, Tel) Or WordsMatch(Others, SearchText) Or (Others = Begin)) Then
            'found a full match
            Pcount = Pcount + 1
                
        ' In list mode each hit is stored under a numbered name taken from Pcount, so the first
        ' hit is List1 and the second is List2.
        If IsFindList Then
            AddVar(ListEntry, "Id", GetVar(Record, "Id", ""), False)
            AddVar(ListEntry, "Name", GetVar(Record, "Name", ""), False)
            AddVar(ListEntry, "Company", GetVar(Record, "Company", ""), False)
            AddVar(ListEntry, "Phone 1", GetVar(Record, "Phone1", ""), False)
            AddVar(ListEntry, "Phone 2", GetVar(Record, "Phone2", ""), False)
            AddVar(ListEntry, "Phone 3", GetVar(Record, "Phone3", ""), False)
            AddVar(ListEntry, "Mobile", GetVar(Record, "Mobile", ""), False)
            AddVar(Xresult, "List" & CStr(Pcount), ListEntry, False)
            If Pcount >= MaxFind Then
                'already have enough, so quit
                Exit For
            End If
        Else
            ' In single mode the first hit becomes the result, carrying Tel and NiceTel. A second
            ' hit stops the search, and Matches then reports 2, so the host can tell that the
            ' result was not unique.
            If Pcount > 1 Then
                'no need to look further
                Exit For
                ElseIf Pcount = 1 Then

            Xresult = Record
            Call AddVar(Xresult, "Tel", Tel, False)
            Call AddVar(Xresult, "NiceTel", GetVar(rd, "NiceTel", ""), False)
            End If
        End If
        End If
        ' DoEvents lets the host's window process messages between records while a long search
        ' runs.
        If Yield Then
            System.Windows.Forms.Application.DoEvents()
        End If
        Next loop1
        
        ' The same limits are checked again after each entity, so once MaxFind list entries or a
        ' second single hit have been found, the remaining entities are not queried.
        If IsFindList Then
            Call AddVar(Xresult, "HasName", 1, False)
            Call AddVar(Xresult, "HasCompany", 1, False)
            If Pcount >= MaxFind Then
                'already have enough, so quit
                Exit Do
            End If
        Else
            If Pcount > 1 Then
                'no need to look further
                Exit Do
            End If
        End If
        
        RecordType = RecordType + 1
    
    Loop While RecordType <= 3

    ' Success is reported with Matches set to Pcount, and ListCount is also set in list mode.
    ' Speed is added again here, so it includes the time taken by all the entities searched.
    If Pcount > 0 Then
        If IsFindList Then
            Call AddVar(Xresult, "ListCount", CStr(Pcount), False)
        End If

        Call AddVar(Xresult, "Speed", Int((Timer() - StartTime) * 1000) / 1000, False)
        Call AddVar(Xresult, "Matches", CStr(Pcount), False)
        Call AddVar(Xresult, "Result", "Success", False)
        FindReal = Xresult

        Exit Function
    End If


    ' When nothing matched, the result carries Tel and NiceTel so the host can still show the
    ' number, with Reason NoFind.
    Call AddVar(Xresult, "Tel", Tel, False)
    Call AddVar(Xresult, "NiceTel", GetVar(rd, "NiceTel", ""), False)
    Call AddVar(Xresult, "Speed", Int((Timer() - StartTime) * 1000) / 1000, False)
    Call AddVar(Xresult, "Result", "Fail", False)
    Call AddVar(Xresult, "Reason", "NoFind", False)
    FindReal = Xresult
End Function

Public Function CheckRunning(ByRef Start As Boolean) As Boolean
    On Error GoTo ErrorHandler

Exit Function
ErrorHandler:
    Call DealError(Err.Description & " @ plgMSCRM.CheckRunning")
    Resume Next
End Function

Public Function DoActionReal(ByRef rd As String) As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ Session.DoAction")
    Resume Next
Done:
    Dim Id As String
    Dim Ie As Object
    ' Show and new contact accept the action name with or without a space. New account and new
    ' lead accept only the spaced form. Any other action does nothing.
    Select Case UCase(GetVar(rd, "Action", ""))
        Case "SHOW CONTACT", "SHOWCONTACT"
            Id = GetVar(rd, "Id", "")
            
            ' Internet Explorer is started through COM automation, and the CRM page is opened in
            ' it.
            Ie = CreateObject("InternetExplorer.Application")
            Ie.fullscreen = True
            Ie.fullscreen = False
            Ie.Visible = True
            
            ' Appending "x" gives an empty Id a first character that is neither A nor L, so an
            ' empty Id goes to the contact page. The prefix letters follow the same A and L
            ' convention as FindReal.
            If Left$(Id & "x", 1) = "A" Then
                Ie.Navigate(Server & "/SFA/accts/edit.aspx?id=" & Mid$(Id, 2))
            ElseIf Left$(Id & "x", 1) = "L" Then
                Ie.Navigate(Server & "/SFA/leads/edit.aspx?id=" & Mid$(Id, 2))
            Else
                Ie.Navigate(Server & "/SFA/conts/edit.aspx?id=" & Mid$(Id, 2))
            End If
        Case "NEW CONTACT", "NEWCONTACT"
            Id = GetVar(rd, "Id", "")
            Ie = CreateObject("InternetExplorer.Application")
            Ie.fullscreen = True
            Ie.fullscreen = False
            Ie.Visible = True
            Ie.Navigate(Server & "/SFA/conts/edit.aspx")
        Case "NEW ACCOUNT"
            Id = GetVar(rd, "Id", "")
            Ie = CreateObject("InternetExplorer.Application")
            Ie.fullscreen = True
            Ie.fullscreen = False
            Ie.Visible = True
            Ie.Navigate(Server & "/SFA/accts/edit.aspx")
        Case "NEW LEAD"
            Id = GetVar(rd, "Id", "")
            Ie = CreateObject("InternetExplorer.Application")
            Ie.fullscreen = True
            Ie.fullscreen = False
            Ie.Visible = True
            Ie.Navigate(Server & "/SFA/leads/edit.aspx")
    End Select

End Function

''' <summary>
''' Returns one record per call. START loads accounts, RUN1 and RUN2 switch to leads and then
''' contacts when a list runs out, and RUN3 ends with Eof. With 2 accounts, 0 leads and 1 contact,
''' the calls after CacheStart return Success, Success, Ignore, Ignore, Success and then Eof.
''' </summary>
Public Function CacheRecordReal() As String
    Dim Xresult As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ plgMSCRM.CacheRecordReal")
    Resume Next
Done:
    Dim oXmlDocument As XmlDocument
    Dim Record As String
    Dim oXmlNode As XmlElement
    
    Dim CrmQuery As Object = New Microsoft.Crm.Platform.Proxy.CRMQuery
    
    Dim Query As String
    Dim ResultSet As String

    ' A login must already exist. CacheStart tries to create one before it gets here.
    If CacheState = "START" Then
        If (oUserAuth Is Nothing) Then
            CacheRecordReal = "{Result=Fail}{Reason=No user}"
            Exit Function
        End If
        CrmQuery.Credentials = System.Net.CredentialCache.DefaultCredentials
        CrmQuery.Url = Server & "/mscrmservices/CRMQuery.srf"
        
        Query = "<fetch mapping='logical'>" _
            & "<entity name='account'>" _
        & "<attribute name='accountid'/>" _
        & "<attribute name='primarycontactid'/>" _
        & "<attribute name='name'/>" _
        & "<attribute name='telephone1'/>" _
        & "<attribute name='telephone2'/>" _
        & "<attribute name='fax'/>" _
        & "<attribute name='websiteurl'/>" _
        & "<attribute name='emailaddress1'/>" _
        & "<attribute name='address1_telephone1'/>" _
        & "<attribute name='address1_line1'/>" _
        & "<attribute name='address1_line2'/>" _
        & "<attribute name='address1_line3'/>" _
        & "<attribute name='address1_postalcode'/>" _
        & "<attribute name='address1_city'/>" _
        & "<attribute name='address1_country'/>" _
        & "<attribute name='customertypecode'/>" _
        & "<attribute name='statuscodename'/>" _
        & "<attribute name='description'/>" _
        & "</entity></fetch>"
        
        oXmlDocument = New XmlDocument
        oXmlDocument.XmlResolver = Nothing
        objCache = Nothing
        If UseAccounts Then
        ResultSet = CrmQuery.ExecuteQuery(oUserAuth, Query)
        oXmlDocument.LoadXml("<?xml version='1.0'?>" & ResultSet)
        End If
        ' The index is reset with each new node list, so numbering starts at 0 for every entity.
        CacheInd = 0
        objCache = oXmlDocument.GetElementsByTagName("result")
        CacheState = "RUN1"
        
        If (objCache Is Nothing) Then
            CacheRecordReal = "{Result=Fail}{Reason=No resultset}"
        End If
        Exit Function
    
    End If
    
    ' Past the end of the list, the indexer returns Nothing. When objCache is Nothing, after
    ' CacheEnd, the access raises an error that is ignored here. In both cases oXmlNode stays
    ' Nothing and the branch below runs.
    On Error Resume Next
    oXmlNode = objCache(CacheInd)
    On Error GoTo ErrorHandler
    
    If (oXmlNode Is Nothing) Then
        If CacheState = "RUN1" Then
        CrmQuery.Credentials = System.Net.CredentialCache.DefaultCredentials
        CrmQuery.Url = Server & "/mscrmservices/CRMQuery.srf"
        Query = "<fetch mapping='logical'>" _
        & "<entity name='lead'>" _
        & "<attribute name='leadid'/>" _
        & "<attribute name='subject'/>" _
        & "<attribute name='fullname'/>" _
        & "<attribute name='companyname'/>" _
        & "<attribute name='telephone1'/>" _
        & "<attribute name='telephone2'/>" _
        & "<attribute name='telephone3'/>" _
        & "<attribute name='mobilephone'/>" _
        & "<attribute name='fax'/>" _
        & "<attribute name='emailaddress1'/>" _
        & "<attribute name='description'/>" _
        & "<attribute name='address1_line1'/>" _
        & "<attribute name='address1_line2'/>" _
        & "<attribute name='address1_line3'/>" _
        & "<attribute name='address1_postalcode'/>" _
        & "<attribute name='address1_city'/>" _
        & "<attribute name='address1_country'/>" _
        & "</entity></fetch>"

        oXmlDocument = New XmlDocument
        oXmlDocument.XmlResolver = Nothing
        objCache = Nothing
        If UseLeads Then
        ResultSet = CrmQuery.ExecuteQuery(oUserAuth, Query)
        oXmlDocument.LoadXml("<?xml version='1.0'?>" & ResultSet)
        End If
        CacheInd = 0
        objCache = oXmlDocument.GetElementsByTagName("result")
        CacheState = "RUN2"
        ' Ignore tells the host that no record came back on this call and that it should call
        ' again.
        AddVar(Xresult, "Result", "Ignore", False)
        ElseIf CacheState = "RUN2" Then
        CrmQuery.Credentials = System.Net.CredentialCache.DefaultCredentials
        CrmQuery.Url = Server & "/mscrmservices/CRMQuery.srf"
        Query = "<fetch mapping='logical'>" _
        & "<entity name='contact'>" _
        & "<attribute name='contactid'/>" _
        & "<attribute name='department'/>" _
        & "<attribute name='managername'/>" _
        & "<attribute name='fullname'/>" _
        & "<attribute name='telephone1'/>" _
        & "<attribute name='accountid'/>" _
        & "<attribute name='telephone2'/>" _
        & "<attribute name='mobilephone'/>" _
        & "<attribute name='address1_telephone1'/>" _
        & "<attribute name='fax'/>" _
        & "<attribute name='emailaddress1'/>" _
        & "<attribute name='address1_line1'/>" _
        & "<attribute name='address1_line2'/>" _
        & "<attribute name='address1_line3'/>" _
        & "<attribute name='address1_postalcode'/>" _
        & "<attribute name='address1_city'/>" _
        & "<attribute name='address1_country'/>" _
        & "<attribute name='gendercodename'/>" _
        & "<attribute name='statuscodename'/>" _
        & "<attribute name='description'/>" _
        & "</entity></fetch>"

        oXmlDocument = New XmlDocument
        oXmlDocument.XmlResolver = Nothing
        objCache = Nothing
        If UseContacts Then
        ResultSet = CrmQuery.ExecuteQuery(oUserAuth, Query)
        oXmlDocument.LoadXml("<?xml version='1.0'?>" & ResultSet)
        End If
        CacheInd = 0
        objCache = oXmlDocument.GetElementsByTagName("result")
        CacheState = "RUN3"
        AddVar(Xresult, "Result", "Ignore", False)
        Else
        ' Any state other than RUN1 or RUN2, including RUN3, END and TERMINATE, reports Eof.
        ' Further calls keep returning Eof until CacheStart is called again.
        AddVar(Xresult, "Result", "Eof", False)
        objCache = Nothing
        CacheState = "END"
        End If
        CacheRecordReal = Xresult
        Exit Function
    End If
    
    ' Errors while converting a node are ignored. The call still reports Success, with whatever
    ' Fields GetContact produced, and moves on to the next node.
    On Error Resume Next
    AddVar(Xresult, "Result", "Success", False)
    Record = GetContact(IIf(CacheState = "RUN1", "ACCOUNT", IIf(CacheState = "RUN2", "LEAD", "CONTACT")), oXmlNode)
    On Error GoTo ErrorHandler
    ' The index is advanced only when a record is returned, so the Ignore and Eof calls do not
    ' skip any nodes.
    CacheInd = CacheInd + 1
    AddVar(Xresult, "Fields", Record, False)
    CacheRecordReal = Xresult
End Function

Public Function CapabilitiesReal() As String
    On Error GoTo ErrorHandler
    GoTo Done
ErrorHandler:
    Call DealError(Err.Description & " @ plgMSCRM.Capabilities")
    Resume Next
Done:
    ' NeedContact names the Show Contact action that DoActionReal handles.
    CapabilitiesReal = "{License=Contact}{Version=3}{Client=1}{Server=1}{NeedContact=Show Contact}"
End Function

Public Function SetProperty(ByRef Prop As String, ByRef Value As Object) As String
    On Error GoTo ErrorHandler

Exit Function
ErrorHandler:
    Call DealError(Err.Description & " @ plgMSCRM.SetProperty")
    Resume Next
End Function

Public Function GetProperty(ByRef Prop As String) As String
    On Error GoTo ErrorHandler

Exit Function
ErrorHandler:
    Call DealError(Err.Description & " @ plgMSCRM.GetProperty")
    Resume Next
End Function

End Class
