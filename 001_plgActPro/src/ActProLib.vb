Option Strict Off
Option Explicit On

Module ActProLib

  Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
  Public Const HKEY_CURRENT_USER As Integer = &H80000001
  Public Const REG_SZ As Integer = 1

  Public Const PluginName = "ActPro"
  Public Const PluginDescription = "Act Professional"
  Public Server As String

  Public objHost As Object

  ' Windows' window messaging, used by DoActionReal to hand commands to ObroZo's window.
  Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As Integer, ByVal lpWindowName As String) As Integer
  Declare Function FindWindowEx Lib "user32" Alias "FindWindowExA" (ByVal hWndParent As Integer, ByVal hWndChildAfter As Integer, ByVal lpszClass As String, ByVal lpszWindow As String) As Integer
  Declare Function SendMessageText Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer
  Declare Function SendMessageGetText Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As System.Text.StringBuilder) As Integer

  Public Sub Main()

  End Sub

  Function GetContact(ByVal typ As String, ByVal oRow As System.Xml.XmlElement) As String

    On Error GoTo ErrH

    Dim P As String = ""

    ' A null row returns Nothing rather than an empty string, because GetContact is never
    ' assigned.
    If oRow Is Nothing Then Exit Function

    ' From here a missing element makes its InnerText or GetAttribute call fail. Resume Next skips
    ' just that field, so its tag keeps the template's empty value and the remaining fields are
    ' still filled.
    On Error Resume Next

    ' The type match ignores case. Any other type leaves P empty, so the result is "".
    Select Case UCase(typ)
      Case "ACCOUNT"
        P = "{Id=}{Name=}{Company=}{Phone1=}{Phone2=}{Fax=}{Address1=}{Address2=}{Address3=}{Town=}{Postcode=}{Email=}{Type=}{Notes=}"

        ' The prefix letter keeps ids from the three record types apart; for example, accountid 42
        ' becomes "A42".
        AddVar(P, "Id", "A" & oRow("accountid").InnerText, False)
        AddVar(P, "Company", oRow("name").InnerText, False)
        AddVar(P, "Phone1", oRow("telephone1").InnerText, False)
        AddVar(P, "Phone2", oRow("telephone2").InnerText, False)
        AddVar(P, "Phone3", oRow("address1_telephone1").InnerText, False)
        AddVar(P, "Fax", oRow("fax").InnerText, False)
        AddVar(P, "Address1", oRow("address1_line1").InnerText, False)
        AddVar(P, "Address2", oRow("address1_line2").InnerText, False)
        AddVar(P, "Address3", oRow("address1_line3").InnerText, False)
        AddVar(P, "Town", oRow("address1_city").InnerText, False)
        AddVar(P, "Postcode", oRow("address1_postalcode").InnerText, False)
        AddVar(P, "Country", oRow("address1_country").InnerText, False)
        AddVar(P, "Web", oRow("websiteurl").InnerText, False)
        ' Reads the element's name attribute, not its text.
        AddVar(P, "Type", oRow("customertypecode").GetAttribute("name"), False)
        AddVar(P, "Email", oRow("emailaddress1").InnerText, False)
        AddVar(P, "Notes", oRow("description").InnerText, False)
      Case "LEAD"
        P = "{Id=}{Name=}{Company=}{Phone1=}{Phone2=}{Phone3=}{type=}{mobile=}{Fax=}{Address1=}{Address2=}{Address3=}{Town=}{Postcode=}{Country=}{Email=}{Notes=}"

        AddVar(P, "Id", "L" & oRow("leadid").InnerText, False)
        AddVar(P, "Name", oRow("fullname").InnerText, False)
        AddVar(P, "Company", oRow("companyname").InnerText, False)
        AddVar(P, "Phone1", oRow("telephone1").InnerText, False)
        AddVar(P, "Phone2", oRow("telephone2").InnerText, False)
        AddVar(P, "Phone3", oRow("telephone3").InnerText, False)
        AddVar(P, "Mobile", oRow("mobilephone").InnerText, False)
        AddVar(P, "Fax", oRow("fax").InnerText, False)
        AddVar(P, "Address1", oRow("address1_line1").InnerText, False)
        AddVar(P, "Address2", oRow("address1_line2").InnerText, False)
        AddVar(P, "Address3", oRow("address1_line3").InnerText, False)
        AddVar(P, "Town", oRow("address1_city").InnerText, False)
        AddVar(P, "Postcode", oRow("address1_postalcode").InnerText, False)
        AddVar(P, "Country", oRow("address1_country").InnerText, False)
        AddVar(P, "Email", oRow("emailaddress1").InnerText, False)
        AddVar(P, "Subject", oRow("subject").InnerText, False)
        AddVar(P, "Notes", oRow("description").InnerText, False)

      Case "CONTACT"
        P = "{Id=}{Name=}{Company=}{Phone1=}{Phone2=}{Phone3=}{Fax=}{Address1=}{Address2=}{Address3=}{Town=}{Postcode=}{Email=}{Manager=}{Notes=}"

        AddVar(P, "Id", "C" & oRow("contactid").InnerText, False)
        AddVar(P, "Name", oRow("fullname").InnerText, False)
        ' The company comes from the name attribute of the accountid element, not from its text.
        AddVar(P, "Company", oRow("accountid").GetAttribute("name"), False)
        AddVar(P, "Phone1", oRow("telephone1").InnerText, False)
        AddVar(P, "Phone2", oRow("telephone2").InnerText, False)
        AddVar(P, "Mobile", oRow("mobilephone").InnerText, False)
        AddVar(P, "Phone3", oRow("address1_telephone1").InnerText, False)
        AddVar(P, "Fax", oRow("fax").InnerText, False)
        AddVar(P, "Address1", oRow("address1_line1").InnerText, False)
        AddVar(P, "Address2", oRow("address1_line2").InnerText, False)
        AddVar(P, "Address3", oRow("address1_line3").InnerText, False)
        AddVar(P, "Town", oRow("address1_city").InnerText, False)
        AddVar(P, "Postcode", oRow("address1_postalcode").InnerText, False)
        AddVar(P, "Country", oRow("address1_country").InnerText, False)
        AddVar(P, "Email", oRow("emailaddress1").InnerText, False)
        AddVar(P, "Department", oRow("department").InnerText, False)
        AddVar(P, "Manager", oRow("managername").InnerText, False)
        AddVar(P, "Notes", oRow("description").InnerText, False)
    End Select

    ' Restores logging so a failure past the field reads reaches DealError.
    On Error GoTo ErrH

    GetContact = P

    Exit Function
' Logs the error, then continues after the failing statement.
ErrH:
    DealError(Err.Description & " @ plgActPro.GetContact")
    Resume Next
  End Function

  ''' <summary>
  ''' The first top-level window whose title matches the Like pattern or, given a parent window, its
  ''' first child window whose text matches. 0 when none does.
  ''' </summary>
  Function FindWindowTitle(ByVal Pattern As String, Optional ByVal ParentWnd As Integer = 0) As Integer
    On Error GoTo ErrH
    Dim Txt As New System.Text.StringBuilder(256)

    ' WM_GETTEXT (&HD) reads the text of a control in another process too.
    FindWindowTitle = FindWindowEx(ParentWnd, 0, Nothing, Nothing)
    Do While FindWindowTitle <> 0
      SendMessageGetText(FindWindowTitle, &HD, Txt.Capacity, Txt)
      If Txt.ToString() Like Pattern Then Exit Function
      FindWindowTitle = FindWindowEx(ParentWnd, FindWindowTitle, Nothing, Nothing)
    Loop

    Exit Function
ErrH:
    DealError(Err.Description & " @ basActPro.FindWindowTitle")
    Resume Next
  End Function

  Function RegistryGet(Section As String, Nam As String) As String
    On Error GoTo ErrH
    Dim sKey As Microsoft.Win32.RegistryKey

    ' OpenSubKey opens read-only and gives Nothing when the section is absent, so the function
    ' then returns Nothing. GetValue falls back to "" when the value name is missing.
    sKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Section)

    If Not sKey Is Nothing Then
      RegistryGet = CStr(sKey.GetValue(Nam, ""))
      sKey.Close()
    End If

    Exit Function
ErrH:
    DealError(Err.Description & " @ basActPro.RegistryGet")
    Resume Next
  End Function

  Function RegistryGetUser(Section As String, Nam As String) As String
    On Error GoTo ErrH
    Dim sKey As Microsoft.Win32.RegistryKey

    ' Same lookup as RegistryGet, against the current user's hive.
    sKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(Section)

    If Not sKey Is Nothing Then
      RegistryGetUser = CStr(sKey.GetValue(Nam, ""))
      sKey.Close()
    End If

    Exit Function
ErrH:
    DealError(Err.Description & " @ basActPro.RegistryGetUser")
    Resume Next
  End Function


End Module
