''' <summary>
''' Persistent module that, on every construction, stores itself in the shared Instance property, so
''' the latest instance is reachable without a reference.
''' </summary>
Public Class WagesAssistModel
    Inherits DevExpress.Xpf.Core.MvvmSample.Module

#Region "Public Properties"
    Public Shared Property Instance As WagesAssistModel

#End Region 'Public Properties

#Region "Constructors"

    Public Sub New()
        IsPersistentModule = True
        Instance = Me
    End Sub

#End Region 'Constructors

End Class
