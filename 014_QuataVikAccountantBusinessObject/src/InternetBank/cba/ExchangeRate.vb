' Holds one exchange-rate entry for XML serialization in the web service's namespace. All four
' values are kept as strings, so no numeric parsing or checking takes place here. Each setter
' stores its value and then raises PropertyChanged with the property's name, so data-bound views
' refresh.
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace InternetBank.cba
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute(Namespace:="http://www.cba.am/")>
Public Class ExchangeRate
  Inherits Object
  Implements INotifyPropertyChanged

  Private iSOField As String

  Private amountField As String

  Private rateField As String

  Private differenceField As String

  ''' <summary>
  ''' The Order values fix the element sequence as ISO, Amount, Rate, Difference when the entry is
  ''' serialized and deserialized.
  ''' </summary>
  <XmlElementAttribute(Order:=0)>
  Public Property ISO() As String
    Get
      Return Me.iSOField
    End Get
    Set(value As String)
      Me.iSOField = value
      Me.RaisePropertyChanged("ISO")
    End Set
  End Property

  <XmlElementAttribute(Order:=1)>
  Public Property Amount() As String
    Get
      Return Me.amountField
    End Get
    Set(value As String)
      Me.amountField = value
      Me.RaisePropertyChanged("Amount")
    End Set
  End Property

  <XmlElementAttribute(Order:=2)>
  Public Property Rate() As String
    Get
      Return Me.rateField
    End Get
    Set(value As String)
      Me.rateField = value
      Me.RaisePropertyChanged("Rate")
    End Set
  End Property

  <XmlElementAttribute(Order:=3)>
  Public Property Difference() As String
    Get
      Return Me.differenceField
    End Get
    Set(value As String)
      Me.differenceField = value
      Me.RaisePropertyChanged("Difference")
    End Set
  End Property

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Raised on every set, including when the new value equals the old one.
  ''' </summary>
  Protected Sub RaisePropertyChanged(ByVal propertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub
End Class


End Namespace
