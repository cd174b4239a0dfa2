Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace InternetBank.cba
''' <summary>
''' Order 0 to 3 on the four properties fixes the element sequence as CurrentDate,
''' NextAvailableDate, PreviousAvailableDate, Rates, and the XmlType namespace places these elements
''' in that namespace.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 DesignerCategoryAttribute("code"),
 XmlTypeAttribute(Namespace:="http://www.cba.am/")>
Public Class ExchangeRates
  Inherits Object
  Implements INotifyPropertyChanged

  ''' <summary>
  ''' Not nullable, so if no date is ever assigned it holds the default Date value.
  ''' </summary>
  Private currentDateField As Date

  Private nextAvailableDateField As Date?

  Private previousAvailableDateField As Date?

  Private ratesField() As ExchangeRate

  <XmlElementAttribute(Order:=0)>
  Public Property CurrentDate() As Date
    Get
      Return Me.currentDateField
    End Get
    Set(value As Date)
      Me.currentDateField = value
      Me.RaisePropertyChanged("CurrentDate")
    End Set
  End Property

  ''' <summary>
  ''' IsNullable lets this element be written as xsi:nil and read back as Nothing.
  ''' </summary>
  <XmlElementAttribute(IsNullable:=True, Order:=1)>
  Public Property NextAvailableDate() As Date?
    Get
      Return Me.nextAvailableDateField
    End Get
    Set(value As Date?)
      Me.nextAvailableDateField = value
      Me.RaisePropertyChanged("NextAvailableDate")
    End Set
  End Property

  ''' <summary>
  ''' Same nil handling as NextAvailableDate.
  ''' </summary>
  <XmlElementAttribute(IsNullable:=True, Order:=2)>
  Public Property PreviousAvailableDate() As Date?
    Get
      Return Me.previousAvailableDateField
    End Get
    Set(value As Date?)
      Me.previousAvailableDateField = value
      Me.RaisePropertyChanged("PreviousAvailableDate")
    End Set
  End Property

  ''' <summary>
  ''' XmlArray writes a Rates wrapper element around the items; when the property is Nothing no
  ''' items are written.
  ''' </summary>
  <XmlArrayAttribute(Order:=3)>
  Public Property Rates() As ExchangeRate()
    Get
      ' Returns the stored array itself, so changing its elements through this reference raises no
      ' PropertyChanged.
      Return Me.ratesField
    End Get
    Set(value() As ExchangeRate)
      Me.ratesField = value
      Me.RaisePropertyChanged("Rates")
    End Set
  End Property

  ''' <summary>
  ''' The setters raise this on every assignment, including during deserialization and when the
  ''' value is unchanged.
  ''' </summary>
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Protected Sub RaisePropertyChanged(ByVal propertyName As String)
    ' RaiseEvent does nothing when no handler is attached, so setters work without listeners.
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub
End Class


End Namespace
