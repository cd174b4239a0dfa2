' Serves a caller-supplied list of available databases as the data of a plain provider bound to
' the given server object.
Imports QuataVik.Core
Imports QuataVik.Core.ConnectionManagment

Class AvailableDatabasesDataProvider
	Inherits PlainDataProviderBase(Of AvailableDatabase, BusinessObjectsServerBase)

#Region " Constructor "

	Sub New(BOS As BusinessObjectsServerBase, source As List(Of AvailableDatabase))
		MyBase.New(BOS)
		_source = source
	End Sub

#End Region

End Class
