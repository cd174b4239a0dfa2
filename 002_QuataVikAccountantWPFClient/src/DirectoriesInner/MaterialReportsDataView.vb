' Lists material reports by caption only. The code stays the bound value, but its column is
' hidden.
Namespace DirectoriesInner
	Public Class MaterialReportsDataView
		Inherits Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.CodeCaptionPairsRow, Core.BusinessObjectsServerBase)

		Public Sub New()
			MyBase.DataProvider = Main.BOS.Data.GetMaterialReportsDataProviderInnerDir()
			With Columns
				Dim col As Core.UI.DataViewColumn = .Add("Code", Core.Resources.Code)
				' Hiding comes before GetPropertyInfo, which still reads the column's Source, so
				' the hidden Code column remains the value member.
				col.Visible = False
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				col = .Add("Caption", Core.Resources.Name)
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Core.Resources.Reports
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "MaterialReports"
			End Get
		End Property
	End Class
End Namespace
