<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ADPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.SuspendLayout()
        '
        'ADPanel
        '
        Me.ADPanel.AutoScroll = True
        Me.ADPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ADPanel.Location = New System.Drawing.Point(0, 0)
        Me.ADPanel.Name = "ADPanel"
        Me.ADPanel.Size = New System.Drawing.Size(800, 450)
        Me.ADPanel.TabIndex = 0
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.ADPanel)
        Me.Name = "MainForm"
        Me.Text = "RenmeVex"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ADPanel As System.Windows.Forms.FlowLayoutPanel
End Class
