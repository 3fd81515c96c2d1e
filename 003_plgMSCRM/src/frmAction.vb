''' <summary>
''' Dialog for choosing one of four CRM actions, kept in TempVars under the Action key. Loading
''' preselects the saved choice, or Show Contact by default. OK replaces TempVars with the new
''' choice, and Cancel closes without touching it.
''' </summary>
Friend Class frmAction

  Private Sub OK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OK.Click

    On Error GoTo ErrorHandler

    ' TempVars is cleared first, so Action is the only value left in it.
    TempVars = ""
    AddVar(TempVars, "Action", Action.Text, False)

    Me.Close()

    Exit Sub
    
ErrorHandler:
     DealError(Err.Description & " @ plgMSCRM.frmAction.OK_Click")
     Resume Next
  End Sub

  Private Sub cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cancel.Click

    On Error GoTo ErrorHandler

    Me.Close()

    Exit Sub
    
ErrorHandler:
     DealError(Err.Description & " @ plgMSCRM.frmAction.Cancel_Click")
     Resume Next
  End Sub

  Private Sub frmAction_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

    On Error GoTo ErrorHandler

    Dim curr As Integer, find As String
    
    Action.Items.Clear()
   
    Action.Items.Add("Show Contact")
    Action.Items.Add("New Contact")
    Action.Items.Add("New Account")
    Action.Items.Add("New Lead")

    find = UCase(GetVar(TempVars, "Action", "Show contact"))
    For curr = 0 To Action.Items.Count - 1
      ' Both sides are upper-cased, so the default "Show contact" matches the item "Show Contact".
      If UCase(Action.Items.Item(curr)) = find Then
        Action.SelectedIndex = curr
        Exit For
      End If
    Next

    Exit Sub
    
ErrorHandler:
     DealError(Err.Description & " @ plgMSCRM.frmAction.Form_Load")
     Resume Next
  End Sub

End Class
