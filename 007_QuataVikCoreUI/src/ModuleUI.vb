' Shared UI plumbing for reports, theming and search. ModPrint holds app-wide state (a user colour
' brush, a theme brush and one shared AsFindInfo), chooses a row highlight brush from the current
' DevExpress theme name, and sends a report to preview, the printer, or a temp .xlsx/.doc file
' that can be opened through the shell. PrintInfo loads page-setup options for one report kind
' from the current user's registry, falling back to fixed defaults and to the "Default" report's
' values, and StoreSettings writes them back under the same subkey. PropertyChangeNotifier turns
' any bindable property into a ValueChanged event through a one-way binding that lasts until
' Dispose.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports DevExpress.Xpf.Core
Imports DevExpress.XtraPrinting

Public Module ModPrint
    ''' <summary>
    ''' Selected color (Control background color)
    ''' </summary>
    Public gUserColor As SolidColorBrush
    Public ThemeBackGroundBrush As Brush
    ''' <summary>
    ''' One instance created when the module is first used, so every caller shares the same pattern,
    ''' options and history.
    ''' </summary>
    Public gFindInfo As New AsFindInfo

    ''' <summary>
    ''' Order matters: the exact "Office2013DarkGray" test runs first because that name also
    ''' contains "Dark" and would otherwise get ForestGreen; a name containing both "Dark" and
    ''' "Black" also gets ForestGreen. Any name matching no branch gets Wheat.
    ''' </summary>
    Public Function GetSelectedRowBrush() As Brush
        Dim RetBrush As Brush
        If ApplicationThemeHelper.ApplicationThemeName = "Office2013DarkGray" Then
            RetBrush = Brushes.LightGreen
        Else
            If ApplicationThemeHelper.ApplicationThemeName.Contains("Dark") Then
                RetBrush = Brushes.ForestGreen
            ElseIf ApplicationThemeHelper.ApplicationThemeName.Contains("Black") Then
                RetBrush = Brushes.LightGreen
            ElseIf ApplicationThemeHelper.ApplicationThemeName.Contains("Light") OrElse
                  ApplicationThemeHelper.ApplicationThemeName = "Office2010Silver" Then
                RetBrush = Brushes.LightGreen
            Else
                RetBrush = Brushes.Wheat
            End If
        End If
        Return RetBrush
    End Function

    ''' <summary>
    ''' SelectedCount of 0 or 1 exports as one continuous document, and any other value exports page
    ''' by page. Filename is only assigned in the two export modes; preview and print leave it
    ''' unchanged, and unlisted modes return with no action.
    ''' </summary>
    Public Sub DocumentPrint(xrep As XtraReportTemplate, mode As PrintMode, Optional SelectedCount As Integer = 0, Optional PreviewCaption As String = "", Optional StartProcess As Boolean = True, Optional ByRef Filename As String = "")
        Select Case mode
            Case PrintMode.PrintPreview
                Dim pf As New DevExpress.XtraPrinting.Preview.PrintPreviewFormEx
                ' With an empty PreviewCaption the form keeps its own default text, and the
                ' company name is still prefixed to it.
                If PreviewCaption <> "" Then pf.Text = PreviewCaption
                pf.Text = Settings.HostingEnvironment.BOS.CoreParams.CompanyName & " " & pf.Text
                pf.PrintingSystem = xrep.PrintingSystem
                ' Show and Activate are queued at ApplicationIdle, so this method returns before
                ' the form appears, and the form opens only after the dispatcher has finished
                ' higher-priority work.
                Settings.HostingEnvironment.Dispatcher.BeginInvoke(
                    New Action(Sub()
                                   pf.Show()
                                   pf.Activate()
                               End Sub),
                    System.Windows.Threading.DispatcherPriority.ApplicationIdle
                    )
            Case PrintMode.Print
                ' Prints directly without a preview window.
                DevExpress.Xpf.Printing.PrintHelper.Print(xrep)
            Case PrintMode.ExportToExcel
                Dim Opt As New XlsxExportOptions
                Opt.ShowGridLines = False
                ' For example, SelectedCount = 3 gives SingleFilePageByPage, while 0 or 1 gives
                ' SingleFile.
                If SelectedCount = 0 OrElse SelectedCount = 1 Then
                    Opt.ExportMode = XlsxExportMode.SingleFile
                Else
                    Opt.ExportMode = XlsxExportMode.SingleFilePageByPage
                End If
                ' Exports cell values rather than their display-formatted text, so numbers stay
                ' numeric in the workbook.
                Opt.TextExportMode = TextExportMode.Value
                ' Ensures the temp location exists before a file name is generated and written to.
                Settings.CreateTempPath()
                Filename = SettingsHelper.GetTempFileName(".xlsx", "")
                xrep.ExportToXlsx(Filename, Opt)
                ' Process.Start with a file path hands it to the shell, which opens the program
                ' associated with .xlsx; callers pass StartProcess = False to only get the path
                ' back through Filename.
                If StartProcess Then Process.Start(Filename)
            Case PrintMode.ExportToWord
                Dim opt As New RtfExportOptions()
                If SelectedCount = 0 OrElse SelectedCount = 1 Then
                    opt.ExportMode = RtfExportMode.SingleFile
                Else
                    opt.ExportMode = RtfExportMode.SingleFilePageByPage
                End If
                Settings.CreateTempPath()
                ' The content is RTF, but it is saved with a .doc extension.
                Filename = SettingsHelper.GetTempFileName(".doc", "")
                xrep.ExportToRtf(Filename, opt)
                If StartProcess Then Process.Start(Filename)
            Case Else
                Return
        End Select
    End Sub

End Module

<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "15.9.0.0"), _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' Synchronized wraps the settings object for thread-safe access, and Default always returns
    ''' this one instance.
    ''' </summary>
    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            Return defaultInstance
        End Get
    End Property
End Class

''' <summary>
''' Page-setup options for one report kind; values are filled in by the constructor and persisted
''' only when StoreSettings is called.
''' </summary>
Public Class PrintInfo

    ''' <summary>
    ''' Joined to SettingsHelper.RegistryKey and the report kind; an empty or whitespace-only kind
    ''' maps to the "Default" subkey.
    ''' </summary>
    Private Const PrintSectionName As String = "\Print Settings\"

    Private _RepKind As String
    ''' <summary>
    ''' Selects the registry subkey used by both loading and StoreSettings, so an instance always
    ''' saves back to the place it loaded from.
    ''' </summary>
    Private Property RepKind() As String
        Get
            Return _RepKind
        End Get
        Set(ByVal value As String)
            _RepKind = value
        End Set
    End Property

    ''' <summary>
    ''' Loading happens here, so every new instance already holds stored or fallback values.
    ''' </summary>
    Public Sub New(Optional ReportName As String = "")
        RepKind = ReportName
        GetConfigurationSettings(RepKind)
    End Sub
    Private Orientation As String
    Public Property PaperOrientation() As String
        Get
            Return Orientation
        End Get
        Set(ByVal value As String)
            Orientation = value
        End Set
    End Property
    Private ml As Single
    Public Property MarginLeft() As Single
        Get
            Return ml
        End Get
        Set(ByVal value As Single)
            ml = value
        End Set
    End Property
    Private mr As Single
    Public Property MarginRight() As Single
        Get
            Return mr
        End Get
        Set(ByVal value As Single)
            mr = value

        End Set
    End Property
    Private mt As Single
    Public Property MarginTop() As Single
        Get
            Return mt
        End Get
        Set(ByVal value As Single)
            mt = value
        End Set
    End Property
    Private mb As Single
    Public Property MarginBottom() As Single
        Get
            Return mb
        End Get
        Set(ByVal value As Single)
            mb = value
        End Set
    End Property
    Private pd As Boolean
    Public Property PrintDate() As Boolean
        Get
            Return pd
        End Get
        Set(ByVal value As Boolean)
            pd = value
        End Set
    End Property
    Private pn As Boolean
    Public Property PrintPageNumbers() As Boolean
        Get
            Return pn
        End Get
        Set(ByVal value As Boolean)
            pn = value

        End Set
    End Property
    Private fp As Boolean
    Public Property FitToPage() As Boolean
        Get
            Return fp
        End Get
        Set(ByVal value As Boolean)
            fp = value
        End Set
    End Property
    Private fc As Boolean
    Public Property PrintFilterCondition() As Boolean
        Get
            Return fc
        End Get
        Set(ByVal value As Boolean)
            fc = value
        End Set
    End Property
    Private fh As String
    Public Property PrintHeader() As String
        Get
            Return fh
        End Get
        Set(ByVal value As String)
            fh = value
        End Set
    End Property
    Private pb As Boolean
    Public Property EnablePageBreaks() As Boolean
        Get
            Return pb
        End Get
        Set(ByVal value As Boolean)
            pb = value
        End Set
    End Property
    Private pAS As Boolean
    Public Property PrintASInfo() As Boolean
        Get
            Return pAS
        End Get
        Set(ByVal value As Boolean)
            pAS = value
        End Set
    End Property

    Private pCompanyName As Boolean
    Public Property PrintCompanyName() As Boolean
        Get
            Return pCompanyName
        End Get
        Set(ByVal value As Boolean)
            pCompanyName = value
        End Set
    End Property

    Private pShowLines As Boolean

    Public Property ShowLines() As Boolean
        Get
            Return pShowLines
        End Get
        Set(ByVal value As Boolean)
            pShowLines = value
        End Set
    End Property

    Private pScale As Integer
    Public Property ScalePercent() As Integer
        Get
            Return pScale
        End Get
        Set(ByVal value As Integer)
            pScale = value
        End Set
    End Property
    ''' <summary>
    ''' Opens the report's key read-only; if it is missing, the fixed defaults apply (0.5 margins,
    ''' portrait, 100% scale, fit to page). PrintASInfo becomes True only for an exactly empty kind;
    ''' otherwise it keeps its False default.
    ''' </summary>
    Private Sub GetConfigurationSettings(ReportKind As String)
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey & PrintSectionName & If(String.IsNullOrWhiteSpace(ReportKind), "Default", ReportKind), False)
        If key Is Nothing Then
            PaperOrientation = "Portrait"
            MarginLeft = 0.5
            MarginRight = 0.5
            MarginTop = 0.5
            MarginBottom = 0.5
            PrintHeader = "DoNotPrint"
            PrintDate = False
            PrintPageNumbers = False
            PrintFilterCondition = False
            FitToPage = True
            EnablePageBreaks = False
            ScalePercent = 100
            If ReportKind = "" Then PrintASInfo = True
        Else
            RepKind = ReportKind
            ' A value missing from an existing key converts to 0 or False. StoreSettings writes
            ' booleans and singles through SetValue, which stores them as strings, and CBool/CSng
            ' parse those strings back.
            PaperOrientation = CStr(key.GetValue("PaperOrientation"))
            MarginLeft = CSng(key.GetValue("PaperMarginsLeft"))
            MarginRight = CSng(key.GetValue("PaperMarginsRight"))
            MarginTop = CSng(key.GetValue("PaperMarginsTop"))
            MarginBottom = CSng(key.GetValue("PaperMarginsBottom"))
            PrintHeader = CStr(key.GetValue("PrintHeader"))
            PrintDate = CBool(key.GetValue("PrintDate"))
            PrintPageNumbers = CBool(key.GetValue("PrintPageNumbers"))
            PrintFilterCondition = CBool(key.GetValue("PrintFilterCondition"))
            FitToPage = CBool(key.GetValue("PrintFitToPage"))
            EnablePageBreaks = CBool(key.GetValue("PrintEnablePageBreaks"))
            ScalePercent = CInt(key.GetValue("ScalePercent"))
            ' Only the Default report reads PrintSystemName here; a missing value means True, and
            ' a missing ShowGridLines means False.
            If ReportKind = "" Then
                If Not key.GetValueNames.Contains("PrintSystemName") Then
                    PrintASInfo = True
                Else
                    PrintASInfo = CBool(key.GetValue("PrintSystemName"))
                End If
                If Not key.GetValueNames.Contains("ShowGridLines") Then
                    ShowLines = False
                Else
                    ShowLines = CBool(key.GetValue("ShowGridLines"))
                End If

            End If
        End If
        ' The Default key is opened separately so that a named report without its own value can
        ' inherit PrintCompanyName and ShowGridLines from it.
        Dim keyDefault As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SettingsHelper.RegistryKey & "\Print Settings\Default", False)

        ' Fallback chain: the report's own value, then the Default key's value (named reports
        ' only), then False. For example, "Invoice" with no PrintCompanyName value while Default
        ' stores True gives True.
        If key Is Nothing OrElse Not key.GetValueNames.Contains("PrintCompanyName") Then
            If ReportKind <> "" Then
                If Not IsNothing(keyDefault) AndAlso keyDefault.GetValueNames.Contains("PrintCompanyName") Then
                    PrintCompanyName = CBool(keyDefault.GetValue("PrintCompanyName"))
                Else
                    PrintCompanyName = False
                End If

            Else
                PrintCompanyName = False
            End If
        Else
            If Not IsNothing(key) Then
                PrintCompanyName = CBool(key.GetValue("PrintCompanyName"))
            Else
                PrintCompanyName = False
            End If
        End If

        ' Same chain as PrintCompanyName; for the Default report this repeats the ShowGridLines
        ' read above with the same outcome.
        If key Is Nothing OrElse Not key.GetValueNames.Contains("ShowGridLines") Then
            If ReportKind <> "" Then
                If Not IsNothing(keyDefault) AndAlso keyDefault.GetValueNames.Contains("ShowGridLines") Then
                    ShowLines = CBool(keyDefault.GetValue("ShowGridLines"))
                Else
                    ShowLines = False
                End If
            Else
                ShowLines = False
            End If
        Else
            If Not IsNothing(key) Then
                ShowLines = CBool(key.GetValue("ShowGridLines"))
            Else
                ShowLines = False
            End If
        End If

        ' Both handles are read-only and are released here; either may be Nothing if its subkey
        ' did not exist.
        If key IsNot Nothing Then key.Close()
        If keyDefault IsNot Nothing Then keyDefault.Close()
    End Sub
    ''' <summary>
    ''' CreateSubKey opens the subkey for writing, or creates it if absent, so saving works for a
    ''' report kind that has never been stored. Value names match those read in
    ''' GetConfigurationSettings, such as FitToPage saved as "PrintFitToPage".
    ''' </summary>
    Public Sub StoreSettings()

        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(SettingsHelper.RegistryKey & PrintSectionName & If(String.IsNullOrWhiteSpace(RepKind), "Default", RepKind))

        key.SetValue("PaperOrientation", PaperOrientation)
        key.SetValue("PaperMarginsLeft", MarginLeft)
        key.SetValue("PaperMarginsRight", MarginRight)
        key.SetValue("PaperMarginsTop", MarginTop)
        key.SetValue("PaperMarginsBottom", MarginBottom)
        key.SetValue("PrintHeader", PrintHeader)
        key.SetValue("PrintDate", PrintDate)
        key.SetValue("PrintPageNumbers", PrintPageNumbers)
        key.SetValue("PrintFilterCondition", PrintFilterCondition)
        key.SetValue("PrintFitToPage", FitToPage)
        key.SetValue("PrintEnablePageBreaks", EnablePageBreaks)
        key.SetValue("ScalePercent", ScalePercent)
        ' PrintSystemName is written only for the Default report, matching the only case where it
        ' is read.
        If RepKind = "" Then key.SetValue("PrintSystemName", PrintASInfo)

        ' Written for every report kind, so once a named report is saved it stops inheriting this
        ' value and ShowGridLines from Default.
        key.SetValue("PrintCompanyName", PrintCompanyName)

        key.SetValue("ShowGridLines", ShowLines)

        key.Close()

    End Sub
End Class

''' <summary>
''' Raises ValueChanged whenever a watched property on another object changes, including properties
''' without their own change event, by binding that property to the Value dependency property.
''' </summary>
Public NotInheritable Class PropertyChangeNotifier
    Inherits DependencyObject
    Implements IDisposable
    ''' <summary>
    ''' The metadata callback runs each time Value actually changes, whether through the binding or
    ''' through a direct set.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty =
        DependencyProperty.Register("Value", GetType(Object),
        GetType(PropertyChangeNotifier), New FrameworkPropertyMetadata(Nothing,
        New PropertyChangedCallback(AddressOf MyOnPropertyChanged)))

    ''' <summary>
    ''' PropertySource reads the source through this weak reference and returns Nothing once the
    ''' target has been collected.
    ''' </summary>
    Private _propertySource As WeakReference

    ''' <summary>
    ''' All three constructors pass a PropertyPath to Init, which validates it.
    ''' </summary>
    Public Sub New(propertySource As DependencyObject, path As String)
        Init(propertySource, New PropertyPath(path))
    End Sub

    Public Sub New(propertySource As DependencyObject, [property] As DependencyProperty)
        Init(propertySource, New PropertyPath([property]))
    End Sub

    Public Sub New(propertySource As DependencyObject, [property] As PropertyPath)
        Init(propertySource, [property])
    End Sub

    ''' <summary>
    ''' Both arguments are required. The binding is OneWay, so changes flow from the source into
    ''' Value and never back into the source.
    ''' </summary>
    Private Sub Init(propertySource As DependencyObject, [property] As PropertyPath)
        If propertySource Is Nothing Then
            Throw New ArgumentNullException("propertySource")
        End If
        If [property] Is Nothing Then
            Throw New ArgumentNullException("property")
        End If
        _propertySource = New WeakReference(propertySource)
        Dim myBinding As New Binding()
        myBinding.Path = [property]
        myBinding.Mode = BindingMode.OneWay
        myBinding.Source = propertySource
        ' Setting the binding transfers the current source value into Value, and every later
        ' change goes through MyOnPropertyChanged.
        BindingOperations.SetBinding(Me, ValueProperty, myBinding)
    End Sub

    ''' <summary>
    ''' Any failure while reading the weak reference or casting its target returns Nothing instead
    ''' of throwing.
    ''' </summary>
    Public ReadOnly Property PropertySource() As DependencyObject
        Get
            Try
                Return If(_propertySource.IsAlive,
                          CType(_propertySource.Target, DependencyObject),
                          Nothing)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The callback is registered only for this type, so d is always a PropertyChangeNotifier.
    ''' </summary>
    Private Shared Sub MyOnPropertyChanged(d As DependencyObject,
        e As DependencyPropertyChangedEventArgs)
        CType(d, PropertyChangeNotifier).raiseValueChanged()
    End Sub

    Private Sub raiseValueChanged()
        RaiseEvent ValueChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' A direct set raises ValueChanged like a bound update, but under standard WPF rules a local
    ''' value replaces the one-way binding.
    ''' </summary>
    Public Property Value() As Object
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Public Event ValueChanged(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Clearing the binding stops further ValueChanged events; handlers attached to the event are
    ''' not removed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        BindingOperations.ClearBinding(Me, ValueProperty)
    End Sub
End Class

''' <summary>
''' Search options shared through gFindInfo. The defaults are an empty pattern, forward direction,
''' partial-word matches and case-insensitive search.
''' </summary>
Public Class AsFindInfo
    Public Property Pattern As String = ""
    Public Property SearchDirection As FindDirection = FindDirection.Forward
    Public Property WholeWord As Boolean = False
    Public Property IgnoreCase As Boolean = True
    ''' <summary>
    ''' An ObservableCollection, so UI lists bound to the history update when entries are added or
    ''' removed.
    ''' </summary>
    Public History As New System.Collections.ObjectModel.ObservableCollection(Of String)
End Class
