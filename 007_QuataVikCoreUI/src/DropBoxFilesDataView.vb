' Lists files from Dropbox in a drop-down-capable view. The columns come from the provider, and a
' sort on ModifiedDate is added.
Option Strict On
Imports QuataVik

Public Class DropBoxFilesDataView
    Inherits DataView(Of DropBoxFilesDataProvider.DataRow, BusinessObjectsServerBase)

    Public Sub New(AccessToken As String)
        ' The access token is passed straight to the provider, which uses it to fetch the file
        ' list.
        DataProvider = New DropBoxFilesDataProvider(Settings.HostingEnvironment.BOS(), AccessToken)
        FillColumnsFromDataProvider()

        ' Runs after the columns are filled from the provider, so ModifiedDate must be one of
        ' those columns.
        Columns.AddSorting("ModifiedDate", True)
    End Sub

    Public Overrides Function Caption() As String
        Return Resources.FilesFromDropBox
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            Return "DropBoxFiles"
        End Get
    End Property

    Protected Overrides ReadOnly Property DropDownSupported As Boolean
        Get
            Return True
        End Get
    End Property
End Class
