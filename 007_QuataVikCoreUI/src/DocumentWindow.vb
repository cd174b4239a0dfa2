' Adapts PODocumentWindow to PersistableObject documents, adding overloads that take a
' DocumentExtension but ignore it and call the parameterless base routines.
Imports QuataVik.Core.UI.DirectoriesInner

Partial Public MustInherit Class DocumentWindow
	Inherits PODocumentWindow(Of PersistableObject)

	Protected Sub New()
		MyBase.New()
	End Sub

	Protected Overloads Sub LoadDataToExtensionControls(extension As DocumentExtension)
		LoadDataToExtensionControls()
	End Sub


	Protected Overloads Sub FillExtension(extension As DocumentExtension)
		FillExtension()
	End Sub

End Class
