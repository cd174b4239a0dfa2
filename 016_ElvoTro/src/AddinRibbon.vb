' Excel ribbon add-in that supplies its ribbon XML from embedded resources and handles the button
' callbacks. The buttons connect and disconnect, recalculate reports, switch formulas into inert
' text and back, and break a specific workbook link. Encoding puts Chr(7) before every "=" so the
' cells hold text instead of live formulas; decoding strips the prefix again. The
' Connector.CalcMode flag is shared with the connector's worksheet functions. DoCalculate sets it
' to 1 and switches to manual calculation while it recalculates used ranges, then resets it to 0,
' restores automatic calculation and ends the session.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports QuataVik.Core
Imports QuataVik.Core.BusinessObjects
Imports QuataVik.Core.Utility
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel

<ComVisible(True)>
Public Class AddinRibbon
        Implements IRibbonExtensibility

        Private ribbon As IRibbonUI


#Region "IRibbonExtensibility implementation"

        ''' <summary>
        ''' A language code of "G" selects the GE ribbon XML and "A" selects the HY one; any other
        ''' value gets the default. GetResourceText returns Nothing if the name is not embedded.
        ''' </summary>
        Function GetCustomUI(ByVal ribbonID As String) As String Implements IRibbonExtensibility.GetCustomUI

            If Connector.Lang() = "G" Then
                Return GetResourceText("ElvoTro.AddinRibbonGE.xml")
            ElseIf Connector.Lang() = "A" Then
                Return GetResourceText("ElvoTro.AddinRibbonHY.xml")
            Else
                Return GetResourceText("ElvoTro.AddinRibbon.xml")
            End If


        End Function

#End Region

#Region "Ribbon Callbacks"

        Sub Ribbon_Load(ByVal ribbonUI As IRibbonUI)
            Me.ribbon = ribbonUI
        End Sub

        Public Sub Connect_Click(ByVal ribbonControl As IRibbonControl)

            Connector.Connect()

        End Sub


    Public Sub CalculateReport_Click(ByVal ribbonControl As IRibbonControl)

        ' When a workbook is open, ShowCalculateParams receives its sheet count, and a False
        ' result cancels the run. With no workbook open, the dialog is skipped and DoCalculate
        ' runs directly.
        If ExcelApplication.Workbooks.Count > 0 AndAlso Not Connector.ShowCalculateParams(ExcelApplication.ActiveWorkbook.Worksheets.Count) Then Exit Sub
        ExcelApplication.StatusBar = gDbName & " " & gUserName
        DoCalculate()
    End Sub


    Public Sub Close_Click(ByVal ribbonControl As IRibbonControl)

        Connector.CloseConnection()

    End Sub

    Public Sub EncodeFormulas_Click(ByVal ribbonControl As IRibbonControl)
        If Connector.IsConnected() Then
            DoEnCodeDecode(True)
        End If

    End Sub

    Public Sub DecodeFormulas_Click(ByVal ribbonControl As IRibbonControl)

        If Connector.IsConnected() Then
            DoEnCodeDecode(False)
        End If

    End Sub


    ''' <summary>
    ''' Replace rewrites every "=" in a formula, not just the first. For example, "=IF(A1=2,1,0)"
    ''' becomes Chr(7)&amp;"=IF(A1"&amp;Chr(7)&amp;"=2,1,0)" and decoding restores it exactly.
    ''' </summary>
    Public Sub DoEnCodeDecode(ByVal parModeEncode As Boolean)

        Dim iSh As Integer
        Dim vAddr As Object
        Dim vRng As Object
        Dim NotDone As Boolean
        Dim failedCells As New ObservableCollection(Of String)
        Dim Caption As String = ""

        Caption = If(parModeEncode, Resources.EncodeTitle, Resources.DecodeTitle)

        Dim wb As Workbook = ExcelApplication.ActiveWorkbook
        ' Does nothing when there is no workbook or active sheet, or when the active workbook is
        ' an add-in.
        If ExcelApplication.Workbooks.Count = 0 OrElse IsNothing(wb) OrElse IsNothing(wb.ActiveSheet) _
            OrElse ExcelApplication.ActiveWorkbook.IsAddin Then Exit Sub

        If parModeEncode Then
            If MessageBox.Show(Resources.EncodeFormulas, Caption,
                                MessageBoxButtons.OKCancel,
                                MessageBoxIcon.Question) <> vbOK Then Exit Sub
        Else
            If MessageBox.Show(Resources.DecodeFormulas, Caption,
                                MessageBoxButtons.OKCancel,
                                MessageBoxIcon.Question) <> vbOK Then Exit Sub
        End If

        ' CalcMode is set to 0 so that any connector functions recalculated while cells are
        ' rewritten query the engine instead of returning 0.
        Connector.CalcMode = 0

        ExcelApplication.DisplayAlerts = True

        With wb
            For iSh = 1 To .Worksheets.Count
                .Worksheets(iSh).Activate()

                Dim usedRange = .Worksheets(iSh).UsedRange
                'treat sheet

                If parModeEncode Then
                    ' Encoding searches formulas for "=". Decoding searches values for the Chr(7)
                    ' prefix, because encoded cells hold text rather than formulas.
                    vRng = usedRange.Find("=", LookIn:=XlFindLookIn.xlFormulas)
                Else
                    vRng = usedRange.Find(Chr(7) & "=", LookIn:=XlFindLookIn.xlValues)
                End If


                If Not vRng Is Nothing Then
                    ' The first hit's address is kept because FindNext wraps around; seeing that
                    ' address again ends the loop for the sheet.
                    vAddr = vRng.Address
                    NotDone = True
                    While NotDone
                        Try
                            ' On a protected sheet, only unlocked cells are rewritten, and locked
                            ' cells are skipped without being recorded as failures.
                            If Not .Worksheets(iSh).ProtectContents OrElse Not vRng.Locked Then

                                If parModeEncode Then
                                    vRng.Formula = Replace(vRng.Formula, "=", Chr(7) & "=")
                                Else
                                    ' Restoring a formula makes it evaluate, so CalcMode must be 0
                                    ' for connector functions to reach the engine.
                                    Connector.CalcMode = 0
                                    vRng.Formula = Replace(vRng.Formula, Chr(7) & "=", "=")
                                End If
                            End If

                        Catch ex As Exception
                            ' Failures are keyed by sheet index and address without "$", for
                            ' example "Sh 2 B5". A second failure on the same cell stops the
                            ' search on that sheet, so a cell that keeps failing cannot repeat
                            ' endlessly.
                            Dim cellKey As String = "Sh " & iSh & " " & Replace(vRng.address, "$", "")
                            If failedCells.Contains(cellKey) Then
                                NotDone = False
                            Else
                                failedCells.Add(cellKey)
                            End If
                        End Try


                        If NotDone Then
                            vRng = usedRange.FindNext(vRng)
                            If vRng Is Nothing Then
                                NotDone = False
                            Else
                                If vRng.address = vAddr Then NotDone = False
                            End If
                        End If
                    End While

                End If

                usedRange = Nothing

            Next iSh

        End With

        ' Any recorded failure shows DecodingError in both modes; otherwise the success message
        ' for the current mode is shown.
        If failedCells.Count > 0 Then
            MessageBox.Show(Resources.DecodingError, Caption)
        Else
            If parModeEncode Then
                MessageBox.Show(Resources.EncodingOK, Caption)
            Else
                MessageBox.Show(Resources.DecodingOK, Caption)
            End If

        End If

    End Sub

    ''' <summary>
    ''' After confirmation, the first Excel link source whose path contains SOLRIVIKADDIN.XLA,
    ''' ignoring case, is broken. Excel then replaces formulas that refer to it with their current
    ''' values; other links are left alone.
    ''' </summary>
    Public Sub PasteValues_Click(ByVal ribbonControl As IRibbonControl)
        If Connector.IsConnected() Then
            Dim iSh As Integer

            Dim wb As Workbook = ExcelApplication.ActiveWorkbook
            If ExcelApplication.Workbooks.Count = 0 OrElse IsNothing(wb) OrElse ExcelApplication.ActiveWorkbook.IsAddin _
                OrElse MessageBox.Show(Resources.PasteValues, "Paste values", MessageBoxButtons.YesNo,
                                        MessageBoxIcon.Question) = vbNo _
                    OrElse wb.LinkSources(1) Is Nothing Then Exit Sub

            Dim _Sources = wb.LinkSources(1)
            ' The array returned by LinkSources is 1-based, hence the loop from 1 to UBound.
            For iSh = 1 To UBound(_Sources)
                If _Sources(iSh).ToString.ToUpper.Contains("SOLRIVIKADDIN.XLA") Then
                    wb.BreakLink(_Sources(iSh), XlLinkType.xlLinkTypeExcelLinks)
                    Exit Sub
                End If
            Next iSh

        End If


    End Sub

    Private Sub DoCalculate()

        ' Any runtime error jumps to L0, which reports it, resets CalcMode and ends the session.
        On Error GoTo L0

        ' One connection attempt is made; if it still fails, the run ends without a message.
        If Not IsConnected() Then
            Connector.Connect()
            If Not IsConnected() Then Exit Sub
        End If

        If Connector.MyCalcEngine IsNot Nothing Then
            Connector.MyCalcEngine.CleanDict()
        End If
        Dim wbkName As String = ExcelApplication.ActiveWorkbook.Name
        ExcelApplication.ScreenUpdating = True
        ' Manual calculation keeps Excel from recalculating on its own, so only the ranges passed
        ' to SafeCalcRange are computed while CalcMode is 1.
        ExcelApplication.Calculation = XlCalculation.xlCalculationManual

        Connector.CalcMode = 1
        Dim iSh As Integer


        With ExcelApplication.ActiveWorkbook

            ' CalcAll decides between every worksheet, each activated in turn, and only the active
            ' sheet.
            If CalcAll Then
                For iSh = 1 To .Worksheets.Count
                    .Worksheets(iSh).Activate()
                    SafeCalcRange(.Worksheets(iSh).UsedRange)
                Next iSh
            Else
                SafeCalcRange(.ActiveSheet.UsedRange)
            End If

        End With

        Connector.CalcMode = 0
        ExcelApplication.Calculation = XlCalculation.xlCalculationAutomatic
        Connector.EndSession()
        Exit Sub

L0:
        ' Error 18 is Visual Basic's user-interrupt error, reported separately from other
        ' failures.
        If Err.Number = 18 Then
            Connector.messagebox("Calculation interrupted!", vbCritical)
        Else
            Connector.messagebox("Error calculating report!", vbCritical)
        End If
        Connector.CalcMode = 0
        Connector.EndSession()
    End Sub

    ''' <summary>
    ''' Widens the range with the whole block of any array formula it touches. For example, if B2
    ''' belongs to the array B2:C3, all four cells are added. For Each reads rng.Cells once, so
    ''' growing rng does not extend the loop.
    ''' </summary>
    Public Sub SafeCalcRange(rng As Range)
        Dim rngCell
        For Each rngCell In rng.Cells
            If rngCell.HasArray Then
                rng = ExcelApplication.Union(rng, rngCell.CurrentArray)
            End If
        Next rngCell
        rng.Calculate()
    End Sub

    ''' <summary>
    ''' Matches the name against the manifest resource names case-insensitively and returns the full
    ''' text of the first match, or Nothing when none matches.
    ''' </summary>
    Private Shared Function GetResourceText(ByVal resourceName As String) As String
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim resourceNames() As String = asm.GetManifestResourceNames()
        For i As Integer = 0 To resourceNames.Length - 1
            If String.Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                Using resourceReader As StreamReader = New StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next

        Return Nothing
    End Function

#End Region

    End Class
