' Stores a latitude and longitude pair with an optional accuracy value for data-contract transfer,
' and raises PropertyChanged when a value actually changes. Latitude and Longitude must be present
' in incoming data and are written first, in alphabetical order. Accuracy follows at Order 2 and
' reads as 0 when missing.
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace b2b
''' <summary>
''' Աշխարհագրական դիրք
''' </summary>
<Serializable> _
<DebuggerStepThrough> _
<GeneratedCode("System.Runtime.Serialization", "4.0.0.0")> _
<DataContract(Name:="GeoLocation", [Namespace]:="http://www.quatavik.am/IntrenetTrade/Admin/")> _
Friend Class GeoLocation
    Implements IExtensibleDataObject, INotifyPropertyChanged

    <NonSerialized> _
    Private extensionDataField As ExtensionDataObject
    ''' <summary>
    ''' No range check is applied; any Double, including values beyond ±90 or NaN, is stored as
    ''' given.
    ''' </summary>
    Private LatitudeField As Double
    Private LongitudeField As Double
    <OptionalField> _
    Private AccuracyField As Double

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Filled by the serializer with unknown elements and written back out; its setter raises no
    ''' event.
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
    ''' Լայնություն
    ''' </summary>
    <DataMember(IsRequired:=True)> Friend Property Latitude As Double
        Get
            Return LatitudeField
        End Get
        Set(value As Double)
            ' Double.Equals treats NaN as equal to NaN and 0.0 as equal to -0.0. Assigning NaN
            ' twice, or switching between 0.0 and -0.0, therefore raises no second event.
            If Not LatitudeField.Equals(value) Then
                LatitudeField = value
                RaisePropertyChanged("Latitude")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Երկայնություն
    ''' </summary>
    <DataMember(IsRequired:=True)> Friend Property Longitude As Double
        Get
            Return LongitudeField
        End Get
        Set(value As Double)
            If Not LongitudeField.Equals(value) Then
                LongitudeField = value
                RaisePropertyChanged("Longitude")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Տվյալների ճշտություն
    ''' </summary>
    <DataMember(Order:=2)> Friend Property Accuracy As Double
        Get
            Return AccuracyField
        End Get
        Set(value As Double)
            ' Same Double.Equals comparison; setting 0 on a fresh instance raises nothing, since
            ' the field already holds 0.
            If Not AccuracyField.Equals(value) Then
                AccuracyField = value
                RaisePropertyChanged("Accuracy")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setters call this only after storing the new value, so handlers read the updated property.
    ''' </summary>
    Protected Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
End Namespace
