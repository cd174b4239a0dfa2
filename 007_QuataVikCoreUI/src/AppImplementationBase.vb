''' <summary>
''' Base of the application's own implementation class (the client's AppImplementation), which
''' adds what the host program brings to the core UI.
''' </summary>
Public MustInherit Class AppImplementationBase

End Class
