' Shows an exception to the user: the constructor sets captions from resources, picks an owner
' window, builds a detailed report text through GetMessage and, for the application's own
' exception types, chooses the icon, the sound and whether the details can be seen. GetMessage
' gathers machine name, time and user identity through two guarded helpers and hands them to the
' Enterprise Library ExceptionFormatter. The report text in TextBoxDetails is the state the
' buttons share: Save writes it to a file and Send puts it into a mail link. Ctrl+F4 closes the
' window.
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Principal
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports Microsoft.Practices.EnterpriseLibrary.Logging
Imports Microsoft.Win32
Imports System.Windows.Controls

Public Class ErrorWindow
    Inherits DXWindow

    ''' <summary>
    ''' isShowDetails is read only in the ASException branch; every other exception type ignores it.
    ''' </summary>
    Public Sub New(ByVal ex As Exception, Optional ByVal isShowDetails As Boolean = False)
        MyBase.New()
        ' This call is required by the designer.
        InitializeComponent()
        Me.Title = Core.Resources.ErrorWord
        Me.MsgTextBlock.Text = ex.Message
        Me.DetailsExpander.Header = Core.Resources.Details
        LabelSave.Content = Core.Resources.Save
        LabelSend.Content = Core.Resources.Send
        LabelOk.Content = "Ok"
        ' Add any initialization after the InitializeComponent() call.
        Dim ownerWindow As Window = CalcOwner()
        ' CalcOwner can return Nothing when there is no application, the call is off the UI thread
        ' or no window exists. The check also stops the window from owning itself, which WPF
        ' rejects. Fonts are applied only when an owner was set.
        If Not ownerWindow Is Nothing AndAlso Not ownerWindow Is Me Then
            Me.Owner = ownerWindow
            Settings.SetFonts(Me)
        End If

        ' The report is built for every exception, even when the details area is hidden later,
        ' because Save and Send read this text.
        Me.TextBoxDetails.Text = GetMessage(ex)
        ' Exclamation stays the sound for plain exceptions and DocumentPreviewException; the
        ' branches below replace it only when an icon case matches.
        Dim sound As System.Media.SystemSound = System.Media.SystemSounds.Exclamation
        If TypeOf ex Is ASException Then
            If Not isShowDetails Then
                Me.DetailsExpander.Visibility = Visibility.Collapsed
                SaveButton.Visibility = Visibility.Collapsed
                SendButton.Visibility = Visibility.Collapsed
            End If
            Dim aex As ASException = CType(ex, ASException)
            ' choose sound and icon based on the severity
            Dim imageName As String = String.Empty
            Select Case aex.Icon
                Case DevExpress.Xpf.Core.DXMessageBoxImage.Error
                    sound = System.Media.SystemSounds.Hand
                    imageName = "error_48.png"
                Case DevExpress.Xpf.Core.DXMessageBoxImage.Question
                    sound = System.Media.SystemSounds.Question
                    imageName = "question_48.png"
                Case DevExpress.Xpf.Core.DXMessageBoxImage.Warning
                    sound = System.Media.SystemSounds.Exclamation
                    imageName = "warning_48.png"
                Case DevExpress.Xpf.Core.DXMessageBoxImage.Information
                    sound = System.Media.SystemSounds.Asterisk
                    imageName = "information_48.png"
            End Select
            ' A zero Icon matches no case above and leaves imageName empty, so the error image is
            ' used instead and the sound stays Exclamation.
            If aex.Icon > 0 Then
                ImageIcon.Source = Settings.GetImage(imageName, False, "")
            Else
                ImageIcon.Source = Settings.GetImage("error_48.png", False, "")
            End If
        ElseIf TypeOf ex Is DocumentPreviewException Then
            Me.DetailsExpander.Visibility = Visibility.Collapsed
            SaveButton.Visibility = Visibility.Collapsed
            SendButton.Visibility = Visibility.Collapsed
        ElseIf TypeOf ex Is CancelDataPoviderException Then
            ' Works like the ASException branch, except that the exception's own
            ' IsDetailsExpanderVisible flag decides visibility instead of isShowDetails.
            Dim cdpex As CancelDataPoviderException = DirectCast(ex, CancelDataPoviderException)
            If Not cdpex.IsDetailsExpanderVisible Then
                Me.DetailsExpander.Visibility = Visibility.Collapsed
                SaveButton.Visibility = Visibility.Collapsed
                SendButton.Visibility = Visibility.Collapsed
            End If

            Dim imageName As String = String.Empty
            Select Case cdpex.Icon
                Case DXMessageBoxImage.Error
                    sound = System.Media.SystemSounds.Hand
                    imageName = "error_48.png"
                Case DXMessageBoxImage.Question
                    sound = System.Media.SystemSounds.Question
                    imageName = "question_48.png"
                Case DXMessageBoxImage.Warning
                    sound = System.Media.SystemSounds.Exclamation
                    imageName = "warning_48.png"
                Case DXMessageBoxImage.Information
                    sound = System.Media.SystemSounds.Asterisk
                    imageName = "information_48.png"
            End Select
            If cdpex.Icon > 0 Then
                ImageIcon.Source = Settings.GetImage(imageName, False, "")
            Else
                ImageIcon.Source = Settings.GetImage("error_48.png", False, "")
            End If

        End If

        ImageOK.Source = Settings.GetImage("accept_16.png", False, "")
        ImageSave.Source = Settings.GetImage("save_16.png", False, "")
        ImageSend.Source = Settings.GetImage("send_mail_16.png", False, "")

        ' A failure to play the sound is swallowed, so reporting one error never raises another.
        If Not sound Is Nothing Then
            Try
                sound.Play()
            Catch ex1 As Exception
                ' don;t throw any new error 
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Scans all application windows and keeps the last active one; if none is active, the first
    ''' window is used. Off the dispatcher thread, or without an Application, it returns Nothing.
    ''' </summary>
    Private Shared Function CalcOwner() As Window
        Dim result As Window = Nothing

        If Not Application.Current Is Nothing AndAlso Application.Current.Dispatcher.CheckAccess() Then
            For Each wnd As Window In Application.Current.Windows
                If wnd.IsActive Then
                    result = wnd
                End If
            Next
            If result Is Nothing AndAlso Application.Current.Windows.Count > 0 Then
                result = Application.Current.Windows(0)
            End If
        End If

        Return result
    End Function

    Private Shared Function GetMessage(ByVal ex As Exception) As String
        Dim result As String
        Dim strHeader As String = ex.Message
        Dim additionalInfo As New Collections.Specialized.NameValueCollection
        ' Each key is a label and each value repeats it, so the formatted report reads, for
        ' example, "MachineName: " followed by the name.
        additionalInfo.Add("HEADER", strHeader)

        additionalInfo.Add("MachineName:", "MachineName: " & GetMachineName())
        additionalInfo.Add("TimeStamp:", "TimeStamp: " & DateTime.Now.ToString())
        additionalInfo.Add("WindowsIdentity:", "WindowsIdentity: " & GetWindowsIdentity())

        ' The collected entries go in as extra information and an empty string as the second
        ' argument; the formatter renders the exception's details together with them.
        Dim formatter As ExceptionFormatter = New ExceptionFormatter(additionalInfo, String.Empty)
        result = formatter.GetMessage(ex)


        Return result

    End Function

    Private Shared Function GetMachineName() As String
        Dim result As String
        ' If reading the machine name is denied with a SecurityException, the text "Permission
        ' Denied" is used, so building the report does not fail; GetWindowsIdentity does the same
        ' for the user name.
        Try
            result = Environment.MachineName
        Catch secEx As Security.SecurityException
            result = "Permission Denied"
        End Try
        Return result
    End Function

    Private Shared Function GetWindowsIdentity() As String
        Dim result As String
        Try
            result = WindowsIdentity.GetCurrent().Name
        Catch secEx As Security.SecurityException
            result = "Permission Denied"
        End Try
        Return result
    End Function

    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SaveButton.Click
        Try
            ' The default file name is "Error_" plus month and day, an underscore, then hour and
            ' minute in 24-hour form.
            Dim browser As New SaveFileDialog() With {.FileName = "Error_" & Format(DateTime.Now, "MMdd_HHmm"), .DefaultExt = ".text", .Filter = "Text documents (.txt)|*.txt"}

            ' ShowDialog returns a nullable Boolean, so only an explicit True writes the file;
            ' cancelling writes nothing. Any failure while writing is swallowed.
            If browser.ShowDialog() = True Then
                File.WriteAllText(browser.FileName, TextBoxDetails.Text)
            End If
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    Private Sub SendButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SendButton.Click
        Try
            Dim supportEmail As String

            ' The recipient address depends only on the localization setting.
            If SettingsHelper.Localization = Localizations.Armenia Then
                supportEmail = "support@regional-vendor.example"
            Else
                supportEmail = "support@international-vendor.example"
            End If
            Dim subject As String = "Exception description"
            Dim body As String = TextBoxDetails.Text

            ' Line feeds become %0A so the report keeps its line breaks inside the mailto URI; all
            ' other characters are passed as they are.
            body = body.Replace(vbLf, "%0A")

            ' Process.Start with a mailto URI passes it to the system's default mail handler.
            System.Diagnostics.Process.Start(String.Format("mailto:{0}?subject={1}&body={2}", supportEmail, subject, body))
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    Private Sub ErrorWindow_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown

        ' Modifiers is compared for equality, so Ctrl+F4 closes the window only with no other
        ' modifier held. Setting Handled stops the key from being routed further.
        If (e.Key = Input.Key.F4) AndAlso (Input.Keyboard.Modifiers = Input.ModifierKeys.Control) Then
            e.Handled = True
            Me.Close()
        End If
    End Sub
End Class
