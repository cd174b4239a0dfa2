' Lists the minimum-quantity availability check options as code and caption pairs. The second
' column is headed by the type-word resource rather than the name resource that the other views
' use.
Namespace DirectoriesInner
	Public Class AvailabilityMinQtysDataView
		Inherits Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.CodeCaptionPairsRow, Core.BusinessObjectsServerBase)

		Public Sub New()
			MyBase.DataProvider = Main.BOS.Data.GetAvailabilityMinQtysCheckDataProvider()
			With Columns
				' Each column's Source property info is read right after Add, so Code feeds
				' piValueMember and Caption feeds piCommentMember.
				Dim col As Core.UI.DataViewColumn = .Add("Code", Core.Resources.Code)
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				col = .Add("Caption", Core.Resources.TypeWord)
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub
		Public Overrides Function Caption() As String
			Return Core.Resources.MinQtys
		End Function
		Public Overrides ReadOnly Property Name() As String
			Get
				Return "AvailabilityMinQtys"
			End Get
		End Property

	End Class
End Namespace
