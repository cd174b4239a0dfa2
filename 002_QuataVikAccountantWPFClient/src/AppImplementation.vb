Imports QuataVik.Core.UI



Partial Class AppImplementation : Inherits AppImplementationBase

End Class
