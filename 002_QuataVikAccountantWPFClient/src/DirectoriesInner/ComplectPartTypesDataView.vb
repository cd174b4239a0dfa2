' Lists complect part types. A flag given at construction switches only the caption and name the
' view reports, while the data provider and columns stay the same.
Namespace DirectoriesInner
	Public Class ComplectPartTypesDataView
		Inherits Core.UI.DirectoriesInner.DataViewInnerDirectories(Of Core.DirectoriesInner.CodeCaptionPairsRow, Core.BusinessObjectsServerBase)

		''' <summary>
		''' Set once in the constructor. True selects the type-word caption and the name CPATypes;
		''' False, the default, selects the complect part types caption and name.
		''' </summary>
		Private mCPAType As Boolean

        Public Sub New(Optional ByVal CPAType As Boolean = False)
			mCPAType = CPAType
			MyBase.DataProvider = Main.BOS.Data.GetComplectPartTypesDataProviderInnerDir()
			With Columns
				Dim col As Core.UI.DataViewColumn = .Add("Code", Core.Resources.Code)
				piValueMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
				col = .Add("Caption", Core.Resources.Name)
				piCommentMember = Me.GetPropertyInfo(CType(col, Core.DataColumn).Source)
			End With
		End Sub

		Public Overrides Function Caption() As String
			If (mCPAType = True) Then
				Return Core.Resources.TypeWord
			End If
			Return BusinessObjects.Resources.Resources.ComplectPartTypes
		End Function

		Public Overrides ReadOnly Property Name() As String
			Get
				' Uses the same flag test as Caption, so the caption and name always come from the
				' same branch.
				If (mCPAType = True) Then
					Return "CPATypes"
				End If
				Return "ComplectPartTypes"
			End Get
		End Property
	End Class
End Namespace
