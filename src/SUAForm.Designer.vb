<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SUAForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SUAForm))
        Me.FixAll = New System.Windows.Forms.Button
        Me.DisableUAC = New System.Windows.Forms.Button
        Me.DescriptionText = New System.Windows.Forms.TextBox
        Me.SetFirewall = New System.Windows.Forms.Button
        Me.DisableSFS = New System.Windows.Forms.Button
        Me.StatusHeader = New System.Windows.Forms.TextBox
        Me.FixAllStatusText = New System.Windows.Forms.TextBox
        Me.UACStatusText = New System.Windows.Forms.TextBox
        Me.FWStatusText = New System.Windows.Forms.TextBox
        Me.SFSStatusText = New System.Windows.Forms.TextBox
        Me.ShowDetailsLbl = New System.Windows.Forms.LinkLabel
        Me.SuspendLayout()
        '
        'FixAll
        '
        Me.FixAll.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FixAll.Location = New System.Drawing.Point(11, 74)
        Me.FixAll.Name = "FixAll"
        Me.FixAll.Size = New System.Drawing.Size(100, 82)
        Me.FixAll.TabIndex = 0
        Me.FixAll.Text = "Fix all"
        Me.FixAll.UseVisualStyleBackColor = True
        '
        'DisableUAC
        '
        Me.DisableUAC.Location = New System.Drawing.Point(11, 218)
        Me.DisableUAC.Name = "DisableUAC"
        Me.DisableUAC.Size = New System.Drawing.Size(100, 55)
        Me.DisableUAC.TabIndex = 1
        Me.DisableUAC.Text = "Disable UAC for Remote Connections"
        Me.DisableUAC.UseVisualStyleBackColor = True
        '
        'DescriptionText
        '
        Me.DescriptionText.BackColor = System.Drawing.SystemColors.Control
        Me.DescriptionText.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DescriptionText.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DescriptionText.Location = New System.Drawing.Point(12, 12)
        Me.DescriptionText.Multiline = True
        Me.DescriptionText.Name = "DescriptionText"
        Me.DescriptionText.Size = New System.Drawing.Size(532, 37)
        Me.DescriptionText.TabIndex = 2
        Me.DescriptionText.Text = "This tool should help configure those devices that just don't want to scan. Click" & _
            " Fix All to adjust this device's firewall and other settings to allow Tallavel" & _
            " to scan it successfully."
        '
        'SetFirewall
        '
        Me.SetFirewall.Location = New System.Drawing.Point(11, 281)
        Me.SetFirewall.Name = "SetFirewall"
        Me.SetFirewall.Size = New System.Drawing.Size(100, 55)
        Me.SetFirewall.TabIndex = 3
        Me.SetFirewall.Text = "Set Firewall Rules"
        Me.SetFirewall.UseVisualStyleBackColor = True
        '
        'DisableSFS
        '
        Me.DisableSFS.Location = New System.Drawing.Point(11, 347)
        Me.DisableSFS.Name = "DisableSFS"
        Me.DisableSFS.Size = New System.Drawing.Size(100, 55)
        Me.DisableSFS.TabIndex = 5
        Me.DisableSFS.Text = "Disable Simple File Sharing"
        Me.DisableSFS.UseVisualStyleBackColor = True
        '
        'StatusHeader
        '
        Me.StatusHeader.BackColor = System.Drawing.SystemColors.Control
        Me.StatusHeader.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.StatusHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusHeader.Location = New System.Drawing.Point(311, 55)
        Me.StatusHeader.Name = "StatusHeader"
        Me.StatusHeader.Size = New System.Drawing.Size(55, 16)
        Me.StatusHeader.TabIndex = 6
        Me.StatusHeader.Text = "Status"
        '
        'FixAllStatusText
        '
        Me.FixAllStatusText.BackColor = System.Drawing.SystemColors.Window
        Me.FixAllStatusText.Cursor = System.Windows.Forms.Cursors.Default
        Me.FixAllStatusText.Location = New System.Drawing.Point(156, 74)
        Me.FixAllStatusText.Multiline = True
        Me.FixAllStatusText.Name = "FixAllStatusText"
        Me.FixAllStatusText.ReadOnly = True
        Me.FixAllStatusText.Size = New System.Drawing.Size(374, 82)
        Me.FixAllStatusText.TabIndex = 7
        Me.FixAllStatusText.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'UACStatusText
        '
        Me.UACStatusText.BackColor = System.Drawing.SystemColors.Window
        Me.UACStatusText.Cursor = System.Windows.Forms.Cursors.Default
        Me.UACStatusText.Location = New System.Drawing.Point(155, 218)
        Me.UACStatusText.Multiline = True
        Me.UACStatusText.Name = "UACStatusText"
        Me.UACStatusText.ReadOnly = True
        Me.UACStatusText.Size = New System.Drawing.Size(375, 55)
        Me.UACStatusText.TabIndex = 8
        Me.UACStatusText.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'FWStatusText
        '
        Me.FWStatusText.BackColor = System.Drawing.SystemColors.Window
        Me.FWStatusText.Cursor = System.Windows.Forms.Cursors.Default
        Me.FWStatusText.Location = New System.Drawing.Point(155, 281)
        Me.FWStatusText.Multiline = True
        Me.FWStatusText.Name = "FWStatusText"
        Me.FWStatusText.ReadOnly = True
        Me.FWStatusText.Size = New System.Drawing.Size(375, 55)
        Me.FWStatusText.TabIndex = 9
        Me.FWStatusText.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'SFSStatusText
        '
        Me.SFSStatusText.BackColor = System.Drawing.SystemColors.Window
        Me.SFSStatusText.Cursor = System.Windows.Forms.Cursors.Default
        Me.SFSStatusText.Location = New System.Drawing.Point(155, 347)
        Me.SFSStatusText.Multiline = True
        Me.SFSStatusText.Name = "SFSStatusText"
        Me.SFSStatusText.ReadOnly = True
        Me.SFSStatusText.Size = New System.Drawing.Size(375, 55)
        Me.SFSStatusText.TabIndex = 10
        Me.SFSStatusText.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'ShowDetailsLbl
        '
        Me.ShowDetailsLbl.AutoSize = True
        Me.ShowDetailsLbl.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ShowDetailsLbl.Location = New System.Drawing.Point(298, 175)
        Me.ShowDetailsLbl.Name = "ShowDetailsLbl"
        Me.ShowDetailsLbl.Size = New System.Drawing.Size(89, 17)
        Me.ShowDetailsLbl.TabIndex = 11
        Me.ShowDetailsLbl.TabStop = True
        Me.ShowDetailsLbl.Text = "Show Details"
        '
        'SUAForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(549, 419)
        Me.Controls.Add(Me.ShowDetailsLbl)
        Me.Controls.Add(Me.DescriptionText)
        Me.Controls.Add(Me.SFSStatusText)
        Me.Controls.Add(Me.FWStatusText)
        Me.Controls.Add(Me.UACStatusText)
        Me.Controls.Add(Me.FixAllStatusText)
        Me.Controls.Add(Me.StatusHeader)
        Me.Controls.Add(Me.DisableSFS)
        Me.Controls.Add(Me.SetFirewall)
        Me.Controls.Add(Me.DisableUAC)
        Me.Controls.Add(Me.FixAll)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "SUAForm"
        Me.Text = "SolmeVio - Beta v1.1.1"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents FixAll As System.Windows.Forms.Button
    Friend WithEvents DisableUAC As System.Windows.Forms.Button
    Friend WithEvents DescriptionText As System.Windows.Forms.TextBox
    Friend WithEvents SetFirewall As System.Windows.Forms.Button
    Friend WithEvents DisableSFS As System.Windows.Forms.Button
    Friend WithEvents StatusHeader As System.Windows.Forms.TextBox
    Friend WithEvents FixAllStatusText As System.Windows.Forms.TextBox
    Friend WithEvents UACStatusText As System.Windows.Forms.TextBox
    Friend WithEvents FWStatusText As System.Windows.Forms.TextBox
    Friend WithEvents SFSStatusText As System.Windows.Forms.TextBox
    Friend WithEvents ShowDetailsLbl As System.Windows.Forms.LinkLabel

End Class
