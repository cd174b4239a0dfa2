' Keeps the add-in's global state: the shared BusinessObjectsServer, connector, Excel application,
' server, database and user names, working dates, and language, precision and divider settings.
' SetCultures reads the language and server name from the registry and builds three customised
' cultures. It then applies the one chosen by gLang and sets the working date range to the current
' month. SetCurrentThreadCulture can be called again after gLang changes to switch language.
' IsConnected and IsWindowsXP are small queries, and the XP check caches its result.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports System.Globalization.DateTimeFormatInfo
Imports System.Globalization.NumberFormatInfo
Imports System.Threading
Imports System.Globalization
Public Module ModMain
    Public BOS As BusinessObjectsServer
    Public Connector As AccountantExcelConnector
    Public ExcelApplication As Excel.Application
    Public AddInPath As String

    Public DateShortFormat As String
    Public DateLongFormat As String

    Public gCurrentDate As Date, gDateBegin As Date, gDateEnd As Date
    Public CalcMode As Integer
    Public AM_Culture As CultureInfo, EN_Culture As CultureInfo, GE_Culture As CultureInfo

    Public gServername As String
    Public gDbName As String
    Public gUserName As String
    Public CalcAll As Boolean

    ''' <summary>
    ''' gLang codes: 1 selects AM_Culture, 2 selects EN_Culture, and any other value (the default 3
    ''' included) selects GE_Culture.
    ''' </summary>
    Public gLang As Integer = 3, gPrecision As Integer = 2, gDivider As Integer = 1

    Public Sub SetCultures()
        Dim reggistryKey As Microsoft.Win32.RegistryKey
        ' CreateSubKey opens the key, creating it if absent, so reggistryKey is not Nothing here,
        ' unlike the OpenSubKey call in LoginForm.
        reggistryKey = Registry.CurrentUser.CreateSubKey(SettingsHelper.ExcelAddInRegistryKey)
        Dim arr = reggistryKey.GetValueNames
        Dim lang As String, f As Boolean = False
        ' Looks through the value names for "Lang" first, so a missing value leaves the default
        ' language rather than failing on GetValue.
        For i = 0 To UBound(arr)
            If arr(i) = "Lang" Then
                f = True
                Exit For
            End If
        Next
        If f Then
            lang = reggistryKey.GetValue("Lang").ToString
            ' A non-numeric stored value, such as text, falls back to language 3.
            If IsNumeric(lang) Then
                gLang = CInt(lang)
            Else
                gLang = 3
            End If
            ' ServerName is read only when a Lang value exists. Otherwise gServername keeps its
            ' earlier value and the fallback below applies.
            gServername = reggistryKey.GetValue("ServerName", "").ToString
        Else
            gLang = 3
        End If
        reggistryKey.Close()

        ' When the add-in key gives no server, the server name is taken from the general settings
        ' key.
        If String.IsNullOrWhiteSpace(gServername) Then
            reggistryKey = Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey)
            gServername = reggistryKey.GetValue("ServerName", "").ToString
            reggistryKey.Close()
        End If

        AM_Culture = New CultureInfo("HY-AM")
        With AM_Culture.DateTimeFormat
            .DateSeparator = "/"
            .ShortDatePattern = "dd/MM/yyyy"
            .LongTimePattern = "H:mm:ss"
            .ShortTimePattern = "H:mm"
        End With

        GE_Culture = New CultureInfo("ka-GE")
        With GE_Culture.DateTimeFormat
            .DateSeparator = "/"
            .ShortDatePattern = "dd/MM/yyyy"
            .LongTimePattern = "H:mm:ss"
            .ShortTimePattern = "H:mm"
        End With
        With GE_Culture.NumberFormat
            .CurrencyDecimalSeparator = "."
            .PercentDecimalSeparator = "."
            .NumberDecimalSeparator = "."

            .CurrencyGroupSeparator = ","
            .PercentGroupSeparator = ","
            .NumberGroupSeparator = ","
        End With

        ' An empty name gives the invariant culture. Only its short date and time patterns are
        ' replaced with the AM ones, and its number format is left unchanged.
        EN_Culture = New CultureInfo("")
        With EN_Culture.DateTimeFormat
            .ShortDatePattern = AM_Culture.DateTimeFormat.ShortDatePattern
            .LongTimePattern = AM_Culture.DateTimeFormat.LongTimePattern
            .ShortTimePattern = AM_Culture.DateTimeFormat.ShortTimePattern
        End With

        SetCurrentThreadCulture()

        DateShortFormat = "dd/MM/yy"
        DateLongFormat = "dd/MM/yyyy"

        gCurrentDate = Date.Today
        ' Starts the range on the first of the current month. For example, on the 15th the range
        ' runs from the 1st to the 15th.
        gDateBegin = DateSerial(Year(gCurrentDate), Month(gCurrentDate), 1)
        gDateEnd = gCurrentDate
    End Sub

    Public Sub SetCurrentThreadCulture()
        Try
            Dim currentThread As Thread = Thread.CurrentThread
            If gLang = 1 Then
                currentThread.CurrentUICulture = AM_Culture
                currentThread.CurrentCulture = AM_Culture
                ' The business-object resource culture is switched with the thread, so their
                ' localized strings match the UI language.
                QuataVik.Accountant.BusinessObjects.Resources.Resources.Culture = AM_Culture
            ElseIf gLang = 2 Then
                currentThread.CurrentCulture = EN_Culture
                currentThread.CurrentUICulture = EN_Culture
                QuataVik.Accountant.BusinessObjects.Resources.Resources.Culture = EN_Culture
            Else
                currentThread.CurrentCulture = GE_Culture
                currentThread.CurrentUICulture = GE_Culture
                QuataVik.Accountant.BusinessObjects.Resources.Resources.Culture = GE_Culture
            End If
            currentThread = Nothing
        Catch ex As Exception
            ' Callers get a plain Exception that carries only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Sub

    Public Function IsConnected() As Boolean
        ' AndAlso skips IsLoggedIn when BOS has not been created yet.
        Return Not IsNothing(BOS) AndAlso BOS.IsLoggedIn
    End Function

    ''' <summary>
    ''' A nullable value works as a cache: it stays unset until the first call and holds the answer
    ''' afterwards.
    ''' </summary>
    Private isXp As Boolean?
    Public Function IsWindowsXP() As Boolean
        If Not isXp.HasValue Then
            Dim operatingSystem As OperatingSystem = Environment.OSVersion
            ' Any NT system with major version 5 counts as XP here, which also covers the other
            ' systems in that version family.
            isXp = (operatingSystem.Platform = PlatformID.Win32NT AndAlso operatingSystem.Version.Major = 5)
        End If
        Return isXp.Value
    End Function
End Module
