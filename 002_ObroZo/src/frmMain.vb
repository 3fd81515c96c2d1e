''' <summary>
''' Receives commands as text in txtID and dispatches them by their Cmd value to the owning plugin.
''' Afterwards it resets the text to a marker value, and the handler returns early on that value, so
''' the reset triggers no second dispatch. In debug mode each command is logged to List.
''' </summary>
Public Class frmMain

    Public ownerClass As clsPlugin

    Private Sub txtID_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtID.TextChanged
        On Error GoTo Err_Handler

        If txtID.Text = "SmartCmdAct2005" Then
            Exit Sub
        End If

        If bDebug Then List.Items.Add(txtID.Text)
     
        ' This is what we want to do for the given command
        Select Case UCase(GetVar(txtID.Text, "Cmd", ""))
            Case "SHOWCOMPANY"
                ownerClass.ShowCompany(txtID.Text)
            Case "SHOWCONTACT"
                ownerClass.ShowContact(txtID.Text)
            Case "NEWCONTACT"
                ownerClass.AddContact(txtID.Text)
        End Select

        txtID.Text = "SmartCmdAct2005"

    Exit Sub
Err_Handler:
    DealError(Err.Description & "  @  " & "txtID_Change")
    Resume Next
    End Sub

End Class
