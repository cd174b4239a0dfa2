' Lists tree definitions in a grid and lets the user delete one, open its nodes for editing, or
' view or export its extension definition as XML. Each action reads the focused TreeDefinitionRow
' from Settings.HostingEnvironment.CurrentViewPanel. It identifies the tree by Name alone, either
' through the TreeDefinitionsDataProvider set in the constructor or through BOS.GetTree. Editing
' and XML output work on objects fetched from BOS rather than on the grid row itself.
Imports System.ComponentModel
Imports System.Windows
Imports QuataVik.Core
Imports QuataVik.Core.MetaData
Imports QuataVik.Core.UI.MetaData

Namespace MetaData
Public Class TreeDefinitionsDataView
    Inherits DataView(Of TreeDefinitionRow, BusinessObjectsServerBase)

    Sub New()
        MyBase.New()
        ' Delete casts DataProvider back to TreeDefinitionsDataProvider, so the provider set here
        ' must stay that type.
        DataProvider = New TreeDefinitionsDataProvider(Settings.HostingEnvironment.BOS)
        With Columns
            ' The row's Name field is shown under the Code heading, and Caption is shown under the
            ' Name heading.
            .Add("Name", Resources.Code)
            .Add("Caption", Resources.Name)
            .Add("CodeLen", Resources.CodeLen)
            .Add("CaptionLen", Resources.CaptionLen)
            .Add("Multilevel", Resources.Multilevel)
            .Add("PrefixBased", Resources.PrefixBased)
            .Add("HasExtension", Resources.HasExtension)
            .Add("DocumentBased", Resources.DocumentBased)
            .Add("System", Resources.System)
            .Add("NodeCaption", Resources.NodeName)
            .AddSorting("Name", False)
        End With
    End Sub

    Overrides Function Caption() As String
        Return Resources.TreeDefs
    End Function

    Overrides ReadOnly Property Name As String
        Get
            Return "TreeDefs"
        End Get
    End Property

    Overrides ReadOnly Property HelpID As String
        Get
            ' SeedSystem shares the "Extensions" help topic with the data-view extensions screen.
            Return If(SettingsHelper.SystemType = SystemTypes.SeedSystem, "Extensions", "TreeDefs")
        End Get
    End Property


    Public Overrides ReadOnly Property AllowEdit As Boolean
        Get
            ' Edit is always allowed, while Delete depends on AllowOperation.
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AllowDelete As Boolean
        Get
            Return AllowOperation
        End Get
    End Property

    Public Overrides Sub Delete()
        If Settings.HostingEnvironment.CurrentViewPanel IsNot Nothing Then
            Dim row As TreeDefinitionRow = CType(Settings.HostingEnvironment.CurrentViewPanel.FocusedRow, TreeDefinitionRow)
            If row IsNot Nothing Then
                ' System definitions throw an ASException before the confirmation prompt is shown.
                If row.System Then
                    Throw New ASException(Resources.SystemTreeDefDeleteNotAllowed)
                End If
                ' The prompt defaults to No. On Yes the provider deletes by Name and TS, and the
                ' panel updates the row keyed by the plain Name string rather than by a composite
                ' key.
                If MessageBox.Show(String.Format(Resources.ConfRecordDel, row.Name), Settings.HostingEnvironment.ApplicationName(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                    CType(DataProvider, TreeDefinitionsDataProvider).Delete(row.Name, row.TS)
                    Settings.HostingEnvironment.CurrentViewPanel.Update(row.Name, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the tree's nodes rather than the definition row. The tree is fetched from BOS by Name
    ''' and shown in a TreeNodesDataView with AllowOperation switched on.
    ''' </summary>
    Public Overrides Sub Edit()
        With Settings.HostingEnvironment.CurrentViewPanel
            If Not IsNothing(.FocusedRow) Then
                Dim row As TreeDefinitionRow = CType(.FocusedRow, TreeDefinitionRow)
                If Not row Is Nothing Then
                    Dim dv = New QuataVik.Core.UI.Directories.TreeNodesDataView(Settings.HostingEnvironment.BOS.GetTree(row.Name), "", True, True, True, False, True) With {
                            .AllowOperation = True
                    }
                    dv.Show(False, True)
                End If
            End If
        End With
    End Sub


    Protected Overrides Sub InitContextFunctions()
        If Settings.HostingEnvironment.CurrentViewPanel IsNot Nothing Then
            With Settings.HostingEnvironment.CurrentViewPanel
                ' Only view and export are offered here, for any focused row, with no
                ' AllowOperation check.
                If Not IsNothing(.FocusedRow) Then
                    .AddContextFunction("ContextFunctions", "ViewToXML", QuataVik.Core.Resources.View, AddressOf ViewToXMLTreeDef, "", "", False, True)
                    .AddContextFunction("ContextFunctions", "ExportToXML", QuataVik.Core.Resources.ExportToXML, AddressOf ExportToXMLTreeDef, "", "", False, True)
                End If
            End With
        End If
    End Sub

    Private Sub ViewToXMLTreeDef()
        ExportOrViewToXML(False)
    End Sub


    Private Sub ExportToXMLTreeDef()
        ExportOrViewToXML(True)
    End Sub
    
    ''' <summary>
    ''' Outputs the tree's extension definition, not the tree definition itself. When HasExtension
    ''' is false or ExtensionDefinition is Nothing, the command does nothing. IsExport picks export
    ''' (True) or view (False).
    ''' </summary>
    Private Sub ExportOrViewToXML(ByVal IsExport As Boolean)
        With Settings.HostingEnvironment.CurrentViewPanel
            If Not IsNothing(.FocusedRow) Then
                Dim row As TreeDefinitionRow = CType(.FocusedRow, TreeDefinitionRow)
                If row IsNot Nothing Then
                    Dim tree As Tree = Settings.HostingEnvironment.BOS.GetTree(row.Name)
                    If tree.HasExtension Then
                        Dim doc As DocumentExtensionDefinition = tree.ExtensionDefinition
                        If doc IsNot Nothing Then ExportOrViewXMLDocToFile(doc.StoreToXMLDocument, IsExport)
                    End If
                End If
            End If
        End With
    End Sub

End Class

End Namespace
