' Part of the generic document window: builds the ribbon's Other page and its Operations and
' Reports groups on demand, and turns edits in editors, check boxes, drop-downs and grids into
' IsChanged. Every change handler here keeps the same rule: nothing is marked changed while
' FirstActivation is true, so values loaded when the window first opens don't count as edits. It
' also exposes the save, draft and reload buttons, keeps the grid and dialog mode check items in
' step with GridMode through PropertyChanged, and declares delegate types for entry-related
' callbacks.
Imports QuataVik.Core.MetaData
Imports System.ComponentModel
Imports System.Windows
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Ribbon

Partial Public MustInherit Class PODocumentWindow(Of T As PersistableObject)
    Inherits DXRibbonWindow
    Implements IDocumentWindow, INotifyPropertyChanged

#Region "Ribbon"

    ''' <summary>
    ''' Adds the page to the first ribbon category without checking for an existing one; both group
    ''' methods call it only when RibbonPageOther is still Nothing.
    ''' </summary>
    Protected Sub AddOtherRibbonPage()
        RibbonPageOther = New RibbonPage
        Ribbon.Categories(0).Pages.Add(RibbonPageOther)
        RibbonPageOther.Caption = Core.Resources.Other
    End Sub

    Protected Sub AddRibbonPageGroupActions()
        If RibbonPageOther Is Nothing Then
            AddOtherRibbonPage()
        End If

        ' The group is created once, and later calls leave it unchanged. AllowCollapse is False,
        ' so the group is not collapsed.
        If RibbonPageGroupActions Is Nothing Then
            RibbonPageGroupActions = New RibbonPageGroup
            RibbonPageGroupActions.AllowCollapse = False
            RibbonPageOther.Groups.Add(RibbonPageGroupActions)
            RibbonPageGroupActions.Caption = Core.Resources.Operations
        End If
    End Sub

    Protected Sub AddRibbonPageGroupReportes()
        If RibbonPageOther Is Nothing Then
            AddOtherRibbonPage()
        End If

        If RibbonPageGroupReportes Is Nothing Then
            RibbonPageGroupReportes = New RibbonPageGroup
            RibbonPageGroupReportes.AllowCollapse = False
            RibbonPageOther.Groups.Add(RibbonPageGroupReportes)
            RibbonPageGroupReportes.Caption = Core.Resources.Reports
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Bundles an editor with its layout item and caption.
    ''' </summary>
    Protected Class ControlDescriptor

        Public Property Control() As Windows.Controls.Control

        Public Property LayoutItem() As LayoutItemWithRequired

        Public Property Caption() As String

    End Class

    ''' <summary>
    ''' Being Shared, the handler delegate is a single instance that grids in any window with the
    ''' same T can use.
    ''' </summary>
    Private Shared Property GridRowsChangedHandler() As RoutedEventHandler

    Private Shared Sub GridRowsChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' A shared handler has no Me, so the window is found from the sender. If the sender is not
        ' inside a PODocumentWindow of the same T, TryCast gives Nothing and nothing changes.
        Dim parent As PODocumentWindow(Of T) = TryCast(Window.GetWindow(sender), PODocumentWindow(Of T))

        If Not IsNothing(parent) AndAlso Not parent.FirstActivation Then
            parent.IsChanged = True
        End If
    End Sub

    ''' <summary>
    ''' This handler and those below differ only in their signatures, which match their event types;
    ''' each sets IsChanged once FirstActivation is false.
    ''' </summary>
    Private Sub CheckEditChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Not FirstActivation Then
            Me.IsChanged = True
        End If
    End Sub

    Private Sub DropDownValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        If Not FirstActivation Then
            Me.IsChanged = True
        End If
    End Sub

    Protected Friend Sub GridCellValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.CellValueChangedEventArgs)
        If Not FirstActivation Then
            Me.IsChanged = True
        End If
    End Sub

    Private Sub GridValueChanged()
        If Not FirstActivation Then
            Me.IsChanged = True
        End If
    End Sub

    Private Sub ControlValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        If Not FirstActivation Then
            Me.IsChanged = True
        End If

    End Sub

    Private Sub ExchRateChanged(ByVal sender As Object, ByVal isRateChanged As Boolean, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        If Not FirstActivation Then
            Me.IsChanged = True
        End If
    End Sub

#Region "Ribbon"

    ''' <summary>
    ''' These properties give read-only access from outside to the ribbon buttons.
    ''' </summary>
    Public ReadOnly Property InnerBarButtonSave As BarButtonItem
        Get
            Return Me.BarButtonSave
        End Get
    End Property

    Public ReadOnly Property InnerBarButtonSaveAndNew As BarButtonItem
        Get
            Return Me.BarButtonSaveAndNew
        End Get
    End Property

    Public ReadOnly Property InnerBarButtonDraft As BarButtonItem
        Get
            Return Me.BarButtonDraft
        End Get
    End Property

    Public ReadOnly Property InnerBarButtonReload As BarButtonItem
        Get
            Return Me.BarButtonReload
        End Get
    End Property

    Private Sub DocumentWindow_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Handles Me.PropertyChanged

        ' Only GridMode is handled, and each check item is assigned only when its state differs:
        ' GridMode True checks row mode and unchecks dialog mode, and False does the reverse.
        If (e.PropertyName = "GridMode") Then
            If BarCheckGridRowMode.IsChecked <> GridMode Then
                BarCheckGridRowMode.IsChecked = GridMode
            End If
            If BarCheckDialogMode.IsChecked <> Not GridMode Then
                BarCheckDialogMode.IsChecked = Not GridMode
            End If
        End If



    End Sub

#End Region

    ''' <summary>
    ''' Delegate types for entry-control callbacks: refreshing with an ASException, clearing rows,
    ''' validating a control against a StoreRequest, a key-G preview and refreshing required grids.
    ''' </summary>
    Public Delegate Sub CallRefreshEntriesControlFromDocumentEventHandler(ByVal ex As ASException)
    Public Delegate Sub ClearEntriesRowsEventHandler()
    Public Delegate Sub InnerValidateEntriesControlEventHandler(ByVal myControl As Windows.Controls.Control, ByVal sr As StoreRequest)
    Public Delegate Sub PreviewKeyDownControlKeyGEventHandler()
    Public Delegate Sub RefreshRequiredEntriesGridsEventHandler()

End Class
