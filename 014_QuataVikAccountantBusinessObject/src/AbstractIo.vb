' Defines the XML-serializable data classes of a web service contract in one schema namespace,
' plus the event arguments for a completed asynchronous password change. AbstractIo is an empty
' base class whose XmlInclude list tells XmlSerializer which derived types may appear where
' AbstractIo is declared. A type missing from that list cannot be written or read through a base
' reference. The other classes are plain property bags over private backing fields: a filter
' carries a pager and name/value attributes, and a query result carries a pager and a total count.
Imports System.Xml.Serialization

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini"),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseFilterIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(BasePagerIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseQueryResultIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(AdditionalAttributeIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(MoneyIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(TransferToOtherBankForeignCurrencyPaymentOrderIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(TransferToOtherBankNationalCurrencyPaymentOrderIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(TransferWithinBankPaymentOrderIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(TreasuryTransferPaymentOrderIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(TransferToOwnAccountPaymentOrderIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(PaymentOrderResultIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(AccountIdentificationIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(PaymentStatusDataIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(AccountMovementFilterIo)),
 System.Xml.Serialization.XmlIncludeAttribute(GetType(AccountMovementDetailIo))>
Public Class AbstractIo
    Inherits Object

End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini")>
Public Class MoneyIo
    Inherits AbstractIo

    ''' <summary>
    ''' Decimal keeps the amount exact in base ten, so a value such as 0.10 survives the trip
    ''' through XML without binary rounding error.
    ''' </summary>
    Private amountField As Decimal

    ''' <summary>
    ''' Currency travels as free text, and nothing here checks its length, case or content.
    ''' </summary>
    Private currencyField As String

    '''<remarks/>
    Public Property amount() As Decimal
        Get
            Return Me.amountField
        End Get
        Set(value As Decimal)
            Me.amountField = value
        End Set
    End Property

    '''<remarks/>
    Public Property currency() As String
        Get
            Return Me.currencyField
        End Get
        Set(value As String)
            Me.currencyField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini")>
Public Class AdditionalAttributeIo
    Inherits AbstractIo

    ''' <summary>
    ''' A name/value pair that BaseFilterIo holds in an array. Both parts are plain strings with no
    ''' checks, so any conversion happens wherever they are read.
    ''' </summary>
    Private nameField As String

    Private valueField As String

    '''<remarks/>
    Public Property name() As String
        Get
            Return Me.nameField
        End Get
        Set(value As String)
            Me.nameField = value
        End Set
    End Property

    '''<remarks/>
    Public Property value() As String
        Get
            Return Me.valueField
        End Get
        Set(value As String)
            Me.valueField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini")>
Public Class BaseQueryResultIo
    Inherits AbstractIo

    ''' <summary>
    ''' The pager sits beside totalCount, and together they let a caller work out paging. For
    ''' example, 45 matches with pageSize 20 give ceiling(45/20) = 3 pages.
    ''' </summary>
    Private pagerField As BasePagerIo

    Private totalCountField As Integer

    '''<remarks/>
    Public Property pager() As BasePagerIo
        Get
            Return Me.pagerField
        End Get
        Set(value As BasePagerIo)
            Me.pagerField = value
        End Set
    End Property

    '''<remarks/>
    Public Property totalCount() As Integer
        Get
            Return Me.totalCountField
        End Get
        Set(value As Integer)
            Me.totalCountField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini")>
Public Class BasePagerIo
    Inherits AbstractIo

    ''' <summary>
    ''' No range is enforced, so zero or negative values are accepted. This class does not fix
    ''' whether the index counts from zero or one.
    ''' </summary>
    Private pageIndexField As Integer

    Private pageSizeField As Integer

    '''<remarks/>
    Public Property pageIndex() As Integer
        Get
            Return Me.pageIndexField
        End Get
        Set(value As Integer)
            Me.pageIndexField = value
        End Set
    End Property

    '''<remarks/>
    Public Property pageSize() As Integer
        Get
            Return Me.pageSizeField
        End Get
        Set(value As Integer)
            Me.pageSizeField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini")>
Public Class BaseFilterIo
    Inherits AbstractIo

    Private pagerField As BasePagerIo

    ''' <summary>
    ''' The property's XmlElement attribute writes each item as its own repeated
    ''' additionalAttributes element with no wrapping container. A Nothing array is left out of the
    ''' XML.
    ''' </summary>
    Private additionalAttributesField() As AdditionalAttributeIo

    '''<remarks/>
    Public Property pager() As BasePagerIo
        Get
            Return Me.pagerField
        End Get
        Set(value As BasePagerIo)
            Me.pagerField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("additionalAttributes")>
    Public Property additionalAttributes() As AdditionalAttributeIo()
        Get
            Return Me.additionalAttributesField
        End Get
        Set(value As AdditionalAttributeIo())
            Me.additionalAttributesField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code")>
Public Class ChangePasswordCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    ''' <summary>
    ''' Holds the raw results of the completed call, of which only element zero is read, as the
    ''' result string.
    ''' </summary>
    Private results() As Object

    ''' <summary>
    ''' Friend, so only code in this assembly creates these arguments. The base constructor stores
    ''' the error, the cancel flag and the user state.
    ''' </summary>
    Friend Sub New(results() As Object, exception As System.Exception, cancelled As Boolean, userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Throws if the call failed (TargetInvocationException wrapping the error) or was
            ' cancelled (InvalidOperationException), so Result never hands back a value from an
            ' unsuccessful call.
            Me.RaiseExceptionIfNecessary()
            ' DirectCast needs element zero to be a String or Nothing, and any other type throws
            ' InvalidCastException.
            Return DirectCast(Me.results(0), String)
        End Get
    End Property
End Class
