Namespace DirectoriesInner
	''' <summary>
	''' Reconciliation account types with Code/Caption rows, both columns visible.
	''' </summary>
	Public Class ReconciliationAccTypesDataView
		Inherits Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.CodeCaptionPairsRow, Core.BusinessObjectsServerBase)

		Public Sub New()
			' Unlike the distribution bases view, this provider call takes no argument, so the
			' list always comes from one source.
			MyBase.DataProvider = Main.BOS.Data.GetReconciliationAccTypesDataProviderInnerDir()
			With Columns
				Dim col As Core.UI.DataViewColumn = .Add("Code", Core.Resources.Code)
				' The Code column's source property is looked up and stored as the value member.
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				col = .Add("Caption", Core.Resources.Name)
				' The Caption column's source property is stored as the comment member.
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return BusinessObjects.Resources.Resources.AccTypes
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				' This is a fixed identifier, kept separate from the localized text that Caption
				' returns.
				Return "ReconciliationAccTypes"
			End Get
		End Property
		''' <summary>
		''' Same length as InvoiceRowTypesDataView.
		''' </summary>
		Protected Overrides Function ValueMemberLength() As Short
			' The length is a constant rather than being worked out from the rows.
			Return 1
		End Function
	End Class
End Namespace
