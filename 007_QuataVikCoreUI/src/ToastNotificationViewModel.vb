''' <summary>
''' Holds the caption, text and image path shown in a toast notification. The parameterless
''' constructor fills placeholder text and a default update image; the other constructor takes a
''' caption and image and leaves the text empty.
''' </summary>
Public Class ToastNotificationViewModel
    Inherits DevExpress.Mvvm.ViewModelBase

    Public Property Caption As String
    Public Property Text As String
    Public Property Image As String
    Property HistoryItem As HistoryItem

    Public Sub New()
        Caption = "Caption"
        Text = "Text"
        Image = SettingsHelper.CreateCoreImageUri("software_update_available_64.png", "")
    End Sub

    Public Sub New(Caption As String, Image As String)
        Text = ""
        Me.Caption = Caption
        Me.Image = Image
        HistoryItem = Nothing
    End Sub

End Class
