' Lists new price formation methods as code and caption pairs from a provider that takes no
' arguments. The caption and name are fixed.
Namespace DirectoriesInner
	Public Class MTRvlNewPriceFormationMethodsDataView
		Inherits Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.CodeCaptionPairsRow, Core.BusinessObjectsServerBase)

		Public Sub New()
			MyBase.DataProvider = Main.BOS.Data.GetMTRvlNewPriceFormationMethodsDataProvider()
			With Columns
				' Code is the value member and Caption the comment member. Neither column is
				' hidden, and the base value-member length is not overridden.
				Dim col As Core.UI.DataViewColumn = .Add("Code", Core.Resources.Code)
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				col = .Add("Caption", Core.Resources.Name)
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return BusinessObjects.Resources.Resources.NewPriceFormationMethods
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "MTRvlNewPriceFormationMethods"
			End Get
		End Property
	End Class
End Namespace
