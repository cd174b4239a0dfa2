' Lists price list types as code and caption pairs. An optional flag given at construction is
' forwarded to the provider and leaves the caption and name unchanged.
Namespace DirectoriesInner

	Public Class PriceListTypesDataView
		Inherits Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.CodeCaptionPairsRow, Core.BusinessObjectsServerBase)

		Public Sub New(Optional bForMTMove As Boolean = False)
			' bForMTMove defaults to False, and only the provider sees it.
			MyBase.DataProvider = Main.BOS.Data.GetPriceListTypesDataProviderInnerDir(bForMTMove)
			With Columns
				Dim col As Core.UI.DataViewColumn = .Add("Code", Core.Resources.Code)
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				col = .Add("Caption", Core.Resources.Name)
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Core.Resources.PriceListTypes
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "PriceListTypes"
			End Get
		End Property

	End Class
End Namespace
