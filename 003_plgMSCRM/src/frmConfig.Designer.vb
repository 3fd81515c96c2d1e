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
    Public WithEvents Server As System.Windows.Forms.TextBox
    Public WithEvents Cancel As System.Windows.Forms.Button
    Public WithEvents OK As System.Windows.Forms.Button
    Public WithEvents SLabel As System.Windows.Forms.Label
    Friend WithEvents oAccounts As System.Windows.Forms.CheckBox
    Friend WithEvents oLeads As System.Windows.Forms.CheckBox
    Friend WithEvents oContacts As System.Windows.Forms.CheckBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmConfig))
        Me.Server = New System.Windows.Forms.TextBox
        Me.Cancel = New System.Windows.Forms.Button
        Me.OK = New System.Windows.Forms.Button
        Me.SLabel = New System.Windows.Forms.Label
        Me.oAccounts = New System.Windows.Forms.CheckBox
        Me.oLeads = New System.Windows.Forms.CheckBox
        Me.oContacts = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'Server
        '
        Me.Server.AcceptsReturn = True
        Me.Server.AutoSize = False
        Me.Server.BackColor = System.Drawing.SystemColors.Window
        Me.Server.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.Server.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Server.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Server.Location = New System.Drawing.Point(80, 16)
        Me.Server.MaxLength = 0
        Me.Server.Name = "Server"
        Me.Server.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Server.Size = New System.Drawing.Size(249, 19)
        Me.Server.TabIndex = 1
        Me.Server.Text = ""
        '
        'Cancel
        '
        Me.Cancel.BackColor = System.Drawing.SystemColors.Control
        Me.Cancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Cancel.Location = New System.Drawing.Point(184, 112)
        Me.Cancel.Name = "Cancel"
        Me.Cancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Cancel.Size = New System.Drawing.Size(73, 20)
        Me.Cancel.TabIndex = 6
        Me.Cancel.Text = "Cancel"
        '
        'OK
        '
        Me.OK.BackColor = System.Drawing.SystemColors.Control
        Me.OK.Cursor = System.Windows.Forms.Cursors.Default
        Me.OK.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.OK.Location = New System.Drawing.Point(104, 112)
        Me.OK.Name = "OK"
        Me.OK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.OK.Size = New System.Drawing.Size(73, 20)
        Me.OK.TabIndex = 5
        Me.OK.Text = "OK"
        '
        'SLabel
        '
        Me.SLabel.AutoSize = True
        Me.SLabel.BackColor = System.Drawing.Color.Transparent
        Me.SLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.SLabel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SLabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.SLabel.Location = New System.Drawing.Point(16, 18)
        Me.SLabel.Name = "SLabel"
        Me.SLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.SLabel.Size = New System.Drawing.Size(39, 16)
        Me.SLabel.TabIndex = 0
        Me.SLabel.Text = "&Server:"
        '
        'oAccounts
        '
        Me.oAccounts.Location = New System.Drawing.Point(80, 48)
        Me.oAccounts.Name = "oAccounts"
        Me.oAccounts.Size = New System.Drawing.Size(120, 16)
        Me.oAccounts.TabIndex = 2
        Me.oAccounts.Text = "Accounts"
        '
        'oLeads
        '
        Me.oLeads.Location = New System.Drawing.Point(80, 72)
        Me.oLeads.Name = "oLeads"
        Me.oLeads.Size = New System.Drawing.Size(120, 16)
        Me.oLeads.TabIndex = 3
        Me.oLeads.Text = "Leads"
        '
        'oContacts
        '
        Me.oContacts.Location = New System.Drawing.Point(208, 48)
        Me.oContacts.Name = "oContacts"
        Me.oContacts.Size = New System.Drawing.Size(120, 16)
        Me.oContacts.TabIndex = 4
        Me.oContacts.Text = "Contacts"
        '
        'frmConfig
        '
        Me.AcceptButton = Me.OK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.Cancel
        Me.ClientSize = New System.Drawing.Size(346, 144)
        Me.Controls.Add(Me.oContacts)
        Me.Controls.Add(Me.oLeads)
        Me.Controls.Add(Me.oAccounts)
        Me.Controls.Add(Me.Server)
        Me.Controls.Add(Me.SLabel)
        Me.Controls.Add(Me.Cancel)
        Me.Controls.Add(Me.OK)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(180, 108)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfig"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "MS CRM Configuration"
        Me.ResumeLayout(False)

    End Sub
End Class
