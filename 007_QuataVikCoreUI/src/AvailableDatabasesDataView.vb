' Shows the list of available databases as a data view that supports a drop-down. The constructor
' builds the provider from the same list and adds two columns. Each row offers the database Name
' as its value and its Caption as its comment.
Imports QuataVik.Core.ConnectionManagment

Public Class AvailableDatabasesDataView
	Inherits DataView(Of AvailableDatabase, BusinessObjectsServerBase)

#Region " Constructor "

	Sub New(BOS As BusinessObjectsServerBase, source As List(Of AvailableDatabase))
		DataProvider = New AvailableDatabasesDataProvider(BOS, source)
		With Columns
			.Add(NameOf(AvailableDatabase.Name), Resources.Name)
			.Add(NameOf(AvailableDatabase.Caption), Resources.Comment)
		End With
	End Sub

#End Region

	Public Overrides Function Caption() As String
		Return Resources.Database
	End Function

	Public Overrides ReadOnly Property Name As String
		Get
			Return "AvailableDatabases"
		End Get
	End Property

	Protected Overrides ReadOnly Property DropDownSupported As Boolean
		Get
			Return True
		End Get
	End Property

	''' <summary>
	''' Returns the constant 20, whatever length the names in Data actually have.
	''' </summary>
	Protected Overrides Function ValueMemberLength() As Short
		Return 20
	End Function

	Protected Overrides Function ValueMember(Index As Integer) As String
		Return Data(Index).Name
	End Function

	Protected Overrides Function CommentMember(Index As Integer) As String
		Return Data(Index).Caption
	End Function

End Class
