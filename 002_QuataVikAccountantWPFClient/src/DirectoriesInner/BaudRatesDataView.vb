' Lists baud rates from rows with the f-prefixed code and caption fields. Only the code column is
' displayed, while the hidden caption column is still bound as the comment member.
Namespace DirectoriesInner
	Public Class BaudRatesDataView
		Inherits QuataVik.Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.fCodefCaptionPairsRow, Core.BusinessObjectsServerBase)

		Public Sub New()
			MyBase.DataProvider = Main.BOS.Data.GetBaudRatesProviderInnerDir()
			With Columns
				Dim col As Core.UI.DataViewColumn = .Add("fCode", Core.Resources.Code)
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				col = .Add("fCaption", BusinessObjects.Resources.Resources.TemplatesDescription)
				' The column is hidden before its property info is taken, so it still becomes the
				' comment member even though it is not displayed.
				col.Visible = False
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return BusinessObjects.Resources.Resources.BaudRates
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "BaudRates"
			End Get
		End Property
		''' <summary>
		''' Overrides the base class's value-member length with 6.
		''' </summary>
		Protected Overrides Function ValueMemberLength() As Short
			Return 6
		End Function
	End Class
End Namespace
