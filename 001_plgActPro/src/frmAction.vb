Friend Class frmAction

  ''' <summary>
  ''' Stores the chosen action as the only entry in TempVars. Cancel leaves TempVars untouched.
  ''' </summary>
  Private Sub OK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OK.Click

    On Error GoTo ErrorHandler

    TempVars = ""
    AddVar(TempVars, "Action", Action.Text, False)

    Me.Close()

    Exit Sub

ErrorHandler:
     DealError(Err.Description & " @ plgActPro.frmAction.OK_Click")
     Resume Next
  End Sub

  Private Sub cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Cancel.Click

    On Error GoTo ErrorHandler

    Me.Close()

    Exit Sub

ErrorHandler:
     DealError(Err.Description & " @ plgActPro.frmAction.Cancel_Click")
     Resume Next
  End Sub

  ''' <summary>
  ''' Offers the actions that DoActionReal handles and selects the stored one, ignoring case.
  ''' </summary>
  Private Sub frmAction_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

    On Error GoTo ErrorHandler

    Dim curr As Integer, find As String

    Action.Items.Clear()
    Action.Items.AddRange(New Object() {"Show Contact", "Show Contact in List", "Add Contact History Item", "New Contact"})

    find = UCase(GetVar(TempVars, "Action", "Show Contact"))
    For curr = 0 To Action.Items.Count - 1
      If UCase(Action.Items.Item(curr)) = find Then
        Action.SelectedIndex = curr
        Exit For
      End If
    Next

    Exit Sub

ErrorHandler:
     DealError(Err.Description & " @ plgActPro.frmAction.Form_Load")
     Resume Next
  End Sub

End Class
