' Tree-list node image selector base that turns a resource URI into an image through
' Settings.GetImage, with an optional cache shared by every instance and subclass.
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.TreeList
Imports System.Windows.Media
Imports System.Windows

Public MustInherit Class TreeImageSelectorBase
	Inherits TreeListNodeImageSelector

	Protected ReadOnly cacheImages As Boolean
	Protected ReadOnly imageFieldName As String
	Protected Shared imageCache As New Dictionary(Of String, ImageSource)

	Public Sub New(imageFieldName As String, Optional cacheImages As Boolean = True)
		Me.cacheImages = cacheImages
		Me.imageFieldName = imageFieldName
	End Sub

	''' <summary>
	''' Always Nothing here; subclasses override it and can use GetImageByResourceURI.
	''' </summary>
	Public Overrides Function [Select](rowData As TreeListRowData) As ImageSource
		Return Nothing
	End Function

	Protected Overridable Function GetImageByResourceURI(resourceURI As String) As ImageSource
		If String.IsNullOrWhiteSpace(resourceURI) Then Return Nothing
		resourceURI = resourceURI.Trim

		If Not cacheImages Then Return Settings.GetImage(resourceURI, False, "")

		' Keys are trimmed URIs, so " a " and "a" share one entry; images that load as Nothing are
		' never cached and are requested again on each call.
		If imageCache.ContainsKey(resourceURI) Then
			Return imageCache(resourceURI)
		Else
			Dim img As ImageSource = Settings.GetImage(resourceURI, False, "")
			If img Is Nothing Then
				Return Nothing
			Else
				imageCache.Add(resourceURI, img)
				Return img
			End If
		End If
	End Function
End Class
