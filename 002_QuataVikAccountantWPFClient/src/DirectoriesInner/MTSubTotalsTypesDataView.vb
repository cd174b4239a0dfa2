' Lists subtotal types as code and caption pairs. An optional flag, False by default, is forwarded
' to the provider to choose the rows, while the caption and name stay fixed.
Imports QuataVik.Accountant.BusinessObjects.Common.CommonConst

Namespace DirectoriesInner
	Public Class MTSubTotalsTypesDataView
		Inherits Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.CodeCaptionPairsRow, Core.BusinessObjectsServerBase)

		Public Sub New(Optional ByVal bForQW As Boolean = False)
			MyBase.DataProvider = Main.BOS.Data.GetSubTotalTypesDataProviderInnerDir(bForQW)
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

		Public Overrides ReadOnly Property Name() As String
			Get
				' Returns the same name and caption as AnalyticsSubTotalsTypesDataView and
				' PartnerSubTotalsTypesDataView, so Name alone does not tell these views apart.
				Return "SubTotalsTypes"
			End Get
		End Property
	End Class
End Namespace
