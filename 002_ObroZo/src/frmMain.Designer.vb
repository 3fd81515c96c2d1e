Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents txtID As System.Windows.Forms.TextBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents List As System.Windows.Forms.ListBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtID = New System.Windows.Forms.TextBox
        Me.List = New System.Windows.Forms.ListBox
        Me.SuspendLayout()
        '
        'txtID
        '
        Me.txtID.Location = New System.Drawing.Point(16, 16)
        Me.txtID.Name = "txtID"
        Me.txtID.Size = New System.Drawing.Size(272, 20)
        Me.txtID.TabIndex = 4
        Me.txtID.Text = "SmartCmdAct2005"
        '
        'List
        '
        Me.List.Location = New System.Drawing.Point(16, 40)
        Me.List.Name = "List"
        Me.List.Size = New System.Drawing.Size(272, 95)
        Me.List.TabIndex = 5
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(304, 142)
        Me.Controls.Add(Me.List)
        Me.Controls.Add(Me.txtID)
        Me.Name = "frmMain"
        Me.ShowInTaskbar = False
        Me.Text = "ObroZoAct2005"
        Me.ResumeLayout(False)

    End Sub

End Class
