' Provides a dialog for editing a data view's settings: its caption, selected columns, grouping
' and sort order. The constructor hands a clone of the given settings to the column selection
' control, and the original object is written only when OK succeeds. The selection control drives
' the other two controls: when its column set changes or is reset, the grouping and order controls
' are rebuilt from its current columns.
Imports QuataVik.Core.MetaData
Imports DevExpress.Xpf.Layout.Core
Public Class DataViewSettingsWindow
    Private idv As IDataView
    Private DestinationDVS As DataViewSettings
    Private DVS As DataViewSettings
    Public Delegate Sub CaptionDelegate(ByVal Caption As String, ByRef Exists As Boolean)
    Public Property CheckCaption As CaptionDelegate
    Public Sub New(ByVal idv As IDataView, ByVal owner As Window, ByVal DVS As DataViewSettings, ByVal isDefault As Boolean)
        InitializeComponent()
        Me.idv = idv
        Me.Owner = owner
        DestinationDVS = DVS
        ' Edits go to this clone while the dialog is open, so the caller's object stays unchanged
        ' unless OkButton_Click fills it.
        Me.DVS = DVS.Clone
        Me.Title = Core.Resources.EditViewSetting
        TB_Caption.Text = Core.Resources.Name
        TE_Caption.EditValue = DVS.Caption
        ' For a default view the caption cannot be edited, and OK then skips caption validation
        ' and keeps the existing caption.
        If isDefault Then
            TB_Caption.Visibility = Windows.Visibility.Collapsed
            TE_Caption.Visibility = Windows.Visibility.Collapsed
        End If
        Me.ColumnsTab.Header = Core.Resources.Columns
        Me.GroupByTab.Header = Core.Resources.Grouping
        Me.SortTab.Header = Core.Resources.Sorting
        ColumnsSelectionControl.idv = idv
        ' Taken from the original settings before the controls are configured. With no saved
        ' columns, grouping and sorting are reset instead of restored from GroupBy and SortOrder.
        Dim NoColumns As Boolean = DVS.Columns.Count = 0
        ColumnsSelectionControl.DVS = Me.DVS
        ColumnsSelectionControl.Configure()
        Dim Cols As List(Of String) = ColumnsSelectionControl.GetColumns
        ColumnsGroupingControl.idv = idv
        ' The control is first configured with the selected columns, then given the saved grouping
        ' to apply against them.
        ColumnsGroupingControl.Configure(Cols)
        If NoColumns Then
            ColumnsGroupingControl.Reset()
        Else
            ColumnsGroupingControl.Configure(DVS.GroupBy)
        End If
        ColumnsOrderControl.idv = idv
        ColumnsOrderControl.Configure(Cols)
        If NoColumns Then
            ColumnsOrderControl.Reset()
        Else
            ColumnsOrderControl.Configure(DVS.SortOrder)
        End If
        If Not idv.AllowChangeGrouping Then
            GroupByTab.Visibility = Windows.Visibility.Hidden
        End If
        If Not idv.AllowChangeSorting Then
            SortTab.Visibility = Windows.Visibility.Hidden
        End If
        Me.OkButton.Content = Core.Resources.Ok
        Me.CancelButton.Content = Core.Resources.Cancel
        Settings.SetFonts(Me)
    End Sub
    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        Try
            If TE_Caption.Visibility <> Windows.Visibility.Collapsed Then
                Dim Caption As String = TE_Caption.Text.Trim
                If String.IsNullOrWhiteSpace(Caption) Then
                    TE_Caption.Focus()
                    ' The exception is caught below and passed to ErrorHandler. DialogResult is
                    ' not set, so the dialog stays open.
                    Throw New ASException(String.Format(Core.Resources.FieldIsEmpty, Core.Resources.Name))
                End If
                ' The duplicate check runs only when the trimmed caption changed. For example,
                ' editing " Sales " to "Sales" does not call CheckCaption, which reports a clash
                ' through its ByRef Exists.
                If Caption <> DVS.Caption.Trim AndAlso CheckCaption IsNot Nothing Then
                    Dim Exists As Boolean = False
                    CheckCaption.Invoke(Caption, Exists)
                    If Exists Then
                        TE_Caption.Focus()
                        Throw New ASException(String.Format(Core.Resources.DataViewNameDuplicate, Caption))
                    End If
                End If
                Me.DestinationDVS.Caption = Caption
            End If
            ColumnsSelectionControl.Fill(DestinationDVS)
            ' The list is cleared and refilled so the destination holds exactly the control's
            ' current order.
            DestinationDVS.SortOrder.Clear()
            For Each CO As ColumnOrder In ColumnsOrderControl.GetOrder
                DestinationDVS.SortOrder.Add(CO)
            Next
            DestinationDVS.GroupBy.Clear()
            For Each GroupList As List(Of String) In ColumnsGroupingControl.GetGrouping
                DestinationDVS.GroupBy.Add(GroupList)
            Next
            Me.DialogResult = True
        Catch ex As Exception
            Settings.HostingEnvironment.ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adding or removing a column rebuilds the order and grouping choices from the new selection.
    ''' </summary>
    Private Sub ColumnsSelectionControl_ColumnChanged() Handles ColumnsSelectionControl.ColumnAdded, ColumnsSelectionControl.ColumnRemoved
        Dim Cols As List(Of String) = ColumnsSelectionControl.GetColumns
        ColumnsOrderControl.ReConfigure(Cols)
        ColumnsGroupingControl.ReConfigure(Cols)
    End Sub

    ''' <summary>
    ''' A reset also clears the sorting and grouping, which keeps them consistent with the reset
    ''' columns.
    ''' </summary>
    Private Sub ColumnsSelectionControl_ResetClick() Handles ColumnsSelectionControl.ResetClick
        Dim Cols As List(Of String) = ColumnsSelectionControl.GetColumns
        ColumnsOrderControl.Configure(Cols)
        ColumnsOrderControl.Reset()
        ColumnsGroupingControl.Configure(Cols)
        ColumnsGroupingControl.Reset()
    End Sub
End Class
