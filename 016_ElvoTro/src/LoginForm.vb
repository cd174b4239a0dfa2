' Runs the login dialog. On load it sets localized captions and creates the shared BOS server
' object for gServername. It fills the database combo from that server's available databases and
' preselects the database and user name saved in the registry. The OK button or Ctrl+Enter calls
' Login. Login ends any open session, works out the server for the chosen database, authenticates,
' sets DialogResult to OK and saves the login, database and server back to the registry.
' gServername must be set before the form loads. The module-level BOS is replaced here.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports Microsoft.Win32
Public Class LoginForm

#Region " Private Variables "

    ''' <summary>
    ''' Holds the entries bound to DBList, so a combo index maps straight to an entry in this list.
    ''' </summary>
    Private DBSourcreList As List(Of ConnectionManagment.AvailableDatabase)

#End Region

#Region " Form events "

    Private Sub LoginForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If IsWindowsXP() Then
            Text = "Login"
        Else
            Text = QuataVik.Core.Resources.Login
        End If

        ButtonOk.Text = QuataVik.Core.Resources.Ok
        ButtonCancel.Text = QuataVik.Core.Resources.Cancel

        LblLogin.Text = QuataVik.Core.Resources.UserName
        LblPassword.Text = QuataVik.Core.Resources.Password
        LblDatabase.Text = QuataVik.Core.Resources.Database
        BOS = New BusinessObjectsServer(gServername)
        DBSourcreList = BOS.GetAvailableDatabases(False)
        DBList.DataSource = DBSourcreList
        ' On XP the combo shows the plain Name; on other systems it shows the ComboView property.
        DBList.DisplayMember = If(IsWindowsXP(), "Name", "ComboView")

        Dim LastDb As String = ""
        Dim reggistryKey As Microsoft.Win32.RegistryKey
        ' The key is opened read-only here; Login reopens it writable to save the values.
        reggistryKey = Registry.CurrentUser.OpenSubKey(SettingsHelper.ExcelAddInRegistryKey)
        Try
            LastDb = CStr(reggistryKey.GetValue("LastDb"))
            TBLogin.Text = CType(reggistryKey.GetValue("LastLogin"), String)
        Finally
            If Not IsNothing(reggistryKey) Then
                reggistryKey.Close()
            End If
        End Try

        Dim DBCollection As New List(Of String)

        ' Stays 0 when LastDb is empty or matches nothing, so the first database is selected by
        ' default. If several entries share the name, the last one wins.
        Dim i As Integer = 0
        For x As Integer = 0 To DBSourcreList.Count - 1
            Dim DB As ConnectionManagment.AvailableDatabase
            DB = DBSourcreList(x)
            If LastDb = DB.Name Then
                i = x
            End If
        Next

        DBList.SelectedIndex = i
        ' Focus goes to the password because the login and database are usually prefilled.
        TBPassword.Focus()
    End Sub
#End Region

#Region " Button Click "

    Private Sub ButtonOk_Click(sender As Object, e As EventArgs) Handles ButtonOk.Click
        Login()
    End Sub

    Private Sub DBList_KeyDown(sender As Object, e As KeyEventArgs) Handles DBList.KeyDown
        If e.KeyCode = Keys.PageDown Then
            DBList.DroppedDown = True
        End If
    End Sub

#End Region

    Private Sub LoginForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Only Ctrl+Enter triggers a login; plain Enter is left to the controls.
        If e.Control And e.KeyCode = Keys.Enter Then
            Login()
            e.Handled = True
        End If
    End Sub

    Private Sub Login()
        Try
            Dim DBName As String
            '-------------------------------------
            If BOS.IsLoggedIn Then
                ' Logs out of the shared BOS first, so a repeated login does not keep the previous
                ' session.
                BOS.Logout()
            End If
            '-------------------------------------
            DBName = DBSourcreList(DBList.SelectedIndex).Name
            Dim ServerName As String
            ServerName = ""
            Dim availableServerNames = From row In DBSourcreList _
                    Where row.Name = DBName
                    Select rowServerName = row.ServerName
            ' The server comes from the selected entry. If that is blank, the master SQL server of
            ' BOS is used, as for a database with no ServerName of its own.
            If availableServerNames.Count > 0 Then
                ServerName = DBSourcreList(DBList.SelectedIndex).ServerName
            End If
            If String.IsNullOrWhiteSpace(ServerName) Then
                ServerName = BOS.MasterSQLServer
            End If
            ' The login and password are trimmed before authentication, while the untrimmed login
            ' text is what gets saved to the registry.
            BOS.Authenticate(ServerName, Trim(TBLogin.Text), DBName, Trim(TBPassword.Text), True)
            BOS.CS.StoreOperationContext("MS Excel Accountant Addin", "")

            DialogResult = DialogResult.OK

            Dim RegistryKey As RegistryKey = Registry.CurrentUser.OpenSubKey(SettingsHelper.ExcelAddInRegistryKey, True)
            RegistryKey.SetValue("LastLogin", TBLogin.Text)
            RegistryKey.SetValue("LastDb", DBName)
            RegistryKey.SetValue("ServerName", gServername)
            RegistryKey.Close()
        Catch ex As Exception
            ' Every exception in the block, including registry failures, is reported as an
            ' incorrect password.
            MsgBox(QuataVik.Core.Resources.PasswordIsIncorrect)
        End Try
    End Sub
End Class
