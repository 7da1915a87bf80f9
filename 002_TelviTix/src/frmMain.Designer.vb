Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents bntShowStacks As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMain))
        Me.bntShowStacks = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'bntShowStacks
        '
        Me.bntShowStacks.Location = New System.Drawing.Point(16, 16)
        Me.bntShowStacks.Name = "bntShowStacks"
        Me.bntShowStacks.Size = New System.Drawing.Size(72, 48)
        Me.bntShowStacks.TabIndex = 0
        Me.bntShowStacks.Text = "Show Command Stacks"
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 266)
        Me.Controls.Add(Me.bntShowStacks)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "DorroFen MUD Server App"
        Me.ResumeLayout(False)

    End Sub

End Class
