Partial Friend Class frmConfig
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Shows the settings that InitializeReal reads.
    ''' </summary>
    Private Sub frmConfig_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrorHandler
        GoTo Done
ErrorHandler:
        DealError(Err.Description & " @ plgActPro.frmConfig.Form_Load")
        Resume Next
Done:

        DBFile.Text = GetVar(TempVars, "DBFile", "")
        UserName.Text = GetVar(TempVars, "UserName", "")
        Password.Text = GetVar(TempVars, "Password", "")
    End Sub

    Private Sub OK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OK.Click
        On Error GoTo ErrorHandler
        GoTo Done
ErrorHandler:
        DealError(Err.Description & " @ plgActPro.frmConfig.OK_Click")
        Resume Next
Done:

        TempVars = ""

        AddVar(TempVars, "DBFile", DBFile.Text, False)
        AddVar(TempVars, "UserName", UserName.Text, False)
        AddVar(TempVars, "Password", Password.Text, False)
        Me.Close()
    End Sub

    Private Sub cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cancel.Click
        On Error GoTo ErrorHandler
        GoTo Done
ErrorHandler:
        DealError(Err.Description & " @ plgActPro.frmConfig.Cancel_Click")
        Resume Next
Done:

        Me.Close()
    End Sub
End Class
