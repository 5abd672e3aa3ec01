<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DomainPrompt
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
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DomainPrompt))
        Me.DomainMessage = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'DomainMessage
        '
        Me.DomainMessage.Location = New System.Drawing.Point(12, 12)
        Me.DomainMessage.Multiline = True
        Me.DomainMessage.Name = "DomainMessage"
        Me.DomainMessage.Size = New System.Drawing.Size(455, 75)
        Me.DomainMessage.TabIndex = 0
        Me.DomainMessage.Text = resources.GetString("DomainMessage.Text")
        '
        'DomainPrompt
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(479, 135)
        Me.Controls.Add(Me.DomainMessage)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "DomainPrompt"
        Me.Text = "There's a better way!"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DomainMessage As System.Windows.Forms.TextBox
End Class
