' Lists material expense methods as f-prefixed code and caption pairs. Both columns are visible,
' and the caption and name are fixed.
Namespace DirectoriesInner
	Public Class MTExpenseMethodsDataView
		Inherits Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.fCodefCaptionPairsRow, Core.BusinessObjectsServerBase)

		Public Sub New()
			MyBase.DataProvider = Main.BOS.Data.GetMTExpenseMethodsDataProviderInnerDir()
			With Columns
				' fCode's source becomes the value member and fCaption's the comment member,
				' matching the property names of fCodefCaptionPairsRow rather than Code and
				' Caption.
				Dim col As Core.UI.DataViewColumn = .Add("fCode", Core.Resources.Code)
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				col = .Add("fCaption", Core.Resources.Name)
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Core.Resources.MTExpMethods
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "MTExpenseMethods"
			End Get
		End Property
	End Class
End Namespace
