' Shows and maintains a code/caption directory for one table, picked by the name given to the
' constructor, and also serves as a drop-down source and an export source for that table. The
' constructor gets the table's data provider and stores it in DataProvider, and every later
' operation casts it back to CodeCaptionPairsDataProvider. Add, copy, edit and view all go through
' a single dialog builder. The save itself runs inside the dialog's validation handler, between
' BOS BeginTrans and CommitTrans, and then refreshes the current panel when that panel shows this
' directory. Nearly every member switches on the stored table name and throws ASException for a
' name outside the five it knows.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports System
Imports System.Windows
Imports DevExpress.Xpf.Editors
Namespace Directories
Public Class CodeCaptionPairsDataView
    Inherits DataView(Of BusinessObjects.Directories.CodeCaptionPairsRow, BusinessObjectsServer)

    ''' <summary>
    ''' Table key that every Select Case branches on; an unknown name makes Caption, Name, the
    ''' dialogs and export throw, while HelpID returns an empty string.
    ''' </summary>
    Private sTableName As String
    ''' <summary>
    ''' Copied from the provider at construction and reported as the drop-down's value length.
    ''' </summary>
    Private LengthCodeField As Short

    Public Sub New(ByVal TableName As String)
        sTableName = TableName

        ' The provider is chosen by table name, and DataProvider must be set here because Delete,
        ' the dialogs and the validators all DirectCast it to CodeCaptionPairsDataProvider.
        Dim ddp = Main.BOS.Data().GetCodeCaptionPairsDataProvider(sTableName)
        Me.DataProvider = ddp
        LengthCodeField = ddp.LengthCodeField

        ' The column keys match the row's Code and Caption properties; BeforeLoadData sorts by the
        ' "Code" key.
        With Columns
            .Add("Code", Core.Resources.Code)
            .Add("Caption", Core.Resources.Name)
        End With
    End Sub

    ''' <summary>
    ''' COUNTRIES has no help topic and falls to Case Else, so it gets an empty string instead of an
    ''' exception.
    ''' </summary>
    Public Overrides ReadOnly Property HelpID As String
        Get
            Select Case sTableName
                Case "STDCOMM" : Return "Accounting_Lists_Comments"
                Case "DEPARTMENTS" : Return "Salary_Lists_Departments"
                Case "POSITIONS" : Return "Salary_Lists_Positions"
                Case "PROFESSIONS" : Return "Salary_Lists_Professions"
                Case Else : Return String.Empty
            End Select
        End Get
    End Property

    Public Overrides Function Caption() As String
        Select Case sTableName
            Case "STDCOMM" : Return QuataVik.Core.Resources.StandartComments
            Case "DEPARTMENTS" : Return Accountant.BusinessObjects.Resources.Resources.Departments
            Case "POSITIONS" : Return QuataVik.Core.Resources.Positions
            Case "PROFESSIONS" : Return Accountant.BusinessObjects.Resources.Resources.Professions
            Case "COUNTRIES" : Return QuataVik.Core.Resources.Countries
            Case Else : Throw New ASException(String.Format(Core.Resources.InvalidTableName, sTableName))
        End Select
    End Function

    ''' <summary>
    ''' Compared with CurrentViewPanel.IdvName to decide whether the open panel is showing this
    ''' directory before its focused row is used or it is refreshed.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Select Case sTableName
                Case "STDCOMM" : Return "StandartComments"
                Case "DEPARTMENTS" : Return "Departments"
                Case "POSITIONS" : Return "Positions"
                Case "PROFESSIONS" : Return "Professions"
                Case "COUNTRIES" : Return "Countries"
                Case Else : Throw New ASException(String.Format(Core.Resources.InvalidTableName, sTableName))
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Add, edit, delete, copy and export all follow the base AllowOperation flag; only viewing is
    ''' unconditional.
    ''' </summary>
    Public Overrides ReadOnly Property AllowAdd As Boolean
        Get
            Return MyBase.AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowEdit As Boolean
        Get
            Return MyBase.AllowOperation
        End Get
    End Property

    Public Overrides ReadOnly Property AllowView As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AllowDelete As Boolean
        Get
            Return MyBase.AllowOperation
        End Get
    End Property
    Public Overrides ReadOnly Property AllowCreateCopy As Boolean
        Get
            Return MyBase.AllowOperation
        End Get
    End Property
    Public Overrides ReadOnly Property AllowExport As Boolean
        Get
            Return MyBase.AllowOperation
        End Get
    End Property

    ''' <summary>
    ''' A default ascending Code sort is applied only when the panel has no sort yet, so a sort the
    ''' user chose survives a reload.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
        With dvp
            If Not .IsSorted Then
                .ColumnSortOrder("Code") = DevExpress.Data.ColumnSortOrder.Ascending
            End If
        End With
    End Sub

    Public Overrides Sub Add()
        ShowEditDialog(DialogWindowMode.NewMode)
    End Sub
    ''' <summary>
    ''' Copy opens the dialog in NewMode with forCreateCopy set: Caption is prefilled from the
    ''' focused row, Code is left empty, and saving goes through AddValidation like a new record.
    ''' </summary>
    Public Overrides Sub CreateCopy()
        ShowEditDialog(DialogWindowMode.NewMode, True)
    End Sub

    Public Overrides Sub Edit()
        ShowEditDialog(DialogWindowMode.EditMode)
    End Sub
    Public Overrides Sub View()
        ShowEditDialog(DialogWindowMode.ViewMode)
    End Sub
    ''' <summary>
    ''' ValidateDelete runs before the confirmation prompt, so an exception from it leaves the
    ''' method before the user is asked; the prompt defaults to No.
    ''' </summary>
    Public Overrides Sub Delete()
        If Not Main.CurrentViewPanel Is Nothing Then
            Dim row = DirectCast(Main.CurrentViewPanel.FocusedRow, BusinessObjects.Directories.CodeCaptionPairsRow)
            If Not row Is Nothing Then
                With DirectCast(MyBase.DataProvider, BusinessObjects.Directories.CodeCaptionPairsDataProvider)
                    .ValidateDelete(row.Code)
                    If Core.UI.MessageBox.Show(String.Format(Core.Resources.ConfRecordDel, row.Code), Common.CommonConst.ProgramName, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        ' Delete runs between BeginTrans and CommitTrans; an exception from Delete
                        ' propagates out of this method before CommitTrans is reached.
                        Main.BOS.BeginTrans()
                        .Delete(row.Code, row.TS)
                        Main.BOS.CommitTrans()

                        ' Update is given the deleted code so the panel can drop that row.
                        Main.CurrentViewPanel.Update(row.Code, True)
                    End If
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every known table uses the standard dialog. The ByRef value and comment return the saved
    ''' code and caption to the drop-down callers, and on input they supply prefill text when the
    ''' current panel is not this directory.
    ''' </summary>
    Private Function ShowEditDialog(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False, Optional ByVal owner As Window = Nothing, Optional ByVal top As Double = 0.0, Optional ByVal left As Double = 0.0, Optional ByVal ts() As Byte = Nothing, Optional ByRef value As String = "", Optional ByRef comment As String = "") As Boolean
        Select Case sTableName
            Case "STDCOMM", "DEPARTMENTS", "POSITIONS", "PROFESSIONS", "COUNTRIES"
                Return ShowStandardEditDialog(mode, forCreateCopy, owner, top, left, ts, value, comment)
            Case Else
                Throw New ASException(String.Format(Core.Resources.InvalidTableName, sTableName))
        End Select
    End Function

    ''' <summary>
    ''' The owner, top and left arguments are applied only when an owner window is passed, which
    ''' happens on the drop-down path; otherwise the window positions itself.
    ''' </summary>
    Private Function ShowStandardEditDialog(ByVal mode As DialogWindowMode, Optional ByVal forCreateCopy As Boolean = False, Optional ByVal owner As Window = Nothing, Optional ByVal top As Double = 0.0, Optional ByVal left As Double = 0.0, Optional ByVal ts() As Byte = Nothing, Optional ByRef value As String = "", Optional ByRef comment As String = "") As Boolean
        Dim row As BusinessObjects.Directories.CodeCaptionPairsRow = Nothing
        Dim dp = DirectCast(MyBase.DataProvider, BusinessObjects.Directories.CodeCaptionPairsDataProvider)

        With New Core.UI.DialogWindow(Nothing)
            If Not owner Is Nothing Then
                .Owner = owner
                .Top = top
                .Left = left
            End If

            .Caption = dp.SingleCaption
            .Mode = mode
            .HelpId = Me.HelpID
            Dim txtCode = .AddStringControl("Code", QuataVik.Core.Resources.Code, dp.LengthCodeField, True, False)
            ' Code is read-only in Edit and View modes because the record is saved under its code;
            ' changing a code goes through the separate EditOnlyCode dialog.
            txtCode.IsReadOnly = ((mode = DialogWindowMode.EditMode) OrElse (mode = DialogWindowMode.ViewMode))
            AddHandler txtCode.EditValueChanged, New EditValueChangedEventHandler(AddressOf CommonEventHandlers.TrimEditValueChanged)

            ' Caption stays editable in every mode except View.
            Dim txtCaption = .AddStringControl("Caption", QuataVik.Core.Resources.Name, dp.LengthCaptionField, True, False)
            txtCaption.IsReadOnly = (mode = DialogWindowMode.ViewMode)

            ' Prefill source: if the open panel shows this directory, its focused row is used; if
            ' another panel is open, the passed value and comment are used; if no panel is open,
            ' nothing is prefilled. In copy mode the code is never filled in.
            If (mode = DialogWindowMode.EditMode) OrElse (mode = DialogWindowMode.ViewMode) OrElse (forCreateCopy = True) Then
                If Not Main.CurrentViewPanel Is Nothing Then
                    If Main.CurrentViewPanel.IdvName = Name Then
                        row = DirectCast(Main.CurrentViewPanel.FocusedRow, BusinessObjects.Directories.CodeCaptionPairsRow)
                        If Not row Is Nothing Then
                            If Not forCreateCopy Then .Value("Code") = row.Code
                            .Value("Caption") = row.Caption
                        End If
                    Else
                        If Not forCreateCopy Then .Value("Code") = value
                        .Value("Caption") = comment
                    End If
                End If
            End If

            ' Only NewMode and EditMode attach a save handler, so ViewMode closes without saving.
            If mode = DialogWindowMode.NewMode Then 'add new
                AddHandler .WindowValidation, AddressOf AddValidation
            ElseIf mode = DialogWindowMode.EditMode Then 'edit
                ' The row's TS bytes go into Properties so EditStandardValidation can pass them to
                ' dp.Edit; the ts argument covers the drop-down edit, where no focused row of this
                ' directory exists.
                If Not row Is Nothing Then
                    .Properties.Add("TS", row.TS)
                ElseIf Not ts Is Nothing Then
                    .Properties.Add("TS", ts)
                End If
                AddHandler .WindowValidation, AddressOf EditValidation
                ' Focus starts on Caption because Code is read-only in this mode.
                .SetFocusOnActivation = txtCaption
            End If

            ' "Value" and "Comment" are added to Properties only by a validator that saved
            ' successfully, and they are read only when ShowDialog returns True.
            Dim retval As Boolean = .ShowDialog
            If retval Then
                value = DirectCast(.Properties("Value"), String)
                comment = DirectCast(.Properties("Comment"), String)
            End If
            Return retval
        End With
    End Function


    ''' <summary>
    ''' Routes the NewMode save to the standard handler for every known table.
    ''' </summary>
    Private Sub AddValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Select Case sTableName
            Case "STDCOMM", "DEPARTMENTS", "POSITIONS", "PROFESSIONS", "COUNTRIES"
                AddStandardValidation(dialog, args)
            Case Else
                Throw New ASException(String.Format(Core.Resources.InvalidTableName, sTableName))
        End Select
    End Sub

    ''' <summary>
    ''' The record is saved inside validation, so the dialog closes only after dp.Add and
    ''' CommitTrans succeed. Any exception is reported, sets isValid False to keep the dialog open,
    ''' and moves focus back to Code.
    ''' </summary>
    Private Sub AddStandardValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Try
            Dim dp = DirectCast(MyBase.DataProvider, BusinessObjects.Directories.CodeCaptionPairsDataProvider)
            With dialog
                Dim Code As String = DirectCast(.Value("Code"), String)
                Dim Caption As String = DirectCast(.Value("Caption"), String)
                Main.BOS.BeginTrans()
                dp.Add(Code, Caption)
                Main.BOS.CommitTrans()
                ' The panel is updated only when it is showing this directory; a drop-down opened
                ' from another view leaves that panel alone.
                If Not Main.CurrentViewPanel Is Nothing AndAlso Main.CurrentViewPanel.IdvName = Name Then
                    Main.CurrentViewPanel.Update(Code, True)
                End If
                ' These two entries are what ShowStandardEditDialog hands back to its ByRef
                ' caller.
                .Properties.Add("Value", Code)
                .Properties.Add("Comment", Caption)
            End With

        Catch ex As Exception
            QuataVik.Core.UI.Settings.ErrorHandler(ex)
            args.isValid = False
            args.SetFocusWhenInvalidSave = dialog.GetUIElement("Code")
        End Try
    End Sub

    ''' <summary>
    ''' Routes the EditMode save to the standard handler for every known table.
    ''' </summary>
    Private Sub EditValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Select Case sTableName
            Case "STDCOMM", "DEPARTMENTS", "POSITIONS", "PROFESSIONS", "COUNTRIES"
                EditStandardValidation(dialog, args)
            Case Else
                Throw New ASException(String.Format(Core.Resources.InvalidTableName, sTableName))
        End Select
    End Sub

    ''' <summary>
    ''' Works like AddStandardValidation, but passes the stored TS bytes to dp.Edit, and on failure
    ''' does not move focus.
    ''' </summary>
    Private Sub EditStandardValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Try

            Dim dp = DirectCast(MyBase.DataProvider, BusinessObjects.Directories.CodeCaptionPairsDataProvider)
            With dialog
                Dim Code As String = DirectCast(.Value("Code"), String)
                Dim Caption As String = DirectCast(.Value("Caption"), String)

                Main.BOS.BeginTrans()
                dp.Edit(Code, Caption, DirectCast(.Properties("TS"), Byte()))
                Main.BOS.CommitTrans()
                If Not Main.CurrentViewPanel Is Nothing AndAlso Main.CurrentViewPanel.IdvName = Name Then
                    Main.CurrentViewPanel.Update(Code, True)
                End If
                .Properties.Add("Value", Code)
                .Properties.Add("Comment", Caption)
            End With
        Catch ex As Exception
            QuataVik.Core.UI.Settings.ErrorHandler(ex)
            args.isValid = False
        End Try

    End Sub

    ''' <summary>
    ''' The code-change command is offered only for DEPARTMENTS, POSITIONS and PROFESSIONS, and only
    ''' when a row is focused and editing is allowed.
    ''' </summary>
    Protected Overrides Sub InitContextFunctions()
        If Not Main.CurrentViewPanel Is Nothing Then
            With Main.CurrentViewPanel
                If sTableName.Inlist({"DEPARTMENTS", "POSITIONS", "PROFESSIONS"}) Then
                    If Not IsNothing(.FocusedRow) AndAlso AllowEdit Then
                        .AddContextFunction("ContextFunctions", "EditOnlyCode", Core.Resources.EditCodeOfDirectories, AddressOf myFuncEditOnlyCode, "", "", True, True)
                    End If
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Opens a dialog that changes only the code of the focused record. ValidateDelete is called
    ''' first, so a record that fails the delete check gets no dialog.
    ''' </summary>
    Private Sub myFuncEditOnlyCode()
        If Not Main.CurrentViewPanel Is Nothing Then
            Dim row = DirectCast(Main.CurrentViewPanel.FocusedRow, BusinessObjects.Directories.CodeCaptionPairsRow)
            If Not row Is Nothing Then
                Dim dp = DirectCast(MyBase.DataProvider, BusinessObjects.Directories.CodeCaptionPairsDataProvider)
                dp.ValidateDelete(row.Code)

                Dim dialog = New DialogWindow(Nothing) With {.Caption = Core.Resources.EditCodeOfDirectories & " - " & dp.SingleCaption}
                With dialog
                    ' The old code is shown through a read-only drop-down over a new view of the
                    ' same table, so its caption appears next to it.
                    With .AddDropDownControl("OldCode", Core.Resources.OldCode, New CodeCaptionPairsDataView(sTableName), True, False, False, True, -1)
                        .IsReadOnly = True
                    End With
                    Dim txtCode = .AddStringControl("NewCode", Core.Resources.NewCode, dp.LengthCodeField, True, False)
                    .Value("OldCode") = row.Code
                    .SetFocusOnActivation = txtCode
                    ' The focused row's TS bytes are kept for EditOnlyCodeValidation to pass to
                    ' dp.EditOnlyCode.
                    .Properties.Add("TS", row.TS)
                    AddHandler .WindowValidation, AddressOf EditOnlyCodeValidation
                End With

                dialog.ShowDialog()

            End If
        End If
    End Sub
    ''' <summary>
    ''' Both codes are trimmed before comparing, so "01 " and "01" both become "01", throw
    ''' NewCodeEqualToOldCode, and the dialog stays open with focus on NewCode. On success the whole
    ''' panel is refreshed rather than one code updated.
    ''' </summary>
    Private Sub EditOnlyCodeValidation(ByVal dialog As DialogWindow, ByVal args As DialogWindowValidationArgs)
        Try
            Dim dp = DirectCast(MyBase.DataProvider, BusinessObjects.Directories.CodeCaptionPairsDataProvider)
            Dim newCode = (DirectCast(dialog.Value("NewCode"), String)).Trim
            Dim oldCode = (DirectCast(dialog.Value("OldCode"), String)).Trim
            If newCode = oldCode Then
                Throw New ASException(Core.Resources.NewCodeEqualToOldCode)
            End If
            Main.BOS.BeginTrans()
            dp.EditOnlyCode(oldCode, newCode, DirectCast(dialog.Properties("TS"), Byte()))
            Main.BOS.CommitTrans()

            If Not Main.CurrentViewPanel Is Nothing Then Main.CurrentViewPanel.Refresh(False)
        Catch ex As Exception
            Core.UI.Settings.ErrorHandler(ex)
            args.isValid = False
            args.SetFocusWhenInvalidSave = dialog.GetUIElement("NewCode")
        End Try
    End Sub
#Region "IDropDown Region"
    Protected Overrides ReadOnly Property DropDownSupported As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The drop-down value length is the code field length captured in the constructor.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
        Return LengthCodeField
    End Function

    ''' <summary>
    ''' ValueMember and CommentMember map a drop-down index to the Code and Caption of the loaded
    ''' Data row at that index.
    ''' </summary>
    Protected Overrides Function ValueMember(ByVal Index As Integer) As String
        Return Data(Index).Code
    End Function

    Protected Overrides Function CommentMember(ByVal Index As Integer) As String
        Return Data(Index).Caption
    End Function


    Protected Overrides ReadOnly Property AddNewSupported As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Adding and editing from the drop-down are supported, but enabled only when AllowOperation is
    ''' true.
    ''' </summary>
    Protected Overrides ReadOnly Property AddNewEnabled As Boolean
        Get
            Return AllowOperation
        End Get
    End Property

    Protected Overrides ReadOnly Property EditSupported As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property EditEnabled As Boolean
        Get
            Return AllowOperation
        End Get
    End Property

    ''' <summary>
    ''' Works on local copies and writes Value and Comment back only when the dialog saved, so a
    ''' cancel leaves the caller's values untouched.
    ''' </summary>
    Protected Overrides Function AddNew(ByRef Value As String, ByRef Comment As String, ByVal Owner As System.Windows.Window, ByVal Top As Double, ByVal Left As Double) As Boolean
        Dim Code As String = ""
        Dim Caption As String = ""
        Dim retVal = ShowEditDialog(DialogWindowMode.NewMode, False, Owner, Top, Left, Nothing, Code, Caption)
        If retVal Then
            Value = Code
            Comment = Caption
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Takes the current caption and TS for the given code from the BOS code/caption cache, then
    ''' opens the dialog in EditMode with them. This path works when the open panel belongs to
    ''' another directory.
    ''' </summary>
    Protected Overrides Function Edit(ByRef Value As String, ByRef Comment As String, ByVal Owner As System.Windows.Window, ByVal Top As Double, ByVal Left As Double) As Boolean
        Dim Code = Value
        Dim row = Main.BOS.Cache.CodeCaptionCache(sTableName).GetRowByCode(Code, True)
        Dim Caption = row.Caption
        Dim ts = row.TS
        Dim retVal = ShowEditDialog(DialogWindowMode.EditMode, False, Owner, Top, Left, ts, Code, Caption)
        If retVal Then
            Value = Code
            Comment = Caption
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Returns False when no row matches, leaving Comment and RealValue unchanged; on a match
    ''' RealValue becomes the stored code and Comment its caption.
    ''' </summary>
    Protected Overrides Function Validate(ByVal Value As String, ByRef Comment As String, ByRef RealValue As String) As Boolean
        Dim row = Me.GetRowByValue(Value)
        If row Is Nothing Then Return False
        Comment = row.Caption
        RealValue = row.Code
        Return True
    End Function
#End Region
#Region "Exchange Region"
    ''' <summary>
    ''' Wraps the row in a one-element array whose exchange type depends on the table, with Code
    ''' mapped to Code and Caption mapped to Name.
    ''' </summary>
    Public Overrides Function PrepareToExport(row As BusinessObjects.Directories.CodeCaptionPairsRow) As Core.Exchange.ExchangeBase()
        Select Case sTableName
            Case "STDCOMM"
                Return New Core.Exchange.ExchangeBase() {
                    New BusinessObjects.Exchange.StdCom() With {
                        .Code = row.Code,
                        .Name = row.Caption
                    }
                }
            Case "DEPARTMENTS"
                Return New Core.Exchange.ExchangeBase() {
                  New BusinessObjects.Exchange.Department() With {
                      .Code = row.Code,
                      .Name = row.Caption
                  }
              }
            Case "POSITIONS"
                Return New Core.Exchange.ExchangeBase() {
                  New BusinessObjects.Exchange.Position() With {
                      .Code = row.Code,
                      .Name = row.Caption
                  }
              }
            Case "PROFESSIONS"
                Return New Core.Exchange.ExchangeBase() {
                  New BusinessObjects.Exchange.Profession() With {
                      .Code = row.Code,
                      .Name = row.Caption
                  }
              }
            Case "COUNTRIES"
                Return New Core.Exchange.ExchangeBase() {
                  New BusinessObjects.Exchange.Country() With {
                      .Code = row.Code,
                      .Name = row.Caption
                  }
              }
            Case Else
                Throw New ASException(String.Format(Core.Resources.InvalidTableName, sTableName))
        End Select
    End Function
#End Region
End Class
End Namespace
