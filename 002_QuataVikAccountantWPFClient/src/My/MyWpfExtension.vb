' Extends the My namespace of this WPF project with access to the running application, the host
' computer, the user, the log and the project's windows. Computer, User, Log and Windows each come
' from a provider that builds the object on first request. Application instead casts the running
' WPF application object. My.Windows returns a MyWindows object with one cached field per window
' type. Each property getter passes its field through Create__Instance__, which builds the window
' only when the field is Nothing, and the getter then stores the result back. Setters accept only
' Nothing or the already cached object, and Nothing is cleared through Dispose__Instance__, so the
' next read builds a fresh window.
Imports System.ComponentModel
Imports System.Windows

Namespace My
    ''' <summary>
    '''   Module used to define the properties that are available in the My Namespace for WPF
    ''' projects.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension

        ''' <summary>
        ''' ThreadSafeObjectProvider keeps its instance per thread and creates it on the first
        ''' GetInstance call on that thread. Two threads reading My.Computer, My.User, My.Log or
        ''' My.Windows therefore get separate objects rather than sharing one.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        ''' <summary>
        ''' The MyWindows object comes from a per-thread provider, so the window fields it caches
        ''' are per thread as well. A window created through My.Windows on one thread is never
        ''' handed back to code reading the same property on another thread.
        ''' </summary>
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)


        ''' <summary>
        '''   Returns information about the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Application
            Get
                ' CType yields Nothing when no WPF application object exists yet. It throws
                ' InvalidCastException if Application.Current is not of the Application type named
                ' in this property's return type. Code that reads My.Application before startup
                ' has to allow for Nothing.
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property

        ''' <summary>
        '''   Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                ' No Nothing check is needed: GetInstance constructs the Computer object itself
                ' the first time this thread asks for it.
                Return s_Computer.GetInstance()
            End Get
        End Property

        ''' <summary>
        '''   Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                ' Follows the same lazy path as Computer, so repeated reads on one thread return
                ' the same User object.
                Return s_User.GetInstance()
            End Get
        End Property

        ''' <summary>
        '''   Returns the Application Log.  Use the LogWrite method to write text to the log.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                ' Because the Log object comes from the provider, every read on a thread returns
                ' the same object rather than a new log each time.
                Return s_Log.GetInstance()
            End Get
        End Property

        ''' <summary>
        '''   Provides access to Window instances.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' Every My.Windows access starts here, so all the window caching below belongs to
                ' the one MyWindows object this returns for the current thread. DebuggerHidden
                ' keeps the debugger from stopping in this getter.
                Return s_Windows.GetInstance()
            End Get
        End Property


        ''' <summary>
        '''   Provides access to WPF Window instances.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows

            ''' <summary>
            ''' MyWindows keeps one cached instance per window type, each exposed as a property:
            ''' reading creates the window on demand, and assigning Nothing forgets it. The
            ''' properties are written out below, so no MyGroupCollection attribute has the
            ''' compiler generate them a second time. This ThreadStatic set gives each thread
            ''' its own record of types under construction. Do not give it an initializer, because
            ''' that would run once and leave every other thread with Nothing.
            ''' </summary>
            <ThreadStatic()> Private Shared s_WindowBeingCreated As Hashtable

            ''' <summary>
            ''' The cache fields are Public, so code can test whether a window has been built, as in
            ''' m_About IsNot Nothing, without the property getter creating one. EditorBrowsable
            ''' Never hides them from IntelliSense but not from the compiler.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_About As About
            ''' <summary>
            ''' Writing this field directly bypasses the setter's Nothing-only rule. The getter then
            ''' returns whatever object was stored, with no re-entrancy bookkeeping.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_RallenoContact As RallenoContact
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_CashInWindow As CashInWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_CashOutWindow As CashOutWindow
            ''' <summary>
            ''' The type is written with Global and its full namespace path, so the name resolves
            ''' the same way from inside the My namespace whatever Imports are in effect.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_CheckIntegrityWindow As Global.QuataVik.Accountant.WPFClient.Integrity.CheckIntegrityWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_CurrencyConversionWindow As CurrencyConversionWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_DatabaseArchivationWindow As DatabaseArchivationWindow
            ''' <summary>
            ''' Also fully qualified. Create__Instance__ infers T from this declared type, so the
            ''' type itself is the Hashtable key used while the window is being built.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_EmployeeDocumentWindow As Global.QuataVik.Accountant.WPFClient.Directories.EmployeeDocumentWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_EntriesDialogWindow As EntriesDialogWindow
            ''' <summary>
            ''' Fully qualified like the other window types that live in their own namespaces. The
            ''' property below repeats the same long type name for its getter and setter.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_ExportDataWindow As Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_FAAMT_AmortisationDocumentWindow As FAAMT_AmortisationDocumentWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_FAMOV_MovementDocumentWindow As FAMOV_MovementDocumentWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_FAREC_RVL_PRTDocumentWindow As FAREC_RVL_PRTDocumentWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_FAStockTakingWindow As FAStockTakingWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_FASTR_StartDateDocumentWindow As FASTR_StartDateDocumentWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_HR_InOrderWindow As HR_InOrderWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_HR_OffOrderWindow As HR_OffOrderWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_HR_TransferOrderWindow As HR_TransferOrderWindow
            ''' <summary>
            ''' The dialog type sits in a nested namespace and is cached exactly like a window,
            ''' because the cache only needs a Window subclass with a public parameterless
            ''' constructor.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_ImportExchangeRatesDialog As Global.QuataVik.Accountant.WPFClient.InternetBank.cba.ImportExchangeRatesDialog
            ''' <summary>
            ''' Same handling as the dialog above: qualified by full path and cached as a single
            ''' instance per MyWindows object.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_ImportTransactionsDialog As Global.QuataVik.Accountant.WPFClient.InternetBank.ImportTransactionsDialog
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_InvNumDocumentWindow As InvNumDocumentWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_InvoiceForPayWindow As InvoiceForPayWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_LoginWindow As LoginWindow
            ''' <summary>
            ''' This field caches the MainWindow type only. Nothing in this file reads or writes the
            ''' WPF Application.MainWindow property, so the two can refer to different objects.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MainWindow As MainWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MaterialDocumentWindow As MaterialDocumentWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MemOrderWindow As MemOrderWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MTComplectationWindow As MTComplectationWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MTDecomplectationWindow As MTDecomplectationWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MTExpenseWindow As MTExpenseWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MTImportDeclarationWindow As MTImportDeclarationWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MTIncomeGEWindow As MTIncomeGEWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MTIncomeRemWindow As MTIncomeRemWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MTInvoiceGEWindow As MTInvoiceGEWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MTInvoiceRetailGEWindow As MTInvoiceRetailGEWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MTInvoiceUnitGEWindow As MTInvoiceUnitGEWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MTMoveGEWindow As MTMoveGEWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MTOverheadExpWindow As MTOverheadExpWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MTReturnFromCustomerWindow As MTReturnFromCustomerWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MTReturnToSupplierGEWindow As MTReturnToSupplierGEWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MTRevaluationWindow As MTRevaluationWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MTStockTakingWindow As MTStockTakingWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_MTVATCorrectionWindow As MTVATCorrectionWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_OptionsWindow As OptionsWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_PartnerDocumentWindow As PartnerDocumentWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_PatternDefinitionWindow As PatternDefinitionWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_PayOrdWindow As PayOrdWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_QWExploitWindow As QWExploitWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_QWIncomeRemWindow As QWIncomeRemWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_QWMoveWindow As QWMoveWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_QWOffWindow As QWOffWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_ReceivedServiceWindow As ReceivedServiceWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_ReconciliationStatementWindow As ReconciliationStatementWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_ServiceDocumentWindow As ServiceDocumentWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_SyntAccPartGroupRevaluationWindow As SyntAccPartGroupRevaluationWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_SyntheticAccountWindow As SyntheticAccountWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_WG_AbsencesWindow As WG_AbsencesWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_WG_AffirmWagesWindow As WG_AffirmWagesWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_WG_AutoFeeHoldWindow As WG_AutoFeeHoldWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_WG_ConstFeeHoldWindow As WG_ConstFeeHoldWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_WG_PaymentsFromAccWindow As WG_PaymentsFromAccWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_WG_PaymentsWindow As WG_PaymentsWindow
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_WG_SyntEntriesWindow As WG_SyntEntriesWindow
            ''' <summary>
            ''' Adding a window type needs both a field and a property on the same pattern. The type
            ''' also needs a public parameterless constructor, or the call to Create__Instance__
            ''' fails to compile against its New constraint.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public m_WG_VacationBenefitCalcGEWindow As WG_VacationBenefitCalcGEWindow


            ''' <summary>
            ''' About shows the pattern every property below repeats. The getter stores
            ''' Create__Instance__'s result back into m_About, and the setter accepts only Nothing
            ''' or the object already cached.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property About() As About
                Get
                    ' Writing the result back is what makes the cache stick. On the first read
                    ' m_About is Nothing, so a new About is built and stored, and the second read
                    ' gets the stored object back unchanged. If the About constructor throws, the
                    ' assignment never happens and m_About stays Nothing.
                    m_About = Create__Instance__(m_About)
                    Return m_About
                End Get
                Set(ByVal value As About)
                    ' The comparison is by reference, so two cases exit quietly: assigning Nothing
                    ' when nothing is cached, and assigning back the very object the getter
                    ' returned, as in My.Windows.About = My.Windows.About. This test has to come
                    ' before the next one, or assigning back the cached object would throw.
                    If value Is m_About Then Exit Property
                    ' Any other window object is rejected, including a new About built elsewhere,
                    ' so the cached instance can only ever come from Create__Instance__.
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    ' Reached only when Nothing is assigned while a window is cached. The field is
                    ' passed ByRef and cleared, and the next read builds a new About.
                    Dispose__Instance__(m_About)
                End Set
            End Property

            ''' <summary>
            ''' Lazily created RallenoContact, following the same rules as About: only Nothing may
            ''' be assigned.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property RallenoContact() As RallenoContact
                Get
                    ' If the RallenoContact constructor itself reads My.Windows.RallenoContact,
                    ' this call throws InvalidOperationException, because the type is still listed
                    ' as under construction for this thread.
                    m_RallenoContact = Create__Instance__(m_RallenoContact)
                    Return m_RallenoContact
                End Get
                Set(ByVal value As RallenoContact)
                    If value Is m_RallenoContact Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_RallenoContact)
                End Set
            End Property

            ''' <summary>
            ''' If the cached CashInWindow was closed, reading the property still returns that same
            ''' closed object, because the getter does not check the window's state. Assigning
            ''' Nothing first is the way to get a new one.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property CashInWindow() As CashInWindow
                Get
                    m_CashInWindow = Create__Instance__(m_CashInWindow)
                    Return m_CashInWindow
                End Get
                Set(ByVal value As CashInWindow)
                    If value Is m_CashInWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_CashInWindow)
                End Set
            End Property

            ''' <summary>
            ''' Clearing CashOutWindow through its setter leaves m_CashInWindow and every other
            ''' field untouched, because each property only ever passes its own field ByRef.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property CashOutWindow() As CashOutWindow
                Get
                    m_CashOutWindow = Create__Instance__(m_CashOutWindow)
                    Return m_CashOutWindow
                End Get
                Set(ByVal value As CashOutWindow)
                    If value Is m_CashOutWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_CashOutWindow)
                End Set
            End Property

            ''' <summary>
            ''' Declared with its full namespace path. T is inferred from the field's type, so the
            ''' CheckIntegrityWindow type is what gets marked while its constructor runs.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property CheckIntegrityWindow() As Global.QuataVik.Accountant.WPFClient.Integrity.CheckIntegrityWindow
                Get
                    m_CheckIntegrityWindow = Create__Instance__(m_CheckIntegrityWindow)
                    Return m_CheckIntegrityWindow
                End Get
                Set(ByVal value As Global.QuataVik.Accountant.WPFClient.Integrity.CheckIntegrityWindow)
                    If value Is m_CheckIntegrityWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_CheckIntegrityWindow)
                End Set
            End Property

            ''' <summary>
            ''' An exception from the CurrencyConversionWindow constructor passes straight through
            ''' this getter to the caller. The under-construction mark is removed in
            ''' Create__Instance__'s Finally block, so a later read can try again.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property CurrencyConversionWindow() As CurrencyConversionWindow
                Get
                    m_CurrencyConversionWindow = Create__Instance__(m_CurrencyConversionWindow)
                    Return m_CurrencyConversionWindow
                End Get
                Set(ByVal value As CurrencyConversionWindow)
                    If value Is m_CurrencyConversionWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_CurrencyConversionWindow)
                End Set
            End Property

            ''' <summary>
            ''' Assigning a non-Nothing window that differs from m_DatabaseArchivationWindow throws
            ''' ArgumentException before the field is touched, so a failed assignment leaves the
            ''' cache as it was.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property DatabaseArchivationWindow() As DatabaseArchivationWindow
                Get
                    m_DatabaseArchivationWindow = Create__Instance__(m_DatabaseArchivationWindow)
                    Return m_DatabaseArchivationWindow
                End Get
                Set(ByVal value As DatabaseArchivationWindow)
                    If value Is m_DatabaseArchivationWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_DatabaseArchivationWindow)
                End Set
            End Property

            ''' <summary>
            ''' Only the getter can put an EmployeeDocumentWindow into m_EmployeeDocumentWindow,
            ''' through Create__Instance__. The setter path can only keep or clear it.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property EmployeeDocumentWindow() As Global.QuataVik.Accountant.WPFClient.Directories.EmployeeDocumentWindow
                Get
                    m_EmployeeDocumentWindow = Create__Instance__(m_EmployeeDocumentWindow)
                    Return m_EmployeeDocumentWindow
                End Get
                Set(ByVal value As Global.QuataVik.Accountant.WPFClient.Directories.EmployeeDocumentWindow)
                    If value Is m_EmployeeDocumentWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_EmployeeDocumentWindow)
                End Set
            End Property

            ''' <summary>
            ''' Suppose the EntriesDialogWindow constructor reads a different window's property,
            ''' such as My.Windows.MainWindow. That nested creation is allowed, because the
            ''' Hashtable keys differ by type. Only a read of EntriesDialogWindow from within its
            ''' own constructor is refused.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property EntriesDialogWindow() As EntriesDialogWindow
                Get
                    m_EntriesDialogWindow = Create__Instance__(m_EntriesDialogWindow)
                    Return m_EntriesDialogWindow
                End Get
                Set(ByVal value As EntriesDialogWindow)
                    If value Is m_EntriesDialogWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_EntriesDialogWindow)
                End Set
            End Property

            ''' <summary>
            ''' After the first read on a thread, the Hashtable no longer contains ExportDataWindow.
            ''' It is listed only while New runs, and the Finally block removes it before the getter
            ''' returns.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property ExportDataWindow() As Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataWindow
                Get
                    m_ExportDataWindow = Create__Instance__(m_ExportDataWindow)
                    Return m_ExportDataWindow
                End Get
                Set(ByVal value As Global.QuataVik.Accountant.WPFClient.ExportData.ExportDataWindow)
                    If value Is m_ExportDataWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_ExportDataWindow)
                End Set
            End Property

            ''' <summary>
            ''' Each getter must store into the same field it passes in. A getter that stored into
            ''' another field would leave this one Nothing and build a new window on every read.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property FAAMT_AmortisationDocumentWindow() As FAAMT_AmortisationDocumentWindow
                Get
                    m_FAAMT_AmortisationDocumentWindow = Create__Instance__(m_FAAMT_AmortisationDocumentWindow)
                    Return m_FAAMT_AmortisationDocumentWindow
                End Get
                Set(ByVal value As FAAMT_AmortisationDocumentWindow)
                    If value Is m_FAAMT_AmortisationDocumentWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_FAAMT_AmortisationDocumentWindow)
                End Set
            End Property

            ''' <summary>
            ''' Assigning Nothing a second time, after the window was already cleared, hits the Is
            ''' test (Nothing Is Nothing) and exits before Dispose__Instance__ runs.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property FAMOV_MovementDocumentWindow() As FAMOV_MovementDocumentWindow
                Get
                    m_FAMOV_MovementDocumentWindow = Create__Instance__(m_FAMOV_MovementDocumentWindow)
                    Return m_FAMOV_MovementDocumentWindow
                End Get
                Set(ByVal value As FAMOV_MovementDocumentWindow)
                    If value Is m_FAMOV_MovementDocumentWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_FAMOV_MovementDocumentWindow)
                End Set
            End Property

            ''' <summary>
            ''' New FAREC_RVL_PRTDocumentWindow runs on whichever thread reads this property. WPF
            ''' refuses to construct windows on a thread that is not STA, and that failure would
            ''' surface from this getter.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property FAREC_RVL_PRTDocumentWindow() As FAREC_RVL_PRTDocumentWindow
                Get
                    m_FAREC_RVL_PRTDocumentWindow = Create__Instance__(m_FAREC_RVL_PRTDocumentWindow)
                    Return m_FAREC_RVL_PRTDocumentWindow
                End Get
                Set(ByVal value As FAREC_RVL_PRTDocumentWindow)
                    If value Is m_FAREC_RVL_PRTDocumentWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_FAREC_RVL_PRTDocumentWindow)
                End Set
            End Property

            ''' <summary>
            ''' Each MyWindows object has a single m_FAStockTakingWindow field, so the cache holds
            ''' at most one window of this type per thread, never several open copies.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property FAStockTakingWindow() As FAStockTakingWindow
                Get
                    m_FAStockTakingWindow = Create__Instance__(m_FAStockTakingWindow)
                    Return m_FAStockTakingWindow
                End Get
                Set(ByVal value As FAStockTakingWindow)
                    If value Is m_FAStockTakingWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_FAStockTakingWindow)
                End Set
            End Property

            ''' <summary>
            ''' Assigning the instance the property already holds does nothing, so code can pass the
            ''' current value back through the property without a special case.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property FASTR_StartDateDocumentWindow() As FASTR_StartDateDocumentWindow
                Get
                    m_FASTR_StartDateDocumentWindow = Create__Instance__(m_FASTR_StartDateDocumentWindow)
                    Return m_FASTR_StartDateDocumentWindow
                End Get
                Set(ByVal value As FASTR_StartDateDocumentWindow)
                    If value Is m_FASTR_StartDateDocumentWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_FASTR_StartDateDocumentWindow)
                End Set
            End Property

            ''' <summary>
            ''' To clear a cached window, assign Nothing: it fails the Is test, passes the IsNot
            ''' Nothing test, and m_HR_InOrderWindow is set to Nothing. The next read then finds
            ''' Nothing and constructs a new HR_InOrderWindow.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property HR_InOrderWindow() As HR_InOrderWindow
                Get
                    m_HR_InOrderWindow = Create__Instance__(m_HR_InOrderWindow)
                    Return m_HR_InOrderWindow
                End Get
                Set(ByVal value As HR_InOrderWindow)
                    If value Is m_HR_InOrderWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_HR_InOrderWindow)
                End Set
            End Property

            ''' <summary>
            ''' The ArgumentException message does not name the property. The stack trace shows
            ''' which setter raised it.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property HR_OffOrderWindow() As HR_OffOrderWindow
                Get
                    m_HR_OffOrderWindow = Create__Instance__(m_HR_OffOrderWindow)
                    Return m_HR_OffOrderWindow
                End Get
                Set(ByVal value As HR_OffOrderWindow)
                    If value Is m_HR_OffOrderWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_HR_OffOrderWindow)
                End Set
            End Property

            ''' <summary>
            ''' Two reads with no assignment between them return the same HR_TransferOrderWindow.
            ''' Two reads with Nothing assigned between them return two distinct objects.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property HR_TransferOrderWindow() As HR_TransferOrderWindow
                Get
                    m_HR_TransferOrderWindow = Create__Instance__(m_HR_TransferOrderWindow)
                    Return m_HR_TransferOrderWindow
                End Get
                Set(ByVal value As HR_TransferOrderWindow)
                    If value Is m_HR_TransferOrderWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_HR_TransferOrderWindow)
                End Set
            End Property

            ''' <summary>
            ''' The getter treats this dialog like any other window and does not check whether it is
            ''' still open before returning the cached object.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property ImportExchangeRatesDialog() As Global.QuataVik.Accountant.WPFClient.InternetBank.cba.ImportExchangeRatesDialog
                Get
                    m_ImportExchangeRatesDialog = Create__Instance__(m_ImportExchangeRatesDialog)
                    Return m_ImportExchangeRatesDialog
                End Get
                Set(ByVal value As Global.QuataVik.Accountant.WPFClient.InternetBank.cba.ImportExchangeRatesDialog)
                    If value Is m_ImportExchangeRatesDialog Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_ImportExchangeRatesDialog)
                End Set
            End Property

            ''' <summary>
            ''' The cached field keeps the dialog object alive after it is closed, until Nothing is
            ''' assigned to this property.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property ImportTransactionsDialog() As Global.QuataVik.Accountant.WPFClient.InternetBank.ImportTransactionsDialog
                Get
                    m_ImportTransactionsDialog = Create__Instance__(m_ImportTransactionsDialog)
                    Return m_ImportTransactionsDialog
                End Get
                Set(ByVal value As Global.QuataVik.Accountant.WPFClient.InternetBank.ImportTransactionsDialog)
                    If value Is m_ImportTransactionsDialog Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_ImportTransactionsDialog)
                End Set
            End Property

            ''' <summary>
            ''' The getter does no work beyond the Nothing test inside Create__Instance__ once
            ''' m_InvNumDocumentWindow is set, so repeated reads are cheap.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property InvNumDocumentWindow() As InvNumDocumentWindow
                Get
                    m_InvNumDocumentWindow = Create__Instance__(m_InvNumDocumentWindow)
                    Return m_InvNumDocumentWindow
                End Get
                Set(ByVal value As InvNumDocumentWindow)
                    If value Is m_InvNumDocumentWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_InvNumDocumentWindow)
                End Set
            End Property

            ''' <summary>
            ''' If a constructor lower in the call chain reads My.Windows.InvoiceForPayWindow while
            ''' InvoiceForPayWindow is already being built on this thread, the read fails with
            ''' InvalidOperationException rather than returning a half-built window.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property InvoiceForPayWindow() As InvoiceForPayWindow
                Get
                    m_InvoiceForPayWindow = Create__Instance__(m_InvoiceForPayWindow)
                    Return m_InvoiceForPayWindow
                End Get
                Set(ByVal value As InvoiceForPayWindow)
                    If value Is m_InvoiceForPayWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_InvoiceForPayWindow)
                End Set
            End Property

            ''' <summary>
            ''' Clearing m_LoginWindow drops only this cache's reference. Other references the
            ''' program holds to the same window object remain valid.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property LoginWindow() As LoginWindow
                Get
                    m_LoginWindow = Create__Instance__(m_LoginWindow)
                    Return m_LoginWindow
                End Get
                Set(ByVal value As LoginWindow)
                    If value Is m_LoginWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_LoginWindow)
                End Set
            End Property

            ''' <summary>
            ''' A MainWindow built here is registered nowhere else by this code. The property simply
            ''' keeps it in m_MainWindow until Nothing is assigned.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MainWindow() As MainWindow
                Get
                    m_MainWindow = Create__Instance__(m_MainWindow)
                    Return m_MainWindow
                End Get
                Set(ByVal value As MainWindow)
                    If value Is m_MainWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MainWindow)
                End Set
            End Property

            ''' <summary>
            ''' Same lazy pattern. An exception thrown while building the window leaves
            ''' m_MaterialDocumentWindow as Nothing, so the failed object is never cached.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MaterialDocumentWindow() As MaterialDocumentWindow
                Get
                    m_MaterialDocumentWindow = Create__Instance__(m_MaterialDocumentWindow)
                    Return m_MaterialDocumentWindow
                End Get
                Set(ByVal value As MaterialDocumentWindow)
                    If value Is m_MaterialDocumentWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MaterialDocumentWindow)
                End Set
            End Property

            ''' <summary>
            ''' Setting MemOrderWindow to a freshly constructed MemOrderWindow throws, so windows
            ''' created with New elsewhere cannot replace the cached one.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MemOrderWindow() As MemOrderWindow
                Get
                    m_MemOrderWindow = Create__Instance__(m_MemOrderWindow)
                    Return m_MemOrderWindow
                End Get
                Set(ByVal value As MemOrderWindow)
                    If value Is m_MemOrderWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MemOrderWindow)
                End Set
            End Property

            ''' <summary>
            ''' The first read on a thread allocates that thread's Hashtable if no earlier window
            ''' creation has done so, then builds the window.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MTComplectationWindow() As MTComplectationWindow
                Get
                    m_MTComplectationWindow = Create__Instance__(m_MTComplectationWindow)
                    Return m_MTComplectationWindow
                End Get
                Set(ByVal value As MTComplectationWindow)
                    If value Is m_MTComplectationWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MTComplectationWindow)
                End Set
            End Property

            ''' <summary>
            ''' Independent of MTComplectationWindow: each has its own field and its own Hashtable
            ''' key, so building one never blocks the other.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MTDecomplectationWindow() As MTDecomplectationWindow
                Get
                    m_MTDecomplectationWindow = Create__Instance__(m_MTDecomplectationWindow)
                    Return m_MTDecomplectationWindow
                End Get
                Set(ByVal value As MTDecomplectationWindow)
                    If value Is m_MTDecomplectationWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MTDecomplectationWindow)
                End Set
            End Property

            ''' <summary>
            ''' Reading MTExpenseWindow from inside another window's constructor is allowed, as long
            ''' as MTExpenseWindow is not itself being built on the same thread at that moment.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MTExpenseWindow() As MTExpenseWindow
                Get
                    m_MTExpenseWindow = Create__Instance__(m_MTExpenseWindow)
                    Return m_MTExpenseWindow
                End Get
                Set(ByVal value As MTExpenseWindow)
                    If value Is m_MTExpenseWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MTExpenseWindow)
                End Set
            End Property

            ''' <summary>
            ''' The setter's order matters: the identity test runs first, then the Nothing-only
            ''' test, then the clear. Reordering the first two would make assigning back the cached
            ''' window throw.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MTImportDeclarationWindow() As MTImportDeclarationWindow
                Get
                    m_MTImportDeclarationWindow = Create__Instance__(m_MTImportDeclarationWindow)
                    Return m_MTImportDeclarationWindow
                End Get
                Set(ByVal value As MTImportDeclarationWindow)
                    If value Is m_MTImportDeclarationWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MTImportDeclarationWindow)
                End Set
            End Property

            ''' <summary>
            ''' After a clear, m_MTIncomeGEWindow is Nothing, so the next read takes
            ''' Create__Instance__'s construction branch and the new window starts with whatever
            ''' state its constructor gives it.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MTIncomeGEWindow() As MTIncomeGEWindow
                Get
                    m_MTIncomeGEWindow = Create__Instance__(m_MTIncomeGEWindow)
                    Return m_MTIncomeGEWindow
                End Get
                Set(ByVal value As MTIncomeGEWindow)
                    If value Is m_MTIncomeGEWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MTIncomeGEWindow)
                End Set
            End Property

            ''' <summary>
            ''' One instance per thread: two threads reading MTIncomeRemWindow each get their own
            ''' window, built on their own thread.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MTIncomeRemWindow() As MTIncomeRemWindow
                Get
                    m_MTIncomeRemWindow = Create__Instance__(m_MTIncomeRemWindow)
                    Return m_MTIncomeRemWindow
                End Get
                Set(ByVal value As MTIncomeRemWindow)
                    If value Is m_MTIncomeRemWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MTIncomeRemWindow)
                End Set
            End Property

            ''' <summary>
            ''' Window construction runs synchronously inside this getter, so the first read costs
            ''' as much as the MTInvoiceGEWindow constructor does.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MTInvoiceGEWindow() As MTInvoiceGEWindow
                Get
                    m_MTInvoiceGEWindow = Create__Instance__(m_MTInvoiceGEWindow)
                    Return m_MTInvoiceGEWindow
                End Get
                Set(ByVal value As MTInvoiceGEWindow)
                    If value Is m_MTInvoiceGEWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MTInvoiceGEWindow)
                End Set
            End Property

            ''' <summary>
            ''' The cached object is returned as is, with no check that it is still usable, so the
            ''' caller decides whether to show, activate or reset it.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MTInvoiceRetailGEWindow() As MTInvoiceRetailGEWindow
                Get
                    m_MTInvoiceRetailGEWindow = Create__Instance__(m_MTInvoiceRetailGEWindow)
                    Return m_MTInvoiceRetailGEWindow
                End Get
                Set(ByVal value As MTInvoiceRetailGEWindow)
                    If value Is m_MTInvoiceRetailGEWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MTInvoiceRetailGEWindow)
                End Set
            End Property

            ''' <summary>
            ''' If MTInvoiceUnitGEWindow's constructor throws, that exception reaches the reader
            ''' unchanged, and the next read attempts construction again from scratch.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MTInvoiceUnitGEWindow() As MTInvoiceUnitGEWindow
                Get
                    m_MTInvoiceUnitGEWindow = Create__Instance__(m_MTInvoiceUnitGEWindow)
                    Return m_MTInvoiceUnitGEWindow
                End Get
                Set(ByVal value As MTInvoiceUnitGEWindow)
                    If value Is m_MTInvoiceUnitGEWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MTInvoiceUnitGEWindow)
                End Set
            End Property

            ''' <summary>
            ''' Assigning Nothing forgets the window, but if that window is still on screen it keeps
            ''' running; a later read creates a second, separate MTMoveGEWindow.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MTMoveGEWindow() As MTMoveGEWindow
                Get
                    m_MTMoveGEWindow = Create__Instance__(m_MTMoveGEWindow)
                    Return m_MTMoveGEWindow
                End Get
                Set(ByVal value As MTMoveGEWindow)
                    If value Is m_MTMoveGEWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MTMoveGEWindow)
                End Set
            End Property

            ''' <summary>
            ''' Nothing is the only value that changes this property through its setter; every other
            ''' value either matches the cache and is ignored, or throws.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MTOverheadExpWindow() As MTOverheadExpWindow
                Get
                    m_MTOverheadExpWindow = Create__Instance__(m_MTOverheadExpWindow)
                    Return m_MTOverheadExpWindow
                End Get
                Set(ByVal value As MTOverheadExpWindow)
                    If value Is m_MTOverheadExpWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MTOverheadExpWindow)
                End Set
            End Property

            ''' <summary>
            ''' Create__Instance__ is Shared and returns the window rather than writing the field.
            ''' The assignment in this getter is the only place the cache is filled.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MTReturnFromCustomerWindow() As MTReturnFromCustomerWindow
                Get
                    m_MTReturnFromCustomerWindow = Create__Instance__(m_MTReturnFromCustomerWindow)
                    Return m_MTReturnFromCustomerWindow
                End Get
                Set(ByVal value As MTReturnFromCustomerWindow)
                    If value Is m_MTReturnFromCustomerWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MTReturnFromCustomerWindow)
                End Set
            End Property

            ''' <summary>
            ''' Like every other cache field, m_MTReturnToSupplierGEWindow is only read by the
            ''' Nothing test until the first read builds the window.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MTReturnToSupplierGEWindow() As MTReturnToSupplierGEWindow
                Get
                    m_MTReturnToSupplierGEWindow = Create__Instance__(m_MTReturnToSupplierGEWindow)
                    Return m_MTReturnToSupplierGEWindow
                End Get
                Set(ByVal value As MTReturnToSupplierGEWindow)
                    If value Is m_MTReturnToSupplierGEWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MTReturnToSupplierGEWindow)
                End Set
            End Property

            ''' <summary>
            ''' Reading the property from the MTRevaluationWindow constructor itself throws
            ''' InvalidOperationException. Code that needs the instance there can use Me instead.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MTRevaluationWindow() As MTRevaluationWindow
                Get
                    m_MTRevaluationWindow = Create__Instance__(m_MTRevaluationWindow)
                    Return m_MTRevaluationWindow
                End Get
                Set(ByVal value As MTRevaluationWindow)
                    If value Is m_MTRevaluationWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MTRevaluationWindow)
                End Set
            End Property

            ''' <summary>
            ''' An m_MTStockTakingWindow already holding a window skips the Hashtable entirely, so
            ''' the re-entrancy check applies only to first construction.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MTStockTakingWindow() As MTStockTakingWindow
                Get
                    m_MTStockTakingWindow = Create__Instance__(m_MTStockTakingWindow)
                    Return m_MTStockTakingWindow
                End Get
                Set(ByVal value As MTStockTakingWindow)
                    If value Is m_MTStockTakingWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MTStockTakingWindow)
                End Set
            End Property

            ''' <summary>
            ''' The setter throws ArgumentException for any foreign instance, even one of exactly
            ''' this type, so there is no way to inject a preconfigured window through the property.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property MTVATCorrectionWindow() As MTVATCorrectionWindow
                Get
                    m_MTVATCorrectionWindow = Create__Instance__(m_MTVATCorrectionWindow)
                    Return m_MTVATCorrectionWindow
                End Get
                Set(ByVal value As MTVATCorrectionWindow)
                    If value Is m_MTVATCorrectionWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_MTVATCorrectionWindow)
                End Set
            End Property

            ''' <summary>
            ''' On a first read, OptionsWindow is added to the thread's Hashtable, the constructor
            ''' runs, and the Finally block removes it. Only then does the getter store the window
            ''' into m_OptionsWindow.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property OptionsWindow() As OptionsWindow
                Get
                    m_OptionsWindow = Create__Instance__(m_OptionsWindow)
                    Return m_OptionsWindow
                End Get
                Set(ByVal value As OptionsWindow)
                    If value Is m_OptionsWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_OptionsWindow)
                End Set
            End Property

            ''' <summary>
            ''' The window is constructed with its parameterless constructor only, so any setup it
            ''' needs after creation has to be done by the code that reads the property.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property PartnerDocumentWindow() As PartnerDocumentWindow
                Get
                    m_PartnerDocumentWindow = Create__Instance__(m_PartnerDocumentWindow)
                    Return m_PartnerDocumentWindow
                End Get
                Set(ByVal value As PartnerDocumentWindow)
                    If value Is m_PartnerDocumentWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_PartnerDocumentWindow)
                End Set
            End Property

            ''' <summary>
            ''' Clearing this property does not affect a PatternDefinitionWindow that some other
            ''' code is holding; that code keeps using the old object.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property PatternDefinitionWindow() As PatternDefinitionWindow
                Get
                    m_PatternDefinitionWindow = Create__Instance__(m_PatternDefinitionWindow)
                    Return m_PatternDefinitionWindow
                End Get
                Set(ByVal value As PatternDefinitionWindow)
                    If value Is m_PatternDefinitionWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_PatternDefinitionWindow)
                End Set
            End Property

            ''' <summary>
            ''' Same pattern; PayOrdWindow must keep a public parameterless constructor, since
            ''' Create__Instance__ requires one.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property PayOrdWindow() As PayOrdWindow
                Get
                    m_PayOrdWindow = Create__Instance__(m_PayOrdWindow)
                    Return m_PayOrdWindow
                End Get
                Set(ByVal value As PayOrdWindow)
                    If value Is m_PayOrdWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_PayOrdWindow)
                End Set
            End Property

            ''' <summary>
            ''' A thread that has never built a window has a Nothing s_WindowBeingCreated. Reading
            ''' QWExploitWindow there creates the table before adding the key.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property QWExploitWindow() As QWExploitWindow
                Get
                    m_QWExploitWindow = Create__Instance__(m_QWExploitWindow)
                    Return m_QWExploitWindow
                End Get
                Set(ByVal value As QWExploitWindow)
                    If value Is m_QWExploitWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_QWExploitWindow)
                End Set
            End Property

            ''' <summary>
            ''' Once built, m_QWIncomeRemWindow holds the window until Nothing is assigned or the
            ''' owning MyWindows object goes away with its thread's provider.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property QWIncomeRemWindow() As QWIncomeRemWindow
                Get
                    m_QWIncomeRemWindow = Create__Instance__(m_QWIncomeRemWindow)
                    Return m_QWIncomeRemWindow
                End Get
                Set(ByVal value As QWIncomeRemWindow)
                    If value Is m_QWIncomeRemWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_QWIncomeRemWindow)
                End Set
            End Property

            ''' <summary>
            ''' Reading this property while QWMoveWindow is mid-construction on another thread is
            ''' not refused, because each thread checks only its own Hashtable.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property QWMoveWindow() As QWMoveWindow
                Get
                    m_QWMoveWindow = Create__Instance__(m_QWMoveWindow)
                    Return m_QWMoveWindow
                End Get
                Set(ByVal value As QWMoveWindow)
                    If value Is m_QWMoveWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_QWMoveWindow)
                End Set
            End Property

            ''' <summary>
            ''' As with every setter here, passing the cached QWOffWindow back in is treated as no
            ''' change and returns before any exception check.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property QWOffWindow() As QWOffWindow
                Get
                    m_QWOffWindow = Create__Instance__(m_QWOffWindow)
                    Return m_QWOffWindow
                End Get
                Set(ByVal value As QWOffWindow)
                    If value Is m_QWOffWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_QWOffWindow)
                End Set
            End Property

            ''' <summary>
            ''' If the ReceivedServiceWindow constructor reads several other window properties, each
            ''' nested type is added and removed in turn. The table is empty again once this getter
            ''' returns.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property ReceivedServiceWindow() As ReceivedServiceWindow
                Get
                    m_ReceivedServiceWindow = Create__Instance__(m_ReceivedServiceWindow)
                    Return m_ReceivedServiceWindow
                End Get
                Set(ByVal value As ReceivedServiceWindow)
                    If value Is m_ReceivedServiceWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_ReceivedServiceWindow)
                End Set
            End Property

            ''' <summary>
            ''' Assigning a different ReconciliationStatementWindow fails with ArgumentException and
            ''' leaves the old cached window in place.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property ReconciliationStatementWindow() As ReconciliationStatementWindow
                Get
                    m_ReconciliationStatementWindow = Create__Instance__(m_ReconciliationStatementWindow)
                    Return m_ReconciliationStatementWindow
                End Get
                Set(ByVal value As ReconciliationStatementWindow)
                    If value Is m_ReconciliationStatementWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_ReconciliationStatementWindow)
                End Set
            End Property

            ''' <summary>
            ''' The getter is the only creation point for this cache; m_ServiceDocumentWindow never
            ''' changes except through it, through assigning Nothing, or through a direct field
            ''' write.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property ServiceDocumentWindow() As ServiceDocumentWindow
                Get
                    m_ServiceDocumentWindow = Create__Instance__(m_ServiceDocumentWindow)
                    Return m_ServiceDocumentWindow
                End Get
                Set(ByVal value As ServiceDocumentWindow)
                    If value Is m_ServiceDocumentWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_ServiceDocumentWindow)
                End Set
            End Property

            ''' <summary>
            ''' With a window cached, a read returns it straight from the Else branch of
            ''' Create__Instance__, so no Hashtable lookup happens on later reads.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property SyntAccPartGroupRevaluationWindow() As SyntAccPartGroupRevaluationWindow
                Get
                    m_SyntAccPartGroupRevaluationWindow = Create__Instance__(m_SyntAccPartGroupRevaluationWindow)
                    Return m_SyntAccPartGroupRevaluationWindow
                End Get
                Set(ByVal value As SyntAccPartGroupRevaluationWindow)
                    If value Is m_SyntAccPartGroupRevaluationWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_SyntAccPartGroupRevaluationWindow)
                End Set
            End Property

            ''' <summary>
            ''' Cleared and recreated windows are distinct objects, so references obtained before a
            ''' clear do not follow the new SyntheticAccountWindow.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property SyntheticAccountWindow() As SyntheticAccountWindow
                Get
                    m_SyntheticAccountWindow = Create__Instance__(m_SyntheticAccountWindow)
                    Return m_SyntheticAccountWindow
                End Get
                Set(ByVal value As SyntheticAccountWindow)
                    If value Is m_SyntheticAccountWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_SyntheticAccountWindow)
                End Set
            End Property

            ''' <summary>
            ''' A constructor exception leaves m_WG_AbsencesWindow Nothing and the type unmarked, so
            ''' the next read retries construction rather than failing with the re-entrancy error.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property WG_AbsencesWindow() As WG_AbsencesWindow
                Get
                    m_WG_AbsencesWindow = Create__Instance__(m_WG_AbsencesWindow)
                    Return m_WG_AbsencesWindow
                End Get
                Set(ByVal value As WG_AbsencesWindow)
                    If value Is m_WG_AbsencesWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_WG_AbsencesWindow)
                End Set
            End Property

            ''' <summary>
            ''' The first read builds the window: on a thread whose table is empty,
            ''' WG_AffirmWagesWindow is added, built and removed, and the getter then stores the new
            ''' window in m_WG_AffirmWagesWindow.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property WG_AffirmWagesWindow() As WG_AffirmWagesWindow
                Get
                    m_WG_AffirmWagesWindow = Create__Instance__(m_WG_AffirmWagesWindow)
                    Return m_WG_AffirmWagesWindow
                End Get
                Set(ByVal value As WG_AffirmWagesWindow)
                    If value Is m_WG_AffirmWagesWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_WG_AffirmWagesWindow)
                End Set
            End Property

            ''' <summary>
            ''' Assigning Nothing twice in a row is harmless: the first clears the field, and the
            ''' second matches Nothing Is Nothing and exits.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property WG_AutoFeeHoldWindow() As WG_AutoFeeHoldWindow
                Get
                    m_WG_AutoFeeHoldWindow = Create__Instance__(m_WG_AutoFeeHoldWindow)
                    Return m_WG_AutoFeeHoldWindow
                End Get
                Set(ByVal value As WG_AutoFeeHoldWindow)
                    If value Is m_WG_AutoFeeHoldWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_WG_AutoFeeHoldWindow)
                End Set
            End Property

            ''' <summary>
            ''' Reading the property never shows the window; it only guarantees that a
            ''' WG_ConstFeeHoldWindow object exists and is cached.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property WG_ConstFeeHoldWindow() As WG_ConstFeeHoldWindow
                Get
                    m_WG_ConstFeeHoldWindow = Create__Instance__(m_WG_ConstFeeHoldWindow)
                    Return m_WG_ConstFeeHoldWindow
                End Get
                Set(ByVal value As WG_ConstFeeHoldWindow)
                    If value Is m_WG_ConstFeeHoldWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_WG_ConstFeeHoldWindow)
                End Set
            End Property

            ''' <summary>
            ''' Per thread and per type: WG_PaymentsFromAccWindow and WG_PaymentsWindow are separate
            ''' cache entries even though their names overlap.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property WG_PaymentsFromAccWindow() As WG_PaymentsFromAccWindow
                Get
                    m_WG_PaymentsFromAccWindow = Create__Instance__(m_WG_PaymentsFromAccWindow)
                    Return m_WG_PaymentsFromAccWindow
                End Get
                Set(ByVal value As WG_PaymentsFromAccWindow)
                    If value Is m_WG_PaymentsFromAccWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_WG_PaymentsFromAccWindow)
                End Set
            End Property

            ''' <summary>
            ''' Once the window is cached, a re-entrant read from code that runs after the
            ''' constructor, for example from an event handler, returns the cached object without
            ''' error.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property WG_PaymentsWindow() As WG_PaymentsWindow
                Get
                    m_WG_PaymentsWindow = Create__Instance__(m_WG_PaymentsWindow)
                    Return m_WG_PaymentsWindow
                End Get
                Set(ByVal value As WG_PaymentsWindow)
                    If value Is m_WG_PaymentsWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_WG_PaymentsWindow)
                End Set
            End Property

            ''' <summary>
            ''' The setter rejects every non-Nothing value that is not the cached window, so
            ''' m_WG_SyntEntriesWindow changes only to a newly built window or to Nothing.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property WG_SyntEntriesWindow() As WG_SyntEntriesWindow
                Get
                    m_WG_SyntEntriesWindow = Create__Instance__(m_WG_SyntEntriesWindow)
                    Return m_WG_SyntEntriesWindow
                End Get
                Set(ByVal value As WG_SyntEntriesWindow)
                    If value Is m_WG_SyntEntriesWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_WG_SyntEntriesWindow)
                End Set
            End Property

            ''' <summary>
            ''' Last property on the shared pattern. Its getter and setter behave exactly like
            ''' About's, with m_WG_VacationBenefitCalcGEWindow as the cache.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            Public Property WG_VacationBenefitCalcGEWindow() As WG_VacationBenefitCalcGEWindow
                Get
                    m_WG_VacationBenefitCalcGEWindow = Create__Instance__(m_WG_VacationBenefitCalcGEWindow)
                    Return m_WG_VacationBenefitCalcGEWindow
                End Get
                Set(ByVal value As WG_VacationBenefitCalcGEWindow)
                    If value Is m_WG_VacationBenefitCalcGEWindow Then Exit Property
                    If value IsNot Nothing Then Throw New ArgumentException("Property can only be set to Nothing")
                    Dispose__Instance__(m_WG_VacationBenefitCalcGEWindow)
                End Set
            End Property

            ''' <summary>
            ''' DebuggerHidden makes breakpoints and stepping skip this helper, so exceptions it
            ''' throws appear at the calling property. The constraints require T to be a Window with
            ''' a public parameterless constructor, which New T relies on.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Window})(ByVal Instance As T) As T
                ' A non-Nothing argument means the window is already cached, and the Else branch
                ' returns it without touching the Hashtable. Only first reads pay for the
                ' bookkeeping.
                If Instance Is Nothing Then
                    ' On a thread that has not built a window before, s_WindowBeingCreated is
                    ' Nothing because ThreadStatic fields start unset on every thread. The Else
                    ' branch allocates the table at that point.
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' The key is the closed generic type. A re-entrant read of the same
                        ' property from its own constructor is caught, while a read of a different
                        ' window type is allowed. Example: if MainWindow's constructor reads
                        ' My.Windows.MainWindow, it finds MainWindow already listed and throws;
                        ' reading My.Windows.LoginWindow instead adds a second key and proceeds.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            ' Without this throw, the nested getter would still see its field as
                            ' Nothing, since the outer getter has not yet stored its result. It
                            ' would construct again and recurse until the stack overflowed.
                            Throw New InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        s_WindowBeingCreated = New Hashtable
                    End If
                    ' Hashtable.Add throws on a duplicate key, but the ContainsKey test above
                    ' rules that out. The stored value is Nothing and unused; only the key's
                    ' presence matters.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        ' The new instance goes back to the property getter, which stores it.
                        ' Being Shared, this function cannot write any of the instance's m_ fields
                        ' itself.
                        Return New T
                    Finally
                        ' Finally removes the mark whether New T succeeded or threw, so a failed
                        ' construction does not leave the type blocked for later reads on this
                        ' thread.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return Instance
                End If
            End Function

            ''' <summary>
            ''' Unlike Create__Instance__, this is an instance method, though it touches no instance
            ''' state. The ByRef parameter is what lets each setter pass in its own field and have
            ''' it cleared.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Window)(ByRef instance As T)
                ' Only the reference is dropped; the window is not closed or hidden here. A window
                ' still on screen keeps running while the property forgets it.
                instance = Nothing
            End Sub

            ''' <summary>
            ''' The public parameterless constructor lets ThreadSafeObjectProvider(Of MyWindows)
            ''' build this object. Every m_ field starts as Nothing, so each window is built on its
            ''' first read.
            ''' </summary>
            <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
            <Global.System.Diagnostics.DebuggerHidden()> _
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' This override adds nothing but EditorBrowsable Never, which keeps the member out of
            ''' IntelliSense lists on My.Windows.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                ' Object's reference equality, so two MyWindows objects from different threads
                ' never compare equal.
                Return MyBase.Equals(o)
            End Function

            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                ' Object's hash code, which stays consistent with the reference equality above.
                Return MyBase.GetHashCode
            End Function

            ''' <summary>
            ''' Overloads hides Object.GetType for callers inside this assembly and returns the
            ''' MyWindows type. Because the class is NotInheritable, that is the same type
            ''' Object.GetType would report.
            ''' </summary>
            <EditorBrowsable(EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Type
                Return GetType(MyWindows)
            End Function

            <EditorBrowsable(EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                ' Object's ToString, which yields the type's full name, with EditorBrowsable Never
                ' as the only change.
                Return MyBase.ToString
            End Function

        End Class

    End Module

End Namespace
