Namespace DirectoriesInner
	Public Class MTRvlDistributionBasesDataView
		Inherits Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.CodeCaptionPairsRow, Core.BusinessObjectsServerBase)

		''' <summary>
		''' bForOverHeadExp only reaches the provider. Caption and Name are the same for both lists.
		''' </summary>
		Public Sub New(Optional ByVal bForOverHeadExp As Boolean = False)
			' The flag given to the constructor picks which provider from Main.BOS.Data supplies
			' the rows, and the column setup below is the same either way.
			MyBase.DataProvider = Main.BOS.Data.GetMTRvlDistributionBasesDataProvider(bForOverHeadExp)
			With Columns
				Dim col As Core.UI.DataViewColumn = .Add("Code", Core.Resources.Code)
				' The source property behind the Code column is looked up and stored as the value
				' member.
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				col = .Add("Caption", Core.Resources.Name)
				' In the same way, the source property behind the Caption column is stored as the
				' comment member.
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			Return Core.Resources.DistributionBases
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				Return "DistributionBases"
			End Get
		End Property
	End Class
End Namespace
