''' <summary>
''' Specializes the movement document to clone and export as an Exchange.FAWriteOff. Clone creates a
''' new instance on the same BOS and has CopyDoc fill it. PrepareToExport has CopyDocForExport fill
''' the exchange object, then adds one specification row per FAMoveList entry with InvNumCode and
''' the three account codes. It returns the object as a one-element array.
''' </summary>
Public Class FAOFF_WriteOff
	Inherits FAMOV_Movement

	Public Sub New(ByVal BOS As BusinessObjectsServer)
		MyBase.New(BOS)
	End Sub

	Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
		MyBase.New(BOS, mISN)
	End Sub

	Friend Overrides Function Clone() As Document
		Dim aClone As New FAOFF_WriteOff(BOS)
		CopyDoc(aClone)
		Return aClone
	End Function

	Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
		Dim Document = New Exchange.FAWriteOff
		CopyDocForExport(Document)
		With Document
			.Specification = New List(Of Exchange.FAMoveSpecificationRow)
			For Each MoveRow In FAMoveList
				Dim SpecificationRow = New Exchange.FAMoveSpecificationRow() With
				{
					.InvNumCode = MoveRow.InvNumCode,
					.BalSyntAccount = MoveRow.BalSyntAccount,
					.DepSyntAccount = MoveRow.DepSyntAccount,
					.ExpSyntAccount = MoveRow.ExpSyntAccount}
				.Specification.Add(SpecificationRow)
			Next
		End With

		Return New QuataVik.Core.Exchange.ExchangeBase() {Document}
	End Function

End Class
