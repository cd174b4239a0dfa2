' Lists material operations as f-prefixed code and caption pairs. An optional flag, off by
' default, is forwarded to the provider and changes neither the caption nor the name.
Namespace DirectoriesInner
	Public Class MTOperationsDataView
		Inherits QuataVik.Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.fCodefCaptionPairsRow, Core.BusinessObjectsServerBase)

		Public Sub New(Optional ByVal bForSalesJournalRep As Boolean = False)
			' bForSalesJournalRep reaches only the provider, so the view reports the name
			' MTOperations whether the flag is True or False.
			MyBase.DataProvider = Main.BOS.Data.GetMTOperationsDataProviderInnerDir(bForSalesJournalRep)
			With Columns
				Dim col As Core.UI.DataViewColumn = .Add("fCode", Core.Resources.Code)
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				col = .Add("fCaption", Core.Resources.Name)
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return BusinessObjects.Resources.Resources.MatOperations
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "MTOperations"
			End Get
		End Property
	End Class
End Namespace
