<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VBSamplePI
    Inherits System.Windows.Forms.Form

    ' Dispose is overridden to cleanup the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If

            End If
        Finally
            CleanUp(disposing)
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    ' Required method for Designer support - do not modify
    ' the contents of this method with the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.scanButton = New System.Windows.Forms.Button
        Me.resolutionComboBox = New System.Windows.Forms.ComboBox
        Me.ResolutiionLabel = New System.Windows.Forms.Label
        Me.scanModeLabel = New System.Windows.Forms.Label
        Me.scanModeComboBox = New System.Windows.Forms.ComboBox
        Me.SuspendLayout()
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
        'resolutionComboBox
        '
        Me.resolutionComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.resolutionComboBox.FormattingEnabled = True
        Me.resolutionComboBox.Location = New System.Drawing.Point(103, 81)
        Me.resolutionComboBox.Name = "resolutionComboBox"
        Me.resolutionComboBox.Size = New System.Drawing.Size(79, 21)
        Me.resolutionComboBox.TabIndex = 1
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
        'scanModeLabel
        '
        Me.scanModeLabel.AutoSize = True
        Me.scanModeLabel.Location = New System.Drawing.Point(12, 43)
        Me.scanModeLabel.Name = "scanModeLabel"
        Me.scanModeLabel.Size = New System.Drawing.Size(65, 13)
        Me.scanModeLabel.TabIndex = 3
        Me.scanModeLabel.Text = "Scan Mode:"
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
        'VBSamplePI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(226, 220)
        Me.Controls.Add(Me.scanButton)
        Me.Controls.Add(Me.resolutionComboBox)
        Me.Controls.Add(Me.ResolutiionLabel)
        Me.Controls.Add(Me.scanModeLabel)
        Me.Controls.Add(Me.scanModeComboBox)
        Me.Name = "VBSamplePI"
        Me.Text = "VBSamplePI"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents scanButton As System.Windows.Forms.Button
    Friend WithEvents resolutionComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents ResolutiionLabel As System.Windows.Forms.Label
    Friend WithEvents scanModeLabel As System.Windows.Forms.Label
    Friend WithEvents scanModeComboBox As System.Windows.Forms.ComboBox

End Class
