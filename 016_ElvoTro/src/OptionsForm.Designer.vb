<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OptionsForm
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
        Me.LblCurrentDate = New System.Windows.Forms.Label()
        Me.DTPCurrentDate = New ElvoTro.DateControl()
        Me.LblPeriod = New System.Windows.Forms.Label()
        Me.DTPPeriodBegin = New ElvoTro.DateControl()
        Me.DTPPeriodEnd = New ElvoTro.DateControl()
        Me.LblLang = New System.Windows.Forms.Label()
        Me.cmbLang = New System.Windows.Forms.ComboBox()
        Me.LblDivider = New System.Windows.Forms.Label()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.ButtonOk = New System.Windows.Forms.Button()
        Me.lblPrecision = New System.Windows.Forms.Label()
        Me.txtDivider = New System.Windows.Forms.MaskedTextBox()
        Me.txtPrecision = New System.Windows.Forms.MaskedTextBox()
        Me.SuspendLayout()
        '
        'LblCurrentDate
        '
        Me.LblCurrentDate.AutoSize = True
        Me.LblCurrentDate.Location = New System.Drawing.Point(12, 16)
        Me.LblCurrentDate.Name = "LblCurrentDate"
        Me.LblCurrentDate.Size = New System.Drawing.Size(80, 16)
        Me.LblCurrentDate.TabIndex = 0
        Me.LblCurrentDate.Text = "Current date"
        '
        'DTPCurrentDate
        '
        Me.DTPCurrentDate.Location = New System.Drawing.Point(232, 11)
        Me.DTPCurrentDate.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.DTPCurrentDate.Name = "DTPCurrentDate"
        Me.DTPCurrentDate.Size = New System.Drawing.Size(101, 27)
        Me.DTPCurrentDate.TabIndex = 1
        Me.DTPCurrentDate.Value = New Date(2014, 4, 2, 0, 0, 0, 0)
        '
        'LblPeriod
        '
        Me.LblPeriod.AutoSize = True
        Me.LblPeriod.Location = New System.Drawing.Point(12, 48)
        Me.LblPeriod.Name = "LblPeriod"
        Me.LblPeriod.Size = New System.Drawing.Size(44, 16)
        Me.LblPeriod.TabIndex = 2
        Me.LblPeriod.Text = "Period"
        '
        'DTPPeriodBegin
        '
        Me.DTPPeriodBegin.Location = New System.Drawing.Point(232, 42)
        Me.DTPPeriodBegin.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.DTPPeriodBegin.Name = "DTPPeriodBegin"
        Me.DTPPeriodBegin.Size = New System.Drawing.Size(99, 27)
        Me.DTPPeriodBegin.TabIndex = 3
        Me.DTPPeriodBegin.Value = New Date(2014, 4, 2, 0, 0, 0, 0)
        '
        'DTPPeriodEnd
        '
        Me.DTPPeriodEnd.Location = New System.Drawing.Point(335, 42)
        Me.DTPPeriodEnd.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.DTPPeriodEnd.Name = "DTPPeriodEnd"
        Me.DTPPeriodEnd.Size = New System.Drawing.Size(105, 27)
        Me.DTPPeriodEnd.TabIndex = 4
        Me.DTPPeriodEnd.Value = New Date(2014, 4, 2, 0, 0, 0, 0)
        '
        'LblLang
        '
        Me.LblLang.AutoSize = True
        Me.LblLang.Location = New System.Drawing.Point(12, 80)
        Me.LblLang.Name = "LblLang"
        Me.LblLang.Size = New System.Drawing.Size(35, 16)
        Me.LblLang.TabIndex = 5
        Me.LblLang.Text = "Lang"
        '
        'cmbLang
        '
        Me.cmbLang.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLang.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.cmbLang.FormattingEnabled = True
        Me.cmbLang.Location = New System.Drawing.Point(232, 78)
        Me.cmbLang.MaxDropDownItems = 5
        Me.cmbLang.Name = "cmbLang"
        Me.cmbLang.Size = New System.Drawing.Size(178, 24)
        Me.cmbLang.TabIndex = 6
        '
        'LblDivider
        '
        Me.LblDivider.AutoSize = True
        Me.LblDivider.Location = New System.Drawing.Point(12, 112)
        Me.LblDivider.Name = "LblDivider"
        Me.LblDivider.Size = New System.Drawing.Size(60, 16)
        Me.LblDivider.TabIndex = 7
        Me.LblDivider.Text = "lblDivider"
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.ButtonCancel.Location = New System.Drawing.Point(253, 177)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(114, 26)
        Me.ButtonCancel.TabIndex = 10
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'ButtonOk
        '
        Me.ButtonOk.DialogResult = System.Windows.Forms.DialogResult.None
        Me.ButtonOk.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.ButtonOk.Location = New System.Drawing.Point(86, 177)
        Me.ButtonOk.Name = "ButtonOk"
        Me.ButtonOk.Size = New System.Drawing.Size(117, 26)
        Me.ButtonOk.TabIndex = 9
        Me.ButtonOk.Text = "OK"
        Me.ButtonOk.UseVisualStyleBackColor = True
        '
        'lblPrecision
        '
        Me.lblPrecision.AutoSize = True
        Me.lblPrecision.Location = New System.Drawing.Point(12, 145)
        Me.lblPrecision.Name = "lblPrecision"
        Me.lblPrecision.Size = New System.Drawing.Size(59, 16)
        Me.lblPrecision.TabIndex = 11
        Me.lblPrecision.Text = "Precision"
        '
        'txtDivider
        '
        Me.txtDivider.Location = New System.Drawing.Point(232, 110)
        Me.txtDivider.Name = "txtDivider"
        Me.txtDivider.ResetOnSpace = False
        Me.txtDivider.Size = New System.Drawing.Size(100, 23)
        Me.txtDivider.TabIndex = 7
        Me.txtDivider.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.txtDivider.TextMaskFormat = System.Windows.Forms.MaskFormat.IncludePromptAndLiterals
        '
        'txtPrecision
        '
        Me.txtPrecision.Location = New System.Drawing.Point(231, 142)
        Me.txtPrecision.Mask = "0"
        Me.txtPrecision.Name = "txtPrecision"
        Me.txtPrecision.Size = New System.Drawing.Size(37, 23)
        Me.txtPrecision.TabIndex = 8
        Me.txtPrecision.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'OptionsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(467, 212)
        Me.Controls.Add(Me.txtPrecision)
        Me.Controls.Add(Me.txtDivider)
        Me.Controls.Add(Me.lblPrecision)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOk)
        Me.Controls.Add(Me.LblDivider)
        Me.Controls.Add(Me.cmbLang)
        Me.Controls.Add(Me.LblLang)
        Me.Controls.Add(Me.DTPPeriodEnd)
        Me.Controls.Add(Me.DTPPeriodBegin)
        Me.Controls.Add(Me.LblPeriod)
        Me.Controls.Add(Me.DTPCurrentDate)
        Me.Controls.Add(Me.LblCurrentDate)
        Me.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "OptionsForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Options"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LblCurrentDate As System.Windows.Forms.Label
    Friend WithEvents DTPCurrentDate As ElvoTro.DateControl
    Friend WithEvents LblPeriod As System.Windows.Forms.Label
    Friend WithEvents DTPPeriodBegin As ElvoTro.DateControl
    Friend WithEvents DTPPeriodEnd As ElvoTro.DateControl
    Friend WithEvents LblLang As System.Windows.Forms.Label
    Friend WithEvents cmbLang As System.Windows.Forms.ComboBox
    Friend WithEvents LblDivider As System.Windows.Forms.Label
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents ButtonOk As System.Windows.Forms.Button
    Friend WithEvents lblPrecision As System.Windows.Forms.Label
    Friend WithEvents txtDivider As System.Windows.Forms.MaskedTextBox
    Friend WithEvents txtPrecision As System.Windows.Forms.MaskedTextBox
End Class
