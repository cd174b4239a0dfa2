' Holds one account record passed through data-contract serialization, and raises change
' notifications for bound consumers. Each property setter stores its value and calls
' RaisePropertyChanged only when the new value differs, so listeners get one event per real
' change. Number and Name must be present in incoming data. IsDefault and IsClosed may be missing,
' and then they stay False. Elements the contract does not define are kept in ExtensionData and
' written back on output.
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace b2b
''' <summary>
''' Հաշիվ
''' </summary>
<Serializable> _
<DebuggerStepThrough> _
<GeneratedCode("System.Runtime.Serialization", "4.0.0.0")> _
<DataContract(Name:="Account", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")> _
Friend Class Account
    Implements IExtensibleDataObject, INotifyPropertyChanged

    ''' <summary>
    ''' Field-level serialization skips this field; under data-contract serialization the same data
    ''' travels through the ExtensionData property instead.
    ''' </summary>
    <NonSerialized> _
    Private extensionDataField As ExtensionDataObject
    ''' <summary>
    ''' Number has no Order on its data member, so it is written first, before Name (Order 1),
    ''' IsDefault (2) and IsClosed (3).
    ''' </summary>
    Private NumberField As String
    Private NameField As String
    ''' <summary>
    ''' OptionalField lets field-level deserialization accept a stream that lacks this field; the
    ''' flag then stays False.
    ''' </summary>
    <OptionalField> _
    Private IsDefaultField As Boolean
    <OptionalField> _
    Private IsClosedField As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
    End Sub

    Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
        Get
            Return extensionDataField
        End Get
        Set(value As ExtensionDataObject)
            extensionDataField = value
        End Set
    End Property

    ''' <summary>
    ''' Հաշվի համարը
    ''' </summary>
    <DataMember(IsRequired:=True)> Friend Property Number As String
        Get
            Return NumberField
        End Get
        Set(value As String)
            ' Strings are compared by reference, not by text. Setting "A" and then a newly built
            ' string "A" therefore raises the event a second time.
            If Not Object.ReferenceEquals(NumberField, value) Then
                NumberField = value
                RaisePropertyChanged("Number")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Հաշվի անվանումը
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=1)> Friend Property Name As String
        Get
            Return NameField
        End Get
        Set(value As String)
            If Not Object.ReferenceEquals(NameField, value) Then
                NameField = value
                RaisePropertyChanged("Name")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Գործընթացի գործադողի հաշիվը
    ''' </summary>
    <DataMember(Order:=2)> Friend Property IsDefault As Boolean
        Get
            Return IsDefaultField
        End Get
        Set(value As Boolean)
            ' Boolean Equals compares values, so assigning the current value again raises nothing.
            If Not IsDefaultField.Equals(value) Then
                IsDefaultField = value
                RaisePropertyChanged("IsDefault")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Դադարեցված հաշիվ
    ''' </summary>
    <DataMember(Order:=3)> Friend Property IsClosed As Boolean
        Get
            Return IsClosedField
        End Get
        Set(value As Boolean)
            If Not IsClosedField.Equals(value) Then
                IsClosedField = value
                RaisePropertyChanged("IsClosed")
            End If
        End Set
    End Property

    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so setters work the same before any
    ''' binding exists.
    ''' </summary>
    Protected Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class

End Namespace
