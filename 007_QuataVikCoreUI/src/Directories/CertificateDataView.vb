' Offers certificates from CertificateDataProvider for selection, including as a drop-down.
' Subject is the visible column, sort key and value member, limited to 50. The serial number is
' hidden as a column but returned as each row's comment.
Namespace Directories
Public Class CertificateDataView
    Inherits DataView(Of QuataVik.Core.Directories.CertificateDataProvider.CertificateRow, Core.BusinessObjectsServerBase)

    Public Sub New()
        MyBase.New()
        DataProvider = New Core.Directories.CertificateDataProvider(Settings.HostingEnvironment.BOS)

        Dim cols As DataViewColumnsCollection = Columns
        cols.Add("Subject", Resources.Name)
        cols.Add("SerialNumber", Resources.Code).Visible = False
        cols.AddSorting("Subject", True)
    End Sub

    Public Overrides Function Caption() As String
        Return Resources.SelectCertificate
    End Function

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Ceritificate"
        End Get
    End Property


    Protected Overrides ReadOnly Property DropDownSupported As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function ValueMemberLength() As Short
        Return 50
    End Function

    ''' <summary>
    ''' Index addresses the loaded Data rows, so the value and comment come from the same
    ''' certificate.
    ''' </summary>
    Protected Overrides Function ValueMember(Index As Integer) As String
        Return Data(Index).Subject
    End Function

    Protected Overrides Function CommentMember(Index As Integer) As String
        Return Data(Index).SerialNumber
    End Function
End Class
End Namespace
