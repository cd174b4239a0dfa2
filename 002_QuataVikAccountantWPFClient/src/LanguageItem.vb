' Holds one language choice: its image, caption and tag.
Imports System.Windows.Media
Friend Class LanguageItem
    Public Property ItemImage() As ImageSource
    Public Property Caption() As String
    Public Property Tag() As String
End Class
