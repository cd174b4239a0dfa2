' Carries one subscriber record across the data-contract boundary and notifies listeners when any
' property changes. Id and Name are required in incoming data. The other members are optional and
' keep their defaults when missing: Nothing for the strings and the list, the zero enum member for
' State, Date.MinValue for CreationDate and Nothing for LastUpdateDate. Each setter compares the
' old and new value, stores the new one and then calls RaisePropertyChanged with the property's
' name. That call is the only path to the PropertyChanged event. Unknown incoming elements are
' kept in ExtensionData so they survive a round trip.
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace b2b
''' <summary>
''' Բաժանորդ
''' </summary>
<Serializable> _
<DebuggerStepThrough> _
<GeneratedCode("System.Runtime.Serialization", "4.0.0.0")> _
<DataContract(Name:="Actor", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")> _
Friend Class Actor
    Implements IExtensibleDataObject, INotifyPropertyChanged

    <NonSerialized> _
    Private extensionDataField As ExtensionDataObject
    ''' <summary>
    ''' Id, Name and TaxCode carry no Order, so they are written first in alphabetical order.
    ''' CreationDate (Order 3) through LastUpdateDate (Order 8) follow; gaps in the Order numbers
    ''' are harmless.
    ''' </summary>
    Private IdField As Integer
    Private NameField As String
    <OptionalField> _
    Private TaxCodeField As String
    <OptionalField> _
    Private CreationDateField As Date
    <OptionalField> _
    Private MailAddressesField As List(Of String)
    <OptionalField> _
    Private StateField As StateEnum
    <OptionalField> _
    Private IsFakeField As Boolean
    <OptionalField> _
    Private CommentField As String
    <OptionalField> _
    Private LastUpdateDateField As Date?

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The serializer fills this with elements the contract does not define and writes them back;
    ''' setting it raises no PropertyChanged.
    ''' </summary>
    Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
        Get
            Return extensionDataField
        End Get
        Set(value As ExtensionDataObject)
            extensionDataField = value
        End Set
    End Property

    ''' <summary>
    ''' Ծածկագիր
    ''' </summary>
    <DataMember(IsRequired:=True)> _
    Friend Property Id As Integer
        Get
            Return IdField
        End Get
        Set(value As Integer)
            ' Integer Equals compares values, so setting the same Id again raises nothing.
            If Not IdField.Equals(value) Then
                IdField = value
                RaisePropertyChanged("Id")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Անուն
    ''' </summary>
    <DataMember(IsRequired:=True)> _
    Friend Property Name As String
        Get
            Return NameField
        End Get
        Set(value As String)
            ' Reference comparison: an equal but separately built string still counts as a change
            ' and raises the event.
            If Not Object.ReferenceEquals(NameField, value) Then
                NameField = value
                RaisePropertyChanged("Name")
            End If
        End Set
    End Property
    ''' <summary>
    ''' ՀՎՀՀ
    ''' </summary>
    <DataMember()> _
    Friend Property TaxCode As String
        Get
            Return TaxCodeField
        End Get
        Set(value As String)
            If Not Object.ReferenceEquals(TaxCodeField, value) Then
                TaxCodeField = value
                RaisePropertyChanged("TaxCode")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Գրանցման ժամկետ
    ''' </summary>
    <DataMember(Order:=3)> _
    Friend Property CreationDate As Date
        Get
            Return CreationDateField
        End Get
        Set(value As Date)
            If Not CreationDateField.Equals(value) Then
                CreationDateField = value
                RaisePropertyChanged("CreationDate")
            End If
        End Set
    End Property
    ''' <summary>
    '''  Էլ. փոստի հասցեների ցուցակ
    ''' </summary>
    <DataMember(Order:=4)> _
    Friend Property MailAddresses As List(Of String)
        Get
            Return MailAddressesField
        End Get
        Set(value As List(Of String))
            ' Only assigning a different list instance raises an event. Adding to or removing from
            ' the existing list leaves the reference unchanged and notifies nobody.
            If Not Object.ReferenceEquals(MailAddressesField, value) Then
                MailAddressesField = value
                RaisePropertyChanged("MailAddresses")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Բաժանորդի կարգավիճակ
    ''' </summary>
    <DataMember(Order:=5)> _
    Friend Property State As StateEnum
        Get
            Return StateField
        End Get
        Set(value As StateEnum)
            ' Enum Equals compares underlying values, so reassigning the current state raises
            ' nothing.
            If Not StateField.Equals(value) Then
                StateField = value
                RaisePropertyChanged("State")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Նշում ունի այն կազմակերպության մասին, որը բաժանորդագրման չի որսացել
    ''' </summary>
    <DataMember(Order:=6)> _
    Friend Property IsFake As Boolean
        Get
            Return IsFakeField
        End Get
        Set(value As Boolean)
            If Not IsFakeField.Equals(value) Then
                IsFakeField = value
                RaisePropertyChanged("IsFake")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Մեկնաբանություն բաժանորդի վերաբերյալ
    ''' </summary>
    <DataMember(Order:=7)> _
    Friend Property Comment As String
        Get
            Return CommentField
        End Get
        Set(value As String)
            If Not Object.ReferenceEquals(CommentField, value) Then
                CommentField = value
                RaisePropertyChanged("Comment")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Վերջին թարմացման ամսաթիվ
    ''' </summary>
    <DataMember(Order:=8)> _
    Friend Property LastUpdateDate As Date?
        Get
            Return LastUpdateDateField
        End Get
        Set(value As Date?)
            ' Nullable Equals treats two Nothing values as equal and Nothing as unequal to any
            ' date. Clearing a set date therefore raises exactly one event.
            If Not LastUpdateDateField.Equals(value) Then
                LastUpdateDateField = value
                RaisePropertyChanged("LastUpdateDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Protected so derived types can raise notifications too. Binding matches the passed name
    ''' against property names, so it must equal the property's name exactly.
    ''' </summary>
    Protected Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class

End Namespace
