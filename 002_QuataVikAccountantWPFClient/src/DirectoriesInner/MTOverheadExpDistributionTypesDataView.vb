' Lists overhead expense distribution types as code and caption pairs. Both columns are shown, and
' the constructor takes no options.
Namespace DirectoriesInner
	Public Class MTOverheadExpDistributionTypesDataView
		Inherits Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.CodeCaptionPairsRow, Core.BusinessObjectsServerBase)

		Public Sub New()
			MyBase.DataProvider = Main.BOS.Data.GetMTOverheadExpDistributionTypesDataProvider()
			With Columns
				Dim col As Core.UI.DataViewColumn = .Add("Code", Core.Resources.Code)
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				col = .Add("Caption", Core.Resources.Name)
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return BusinessObjects.Resources.Resources.DistributionTypes
		End Function

		''' <summary>
		''' The reported name is DistributionTypes rather than the class name, so any code that
		''' looks this view up by Name must use this string.
		''' </summary>
		Public Overrides ReadOnly Property Name() As String
			Get
				Return "DistributionTypes"
			End Get
		End Property
	End Class
End Namespace
