Partial Friend Class frmConfig
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public WithEvents DBFile As System.Windows.Forms.TextBox
    Public WithEvents UserName As System.Windows.Forms.TextBox
    Public WithEvents Password As System.Windows.Forms.TextBox
    Public WithEvents Cancel As System.Windows.Forms.Button
    Public WithEvents OK As System.Windows.Forms.Button
    Public WithEvents DLabel As System.Windows.Forms.Label
    Public WithEvents ULabel As System.Windows.Forms.Label
    Public WithEvents PLabel As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.DBFile = New System.Windows.Forms.TextBox
        Me.UserName = New System.Windows.Forms.TextBox
        Me.Password = New System.Windows.Forms.TextBox
        Me.Cancel = New System.Windows.Forms.Button
        Me.OK = New System.Windows.Forms.Button
        Me.DLabel = New System.Windows.Forms.Label
        Me.ULabel = New System.Windows.Forms.Label
        Me.PLabel = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'DBFile
        '
        Me.DBFile.Location = New System.Drawing.Point(88, 16)
        Me.DBFile.Name = "DBFile"
        Me.DBFile.Size = New System.Drawing.Size(241, 19)
        Me.DBFile.TabIndex = 1
        '
        'UserName
        '
        Me.UserName.Location = New System.Drawing.Point(88, 44)
        Me.UserName.Name = "UserName"
        Me.UserName.Size = New System.Drawing.Size(241, 19)
        Me.UserName.TabIndex = 3
        '
        'Password
        '
        Me.Password.Location = New System.Drawing.Point(88, 72)
        Me.Password.Name = "Password"
        Me.Password.PasswordChar = "*"c
        Me.Password.Size = New System.Drawing.Size(241, 19)
        Me.Password.TabIndex = 5
        '
        'Cancel
        '
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Location = New System.Drawing.Point(184, 112)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.Size = New System.Drawing.Size(73, 20)
        Me.Cancel.TabIndex = 7
        Me.Cancel.Text = "Cancel"
        '
        'OK
        '
        Me.OK.Location = New System.Drawing.Point(104, 112)
        Me.OK.Name = "OK"
        Me.OK.Size = New System.Drawing.Size(73, 20)
        Me.OK.TabIndex = 6
        Me.OK.Text = "OK"
        '
        'DLabel
        '
        Me.DLabel.AutoSize = True
        Me.DLabel.Location = New System.Drawing.Point(16, 18)
        Me.DLabel.Name = "DLabel"
        Me.DLabel.TabIndex = 0
        Me.DLabel.Text = "&Database:"
        '
        'ULabel
        '
        Me.ULabel.AutoSize = True
        Me.ULabel.Location = New System.Drawing.Point(16, 46)
        Me.ULabel.Name = "ULabel"
        Me.ULabel.TabIndex = 2
        Me.ULabel.Text = "&User name:"
        '
        'PLabel
        '
        Me.PLabel.AutoSize = True
        Me.PLabel.Location = New System.Drawing.Point(16, 74)
        Me.PLabel.Name = "PLabel"
        Me.PLabel.TabIndex = 4
        Me.PLabel.Text = "&Password:"
        '
        'frmConfig
        '
        Me.AcceptButton = Me.OK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(346, 144)
        Me.Controls.Add(Me.DBFile)
        Me.Controls.Add(Me.UserName)
        Me.Controls.Add(Me.Password)
        Me.Controls.Add(Me.DLabel)
        Me.Controls.Add(Me.ULabel)
        Me.Controls.Add(Me.PLabel)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.OK)
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfig"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "ACT! Configuration"
        Me.ResumeLayout(False)

    End Sub
End Class
