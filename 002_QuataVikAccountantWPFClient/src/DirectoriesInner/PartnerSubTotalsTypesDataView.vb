' Lists partner subtotal types as code and caption pairs from a provider that takes no arguments.
' Both columns are visible.
Namespace DirectoriesInner
	Public Class PartnerSubTotalsTypesDataView
		Inherits Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.CodeCaptionPairsRow, Core.BusinessObjectsServerBase)

		Public Sub New()
			MyBase.DataProvider = Main.BOS.Data.GetPartnerSubTotalTypesDataProviderInnerDir()
			With Columns
				Dim col As Core.UI.DataViewColumn = .Add("Code", Core.Resources.Code)
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				col = .Add("Caption", Core.Resources.Name)
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Core.Resources.ShowSubTotals
		End Function

		''' <summary>
		''' Same name and caption as the analytics and material subtotal views; only the data
		''' provider differs.
		''' </summary>
		Public Overrides ReadOnly Property Name() As String
			Get
				Return "SubTotalsTypes"
			End Get
		End Property
	End Class
End Namespace
