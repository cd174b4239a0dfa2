' Lists operation types as f-prefixed code and caption pairs from a provider that takes no
' arguments. Both columns are shown.
Namespace DirectoriesInner
	Public Class QWOperationsDataView
		Inherits Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.fCodefCaptionPairsRow, Core.BusinessObjectsServerBase)

		Public Sub New()
			MyBase.DataProvider = Main.BOS.Data.GetQWOperationsDataProviderInnerDir()
			With Columns
				' fCode becomes the value member and fCaption the comment member, in the same
				' binding order the other views use.
				Dim col As Core.UI.DataViewColumn = .Add("fCode", Core.Resources.Code)
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				col = .Add("fCaption", Core.Resources.Name)
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return BusinessObjects.Resources.Resources.QWOperTypes
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "QWOperations"
			End Get
		End Property
	End Class
End Namespace
