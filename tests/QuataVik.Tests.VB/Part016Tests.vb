Imports System.Threading
Imports System.Windows.Forms
Imports ElvoTro
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports QuataVik.Accountant.BusinessObjects
Imports Xunit

''' <summary>
''' The add-in's ribbon jobs as Excel runs them: on the Excel stand-in (stubs/Microsoft.Office.Interop.Excel), the
''' add-in loaded through ThisAddIn and its buttons pressed through the ribbon. The add-in's dialogs are answered by a
''' timer, so these tests need a display (Xvfb).
''' </summary>
Public Class Part016Tests
    Implements IDisposable

    Private Const AddInLink As String = "'C:\AddIns\SolrivikAddin.xla'!"

    Private ReadOnly ExcelApp As New Excel.Application()
    Private ReadOnly Book As Excel.Workbook
    Private ReadOnly Ribbon As RibbonHost
    Private ReadOnly Culture As Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture
    Private ReadOnly UICulture As Globalization.CultureInfo = Thread.CurrentThread.CurrentUICulture

    Public Sub New()
        Book = ExcelApp.Workbooks.Add()
        Ribbon = New RibbonHost(New ThisAddIn().Start(ExcelApp, ExcelApp.COMAddIns.Add("ElvoTro")))
    End Sub

    ''' <summary>The add-in sets the thread's culture to its language; other tests get theirs back.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ModMain.BOS = Nothing
        Thread.CurrentThread.CurrentCulture = Culture
        Thread.CurrentThread.CurrentUICulture = UICulture
    End Sub

    ''' <summary>Presses a ribbon button and answers every dialog the add-in opens meanwhile; returns those dialogs.</summary>
    Private Function Press(button As String, answer As DialogResult) As List(Of Form)
        Dim seen As New List(Of Form)
        Using timer As New Windows.Forms.Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                           If f.Modal AndAlso Not seen.Contains(f) Then
                                               seen.Add(f)
                                               f.DialogResult = answer
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            Ribbon.Execute(button)
        End Using
        Return seen
    End Function

    ''' <summary>The formula jobs begin behind the login (and its licensed-subsystem check): without a session they change nothing.</summary>
    <Fact>
    Public Sub EncodeAndPasteValues_WithoutASession_LeaveTheSheetAsItIs()
        Dim sheet As Excel.Worksheet = Book.Worksheets(1)
        sheet.Range("A1").Formula = "=1+1"
        sheet.Range("A2").Formula = "=" & AddInLink & "Precision()*100"

        Press("EncodeFormulas", DialogResult.OK)
        Press("PasteValues", DialogResult.Yes)

        Assert.Equal("=1+1", sheet.Range("A1").Formula)
        Assert.Equal("=" & AddInLink & "Precision()*100", sheet.Range("A2").Formula)
    End Sub

    <Fact>
    Public Sub Connect_WithoutAReachableSqlServer_ReportsTheFailureAndStaysUnconnected()
        ' This machine, on a port where no SQL Server listens.
        ModMain.gServername = "localhost,1"
        Dim reported As Exception = Nothing
        Dim report As ThreadExceptionEventHandler = Sub(sender, e) reported = e.Exception
        AddHandler Application.ThreadException, report
        Dim seen As List(Of Form)
        Try
            seen = Press("Connect", DialogResult.Cancel)
        Finally
            RemoveHandler Application.ThreadException, report
        End Try

        Assert.Contains(seen, Function(f) TypeOf f Is LoginForm)
        Assert.NotNull(reported)
        Assert.False(ModMain.Connector.IsConnected())
        Assert.Equal("", ModMain.gUserName)
        Assert.Equal("", ExcelApp.StatusBar)
    End Sub

    ''' <summary>OK on a reversed period reports it and leaves the options open, with the add-in's period unchanged.</summary>
    <Fact>
    Public Sub Options_WithAReversedPeriod_StayOpenAndKeepThePeriod()
        ModMain.gCurrentDate = #3/17/2026#
        ModMain.gDateBegin = #3/1/2026#
        ModMain.gDateEnd = #3/17/2026#
        Dim frm As New OptionsForm
        Dim stage As Integer = 0, errors As Integer = 0, openAfterError As Boolean = False
        Using timer As New Windows.Forms.Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                           If f IsNot frm AndAlso f.Modal AndAlso f.DialogResult = DialogResult.None Then errors += 1 : f.DialogResult = DialogResult.OK : stage = 2 : Return
                                       Next
                                       If stage = 0 AndAlso frm.Visible Then
                                           stage = 1
                                           CType(frm.Controls("DTPPeriodBegin"), DateControl).Value = #3/20/2026#
                                           frm.BeginInvoke(Sub() CType(frm.Controls("ButtonOk"), Button).PerformClick())
                                       ElseIf stage = 2 Then
                                           openAfterError = frm.Visible
                                           frm.DialogResult = DialogResult.Cancel
                                       End If
                                   End Sub
            timer.Start()
            frm.ShowDialog()
        End Using

        Assert.Equal(1, errors)
        Assert.True(openAfterError)
        Assert.Equal(#3/1/2026#, ModMain.gDateBegin)
        Assert.Equal(#3/17/2026#, ModMain.gDateEnd)
    End Sub
End Class
