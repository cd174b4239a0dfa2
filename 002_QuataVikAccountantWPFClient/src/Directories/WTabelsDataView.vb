' Shows tabel records in a list with code, name, year, hours and twelve month columns. Add, copy,
' edit and view open TabelWindow over this view's data provider. Delete and the context "edit only
' code" action both work on the row focused in Main.CurrentViewPanel. Each calls ValidateDelete on
' the provider first, makes its change inside a BOS transaction, and then updates or refreshes the
' panel. The view also acts as a drop-down source, with the code as value and the caption as
' comment, and it turns a row into a single WTabel exchange object for export.
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace Directories
Public Class WTabelsDataView
    Inherits UI.DataView(Of WTabelsRow, BusinessObjects.BusinessObjectsServer)

#Region "Constructors"

    ''' <summary>
    ''' IncludeDailyTabel is passed straight to the provider factory, so it decides which records
    ''' the provider returns. Year and Hours get number formats built from (4, 0) and (5, 2), the
    ''' same pairs TabelWindow uses for its Year and Hours editors.
    ''' </summary>
    Sub New(Optional ByVal IncludeDailyTabel As Boolean = True)
        ' This provider is handed to every TabelWindow opened from here. Delete and the code-edit
        ' action cast it to WTabelsDataProvider.
        Me.DataProvider = Main.BOS.Data.GetWTabelsDataProvider(IncludeDailyTabel)
        With Me.Columns
            .Add("Code", Resources.Code)
            .Add("Caption", Resources.Name)
            CType(.Add("Year", Resources.Year), Core.DataColumn).Format = DecimalExtension.GetNumberFormat(4, 0)
            CType(.Add("Hours", BusinessObjects.Resources.Resources.HourCount), Core.DataColumn).Format = DecimalExtension.GetNumberFormat(5, 2)
            ' The keys Month1 to Month12 bind to the row properties of the same names. TabelWindow
            ' copies those properties into its month grid, with index 0 holding Month1.
            .Add("Month1", Resources.January)
            .Add("Month2", Resources.February)
            .Add("Month3", Resources.March)
            .Add("Month4", Resources.April)
            .Add("Month5", Resources.May)
            .Add("Month6", Resources.June)
            .Add("Month7", Resources.July)
            .Add("Month8", Resources.August)
            .Add("Month9", Resources.September)
            .Add("Month10", Resources.October)
            .Add("Month11", Resources.November)
            .Add("Month12", Resources.December)
        End With
    End Sub

#End Region


    Public Overrides Function Caption() As String
        Return BusinessObjects.Resources.Resources.Tabels
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "WTabels"
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID() As String
        Get
            Return "Salary_Lists_Tabels"
        End Get
    End Property
#Region " Access Rights "

    ''' <summary>
    ''' Add, edit, delete, copy and export all depend on the base AllowOperation flag, while viewing
    ''' is always allowed.
    ''' </summary>
    Public Overrides ReadOnly Property AllowAdd() As Boolean
        Get
            Return MyBase.AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowEdit() As Boolean
        Get
            Return MyBase.AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowView() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AllowDelete() As Boolean
        Get
            Return MyBase.AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowCreateCopy() As Boolean
        Get
            Return MyBase.AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowExport() As Boolean
        Get
            Return MyBase.AllowOperation
        End Get
    End Property

#End Region

    Public Overrides ReadOnly Property LoadingIndication() As UI.LoadIndication
        Get
            Return UI.LoadIndication.Allways
        End Get
    End Property
    Protected Overrides Sub BeforeLoadData(ByVal dvp As UI.DataViewPanel)
        With dvp
            ' The code sort is applied only when the panel has no sort yet, so a column order the
            ' user chose is kept across reloads.
            If Not .IsSorted Then .ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
        End With
    End Sub

    Public Overrides Function PrepareToExport(ByVal row As WTabelsRow) As ExchangeBase()
        ' The result is a one-element array whose only slot is filled by SetValue at index 0. The
        ' code is trimmed, and the row's Caption becomes the exchange Name.
        Dim Exchangers As ExchangeBase() = New WTabel(0) {}
        With Exchangers
            .SetValue(New WTabel() With {.Code = row.Code.Trim,
                                           .Name = row.Caption,
                                           .Year = row.Year,
                                           .Hours = row.Hours,
                                           .Month1 = row.Month1,
                                           .Month2 = row.Month2,
                                           .Month3 = row.Month3,
                                           .Month4 = row.Month4,
                                           .Month5 = row.Month5,
                                           .Month6 = row.Month6,
                                           .Month7 = row.Month7,
                                           .Month8 = row.Month8,
                                           .Month9 = row.Month9,
                                           .Month10 = row.Month10,
                                           .Month11 = row.Month11,
                                           .Month12 = row.Month12}, 0)
        End With
        Return Exchangers
    End Function

#Region "Data Manupulation Calls"

    ''' <summary>
    ''' Add and CreateCopy both open the window in NewMode. The True flag in CreateCopy makes the
    ''' window prefill every field except the code from the focused row.
    ''' </summary>
    Public Overrides Sub Add()
        Dim Form = New TabelWindow(QuataVik.Core.UI.DialogWindowMode.NewMode, DataProvider, False)
        Form.Invoke()
    End Sub

    Public Overrides Sub CreateCopy()
        Dim Form = New TabelWindow(QuataVik.Core.UI.DialogWindowMode.NewMode, DataProvider, True)
        Form.Invoke()
    End Sub

    ''' <summary>
    ''' Edit and View pass no row here; TabelWindow reads the focused row from Main.CurrentViewPanel
    ''' in its constructor.
    ''' </summary>
    Public Overrides Sub Edit()
        Dim Form = New TabelWindow(QuataVik.Core.UI.DialogWindowMode.EditMode, DataProvider, False)
        Form.Invoke()
    End Sub

    Public Overrides Sub View()
        Dim Form = New TabelWindow(QuataVik.Core.UI.DialogWindowMode.ViewMode, DataProvider, False)
        Form.Invoke()
    End Sub

    Public Overrides Sub Delete()
        If Not Main.CurrentViewPanel Is Nothing Then
            Dim row = CType(Main.CurrentViewPanel.FocusedRow, WTabelsRow)
            If Not row Is Nothing Then
                Dim dp = CType(DataProvider, WTabelsDataProvider)
                ' ValidateDelete runs before the confirmation prompt. If it throws, the question
                ' is never shown and nothing is deleted.
                dp.ValidateDelete(row.Code)
                ' The prompt defaults to No, so deletion happens only on an explicit Yes.
                If QuataVik.Core.UI.MessageBox.Show(String.Format(QuataVik.Core.Resources.ConfRecordDel, row.Code),
                                      CommonConst.ProgramName, Windows.MessageBoxButton.YesNo, Windows.MessageBoxImage.Question,
                                      Windows.MessageBoxResult.No) = Windows.MessageBoxResult.Yes Then
                    Main.BOS.BeginTrans()
                    ' The row's TS timestamp goes to Delete together with the code.
                    dp.Delete(row.Code, row.TS)
                    Main.BOS.CommitTrans()
                    ' After the commit, the panel is updated for the deleted code.
                    Main.CurrentViewPanel.Update(row.Code, True)
                End If
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The "edit only code" context function is offered only when a row is focused and AllowEdit is
    ''' true.
    ''' </summary>
    Protected Overrides Sub InitContextFunctions()
        If Not Main.CurrentViewPanel Is Nothing Then
            With Main.CurrentViewPanel
                If Not IsNothing(.FocusedRow) Then
                    If Me.AllowEdit Then
                        .AddContextFunction("ContextFunctions", "EditOnlyCode", Resources.EditCodeOfDirectories, AddressOf myFuncEditOnlyCode, "")
                    End If
                End If
            End With
        End If
    End Sub

    Private Sub myFuncEditOnlyCode()
        If Not Main.CurrentViewPanel Is Nothing Then
            Dim row = CType(Main.CurrentViewPanel.FocusedRow, WTabelsRow)
            If Not row Is Nothing Then
                Dim dp = CType(DataProvider, WTabelsDataProvider)
                ' Changing a code goes through the same ValidateDelete check as deleting, before
                ' the dialog is even built.
                dp.ValidateDelete(row.Code)

                Dim dialog = New UI.DialogWindow() With {
                    .Caption = QuataVik.Core.Resources.EditCodeOfDirectories + " - " + BusinessObjects.Resources.Resources.Tabel
                }
                ' The old code is shown read-only in a drop-down backed by a new WTabelsDataView.
                ' The new code is limited to 2 characters, which matches ValueMemberLength.
                dialog.AddDropDownControl("OldCode", Resources.OldCode, New WTabelsDataView, True).IsReadOnly = True
                Dim txt = dialog.AddStringControl("NewCode", Resources.NewCode, 2, True)
                dialog("OldCode") = row.Code
                dialog.SetFocusOnActivation = txt
                ' The focused row's TS is stored on the dialog so that EditOnlyCodeValidation can
                ' pass it to EditOnlyTabelCode.
                dialog.Properties.Add("TS", row.TS)
                AddHandler dialog.WindowValidation, AddressOf EditOnlyCodeValidation
                dialog.ShowDialog()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both codes are trimmed before they are compared. For example, "A " and "A" count as equal
    ''' and raise NewCodeEqualToOldCode. Any exception, from this check or from the provider, is
    ''' reported, marks the input invalid and puts focus back on NewCode.
    ''' </summary>
    Private Sub EditOnlyCodeValidation(ByVal dialog As UI.DialogWindow, ByVal args As UI.DialogWindowValidationArgs)
        Try
            Dim dp = CType(DataProvider, WTabelsDataProvider)
            Dim newcode = CType(dialog("NewCode"), String).Trim
            Dim oldcode = CType(dialog("OldCode"), String).Trim
            If newcode = oldcode Then Throw New QuataVik.Core.ASException(Resources.NewCodeEqualToOldCode)
            Main.BOS.BeginTrans()
            dp.EditOnlyTabelCode(oldcode, newcode, CType(dialog.Properties("TS"), Byte()))
            Main.BOS.CommitTrans()
            If Not Main.CurrentViewPanel Is Nothing Then
                Main.CurrentViewPanel.Refresh(False)
            End If
        Catch e As Exception
            UI.Settings.ErrorHandler(e)
            args.isValid = False
            args.SetFocusWhenInvalidSave = dialog.GetUIElement("NewCode")
        End Try
    End Sub

#Region "InitComboBoxEdit"

    Protected Overrides ReadOnly Property DropDownSupported() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' The value length of 2 matches the 2-character code limit used in TabelWindow and in the
    ''' code-edit dialog.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
        Return 2
    End Function

    Protected Overrides Function ValueMember(ByVal Index As Integer) As String
        ' VB member lookup ignores case, so `.code` resolves to the row's Code property.
        Return Me.Data(Index).code
    End Function

    Protected Overrides Function CommentMember(ByVal Index As Integer) As String
        Return Me.Data(Index).Caption
    End Function

#End Region
End Class
End Namespace
