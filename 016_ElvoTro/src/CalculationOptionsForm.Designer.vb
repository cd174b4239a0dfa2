<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CalculationOptionsForm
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
        Me.CalculateActiveSheet = New System.Windows.Forms.RadioButton()
        Me.CalculateAll = New System.Windows.Forms.RadioButton()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.ButtonOk = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'CalculateActiveSheet
        '
        Me.CalculateActiveSheet.AutoSize = True
        Me.CalculateActiveSheet.Checked = True
        Me.CalculateActiveSheet.Location = New System.Drawing.Point(44, 12)
        Me.CalculateActiveSheet.Name = "CalculateActiveSheet"
        Me.CalculateActiveSheet.Size = New System.Drawing.Size(153, 20)
        Me.CalculateActiveSheet.TabIndex = 0
        Me.CalculateActiveSheet.TabStop = True
        Me.CalculateActiveSheet.Text = "Calculate Active Sheet"
        Me.CalculateActiveSheet.UseVisualStyleBackColor = True
        '
        'CalculateAll
        '
        Me.CalculateAll.AutoSize = True
        Me.CalculateAll.Location = New System.Drawing.Point(44, 38)
        Me.CalculateAll.Name = "CalculateAll"
        Me.CalculateAll.Size = New System.Drawing.Size(136, 20)
        Me.CalculateAll.TabIndex = 1
        Me.CalculateAll.TabStop = True
        Me.CalculateAll.Text = "Calculate all sheets"
        Me.CalculateAll.UseVisualStyleBackColor = True
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.ButtonCancel.Location = New System.Drawing.Point(189, 64)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(114, 26)
        Me.ButtonCancel.TabIndex = 12
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'ButtonOk
        '
        Me.ButtonOk.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonOk.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.ButtonOk.Location = New System.Drawing.Point(44, 64)
        Me.ButtonOk.Name = "ButtonOk"
        Me.ButtonOk.Size = New System.Drawing.Size(117, 26)
        Me.ButtonOk.TabIndex = 11
        Me.ButtonOk.Text = "OK"
        Me.ButtonOk.UseVisualStyleBackColor = True
        '
        'CalculationOptionsForm
        '
        Me.AcceptButton = Me.ButtonOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(357, 101)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOk)
        Me.Controls.Add(Me.CalculateAll)
        Me.Controls.Add(Me.CalculateActiveSheet)
        Me.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CalculationOptionsForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Calculation Options"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents CalculateActiveSheet As System.Windows.Forms.RadioButton
    Friend WithEvents CalculateAll As System.Windows.Forms.RadioButton
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents ButtonOk As System.Windows.Forms.Button

End Class
