Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core.GE.Common
Imports QuataVik.Core.UI

''' <summary>
''' Program-wide state: the business objects server made in Application_Startup, the view panel in
''' focus and the hardware key found in MainWindow_Activated.
''' </summary>
Public Module Main

    Public BOS As BusinessObjectsServer

    ''' <summary>
    ''' The data view panel the user works in. MainWindow.CurrentViewPanel reads and writes it.
    ''' </summary>
    Public CurrentViewPanel As DataViewPanel

    ''' <summary>
    ''' Nothing in demo mode and while no key is found; MainWindow_Activated and TimerPing set it.
    ''' </summary>
    Public AccKey As AccountantKey.AccountantKey

    Public Function GetFormulaEngine(ByVal DateBegin As Date, ByVal DateEnd As Date) As FormulaEngine
        Return BOS.GetFormulaEngine(DateBegin, DateEnd)
    End Function

    ''' <summary>
    ''' The text shown in the status bar, the splash screen and the About window: demo mode, no key,
    ''' or the key's own description.
    ''' </summary>
    Public Function GetKeyInfo() As String
        If BOS IsNot Nothing AndAlso BOS.DemoMode Then Return QuataVik.Core.Resources.DemoVersion
        If AccKey Is Nothing Then Return QuataVik.Core.Resources.CantFindDongle
        Return GetKeyInfoInner()
    End Function

    ''' <summary>
    ''' The key's serial number, followed by its server for a network key. Empty without a key.
    ''' </summary>
    Public Function GetKeyInfoInner() As String
        If AccKey Is Nothing Then Return String.Empty
        Dim server As String = AccKey.ServerName
        If String.IsNullOrWhiteSpace(server) Then Return AccKey.SerialNumber
        Return String.Format("{0} ({1})", AccKey.SerialNumber, server)
    End Function

    ''' <summary>
    ''' Called without a mode, returns True at once when this session already signed in to TBC;
    ''' otherwise asks for the credentials. With a mode (a retry after the bank refused), always
    ''' shows the TBC window in that mode. True when the user confirmed the window.
    ''' </summary>
    Public Function EnsureTBCAuthenticationCompleted(Optional ByVal DialogMode As GEConst.TBCDialogMode? = Nothing) As Boolean
        If Not DialogMode.HasValue Then
            If BOS.TBCUserAuthenticationCompleted Then Return True
            DialogMode = GEConst.TBCDialogMode.LoginPassword
        End If
        Dim wnd As New TBCLoginWindow(DialogMode.Value)
        Return wnd.ShowDialog() = True
    End Function

End Module
