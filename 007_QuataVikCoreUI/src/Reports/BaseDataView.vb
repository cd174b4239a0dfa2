' Defines two read-only log views that load entries through their data providers and show date,
' user, operation, computer and comment columns. Each constructor creates its provider from the
' hosting environment's BOS, registers its filter values as named parameters and builds a caption.
' ApplyParametersToDataProvider copies those parameter values onto the provider, and
' BeforeLoadData defaults the order to newest first and refreshes the caption for the active
' panel. DirectoriesLogBaseDataView leaves the caption text to subclasses through GetCaption,
' while DocumentLogDataView formats its own caption from the document description.
Imports System.Windows
Imports QuataVik.Core
Imports QuataVik.Core.Reports
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Namespace Reports
Public MustInherit Class DirectoriesLogBaseDataView
    Inherits DataView(Of DirectoriesLogRow, Core.BusinessObjectsServerBase)
    Protected mCaption As String
    Public Sub New(DirectoryLogID As Byte, ItemID As Integer)
        DataProvider = New DirectoriesLogDataProvider(Settings.HostingEnvironment.BOS)

        ' The names DirLogID and ItemID are read back by the properties below, so the two must
        ' stay in step.
        AddParameter("DirLogID", Core.Resources.NameOfDirectories, DirectoryLogID)
        AddParameter("ItemID", Core.Resources.ItemList, ItemID)

        ' GetCaption runs from this base constructor before any subclass constructor body, so an
        ' override cannot rely on fields that the subclass sets there.
        mCaption = GetCaption()
        With Columns
            ' Day/month/two-digit year followed by 24-hour time with seconds.
            .Add("Date", Core.Resources.DateWord).Format = "dd/MM/yy H:mm:ss"
            .Add("UserName", Core.Resources.UserName)
            .Add("OpName", Core.Resources.Operation)
            .Add("CompName", Core.Resources.CompName)
            .Add("Comment", Core.Resources.Comment)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return mCaption
    End Function

    Protected MustOverride Function GetCaption() As String
    Public Overrides ReadOnly Property Name As String
        Get
            Return "DirectoriesLog"
        End Get
    End Property

    Public ReadOnly Property DirLogID As Byte
        Get
            ' DirectCast needs the stored value to be a boxed Byte exactly; a value of any other
            ' type throws InvalidCastException.
            Return DirectCast(Parameters("DirLogID").Value, Byte)
        End Get
    End Property
    Public ReadOnly Property ItemID As Integer
        Get
            Return DirectCast(Parameters("ItemID").Value, Integer)
        End Get
    End Property

    Protected Overrides Sub ApplyParametersToDataProvider()
        With CType(DataProvider, DirectoriesLogDataProvider)
            .DirectoryLogID = DirLogID
            .ItemID = ItemID
        End With
    End Sub
    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
        With dvp
            ' Date descending is applied only when no sort is set, so a sort the user has chosen
            ' is left alone.
            If Not .IsSorted Then .ColumnSortOrder("Date") = DevExpress.Data.ColumnSortOrder.Descending
            ' Recomputed only for the active panel, so the caption picks up any change in what
            ' GetCaption returns.
            If .IsActive Then mCaption = GetCaption()
        End With
    End Sub
End Class

Public Class DocumentLogDataView
    Inherits DataView(Of DocumentLogRow, Core.BusinessObjectsServerBase)
    Private mCaption As String
    Public Sub New(ISN As Guid)
        DataProvider = New DocumentLogDataProvider(Settings.HostingEnvironment.BOS)

        AddParameter("ISN", Core.Resources.DocumentISN, ISN)

        ' Built once here; a failure in getDocumentDescription propagates out of the constructor,
        ' unlike the guarded refresh in BeforeLoadData.
        mCaption = String.Format(Core.Resources.DocumentLogCaption, Settings.HostingEnvironment.getDocumentDescription(ISN))
        With Columns
            .Add("Date", Core.Resources.DateWord).Format = "dd/MM/yy H:mm:ss"
            .Add("UserName", Core.Resources.UserName)
            .Add("StateName", Core.Resources.State)
            .Add("OpName", Core.Resources.Operation)
            .Add("CompName", Core.Resources.CompName)
            .Add("Comment", Core.Resources.Comment)
        End With
    End Sub

    Public Overrides Function Caption() As String
        Return mCaption
    End Function
    Public Overrides ReadOnly Property Name As String
        Get
            Return "DocumentLog"
        End Get
    End Property

    Public ReadOnly Property ISN As Guid
        Get
            Return DirectCast(Parameters("ISN").Value, Guid)
        End Get
    End Property
    Protected Overrides Sub ApplyParametersToDataProvider()
        CType(DataProvider, DocumentLogDataProvider).ISN = ISN
    End Sub
    Protected Overrides Sub BeforeLoadData(dvp As DataViewPanel)
        With dvp
            If Not .IsSorted Then .ColumnSortOrder("Date") = DevExpress.Data.ColumnSortOrder.Descending
            If .IsActive Then
                Try
                    mCaption = String.Format(Core.Resources.DocumentLogCaption, Settings.HostingEnvironment.getDocumentDescription(ISN))
                Catch ex As Exception
                    ' A failed refresh shows the message and keeps the previous caption, and
                    ' loading carries on.
                    MessageBox.Show(ex.Message, Core.Resources.ErrorWord, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End Try
            End If
        End With
    End Sub
End Class
End Namespace
