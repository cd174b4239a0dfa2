' Exposes accounting balances and turnovers to Excel through a COM-visible connector.
' Worksheet-facing functions check the connection, fill missing dates from shared globals and
' forward the call to a FormulaEngine that is created on first use. Connect shows a login dialog,
' then records the user and database in globals, resets the period to the current month up to
' today, and drops any existing engine so the next report call builds one for the new login and
' period. Every balance and turnover function returns 0 without querying when CalcMode is nonzero
' or the database is not connected. ExportReports writes the engine's turnover and transaction
' lists to a fixed-width text file, and LastErrorMessage returns the error it recorded.
Imports System.Runtime.InteropServices
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports System.Runtime.CompilerServices

<ComVisible(True)>
<ClassInterface(ClassInterfaceType.None)>
Partial Public Class AccountantExcelConnector
    Implements IAccountantExcelConnector

    ''' <summary>
    ''' Holds the message of the last exception caught by ExportReports; nothing else here sets it,
    ''' and a later successful export does not clear it.
    ''' </summary>
    Private mLastErrorMessage As String
    ''' <summary>
    ''' Set by StartSession and cleared by EndSession; the report functions in this class do not
    ''' consult it.
    ''' </summary>
    Private InSession As Boolean

    ''' <summary>
    ''' Copied from BOS.Params.WgUseHRSystem on each successful login in Connect.
    ''' </summary>
    Private isHR As Boolean
    ''' <summary>
    ''' Created lazily by InitFormulaEngine and set back to Nothing by Connect and CloseConnection,
    ''' so a new engine is built with the current gDateBegin and gDateEnd after each login.
    ''' </summary>
    Friend MyCalcEngine As FormulaEngine

    Public Sub New()
        ' Core settings are process-wide, so only the first connector created runs InitCore; later
        ' instances skip it but still apply SetCultures below.
        If Not SettingsHelper.IsCoreInitialized Then
            SettingsHelper.InitCore(SystemTypes.Accountant, Localizations.Georgia, "AccMaster60", QuataVik.Accountant.BusinessObjects.Resources.Resources.ResourceManager, GetType(BusinessObjectsServer).Assembly.GetName.Version)
        End If

        SetCultures()
    End Sub

    ''' <summary>
    ''' Проверка соединения с базой данных. Возвращает TRUE если присутствуют все необходимые объекты
    ''' </summary>
    Public Function IsConnected() As Boolean Implements IAccountantExcelConnector.IsConnected
        ' All balance and turnover functions gate on this check, so when it is False they return
        ' 0.
        Return ModMain.IsConnected()
    End Function

    Public Sub CloseConnection() Implements IAccountantExcelConnector.CloseConnection
        ' Logout is reached only when a BOS object exists and reports a login; otherwise the call
        ' does nothing, and the engine and status bar are left as they are.
        If Not IsNothing(BOS) AndAlso BOS.IsLoggedIn Then
            BOS.Logout()
            MyCalcEngine = Nothing
            ' ExcelApplication may be Nothing, so each status bar write in this class is guarded.
            If ExcelApplication IsNot Nothing Then ExcelApplication.StatusBar = ""
        End If
    End Sub

    Public Sub Connect() Implements IAccountantExcelConnector.Connect
        ' Culture setup and the server name check run only when no login exists; an already
        ' logged-in user still sees the login dialog below.
        If IsNothing(BOS) OrElse Not BOS.IsLoggedIn Then
            SetCultures()
            ' With no server name the method ends before the dialog, leaving the previous globals
            ' and engine unchanged.
            If gServername = "" Then MsgBox(QuataVik.Accountant.BusinessObjects.Resources.Resources.XlEmptyServerName) : Exit Sub
        End If

        Try
            ' Dropped before the dialog so an engine built for the previous login is not reused,
            ' whatever the dialog outcome.
            MyCalcEngine = Nothing
            Dim f As New LoginForm
            f.ShowDialog()
            ' The login outcome is read from BOS after the modal dialog closes; the dialog result
            ' itself is not used.
            If BOS.IsLoggedIn Then
                gUserName = BOS.UserName
                gDbName = BOS.DatabaseName
                isHR = BOS.Params.WgUseHRSystem
            Else
                ' A failed or cancelled login clears the cached user and database names and the
                ' status bar, and leaves the reporting period untouched.
                gUserName = "" : gDbName = ""
                If ExcelApplication IsNot Nothing Then ExcelApplication.StatusBar = ""
                Exit Sub
            End If
        Catch ex As Exception
            ' Errors raised while showing the login dialog or reading BOS are shown to the user
            ' instead of reaching the Excel caller.
            MsgBox(ex.Message)
            If ExcelApplication IsNot Nothing Then ExcelApplication.StatusBar = ""
            Exit Sub
        End Try
        If ExcelApplication IsNot Nothing Then ExcelApplication.StatusBar = gDbName & " " & gUserName
        gCurrentDate = Date.Today
        ' The default period runs from the first day of the current month to today; logging in on
        ' the 17th gives gDateBegin the 1st and gDateEnd the 17th of that month. The next engine
        ' is created with these dates.
        gDateBegin = DateSerial(Year(gCurrentDate), Month(gCurrentDate), 1)
        gDateEnd = Date.Today
    End Sub

    ''' <summary>
    ''' Makes at most one interactive login attempt; msg receives the localized not-connected text
    ''' on failure and Nothing on success, and the Boolean tells the caller which case occurred.
    ''' </summary>
    Public Function TryConnect(ByRef msg As String) As Boolean Implements IAccountantExcelConnector.TryConnect
        If Not IsConnected() Then
            Connect()
            If Not IsConnected() Then
                msg = QuataVik.Core.Resources.DatabaseNotConnected
                Return False
            End If
        End If
        msg = Nothing
        Return True

    End Function

    ''' <summary>
    ''' Builds the engine once per login; when an engine already exists BOS is not checked. The
    ''' engine is created with gDateBegin and gDateEnd as they are at that moment, and the result is
    ''' True whenever an engine exists afterwards.
    ''' </summary>
    Private Function InitFormulaEngine() As Boolean
        If IsNothing(MyCalcEngine) AndAlso BOS.IsLoggedIn Then
            MyCalcEngine = New FormulaEngine(BOS, gDateBegin, gDateEnd, 1, 2)
        End If
        Return Not IsNothing(MyCalcEngine)
    End Function

    Public Function LastErrorMessage() As String Implements IAccountantExcelConnector.LastErrorMessage
        ' Returns Nothing until ExportReports has failed once.
        LastErrorMessage = mLastErrorMessage
        Exit Function
    End Function

    Public Sub MessageBox(Text As String, Optional icon As Integer = 0, Optional Caption As String = "") Implements IAccountantExcelConnector.MessageBox
        ' icon - параметры MSGBOX от 0 до 64 = можно передать число или импорт константы из AccConst

        Dim boxIcon As Windows.Forms.MessageBoxIcon
        ' Translates classic MsgBox style numbers to Windows Forms icons: Critical (16) gives
        ' Error, Exclamation (48) Warning, Information (64) Information. Any other value,
        ' including 0 and Question (32), shows no icon; a number that also carries button flags,
        ' such as 16 + 1, matches no case either.
        Select Case icon
            Case MsgBoxStyle.Critical
                boxIcon = Windows.Forms.MessageBoxIcon.Error
            Case MsgBoxStyle.Exclamation
                boxIcon = Windows.Forms.MessageBoxIcon.Warning
            Case MsgBoxStyle.Information
                boxIcon = Windows.Forms.MessageBoxIcon.Information
            Case Else
                boxIcon = Windows.Forms.MessageBoxIcon.None
        End Select

        ' An empty caption is replaced by the program name, so callers can pass only the text.
        If Caption = "" Then Caption = CommonConst.ProgramName

        Windows.Forms.MessageBox.Show(Text, Caption, Windows.Forms.MessageBoxButtons.OK, boxIcon)

    End Sub

    ''' <summary>
    ''' Returns True only when the user confirms the options dialog; a failed login, a cancelled
    ''' dialog or an exception gives False.
    ''' </summary>
    Public Function ShowCalculateParams(SheetsCount As Integer) As Boolean Implements IAccountantExcelConnector.ShowCalculateParams

        Try

            ' A single login attempt is made; if it fails the method returns before any form is
            ' shown.
            If Not IsConnected() Then Connect()
            If Not IsConnected() Then Return False

            ' The sheet choice dialog appears only for more than one sheet; with a single sheet
            ' CalcAll keeps its previous value.
            If SheetsCount > 1 Then
                Dim frmCalcOptions As New CalculationOptionsForm
                Dim res = frmCalcOptions.ShowDialog()
                If res = Windows.Forms.DialogResult.OK Then
                    ' Stored in the shared CalcAll global; cancelling this dialog returns False
                    ' before the options dialog is shown.
                    CalcAll = frmCalcOptions.CalcAllSheets
                Else
                    'отмена расчета
                    Return False
                End If
            End If

            Dim frm As New OptionsForm
            frm.CalculationMode = False
            Dim optionsResult = frm.ShowDialog()

            Return optionsResult = Windows.Forms.DialogResult.OK

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try

    End Function

    Public Sub StartSession() Implements IAccountantExcelConnector.StartSession
        InSession = True
    End Sub

    Public Sub EndSession() Implements IAccountantExcelConnector.EndSession
        InSession = False
    End Sub

    Public Function Session() As Boolean Implements IAccountantExcelConnector.Session
        Return InSession
    End Function

    ''' <summary>
    ''' Any nonzero value makes every balance and turnover function return 0 at once, without
    ''' checking the connection or creating the engine.
    ''' </summary>
    Public Property CalcMode As Integer = 0 Implements IAccountantExcelConnector.CalcMode
#Region "Report functions"

    ''' <summary>
    ''' Shared pattern of the balance functions: gate on CalcMode and the connection, default a
    ''' missing date to gCurrentDate, ensure the engine, then forward. Returning Nothing from a
    ''' Decimal function yields 0, so a refused call looks the same as a true zero balance.
    ''' </summary>
    Public Function RemCr(SyntAccounts As String, Optional RemDate As Object = Nothing, Optional CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.RemCr
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        ' RemDate arrives as Object; CType converts it at run time, so any value convertible to
        ' Date is accepted and any other raises an exception to the caller.
        Dim aRemDate As Date = If(IsNothing(RemDate), gCurrentDate, CType(RemDate, Date))
        Dim aCurrCode = CurrCode
        Call InitFormulaEngine()
        ' The engine is not created when BOS reports no login, and the function then returns 0.
        If IsNothing(MyCalcEngine) Then Return Nothing
        Return MyCalcEngine.RemCr(SyntAccounts, aRemDate, aCurrCode)
    End Function

    Public Function RemDb(SyntAccounts As String, Optional RemDate As Object = Nothing, Optional CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.RemDb
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        Dim aRemDate As Date = If(IsNothing(RemDate), gCurrentDate, CType(RemDate, Date))
        Dim aCurrCode = CurrCode
        Call InitFormulaEngine()
        If IsNothing(MyCalcEngine) Then Return Nothing

        Return MyCalcEngine.RemDb(SyntAccounts, aRemDate, aCurrCode)
    End Function

    ''' <summary>
    ''' The currency variants take the currency code first and as a required argument, and pass it
    ''' to the engine in that first position.
    ''' </summary>
    Public Function CurRemCr(CurrCode As String, SyntAccounts As String, Optional RemDate As Object = Nothing) As Decimal Implements IAccountantExcelConnector.CurRemCr
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        Dim aRemDate As Date = If(IsNothing(RemDate), gCurrentDate, CType(RemDate, Date))
        Dim aCurrCode = CurrCode
        Call InitFormulaEngine()
        If IsNothing(MyCalcEngine) Then Return Nothing

        Return MyCalcEngine.CurRemCr(aCurrCode, SyntAccounts, aRemDate)
    End Function

    Public Function CurRemDb(CurrCode As String, SyntAccounts As String, Optional RemDate As Object = Nothing) As Decimal Implements IAccountantExcelConnector.CurRemDb
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        Dim aRemDate As Date = If(IsNothing(RemDate), gCurrentDate, CType(RemDate, Date))
        Dim aCurrCode = CurrCode
        Call InitFormulaEngine()
        If IsNothing(MyCalcEngine) Then Return Nothing

        Return MyCalcEngine.CurRemDb(aCurrCode, SyntAccounts, aRemDate)
    End Function

    ''' <summary>
    ''' Same gating and date default as RemCr; only the engine method called differs.
    ''' </summary>
    Public Function RemCrS(SyntAccounts As String, Optional RemDate As Object = Nothing, Optional CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.RemCrS
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        Dim aRemDate As Date = If(IsNothing(RemDate), gCurrentDate, CType(RemDate, Date))
        Dim aCurrCode = CurrCode
        Call InitFormulaEngine()
        If IsNothing(MyCalcEngine) Then Return Nothing

        Return MyCalcEngine.RemCrS(SyntAccounts, aRemDate, aCurrCode)
    End Function

    Public Function RemDbS(SyntAccounts As String, Optional RemDate As Object = Nothing, Optional CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.RemDbS
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        Dim aRemDate As Date = If(IsNothing(RemDate), gCurrentDate, CType(RemDate, Date))
        Dim aCurrCode = CurrCode
        Call InitFormulaEngine()
        If IsNothing(MyCalcEngine) Then Return Nothing

        Return MyCalcEngine.RemDbS(SyntAccounts, aRemDate, aCurrCode)
    End Function

    Public Function CurRemCrS(CurrCode As String, SyntAccounts As String, Optional RemDate As Object = Nothing) As Decimal Implements IAccountantExcelConnector.CurRemCrS
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        Dim aRemDate As Date = If(IsNothing(RemDate), gCurrentDate, CType(RemDate, Date))
        Dim aCurrCode = CurrCode
        Call InitFormulaEngine()
        If IsNothing(MyCalcEngine) Then Return Nothing

        Return MyCalcEngine.CurRemCrS(aCurrCode, SyntAccounts, aRemDate)
    End Function

    Public Function CurRemDbS(CurrCode As String, SyntAccounts As String, Optional RemDate As Object = Nothing) As Decimal Implements IAccountantExcelConnector.CurRemDbS
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        Dim aRemDate As Date = If(IsNothing(RemDate), gCurrentDate, CType(RemDate, Date))
        Dim aCurrCode = CurrCode
        Call InitFormulaEngine()
        If IsNothing(MyCalcEngine) Then Return Nothing

        Return MyCalcEngine.CurRemDbS(aCurrCode, SyntAccounts, aRemDate)
    End Function

    ''' <summary>
    ''' Turnover functions default a missing start to gDateBegin and a missing end to gDateEnd;
    ''' called with only an account after a login on the 17th, this covers the 1st through the 17th
    ''' of that month.
    ''' </summary>
    Public Function TurnCr(SyntAccounts As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing, Optional CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.TurnCr
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        Dim aStartDate As Date = If(IsNothing(StartDate), gDateBegin, CType(StartDate, Date))
        Dim aEndDate As Date = If(IsNothing(EndDate), gDateEnd, CType(EndDate, Date))
        Dim aCurrCode = CurrCode
        Call InitFormulaEngine()
        If IsNothing(MyCalcEngine) Then Return Nothing

        Return MyCalcEngine.TurnCr(SyntAccounts, aStartDate, aEndDate, aCurrCode)
    End Function

    Public Function TurnDb(SyntAccounts As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing, Optional CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.TurnDb
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        ' The dates stay typed as Object here, without CType, so the caller's value or the global
        ' Date goes to the engine as passed.
        Dim aStartDate = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim aEndDate = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim aCurrCode = CurrCode
        Call InitFormulaEngine()
        If IsNothing(MyCalcEngine) Then Return Nothing

        Return MyCalcEngine.TurnDb(SyntAccounts, aStartDate, aEndDate, aCurrCode)
    End Function

    Public Function CurTurnCr(CurrCode As String, SyntAccounts As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing) As Decimal Implements IAccountantExcelConnector.CurTurnCr
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        Dim aStartDate = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim aEndDate = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim aCurrCode = CurrCode
        Call InitFormulaEngine()
        If IsNothing(MyCalcEngine) Then Return Nothing

        Return MyCalcEngine.CurTurnCr(aCurrCode, SyntAccounts, aStartDate, aEndDate)
    End Function

    Public Function CurTurnDb(CurrCode As String, SyntAccounts As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing) As Decimal Implements IAccountantExcelConnector.CurTurnDb
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        Dim aStartDate = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim aEndDate = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim aCurrCode = CurrCode
        Call InitFormulaEngine()
        If IsNothing(MyCalcEngine) Then Return Nothing

        Return MyCalcEngine.CurTurnDb(aCurrCode, SyntAccounts, aStartDate, aEndDate)
    End Function

    ''' <summary>
    ''' Turnover between a debit and a credit account, each with its own optional currency code;
    ''' empty codes are forwarded unchanged.
    ''' </summary>
    Public Function TurnDbCr(SyntAccountDb As String, SyntAccountCr As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing, Optional CurrCodeDb As String = "", Optional CurrCodeCr As String = "") As Decimal Implements IAccountantExcelConnector.TurnDbCr
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        Dim aSyntAccountDb = SyntAccountDb
        Dim aSyntAccountCr = SyntAccountCr
        Dim aStartDate = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim aEndDate = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim aCurrCodeDb = CurrCodeDb
        Dim aCurrCodeCr = CurrCodeCr
        Call InitFormulaEngine()
        If IsNothing(MyCalcEngine) Then Return Nothing

        Return MyCalcEngine.TurnDbCr(aSyntAccountDb, aSyntAccountCr, aStartDate, aEndDate, aCurrCodeDb, aCurrCodeCr)
    End Function

    ''' <summary>
    ''' One required currency code, given first, is applied to both sides.
    ''' </summary>
    Public Function CurTurnDbCr(CurrCode As String, SyntAccountDb As String, SyntAccountCr As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing) As Decimal Implements IAccountantExcelConnector.CurTurnDbCr
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        Dim aSyntAccountDb = SyntAccountDb
        Dim aSyntAccountCr = SyntAccountCr
        Dim aStartDate = If(IsNothing(StartDate), gDateBegin, StartDate)
        Dim aEndDate = If(IsNothing(EndDate), gDateEnd, EndDate)
        Dim aCurrCode = CurrCode
        Call InitFormulaEngine()
        If IsNothing(MyCalcEngine) Then Return Nothing

        Return MyCalcEngine.CurTurnDbCr(aCurrCode, aSyntAccountDb, aSyntAccountCr, aStartDate, aEndDate)
    End Function

    ''' <summary>
    ''' Both currency codes are required, and the dates are converted to Date before forwarding.
    ''' </summary>
    Public Function CurTurnDbCrExt(SyntAccountDb As String, SyntAccountCr As String, CurrCodeDb As String, CurrCodeCr As String, Optional StartDate As Object = Nothing, Optional EndDate As Object = Nothing) As Decimal Implements IAccountantExcelConnector.CurTurnDbCrExt
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        Dim aSyntAccountDb = SyntAccountDb
        Dim aSyntAccountCr = SyntAccountCr
        Dim aStartDate As Date = If(IsNothing(StartDate), gDateBegin, CType(StartDate, Date))
        Dim aEndDate As Date = If(IsNothing(EndDate), gDateEnd, CType(EndDate, Date))
        Dim aCurrCodeDb = CurrCodeDb
        Dim aCurrCodeCr = CurrCodeCr
        Call InitFormulaEngine()
        If IsNothing(MyCalcEngine) Then Return Nothing

        Return MyCalcEngine.CurTurnDbCrExt(aSyntAccountDb, aSyntAccountCr, aCurrCodeDb, aCurrCodeCr, aStartDate, aEndDate)
    End Function

    ''' <summary>
    ''' Returns True even when the engine cannot be created, in which case the file holds only the
    ''' header line. EndDate arrives as a string and is converted with CDate at each use, so a value
    ''' CDate cannot read ends in the catch block.
    ''' </summary>
    Public Function ExportReports(Branch As String, Path As String, BeginDate As Date, EndDate As String) As Boolean Implements IAccountantExcelConnector.ExportReports
        Dim FileHeader As String = "OLAP FILE HEADER"
        Dim FileExt As String = ".olp"
        Dim SectionHeader As String = "SECTION"
        Dim FileName As String, sSumm As String, sCurSumm As String
        Dim TurnOverList As List(Of FormulaEngine.TurnOverExportRow)
        Dim TransactionList As List(Of FormulaEngine.TransactionExportRow)

        Try
            ' The file goes into Path as Branch_MMdd_HHmm.olp; branch B1 exported at 14:05 gives
            ' B1_ followed by month and day, then _1405.olp. The writer opens it in append mode,
            ' so a second export of the same branch within the same minute adds to the existing
            ' file.
            FileName = Path & "\" & Branch & "_" & Format(Date.Now, "MMdd_HHmm") & FileExt
            ' Characters outside the Windows-1252 code page are written as the encoding's
            ' replacement character.
            Using sw As New IO.StreamWriter(FileName, True, System.Text.Encoding.GetEncoding("Windows-1252"))
                sw.WriteLine(FileHeader & "; BRANCH " & Branch.LeftAlign(8) & " ; CHECKNUM")
                If InitFormulaEngine() Then
                    ' The section line gives the end date, then the begin date, as dd/MM/yy:
                    ' Right("0" & day, 2) turns day 5 into 05, and Right(year, 2) keeps the year's
                    ' last two digits.
                    sw.WriteLine(SectionHeader & " " & "COA     ".LeftAlign(8) & "H " & Right("0" & CStr(Day(CDate(EndDate))), 2) & "/" & Right("0" & CStr(Month(CDate(EndDate))), 2) & "/" & Right(CStr(Year(CDate(EndDate))), 2) & "; " & Right("0" & CStr(Day(BeginDate)), 2) & "/" & Right("0" & CStr(Month(BeginDate)), 2) & "/" & Right(CStr(Year(BeginDate)), 2))
                    TurnOverList = MyCalcEngine.GetTurnOverExportList(BeginDate, CDate(EndDate))
                    For Each row As FormulaEngine.TurnOverExportRow In TurnOverList
                        ' Both amounts go through RoundAs(2) and RightAlign(20) so the numeric
                        ' columns line up.
                        sSumm = CStr(row.Summ.RoundAs(2)).RightAlign(20)
                        sCurSumm = CStr(row.CurSumm.Value.RoundAs(2)).RightAlign(20)
                        ' Right(Space(3) & type, 3) turns type D into two spaces and D. The key is
                        ' then split: its first (trimmed length minus 3) characters go through
                        ' LeftAlign(17), followed by the last six characters of the trimmed key.
                        ' For a 12-character key, characters 1 to 9 form the first column and
                        ' characters 7 to 12 follow it.
                        sw.WriteLine(Right(Space(3) & row.Type, 3) & Mid(row.AccAndCur, 1, Len(Trim(row.AccAndCur)) - 3).LeftAlign(17) & Right(Trim(row.AccAndCur), 6) & sSumm & sCurSumm)
                    Next

                    sw.WriteLine(SectionHeader & " " & "CHESS1     ".LeftAlign(8) & "H " & Right("0" & CStr(Day(CDate(EndDate))), 2) & "/" & Right("0" & CStr(Month(CDate(EndDate))), 2) & "/" & Right(CStr(Year(CDate(EndDate))), 2) & "; " & Right("0" & CStr(Day(BeginDate)), 2) & "/" & Right("0" & CStr(Month(BeginDate)), 2) & "/" & Right(CStr(Year(BeginDate)), 2))
                    ' Transaction rows use the same layout with a 24-wide account column and
                    ' Value1 and Value2 as the two amounts.
                    TransactionList = MyCalcEngine.GetTransactionJournalExportList(BeginDate, CDate(EndDate))
                    For Each trRow As FormulaEngine.TransactionExportRow In TransactionList
                        sSumm = CStr(trRow.Value1.RoundAs(2)).RightAlign(20)
                        sCurSumm = CStr(trRow.Value2.RoundAs(2)).RightAlign(20)
                        sw.WriteLine(Right(Space(3) & trRow.Type, 3) & Mid(trRow.AccDBCRAndCurDBCR, 1, Len(Trim(trRow.AccDBCRAndCurDBCR)) - 3).LeftAlign(24) & Right(Trim(trRow.AccDBCRAndCurDBCR), 6) & sSumm & sCurSumm)
                    Next
                End If
            End Using
            Return True
        Catch ex As Exception
            ' On any failure, including file access errors, a rollback is requested from BOS
            ' before the message is stored for LastErrorMessage.
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Partner balances take the partner list first and an optional account; the engine receives
    ''' the account before the date, an order different from this method's parameters.
    ''' </summary>
    Public Function RemCrAn(Partners As String, Optional RemDate As Object = Nothing, Optional SyntAccount As String = "", Optional CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.RemCrAn
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        Dim aPartners = Partners
        Dim aRemDate As Date = If(IsNothing(RemDate), gCurrentDate, CType(RemDate, Date))
        Dim aSyntAccount = SyntAccount
        Dim aCurrCode = CurrCode
        Call InitFormulaEngine()
        If IsNothing(MyCalcEngine) Then Return Nothing

        Return MyCalcEngine.RemCrAn(aPartners, aSyntAccount, aRemDate, aCurrCode)
    End Function

    Public Function RemDbAn(Partners As String, Optional RemDate As Object = Nothing, Optional SyntAccount As String = "", Optional CurrCode As String = "") As Decimal Implements IAccountantExcelConnector.RemDbAn
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        Dim aPartners = Partners
        Dim aRemDate As Date = If(IsNothing(RemDate), gCurrentDate, CType(RemDate, Date))
        Dim aSyntAccount = SyntAccount
        Dim aCurrCode = CurrCode
        Call InitFormulaEngine()
        If IsNothing(MyCalcEngine) Then Return Nothing

        Return MyCalcEngine.RemDbAn(aPartners, aSyntAccount, aRemDate, aCurrCode)
    End Function

    ''' <summary>
    ''' The currency code comes first and is required, matching the other currency variants.
    ''' </summary>
    Public Function CurRemCrAn(CurrCode As String, Partners As String, Optional RemDate As Object = Nothing, Optional SyntAccount As String = "") As Decimal Implements IAccountantExcelConnector.CurRemCrAn
        If CalcMode <> 0 OrElse Not IsConnected() Then Return Nothing
        Dim aPartners = Partners
        Dim aRemDate As Date = If(IsNothing(RemDate), gCurrentDate, CType(RemDate, Date))
        Dim aSyntAccount = SyntAccount
        Dim aCurrCode = CurrCode
        Call InitFormulaEngine()
        If IsNothing(MyCalcEngine) Then Return Nothing

        Return MyCalcEngine.CurRemCrAn(aCurrCode, aPartners, aSyntAccount, aRemDate)
    End Function

#End Region


#Region "DecimalExtensions"
#End Region

End Class
