' Lists partner reports by caption, keeping the code as a hidden value member. It reports the same
' caption as MaterialReportsDataView.
Namespace DirectoriesInner
	Public Class PartnerReportsDataView
		Inherits Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.CodeCaptionPairsRow, Core.BusinessObjectsServerBase)

		Public Sub New()
			MyBase.DataProvider = Main.BOS.Data.GetPartnerReportsDataProviderInnerDir()
			With Columns
				Dim col As Core.UI.DataViewColumn = .Add("Code", Core.Resources.Code)
				' The column is hidden before its property info is taken, so the value member is
				' still the Code column's source.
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
				Return "PartnerReports"
			End Get
		End Property
	End Class
End Namespace
