' Shows complects in a data view sorted by MTCode unless the user already picked a sort, and
' serves them as a drop-down source with MTCode as the value and Caption as the comment. When a
' row is focused and the parts access check passes, a context function opens a parts view for that
' complect's MTID. Export turns each complect row into one exchange complect by loading its parts
' through a separate parts data provider.
Imports QuataVik.Core

Namespace Directories
  Public Class ComplectsDataView
    Inherits UI.DataView(Of BusinessObjects.Directories.ComplectsRow, BusinessObjects.BusinessObjectsServer)

    Public Sub New()
      DataProvider = Main.BOS.Data.GetComplectsDataProvider

      With Columns
        .Add("MTCode", Core.Resources.Code)
        .Add("Caption", Core.Resources.Name)
        .Add("UnitBrief", BusinessObjects.Resources.Resources.QntUnit)
        .Add("Description", Core.Resources.Specification)
      End With
    End Sub

#Region "Overrides"
#Region "Common Properties"
    Public Overrides Function Caption() As String
      Return Core.Resources.Complects
    End Function

    Public Overrides ReadOnly Property Name As String
      Get
        Return "Complects"
      End Get
    End Property

    Public Overrides ReadOnly Property HelpID As String
      Get
        Return "Warehouse_Lists_Complects"
      End Get
    End Property

    ''' <summary>
    ''' Sets the default ascending MTCode sort only when the panel has no sort yet, so a sort the
    ''' user chose survives reloads.
    ''' </summary>
    Protected Overrides Sub BeforeLoadData(ByVal dvp As UI.DataViewPanel)
      With dvp
        If Not .IsSorted Then
          .ColumnSortOrder("MTCode") = DevExpress.Data.ColumnSortOrder.Ascending
        End If
      End With
    End Sub

    Public Overrides ReadOnly Property LoadingIndication As UI.LoadIndication
      Get
        Return UI.LoadIndication.Allways
      End Get
    End Property
#End Region

#Region "ContextFunctions"
    ''' <summary>
    ''' The function is added only when a panel exists and has a focused row, because its handler
    ''' works on that row.
    ''' </summary>
    Protected Overrides Sub InitContextFunctions()
      If Not Main.CurrentViewPanel Is Nothing Then
        With Main.CurrentViewPanel
          If Not IsNothing(.FocusedRow) Then
            If Main.BOS.UserAccess(BusinessObjects.Common.SubSystemTypes.MaterialsSS, BusinessObjects.NavigationBarCommands.MTComplectsParts, True) Then
              .AddContextFunction("ContextFunctions", "ShowComplectPart", BusinessObjects.Resources.Resources.MTComplectation, AddressOf myFuncShowComplectPart, "", "", False, True)
            End If
          End If
        End With
      End If
    End Sub

    ''' <summary>
    ''' Reads the focused row when invoked rather than when the menu was built; with no panel or no
    ''' focused row it does nothing.
    ''' </summary>
    Private Sub myFuncShowComplectPart()
      If Not Main.CurrentViewPanel Is Nothing Then
        Dim r As BusinessObjects.Directories.ComplectsRow = Main.CurrentViewPanel.FocusedRow
        If Not r Is Nothing Then
          Dim dv As New MTComplectsPartsDataView(r.MTID)
          ' Editing in the parts view needs both view and operation access to the parts command.
          ' If either is missing, AllowOperation is False.
          dv.AllowOperation = Main.BOS.UserAccess(SubSystemTypes.MaterialsSS,
                                                  NavigationBarCommands.MTComplectsParts, True) AndAlso
                              Main.BOS.UserAccess(SubSystemTypes.MaterialsSS,
                                                  NavigationBarCommands.MTComplectsParts, False)
          dv.Show(False, True)
        End If
      End If
    End Sub
#End Region

#Region "Exchange"
    ''' <summary>
    ''' Export follows the base view's AllowOperation, so users who cannot operate on complects
    ''' cannot export them.
    ''' </summary>
    Public Overrides ReadOnly Property AllowExport As Boolean
      Get
        Return AllowOperation
      End Get
    End Property

    ''' <summary>
    ''' Queries the given complect's parts by MTID on every call and copies each part row into an
    ''' exchange part, mapping MTDest to the complect code and MTSource to the part code. A complect
    ''' with no parts still yields one exchange object with an empty list, so the result is always a
    ''' one-element array.
    ''' </summary>
    Public Overrides Function PrepareToExport(ByVal row As BusinessObjects.Directories.ComplectsRow) As Core.Exchange.ExchangeBase()
      Dim r As New BusinessObjects.Exchange.MTComplect
      Dim parts As List(Of BusinessObjects.Directories.MTComplectsPartsRow) = _
             Main.BOS.Data.GetMTComplectsPartsDataProvider(row.MTID).Execute()
      r.ComplectParts = New List(Of BusinessObjects.Exchange.MTComplectPart)
      With r
        For Each part As BusinessObjects.Directories.MTComplectsPartsRow In parts
          .ComplectParts.Add(New BusinessObjects.Exchange.MTComplectPart() With {.MTComplectCode = part.MTDest,
                                                                                 .PartCode = part.MTSource,
                                                                                 .Quantity = part.QTY,
                                                                                 .ComplectQuantity = part.ComplectQTY,
                                                                                 .SummPart = part.SummPart,
                                                                                 .Type = part.Type})
        Next
      End With
      Return {r}
    End Function
#End Region
#End Region

#Region "DropDown and AddNew supporting"
    Protected Overrides ReadOnly Property DropDownSupported As Boolean
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Width of the drop-down value column; ValueMember and CommentMember index into the base
    ''' view's loaded Data.
    ''' </summary>
    Protected Overrides Function ValueMemberLength() As Short
      Return 20
    End Function

    Protected Overrides Function ValueMember(ByVal Index As Integer) As String
      Return Data(Index).MTCode
    End Function

    Protected Overrides Function CommentMember(ByVal Index As Integer) As String
      Return Data(Index).Caption
    End Function
#End Region
  End Class
End Namespace
