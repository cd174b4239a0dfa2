''' <summary>
''' These classes define the XML messages for importing single payment orders and for the reply. The
''' request carries an array of PaymentOrderIo objects. Each concrete order kind subclasses
''' PaymentOrderIo and adds its own beneficiary or taxpayer fields. The response returns an array of
''' results, each pairing a position with a payment id. The classes keep no logic beyond property
''' storage and two text dumps, so the XML shape comes from the property names and the XmlSerializer
''' attributes.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.mygemini.com/schemas/mygemini"),  _
 System.Serializable()>  _
Public Class ImportSinglePaymentOrdersRequestIo
    Inherits AbstractIo

    ''' <summary>
    ''' Stays Nothing until assigned, because no empty array is created by default, so readers of
    ''' the property must handle Nothing.
    ''' </summary>
    Private singlePaymentOrderField() As PaymentOrderIo

    ''' <summary>
    ''' Because XmlElementAttribute is placed on an array, each order is written as a repeated
    ''' sibling element named singlePaymentOrder with no wrapping element around the list.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("singlePaymentOrder")>  _
    Public Property singlePaymentOrder() As PaymentOrderIo()
        Get
            Return Me.singlePaymentOrderField
        End Get
        Set
            Me.singlePaymentOrderField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini"),  _
 System.Serializable()>  _
Public Class AccountIdentificationIo
    Inherits AbstractIo

    ''' <summary>
    ''' Plain strings with no format or length checks; any validation of the account number or
    ''' currency code has to happen elsewhere.
    ''' </summary>
    Private accountNumberField As String

    Private accountCurrencyCodeField As String

    Public Property accountNumber() As String
        Get
            Return Me.accountNumberField
        End Get
        Set
            Me.accountNumberField = value
        End Set
    End Property

    Public Property accountCurrencyCode() As String
        Get
            Return Me.accountCurrencyCodeField
        End Get
        Set
            Me.accountCurrencyCodeField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini"),  _
 System.Serializable()>  _
Public Class PaymentOrderResultIo
    Inherits AbstractIo

    ''' <summary>
    ''' An Integer defaults to 0, so a result whose position was never set cannot be told apart from
    ''' one at position 0.
    ''' </summary>
    Private positionField As Integer

    ''' <summary>
    ''' Likewise defaults to 0 when the reply omits it, so 0 cannot be used to detect a missing
    ''' payment id.
    ''' </summary>
    Private paymentIdField As Long

    Public Property position() As Integer
        Get
            Return Me.positionField
        End Get
        Set
            Me.positionField = value
        End Set
    End Property

    Public Property paymentId() As Long
        Get
            Return Me.paymentIdField
        End Get
        Set
            Me.paymentIdField = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a one-line dump, for example position 2 and paymentId 1050 give
    ''' "PaymentOrderResult[position: 2, paymentId: 1050]".
    ''' </summary>
    Overloads Function [ToString]() As String
        Dim sb As New System.Text.StringBuilder
        sb.Append("PaymentOrderResult[")
        sb.Append("position: ").Append(Me.positionField)
        sb.Append(", paymentId: ").Append(Me.paymentId)
        sb.Append("]")
        Return sb.ToString()
    End Function
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini"),  _
 System.Serializable()>  _
Public Class TransferToOtherBankNationalCurrencyPaymentOrderIo
    Inherits PaymentOrderIo

    ''' <summary>
    ''' This class has the same two fields as TransferWithinBankPaymentOrderIo, yet it is a separate
    ''' type, so the serialized type, not its fields, tells the two transfer kinds apart.
    ''' </summary>
    Private beneficiaryNameField As String

    Private beneficiaryTaxCodeField As String

    Public Property beneficiaryName() As String
        Get
            Return Me.beneficiaryNameField
        End Get
        Set
            Me.beneficiaryNameField = value
        End Set
    End Property

    Public Property beneficiaryTaxCode() As String
        Get
            Return Me.beneficiaryTaxCodeField
        End Get
        Set
            Me.beneficiaryTaxCodeField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini"),  _
 System.Serializable()>  _
Public Class TreasuryTransferPaymentOrderIo
    Inherits PaymentOrderIo

    ''' <summary>
    ''' The three treasury fields are free strings that are serialized as given, with no check that
    ''' they are filled or consistent.
    ''' </summary>
    Private taxpayerCodeField As String

    Private taxpayerNameField As String

    Private treasuryCodeField As String

    Public Property taxpayerCode() As String
        Get
            Return Me.taxpayerCodeField
        End Get
        Set
            Me.taxpayerCodeField = value
        End Set
    End Property

    Public Property taxpayerName() As String
        Get
            Return Me.taxpayerNameField
        End Get
        Set
            Me.taxpayerNameField = value
        End Set
    End Property

    Public Property treasuryCode() As String
        Get
            Return Me.treasuryCodeField
        End Get
        Set
            Me.treasuryCodeField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini"),  _
 System.Serializable()>  _
Public Class TransferWithinBankPaymentOrderIo
    Inherits PaymentOrderIo

    ''' <summary>
    ''' Same fields as the other-bank transfer class, so changes to one are not reflected in the
    ''' other.
    ''' </summary>
    Private beneficiaryNameField As String

    Private beneficiaryTaxCodeField As String

    Public Property beneficiaryName() As String
        Get
            Return Me.beneficiaryNameField
        End Get
        Set
            Me.beneficiaryNameField = value
        End Set
    End Property

    Public Property beneficiaryTaxCode() As String
        Get
            Return Me.beneficiaryTaxCodeField
        End Get
        Set
            Me.beneficiaryTaxCodeField = value
        End Set
    End Property
End Class

''' <summary>
''' Adds no fields, so its only role is to mark an order as a transfer between own accounts through
''' its type.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.mygemini.com/schemas/mygemini"),  _
 System.Serializable()>  _
Public Class TransferToOwnAccountPaymentOrderIo
    Inherits PaymentOrderIo
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.mygemini.com/schemas/mygemini"),  _
 System.Serializable()>  _
Public Class ImportSinglePaymentOrdersResponseIo
    Inherits AbstractIo

    ''' <summary>
    ''' Stays Nothing when the reply carries no results; ToString below treats that case separately.
    ''' </summary>
    Private paymentOrdersResultsField() As PaymentOrderResultIo

    ''' <summary>
    ''' Note the capitalized element name PaymentOrdersResults, which differs in case from the
    ''' request's singlePaymentOrder and must match the incoming XML exactly.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("PaymentOrdersResults")> _
    Public Property PaymentOrdersResults() As PaymentOrderResultIo()
        Get
            Return Me.paymentOrdersResultsField
        End Get
        Set
            Me.paymentOrdersResultsField = value
        End Set
    End Property

    ''' <summary>
    ''' Produces "PaymentOrderResults[&lt;empty&gt;]" when the array is Nothing and
    ''' "PaymentOrderResults[]" for a zero-length array. Two results give "PaymentOrderResults["
    ''' followed by each entry's text, each followed by a space, and then "]", so a trailing space
    ''' comes before the closing bracket.
    ''' </summary>
    Overloads Function [ToString]() As String
        Dim sb As New System.Text.StringBuilder
        sb.Append("PaymentOrderResults[")
        If paymentOrdersResultsField IsNot Nothing Then
            For Each entry In paymentOrdersResultsField
                sb.Append(entry.ToString()).Append(" ")
            Next
        Else
            sb.Append("<empty>")
        End If
        sb.Append("]")
        Return sb.ToString()
    End Function
End Class
