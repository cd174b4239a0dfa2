' Describes the non-cash payment methods shown in the UI. Each method is a shared
' NonCashPaymentItem holding its type code, a small icon and a caption. GetPaymentItem maps a
' stored Int16 code back to one of these shared instances. The two IsQRPayment overloads pick out
' the five QR-wallet methods, either by instance or by code. PaymentName and PaymentLogo work from
' the enum value, and only the QR methods get a large logo.
Imports System.Windows.Media
Imports QuataVik.Core.MetaData
Imports QuataVik.Core.CommonConstants

Namespace PaymentSystemUIComponents

    Public Class NonCashPaymentMethodsBase
        ''' <summary>
        ''' Each Case compares the code with a shared item's PaymentType, so the result is the
        ''' shared instance itself, which the instance overload of IsQRPayment relies on. For
        ''' example, the ARCA code returns the ARCA field. A code that matches no item returns
        ''' Nothing.
        ''' </summary>
        Public Shared ReadOnly Property GetPaymentItem(type As Int16) As NonCashPaymentItem
            Get

                Select Case type
                    Case None.PaymentType
                        Return None
                    Case ARCA.PaymentType
                        Return ARCA
                    Case VISA.PaymentType
                        Return VISA
                    Case MASTER.PaymentType
                        Return MASTER
                    Case AMEX.PaymentType
                        Return AMEX
                    Case PAYX.PaymentType
                        Return PAYX
                    Case IDRAM.PaymentType
                        Return IDRAM
                    Case INECOPAY.PaymentType
                        Return INECOPAY
                    Case EASYPAY.PaymentType
                        Return EASYPAY
                    Case TELCELL.PaymentType
                        Return TELCELL
                    Case Else
                        Return Nothing
                End Select
            End Get
        End Property

        ''' <summary>
        ''' None has code 0, no image and an empty caption, so code 0 maps to this item rather than
        ''' to Nothing.
        ''' </summary>
        Public Shared None As NonCashPaymentItem = New NonCashPaymentItem(0, Nothing, String.Empty)
        ''' <summary>
        ''' Card items use the enum name as their caption, while the wallet items below take
        ''' localized captions from Resources. Every icon is loaded from the PaymentSystems/ folder
        ''' when the shared fields are initialized.
        ''' </summary>
        Public Shared ARCA As NonCashPaymentItem = New NonCashPaymentItem(NonCashPaymentType.ARCA, Settings.GetImage("arca_16.png", False, "PaymentSystems/"), NonCashPaymentType.ARCA.ToString)
        Public Shared VISA As NonCashPaymentItem = New NonCashPaymentItem(NonCashPaymentType.VISA, Settings.GetImage("visa_16.png", False, "PaymentSystems/"), NonCashPaymentType.VISA.ToString)
        Public Shared MASTER As NonCashPaymentItem = New NonCashPaymentItem(NonCashPaymentType.MASTER, Settings.GetImage("mastercard_16.png", False, "PaymentSystems/"), NonCashPaymentType.MASTER.ToString)
        Public Shared AMEX As NonCashPaymentItem = New NonCashPaymentItem(NonCashPaymentType.AMEX, Settings.GetImage("amex_16.png", False, "PaymentSystems/"), NonCashPaymentType.AMEX.ToString)
        Public Shared PAYX As NonCashPaymentItem = New NonCashPaymentItem(NonCashPaymentType.PAYX, Settings.GetImage("fav_payx_16.png", False, "PaymentSystems/"), Resources.PayX)
        Public Shared IDRAM As NonCashPaymentItem = New NonCashPaymentItem(NonCashPaymentType.IDRAM, Settings.GetImage("fav_idram_16.png", False, "PaymentSystems/"), Resources.Idram)
        Public Shared INECOPAY As NonCashPaymentItem = New NonCashPaymentItem(NonCashPaymentType.INECOPAY, Settings.GetImage("fav_inecopay_16.png", False, "PaymentSystems/"), Resources.InecoPay)
        Public Shared EASYPAY As NonCashPaymentItem = New NonCashPaymentItem(NonCashPaymentType.EASYPAY, Settings.GetImage("fav_easypay_16.png", False, "PaymentSystems/"), Resources.EasyPay)
        Public Shared TELCELL As NonCashPaymentItem = New NonCashPaymentItem(NonCashPaymentType.TELCELL, Settings.GetImage("fav_telcell_16.png", False, "PaymentSystems/"), Resources.Telcell)



        ''' <summary>
        ''' NonCashPaymentItem does not override Equals, so this is reference equality: only the
        ''' shared fields count, and a new item built with the PAYX code returns False. paymentType
        ''' must not be Nothing.
        ''' </summary>
        Public Shared Function IsQRPayment(ByVal paymentType As NonCashPaymentItem) As Boolean
            Return paymentType.Equals(PAYX) = True OrElse paymentType.Equals(IDRAM) = True OrElse paymentType.Equals(INECOPAY) = True OrElse paymentType.Equals(EASYPAY) = True OrElse paymentType.Equals(TELCELL) = True
        End Function

        Public Shared Function IsQRPayment(ByVal paymentType As Int16) As Boolean
            ' Overload for stored codes; it checks the same five types after converting each enum
            ' value to Int16.
            Return paymentType.Equals(CShort(PAYX.PaymentType)) = True OrElse paymentType.Equals(CShort(IDRAM.PaymentType)) = True OrElse paymentType.Equals(CShort(INECOPAY.PaymentType)) = True OrElse paymentType.Equals(CShort(EASYPAY.PaymentType)) = True OrElse paymentType.Equals(CShort(TELCELL.PaymentType)) = True
        End Function

        ''' <summary>
        ''' Both branches return the enum name; any value outside the nine methods, including 0,
        ''' gives an empty string.
        ''' </summary>
        Public Shared Function PaymentName(ByVal paymentMethod As NonCashPaymentType) As String
            Select Case paymentMethod
                Case NonCashPaymentType.ARCA, NonCashPaymentType.VISA, NonCashPaymentType.MASTER, NonCashPaymentType.AMEX
                    Return paymentMethod.ToString()
                Case NonCashPaymentType.PAYX, NonCashPaymentType.IDRAM, NonCashPaymentType.EASYPAY, NonCashPaymentType.INECOPAY, NonCashPaymentType.TELCELL
                    Return paymentMethod.ToString()
                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' Only the five QR methods have a large logo; card methods and any other value return
        ''' Nothing.
        ''' </summary>
        Public Shared Function PaymentLogo(ByVal paymentMethod As NonCashPaymentType) As ImageSource
            Select Case paymentMethod
                Case NonCashPaymentType.PAYX
                    Return Settings.GetImage("logo_payx_large.png", False, "PaymentSystems/")
                Case NonCashPaymentType.IDRAM
                    Return Settings.GetImage("logo_idram.png", False, "PaymentSystems/")
                Case NonCashPaymentType.INECOPAY
                    Return Settings.GetImage("logo_inecopay.png", False, "PaymentSystems/")
                Case NonCashPaymentType.EASYPAY
                    Return Settings.GetImage("logo_easypay.png", False, "PaymentSystems/")
                Case NonCashPaymentType.TELCELL
                    Return Settings.GetImage("logo_telcell.png", False, "PaymentSystems/")
                Case Else
                    Return Nothing
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Immutable: the read-only properties are set once, through their backing fields, in the
    ''' constructor.
    ''' </summary>
    Public Class NonCashPaymentItem
        Public ReadOnly Property PaymentType As NonCashPaymentType
        Public ReadOnly Property ItemImage As ImageSource
        Public ReadOnly Property Caption As String

        Public Sub New(paymentMethod As NonCashPaymentType, itemImage As ImageSource, caption As String)
            _PaymentType = paymentMethod
            _ItemImage = itemImage
            _Caption = caption
        End Sub
    End Class

End Namespace
