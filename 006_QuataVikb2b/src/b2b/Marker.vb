' Represents a titled, typed geographic point as a data contract that raises PropertyChanged on
' real changes. Location is required and refers to a separate GeoLocation object. Title and Type
' are optional, and Type falls back to its enum's zero member when absent. None of the three
' members has an Order, so they are written alphabetically: Location, Title, Type.
Imports System.Runtime.Serialization
Imports System.CodeDom.Compiler
Imports System.ComponentModel

Namespace b2b
''' <summary>
''' Աշխարհագրական նիշ
''' </summary>
<Serializable> _
<DebuggerStepThrough> _
<GeneratedCode("System.Runtime.Serialization", "4.0.0.0")> _
<DataContract(Name:="Marker", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")> _
Friend Class Marker
    Implements IExtensibleDataObject, INotifyPropertyChanged

    <NonSerialized> _
    Private extensionDataField As ExtensionDataObject
    ''' <summary>
    ''' Required in incoming data; deserialization throws when the Location element is missing.
    ''' </summary>
    Private LocationField As GeoLocation
    <OptionalField> _
    Private TitleField As String
    <OptionalField> _
    Private TypeField As MarkerType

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
    ''' Տեղորոշումը
    ''' </summary>
    <DataMember(IsRequired:=True)> Friend Property Location As GeoLocation
        Get
            Return LocationField
        End Get
        Set(value As GeoLocation)
            ' Compared by identity. Swapping in another GeoLocation with equal coordinates raises
            ' the event, while editing the current one raises nothing on this Marker.
            If Not Object.ReferenceEquals(LocationField, value) Then
                LocationField = value
                RaisePropertyChanged("Location")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Վերնագիրը
    ''' </summary>
    <DataMember()> Friend Property Title As String
        Get
            Return TitleField
        End Get
        Set(value As String)
            ' Reference comparison: equal text in a new string instance still counts as a change.
            If Not Object.ReferenceEquals(TitleField, value) Then
                TitleField = value
                RaisePropertyChanged("Title")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Տեսակը
    ''' </summary>
    <DataMember> Friend Property Type As MarkerType
        Get
            Return TypeField
        End Get
        Set(value As MarkerType)
            ' Enum Equals compares underlying values, so reassigning the current type raises
            ' nothing.
            If Not TypeField.Equals(value) Then
                TypeField = value
                RaisePropertyChanged("Type")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Handlers receive this Marker as sender and the property name in the event arguments.
    ''' </summary>
    Protected Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
End Namespace
