Imports QuataVik.Core.UI
Namespace Global.QuataVik.Core
Partial Public Class UICommonConstants

    ''' <summary>
    ''' Command bar identifiers for custom commands added to splash screen
    ''' </summary>
    Public Enum SplashScreenCommandBars
        ''' <summary>
        ''' Command bar which stays at left
        ''' </summary>
        Left = 0
        ''' <summary>
        ''' Command bar which is centered
        ''' </summary>
        Center = 1
        ''' <summary>
        ''' Command bar which stays at right
        ''' </summary>
        Right = 2
    End Enum

End Class
End Namespace
