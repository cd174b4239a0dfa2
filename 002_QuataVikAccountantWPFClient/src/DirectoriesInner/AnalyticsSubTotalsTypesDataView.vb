' Presents a lookup list of code and caption pairs for the subtotal types of one analytic. The
' analytic number picks the data provider that supplies the rows. The caption and name it reports
' to the base directory view are fixed.
Namespace DirectoriesInner
	Public Class AnalyticsSubTotalsTypesDataView
		Inherits Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.CodeCaptionPairsRow, Core.BusinessObjectsServerBase)

		Public Sub New(ByVal AnalyticNumber As Short)
			MyBase.DataProvider = Main.BOS.Data.GetAnalyticsSubTotalTypesDataProviderInnerDir(AnalyticNumber)
			With Columns
				' Each Add is followed at once by capturing that column's Source property info.
				' Code therefore feeds piValueMember and Caption feeds piCommentMember, and
				' swapping the two Add blocks would swap value and comment members.
				Dim col As Core.UI.DataViewColumn = .Add("Code", Core.Resources.Code)
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				col = .Add("Caption", Core.Resources.Name)
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Core.Resources.ShowSubTotals
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "SubTotalsTypes"
			End Get
		End Property
	End Class
End Namespace
