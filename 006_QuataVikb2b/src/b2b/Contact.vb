' Describes one contact person and an access level as a serializable data contract that raises
' PropertyChanged whenever a setter receives a different value. Only Id is required in incoming
' data. Name, PhoneNumber, Position and AccessLevel may be missing; they then stay Nothing or the
' enum's zero member. Members without an Order come first, alphabetically: Id, Name, PhoneNumber,
' Position. AccessLevel follows at Order 4. Elements the contract does not define are held in
' ExtensionData and written back on output.
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace b2b
''' <summary>
''' Անձ
''' </summary>
<Serializable> _
<DebuggerStepThrough> _
<GeneratedCode("System.Runtime.Serialization", "4.0.0.0")> _
<DataContract(Name:="Contact", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")> _
Friend Class Contact
    Implements IExtensibleDataObject, INotifyPropertyChanged

    <NonSerialized> _
    Private extensionDataField As ExtensionDataObject
    ''' <summary>
    ''' Only this field's data member is IsRequired; incoming data without it fails deserialization.
    ''' </summary>
    Private IdField As Integer
    <OptionalField> _
    Private NameField As String
    <OptionalField> _
    Private PhoneNumberField As String
    <OptionalField> _
    Private PositionField As String
    <OptionalField> _
    Private AccessLevelField As AccessLevel

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Assigned by the serializer; no change event is raised for it.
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
    <DataMember(IsRequired:=True)> Friend Property Id As Integer
        Get
            Return IdField
        End Get
        Set(value As Integer)
            ' Integer Equals compares values, so reassigning the current Id raises nothing.
            If Not IdField.Equals(value) Then
                IdField = value
                RaisePropertyChanged("Id")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Անուն Ազգանուն
    ''' </summary>
    <DataMember()> Friend Property Name As String
        Get
            Return NameField
        End Get
        Set(value As String)
            ' Strings are compared by reference. A separately built string with the same text
            ' still raises the event, and replacing Nothing with an empty string also counts as a
            ' change.
            If Not Object.ReferenceEquals(NameField, value) Then
                NameField = value
                RaisePropertyChanged("Name")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Հեռախոսահամար
    ''' </summary>
    <DataMember()> Friend Property PhoneNumber As String
        Get
            Return PhoneNumberField
        End Get
        Set(value As String)
            If Not Object.ReferenceEquals(PhoneNumberField, value) Then
                PhoneNumberField = value
                RaisePropertyChanged("PhoneNumber")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Պաշտոն
    ''' </summary>
    <DataMember()> Friend Property Position As String
        Get
            Return PositionField
        End Get
        Set(value As String)
            If Not Object.ReferenceEquals(PositionField, value) Then
                PositionField = value
                RaisePropertyChanged("Position")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Մուտքի գործատվետի տեսակ
    ''' </summary>
    <DataMember(Order:=4)> Friend Property AccessLevel As AccessLevel
        Get
            Return AccessLevelField
        End Get
        Set(value As AccessLevel)
            ' Enum Equals compares underlying values, so reassigning the current level raises
            ' nothing.
            If Not AccessLevelField.Equals(value) Then
                AccessLevelField = value
                RaisePropertyChanged("AccessLevel")
            End If
        End Set
    End Property

    ''' <summary>
    ''' RaiseEvent is a no-op without handlers, so setters behave the same whether or not anything
    ''' listens.
    ''' </summary>
    Protected Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
End Namespace
