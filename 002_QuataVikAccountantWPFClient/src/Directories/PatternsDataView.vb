' Presents the list of patterns as a grid with Code and Caption columns and, when it is used as a
' dropdown, lets the user pick a pattern by its code. Each action works on the row focused in the
' current view panel: it reads that row's code, loads a PatternDefinition for it and either opens
' it in a PatternDefinitionWindow or deletes it. The window also receives the panel's Id. Add,
' edit, delete, copy and export all depend on the base class's AllowOperation, while viewing is
' always allowed.
Imports System.Windows
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Accountant.BusinessObjects.Resources
Imports QuataVik.Accountant.WPFClient.Directories
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.UI
Imports QuataVik.Core.UI.XPF

Namespace Directories
    Public Class PatternsDataView
        Inherits DataView(Of PatternsRow, BusinessObjectsServer)

        ''' <summary>
        ''' The column keys "Code" and "Caption" match the PatternsRow fields. BeforeLoadData also
        ''' sorts by "Code", so renaming a column means changing both places.
        ''' </summary>
        Public Sub New()
            DataProvider = Main.BOS.Data.GetPatternsDataProvider
            With Columns
                .Add("Code", Core.Resources.Code)
                .Add("Caption", Core.Resources.Name)
            End With
        End Sub


        Public Overrides Function Caption() As String
            Return BusinessObjects.Resources.Resources.Patterns
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "Patterns"
            End Get
        End Property

        Public Overrides ReadOnly Property HelpID() As String
            Get
                Return "Accounting_Lists_StandardOperations"
            End Get
        End Property

        Public Overrides ReadOnly Property AllowAdd() As Boolean
            Get
                ' The add, edit, delete, copy and export permissions all return this same base
                ' value, so they switch on and off together. Only AllowView is fixed.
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

        Public Overrides ReadOnly Property AllowExport As Boolean
            Get
                Return MyBase.AllowOperation
            End Get
        End Property

        Public Overrides ReadOnly Property LoadingIndication() As LoadIndication
            Get
                Return LoadIndication.Allways
            End Get
        End Property

        Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
            With dvp
                ' The default ascending sort by code is applied only when no sort is set yet, so
                ' an order the user has chosen survives reloads.
                If Not .IsSorted Then .ColumnSortOrder("Code") =
                    DevExpress.Data.ColumnSortOrder.Ascending
            End With
        End Sub


        Public Overrides Sub Add()
            Dim ps As New PatternDefinitionWindow
            ' A new document is built without a code. dvpID is assigned only when a view panel is
            ' current, so otherwise the window keeps its default value.
            ps.Doc = New PatternDefinition(Main.BOS)
            If Main.CurrentViewPanel IsNot Nothing Then ps.dvpID = _
                Main.CurrentViewPanel.Id
            ps.Show(False)
        End Sub

        Public Overrides Sub Edit()
            If Main.CurrentViewPanel IsNot Nothing Then
                ' The pattern is reloaded from Main.BOS using only the row's code, not taken from
                ' the row itself. If there is no current panel or no focused row, nothing happens.
                Dim row As PatternsRow = Main.CurrentViewPanel.FocusedRow
                If row IsNot Nothing Then
                    Dim Code As String = row.Code
                    Dim ps As New PatternDefinitionWindow With {
                        .Doc = New PatternDefinition(Main.BOS, Code),
                        .dvpID = Main.CurrentViewPanel.Id}
                    ps.Show(False)
                End If
            End If
        End Sub

        Public Overrides Sub CreateCopy()
            If Main.CurrentViewPanel IsNot Nothing Then
                Dim row As PatternsRow = Main.CurrentViewPanel.FocusedRow
                If row IsNot Nothing Then
                    Dim Code As String = row.Code
                    Dim ps As New PatternDefinitionWindow
                    ' The loaded definition is cloned and the window gets the clone, so the stored
                    ' pattern is not the object being edited.
                    ps.Doc = (New PatternDefinition(Main.BOS, Code)).Clone
                    ps.dvpID = Main.CurrentViewPanel.Id
                    ps.Show(False)
                End If
            End If
        End Sub


        Public Overrides Sub View()
            If Main.CurrentViewPanel IsNot Nothing Then
                Dim row As PatternsRow = Main.CurrentViewPanel.FocusedRow
                If row IsNot Nothing Then
                    Dim Code As String = row.Code
                    Dim ps As New PatternDefinitionWindow With {
                        .Doc = New PatternDefinition(Main.BOS, Code),
                        .dvpID = Main.CurrentViewPanel.Id}
                    ' This is the same as Edit except that Show receives True, not False.
                    ps.Show(True)
                End If
            End If
        End Sub

        Public Overrides Sub Delete()
            If Main.CurrentViewPanel IsNot Nothing Then
                Dim row As PatternsRow = Main.CurrentViewPanel.FocusedRow
                If row IsNot Nothing Then
                    Dim Code As String = row.Code
                    Dim ps As New PatternDefinition(Main.BOS, Code)
                    ' MessageBoxResult.No is passed as the default result, so the record is
                    ' deleted only if the user explicitly answers Yes.
                    If Core.UI.MessageBox.Show(String.Format(Core.Resources.ConfRecordDel,
                                                     ps.Code),
                                       CommonConst.ProgramName, MessageBoxButton.YesNo,
                                       MessageBoxImage.Question,
                                       MessageBoxResult.No) = MessageBoxResult.Yes Then
                        ' The delete runs inside a transaction on Main.BOS. The panel is then
                        ' updated with the deleted code and True, so the grid reflects the
                        ' removal.
                        Main.BOS.BeginTrans()
                        ps.Delete(False)
                        Main.BOS.CommitTrans()
                        Main.CurrentViewPanel.Update(ps.Code, True)
                    End If
                End If
            End If
        End Sub

        Protected Overrides ReadOnly Property DropDownSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            ' Dropdown values are given a length of 8 for pattern codes.
            Return 8
        End Function

        Protected Overrides Function ValueMember(ByVal Index As Integer) As String
            ' Index refers to an entry in Data. The code becomes the dropdown value and the
            ' caption from CommentMember becomes its descriptive text.
            Return Data(Index).Code
        End Function

        Protected Overrides Function CommentMember(ByVal Index As Integer) As String
            Return CType(Data(Index), PatternsRow).Caption
        End Function

        Public Overrides Function PrepareToExport(ByVal row As PatternsRow) _
            As ExchangeBase()
            ' Each exported row loads its own full PatternDefinition by code and returns that
            ' document's exchange objects, so export does one load per row.
            Return (New PatternDefinition(Main.BOS, row.Code)).
                PrepareToExport()
        End Function

    End Class

End Namespace
