' Defines a public, XML-serializable actor record that is filled from the internal
' b2bSubscriber.ActorCombined contract. The public constructor sets empty defaults, and the Friend
' constructor copies each field, turning lists into arrays and wrapping the address in a new
' Address. LastUpdateDate is left out of XML, and a read-only flag reports whether it holds a
' value.
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

<ComVisible(False)>
<Guid("32D84B24-3D32-4B06-B35E-768D203B122A")>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class ActorCombined


    Public Sub New()

        Id = 0
        Name = String.Empty
        TaxCode = String.Empty
        Logo = Nothing
        MailAddresses = Nothing
        PhoneNumbers = Nothing
        Website = String.Empty
        BusinessAddress = Nothing
        Description = String.Empty
        Comment = String.Empty
        LastUpdateDate = Nothing
    End Sub

    Friend Sub New(actor As b2bSubscriber.ActorCombined)
        Id = actor.Id
        Name = actor.Name
        TaxCode = actor.TaxCode
        Logo = actor.Logo
        ' ToArray makes a separate array, so later changes to the contract's list don't show up
        ' here. A Nothing list stays Nothing rather than becoming empty.
        MailAddresses = If(actor.MailAddresses Is Nothing, Nothing, actor.MailAddresses.ToArray())
        PhoneNumbers = If(actor.PhoneNumbers Is Nothing, Nothing, actor.PhoneNumbers.ToArray())
        Website = actor.Website
        BusinessAddress = New Address(actor.BusinessAddress)
        Description = actor.Description
        Comment = actor.Comment
        LastUpdateDate = actor.LastUpdateDate
    End Sub

    Public Property Id As Integer
    Public Property Name As String
    Public Property TaxCode As String
    Public Property Logo As Byte()
    Public Property MailAddresses As String()
    Public Property PhoneNumbers As String()
    Public Property Website As String
    Public Property BusinessAddress As Address
    Public Property Description As String
    Public Property Comment As String

    <XmlIgnore>
    Public Property LastUpdateDate As Nullable(Of DateTime)

    <XmlIgnore>
    <ComVisible(False)>
    Public ReadOnly Property LastUpdateDateAsStringSpecified As Boolean
        Get
            Return LastUpdateDate.HasValue
        End Get
    End Property

End Class
