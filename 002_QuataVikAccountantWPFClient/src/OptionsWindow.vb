' Builds the backup and system section of the options window once, fills its controls from the
' current core parameters, and wires check handlers that keep the backup choices consistent with
' each other. FillSystemPanel uses bSystemParamsLoaded as a guard, so later calls only reset
' HelpID. The auto-backup checkbox controls the two export checkboxes through CheckHandler and
' controls the interval editor through a binding. The local-folder and Dropbox export checkboxes
' exclude each other through CheckExportToLocalFolder and CheckExportToDropBox. Dropbox connection
' state comes from a token read over a master-database connection.
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl

Partial Public Class OptionsWindow
    Inherits DevExpress.Xpf.Core.DXWindow


    ''' <summary>
    ''' Adds the backup groups, the report query timeout and the ETL checkbox to the BackUp
    ''' container, nesting the local-folder and online groups inside the backup group box.
    ''' </summary>
    Private Sub FillSystemPanel()
        ' HelpID is set on every call, even when the panel was already built, so help follows
        ' whichever panel was opened last.
        HelpID = "Options_System"
        If Not bSystemParamsLoaded Then
            ' Shared two-unit top margin, applied to each text label and its layout item so labels
            ' sit slightly lower than the checkboxes beside them.
            Dim lr As Thickness = New Thickness(0, 2, 0, 0)
            Dim gp As LayoutGroup

            'Առեւտրային գործողությունների պատճեն վերցնել 
            gp = CreateGroup(Orientation.Vertical, QuataVik.Core.Resources.Backups, LayoutGroupView.GroupBox, HorizontalAlignment.Stretch)
            gp.UseLayoutRounding = True
            Dim lgp As LayoutGroup = CreateGroup(Orientation.Horizontal, "", LayoutGroupView.Group, HorizontalAlignment.Stretch)
            ' The auto-backup flag is read once here and sets the starting enabled and read-only
            ' state of every dependent control below; after that, only the handlers change those
            ' states.
            Dim lBackUp As Boolean = Main.BOS.CoreParams.AutoBackUp
            Dim ch As CheckBox = New CheckBox()
            ch.Name = "DoAutoBackup"
            ch.IsChecked = lBackUp
            ch.IsEnabled = Main.BOS.IsAdmin
            ' Checked and Unchecked both go to CheckHandler, so a toggle in either direction
            ' updates the export checkboxes. IsChecked is assigned before the handlers are
            ' attached, so no handler runs during construction, before CE_ExportToDropBox and
            ' CE_ExportToLocalFolder exist.
            AddHandler ch.Checked, AddressOf CheckHandler
            AddHandler ch.Unchecked, AddressOf CheckHandler

            Dim lay As LayoutItemWithRequired = New LayoutItemWithRequired()
            lay.Content = ch
            lay.HorizontalAlignment = HorizontalAlignment.Left
            lgp.Children.Add(lay)

            Dim txb As TextBlock = New TextBlock()
            txb.Text = QuataVik.Core.Resources.OptionAutoBackUp.Trim
            txb.Margin = lr
            lay = New LayoutItemWithRequired()
            lay.Content = txb
            lay.Margin = lr
            lay.HorizontalAlignment = HorizontalAlignment.Left
            lgp.Children.Add(lay)

            Dim sp As New SpinEdit()
            sp.IsFloatValue = False
            ' Whole-number interval limited to 1 through 99.
            sp.MinValue = 1
            sp.MaxValue = 99
            sp.Value = CDec(Main.BOS.CoreParams.AutoBackUpInterval)
            sp.Name = "sp_BackUpInterval"
            ' Non-admins get a read-only editor, while its enabled state is bound separately to
            ' the auto-backup checkbox.
            sp.IsReadOnly = Not Main.BOS.IsAdmin
            ' The binding makes the spin editor's IsEnabled follow the auto-backup checkbox live,
            ' with no handler involved.
            Dim fb As Binding = New Binding("IsChecked")
            fb.Source = ch
            sp.SetBinding(UIElement.IsEnabledProperty, fb)
            lay = New LayoutItemWithRequired()
            lay.Content = sp
            ' NaN width lets the layout item size itself to the spin editor.
            lay.Width = Double.NaN
            lay.HorizontalAlignment = HorizontalAlignment.Left
            lgp.Children.Add(lay)

            txb = New TextBlock()
            txb.Text = QuataVik.Core.Resources.OptionAutoBackUpDay
            txb.Margin = lr
            lay = New LayoutItemWithRequired()
            lay.Content = txb
            lay.Margin = lr
            lay.HorizontalAlignment = HorizontalAlignment.Left
            lgp.Children.Add(lay)
            gp.Children.Add(lgp)

            'զեկույցների արտահանման տեղային պանակը
            Dim gp0 As LayoutGroup = CreateGroup(Orientation.Vertical, QuataVik.Core.Resources.LocalBackups, LayoutGroupView.GroupBox, HorizontalAlignment.Stretch)
            gp0.UseLayoutRounding = True
            Dim lgp0 As LayoutGroup = CreateGroup(Orientation.Horizontal, "", LayoutGroupView.Group, HorizontalAlignment.Left)

            ' Kept in a field because CheckExportToLocalFolder toggles its read-only state later.
            TE_LocalBackupPath = New TextEditExt
            With TE_LocalBackupPath
                .Width = 400
                .Padding = New Thickness(0, 0, 0, 0)
                .Margin = New Thickness(0, 0, 0, 0)
                .Text = Main.BOS.CoreParams.LocalBackUpPath
                .HorizontalAlignment = HorizontalAlignment.Stretch
                ' Read-only unless the user is an admin and auto backup is on; the check at 114
                ' can lock it further.
                .IsReadOnly = (Not Main.BOS.IsAdmin) OrElse Not lBackUp
            End With

            lay = New LayoutItemWithRequired()
            lay.Content = TE_LocalBackupPath
            lgp0.Children.Add(lay)

            BtnBackUpPathBrowse = New System.Windows.Controls.Button
            With BtnBackUpPathBrowse
                ' The negative left margin pulls the browse button 20 units back toward the path
                ' editor's item.
                .Margin = New Thickness(-20, 0, 0, 0)
                .Style = New Style
                .Padding = New Thickness(0, 2, 0, 2)
                .UseLayoutRounding = True
                .HorizontalAlignment = HorizontalAlignment.Left
                .VerticalAlignment = VerticalAlignment.Center
                .Width = 30
                .Content = "..."
                ' Equivalent to IsAdmin AndAlso lBackUp; the same pattern is used for both export
                ' checkboxes.
                .IsEnabled = If(Not Main.BOS.IsAdmin, False, lBackUp)
            End With
            lgp0.Children.Add(BtnBackUpPathBrowse)

            lgp = CreateGroup(Orientation.Horizontal, "", LayoutGroupView.Group, HorizontalAlignment.Stretch)
            CE_ExportToLocalFolder = New CheckBox
            CE_ExportToLocalFolder.Name = "ExportToLocalFolder"
            CE_ExportToLocalFolder.IsChecked = Main.BOS.CoreParams.LocalBackUp
            CE_ExportToLocalFolder.IsEnabled = If(Not Main.BOS.IsAdmin, False, lBackUp)
            AddHandler CE_ExportToLocalFolder.Checked, AddressOf CheckExportToLocalFolder
            AddHandler CE_ExportToLocalFolder.Unchecked, AddressOf CheckExportToLocalFolder
            ' When local export starts unchecked, the path editor and browse button are locked
            ' even for admins. For example, with admin, auto backup on and local export off, the
            ' path is read-only and browse is disabled.
            If Not CE_ExportToLocalFolder.IsChecked Then
                TE_LocalBackupPath.IsReadOnly = True
                BtnBackUpPathBrowse.IsEnabled = False
            End If

            lay = New LayoutItemWithRequired()
            lay.Content = CE_ExportToLocalFolder
            lay.HorizontalAlignment = HorizontalAlignment.Left
            lgp.Children.Add(lay)

            txb = New TextBlock()
            txb.Text = QuataVik.Core.Resources.OptionLocalBackUpExportPath
            txb.Margin = lr
            lay = New LayoutItemWithRequired()
            lay.Content = txb
            lay.Margin = lr
            lay.HorizontalAlignment = HorizontalAlignment.Left
            lgp.Children.Add(lay)
            gp0.Children.Add(lgp)
            ' The checkbox row is added first, then the path row, so the checkbox appears above
            ' the path editor.
            gp0.Children.Add(lgp0)
            gp.Children.Add(gp0)

            'On-Line Backup
            Dim gp2 As LayoutGroup = CreateGroup(Orientation.Vertical, QuataVik.Core.Resources.OnlineBackups, LayoutGroupView.GroupBox, HorizontalAlignment.Stretch)
            gp2.UseLayoutRounding = True
            lgp0 = CreateGroup(Orientation.Horizontal, "", LayoutGroupView.Group, HorizontalAlignment.Stretch)
            Dim lgp2 = CreateGroup(Orientation.Horizontal, "", LayoutGroupView.Group, HorizontalAlignment.Stretch)

            BtnConnectDisConnect = New System.Windows.Controls.Button
            With BtnConnectDisConnect
                .UseLayoutRounding = True
                .VerticalAlignment = VerticalAlignment.Center
                .Width = 250
            End With
            ' The user name is passed into Token and shown in the label only when a token is
            ' found.
            Dim lUserName As String = ""
            Dim ta As String
            ' The Using block disposes the master-database connection as soon as the token lookup
            ' finishes.
            Using conn As SqlConnection = Main.BOS.ConnectionManager.CreateSQLMasterDBConnection
                ta = (New TokensManager(conn)).Token(TokenTypeEnum.DropBox, lUserName)
            End Using
            ' A missing, empty or whitespace-only Dropbox token counts as disconnected; the button
            ' text and bConnectedToDropBox both follow that result.
            If String.IsNullOrWhiteSpace(ta) Then
                BtnConnectDisConnect.Content = QuataVik.Core.Resources.ConnectToDropbox
                bConnectedToDropBox = False
            Else
                BtnConnectDisConnect.Content = QuataVik.Core.Resources.DisConnectFromDropbox
                bConnectedToDropBox = True
            End If
            lgp0.Children.Add(BtnConnectDisConnect)

            lblDropboxUser = New TextBlock()
            If bConnectedToDropBox Then
                lblDropboxUser.Text = String.Format(QuataVik.Core.Resources.DropboxUser.Trim, lUserName)
            Else
                lblDropboxUser.Text = ""
            End If
            lblDropboxUser.Margin = lr

            lay = New LayoutItemWithRequired()
            lay.Content = lblDropboxUser
            lay.Margin = lr
            lay.HorizontalAlignment = HorizontalAlignment.Left
            lgp0.Children.Add(lay)

            lgp = CreateGroup(Orientation.Horizontal, "", LayoutGroupView.Group, HorizontalAlignment.Stretch)
            Dim lExportToDropbox As Boolean = Main.BOS.CoreParams.OnlineBackUp
            CE_ExportToDropBox = New CheckBox
            CE_ExportToDropBox.Name = "ExportToDropBox"
            CE_ExportToDropBox.IsChecked = lExportToDropbox
            CE_ExportToDropBox.IsEnabled = If(Not Main.BOS.IsAdmin, False, lBackUp)
            AddHandler CE_ExportToDropBox.Checked, AddressOf CheckExportToDropBox
            AddHandler CE_ExportToDropBox.Unchecked, AddressOf CheckExportToDropBox

            lay = New LayoutItemWithRequired()
            lay.Content = CE_ExportToDropBox
            lay.HorizontalAlignment = HorizontalAlignment.Left
            lgp.Children.Add(lay)

            txb = New TextBlock()
            txb.Text = QuataVik.Core.Resources.OptionOnlineBackUpExportDropbox
            txb.Margin = lr
            lay = New LayoutItemWithRequired()
            lay.Content = txb
            lay.Margin = lr
            lay.HorizontalAlignment = HorizontalAlignment.Left
            lgp.Children.Add(lay)

            ' The online group shows the empty lgp2, then the export checkbox row, then the
            ' connect button and user label row.
            gp2.Children.Add(lgp2)
            gp2.Children.Add(lgp)
            gp2.Children.Add(lgp0)

            gp.Children.Add(gp2)
            BackUp.Children.Add(gp)

            'Հաշվետվության գործարկման խորհրդային սահմանափակումը'
            Dim sQueryTimeout As New PopupCalcEditExt

            sQueryTimeout = New PopupCalcEditExt
            sQueryTimeout.Name = "QueryTimeout"
            ' The timeout accepts whole numbers only: precision 0, the ###0 mask and a maximum of
            ' five characters.
            sQueryTimeout.Value = Main.BOS.ReportQueryTimeout
            sQueryTimeout.MaxLength = 5
            sQueryTimeout.Precision = 0
            sQueryTimeout.Mask = "###0"
            sQueryTimeout.Width = 70
            lay = New LayoutItemWithRequired()

            lay.Label = QuataVik.Core.Resources.RepQueryTimeOut
            lay.HorizontalAlignment = HorizontalAlignment.Left
            lay.Content = sQueryTimeout
            BackUp.Children.Add(lay)

            'Տվյոալների բազայի մասնակցությունը ETLում
            Dim CE_DBParticipateInETL As New CheckBox
            ' This checkbox has no handler; it only shows Params.DBParticipateInETL and can be
            ' edited only by admins.
            CE_DBParticipateInETL.Name = "DBParticipateInETL"
            CE_DBParticipateInETL.IsChecked = Main.BOS.Params.DBParticipateInETL
            CE_DBParticipateInETL.IsEnabled = Main.BOS.IsAdmin

            lay = New LayoutItemWithRequired()
            lay.Label = QuataVik.Core.Resources.DBParticipateInETL
            lay.HorizontalAlignment = HorizontalAlignment.Left
            lay.Content = CE_DBParticipateInETL
            BackUp.Children.Add(lay)

            ' The flag is set only after every control has been added, so later calls skip the
            ' build.
            bSystemParamsLoaded = True
        End If
    End Sub

    ''' <summary>
    ''' Applies the auto-backup state to both export checkboxes. Unchecking also clears both of
    ''' them, which fires their own Unchecked handlers. For example, turning auto backup off with
    ''' local export checked clears local export, and CheckExportToLocalFolder then makes the path
    ''' read-only and disables browse.
    ''' </summary>
    Private Sub CheckHandler(sender As Object, e As RoutedEventArgs)
        Dim lChecked As Boolean = CType(sender, CheckBox).IsChecked.Value
        Me.CE_ExportToDropBox.IsEnabled = lChecked
        Me.CE_ExportToLocalFolder.IsEnabled = lChecked
        If Not lChecked Then
            Me.CE_ExportToDropBox.IsChecked = False
            Me.CE_ExportToLocalFolder.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' Unlocks the path editor and browse button only while local export is checked. Checking it
    ''' clears Dropbox export, so at most one export target stays selected.
    ''' </summary>
    Private Sub CheckExportToLocalFolder(sender As Object, e As RoutedEventArgs)
        Dim lChecked As Boolean = CE_ExportToLocalFolder.IsChecked.Value
        TE_LocalBackupPath.IsReadOnly = Not lChecked
        BtnBackUpPathBrowse.IsEnabled = lChecked
        ' The Dropbox uncheck that follows calls CheckExportToDropBox, which does nothing when
        ' unchecked, so the chain stops there.
        If lChecked Then CE_ExportToDropBox.IsChecked = False
    End Sub

    ''' <summary>
    ''' Checking Dropbox export clears local export. That clear runs CheckExportToLocalFolder, which
    ''' locks the path controls and leaves Dropbox alone because its own box is now unchecked.
    ''' </summary>
    Private Sub CheckExportToDropBox(sender As Object, e As RoutedEventArgs)
        If CE_ExportToDropBox.IsChecked.Value Then CE_ExportToLocalFolder.IsChecked = False
    End Sub

End Class
