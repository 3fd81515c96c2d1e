' Dials a CRM record's phone number from a Smart Command and returns the CRM page that logs the
' call. DoSmartCmd decodes the command and builds a FetchXML query for an account, lead or contact
' by Id. It sends the query through the CRMQuery proxy at Server, with oUserAuth. It hands the
' first result row to GetContact, which turns it into a string of {Key=value} fields. The chosen
' phone field is read back from that string, passed to objHost.dial and put into the returned
' address. Server, oUserAuth and objHost are shared module state and must be assigned before
' DoSmartCmd runs.
Imports Microsoft.Crm.Platform.Proxy
Imports System.Xml

Module basMSCRM
  
  Public Const PluginName = "MSCRM"
  Public Const PluginDescription = "Microsoft CRM"
  
  ''' <summary>
  ''' Authentication object passed with each ExecuteQuery call.
  ''' </summary>
  Public oUserAuth As CUserAuth
  ''' <summary>
  ''' Base address of the CRM server, used for both the query service path and the returned page
  ''' path.
  ''' </summary>
  Public Server As String
  
  ''' <summary>
  ''' Late-bound host object; DoSmartCmd calls its dial method with the selected number.
  ''' </summary>
  Public objHost

  '/// <summary>
  '/// Main method called by the CRM interface, no parameters are passed in
  '/// </summary>
  Sub Main()

  End Sub

  '/// <summary>
  '/// Implementation of the Smart Commands for this individual plugin
  '/// </summary>
  '/// <param name="Cmd">The Smart Command to implement</param>
  '/// <param name="Id">The ID of the record being dialled</param>
  '/// <returns>The address of the page to show after dialling</returns>
  Function DoSmartCmd(ByVal Cmd As String, ByVal Id As String) As String

    On Error GoTo ErrorHandler

    Dim xmlDoc As XmlDocument
    Dim nodeList As XmlNodeList
    Dim Result As String
    Dim RecordType As Integer
    Dim Query As String
    Dim Phone As String
    Dim Name As String

    Dim oProxy
    oProxy = New CRMQuery
    ' The web request authenticates as the Windows identity the process runs under, while
    ' oUserAuth travels separately inside each query call.
    oProxy.Credentials = System.Net.CredentialCache.DefaultCredentials
    oProxy.Url = Server & "/mscrmservices/CRMQuery.srf"

    ' Upper-casing makes command matching case-insensitive, and the field key taken from Cmd later
    ' is upper case too.
    Cmd = UCase(Cmd)
    ' This blank page is what every early exit returns, including any command that does not start
    ' with DIAL.
    DoSmartCmd = "http://about:blank"
    
    If Left(Cmd, 4) = "DIAL" Then

      ' The record type is the sixth character, right after "DIAL-": in "DIAL-A-PHONE1" it is "A"
      ' for account, "L" selects a lead, and any other character falls through to contact.
      If Mid(Cmd, 6, 1) = "A" Then
        Query = "<fetch mapping='logical'><entity name='account'><attribute name='accountid'/><attribute name='primarycontactid'/><attribute name='name'/><attribute name='telephone1'/><attribute name='telephone2'/><attribute name='fax'/><attribute name='websiteurl'/><attribute name='emailaddress1'/><attribute name='address1_telephone1'/><attribute name='address1_line1'/><attribute name='address1_line2'/><attribute name='address1_line3'/><attribute name='address1_postalcode'/><attribute name='address1_city'/><attribute name='address1_country'/><attribute name='customertypecode'/><attribute name='statuscodename'/><attribute name='description'/>"
        ' SecurityElement.Escape replaces XML special characters in Id, so a quote or angle
        ' bracket in it cannot end the value attribute and change the query.
        Query = Query & "<filter type='and'><condition attribute= 'accountid' operator= 'eq' value='" & System.Security.SecurityElement.Escape(Id) & "'/></filter>" 
        RecordType = 1
      ElseIf Mid(Cmd, 6, 1) = "L" Then
        Query = "<fetch mapping='logical'><entity name='lead'><attribute name='leadid'/><attribute name='subject'/><attribute name='fullname'/><attribute name='companyname'/><attribute name='telephone1'/><attribute name='telephone2'/><attribute name='telephone3'/><attribute name='mobilephone'/><attribute name='fax'/><attribute name='emailaddress1'/><attribute name='description'/><attribute name='address1_line1'/><attribute name='address1_line2'/><attribute name='address1_line3'/><attribute name='address1_postalcode'/><attribute name='address1_city'/><attribute name='address1_country'/>"
        Query = Query & "<filter type='and'><condition attribute= 'leadid' operator= 'eq' value='" & System.Security.SecurityElement.Escape(Id) & "'/></filter>"
        RecordType = 2
      Else
        Query = "<fetch mapping='logical'><entity name='contact'><attribute name='contactid'/><attribute name='department'/><attribute name='managername'/><attribute name='fullname'/><attribute name='telephone1'/><attribute name='accountid'/><attribute name='telephone2'/><attribute name='mobilephone'/><attribute name='address1_telephone1'/><attribute name='fax'/><attribute name='emailaddress1'/><attribute name='address1_line1'/><attribute name='address1_line2'/><attribute name='address1_line3'/><attribute name='address1_postalcode'/><attribute name='address1_city'/><attribute name='address1_country'/><attribute name='gendercodename'/><attribute name='statuscodename'/><attribute name='description'/>"
        Query = Query & "<filter type='and'><condition attribute= 'contactid' operator= 'eq' value='" & System.Security.SecurityElement.Escape(Id) & "'/></filter>"
        RecordType = 3
      End If
  
      ' All three branches leave entity and fetch open, so they are closed once here.
      Query = Query & "</entity></fetch>"
      Result = oProxy.ExecuteQuery(oUserAuth, Query)
      
      ' An empty reply means there is nothing to dial, and the blank page is returned.
      If Len(Result) = 0 Then
        Exit Function
      End If

      xmlDoc = New XmlDocument
      xmlDoc.LoadXml("<?xml version='1.0'?>" & Result)
    
      nodeList = xmlDoc.GetElementsByTagName("result")
      ' RecordType 1, 2 and 3 select account, lead and contact. Only the first result row is used,
      ' and GetContact returns Nothing when it is given no row, so an Id that names no record
      ' dials nothing.
      Result = GetContact(Choose(RecordType, "ACCOUNT", "LEAD", "CONTACT"), nodeList(0))
      If Len(Result) = 0 Then
        Exit Function
      End If
      
      ' These two lines drop everything up to the first hyphen and then up to the next one,
      ' leaving the field key: "DIAL-A-PHONE1" becomes "A-PHONE1", then "PHONE1". Appending "-"
      ' before searching makes a missing hyphen give an empty remainder: for "DIAL", InStr returns
      ' 5 and Mid from position 6 gives "".
      Cmd = Mid(Cmd, InStr(Cmd & "-", "-") + 1)
      Cmd = Mid(Cmd, InStr(Cmd & "-", "-") + 1)
      Phone = GetVar(Result, Cmd, "")
      ' Accounts read their name from Company, because GetContact fills Company from the account's
      ' name and never sets Name; leads and contacts use Name.
      Name = GetVar(Result, Choose(RecordType, "Company", "Name", "Name"), "")
      
      objHost.dial(Phone)
      
      ' The activity page is given the phone number with only its digits kept. The Id and name
      ' are escaped for the query string, and the party type is the record's CRM type code:
      ' 1 for an account, 4 for a lead and 2 for a contact.
      DoSmartCmd = Server & "/Activities/Phone/edit.aspx?" & _
        "&pId=" & Uri.EscapeDataString(Id) & "&pType=" & Choose(RecordType, 1, 4, 2) & "&pName=" & Uri.EscapeDataString(Name) & _
        "&partyid=" & Uri.EscapeDataString(Id) & "&partytype=" & Choose(RecordType, 1, 4, 2) & "&partyname=" & Uri.EscapeDataString(Name) & _
        "&partycode=2&partyaddressused=" & _
        "&contactInfo=" & DigitsOnly(Phone, False)

    End If

    Exit Function
    
ErrorHandler:
     ' Errors are reported through DealError with the method name appended. Resume Next then
     ' continues at the statement after the one that failed, so one failure does not stop the rest
     ' of the method.
     DealError(Err.Description & " @ plgMSCRM.DoSmartCmd")
     Resume Next
  End Function

  ''' <summary>
  ''' Turns one result row into a {Key=value} string for typ ACCOUNT, LEAD or CONTACT, in any letter
  ''' case; any other typ returns an empty string. Each field is read from the row's child element
  ''' named after the CRM attribute. The Id is prefixed with A, L or C to mark the record type.
  ''' </summary>
  Function GetContact(ByVal typ As String, ByVal oRow As System.Xml.XmlElement) As String

    On Error GoTo ErrorHandler

    Dim Result1 As String
    
    Result1 = ""
    
    If oRow Is Nothing Then
      Exit Function
    End If

    ' A missing child element makes oRow.Item return Nothing, so reading its InnerText raises.
    ' Resume Next then skips that whole AddVar call, so an absent attribute leaves the template
    ' value in place instead of going to DealError.
    On Error Resume Next

    Select Case UCase(typ)
      Case "ACCOUNT"
        ' Each template presets its keys with empty values before the AddVar calls below fill
        ' them.
        Result1 = "{Id=}{Name=}{Company=}{Phone1=}{Phone2=}{Fax=}{Address1=}{Address2=}{Address3=}{Town=}{Postcode=}{Email=}{Type=}{Notes=}"

        AddVar(Result1, "Id", "A" & oRow.Item("accountid").InnerText, False)
        AddVar(Result1, "Company", oRow.Item("name").InnerText, False)
        AddVar(Result1, "Phone1", oRow.Item("telephone1").InnerText, False)
        AddVar(Result1, "Phone2", oRow.Item("telephone2").InnerText, False)
        AddVar(Result1, "Phone3", oRow.Item("address1_telephone1").InnerText, False)
        AddVar(Result1, "Fax", oRow.Item("fax").InnerText, False)
        AddVar(Result1, "Address1", oRow.Item("address1_line1").InnerText, False)
        AddVar(Result1, "Address2", oRow.Item("address1_line2").InnerText, False)
        AddVar(Result1, "Address3", oRow.Item("address1_line3").InnerText, False)
        AddVar(Result1, "Town", oRow.Item("address1_city").InnerText, False)
        AddVar(Result1, "Postcode", oRow.Item("address1_postalcode").InnerText, False)
        AddVar(Result1, "Country", oRow.Item("address1_country").InnerText, False)
        AddVar(Result1, "Web", oRow.Item("websiteurl").InnerText, False)

        ' GetAttribute returns an empty string when the element has no name attribute, so Type can
        ' be empty even when customertypecode is present.
        AddVar(Result1, "Type", oRow.Item("customertypecode").GetAttribute("name"), False)
        AddVar(Result1, "Email", oRow.Item("emailaddress1").InnerText, False)
        AddVar(Result1, "Notes", oRow.Item("description").InnerText, False)

      Case "LEAD"
        Result1 = "{Id=}{Name=}{Company=}{Phone1=}{Phone2=}{Phone3=}{type=}{mobile=}{Fax=}{Address1=}{Address2=}{Address3=}{Town=}{Postcode=}{Country=}{Email=}{Notes=}"

        AddVar(Result1, "Id", "L" & oRow.Item("leadid").InnerText, False)
        AddVar(Result1, "Name", oRow.Item("fullname").InnerText, False)
        AddVar(Result1, "Company", oRow.Item("companyname").InnerText, False)

        AddVar(Result1, "Phone1", oRow.Item("telephone1").InnerText, False)
        AddVar(Result1, "Phone2", oRow.Item("telephone2").InnerText, False)
        AddVar(Result1, "Phone3", oRow.Item("telephone3").InnerText, False)
        AddVar(Result1, "Mobile", oRow.Item("mobilephone").InnerText, False)
        AddVar(Result1, "Fax", oRow.Item("fax").InnerText, False)
        AddVar(Result1, "Address1", oRow.Item("address1_line1").InnerText, False)
        AddVar(Result1, "Address2", oRow.Item("address1_line2").InnerText, False)
        AddVar(Result1, "Address3", oRow.Item("address1_line3").InnerText, False)
        AddVar(Result1, "Town", oRow.Item("address1_city").InnerText, False)
        AddVar(Result1, "Postcode", oRow.Item("address1_postalcode").InnerText, False)
        AddVar(Result1, "Country", oRow.Item("address1_country").InnerText, False)

        AddVar(Result1, "Email", oRow.Item("emailaddress1").InnerText, False)
        AddVar(Result1, "Subject", oRow.Item("subject").InnerText, False)
        AddVar(Result1, "Notes", oRow.Item("description").InnerText, False)
     
      Case "CONTACT"
        Result1 = "{Id=}{Name=}{Company=}{Phone1=}{Phone2=}{Phone3=}{Fax=}{Address1=}{Address2=}{Address3=}{Town=}{Postcode=}{Email=}{Manager=}{Notes=}"

        AddVar(Result1, "Id", "C" & oRow.Item("contactid").InnerText, False)
        AddVar(Result1, "Name", oRow.Item("fullname").InnerText, False)
        ' The company comes from the name attribute on the accountid element, the same way the
        ' account Type is read.
        AddVar(Result1, "Company", oRow.Item("accountid").GetAttribute("name"), False)

        AddVar(Result1, "Phone1", oRow.Item("telephone1").InnerText, False)
        AddVar(Result1, "Phone2", oRow.Item("telephone2").InnerText, False)
        AddVar(Result1, "Mobile", oRow.Item("mobilephone").InnerText, False)
        AddVar(Result1, "Phone3", oRow.Item("address1_telephone1").InnerText, False)
        AddVar(Result1, "Fax", oRow.Item("fax").InnerText, False)

        AddVar(Result1, "Address1", oRow.Item("address1_line1").InnerText, False)
        AddVar(Result1, "Address2", oRow.Item("address1_line2").InnerText, False)
        AddVar(Result1, "Address3", oRow.Item("address1_line3").InnerText, False)
        AddVar(Result1, "Town", oRow.Item("address1_city").InnerText, False)
        AddVar(Result1, "Postcode", oRow.Item("address1_postalcode").InnerText, False)
        AddVar(Result1, "Country", oRow.Item("address1_country").InnerText, False)

        AddVar(Result1, "Email", oRow.Item("emailaddress1").InnerText, False)

        AddVar(Result1, "Department", oRow.Item("department").InnerText, False)
        AddVar(Result1, "Manager", oRow.Item("managername").InnerText, False)
        AddVar(Result1, "Notes", oRow.Item("description").InnerText, False)

    End Select
    
    ' Once the tolerant field copying is done, failures are reported through DealError again.
    On Error GoTo ErrorHandler

    GetContact = Result1

    Exit Function
    
ErrorHandler:
     DealError(Err.Description & " @ plgMSCRM.GetContact")
     Resume Next
  End Function

End Module
