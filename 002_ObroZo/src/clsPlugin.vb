' Hooks the host's logon and logoff events at load, so a small command form exists only while a
' user is logged on. The form passes raw command text to the public Show and Add methods. Those
' methods read named values such as Id, Action and NiceTel from the text with GetVar, then look up
' or create the record through the framework and display it. Every method sends its errors to
' DealError; some resume at the next statement, while others abandon the command.
Option Explicit On 

Imports Act.Shared
Imports Act.Shared.Collections
Imports Act.Framework
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Histories
Imports Act.UI
Public Class clsPlugin
    Implements IPlugin

    ''' <summary>
    ''' Set in OnLoad and used by every other method, so none of them can work before OnLoad has
    ''' run.
    ''' </summary>
    Private ActApp As ActApplication

    ''' <summary>
    ''' Exists only between AfterLogon and BeforeLogoff.
    ''' </summary>
    Private frm As frmMain

    Public Sub OnLoad(ByVal App As ActApplication) Implements Act.UI.IPlugin.OnLoad
        On Error GoTo Err_Handler

        ' The registry text is converted to an integer and then to a Boolean, so any nonzero value
        ' turns debug logging on.
        bDebug = CBool(CInt(RegistryGet("software\BelraRia Ltd\Plugins", "ActDebug")))

        ActApp = App
        AddHandler ActApp.AfterLogon, AddressOf ActApp_AfterLogon
        AddHandler ActApp.BeforeLogoff, AddressOf ActApp_BeforeLogoff

Exit Sub
Err_Handler:
DealError(Err.Description & "  @  " & "OnLoad")
' Resume Next means that a failed registry read still lets both event handlers be attached.
Resume Next
End Sub

    Public Sub OnUnLoad() Implements Act.UI.IPlugin.OnUnLoad

    End Sub

    Public Sub ShowCompany(ByVal Vars As String)
        On Error GoTo Err_Handler
        Dim Companies As CompanyList
        Dim ids(0) As System.Guid
        Dim id As String = GetVar(Vars, "Id", "")

        ' An empty or malformed Id makes the Guid constructor raise an error, and an Id that names
        ' no company makes Companies(0) raise one. Err_Handler reports it and ends the command.
        ids(0) = New System.Guid(id)
        Companies = ActApp.ActFramework.Companies.GetCompaniesByID(Nothing, ids)

        ActApp.UICompanyManager.ShowCompany(Companies(0))

        ' Work out what to do with the company
        Select Case UCase(GetVar(Vars, "Action", ""))
            ' UCase makes the Action match case-insensitive; a missing or unknown Action only
            ' shows the company.
            Case "SHOW CONTACT IN LIST"
                ActApp.UICompanyManager.ShowListView()

        End Select
Exit Sub
Err_Handler:
DealError(Err.Description & "  @  " & "ShowCompany")
Exit Sub
End Sub

    Public Sub ShowContact(ByVal Vars As String)
        On Error GoTo Err_Handler

        Dim Contacts As ContactList
        Dim AccessType As Act.Framework.Histories.HistoryType
        Dim ids(0) As System.Guid
        Dim id As String = GetVar(Vars, "Id", "")

        ids(0) = New System.Guid(id)
        Contacts = ActApp.ActFramework.Contacts.GetContactsByID(Nothing, ids)

        ActApp.UIContactManager.ShowContact(Contacts(0))

        ' Work out what to do with the contact
        Select Case UCase(GetVar(Vars, "Action", ""))
            Case "SHOW CONTACT IN LIST"
                ActApp.UIContactManager.ShowListView()

            Case "ADD CONTACT HISTORY ITEM"

                ' The history type is looked up by its name, and the entry's start and end are
                ' both set to the current time.
                AccessType = ActApp.ActFramework.Histories.GetHistoryType("Access")

                With ActApp.ActFramework.Histories
                    Dim Hist As History
                    Hist = .CreateHistory(Contacts(0), Nothing, AccessType, False, Now(), Now(), "", "")
                    Hist.Update()
                End With
        End Select

    Exit Sub

Err_Handler:
DealError(Err.Description & "  @  " & "ShowContact")
Exit Sub
    End Sub

    Public Sub AddContact(ByVal Vars As String)
        On Error GoTo Err_Handler
        Dim Contact As Act.Framework.Contacts.Contact

        Contact = ActApp.ActFramework.Contacts.CreateContact()
        
        ' The new contact gets a blank name and company; only the business phone is taken from
        ' NiceTel.
        Contact.Company = ""
        Contact.FullName = ""

        Contact.Fields("TBL_CONTACT.BUSINESS_PHONE", True) = GetVar(Vars, "NiceTel", "")
        Contact.Update()
        ActApp.UIContactManager.ShowContact(Contact)

Exit Sub
Err_Handler:
DealError(Err.Description & "  @  " & "AddContact")
' Resume Next means a failure in one step is reported and the following steps still run, so
' ShowContact is called even if Update failed.
Resume Next
    End Sub

    Private Sub ActApp_AfterLogon(ByVal Sender As Object, ByVal e As System.EventArgs)
        On Error GoTo Err_Handler
        
        frm = New frmMain
        frm.ownerClass = Me
        ' A height of 10 and a Top of -50 place the form above the top edge of the screen.
        frm.Height = 10
        frm.Top = -50
        frm.Show()

Exit Sub
Err_Handler:
DealError(Err.Description & "  @  " & "AfterLogon")
Resume Next
    End Sub


    Private Sub ActApp_BeforeLogoff(ByVal Sender As Object, ByVal e As System.EventArgs)
        On Error GoTo Err_Handler

        ' If no logon preceded this event, frm is Nothing; each failing line is reported and
        ' skipped.
        frm.Hide()
        frm.Dispose()
        frm = Nothing

Exit Sub
Err_Handler:
DealError(Err.Description & "  @  " & "BeforeLogoff")
Resume Next
    End Sub

End Class
