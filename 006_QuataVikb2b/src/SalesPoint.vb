' Holds one sales point as a COM-visible, XML-serializable data object: its identity, tax code,
' real and mail addresses, description, space, sphere, state, inner GUID and contacts. The
' parameterless constructor gives a blank object for COM or XML callers. The Friend constructor
' fills one from a b2bSubscriber.SalesPoint, copying each field except Contacts.
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

'Торговая точка
<ComVisible(True),
Guid("796B3DE1-DD38-480E-A343-D62AB79070CD"),
 ClassInterface(ClassInterfaceType.AutoDual)>
<XmlRoot()>
Public Class SalesPoint

    Private _Id As Int32
    <XmlElement>
    Public Property Id As Int32
        Get
            Return _Id
        End Get
        Set(value As Int32)
            _Id = value
        End Set
    End Property

    Private _Name As String
    <XmlElement>
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property


    Private _TaxCode As String
    <XmlElement>
    Public Property TaxCode As String
        Get
            Return _TaxCode
        End Get
        Set(value As String)
            _TaxCode = value
        End Set
    End Property


    Private _RealAddress As Address
    <XmlElement>
    Public Property RealAddress As Address
        Get
            Return _RealAddress
        End Get
        Set(value As Address)
            _RealAddress = value
        End Set
    End Property


    Private _MailAddress As String
    <XmlElement>
    Public Property MailAddress As String
        Get
            Return _MailAddress
        End Get
        Set(value As String)
            _MailAddress = value
        End Set
    End Property


    Private _Description As String
    <XmlElement>
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property


    Private _Space As Int32
    <XmlElement>
    Public Property Space As Int32
        Get
            Return _Space
        End Get
        Set(value As Int32)
            _Space = value
        End Set
    End Property


    Private _Sphere As Int32
    <XmlElement>
    Public Property Sphere As Int32
        Get
            Return _Sphere
        End Get
        Set(value As Int32)
            _Sphere = value
        End Set
    End Property


    ''' <summary>
    ''' Kept as a plain Int32, not one of the state enums, and neither constructor checks its range.
    ''' </summary>
    Private _State As Int32
    <XmlElement>
    Public Property State As Int32
        Get
            Return _State
        End Get
        Set(value As Int32)
            _State = value
        End Set
    End Property


    Private _InnerGuid As Guid
    <XmlElement>
    Public Property InnerGuid As Guid
        Get
            Return _InnerGuid
        End Get
        Set(value As Guid)
            _InnerGuid = value
        End Set
    End Property


    ''' <summary>
    ''' Both constructors leave this Nothing, so readers must test for Nothing before indexing;
    ''' XmlArray writes the items as one wrapped list element.
    ''' </summary>
    Private _Contacts() As Contact
    <XmlArray>
    Public Property Contacts As Contact()
        Get
            Return _Contacts
        End Get
        Set(value As Contact())
            _Contacts = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor; strings start empty and RealAddress
    ''' starts as a new Address, so readers get "" and a usable address object instead of Nothing.
    ''' </summary>
    Public Sub New()
        Name = String.Empty
        TaxCode = String.Empty
        MailAddress = String.Empty
        Description = String.Empty
        RealAddress = New Address()
        Contacts = Nothing
    End Sub

    ''' <summary>
    ''' Copies the service object field by field and builds a separate Address from sp.RealAddress,
    ''' so changing this RealAddress leaves the service object's address untouched. Contacts is set
    ''' to Nothing here, not copied.
    ''' </summary>
    Friend Sub New(sp As b2bSubscriber.SalesPoint)
        Id = sp.Id
        Name = sp.Name
        TaxCode = sp.TaxCode
        MailAddress = sp.MailAddress
        Description = sp.Description
        InnerGuid = sp.InnerGuid
        RealAddress = New Address(sp.RealAddress)
        Space = sp.Space
        Sphere = sp.Sphere
        State = sp.State
        Contacts = Nothing
    End Sub
End Class
