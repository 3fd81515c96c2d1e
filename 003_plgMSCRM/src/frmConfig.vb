Partial Friend Class frmConfig
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Each checkbox is set from the shared TempVars settings string using GetVar, with 1 passed
    ''' for each checkbox and an empty string for the server.
    ''' </summary>
    Private Sub frmConfig_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' On the normal path the handler is jumped over; if a later statement fails, DealError
        ' logs it and Resume Next carries on with the statement after the failing one.
        On Error GoTo ErrorHandler
        GoTo Done
ErrorHandler:
        DealError(Err.Description & " @ plgMSCRM.frmConfig.Form_Load")
        Resume Next
Done:

        oAccounts.Checked = GetVar(TempVars, "UseAccounts", 1)
        oLeads.Checked = GetVar(TempVars, "UseLeads", 1)
        oContacts.Checked = GetVar(TempVars, "UseContacts", 1)
        Server.Text = GetVar(TempVars, "Server", "")
    End Sub
    Private Sub OK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OK.Click
        On Error GoTo ErrorHandler
        GoTo Done
ErrorHandler:
        DealError(Err.Description & " @ plgMSCRM.frmConfig.OK_Click")
        Resume Next
Done:

        ' TempVars is emptied so the AddVar calls below rebuild it from the form's current values
        ' alone.
        TempVars = ""

        ' CInt on a Boolean gives -1 for True and 0 for False, so a checked box is stored as -1.
        AddVar(TempVars, "UseAccounts", CInt(oAccounts.Checked), False)
        AddVar(TempVars, "UseLeads", CInt(oLeads.Checked), False)
        AddVar(TempVars, "UseContacts", CInt(oContacts.Checked), False)
        AddVar(TempVars, "Server", Server.Text, False)

        ' The caption is always written as a fixed value, whatever the user entered.
        AddVar(TempVars, "Caption", "Microsoft CRM", False)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Cancel closes without touching TempVars, so the settings stay as they were before the form
    ''' opened.
    ''' </summary>
    Private Sub cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cancel.Click
        On Error GoTo ErrorHandler
        GoTo Done
ErrorHandler:
        DealError(Err.Description & " @ plgMSCRM.frmConfig.Cancel_Click")
        Resume Next
Done:

        Me.Close()
    End Sub
End Class
