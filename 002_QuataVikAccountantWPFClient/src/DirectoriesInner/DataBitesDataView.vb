' Lists data bit settings from rows with the f-prefixed code and caption fields. Only the code is
' displayed, and the caption is kept as a hidden comment member.
Namespace DirectoriesInner
	Public Class DataBitesDataView
		Inherits QuataVik.Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.fCodefCaptionPairsRow, Core.BusinessObjectsServerBase)

		Public Sub New()
			MyBase.DataProvider = Main.BOS.Data.GetDataBitesProviderInnerDir()
			With Columns
				Dim col As Core.UI.DataViewColumn = .Add("fCode", Core.Resources.Code)
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				col = .Add("fCaption", BusinessObjects.Resources.Resources.TemplatesDescription)
				' Visibility is set before the property info is read, so the hidden column is
				' still bound as the comment member.
				col.Visible = False
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return BusinessObjects.Resources.Resources.DataBites
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "DataBites"
			End Get
		End Property
		''' <summary>
		''' Overrides the base class's value-member length with 3, the same value StopBitesDataView
		''' returns.
		''' </summary>
		Protected Overrides Function ValueMemberLength() As Short
			Return 3
		End Function
	End Class
End Namespace
