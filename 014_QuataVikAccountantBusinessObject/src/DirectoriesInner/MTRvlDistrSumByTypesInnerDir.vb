' Lists ways of distributing a sum by type: summarized (code 1) and quantitative (code 2). A third
' option, quantity × coefficient (code 3), is added only when the provider was built for overhead
' expenses. The flag defaults to off.
Imports QuataVik.Core.DirectoriesInner

Namespace DirectoriesInner
	Public Class MTRvlDistrSumByTypesInnerDir
		Inherits Core.DirectoriesInner.CodeCaptionPairsDataProvider

		Private ForOverHeadExp As Boolean
		Friend Sub New(BOS As BusinessObjectsServer, Optional ByVal bForOverHeadExp As Boolean = False)
			MyBase.New(BOS)
			ForOverHeadExp = bForOverHeadExp
		End Sub

		Protected Overrides Sub FillData(callback As Core.RowProcessedCallback, ByRef TS() As Byte)
			Dim CCPRow As New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = 1
			CCPRow.Caption = Core.Resources.Summarized
			AddRow(CCPRow)

			CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
			CCPRow.Code = 2
			CCPRow.Caption = Resources.Resources.MTTAccQuantitative
			AddRow(CCPRow)

			If ForOverHeadExp Then
				CCPRow = New Core.DirectoriesInner.CodeCaptionPairsRow
				CCPRow.Code = 3
				' The caption is built from two shared resource strings joined by " x ". It
				' therefore follows the current resource language without needing its own resource
				' entry.
				CCPRow.Caption = String.Format("{0} x {1}", Core.Resources.Quantity, Core.Resources.Coefficient)
				AddRow(CCPRow)
			End If
		End Sub

	End Class
End Namespace
