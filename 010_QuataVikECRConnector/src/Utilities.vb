' Defines the request and reply types exchanged with the ECR, and turns its numeric response codes
' into Armenian or English text. Request classes are filled by the caller. Their DataContract
' attributes give each wire key through DataMember Name and fix the key order through Order. Reply
' classes hold the returned keys; most inherit CommonResponse for responseCode. GetErrorMessage
' joins a language prefix to the text for a code, and ECRException's Integer constructor calls it
' to build its Message. Fixed Guid and ComVisible attributes give each COM-facing type a stable
' identity, while the module itself stays hidden from COM.
Option Strict On
Option Explicit On

Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices

''' <summary>
''' ComVisible(False) here keeps GetErrorMessage and the constants away from COM clients. Each
''' nested type sets its own visibility: True on most, and False on several classes such as
''' PrintReceiptRequest and GetReceiptResponse.
''' </summary>
<ComVisible(False)>
Public Module Utilities
    ''' <summary>
    ''' SUCCESS, PRINT_RECEIPT_ERROR_EMPTY_NAME, PARTNER_TIN_INVALID_FORMAT and
    ''' UNKNOWN_RESPONSE_CODE are the only Public codes, so outside code can compare against them.
    ''' The rest are Private and reach callers only as text from GetErrorMessage. SUCCESS has no
    ''' Case there, so GetErrorMessage(200) returns the unknown-error text.
    ''' </summary>
    Public Const SUCCESS As Integer = 200
    Private Const INTERNAL_ERROR As Integer = 500
    
    ''' <summary>
    ''' Each constant from here down to 193 has its own Case in GetErrorMessage. A new code needs
    ''' both a constant and a Case; a constant without a Case falls into Case Else and reads as an
    ''' unknown error.
    ''' </summary>
    Private Const ERROR_BAD_REQUEST As Integer = 400
    Private Const ERROR_WRONG_PROTOCOL_VERSION As Integer = 402
    Private Const ERROR_UNAUTHORIZED_CONNECTION As Integer = 403
    Private Const ERROR_BAD_OP_CODE As Integer = 404
    Private Const SIMPLE_RECEIPT_NOT_ALLOWED As Integer = 410

    Private Const LOGIN_ERROR_WRONG_PASS As Integer = 101
    Private Const ERROR_WRONG_SESSION As Integer = 102
    Private Const ERROR_WRONG_REQ_HEADER As Integer = 103
    Private Const ERROR_WRONG_RSEQ As Integer = 104
    Private Const ERROR_WRONG_JSON As Integer = 105

    Private Const LOGIN_ERROR_WRONG_USER As Integer = 111
    Private Const LOGIN_ERROR_NO_SUCH_USER As Integer = 112
    Private Const LOGIN_ERROR_INACTIVE_USER As Integer = 113

    Private Const ERROR_NO_USER As Integer = 121

    Private Const LAST_RECEIPT_NO_FILE As Integer = 141
    Private Const LAST_RECEIPT_ANOTHER_CASHIER As Integer = 142
    Private Const LAST_RECEIPT_PRN_FAIL As Integer = 143
    Private Const LAST_RECEIPT_PRN_INIT As Integer = 144
    Private Const LAST_RECEIPT_PRN_NO_PAPER As Integer = 145

    Private Const PRINT_RECEIPT_NO_DEPT As Integer = 151
    Private Const PRINT_RECEIPT_PAID_LESS As Integer = 152
    Private Const PRINT_RECEIPT_LIMIT As Integer = 153
    Private Const PRINT_RECEIPT_AMOUNT_POS As Integer = 154
    Private Const PRINT_RECEIPT_SYNC_NEEDED As Integer = 155
    Private Const PRINT_RECEIPT_SIMPLE_INVALID_ITEM_COUNT As Integer = 156
    Private Const RECEIPT_RETURN_INVALID_ID As Integer = 157
    Private Const RECEIPT_RETURN_ALREADY_RETURNED As Integer = 158
    Private Const RECEIPT_PRICE_QTY_NONZERO As Integer = 159
    Private Const RECEIPT_PRICE_INVALID_DISCOUNT_PERCENT As Integer = 160
    Private Const PRINT_RECEIPT_ERROR_EMPTY_CODE As Integer = 161
    ''' <summary>
    ''' Public, so a caller can raise it directly. For example, New
    ''' ECRException(PRINT_RECEIPT_ERROR_EMPTY_NAME) gives ErrCode 162 and the Armenian empty-name
    ''' text as Message.
    ''' </summary>
    Public Const PRINT_RECEIPT_ERROR_EMPTY_NAME As Integer = 162
    Private Const PRINT_RECEIPT_AMOUNT_CASH As Integer = 163
    Private Const PAYMENT_FAILED As Integer = 164
    Private Const RECEIPT_ITEM_FULL_PRICE_NONZERO As Integer = 165
    Private Const RECEIPT_PRICE_QTY_NOT_EQUAL As Integer = 166
    Private Const RECEIPT_PAYMENT_AMOUNT_MORE_THAN_TOTAL As Integer = 167
    Private Const RECEIPT_PAYMENT_AMOUNT_REDUNDANT_CASH As Integer = 168
    Private Const PRINT_FISCAL_REPORT_WRONG_FILTERS As Integer = 169
    Private Const PRINT_FISCAL_REPORT_INVALID_PERIOD As Integer = 170
    Private Const RECEIPT_PRICE_INVALID_ITEM_TOTAL_PRICE As Integer = 171
    Private Const GET_RECEIPT_TYPE_NOT_A_PRODUCT_RECEIPT As Integer = 172
    Private Const INVALID_DISCOUNT_TYPES As Integer = 173
    Private Const RETURN_RECEIPT_DOES_NOT_EXIST As Integer = 174
    Private Const RETURN_RECEIPT_INVALID_CRN As Integer = 175
    Private Const ERROR_LAST_RECEIPT_DOES_NOT_EXIST As Integer = 176
    Private Const RETURN_RECEIPT_TYPE_NOT_SUPPORTED As Integer = 177
    Private Const RECEIPT_RETURN_BAD_REQUESTED_AMOUNT As Integer = 178
    Private Const ERROR_PARTIAL_PAYMENT_RECEIPT_MUST_BE_RETURNED_FULLY As Integer = 179
    Private Const RECEIPT_RETURN_MISSING_PRODUCT_LIST As Integer = 180
    Private Const RECEIPT_RETURN_INVALID_QUANTITY_FOR_ITEM As Integer = 181
    Private Const ERROR_RETURN_RECEIPT_IS_RETURN_TYPE As Integer = 182
    Private Const ERROR_INVALID_CPA_CODE As Integer = 183
    Private Const PREPAYMENT_RETURN_INVALID_REQUEST As Integer = 184
    Private Const RECEIPT_HAS_NOT_SYNCED_REFERENCED_RECEIPTS As Integer = 185
    Private Const INVALID_SUM_DURING_PREPAYMENT As Integer = 186
    Private Const INVALID_LIST_DURING_PREPAYMENT As Integer = 187
    Private Const INVALID_SUMS As Integer = 188
    Private Const INVALID_ROUNDING As Integer = 189
    Private Const PAYMENT_IS_UNAVAILABLE As Integer = 190
    Private Const SUM_MUST_BE_GREATER_THAN_ZERO_DURING_CASH_IN_OUT As Integer = 191
    Private Const CPA_IS_REQUIRED As Integer = 192
    ''' <summary>
    ''' Public like SUCCESS, so callers can test a reply's code for a rejected partnerTin format
    ''' without knowing the number.
    ''' </summary>
    Public Const PARTNER_TIN_INVALID_FORMAT As Integer = 193

    ''' <summary>
    ''' -1 differs from every code above. It is the starting value of status, responseCode, seq and
    ''' several id fields on objects created with New, and the default ErrCode of the string
    ''' constructor of ECRException. GetErrorMessage(-1) falls to Case Else.
    ''' </summary>
    Public Const UNKNOWN_RESPONSE_CODE As Integer = -1

    ''' <summary>
    ''' Returns a language prefix followed by the text for ErrCode. For example,
    ''' GetErrorMessage(404, ErrMessageLanguage.English) returns "ECR Error: Incorrect operation
    ''' code". Armenian is the default, so callers that pass no language, such as
    ''' ECRException(errCode), always get Armenian text.
    ''' </summary>
    Public Function GetErrorMessage(ErrCode As Integer, Optional ErrMsgLang As ErrMessageLanguage = ErrMessageLanguage.Armenian) As String
        ' The prefix starts in Armenian and is replaced only when the language is exactly English.
        ' Any other value keeps the Armenian prefix.
        Dim ErrPrefix As String = "ՀԴՄ սխալ. "
        Dim Errstr As String

        If ErrMsgLang = ErrMessageLanguage.English Then
            ErrPrefix = "ECR Error: "
        End If

        ' Every branch, Case Else included, assigns Errstr, so it is always set before the
        ' concatenation at the end. Each branch tests only for Armenian. A language value outside
        ' 1 and 2, which a COM caller can pass because the enum is a Short, therefore gets the
        ' Armenian prefix with the English text.
        Select Case ErrCode
            Case ERROR_BAD_REQUEST
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Հարցման սխալ"
                Else
                    Errstr = "Request error"
                End If

            Case ERROR_WRONG_PROTOCOL_VERSION
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Սխալ արձանագրության տարբերակ"
                Else
                    Errstr = "Incorrect protocol version"
                End If

            ' The 403 text gives setup guidance rather than only naming the fault: the user must
            ' enter this computer's IP address as the automation system IP in the ECR.
            Case ERROR_UNAUTHORIZED_CONNECTION
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Չարտոնագրված գործողություն, ՀԴՄ-ում որպես ավտոմատ համակարգի IP հասցե անհրաժեշտ է նշել Ձեր համակարգչի IP հասցեն"
                Else
                    Errstr = "Unauthorized connection, in ECR You need to fill Your computer's IP address as automation system IP. "
                End If

            Case ERROR_BAD_OP_CODE
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Գործողության սխալ կոդ"
                Else
                    Errstr = "Incorrect operation code"
                End If

            Case SIMPLE_RECEIPT_NOT_ALLOWED
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Պարզ կտրոնը թույլատրված չէ"
                Else
                    Errstr = "Simple receipt not allowed"
                End If

            Case LOGIN_ERROR_WRONG_PASS
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Գաղտնաբառով կոդավորման սխալ"
                Else
                    Errstr = "Encoding error: Incorrect password"
                End If

            Case ERROR_WRONG_SESSION
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Սեսիայի բանալիով կոդավորման սխալ"
                Else
                    Errstr = "Incorrect session key"
                End If

            Case ERROR_WRONG_REQ_HEADER
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Գլխագրի ֆորմատի սխալ"
                Else
                    Errstr = "Incorrect request header"
                End If

            Case ERROR_WRONG_RSEQ
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Հարցման հերթական համարի սխալ"
                Else
                    Errstr = "Incorrect request sequential number"
                End If

            Case ERROR_WRONG_JSON
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "JSON ֆորմատավորման սխալ"
                Else
                    Errstr = "Incorrect JSON format"
                End If

            Case LOGIN_ERROR_WRONG_USER
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Օպերատորի գաղտնաբառի սխալ"
                Else
                    Errstr = "Login error: Incorrect user password"
                End If

            Case LOGIN_ERROR_NO_SUCH_USER
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Այդպիսի օպերատոր գոյություն չունի"
                Else
                    Errstr = "Login error: Such user does not exist"
                End If

            Case LOGIN_ERROR_INACTIVE_USER
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Օպերատորը ակտիվ չէ"
                Else
                    Errstr = "Login error: Inactive user"
                End If

            Case ERROR_NO_USER
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Սխալ օգտվող"
                Else
                    Errstr = "Incorrect user"
                End If

            Case LAST_RECEIPT_NO_FILE
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Վերջին կտրոնի գրառումը բացակայում է"
                Else
                    Errstr = " Last receipt’s  record is missing"
                End If

            Case LAST_RECEIPT_ANOTHER_CASHIER
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Վերջին կտրոնը պատկանում է այլ օգտատիրոջը"
                Else
                    Errstr = "Last receipt belongs to another cashier"
                End If

            Case LAST_RECEIPT_PRN_FAIL
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Տպիչի ընդհանուր սխալ"
                Else
                    Errstr = "Printer error"
                End If

            Case LAST_RECEIPT_PRN_INIT
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Տպիչի ինիցիալիզացիայի սխալ"
                Else
                    Errstr = "Printer initialization error"
                End If

            Case LAST_RECEIPT_PRN_NO_PAPER
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Տպիչում վերջացել է թուղթը"
                Else
                    Errstr = "No paper"
                End If

            Case PRINT_RECEIPT_NO_DEPT
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Այդպիսի բաժին գոյություն չունի"
                Else
                    Errstr = "Incorrect department code"
                End If

            Case PRINT_RECEIPT_PAID_LESS
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Մուծված գումարը ընդհանուր գումարից պակաս է"
                Else
                    Errstr = "Paid amount is less than total amount"
                End If

            Case PRINT_RECEIPT_LIMIT
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Կտրոնի գումարը գերազանզում է սահմանված շեմը"
                Else
                    Errstr = "Receipt amount exceeds specified limit"
                End If

            Case PRINT_RECEIPT_AMOUNT_POS
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Կտրոնի գումարը պետք է լինի դրական թիվ"
                Else
                    Errstr = "Receipt amount must be positive"
                End If

            Case PRINT_RECEIPT_SYNC_NEEDED
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Անհրաժեշտ է համաժամանակեցնել ՀԴՄ-ն"
                Else
                    Errstr = "Synchronization needed"
                End If

            Case PRINT_RECEIPT_SIMPLE_INVALID_ITEM_COUNT
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Պարզ ռեժիմի ապրանքների քանակի սխալ"
                Else
                    Errstr = "Incorrect item count quantity in  simple mode"
                End If

            Case RECEIPT_RETURN_INVALID_ID
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Սխալ վերադարձի կտրոնի համար"
                Else
                    Errstr = "Invalid ID of return receipt"
                End If

            Case RECEIPT_RETURN_ALREADY_RETURNED
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Կտրոնն արդեն վերադարձված է"
                Else
                    Errstr = "Receipt is already returned"
                End If

            Case RECEIPT_PRICE_QTY_NONZERO
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Ապրանքի գինը և քանակը չի կարող լինել ոչ դրական"
                Else
                    Errstr = "Product price and quantity cannot be negative"
                End If

            Case RECEIPT_PRICE_INVALID_DISCOUNT_PERCENT
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Զեղչի տոկոսը պետք է լինի ոչ բացասական թիվ և լինի 100-ից փոքր"
                Else
                    Errstr = "Discount percent must be not negative and less than 100"
                End If

            Case PRINT_RECEIPT_ERROR_EMPTY_CODE
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Ապրանքի կոդը չի կարող լինել դատարկ"
                Else
                    Errstr = "Product code cannot be empty"
                End If

            Case PRINT_RECEIPT_ERROR_EMPTY_NAME
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Ապրանքի անվանումը չի կարող լինել դատարկ"
                Else
                    Errstr = "Product name cannot be empty"
                End If

            Case PRINT_RECEIPT_AMOUNT_CASH
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Ապրանքի չափման միավորը չի կարող լինել դատարկ"
                Else
                    Errstr = "Product unit of measure cannot be empty"
                End If

            Case PAYMENT_FAILED
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Անկանխիկ վճարման խափանում"
                Else
                    Errstr = "Non cash payment failed"
                End If

            Case RECEIPT_ITEM_FULL_PRICE_NONZERO
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Ապրանքի գինը չի կարող լինել 0"
                Else
                    Errstr = "Product price cannot be 0"
                End If

            Case RECEIPT_PRICE_QTY_NOT_EQUAL
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Վերջնական գնի հաշվարկի սխալ"
                Else
                    Errstr = "Final price calculation error"
                End If

            ' 167 and 168 are paired checks on the card amount, as their English texts state. 167
            ' covers a non-cash amount above the total; 168 covers a non-cash amount that already
            ' covers the total while cash was also given.
            Case RECEIPT_PAYMENT_AMOUNT_MORE_THAN_TOTAL
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Անկանխիկ գումարը ավելի մեծ է քան կտրոնի ընդհանուր գումարը"
                Else
                    Errstr = "Non cash amount is greater than receipt’s total amount"
                End If

            Case RECEIPT_PAYMENT_AMOUNT_REDUNDANT_CASH
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Անկանխիկ գումարը ծածկում է ընդհանուր գումարը (Կանխիկ գումարն ավելորդ է)"
                Else
                    Errstr = "Non cash amount covers the total amount (no cash is needed)"
                End If

            ' The 169 text describes more than one fiscal report filter field being sent in a
            ' request, and the 170 text states the date interval limit of two months.
            Case PRINT_FISCAL_REPORT_WRONG_FILTERS
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Ֆիսկալ հաշվետվության ֆիլտրների սխալ ընտրություն (մեկից ավել ֆիլտրերի դաշտ է ուղարկվել)"
                Else
                    Errstr = "Incorrect selection of fiscal report’s filters (more than one filters field has been sent)"
                End If

            Case PRINT_FISCAL_REPORT_INVALID_PERIOD
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Ֆիսկալ հաշվետվության ժամանակ սխալ ամսաթվային միջակայք է ուղարկվել: Միջակայքը չպետք է գերազանցի 2 ամիսը"
                Else
                    Errstr = "In Fiscal report incorrect date interval has been sent. Interval must not exceed 2 months"
                End If

            Case RECEIPT_PRICE_INVALID_ITEM_TOTAL_PRICE
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Ապրանքի գնի անթույլատրելի արժեք"
                Else
                    Errstr = "Product price invalid value"
                End If

            Case GET_RECEIPT_TYPE_NOT_A_PRODUCT_RECEIPT
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Կտրոնը ապրանքներով կտրոն չէ"
                Else
                    Errstr = "Receipt is not products receipt"
                End If

            Case INVALID_DISCOUNT_TYPES
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Սխալ զեղչի տեսակ"
                Else
                    Errstr = "Incorrect discount type"
                End If

            Case RETURN_RECEIPT_DOES_NOT_EXIST
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Վերադարձվող կտրոնը գոյություն չունի"
                Else
                    Errstr = "Return receipt does not exist"
                End If

            Case RETURN_RECEIPT_INVALID_CRN
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Վերադարձվող կտրոնի սխալ գրանցման համար"
                Else
                    Errstr = "Return receipt’s incorrect registration number"
                End If

            Case ERROR_LAST_RECEIPT_DOES_NOT_EXIST
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Վերջին կտրոնը գոյություն չունի"
                Else
                    Errstr = "Last receipt does not exists"
                End If

            Case RETURN_RECEIPT_TYPE_NOT_SUPPORTED
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Նշված տիպի կտրոնների համար վերադարձ հնարավոր չէ կատարել"
                Else
                    Errstr = "For selected types of receipts return cannot be made"
                End If

            Case RECEIPT_RETURN_BAD_REQUESTED_AMOUNT
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Հարցված գումարը հնարավոր չէ վերադարձնել"
                Else
                    Errstr = "Requested amount cannot be returned"
                End If

            Case ERROR_PARTIAL_PAYMENT_RECEIPT_MUST_BE_RETURNED_FULLY
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Մասնակի վճարում կտրոնը պետք է վերադարձվի ամբողջությամբ"
                Else
                    Errstr = "Partial payment receipt must be fully returned"
                End If

            Case RECEIPT_RETURN_MISSING_PRODUCT_LIST
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Վերադարձվող ապրանքների ցանկը բացակայում է"
                Else
                    Errstr = "List of returned products is missing"
                End If

            Case RECEIPT_RETURN_INVALID_QUANTITY_FOR_ITEM
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Վերադարձվող ապրանքի սխալ քանակ"
                Else
                    Errstr = "Returned product’s invalid quantity"
                End If

            Case ERROR_RETURN_RECEIPT_IS_RETURN_TYPE
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Վերադարձվող կտրոնը իրենից ներկայացնում է վերադարձ տիպի կտրոն"
                Else
                    Errstr = "Return receipt is a receipt with return type"
                End If

            Case ERROR_INVALID_CPA_CODE
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Սխալ ԱՏԳԱԱ/ԱԴԳՏ կոդ"
                Else
                    Errstr = "Invalid CPA classifier"
                End If

            Case PREPAYMENT_RETURN_INVALID_REQUEST
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Կանխավճարի վերադարձի անթույլատրելի հարցում"
                Else
                    Errstr = "Invalid request of prepayment return"
                End If

            Case RECEIPT_HAS_NOT_SYNCED_REFERENCED_RECEIPTS
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Հնարավոր չէ կատարել տվյալ կտրոնի վերադարձը: Անհրաժեշտ է ՀԴՄ ծրագրի համաժամանակեցում"
                Else
                    Errstr = "Return for selected receipt cannot be made. ECR system synchronization is needed"
                End If

            Case INVALID_SUM_DURING_PREPAYMENT
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Կանխավճարի դեպքում սխալ գումար"
                Else
                    Errstr = "Invalid sum during prepayment"
                End If

            Case INVALID_LIST_DURING_PREPAYMENT
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Կանխավճարի դեպքում սխալ ցուցակ"
                Else
                    Errstr = "Invalid list during prepayment"
                End If

            Case INVALID_SUMS
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Սխալ գումարներ"
                Else
                    Errstr = "Invalid sums"
                End If

            Case INVALID_ROUNDING
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Սխալ կլորացում"
                Else
                    Errstr = "Invalid rounding"
                End If

            Case PAYMENT_IS_UNAVAILABLE
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Վճարումը հասանելի չէ"
                Else
                    Errstr = "Payment is unavailable"
                End If

            Case SUM_MUST_BE_GREATER_THAN_ZERO_DURING_CASH_IN_OUT
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Կանխիկի մուտքի/ելքի ժամանակ գումարը պետք է մեծ լինի 0-ից"
                Else
                    Errstr = "Sum must be greater than zero during cash in/out"
                End If

            Case CPA_IS_REQUIRED
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "ԱՏԳ կոդը պարտադիր է"
                Else
                    Errstr = "CPA classifier is required"
                End If

            Case PARTNER_TIN_INVALID_FORMAT
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Գնորդի ՀՎՀՀ-ի ֆորմատը սխալ է"
                Else
                    Errstr = "Invalid Format of Partner's Tin"
                End If
            ' The 500 text tells the user to restart the ECR, unlike most texts, which only name
            ' the fault.
            Case INTERNAL_ERROR
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "ՀԴՄ ներքին սխալ, փորձեք վերաբեռնավորել(restart) ՀԴՄ-ն"
                Else
                    Errstr = "Internal error, try to restart ECR"
                End If

            ' Case Else catches SUCCESS, UNKNOWN_RESPONSE_CODE and any number without a constant.
            ' For example, 999 with English gives "ECR Error: Unknown Error".
            Case Else
                If ErrMsgLang = ErrMessageLanguage.Armenian Then
                    Errstr = "Անհայտ սխալ"
                Else
                    Errstr = "Unknown Error"
                End If
        End Select

        ' Both prefixes end in a space, so the prefix and the text are separated without extra
        ' handling.
        Return ErrPrefix & Errstr
    End Function

    ''' <summary>
    ''' Backed by Short, so COM sees a 16-bit value. Armenian = 1 is the default for
    ''' GetErrorMessage's optional argument, and English = 2 is the only value that switches the
    ''' prefix.
    ''' </summary>
    <Guid("2FCF36B2-B2C5-4A6E-BCE4-69C4DDEF7545")>
    <ComVisible(True)>
    Public Enum ErrMessageLanguage As Short
        Armenian = 1
        English = 2
    End Enum

    ''' <summary>
    ''' The values 1, 2 and 4 are separate bits, and ProductAdditionalDiscountType continues with 8
    ''' and 16, so no value of one enum equals a value of the other. Item stores both kinds as plain
    ''' Integer in discountType and additionalDiscountType.
    ''' </summary>
    <Guid("7A8237D1-4148-42DC-8313-900A15D4BE6E")>
    <ComVisible(True)>
    Public Enum ProductDiscountType
        Percent = 1
        Price = 2
        Total = 4
    End Enum

    ''' <summary>
    ''' Kept separate from ProductDiscountType so that additional discount kinds never share a
    ''' number with the main discount kinds.
    ''' </summary>
    <Guid("44C72F15-68E7-4749-9FEA-256EE07C2A67")>
    <ComVisible(True)>
    Public Enum ProductAdditionalDiscountType
        Percent = 8
        Price = 16
    End Enum

    ''' <summary>
    ''' Carries a numeric code next to the text, so callers can branch on ErrCode instead of parsing
    ''' Message. AutoDual exposes its members to COM through a generated dual class interface.
    ''' </summary>
    <Guid("E1D30B2C-5DF5-4CF7-A322-C3846B8CC005")>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class ECRException
        Inherits System.Exception
        Public Property ErrCode As Integer
        ''' <summary>
        ''' Message comes from GetErrorMessage with the default Armenian language. For example, New
        ''' ECRException(112) holds the Armenian no-such-user text and ErrCode 112.
        ''' </summary>
        Sub New(errCode As Integer)
            MyBase.New(GetErrorMessage(errCode))
            Me.ErrCode = errCode
        End Sub

        ''' <summary>
        ''' For failures that have no ECR code, such as a decoding error, ErrCode stays -1 unless
        ''' one is passed. A call with only an Integer picks the other overload, so the code-to-text
        ''' lookup happens only there.
        ''' </summary>
        Sub New(message As String, Optional errCode As Integer = UNKNOWN_RESPONSE_CODE)
            MyBase.New(message)
            Me.ErrCode = errCode
        End Sub
    End Class

    ''' <summary>
    ''' Order 1–3 writes the keys as password, cashier, pin. When built with New, the strings start
    ''' empty and cashier starts at -1; since EmitDefaultValue is not turned off, an unset cashier
    ''' is still sent, as -1.
    ''' </summary>
    <Guid("4AD5DAF3-4182-4462-A86C-441F0F4072F8")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class OperatorLoginRequest
        <DataMember(Name:="password", Order:=1)>
        Public Property password As String = ""

        <DataMember(Name:="cashier", Order:=2)>
        Public Property cashier As Integer = -1

        <DataMember(Name:="pin", Order:=3)>
        Public Property pin As String = ""

    End Class

    ''' <summary>
    ''' Its single key is "status", whereas CommonResponse uses "responseCode". The two are separate
    ''' classes, so a reply must be read into the one whose key it carries.
    ''' </summary>
    <Guid("3D743728-D139-428E-9A17-3105E162F829")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class ResponseBase
        <DataMember(Name:="status")>
        Public Property status As Integer = UNKNOWN_RESPONSE_CODE
    End Class

    ''' <summary>
    ''' Login reply: responseCode from CommonResponse plus key, a Base64 string that GetKeyBytes
    ''' converts to raw bytes.
    ''' </summary>
    <Guid("2FC0244E-5715-46F7-AC40-C16AB60975F1")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class OperatorLoginResponse
        Inherits CommonResponse
        <DataMember(Name:="key")>
        Public Property key As String = ""
        ''' <summary>
        ''' Decodes key as Base64. Any exception from the decoding, such as one from an illegal
        ''' character or a bad length, is rethrown as ECRException with the same message and ErrCode
        ''' -1, so callers handle one exception type.
        ''' </summary>
        Function GetKeyBytes() As Byte()
            Try
                Return Convert.FromBase64String(key)
            Catch ex As Exception
                Throw New ECRException(ex.Message)
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Shared base of the logout, print, return, fiscal report, cash in/out and receipt query
    ''' requests. Base members are serialized before derived ones, so "seq" comes ahead of every
    ''' derived key. It stays -1 until the caller sets it; error 104's text concerns an incorrect
    ''' request sequential number.
    ''' </summary>
    <Guid("1565EEED-25EC-4E5A-B68F-79A9F7E9E439")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class SessionRequest
        <DataMember(Name:="seq")>
        Public Property seq As Integer = UNKNOWN_RESPONSE_CODE
    End Class

    ''' <summary>
    ''' Adds nothing to SessionRequest, so a logout serializes to the seq key alone.
    ''' </summary>
    <Guid("894A38AE-BF0F-4429-B8E1-DF2A220F563A")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class OperatorLogoutRequest
        Inherits SessionRequest
    End Class

    ''' <summary>
    ''' Has no DataMember, so reading a reply into it keeps nothing from that reply.
    ''' </summary>
    <Guid("3BC77E03-05A5-49DE-8ACA-509C6FDE2887")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class OperatorLogoutResponse
        'No fields needed
    End Class

    ''' <summary>
    ''' c and d are read from the reply's "c" and "d" arrays and stay Nothing when those keys are
    ''' absent, so callers should check for Nothing before looping. Generic List members cannot be
    ''' used from COM, and this class is hidden from it.
    ''' </summary>
    <Guid("3C6EED58-D2E9-4066-8768-82E14F034419")>
    <DataContract()>
    <ComVisible(False)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class GetOperatorsAndDepsResponse
        Inherits CommonResponse
        <DataMember(Name:="c", Order:=1)>
        Public Property c As List(Of Cashier) = Nothing
        <DataMember(Name:="d", Order:=2)>
        Public Property d As List(Of Department) = Nothing
    End Class

    ''' <summary>
    ''' When created with New, id starts at -1 and type at -1. Both values fall outside the ids a
    ''' reply would normally carry, so they show the field was never filled.
    ''' </summary>
    <Guid("D02B3113-51BF-47D8-A403-46849F184C07")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class Department
        <DataMember(Name:="id", Order:=1)>
        Public Property id As Integer = -1
        <DataMember(Name:="name", Order:=2)>
        Public Property name As String = ""
        <DataMember(Name:="type", Order:=3)>
        Public Property type As Integer = UNKNOWN_RESPONSE_CODE
    End Class

    ''' <summary>
    ''' deps is an Integer array taken as-is from the reply's "deps" key. It stays Nothing when that
    ''' key is missing.
    ''' </summary>
    <Guid("DA362927-7584-4215-A74D-D90AD23CFA76")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class Cashier
        <DataMember(Name:="id", Order:=1)>
        Public Property id As Integer = -1
        <DataMember(Name:="name", Order:=2)>
        Public Property name As String = ""
        <DataMember(Name:="deps", Order:=3)>
        Public Property deps As Integer() = Nothing

    End Class

    ''' <summary>
    ''' Not derived from SessionRequest, so it sends only the password key and no seq.
    ''' </summary>
    <Guid("1A9527AA-E5AE-4BE2-990B-778BA6C8B4D9")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class GetOperatorsAndDepsRequest
        <DataMember(Name:="password")>
        Public Property password As String = ""
    End Class

    <Guid("6B82C7F6-5CAC-481E-AE3C-11C43B6B2E18")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class CommonResponse
        ''' <summary>
        ''' Starts at -1 only on objects made with New. DataContract deserialization runs neither
        ''' constructors nor property initializers, so a reply without "responseCode" leaves 0 here,
        ''' not -1. The same holds for every initializer on the reply classes.
        ''' </summary>
        <DataMember(Name:="responseCode")>
        Public Property responseCode As Integer = UNKNOWN_RESPONSE_CODE
    End Class

    ''' <summary>
    ''' Receipt print reply: the inherited responseCode, then rseq through change in Order 1–11.
    ''' When built with New, rseq, prize and the Double amounts start at 0 and the strings start
    ''' empty.
    ''' </summary>
    <Guid("FE815E41-DBF7-42F5-A142-4F09936BFB3C")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class PrintReceiptResponse
        Inherits CommonResponse
        <DataMember(Name:="rseq", Order:=1)>
        Public Property rseq As Integer = 0
        <DataMember(Name:="crn", Order:=2)>
        Public Property crn As String = ""
        <DataMember(Name:="tin", Order:=3)>
        Public Property tin As String = ""
        <DataMember(Name:="taxpayer", Order:=4)>
        Public Property taxpayer As String = ""
        <DataMember(Name:="address", Order:=5)>
        Public Property address As String = ""
        <DataMember(Name:="time", Order:=6)>
        Public Property time As Double = 0
        <DataMember(Name:="fiscal", Order:=7)>
        Public Property fiscal As String = ""
        <DataMember(Name:="lottery", Order:=8)>
        Public Property lottery As String = ""
        <DataMember(Name:="prize", Order:=9)>
        Public Property prize As Integer = 0
        <DataMember(Name:="total", Order:=10)>
        Public Property total As Double = 0
        <DataMember(Name:="change", Order:=11)>
        Public Property change As Double = 0

    End Class

    ''' <summary>
    ''' Hidden from COM, built with a print mode and filled through addItem. Serialized order is seq
    ''' from the base, then paidAmount through useExtPOS (1–7), then items (8). The shared
    ''' PRINT_MODE_ fields between the members carry no DataMember and are not written.
    ''' </summary>
    <Guid("694ADCC4-4F68-443A-9133-B75B58AE6FFA")>
    <DataContract()>
    <ComVisible(False)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class PrintReceiptRequest
        Inherits SessionRequest
        <DataMember(Name:="paidAmount", Order:=1)>
        Public Property paidAmount As Double = 0
        <DataMember(Name:="paidAmountCard", Order:=2)>
        Public Property paidAmountCard As Double = 0
        <DataMember(Name:="partialAmount", Order:=3)>
        Public Property partialAmount As Double = 0
        <DataMember(Name:="prePaymentAmount", Order:=4)>
        Public Property prePaymentAmount As Double = 0
        ''' <summary>
        ''' Holds PRINT_MODE_SIMPLE, PRINT_MODE_PRODUCT or PRINT_MODE_PREPAYMENT, which equal
        ''' PrintMode's 1, 2 and 3. The constructor stores whatever Integer it gets, without any
        ''' check.
        ''' </summary>
        <DataMember(Name:="mode", Order:=5)>
        Public Property mode As Integer = 0
        ''' <summary>
        ''' Starts as Nothing. Because EmitDefaultValue is left on, it is written as a null value
        ''' rather than left out when unset.
        ''' </summary>
        <DataMember(Name:="partnerTin", Order:=6)>
        Public Property partnerTin As String = Nothing
        ''' <summary>
        ''' True by default on objects made with New, so it is sent as true unless the caller sets
        ''' it to False.
        ''' </summary>
        <DataMember(Name:="useExtPOS", Order:=7)>
        Public Property useExtPOS As Boolean = True

        Public Shared ReadOnly PRINT_MODE_SIMPLE As Integer = 1
        Public Shared ReadOnly PRINT_MODE_PRODUCT As Integer = 2
        Public Shared ReadOnly PRINT_MODE_PREPAYMENT As Integer = 3

        <DataMember(Name:="items", Order:=8)>
        Public Property items As List(Of Item)
        ''' <summary>
        ''' Appends to the list created in the constructor. Items keep their insertion order, which
        ''' is the order they appear in the serialized "items" array.
        ''' </summary>
        Sub addItem(item As Item)
            items.Add(item)
        End Sub

        ''' <summary>
        ''' The only constructor requires the mode, so there is no parameterless New. For example,
        ''' New PrintReceiptRequest(PrintReceiptRequest.PRINT_MODE_PRODUCT) gives mode 2 and an
        ''' empty items list ready for addItem.
        ''' </summary>
        Public Sub New(mode As Integer)
            Me.mode = mode
            items = New List(Of Item)
        End Sub
    End Class

    ''' <summary>
    ''' Has the same values as the PRINT_MODE_ constants of PrintReceiptRequest. That class is
    ''' hidden from COM, so COM clients cannot reach those constants.
    ''' </summary>
    <Guid("BD446482-CF49-400F-90F1-20CEADE96C64")>
    <ComVisible(True)>
    Public Enum PrintMode As Integer
        Simple = 1
        Product = 2
        PrePayment = 3
    End Enum

    ''' <summary>
    ''' Adds nothing to SessionRequest, so the request consists of seq alone.
    ''' </summary>
    <Guid("83875F38-E322-47E4-8827-650644572D17")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class PrintLastReceiptRequest
        Inherits SessionRequest
    End Class

    ''' <summary>
    ''' Identifies the receipt to return by crn and returnTicketId, which is -1 until set.
    ''' returnItemList has no initializer and is Nothing unless assigned. The two return amounts are
    ''' Decimal, while PrintReceiptRequest uses Double for its amounts.
    ''' </summary>
    <Guid("BC3B61CD-F4D6-4581-A419-D7210F5AE939")>
    <DataContract()>
    <ComVisible(False)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class PrintReturnReceiptRequest
        Inherits SessionRequest
        <DataMember(Name:="crn", Order:=1)>
        Public Property crn As String = ""
        <DataMember(Name:="returnTicketId", Order:=2)>
        Public Property returnTicketId As Integer = UNKNOWN_RESPONSE_CODE
        <DataMember(Name:="returnItemList", Order:=3)>
        Public Property returnItemList As List(Of ReturnItem)
        <DataMember(Name:="cashAmountForReturn", Order:=4)>
        Public Property cashAmountForReturn As Decimal = 0
        <DataMember(Name:="cardAmountForReturn", Order:=5)>
        Public Property cardAmountForReturn As Decimal = 0
    End Class

    ''' <summary>
    ''' rpid is a Long starting at -1 and quantity is a Double. SubTotal also has an rpid but holds
    ''' it as a String, so moving a value from a receipt line into a return item needs a parse.
    ''' </summary>
    <Guid("8F3E1BAA-A94F-4919-9773-F1DC215DD4C3")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class ReturnItem
        <DataMember(Name:="rpid", Order:=1)>
        Public Property rpid As Long = UNKNOWN_RESPONSE_CODE
        <DataMember(Name:="quantity", Order:=2)>
        Public Property quantity As Double = 0
    End Class

    ''' <summary>
    ''' deptId, cashierId and transactionTypeId use EmitDefaultValue:=False, so any of them equal to
    ''' 0 is left out. For example, setting only cashierId = 5 sends cashierId but neither deptId
    ''' nor transactionTypeId. startDate and endDate lack that flag and are always sent, 0 included.
    ''' </summary>
    <Guid("C6CFDBF7-6069-4295-9651-4DD41818976E")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class PrintFiscalReportRequest
        Inherits SessionRequest
        ''' <summary>
        ''' Shared fields are initialized before any instance exists, so this default is 1 even
        ''' though PRINT_FISCAL_REPORT_X is declared further down.
        ''' </summary>
        <DataMember(Name:="reportType", Order:=1)>
        Public Property reportType As Integer = PRINT_FISCAL_REPORT_X
        <DataMember(Name:="deptId", Order:=2, EmitDefaultValue:=False)>
        Public Property deptId As Integer
        <DataMember(Name:="cashierId", Order:=3, EmitDefaultValue:=False)>
        Public Property cashierId As Integer
        <DataMember(Name:="transactionTypeId", Order:=4, EmitDefaultValue:=False)>
        Public Property transactionTypeId As Integer
        <DataMember(Name:="startDate", Order:=5)>
        Public Property startDate As Long
        <DataMember(Name:="endDate", Order:=6)>
        Public Property endDate As Long

        Public Shared ReadOnly PRINT_FISCAL_REPORT_X As Integer = 1
        Public Shared ReadOnly PRINT_FISCAL_REPORT_Z As Integer = 2
    End Class

    ''' <summary>
    ''' Same values as PRINT_FISCAL_REPORT_X and PRINT_FISCAL_REPORT_Z, and visible to COM.
    ''' </summary>
    <Guid("B68A9C80-78A7-44CF-A343-14284FB5B2EC")>
    <ComVisible(True)>
    Public Enum FiscalReportTypes
        X = 1
        Z = 2
    End Enum

    ''' <summary>
    ''' No member has an initializer or the EmitDefaultValue flag, so an unset request still sends
    ''' amount 0, isCashIn false and description null. Error 191's text asks for a sum greater than
    ''' zero during cash in/out.
    ''' </summary>
    <Guid("0BCC42C3-0D7D-4B94-8EE3-24F63DA61154")>
    <DataContract()>
    <ComVisible(False)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class PrintCashInOutRequest
        Inherits SessionRequest
        <DataMember(Name:="amount", Order:=1)>
        Public Property amount As Double
        <DataMember(Name:="isCashIn", Order:=2)>
        Public Property isCashIn As Boolean
        <DataMember(Name:="cashierId", Order:=3)>
        Public Property cashierId As Integer
        <DataMember(Name:="description", Order:=4)>
        Public Property description As String
    End Class

    ''' <summary>
    ''' Both values are nonzero, so assigning either to transactionTypeId keeps that key in the
    ''' output, whereas 0 would drop it.
    ''' </summary>
    <Guid("885E52E3-ADB4-466B-9899-3321B2B648B6")>
    <ComVisible(True)>
    Public Enum FiscalReportTransactionTypes
        ByCash = 1
        ByCard = 2
    End Enum

    ''' <summary>
    ''' Both keys are strings that start empty, and both are always sent, empty included.
    ''' </summary>
    <Guid("1E9F3F2D-5344-410B-8ABB-A5F5021AD874")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class GetReceiptRequest
        Inherits SessionRequest
        <DataMember(Name:="receiptId", Order:=1)>
        Public Property receiptId As String = ""
        <DataMember(Name:="crn", Order:=2)>
        Public Property crn As String = ""

    End Class

    ''' <summary>
    ''' Every field is a String, time and the amounts included, unlike PrintReceiptResponse, where
    ''' time, total and change are Double. Any arithmetic on these values therefore needs an
    ''' explicit parse. totals has no initializer and is Nothing when the key is absent.
    ''' </summary>
    <Guid("2C75CADB-4252-4C92-A072-845541DF70F4")>
    <DataContract()>
    <ComVisible(False)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class GetReceiptResponse
        Inherits CommonResponse
        <DataMember(Name:="cid", Order:=1)>
        Public Property cid As String = ""
        <DataMember(Name:="time", Order:=2)>
        Public Property time As String = ""
        <DataMember(Name:="ta", Order:=3)>
        Public Property ta As String = ""
        <DataMember(Name:="cash", Order:=4)>
        Public Property cash As String = ""
        <DataMember(Name:="card", Order:=5)>
        Public Property card As String = ""
        <DataMember(Name:="ppa", Order:=6)>
        Public Property ppa As String = ""
        <DataMember(Name:="ppu", Order:=7)>
        Public Property ppu As String = ""
        <DataMember(Name:="lot", Order:=8)>
        Public Property lot As String = ""
        <DataMember(Name:="type", Order:=9)>
        Public Property type As String = ""
        <DataMember(Name:="ref", Order:=10)>
        Public Property [ref] As String = ""
        <DataMember(Name:="refcrn", Order:=11)>
        Public Property refcrn As String = ""
        <DataMember(Name:="saleType", Order:=12)>
        Public Property saleType As String = ""
        <DataMember(Name:="rrt", Order:=13)>
        Public Property rrt As String = ""
        <DataMember(Name:="totals", Order:=14)>
        Public Property totals As List(Of SubTotal)
    End Class

    ''' <summary>
    ''' One element of GetReceiptResponse.totals, keyed by the short names used in the reply. Every
    ''' value arrives as a String.
    ''' </summary>
    <Guid("F044B07B-3552-4042-AEC9-8EE9C5DA5A2F")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class SubTotal
        <DataMember(Name:="did", Order:=1)>
        Public Property did As String = ""
        <DataMember(Name:="dt", Order:=2)>
        Public Property dt As String = ""
        <DataMember(Name:="dtm", Order:=3)>
        Public Property dtm As String = ""
        <DataMember(Name:="t", Order:=4)>
        Public Property t As String = ""
        <DataMember(Name:="tt", Order:=5)>
        Public Property tt As String = ""
        <DataMember(Name:="id", Order:=6)>
        Public Property id As String = ""
        <DataMember(Name:="gc", Order:=7)>
        Public Property gc As String = ""
        <DataMember(Name:="gn", Order:=8)>
        Public Property gn As String = ""
        <DataMember(Name:="qty", Order:=9)>
        Public Property qty As String = ""
        <DataMember(Name:="p", Order:=10)>
        Public Property p As String = ""
        <DataMember(Name:="adg", Order:=11)>
        Public Property adg As String = ""
        <DataMember(Name:="mu", Order:=12)>
        Public Property mu As String = ""
        <DataMember(Name:="dsc", Order:=13)>
        Public Property dsc As String = ""
        <DataMember(Name:="adsc", Order:=14)>
        Public Property adsc As String = ""
        <DataMember(Name:="dsct", Order:=15)>
        Public Property dsct As String = ""
        <DataMember(Name:="rpid", Order:=16)>
        Public Property rpid As String = ""
    End Class


    ''' <summary>
    ''' align, bold and fsize all start at HEADER_STYLE_NORMAL, which is 0. The alignment constants
    ''' run CENTER 1, RIGHT 2, LEFT 3 and the font sizes 1 to 5, so 0 matches none of them.
    ''' </summary>
    <Guid("565BD192-1C3D-4ABF-AFDA-052C95B3D3E8")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class HeaderFooter
        <DataMember(Name:="align", Order:=1)>
        Public Property align As Integer = HEADER_STYLE_NORMAL

        <DataMember(Name:="bold", Order:=2)>
        Public Property bold As Integer = HEADER_STYLE_NORMAL

        <DataMember(Name:="fsize", Order:=3)>
        Public Property fsize As Integer = HEADER_STYLE_NORMAL

        <DataMember(Name:="text", Order:=4)>
        Public Property text As String = ""

        Public Shared ReadOnly ALIGNMENT_LEFT As Integer = 3
        Public Shared ReadOnly ALIGNMENT_CENTER As Integer = 1
        Public Shared ReadOnly ALIGNMENT_RIGHT As Integer = 2

        Public Shared ReadOnly HEADER_STYLE_NORMAL As Integer = 0
        Public Shared ReadOnly HEADER_STYLE_BOLD As Integer = 1

        Private Const FONT_SIZE_MULTIPLIER As Integer = 8
        Public Shared ReadOnly FONT_SIZE_TINY As Integer = 1
        Public Shared ReadOnly FONT_SIZE_SMALL As Integer = 2
        Public Shared ReadOnly FONT_SIZE_MEDIUM As Integer = 3
        Public Shared ReadOnly FONT_SIZE_LARGE As Integer = 4
        Public Shared ReadOnly FONT_SIZE_HUGE As Integer = 5
    End Class

    ''' <summary>
    ''' Both lists start empty on objects made with New, so callers add lines with headers.Add and
    ''' footers.Add. Each HeaderFooter becomes one object in the "headers" or "footers" array, in
    ''' list order.
    ''' </summary>
    <Guid("4589406C-7469-4A45-A539-4993CF46000B")>
    <DataContract()>
    <ComVisible(False)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class SetupHeaderFooterRequest
        <DataMember(Name:="headers", Order:=1)>
        Public Property headers As List(Of HeaderFooter) = New List(Of HeaderFooter)
        <DataMember(Name:="footers", Order:=2)>
        Public Property footers As List(Of HeaderFooter) = New List(Of HeaderFooter)
    End Class

    <Guid("D91CA51A-2F2D-488A-A363-879911CBAC3C")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class SetupHeaderLogoRequest
        ''' <summary>
        ''' headerLogo is a public field, not a property. Its DataMember gives no Name, so the
        ''' serialized key is the field name itself, headerLogo.
        ''' </summary>
        <DataMember(Order:=1)>
        Public headerLogo As String = ""
    End Class

    ''' <summary>
    ''' One receipt line. discount, discountType, additionalDiscount and additionalDiscountType use
    ''' EmitDefaultValue:=False, so a zero leaves the key out. For example, an item with discount 10
    ''' and discountType 1 sends both keys, while an item without a discount sends neither.
    ''' </summary>
    <Guid("C3B2F1AA-EF76-4CB0-A632-253502146FD0")>
    <DataContract()>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class Item
        ''' <summary>
        ''' ErrLenName is a composite format string with two placeholders, {0} and {1}, so
        ''' String.Format needs two arguments for it.
        ''' </summary>
        Public Const gLenName As Short = 50
        Public Const ErrLenName As String = "{0} կոդով ապրանքի անվանումը գերազանցում է {1} նիշը"
        ''' <summary>
        ''' dep starts at -1 and, lacking the EmitDefaultValue flag, is always sent. Error 151's
        ''' text concerns a department code that does not exist.
        ''' </summary>
        <DataMember(Name:="dep", Order:=1)>
        Public Property dep As Integer = UNKNOWN_RESPONSE_CODE
        <DataMember(Name:="qty", Order:=2)>
        Public Property qty As Decimal = 0
        <DataMember(Name:="price", Order:=3)>
        Public Property price As Decimal = 0
        <DataMember(Name:="productCode", Order:=4)>
        Public Property productCode As String = ""
        <DataMember(Name:="discount", Order:=5, EmitDefaultValue:=False)>
        Public Property discount As Decimal
        <DataMember(Name:="discountType", Order:=6, EmitDefaultValue:=False)>
        Public Property discountType As Integer
        <DataMember(Name:="additionalDiscount", Order:=7, EmitDefaultValue:=False)>
        Public Property additionalDiscount As Decimal
        <DataMember(Name:="additionalDiscountType", Order:=8, EmitDefaultValue:=False)>
        Public Property additionalDiscountType As Integer
        ''' <summary>
        ''' productName, adgCode and unit start as empty strings and are always sent, empty values
        ''' included. Errors 161 and 162 have texts for an empty product code and an empty product
        ''' name.
        ''' </summary>
        <DataMember(Name:="productName", Order:=9)>
        Public Property productName As String = ""
        <DataMember(Name:="adgCode", Order:=10)>
        Public Property adgCode As String = ""
        <DataMember(Name:="unit", Order:=11)>
        Public Property unit As String = ""
    End Class

End Module
