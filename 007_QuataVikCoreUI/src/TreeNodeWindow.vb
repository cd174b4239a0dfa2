' Provides the edit window for a single tree node, with fields that depend on the tree: a parent
' drop-down only for multilevel trees, a closed checkbox only when closing is available, and
' extension fields when the tree has an extension. ConstructUI builds the controls. OnNew, OnEdit,
' OnView and OnNewAfterSave load the document into them and set read-only state. FillDocument
' copies control values back before storing. AfterStore advances the code counter and refreshes an
' open node list.
Imports System.Windows.Controls
Imports QuataVik.Core.UI.Common

Public Class TreeNodeWindow
    Inherits PODocumentWindow(Of TreeNode)

    Dim mTree As Tree
    Dim WithEvents BE_Code As ButtonEditExt
    Dim TE_Caption As TextEditExt
    Dim WithEvents DD_Parent As DropDownControl
    Dim CHK_IsClosed As CheckEditExt
    ''' <summary>
    ''' Each optional control adds 20 to the default height before saved settings are restored.
    ''' </summary>
    Dim WidthValue As Double = 600.0
    Dim HeightValue As Double = 200.0

    Sub New(Tree As Tree)
        mTree = Tree
    End Sub

    ''' <summary>
    ''' Reloads the node from the tree by its current code, discarding in-memory edits.
    ''' </summary>
    Protected Overrides Sub ReLoadPersistableObject()
        Doc = New TreeNode(mTree, Doc.Code)
    End Sub

    Protected Overrides ReadOnly Property Caption As String
        Get
            Return mTree.NodeCaption
        End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Tree_" & mTree.Name
        End Get
    End Property

    Protected Overrides Sub ConstructUI()
        MyBase.ConstructUI()
        BE_Code = AddButtonEditControl(Nothing, If(String.IsNullOrWhiteSpace(mTree.CodeCaption), QuataVik.Core.Resources.Code, mTree.CodeCaption), True, mTree.CodeLen, 1, HorizontalAlignment.Left)
        ' Automatic numbering is not offered for multilevel prefix-based trees, where a child's
        ' code must start with its parent's code.
        BE_Code.AllowMagicButton = Not mTree.Multilevel OrElse Not mTree.PrefixBased
        BE_Code.MagicToolTip = QuataVik.Core.Resources.CodeNextNumbers
        AddHandler BE_Code.EditValueChanged, AddressOf CommonEventHandlers.TrimEditValueChanged
        TE_Caption = AddStringControl(Nothing, QuataVik.Core.Resources.Name, True, mTree.CaptionLen, HorizontalAlignment.Stretch)
        If mTree.Multilevel Then
            DD_Parent = AddDropDownControl(Nothing, QuataVik.Core.Resources.Parent, False, New QuataVik.Core.UI.Directories.TreeNodesDataView(mTree, "", True, True, True, False, True), False, HorizontalAlignment.Stretch)
            HeightValue += 20
        End If
        If mTree.IsClosedAvailable Then
            CHK_IsClosed = AddBooleanControl(Nothing, QuataVik.Core.Resources.Closed, HorizontalAlignment.Left, False)
            HeightValue += 20
        End If
        If mTree.HasExtension Then
            ConstructExtensionUI(mTree.ExtensionDefinition)
            ConstructExtensionTabedUI(mTree.ExtensionDefinition, Nothing)
        End If
        MinWidth = SizeCalculator.Width(200)
        MinHeight = SizeCalculator.Height(120)
        ' The window size is saved per tree.
        RegistryKey = "Tree " & mTree.Name
        RestoreSettings(WidthValue, HeightValue)
    End Sub

    ''' <summary>
    ''' Extension defaults apply only while the caption is still blank; then the next code is
    ''' proposed.
    ''' </summary>
    Protected Overrides Sub OnNew()
        MyBase.OnNew()
        LoadDataToControls()
        If String.IsNullOrWhiteSpace(TE_Caption.EditValue) AndAlso mTree.HasExtension Then SetExtensionDefaultValues()
        SetNextDocumentNumber()
    End Sub

    Protected Overrides Sub OnEdit()
        MyBase.OnEdit()
        LoadDataToControls()
        BE_Code.IsReadOnly = True
        SetFocusOnActivation = TE_Caption
    End Sub

    ''' <summary>
    ''' After "save and new", a fresh node replaces the document and the controls are cleared by
    ''' hand. The closed checkbox is locked because an unstored node cannot be closed.
    ''' </summary>
    Protected Overrides Sub OnNewAfterSave()
        Doc = New TreeNode(mTree)
        MyBase.OnNewAfterSave()
        BE_Code.IsReadOnly = False
        BE_Code.EditValue = ""
        SetNextDocumentNumber()
        TE_Caption.EditValue = ""
        If mTree.Multilevel Then
        End If
        If mTree.IsClosedAvailable Then
            CHK_IsClosed.IsChecked = False
            CHK_IsClosed.IsReadOnly = True
        End If
        If mTree.HasExtension Then SetExtensionDefaultValues()
    End Sub

    Protected Overrides Sub OnView()
        MyBase.OnView()
        LoadDataToControls()
        BE_Code.IsReadOnly = True
        TE_Caption.IsReadOnly = True
        If mTree.Multilevel Then DD_Parent.IsReadOnly = True
        If mTree.IsClosedAvailable Then CHK_IsClosed.IsReadOnly = True
        If mTree.HasExtension Then SetExtensionUIReadOnly(True)
    End Sub

    Private Sub LoadDataToControls()
        With Doc
            BE_Code.EditValue = .Code
            TE_Caption.EditValue = .Caption
            If mTree.Multilevel Then DD_Parent.Code = .Parent
            If mTree.IsClosedAvailable Then
                CHK_IsClosed.IsChecked = .IsClosed
                ' Closed can be set only on stored nodes; for unsaved nodes it is forced off and
                ' locked.
                CHK_IsClosed.IsReadOnly = Not .StoredInDb
                If Not .StoredInDb Then CHK_IsClosed.IsChecked = False
            End If
            If mTree.HasExtension Then LoadDataToExtensionControls()
        End With
    End Sub

    ''' <summary>
    ''' Warns when the code lacks the parent prefix. For example, with parent "01", code "0203"
    ''' warns and "0103" passes. Multilevel is checked first because DD_Parent exists only for
    ''' multilevel trees.
    ''' </summary>
    Private Sub BE_Code_Validate(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs) Handles BE_Code.Validate
        If mTree.Multilevel AndAlso mTree.PrefixBased AndAlso Not String.IsNullOrWhiteSpace(DD_Parent.Code) AndAlso e.Value IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.Value.ToString()) AndAlso Not e.Value.ToString().Trim().StartsWith(DD_Parent.Code.Trim()) Then
            e.IsValid = False
            e.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Warning
            e.ErrorContent = String.Format(QuataVik.Core.Resources.ErrPrefixChildParent, mTree.Caption, e.Value.ToString().Trim(), DD_Parent.Code.Trim())
        End If
    End Sub

    ''' <summary>
    ''' The prefix rule depends on both fields, so changing the parent re-validates the code.
    ''' </summary>
    Private Sub DD_Parent_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles DD_Parent.EditValueChanged
        BE_Code.DoValidate()
    End Sub

    Private Sub BE_Code_MagicClick() Handles BE_Code.MagicClick
        SetNextDocumentNumber()
        BE_Code.SelectAll()
    End Sub

    Private Sub SetNextDocumentNumber()
        If BE_Code.AllowMagicButton Then BE_Code.EditValue = Settings.HostingEnvironment().BOS().GetNextTreeNodeNumber(mTree)
    End Sub

    Protected Overrides Function AllowExportToXml() As Boolean
        Return True
    End Function

    Protected Overrides Sub FillDocument(ByVal sr As StoreRequest)
        With Doc
            .Code = BE_Code.Text
            .Caption = TE_Caption.Text
            If mTree.Multilevel Then .Parent = DD_Parent.Code
            If mTree.IsClosedAvailable Then .IsClosed = CHK_IsClosed.IsChecked.Value
            If mTree.HasExtension Then FillExtension()
        End With
    End Sub

    ''' <summary>
    ''' The counter advances only for new nodes with automatic numbering. One matching row with an
    ''' unchanged parent is updated in place. Otherwise the whole panel is reloaded and the node is
    ''' focused, because a parent change moves the node in the tree.
    ''' </summary>
    Protected Overrides Sub AfterStore(sr As StoreRequest, isNewDocument As Boolean)
        With Doc
            If isNewDocument AndAlso BE_Code.AllowMagicButton Then Settings.HostingEnvironment().BOS().SetNextTreeNodeNumber(mTree, .Code)
            Dim dataViewPanel As DataViewPanel = Settings.HostingEnvironment().FindDataViewPanel(dvpID)
            If dataViewPanel IsNot Nothing Then
                Dim updateRow As Boolean = True
                Dim matchedRows = dataViewPanel.MatchedRows(.Code)
                If matchedRows.Count = 1 AndAlso CType(matchedRows(0), TreeNode).Parent = .Parent Then
                    updateRow = False : dataViewPanel.Update(.Code, True)
                End If
                If updateRow Then dataViewPanel.Refresh(False) : dataViewPanel.FocusRowByValue(.Code)
            End If
        End With
    End Sub

    ''' <summary>
    ''' "Parent" and "IsClosed" return Nothing when those controls were not created.
    ''' </summary>
    Protected Overrides Function ControlByName(name As String) As Control
        Select Case name
            Case "Code" : Return BE_Code
            Case "Caption" : Return TE_Caption
            Case "Parent" : Return DD_Parent
            Case "IsClosed" : Return CHK_IsClosed
            Case Else : Return Nothing
        End Select
    End Function
End Class
