<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class LoginForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.LblLogin = New System.Windows.Forms.Label()
        Me.TBLogin = New System.Windows.Forms.TextBox()
        Me.LblPassword = New System.Windows.Forms.Label()
        Me.TBPassword = New System.Windows.Forms.TextBox()
        Me.LblDatabase = New System.Windows.Forms.Label()
        Me.DBList = New System.Windows.Forms.ComboBox()
        Me.ButtonOk = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LblLogin
        '
        Me.LblLogin.AutoSize = True
        Me.LblLogin.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblLogin.Location = New System.Drawing.Point(12, 12)
        Me.LblLogin.Name = "LblLogin"
        Me.LblLogin.Size = New System.Drawing.Size(38, 16)
        Me.LblLogin.TabIndex = 0
        Me.LblLogin.Text = "Login"
        '
        'TBLogin
        '
        Me.TBLogin.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.TBLogin.Location = New System.Drawing.Point(153, 12)
        Me.TBLogin.Name = "TBLogin"
        Me.TBLogin.Size = New System.Drawing.Size(214, 23)
        Me.TBLogin.TabIndex = 1
        '
        'LblPassword
        '
        Me.LblPassword.AutoSize = True
        Me.LblPassword.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.LblPassword.Location = New System.Drawing.Point(12, 47)
        Me.LblPassword.Name = "LblPassword"
        Me.LblPassword.Size = New System.Drawing.Size(63, 16)
        Me.LblPassword.TabIndex = 2
        Me.LblPassword.Text = "Password"
        '
        'TBPassword
        '
        Me.TBPassword.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.TBPassword.Location = New System.Drawing.Point(153, 44)
        Me.TBPassword.Name = "TBPassword"
        Me.TBPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TBPassword.Size = New System.Drawing.Size(214, 23)
        Me.TBPassword.TabIndex = 3
        '
        'LblDatabase
        '
        Me.LblDatabase.AutoSize = True
        Me.LblDatabase.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.LblDatabase.Location = New System.Drawing.Point(12, 87)
        Me.LblDatabase.Name = "LblDatabase"
        Me.LblDatabase.Size = New System.Drawing.Size(61, 16)
        Me.LblDatabase.TabIndex = 4
        Me.LblDatabase.Text = "Database"
        '
        'DBList
        '
        Me.DBList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DBList.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.DBList.FormattingEnabled = True
        Me.DBList.Location = New System.Drawing.Point(153, 79)
        Me.DBList.MaxDropDownItems = 5
        Me.DBList.Name = "DBList"
        Me.DBList.Size = New System.Drawing.Size(214, 24)
        Me.DBList.TabIndex = 5
        '
        'ButtonOk
        '
        Me.ButtonOk.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.ButtonOk.Location = New System.Drawing.Point(44, 119)
        Me.ButtonOk.Name = "ButtonOk"
        Me.ButtonOk.Size = New System.Drawing.Size(117, 27)
        Me.ButtonOk.TabIndex = 6
        Me.ButtonOk.Text = "OK"
        Me.ButtonOk.UseVisualStyleBackColor = True
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Font = New System.Drawing.Font("Tahoma", 9.75!)
        Me.ButtonCancel.Location = New System.Drawing.Point(187, 121)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(114, 25)
        Me.ButtonCancel.TabIndex = 7
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'LoginForm
        '
        Me.AcceptButton = Me.ButtonOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(379, 156)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOk)
        Me.Controls.Add(Me.DBList)
        Me.Controls.Add(Me.LblDatabase)
        Me.Controls.Add(Me.TBPassword)
        Me.Controls.Add(Me.LblPassword)
        Me.Controls.Add(Me.TBLogin)
        Me.Controls.Add(Me.LblLogin)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LoginForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "LoginForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LblLogin As System.Windows.Forms.Label
    Friend WithEvents TBLogin As System.Windows.Forms.TextBox
    Friend WithEvents LblPassword As System.Windows.Forms.Label
    Friend WithEvents TBPassword As System.Windows.Forms.TextBox
    Friend WithEvents LblDatabase As System.Windows.Forms.Label
    Friend WithEvents DBList As System.Windows.Forms.ComboBox
    Friend WithEvents ButtonOk As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
End Class
