<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VBSample
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            CleanUp(disposing)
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
        Me.scanModeComboBox = New System.Windows.Forms.ComboBox
        Me.scanModeLabel = New System.Windows.Forms.Label
        Me.ResolutiionLabel = New System.Windows.Forms.Label
        Me.resolutionComboBox = New System.Windows.Forms.ComboBox
        Me.scanButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'scanModeComboBox
        '
        Me.scanModeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.scanModeComboBox.FormattingEnabled = True
        Me.scanModeComboBox.Location = New System.Drawing.Point(103, 40)
        Me.scanModeComboBox.MaxDropDownItems = 10
        Me.scanModeComboBox.Name = "scanModeComboBox"
        Me.scanModeComboBox.Size = New System.Drawing.Size(79, 21)
        Me.scanModeComboBox.TabIndex = 0
        '
        'scanModeLabel
        '
        Me.scanModeLabel.AutoSize = True
        Me.scanModeLabel.Location = New System.Drawing.Point(12, 43)
        Me.scanModeLabel.Name = "scanModeLabel"
        Me.scanModeLabel.Size = New System.Drawing.Size(65, 13)
        Me.scanModeLabel.TabIndex = 3
        Me.scanModeLabel.Text = "Scan Mode:"
        '
        'ResolutiionLabel
        '
        Me.ResolutiionLabel.AutoSize = True
        Me.ResolutiionLabel.Location = New System.Drawing.Point(12, 84)
        Me.ResolutiionLabel.Name = "ResolutiionLabel"
        Me.ResolutiionLabel.Size = New System.Drawing.Size(60, 13)
        Me.ResolutiionLabel.TabIndex = 4
        Me.ResolutiionLabel.Text = "Resolution:"
        '
        'resolutionComboBox
        '
        Me.resolutionComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.resolutionComboBox.FormattingEnabled = True
        Me.resolutionComboBox.Location = New System.Drawing.Point(103, 81)
        Me.resolutionComboBox.Name = "resolutionComboBox"
        Me.resolutionComboBox.Size = New System.Drawing.Size(79, 21)
        Me.resolutionComboBox.TabIndex = 1
        '
        'scanButton
        '
        Me.scanButton.Location = New System.Drawing.Point(76, 142)
        Me.scanButton.Name = "scanButton"
        Me.scanButton.Size = New System.Drawing.Size(75, 23)
        Me.scanButton.TabIndex = 2
        Me.scanButton.Text = "Scan"
        Me.scanButton.UseVisualStyleBackColor = True
        '
        'VBSample
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(226, 220)
        Me.Controls.Add(Me.scanButton)
        Me.Controls.Add(Me.resolutionComboBox)
        Me.Controls.Add(Me.ResolutiionLabel)
        Me.Controls.Add(Me.scanModeLabel)
        Me.Controls.Add(Me.scanModeComboBox)
        Me.Name = "VBSample"
        Me.Text = "VBSample"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents scanModeComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents scanModeLabel As System.Windows.Forms.Label
    Friend WithEvents ResolutiionLabel As System.Windows.Forms.Label
    Friend WithEvents resolutionComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents scanButton As System.Windows.Forms.Button

End Class
