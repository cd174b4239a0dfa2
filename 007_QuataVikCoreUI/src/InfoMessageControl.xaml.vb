' Shows an info icon whose tooltip carries an optional title above a message, hides the icon
' whenever the message is empty, and offers a context-menu item that copies the message to the
' clipboard.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media

Public Class InfoMessageControl

    Public MessageTitle As String
    Private _Message As String

    Private WithEvents CopyMenu As MenuItem

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' MessageTitle is read only in this setter, so set it before Message; VB string comparison
    ''' treats Nothing as equal to "", so a Nothing message also collapses the icon.
    ''' </summary>
    Public Property Message() As String

        Get
            Return _Message
        End Get

        Set(ByVal value As String)
            _Message = value
            If MessageTitle = "" Then
                Icon.ToolTip = value
            Else
                Icon.ToolTip = MessageTitle & vbCrLf & value
            End If
            If _Message = "" Then Icon.Visibility = Windows.Visibility.Collapsed Else Icon.Visibility = Windows.Visibility.Visible
        End Set

    End Property

    Public Property ImageSource() As ImageSource

        Get
            Return Icon.Source
        End Get

        Set(ByVal value As ImageSource)
            Icon.Source = value
        End Set

    End Property

    Private Sub InfoMessageControl_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized
        MessageTitle = ""
        Message = ""
        Icon.Visibility = Windows.Visibility.Collapsed

        Icon.ContextMenu = New System.Windows.Controls.ContextMenu()
        Settings.SetFonts(Icon.ContextMenu)
        CopyMenu = New MenuItem
        CopyMenu.Header = QuataVik.Core.Resources.Copy
        Icon.ContextMenu.Items.Add(CopyMenu)
    End Sub

    Private Sub CopyMenu_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CopyMenu.Click
        ' Copies only the message text, without the title shown in the tooltip.
        CommonEventHandlers.CopyUnicodeTextToClipboard(_Message)
    End Sub
End Class
