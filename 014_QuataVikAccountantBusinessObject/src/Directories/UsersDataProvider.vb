' Uses UsersDataProviderBase unchanged; its Friend constructor allows creation only within this
' assembly.
Imports QuataVik.Core.Directories

Namespace Directories
Public Class UsersDataProvider
    Inherits UsersDataProviderBase

    Friend Sub New(BOS As BusinessObjectsServer)
        MyBase.new(BOS)
    End Sub
End Class
End Namespace
