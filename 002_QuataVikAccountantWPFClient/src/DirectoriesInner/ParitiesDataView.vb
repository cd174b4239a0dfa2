' Lists parity options as f-prefixed code and caption pairs. Unlike the baud rate, data bit and
' stop bit views, its description column stays visible and no value-member length is set.
Namespace DirectoriesInner
	Public Class ParitiesDataView
		Inherits QuataVik.Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.fCodefCaptionPairsRow, Core.BusinessObjectsServerBase)

		Public Sub New()
			MyBase.DataProvider = Main.BOS.Data.GetParitiesProviderInnerDir()
			With Columns
				Dim col As Core.UI.DataViewColumn = .Add("fCode", Core.Resources.Code)
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				' This column is headed with the templates description resource rather than the
				' name resource, and its source becomes the comment member.
				col = .Add("fCaption", BusinessObjects.Resources.Resources.TemplatesDescription)
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return BusinessObjects.Resources.Resources.Parities
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "Parities"
			End Get
		End Property
	End Class
End Namespace
