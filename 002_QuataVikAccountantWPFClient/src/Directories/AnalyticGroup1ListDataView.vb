' Shows analytic group 1 entries as a list and as a drop-down, and lets a permitted user add or
' edit an entry through a generated dialog. The constructor sets up a drop-down provider that
' reads the rows. It also keeps a separate provider from BOS.Data, which is used for writes.
' AddNew and Edit build a DialogWindow and fill it from BOS.Params or the cache. When the user
' confirms, they write through that second provider inside a BOS transaction and pass the
' resulting code and caption back through their ByRef arguments. The add and edit buttons both
' depend on one access flag, read when the view is created.
Imports System.Windows
Imports QuataVik.Core.UI

Namespace Directories
Public Class AnalyticGroup1ListDataView
    Inherits DataView(Of BusinessObjects.Directories.AnalyticGroup1CacheRow, BusinessObjects.BusinessObjectsServer)

    ''' <summary>
    ''' This provider does the writes for AddNew and Edit, while the rows shown in the list come
    ''' through DataProvider.
    ''' </summary>
    Private provider As BusinessObjects.Directories.AnalyticGroup1DataProvider

    Public Sub New(Optional ParentAccount As String = "", Optional NodeType As BusinessObjects.Directories.ChartOfAccountsNodeType = BusinessObjects.Directories.ChartOfAccountsNodeType.All, Optional ShowAsTree As Boolean = True)
        ' ParentAccount and NodeType narrow the rows that are listed, and ShowAsTree also decides
        ' below which code column is shown.
        DataProvider = New BusinessObjects.DropDownDataProviders.AnalyticGroup1ListDataProvider(BOS, NodeType, ParentAccount, ShowAsTree)
        provider = BOS.Data.GetAnalyticGroup1DataProvider
        With Columns
            ' In a tree layout the CodeForTree column replaces the plain Code, so the code column
            ' follows the hierarchy.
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
            Return "AnalyticGroups1List" 'должен быть уникален
        End Get
    End Property

    Public Overrides Function Caption() As String
        Return BusinessObjects.Resources.Resources.AnalyticGroup1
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

    Public Overrides Function GetRowByValue(Value As String) As BusinessObjects.Directories.AnalyticGroup1CacheRow
        ' Trailing blanks are cut off first, so a code padded to a fixed width still finds its
        ' cache row.
        Value = RTrim(Value)
        Return BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Value, True)
    End Function

    Protected Overrides ReadOnly Property AddNewSupported As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' This is read once per instance, while the view is being constructed, from the user's rights
    ''' for this directory. It enables both adding and editing, so a change of rights only shows up
    ''' in views created afterwards.
    ''' </summary>
    Private mAllowOperationWithAdditionButtons As Boolean = BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.AccountantSS, BusinessObjects.NavigationBarCommands.AnalyticGroups1, False)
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
                .Caption = BusinessObjects.Resources.Resources.AnalyticGroup1,
                .Mode = DialogWindowMode.NewMode,
                .HelpId = HelpID
                }
            With dw
                ' The code field starts at the stored next code from BOS.Params, and a successful
                ' save below moves that stored value on.
                .AddStringControl("Code", Core.Resources.Code, BusinessObjects.Directories.AnalyticGroup1Table.CodeLength, True).EditValue = BOS.Params.NextAnalyticGroup1
                .AddStringControl("Caption", Core.Resources.Name, BusinessObjects.Columns.CaptionLength, True)
                .AddBooleanControl("Accumulative", BusinessObjects.Resources.Resources.AccumulativGroup)
                ' The parent is chosen from a new list of this same directory with default
                ' settings, so it is shown as a tree.
                .AddDropDownControl("Parent", Core.Resources.Parent, New AnalyticGroup1ListDataView)
                If .ShowDialog Then
                    With dw
                        ' The parent code is trimmed, so it is stored without surrounding blanks.
                        Dim NewCode = .Value("Code"),
                            Caption = .Value("Caption"),
                            Parent = .Value("Parent").Trim,
                            Accumulative = .Value("Accumulative")
                        ' Adding the row and moving the next-code default happen inside one
                        ' transaction, so the default only advances together with a committed row.
                        BOS.BeginTrans()
                        provider.Add(NewCode, Caption, Parent, Accumulative)
                        BOS.Params().NextAnalyticGroup1 = NewCode.NextDocNum()
                        BOS.CommitTrans()
                        ' The new code and caption go back to the caller, so the drop-down can
                        ' select the entry that was just created.
                        Value = NewCode
                        Comment = Caption
                        Return True
                    End With
                Else
                    Return False
                End If
            End With
        Catch ex As Exception
            ' Any failure, including a rejected add, is reported here and the method returns
            ' False, and Value and Comment keep what they held before.
            Core.UI.Settings.ErrorHandler(ex)
            Return False
        End Try

    End Function
    Protected Overrides Function Edit(ByRef Value As String, ByRef Comment As String, Owner As Window, Top As Double, Left As Double) As Boolean
        Try
            Dim dw = New DialogWindow With {
                .Owner = Owner,
                .Top = Top,
                .Left = Left,
                .Caption = BusinessObjects.Resources.Resources.AnalyticGroup1,
                .Mode = DialogWindowMode.EditMode,
                .HelpId = HelpID
            }
            With dw
                ' The code identifies the entry being edited, so it is shown but it is read-only.
                With .AddStringControl("Code", Core.Resources.Code, BusinessObjects.Directories.AnalyticGroup1Table.CodeLength, True)
                    .EditValue = Value
                    .IsReadOnly = True
                End With
                Dim AnalyticGroup1 As BusinessObjects.Directories.AnalyticGroup1CacheRow = BOS.Cache.AnalyticGroup1.GetAnalyticGroup1ByCode(Value)
                ' If the code is not in the cache, an error is raised and the Catch below reports
                ' it, so no dialog opens for a missing entry.
                If AnalyticGroup1 Is Nothing Then
                    Throw New Core.ASException(String.Format(BusinessObjects.Resources.Resources.ValueDoesNotExistInTheListWithName, BusinessObjects.Resources.Resources.AnalyticGroup1, Value.Trim, BusinessObjects.Resources.Resources.AnalyticGroup1))
                End If
                .AddStringControl("Caption", Core.Resources.Name, BusinessObjects.Columns.CaptionLength, True).EditValue = AnalyticGroup1.Caption
                .AddBooleanControl("Accumulative", BusinessObjects.Resources.Resources.AccumulativGroup).IsChecked = AnalyticGroup1.Accumulative
                ' The current parent is preselected, with its blanks trimmed off.
                .AddDropDownControl("Parent", Core.Resources.Parent, New AnalyticGroup1ListDataView).Code = AnalyticGroup1.ParentCode.Trim
                If .ShowDialog Then
                    With dw
                        Dim Caption = .Value("Caption"),
                            Parent = .Value("Parent").Trim,
                            Accumulative = .Value("Accumulative")
                        BOS.BeginTrans()
                        ' Both the chosen parent and the current parent are passed, each trimmed,
                        ' together with the cached row's TS value.
                        provider.Edit(Value, Caption, Accumulative, Parent, AnalyticGroup1.ParentCode.Trim, AnalyticGroup1.TS)
                        BOS.CommitTrans()

                        ' Only Comment is updated, because the code cannot change in this dialog
                        ' and Value already holds it.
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
