' Holds the data that describes one installation: application and localization codes, key serial
' and info, computer identity and fingerprint, install directory, application, OS and .NET
' versions, SQL Server and database details, company tax code and name, and an actor id. It is a
' plain property bag with no logic of its own.
Namespace Updates
    ''' <summary>
    ''' ComVisible(False) hides this public class from COM clients.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class ApplicationUpdateRequest

        Public Property Application As System.Int16
        Public Property Localization As System.Int16
        Public Property KeySerialNumber As System.String
        Public Property KeyInfo As System.String
        Public Property ComputerId As System.Guid
        Public Property ComputerName As System.String
        Public Property Fingerprint As System.String
        Public Property BaseDirectory As System.String
        Public Property ApplicationVersion As System.String
        Public Property OSVersion As System.String
        Public Property DotNetVersion As System.String
        Public Property SqlServerName As System.String
        Public Property SqlServerEdition As System.String
        Public Property SqlServerVersion As System.String
        Public Property SqlObjectVersion As System.String
        Public Property DatabaseId As System.Guid
        Public Property DatabaseName As System.String
        Public Property TaxCode As System.String
        Public Property CompanyName As System.String
        Public Property ActorId As System.Int32

    End Class
End Namespace
