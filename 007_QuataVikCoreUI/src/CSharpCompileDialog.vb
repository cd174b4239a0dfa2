' Lets the user compile the C# extension scripts into an assembly through a modal options dialog,
' then shows the outcome in separate report windows. Invoke builds four check boxes and shows the
' dialog. If the user confirms, it resets the server cache and calls CompileCSharpScripts with a
' new temp .dll path. The assembly bytes are stored in the database only when compilation had no
' errors and the assembly loaded into memory without an exception. CSharpSourceCodeReport lists
' the generated code one line per row, and CompileResultsReport lists either the errors or the
' load and store status.
Imports System.IO
Imports DevExpress.Xpf.LayoutControl
Imports System.Windows.Input
Imports QuataVik.Core.MetaData

Public Class CSharpCompileDialog
    Inherits DialogWindow

    Private CE_ShowSourceCode As CheckEditExt
    Private CE_LoadToDB As CheckEditExt
    Private CE_LoadToMemory As CheckEditExt
    Private CE_IncludeDebugInfo As CheckEditExt


    Public Sub New()
        ' Passes Nothing to the DialogWindow base constructor; the caption, name and controls are
        ' all set later in Invoke.
        MyBase.New(Nothing)
    End Sub


    ''' <summary>
    ''' Builds and shows the dialog in one call; nothing runs after it closes unless ShowDialog
    ''' returns True.
    ''' </summary>
    Public Sub Invoke()

        Dim boss As BusinessObjectsServerBase = Settings.HostingEnvironment.BOS()
        Caption = QuataVik.Core.Resources.MakeAssemblyFromExtensions
        Me.Name = "CompileExtensions"
        If SettingsHelper.SystemType = SystemTypes.SeedSystem Then
            ' The help topic is attached only on SeedSystem.
            Me.HelpId = "Extensions"
        End If

        Dim lb As LayoutGroup = AddHorizontalLayoutGroup(Nothing, LayoutGroupView.Group, "")
        lb.MinWidth = 300

        AddStoreValuesButton(lb)

        CE_LoadToMemory = AddBooleanControl("LoadToMemory", QuataVik.Core.Resources.LoadAssembly, True)
        ' Only LoadToDB is added with lb as its group, beside the store-values button; the other
        ' three check boxes use the overload without a group.
        CE_LoadToDB = AddBooleanControl(lb, "LoadToDB", QuataVik.Core.Resources.StoreAssemblyIntoDB, True, False)
        CE_ShowSourceCode = AddBooleanControl("ShowSourceCode", QuataVik.Core.Resources.ShowAssemblySourceCode, True)
        CE_IncludeDebugInfo = AddBooleanControl("IncludeDebugInfo", QuataVik.Core.Resources.IncludeDebugInfo, True)

        ' Defaults are applied after all four controls exist: load into memory and store into
        ' database on, source listing and debug info off.
        CE_LoadToMemory.IsChecked = True
        CE_LoadToDB.IsChecked = True
        CE_ShowSourceCode.IsChecked = False
        CE_IncludeDebugInfo.IsChecked = False

        If MyBase.ShowDialog Then
            Mouse.OverrideCursor = Cursors.Wait

            ' The server cache is reset before every compile run, whatever options were chosen.
            boss.CacheBase.Reset()

            Dim compileResult As MetaDataInfo.CSharpScriptsCompileResults
            ' Compiles into a new temp .dll path; when debug info is on, the store step below
            ' expects a .pdb file next to that assembly.
            compileResult = boss.MetaDataInfo.CompileCSharpScripts(CE_LoadToMemory.IsChecked.Value, SettingsHelper.GetTempFileName(".dll", ""), CE_IncludeDebugInfo.IsChecked.Value)

            If compileResult.CompilerResults.Errors.Count = 0 Then
                ' Storing needs no compiler errors, load-into-memory chosen and LoadException
                ' Nothing, so with LoadToMemory off nothing reaches the database even when
                ' LoadToDB is checked.
                If CE_LoadToMemory.IsChecked.Value AndAlso compileResult.LoadException Is Nothing Then
                    If CE_LoadToDB.IsChecked.Value Then
                        Dim dll As Byte()
                        Dim pdb As Byte()
                        dll = System.IO.File.ReadAllBytes(compileResult.CompilerResults.PathToAssembly)
                        pdb = Nothing
                        If CE_IncludeDebugInfo.IsChecked.Value Then
                            Dim s As String = compileResult.CompilerResults.PathToAssembly
                            ' Replaces the last four characters of the assembly path, e.g. x.dll
                            ' becomes x.pdb, so the path must end in a four-character extension
                            ' such as .dll.
                            s = s.Substring(0, s.Length - 4) + ".pdb"
                            pdb = System.IO.File.ReadAllBytes(s)
                        End If
                        ' pdb stays Nothing when debug info was not requested.
                        MetaDataInfo.StoreAssemblyRawData(boss, dll, pdb)
                    End If
                End If
            End If

            ' The source listing is shown whether compilation succeeded or not.
            If CE_ShowSourceCode.IsChecked.Value Then
                Dim RC As New CSharpSourceCodeReport(compileResult.Code)
                RC.Show(False, True)
            End If

            ' The database flag is ANDed with LoadToMemory to match the store condition above, so
            ' the report does not announce a database load that was skipped.
            Dim RC1 As New CompileResultsReport(compileResult, CE_LoadToMemory.IsChecked.Value, CE_LoadToDB.IsChecked.Value AndAlso CE_LoadToMemory.IsChecked.Value)
            RC1.Show(False, True)
            ' The wait cursor set above is cleared only after both reports have been opened.
            Mouse.OverrideCursor = Nothing
        End If

    End Sub

End Class


Public Class CSharpSourceCodeReport
    Inherits AsReport

    ''' <summary>
    ''' CR characters are removed and the text is split on LF, so CRLF and LF line ends both give
    ''' one row per line; for example, "a\r\nb\r\n" gives the rows "a", "b" and a final empty row.
    ''' </summary>
    Public Sub New(SourceCode As String)
        MyBase.New()
        ReportPanel.ClearAll()

        If SettingsHelper.SystemType = SystemTypes.SeedSystem Then
            HelpId = "Extensions"
        End If

        'Output source code to report
        SourceCode = SourceCode.Replace(vbCr, "")
        Dim src = Split(SourceCode, vbLf)
        For Each s As String In src
            ReportPanel.AddString(s, AsRepRowStyle.StringRow, Nothing, 0D)
        Next

    End Sub

    Public Overrides Function Caption() As String
        Return "Assembled extensions source code"
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            Return "AssembledExtensionsSourceCode"
        End Get
    End Property

End Class


Public Class CompileResultsReport
    Inherits AsReport


    ''' <summary>
    ''' Writes either the error list or the status lines; LoadToDb is expected to already include
    ''' the LoadToMemory condition, as Invoke passes it.
    ''' </summary>
    Public Sub New(compileResult As MetaDataInfo.CSharpScriptsCompileResults, LoadToMemory As Boolean, LoadToDb As Boolean)
        MyBase.New()
        ReportPanel.ClearAll()

        If SettingsHelper.SystemType = SystemTypes.SeedSystem Then
            HelpId = "Extensions"
        End If

        If compileResult.CompilerResults.Errors.Count = 0 Then
            'Ok, no errors
            ReportPanel.AddString("Compiled without errors", AsRepRowStyle.StringRow, Nothing, 0D)
        Else
            'for every error ...
            ReportPanel.AddString(CStr(compileResult.CompilerResults.Errors.Count) & " compilation errors", AsRepRowStyle.StringRow, Nothing, 0D)
            For Each CE As Object In compileResult.CompilerResults.Errors
                ReportPanel.AddString(CE.ToString, AsRepRowStyle.StringRow, Nothing, 0D)
            Next
            ' Returning here skips the load sections, because nothing was loaded or stored when
            ' compilation failed.
            Exit Sub
        End If

        If LoadToMemory Then
            ' An empty row separates each status section from the line above it.
            ReportPanel.AddString("", AsRepRowStyle.StringRow, Nothing, 0D)

            If compileResult.LoadException Is Nothing Then
                ReportPanel.AddString("Successfully loaded into memory", AsRepRowStyle.StringRow, Nothing, 0D)
            Else
                ReportPanel.AddString("Load into memory failed", AsRepRowStyle.StringRow, Nothing, 0D)
                ReportPanel.AddString(compileResult.LoadException.ToString, AsRepRowStyle.StringRow, Nothing, 0D)
            End If
        End If

        If LoadToDb Then
            ReportPanel.AddString("", AsRepRowStyle.StringRow, Nothing, 0D)
            ' The database line also depends on LoadException, since Invoke stores the assembly
            ' only after a successful load into memory.
            If compileResult.LoadException Is Nothing Then
                ReportPanel.AddString("Successfully loaded into database", AsRepRowStyle.StringRow, Nothing, 0D)
            End If
        End If

    End Sub

    Public Overrides Function Caption() As String
        Return "Compile results"
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            Return "CompileResults"
        End Get
    End Property

End Class
