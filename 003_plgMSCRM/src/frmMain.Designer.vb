Partial Public Class frmMain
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
    Friend WithEvents tmrCheck As System.Windows.Forms.Timer
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents lstStatus As System.Windows.Forms.ListBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.tmrCheck = New System.Windows.Forms.Timer(components)
        Me.Button2 = New System.Windows.Forms.Button()
        Me.lstStatus = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'tmrCheck
        '
        Me.tmrCheck.Interval = 1
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(104, 16)
        Me.Button2.Name = "Button2"
        Me.Button2.TabIndex = 1
        Me.Button2.Text = "Disconnect"
        '
        'lstStatus
        '
        Me.lstStatus.Location = New System.Drawing.Point(8, 48)
        Me.lstStatus.Name = "lstStatus"
        Me.lstStatus.Size = New System.Drawing.Size(328, 173)
        Me.lstStatus.TabIndex = 2
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(472, 286)
        Me.Controls.Add(Me.lstStatus)
        Me.Controls.Add(Me.Button2)
        Me.Name = "frmMain"
        Me.ShowInTaskbar = False
        Me.Text = "CRM Dialling"
        Me.ResumeLayout(False)

    End Sub
End Class
