' Shows analytic group 2 entries as a list and as a drop-down, and lets a permitted user create or
' change an entry through a generated dialog. Reads for the list go through the drop-down provider
' set up in the constructor, and writes go through a separate provider taken from BOS.Data. AddNew
' and Edit fill a DialogWindow from BOS.Params or the cache. After confirmation they write inside
' a BOS transaction and hand the code and caption back through their ByRef arguments. One access
' flag, read at construction, enables both the add button and the edit button.
Imports System.Windows
Imports QuataVik.Core.UI

Namespace Directories
Public Class AnalyticGroup2ListDataView
    Inherits DataView(Of BusinessObjects.Directories.AnalyticGroup2CacheRow, BusinessObjects.BusinessObjectsServer)

    ''' <summary>
    ''' This provider is used only for the writes made in AddNew and Edit, while the listed rows
    ''' come from DataProvider.
    ''' </summary>
    Private provider As BusinessObjects.Directories.AnalyticGroup2DataProvider

    Public Sub New(Optional ParentAccount As String = "", Optional NodeType As BusinessObjects.Directories.ChartOfAccountsNodeType = BusinessObjects.Directories.ChartOfAccountsNodeType.All, Optional ShowAsTree As Boolean = True)
        ' NodeType and ParentAccount filter the listed rows, and ShowAsTree also picks the code
        ' column below.
        DataProvider = New BusinessObjects.DropDownDataProviders.AnalyticGroup2ListDataProvider(BOS, NodeType, ParentAccount, ShowAsTree)
        provider = BOS.Data.GetAnalyticGroup2DataProvider
        With Columns
            ' A tree layout shows CodeForTree, which follows the hierarchy, instead of the plain
            ' Code.
            If ShowAsTree Then
                .Add("CodeForTree", Core.Resources.Code)
            Else
                .Add("Code", Core.Resources.Code)
            End If
            .Add("Caption", Core.Resources.Name)
            .Add("Accumulative", BusinessObjects.Resources.Resources.AccumulativGroup)
            .Add("ParentCode", Core.Resources.Parent)
        End With
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "AnalyticGroups2List" 'должен быть уникален
        End Get
    End Property

    Public Overrides Function Caption() As String
        Return BusinessObjects.Resources.Resources.AnalyticGroup2
    End Function

    Public Overrides ReadOnly Property HelpID As String
        Get
            Return "Accounting_Lists_AnalyticalGroups"
        End Get
    End Property

    Protected Overrides ReadOnly Property DropDownSupported As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function ValueMemberLength() As Short
        Return 12
    End Function

    Protected Overrides Function ValueMember(Index As Integer) As String
        Return Data(Index).Code
    End Function

    Protected Overrides Function CommentMember(Index As Integer) As String
        Return Data(Index).Caption
    End Function

    Public Overrides Function GetRowByValue(Value As String) As BusinessObjects.Directories.AnalyticGroup2CacheRow
        ' Trailing blanks are removed first, so a code padded to a fixed width still matches its
        ' cache row.
        Value = RTrim(Value)
        Return BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Value, True)
    End Function

    Protected Overrides ReadOnly Property AddNewSupported As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' This is evaluated for each instance during construction, from the user's rights on this
    ''' directory. It controls both adding and editing, so later changes to those rights only affect
    ''' views built afterwards.
    ''' </summary>
    Private mAllowOperationWithAdditionButtons As Boolean = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AnalyticGroups2, False)
    Protected Overrides ReadOnly Property AddNewEnabled As Boolean
        Get
            Return mAllowOperationWithAdditionButtons
        End Get
    End Property

    Protected Overrides ReadOnly Property EditSupported As Boolean
        Get
            Return True
        End Get
    End Property
    Protected Overrides ReadOnly Property EditEnabled As Boolean
        Get
            Return mAllowOperationWithAdditionButtons
        End Get
    End Property

    Protected Overrides Function AddNew(ByRef Value As String, ByRef Comment As String, Owner As Window, Top As Double, Left As Double) As Boolean
        Try
            Dim dw = New DialogWindow With {
            .Owner = Owner,
            .Top = Top,
            .Left = Left,
            .Caption = BusinessObjects.Resources.Resources.AnalyticGroup2,
            .Mode = DialogWindowMode.NewMode,
            .HelpId = HelpID
        }
            With dw
                ' The stored next code from BOS.Params is offered as the initial code, and the
                ' save below advances it.
                .AddStringControl("Code", Core.Resources.Code, BusinessObjects.Directories.AnalyticGroup2Table.CodeLength, True).EditValue = BOS.Params.NextAnalyticGroup2
                .AddStringControl("Caption", Core.Resources.Name, BusinessObjects.Columns.CaptionLength, True)
                .AddBooleanControl("Accumulative", BusinessObjects.Resources.Resources.AccumulativGroup)
                ' Parent candidates come from a new list of this same directory with default
                ' settings, so they are shown as a tree.
                .AddDropDownControl("Parent", Core.Resources.Parent, New AnalyticGroup2ListDataView)
                If .ShowDialog Then
                    With dw
                        ' The parent code is trimmed, so it is saved without surrounding blanks.
                        Dim NewCode = .Value("Code"),
                        Caption = .Value("Caption"),
                        Parent = .Value("Parent").Trim,
                        Accumulative = .Value("Accumulative")
                        ' The new row and the updated next-code default are written in one
                        ' transaction, so the default only moves when the row is committed.
                        BOS.BeginTrans()
                        provider.Add(NewCode, Caption, Parent, Accumulative)
                        BOS.Params().NextAnalyticGroup2 = NewCode.NextDocNum()
                        BOS.CommitTrans()
                        ' The caller receives the new code and caption, so the new entry can
                        ' become the current selection.
                        Value = NewCode
                        Comment = Caption
                        Return True
                    End With
                Else
                    Return False
                End If
            End With
        Catch ex As Exception
            ' Any failure is reported here and the method returns False, and Value and Comment
            ' keep what they held before.
            Core.UI.Settings.ErrorHandler(ex)
            Return False
        End Try
    End Function

    Protected Overrides Function Edit(ByRef Value As String, ByRef Comment As String, Owner As Windows.Window, Top As Double, Left As Double) As Boolean
        Try
            Dim dw = New DialogWindow With {
                .Owner = Owner,
                .Top = Top,
                .Left = Left,
                .Caption = BusinessObjects.Resources.Resources.AnalyticGroup2,
                .Mode = DialogWindowMode.EditMode,
                .HelpId = HelpID
            }
            With dw
                ' The code is the key of the entry being edited, so it is shown but cannot be
                ' changed.
                With .AddStringControl("Code", Core.Resources.Code, BusinessObjects.Directories.AnalyticGroup2Table.CodeLength, True)
                    .EditValue = Value
                    .IsReadOnly = True
                End With
                Dim AnalyticGroup2 As BusinessObjects.Directories.AnalyticGroup2CacheRow = BOS.Cache.AnalyticGroup2.GetAnalyticGroup2ByCode(Value)
                ' A code that is not in the cache raises an error that the Catch below reports, so
                ' no dialog opens for a missing entry.
                If AnalyticGroup2 Is Nothing Then
                    Throw New Core.ASException(String.Format(BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName, BusinessObjects.Resources.Resources.AnalyticGroup2, Value.Trim, BusinessObjects.Resources.Resources.AnalyticGroup2))
                End If
                .AddStringControl("Caption", Core.Resources.Name, BusinessObjects.Columns.CaptionLength, True).EditValue = AnalyticGroup2.Caption
                .AddBooleanControl("Accumulative", BusinessObjects.Resources.Resources.AccumulativGroup).IsChecked = AnalyticGroup2.Accumulative
                ' The existing parent is preselected, with its blanks trimmed off.
                .AddDropDownControl("Parent", Core.Resources.Parent, New AnalyticGroup2ListDataView).Code = AnalyticGroup2.ParentCode.Trim
                If .ShowDialog Then
                    With dw
                        Dim Caption = .Value("Caption"),
                        Parent = .Value("Parent").Trim,
                        Accumulative = .Value("Accumulative")
                        BOS.BeginTrans()
                        ' The chosen parent and the current parent are both passed in trimmed
                        ' form, along with the cached row's TS value.
                        provider.Edit(Value, Caption, Accumulative, Parent, AnalyticGroup2.ParentCode.Trim, AnalyticGroup2.TS)
                        BOS.CommitTrans()
                        ' Only Comment changes, because the code stays fixed while editing.
                        Comment = Caption
                        Return True
                    End With
                Else
                    Return False
                End If
            End With
        Catch ex As Exception
            Core.UI.Settings.ErrorHandler(ex)
            Return False
        End Try
    End Function

End Class


End Namespace
