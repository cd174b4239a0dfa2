' Lists data-view extension definitions in a grid and lets the user delete them, switch their
' Enabled and Default flags, and view or export one as XML. Each action reads the focused row from
' Settings.HostingEnvironment.CurrentViewPanel. It sends that row's Group and Name, plus TS for
' delete and enable changes, to the DataViewsExtensionsDataProvider created in the constructor. It
' then asks the panel to update that row or to refresh. InitContextFunctions picks which actions
' the focused row's menu offers, based on that row's current flags and on AllowOperation.
Imports System.ComponentModel
Imports System.Windows
Imports QuataVik.Core
Imports QuataVik.Core.MetaData
Imports QuataVik.Core.UI.MetaData

Namespace MetaData
Public Class DataViewsExtensionsDataView
    Inherits DataView(Of DataViewExtensionRow, BusinessObjectsServerBase)

    ''' <summary>
    ''' Delete, ChangeEnabled and ChangeDefault cast DataProvider back to
    ''' DataViewsExtensionsDataProvider, so the provider set here must stay that type.
    ''' </summary>
    Sub New()
        MyBase.New()
        DataProvider = New DataViewsExtensionsDataProvider(Settings.HostingEnvironment.BOS)

        With Columns
            .Add("Group", Resources.Group)
            .Add("GroupName", Resources.GroupName)
            ' The row's Name field is shown under the Code heading, and Caption is shown under the
            ' Name heading.
            .Add("Name", Resources.Code)
            .Add("Caption", Resources.Name)
            .Add("DropDown", Resources.DropDown)
            .Add("Default", Resources.DefaultForBaseView)
            .Add("Enabled", Resources.TemplateEnabled)
            .Add("System", Resources.System)
            ' Sorting is registered on Group first and then on Name, the same pair that identifies
            ' a row in every provider call below.
            .AddSorting("Group", False)
            .AddSorting("Name", False)
        End With
    End Sub

    Overrides Function Caption() As String
        Return Resources.DataViewsExtensions
    End Function

    Overrides ReadOnly Property Name As String
        Get
            Return "DataViewsExts"
        End Get
    End Property

    Overrides ReadOnly Property HelpID As String
        Get
            ' SeedSystem shares one help topic, "Extensions", with the tree definitions screen.
            Return If(SettingsHelper.SystemType = SystemTypes.SeedSystem, "Extensions", "DataViewsExts")
        End Get
    End Property

    Public Overrides ReadOnly Property AllowDelete As Boolean
        Get
            ' Delete rights follow AllowOperation, the same flag that gates the enable and default
            ' actions in InitContextFunctions.
            Return AllowOperation
        End Get
    End Property

    Overrides Sub Delete()
        If Settings.HostingEnvironment.CurrentViewPanel IsNot Nothing Then
            Dim row As DataViewExtensionRow = CType(Settings.HostingEnvironment.CurrentViewPanel.FocusedRow, DataViewExtensionRow)
            If row IsNot Nothing Then
                ' System rows are rejected with an ASException before any prompt, so the user is
                ' never asked to confirm a delete that cannot go ahead.
                If row.System Then
                    Throw New ASException(Resources.SystemDataViewDefDeleteNotAllowed)
                End If
                ' The prompt shows the Group and Name and defaults to No, so only an explicit Yes
                ' deletes.
                If MessageBox.Show(String.Format(Resources.ConfDataViewDel, row.Group, row.Name), Settings.HostingEnvironment.ApplicationName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                    ' The row's TS goes to the provider together with Group and Name. Afterwards
                    ' the panel is told to update the row under its Group/Name RowKey.
                    CType(DataProvider, DataViewsExtensionsDataProvider).Delete(row.Group, row.Name, row.TS)
                    Settings.HostingEnvironment.CurrentViewPanel.Update(New DataViewExtensionRow.RowKey(row.Group, row.Name), True)
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub InitContextFunctions()
        If Settings.HostingEnvironment.CurrentViewPanel IsNot Nothing Then
            With Settings.HostingEnvironment.CurrentViewPanel
                Dim row As DataViewExtensionRow = CType(.FocusedRow, DataViewExtensionRow)
                ' Enable/Disable and the default toggles need both a focused row and
                ' AllowOperation. Only the action that flips the current state is added; for
                ' example, an enabled row gets Disable but not Enable.
                If Not IsNothing(row) AndAlso AllowOperation Then
                    If row.Enabled Then
                        .AddContextFunction("ContextFunctions", "Disable", Resources.Disable, AddressOf DisableDataView, "", "", False, True)
                    Else
                        .AddContextFunction("ContextFunctions", "Enable", Resources.Enable, AddressOf EnabledDataView, "", "", False, True)
                    End If

                    If row.Default Then
                        .AddContextFunction("ContextFunctions", "SetDefaultOff", Resources.SetDefaultOff, AddressOf SetDefaultOffDataView, "", "", False, True)
                    Else
                        .AddContextFunction("ContextFunctions", "SetDefaultOn", Resources.SetDefaultOn, AddressOf SetDefaultOnDataView, "", "", False, True)
                    End If

                End If
                ' View and export need only a focused row, so they appear even when AllowOperation
                ' is false.
                If Not IsNothing(row) Then
                    .AddContextFunction("ContextFunctions", "ViewToXML", QuataVik.Core.Resources.View, AddressOf ViewToXMLDataView, "", "", False, True)
                    .AddContextFunction("ContextFunctions", "ExportToXML", QuataVik.Core.Resources.ExportToXML, AddressOf ExportToXMLDataView, "", "", False, True)
                End If
            End With
        End If
    End Sub


    Private Sub ViewToXMLDataView()
        ExportOrViewToXML(False)
    End Sub


    Private Sub ExportToXMLDataView()
        ExportOrViewToXML(True)
    End Sub
    
    ''' <summary>
    ''' IsExport chooses export (True) or view (False) in ExportOrViewXMLDocToFile. The definition
    ''' is loaded fresh from the database by Group and Name rather than built from the grid row, and
    ''' if the load returns Nothing the command does nothing.
    ''' </summary>
    Private Sub ExportOrViewToXML(ByVal IsExport As Boolean)
        With Settings.HostingEnvironment.CurrentViewPanel
            If Not IsNothing(.FocusedRow) Then
                Dim row As DataViewExtensionRow = CType(.FocusedRow, DataViewExtensionRow)
                If row IsNot Nothing Then
                    Dim doc As DataViewDefinition = DataViewDefinition.LoadFromDB(row.Group, row.Name, Settings.HostingEnvironment.BOS)
                    If doc IsNot Nothing Then ExportOrViewXMLDocToFile(doc.StoreToXMLDocument, IsExport)
                End If
            End If
        End With
    End Sub


    Private Sub DisableDataView()
        ChangeEnabled(False)
    End Sub

    Private Sub EnabledDataView()
        ChangeEnabled(True)
    End Sub

    ''' <summary>
    ''' Sends the new Enabled value with the row's TS, then updates only that row in the panel
    ''' through its RowKey.
    ''' </summary>
    Private Sub ChangeEnabled(ByVal value As Boolean)
        If Settings.HostingEnvironment.CurrentViewPanel IsNot Nothing Then
            Dim row As DataViewExtensionRow = CType(Settings.HostingEnvironment.CurrentViewPanel.FocusedRow, DataViewExtensionRow)
            If row IsNot Nothing Then
                CType(DataProvider, DataViewsExtensionsDataProvider).ChangeEnabled(row.Group, row.Name, row.TS, value)
                Settings.HostingEnvironment.CurrentViewPanel.Update(New DataViewExtensionRow.RowKey(row.Group, row.Name), True)
            End If
        End If
    End Sub

    Private Sub SetDefaultOffDataView()
        ChangeDefault(False)
    End Sub

    Private Sub SetDefaultOnDataView()
        ChangeDefault(True)
    End Sub

    ''' <summary>
    ''' Unlike ChangeEnabled, no TS is passed, and the whole panel is refreshed instead of a single
    ''' row being updated.
    ''' </summary>
    Private Sub ChangeDefault(ByVal value As Boolean)
        If Settings.HostingEnvironment.CurrentViewPanel IsNot Nothing Then
            Dim row As DataViewExtensionRow = CType(Settings.HostingEnvironment.CurrentViewPanel.FocusedRow, DataViewExtensionRow)
            If row IsNot Nothing Then
                CType(DataProvider, DataViewsExtensionsDataProvider).ChangeDefault(row.Group, row.Name, value)
                Settings.HostingEnvironment.CurrentViewPanel.Refresh(False)
            End If
        End If
    End Sub
End Class

End Namespace
