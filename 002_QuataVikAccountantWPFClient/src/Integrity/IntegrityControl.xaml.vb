' Row models for an integrity-check view: one row per accounting subsystem holding a selection
' flag, error count and state, and a timestamped progress message row. GetList supplies the
' initial subsystem rows for binding.
Imports QuataVik.Accountant.BusinessObjects

Namespace Integrity

	Public Class SubSystemRow

		Sub New(ByVal SubSystem As SubSystems)

			Me.SubSystem = SubSystem
			' Materials takes its name from Core.Resources.Storage, unlike the others; an unlisted
			' enum value leaves SubSystemName as Nothing.
			Select Case SubSystem
				Case SubSystems.GeneralLedger
					SubSystemName = Resources.Resources.GeneralLedger
				Case SubSystems.Materials
					SubSystemName = Core.Resources.Storage
				Case SubSystems.ShortLifeItems
					SubSystemName = Resources.Resources.ShortLifeItems
				Case SubSystems.Salary
					SubSystemName = Resources.Resources.Salary
				Case SubSystems.FixedAssets
					SubSystemName = Resources.Resources.FixedAssets
			End Select
			' Each new row starts selected, with zero errors and state None.
			Selected = True
			ErrorsCount = 0
			State = SubsystemRowState.None

		End Sub

		Public Property Selected As Boolean
		Public Property SubSystem As SubSystems
		Public Property SubSystemName As String
		Public Property ErrorsCount As Integer
		Public Property State As SubsystemRowState

		Public Shared Function GetList() As ComponentModel.BindingList(Of SubSystemRow)
			' Five rows in this fixed order; BindingList raises list-change notifications to bound
			' controls.
			Return New ComponentModel.BindingList(Of SubSystemRow) _
			From {New SubSystemRow(SubSystems.GeneralLedger),
				   New SubSystemRow(SubSystems.Materials),
				   New SubSystemRow(SubSystems.ShortLifeItems),
				   New SubSystemRow(SubSystems.Salary),
				   New SubSystemRow(SubSystems.FixedAssets)
				  }
		End Function

	End Class

	Public Class ProgressRow

		Public Property [Date] As DateTime
		Public Property Message As String
		Public Property Tag As String

	End Class

End Namespace
