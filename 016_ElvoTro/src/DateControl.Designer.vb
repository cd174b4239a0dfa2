<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DateControl
    Inherits System.Windows.Forms.UserControl

    'Control overrides dispose to clean up the component list.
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
        Me.MTextBox = New System.Windows.Forms.MaskedTextBox()
        Me.dtpDate = New System.Windows.Forms.DateTimePicker()
        Me.SuspendLayout()
        '
        'MTextBox
        '
        Me.MTextBox.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MTextBox.InsertKeyMode = System.Windows.Forms.InsertKeyMode.Overwrite
        Me.MTextBox.Location = New System.Drawing.Point(0, 3)
        Me.MTextBox.Margin = New System.Windows.Forms.Padding(0)
        Me.MTextBox.Mask = "00/00/0000"
        Me.MTextBox.Name = "MTextBox"
        Me.MTextBox.PromptChar = Global.Microsoft.VisualBasic.ChrW(32)
        Me.MTextBox.Size = New System.Drawing.Size(64, 23)
        Me.MTextBox.TabIndex = 0
        '
        'dtpDate
        '
        Me.dtpDate.CalendarFont = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpDate.CustomFormat = ""
        Me.dtpDate.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpDate.Format = System.Windows.Forms.DateTimePickerFormat.[Time]
        Me.dtpDate.Location = New System.Drawing.Point(64, 3)
        Me.dtpDate.Margin = New System.Windows.Forms.Padding(0)
        Me.dtpDate.Name = "dtpDate"
        Me.dtpDate.Size = New System.Drawing.Size(17, 23)
        Me.dtpDate.TabIndex = 1
        Me.dtpDate.TabStop = False
        '
        'DateControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.dtpDate)
        Me.Controls.Add(Me.MTextBox)
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "DateControl"
        Me.Size = New System.Drawing.Size(86, 27)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents dtpDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents MTextBox As System.Windows.Forms.MaskedTextBox

End Class
