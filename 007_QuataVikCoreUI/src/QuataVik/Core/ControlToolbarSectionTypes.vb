Imports QuataVik.Core.UI
Namespace Global.QuataVik.Core
Partial Public Class UICommonConstants

    ''' <summary>
    ''' Position of a command within a control toolbar.
    ''' </summary>
    Public Enum ControlToolbarSectionTypes
        ''' <summary>
        ''' Toolbar begin
        ''' </summary>
        Left = 0
        ''' <summary>
        ''' Toolbar end
        ''' </summary>
        Right = 1
        ''' <summary>
        ''' Toolbar trailer
        ''' </summary>
        Trailer = 2
    End Enum

End Class
End Namespace
