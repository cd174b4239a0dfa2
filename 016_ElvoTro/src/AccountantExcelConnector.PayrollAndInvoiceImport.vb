' Takes spreadsheet-supplied values or prepared exchange objects and writes them into the
' accounting data through BOS, filling gaps from BOS parameters, the employee cache and partner
' records before storing. Each Import or Edit method runs the same way: it starts a BOS
' transaction, calls the object's Import or Edit, commits, clears mLastErrorMessage and returns
' True. Any exception calls RollBackTrans, stores the exception text in mLastErrorMessage and
' returns False. The Create methods hand out empty objects for the caller to fill and pass back.
' Document-numbering methods take a missing number from a BOS.Params counter and advance that
' counter after a successful import.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core
Imports QuataVik.Core.Exchange

Partial Public Class AccountantExcelConnector
    Implements IAccountantExcelConnector

#Region "–ù–æ–º–µ–Ω–∫–ª–∞—Ç—É—Ä–∞"
    ''' <summary>
    ''' –ü—Ä–æ—Ü–µ–¥—É—Ä–∞ —Ä–µ–¥–∞–∫—Ç–∏—Ä–æ–≤–∞–Ω–∏—è –∫–Ω–∏–≥–∏ —Ç–æ–≤–∞—Ä–æ–≤ —Å –∞–∫—Ç—É–∞–ª–∏–∑–∞—Ü–∏–µ–π –ø–æ–ª—è "–¶–µ–Ω–∞". –ü—Ä–∏ —É–∫–∞–∑–∞–Ω–∏–∏ —Å—á–µ—Ç–∞ —Ä–∞—Å—Ö–æ–¥–æ–≤
    ''' –ø–æ–ª–µ –∞–Ω–∞–ª–∏—Ç–∏–∫–∏ —Å–ø–∏—Å–∞–Ω–∏—è –ø—Ä–∏ –ø—Ä–æ–¥–∞–∂–∞—Ö –æ–±—è–∑–∞—Ç–µ–ª—å–Ω–æ –∑–∞–ø–æ–ª–Ω—è–µ—Ç—Å—è –≤–æ–∑–º–æ–∂–Ω—ã–º–∏ –∑–Ω–∞—á–µ–Ω–∏—è–º–∏: "–ü–æ—Å–ª–µ–¥–Ω—è—è —Å–µ–±–µ—Å—Ç–æ–∏–º–æ—Å—Ç—å", 
    ''' "–°—Ä–µ–¥–Ω—è—è —Å–µ–±–µ—Å—Ç–æ–∏–º–æ—Å—Ç—å", "–ü–æ FIFO".
    ''' </summary>
    ''' <param name="Code">–ö–æ–¥</param>
    ''' <param name="Name">–ù–∞–∏–º–µ–Ω–æ–≤–∞–Ω–∏–µ</param>
    ''' <param name="LongName">–ü–æ–ª–Ω–æ–µ –Ω–∞–∏–º–µ–Ω–æ–≤–∞–Ω–∏–µ</param>
    ''' <param name="Unit">–ù–∞–∏–º–µ–Ω–æ–≤–∞–Ω–∏–µ –ï–¥–∏–Ω–∏—Ü–∞ –∏–∑–º–µ—Ä–µ–Ω–∏—è</param>
    ''' <param name="Group">–ù–∞–∏–º–µ–Ω–æ–≤–∞–Ω–∏–µ –ì—Ä—É–ø–ø–∞ —Ç–æ–≤–∞—Ä–æ–≤ —Å—á–µ—Ç</param>
    ''' <param name="CPACode">–ö–æ–¥ –∏—Å–ø–æ–ª—å–∑—É–µ–º–æ–π –∫–ª–∞—Å–∏—Ñ–∏–∫–∞—Ü–∏–æ–Ω–Ω–æ–π —Å–∏—Å—Ç–µ–º—ã (–ö–ö–°)</param>
    ''' <param name="SyntAcc">–û—Å–Ω–æ–≤–Ω–æ–π —Å—á–µ—Ç —É—á–µ—Ç–∞</param>
    ''' <param name="MTSaleIncomeAcc">–î–æ—Ö–æ–¥ –ø–æ –ø—Ä–æ–¥–∞–∂–µ —Å–¨—Ä—å–µ–∑</param>
    ''' <param name="MTRetailSaleIncomeAcc">–î–æ—Ö–æ–¥ –ø–æ —Ä–æ–∑–Ω–∏—á–Ω–æ–π –ø—Ä–æ–¥–∞–∂–µ</param>
    ''' <param name="MTSaleExpenseAcc">–†–∞—Å—Ö–æ–¥ –ø–æ –ø—Ä–æ–¥–∞–∂–µ</param>
    ''' <param name="ExpMethod">–ú–µ—Ç–æ–¥ –æ—Ü–µ–Ω–∫–∏ –ø—Ä–∏ —Å–ø–∏—Å–∞–Ω–∏–∏, –∞–Ω–≥–ª–∏–π—Å–∫–∏–π</param>
    ''' <param name="Description">–î–æ–ø–æ–ª–Ω–∏—Ç–µ–ª—å–Ω–æ–µ –ø–æ–ª–µ –¥–ª—è –Ω–∞–∏–º–µ–Ω–æ–≤–∞–Ω–∏—è</param>
    ''' <param name="BarCode">–®—Ç—Ä–∏—Ö-–∫–æ–¥</param>
    ''' <param name="Price">–°—Ç. —Ü–µ–Ω–∞</param>
    ''' <param name="RetailPrice">–†–æ–∑–Ω–∏—á–Ω–∞—è —Ü–µ–Ω–∞</param>
    ''' <param name="CurrCode">–ö–æ–¥ –≤–∞–ª—é—Ç–∞ –≤ –∫–æ—Ç–æ—Ä–æ–π –∑–∞–¥–∞–Ω–∞ —Ü–µ–Ω–∞</param>
    ''' <param name="CurrPrice">–¶–µ–Ω–∞ –≤ –≤–∞–ª—é—Ç–µ</param>
    ''' <param name="VAT">–ù–î–° –≤ –ø—Ä–æ—Ü–µ–Ω—Ç–∞—Ö</param>
    ''' <param name="EcoFeeRate">–≠–∫–æ–ª–æ–≥–∏—á–µ—Å–∫–∏–π –Ω–∞–ª–æ–≥ –≤ –ø—Ä–æ—Ü–µ–Ω—Ç–∞—Ö</param>
    ''' <param name="Coeff">–ö–æ—ç—Ñ—Ñ–∏—Ü–∏–µ–Ω—Ç</param>
    ''' <param name="MinQty">–ö–æ–ª–∏—á–µ—Å—Ç–≤–æ –¥–ª—è –ø–æ–ø–æ–ª–Ω–µ–Ω–∏—è</param>
    ''' <param name="MaxQty">–ú–∞–∫—Å. –∫–æ–ª–∏—á–µ—Å—Ç–≤–æ –Ω–∞ —Å–∫–ª–∞–¥–µ</param>
    ''' <param name="ExternalCode">–í–Ω–µ—à–Ω–∏–π –∫–æ–¥ —Ç–æ–≤–∞—Ä–∞</param>
    ''' <returns>–í–æ–∑–≤—Ä–∞—â–∞–µ—Ç –∑–Ω–∞—á–µ–Ω–∏–µ –∏—Å—Ç–∏–Ω–∞ –µ—Å–ª–∏ –æ–ø–µ—Ä–∞—Ü–∏—è –ø—Ä–æ–∏–∑–≤–µ–¥–µ–Ω–∞ —É—Å–ø–µ—à–Ω–æ. –í –æ–±—Ä–∞—Ç–Ω–æ–º —Å–ª—É—á–∞–µ
    ''' –≤–æ–∑–≤—Ä–∞—â–∞–µ—Ç –∑–Ω–∞—á–µ–Ω–∏–µ –ª–æ–∂—å, –æ–ø–∏—Å–∞–Ω–∏–µ –ø—Ä–∏—á–∏–Ω –æ—à–∏–±–∫–∏ –æ–ø–µ—Ä–∞—Ü–∏–∏ –¥–æ—Å—Ç—É–ø–Ω–æ —á–µ—Ä–µ–∑ —Ñ—É–Ω–∫—Ü–∏—é GetLastError().</returns>
    Public Function EditMaterial(Code As String, Name As String, LongName As String, Unit As String, [Group] As String, CPACode As String, SyntAcc As String, MTSaleIncomeAcc As String, MTRetailSaleIncomeAcc As String, MTSaleExpenseAcc As String, ExpMethod As String, Description As String, BarCode As String, Price As String, RetailPrice As String, CurrCode As String, CurrPrice As String, VAT As String, EcoFeeRate As String, Coeff As String, MinQty As String, MaxQty As String, ExternalCode As String) As Boolean Implements IAccountantExcelConnector.EditMaterial
        ' The descriptive fields are copied onto a new Exchange.Material, and SyntAcc lands in the
        ' Acc property. Price, VAT, RetailPrice, CurrPrice, Coeff, EcoFeeRate, MinQty and MaxQty
        ' are not set as properties. They go to Edit as raw strings, so any conversion or
        ' validation of them happens inside Edit.
        Try
            Dim Mat As New Exchange.Material
            With Mat
                .Code = Code
                .Name = Name
                .LongName = LongName
                .Unit = Unit
                .Group = [Group]
                .CPACode = CPACode
                .Acc = SyntAcc
                .MTSaleIncomeAcc = MTSaleIncomeAcc
                .MTRetailSaleIncomeAcc = MTRetailSaleIncomeAcc
                .MTSaleExpenseAcc = MTSaleExpenseAcc
                .ExpMethod = ExpMethod
                .Description = Description
                .BarCode = BarCode
                .ExternalCode = ExternalCode
                .CurrencyCode = CurrCode
                BOS.BeginTrans()
                ' Edit runs after BeginTrans, so a failure inside it reaches the Catch with the
                ' transaction open, and the rollback discards any partial changes.
                .Edit(BOS, Price, VAT, RetailPrice, CurrPrice, Coeff, EcoFeeRate, MinQty, MaxQty)
                BOS.CommitTrans()
            End With
            ' The message is reset on success so that a message left by an earlier failed call is
            ' not read as the result of this one.
            mLastErrorMessage = ""
            ' Assigning to the function name sets the return value, which here is the same as
            ' Return True.
            EditMaterial = True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' –ü—Ä–æ—Ü–µ–¥—É—Ä–∞ –∏–º–ø–æ—Ä—Ç–∞ –∫–Ω–∏–≥–∞ –æ—Ç–Ω–æ—à–µ–Ω–∏–π —Å –∫–æ–Ω—Ç—Ä–∞–≥–µ–Ω—Ç–æ–º "–ù–æ–º–µ–Ω–∫–ª–∞—Ç—É—Ä–∞". –ï–¥–∏–Ω–∏—á–Ω–∞—è –∑–∞–ø–∏—Å—å. –ú–µ—Ç–æ–¥ –∏–º–ø–æ—Ä—Ç–∞ Add.
    ''' </summary>
    ''' <param name="PartnerCode">–ö–æ–¥ –ø–∞—Ä—Ç–Ω–µ—Ä–∞ –≤ –ø—Ä–æ–≥—Ä–∞–º–º–µ</param>
    ''' <param name="Type">–í–∏–¥ –∫–Ω–∏–≥–∏: "0" - –ö–Ω–∏–≥–∞ –Ω–æ–º–µ–Ω–∫–ª–∞—Ç—É—Ä, "1" - –ö–Ω–∏–≥–∞ –∫–ª–∞—Å—Å–∏—Ñ–∏–∫–∞—Ç–æ—Ä, "2" - –ö–Ω–∏–≥–∞ –ø—Ä–æ–∏–∑–≤–æ–¥—è—â–∏—Ö –∏ –ø–æ—Ç—Ä–µ–±–ª—è–µ–º—ã—Ö –æ–±—ä–µ–∫—Ç–æ–≤</param>
    ''' <param name="PartnerItemCode">–í–Ω–µ—à–Ω–∏–π –∫–æ–¥</param>
    ''' <param name="PartnerItemName">–ù–∞–∏–º–µ–Ω–æ–≤–∞–Ω–∏–µ –ø–∞—Ä—Ç–Ω–µ—Ä–∞</param>
    ''' <param name="PartnerItemUnit">–ù–∞–∏–º–µ–Ω–æ–≤–∞–Ω–∏–µ –ï–¥–∏–Ω–∏—Ü–∞ –∏–∑–º–µ—Ä–µ–Ω–∏—è –∫–æ–Ω—Ç—Ä–∞–≥–µ–Ω—Ç–∞</param>
    ''' <param name="Coeff">–ö–æ—ç—Ñ—Ñ–∏—Ü–∏–µ–Ω—Ç –¥–ª—è –≤—ã—á–∏—Å–ª–µ–Ω–∏–π</param>
    ''' <param name="InternalItemCode">–ö–æ–¥ –Ω–æ–º–µ–Ω–∫–ª–∞—Ç—É—Ä—ã –≤ –ø—Ä–æ–≥—Ä–∞–º–º–µ</param>
    ''' <returns>–í–æ–∑–≤—Ä–∞—â–∞–µ—Ç –∑–Ω–∞—á–µ–Ω–∏–µ –∏—Å—Ç–∏–Ω–∞ –µ—Å–ª–∏ –æ–ø–µ—Ä–∞—Ü–∏—è –ø—Ä–æ–∏–∑–≤–µ–¥–µ–Ω–∞ —É—Å–ø–µ—à–Ω–æ. –í –æ–±—Ä–∞—Ç–Ω–æ–º —Å–ª—É—á–∞–µ
    ''' –≤–æ–∑–≤—Ä–∞—â–∞–µ—Ç –∑–Ω–∞—á–µ–Ω–∏–µ –ª–æ–∂—å, –æ–ø–∏—Å–∞–Ω–∏–µ –ø—Ä–∏—á–∏–Ω –æ—à–∏–±–∫–∏ –æ–ø–µ—Ä–∞—Ü–∏–∏ –¥–æ—Å—Ç—É–ø–Ω–æ —á–µ—Ä–µ–∑ —Ñ—É–Ω–∫—Ü–∏—é GetLastError().</returns>
    Public Function ImportPartnersMT(PartnerCode As String, Type As String, PartnerItemCode As String, PartnerItemName As String, PartnerItemUnit As String, Coeff As String, InternalItemCode As String) As Boolean Implements IAccountantExcelConnector.ImportPartnersMT
        ' Builds one PartnersMT link between a partner's item and an internal item code and
        ' imports it in its own transaction.
        Try
            Dim PMT As New PartnersMT
            With PMT
                .PartnerCode = PartnerCode
                .Type = Type
                .PartnerItemCode = PartnerItemCode
                .PartnerItemName = PartnerItemName
                .PartnerItemUnitCode = PartnerItemUnit
                ' The coefficient is optional: blank or whitespace gives 1, and a non-numeric
                ' value throws an ASException with the formatted NotNumeric message. A numeric
                ' value is converted with CDec and rounded to two decimals, so "1.5" is stored as
                ' 1.5 and "" as 1. IsNumeric and CDec both follow the current culture's decimal
                ' separator.
                If Not String.IsNullOrWhiteSpace(Coeff) Then
                    If Not IsNumeric(Coeff) Then
                        Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.NotNumeric, Resources.Coefficient))
                    End If
                    .Coeff = CDec(Coeff).RoundAs(2)
                Else
                    .Coeff = 1
                End If
                .ItemCode = InternalItemCode
                BOS.BeginTrans()
                .Import(BOS, ImportMode.PreserveState)
                BOS.CommitTrans()
            End With
            mLastErrorMessage = ""
            ImportPartnersMT = True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "–ó–∞—Ä–ø–ª–∞—Ç–∞"

    ''' <summary>
    ''' –°–æ–∑–¥–∞–µ—Ç –ø—É—Å—Ç–æ–π –æ–±—ä–µ–∫—Ç –°–æ—Ç—Ä—É–¥–Ω–∏–∫
    ''' </summary>
    ''' <returns>Employee</returns>
    Public Function CreateEmployee() As Exchange.Employee Implements IAccountantExcelConnector.CreateEmployee
        ' Returns an empty Employee that the caller fills before passing it to ImportEmployee or
        ' EditEmployee.
        Return New Exchange.Employee
    End Function

    ''' <summary>
    ''' –î–∞–Ω–Ω–∞—è –ø—Ä–æ—Ü–µ–¥—É—Ä–∞ –¥–æ–±–∞–≤–ª—è–µ—Ç –∑–∞–ø–∏—Å–∏ –≤ —Å–ø—Ä–∞–≤–æ—á–Ω–∏–∫ "–§–∞–π–ª —Å–æ—Ç—Ä—É–¥–Ω–∏–∫–æ–≤". 
    ''' </summary>
    ''' <param name="Empl">–°–æ–∑–¥–∞–Ω–Ω—ã–π –æ–±—ä–µ–∫—Ç –°–æ—Ç—Ä—É–¥–Ω–∏–∫, –∫–æ—Ç–æ—Ä—ã–π —Ç—Ä–µ–±—É–µ—Ç—Å—è –∏–º–ø–æ—Ä—Ç–∏—Ä–æ–≤–∞—Ç—å</param>
    ''' <param name="FeeHoldCode">–ö–æ–¥ –∫–∞—Ç–µ–≥–æ—Ä–∏–∏ –≤—ã–ø–ª–∞—Ç—ã –∑–∞—Ä–∞–±–æ—Ç–Ω–æ–π –ø–ª–∞—Ç—ã</param>
    ''' <param name="Amount">–°—É–º–º–∞ –∑–∞—Ä–∞–±–æ—Ç–Ω–æ–π –ø–ª–∞—Ç—ã —Å–æ—Ç—Ä—É–¥–Ω–∏–∫–∞</param>
    ''' <returns>–í–æ–∑–≤—Ä–∞—â–∞–µ—Ç –∑–Ω–∞—á–µ–Ω–∏–µ –∏—Å—Ç–∏–Ω–∞ –µ—Å–ª–∏ –æ–ø–µ—Ä–∞—Ü–∏—è –ø—Ä–æ–∏–∑–≤–µ–¥–µ–Ω–∞ —É—Å–ø–µ—à–Ω–æ. –í –æ–±—Ä–∞—Ç–Ω–æ–º —Å–ª—É—á–∞–µ
    ''' –≤–æ–∑–≤—Ä–∞—â–∞–µ—Ç –∑–Ω–∞—á–µ–Ω–∏–µ –ª–æ–∂—å, –æ–ø–∏—Å–∞–Ω–∏–µ –ø—Ä–∏—á–∏–Ω –æ—à–∏–±–∫–∏ –æ–ø–µ—Ä–∞—Ü–∏–∏ –¥–æ—Å—Ç—É–ø–Ω–æ —á–µ—Ä–µ–∑ —Ñ—É–Ω–∫—Ü–∏—é GetLastError().</returns>
    Public Function ImportEmployee(Empl As Exchange.Employee, FeeHoldCode As String, Amount As Decimal) As Boolean Implements IAccountantExcelConnector.ImportEmployee
        ' The transaction starts before the fee-hold lookup, so the validation and the import run
        ' inside it, and an unknown code rolls back through the Catch.
        Try
            With Empl
                BOS.BeginTrans()
                ' A fee hold is attached only when a code is given and Amount is non-zero. With
                ' either one missing, the employee is imported with whatever EmplFeeHolds it
                ' already carries.
                If Not String.IsNullOrWhiteSpace(FeeHoldCode) AndAlso Amount <> 0 Then
                    ' A blank Code in the returned properties means the fee-hold code is not
                    ' known. The properties are looked up again below to get the Caption.
                    If Not String.IsNullOrWhiteSpace(BOS.CS().GetFeeHoldProperties(FeeHoldCode, True).Code) Then
                        ' Replaces any existing EmplFeeHolds list with a single entry. Its
                        ' OrderDate falls back to Date.MinValue when the employee has no DateOn
                        ' value.
                        Empl.EmplFeeHolds = New List(Of EmployeeFeeHold) From {
                            New EmployeeFeeHold() With {
                                .Summa = Amount,
                                .Code = FeeHoldCode,
                                .OrderDate = If(Empl.DateOn Is Nothing, Date.MinValue, Empl.DateOn.Value),
                                .Caption = BOS.CS().GetFeeHoldProperties(FeeHoldCode, True).Caption
                            }
                        }
                    Else
                        ' Thrown inside the open transaction. The Catch rolls it back and keeps
                        ' the formatted message.
                        Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.WgNoSuchFeeHoldCode, FeeHoldCode))
                    End If
                End If
                .Import(BOS, ImportMode.PreserveState)
                BOS.CommitTrans()
            End With
            mLastErrorMessage = ""
            ImportEmployee = True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' –î–∞–Ω–Ω–∞—è –ø—Ä–æ—Ü–µ–¥—É—Ä–∞ —Ä–µ–¥–∞–∫—Ç–∏—Ä—É–µ—Ç –∑–∞–ø–∏—Å–∏ –≤ —Å–ø—Ä–∞–≤–æ—á–Ω–∏–∫–µ "–§–∞–π–ª —Å–æ—Ç—Ä—É–¥–Ω–∏–∫–æ–≤". 
    ''' </summary>
    ''' <param name="Empl">–°–æ–∑–¥–∞–Ω–Ω—ã–π –æ–±—ä–µ–∫—Ç –°–æ—Ç—Ä—É–¥–Ω–∏–∫, –∫–æ—Ç–æ—Ä—ã–π —Ç—Ä–µ–±—É–µ—Ç—Å—è –∏–º–ø–æ—Ä—Ç–∏—Ä–æ–≤–∞—Ç—å</param>
    ''' <param name="Birthday">–î–∞—Ç–∞ –ø—Ä–∏–≤–µ–¥–µ–Ω–Ω–∞—è –≤ –≤–∏–¥–µ —Ç–µ–∫—Å—Ç–∞ —Å–æ–æ—Ç–≤–µ—Ç—Å—Ç–≤—É—é—â–∞—è –¥–∞—Ç–µ —Ä–æ–∂–¥–µ–Ω–∏—è –∏–º–ø–æ—Ä—Ç–∏—Ä—É–µ–º–æ–≥–æ —Å–æ—Ç—Ä—É–¥–Ω–∏–∫–∞</param>
    ''' <param name="TradeUnionPercent">–ü—Ä–æ—Ü–µ–Ω—Ç –æ—Ç—á–∏—Å–ª–µ–Ω–∏–π –≤ –ø—Ä–æ—Ñ—Å–æ—é–∑</param>
    ''' <returns>–í–æ–∑–≤—Ä–∞—â–∞–µ—Ç –∑–Ω–∞—á–µ–Ω–∏–µ –∏—Å—Ç–∏–Ω–∞ –µ—Å–ª–∏ –æ–ø–µ—Ä–∞—Ü–∏—è –ø—Ä–æ–∏–∑–≤–µ–¥–µ–Ω–∞ —É—Å–ø–µ—à–Ω–æ. –í –æ–±—Ä–∞—Ç–Ω–æ–º —Å–ª—É—á–∞–µ
    ''' –≤–æ–∑–≤—Ä–∞—â–∞–µ—Ç –∑–Ω–∞—á–µ–Ω–∏–µ –ª–æ–∂—å, –æ–ø–∏—Å–∞–Ω–∏–µ –ø—Ä–∏—á–∏–Ω –æ—à–∏–±–∫–∏ –æ–ø–µ—Ä–∞—Ü–∏–∏ –¥–æ—Å—Ç—É–ø–Ω–æ —á–µ—Ä–µ–∑ —Ñ—É–Ω–∫—Ü–∏—é GetLastError().</returns>
    Public Function EditEmployee(Empl As Exchange.Employee, Birthday As String, TradeUnionPercent As String, GivenDate As String, RegistrationPlace As String, IsRegisteredInSameStay As String, StayPlace As String) As Boolean Implements IAccountantExcelConnector.EditEmployee
        ' Birthday, the union percent and the other text values go to Empl.Edit unparsed, so their
        ' conversion happens inside Edit, within the transaction.
        Try
            BOS.BeginTrans()
            Empl.Edit(BOS, Birthday, TradeUnionPercent, GivenDate, RegistrationPlace, IsRegisteredInSameStay, StayPlace)
            BOS.CommitTrans()
            mLastErrorMessage = ""
            EditEmployee = True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores a single wage amount for an existing employee under a fee-hold code. It works only
    ''' when isHR is False, the reverse of ImportAffirmWages, which uses the same HRErrorMessage.
    ''' The employee and the code are both checked before any transaction starts.
    ''' </summary>
    Public Function ImportEmployeeFeeHold(EmployeeCode As String, FeeHoldCode As String, Amount As Decimal, IsDefault As Boolean) As Boolean Implements IAccountantExcelConnector.ImportEmployeeFeeHold
        Try
            If isHR Then
                Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.HRErrorMessage)
            End If
            ' GetEmployeeByCode returns Nothing for an unknown code, and that case is reported
            ' with EmployeeNotExist.
            Dim EmplRow As Directories.EmployeesCacheRow = BOS.Cache.Employees.GetEmployeeByCode(EmployeeCode, True)
            If EmplRow Is Nothing Then
                Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.EmployeeNotExist, EmployeeCode))
            End If
            ' An unknown fee-hold code comes back as properties with a blank Code.
            If String.IsNullOrWhiteSpace(BOS.CS().GetFeeHoldProperties(FeeHoldCode, True).Code) Then
                Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.WgNoSuchFeeHoldCode, FeeHoldCode))
            End If
            ' StoreWages takes a list, so the single row is wrapped in one. The row carries no
            ' fee-hold code because the code is passed to StoreWages separately.
            Dim EmplOrderList As New List(Of Directories.EmployeeOrdersRow)
            Dim EmplOrder As New Directories.EmployeeOrdersRow()
            With EmplOrder
                .Summa = Amount
                .EmplID = EmplRow.EmployeeID
                .IsDefault = IsDefault
                EmplOrderList.Add(EmplOrder)
            End With
            BOS.BeginTrans()
            BOS.CS().StoreWages(EmplOrderList, FeeHoldCode)
            BOS.CommitTrans()
            mLastErrorMessage = ""
            Return True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

#End Region
#Region "–§–æ—Ä–º–∏—Ä–æ–≤–∞–Ω–∏–µ –ü–æ—Å—Ç–æ—è–Ω–Ω–æ–≥–æ –∑–∞—Ä–∞–±–æ—Ç–∞"
    ''' <summary>
    ''' Returns an empty WGConstFeeHold document that the caller fills and passes to
    ''' ImportConstFeeHold.
    ''' </summary>
    Public Function CreateConstFeeHold() As WGConstFeeHold Implements IAccountantExcelConnector.CreateConstFeeHold
        Return New WGConstFeeHold()
    End Function

    ''' <summary>
    ''' Completes each specification line (department, days, hours and AmountR) from BOS before the
    ''' document is imported. Tabel is filled by GetTabelInformation, and its value decides whether
    ''' a line needs days or only hours.
    ''' </summary>
    Public Function ImportConstFeeHold(ConstFeeHoldDoc As WGConstFeeHold) As Boolean Implements IAccountantExcelConnector.ImportConstFeeHold
        Dim Tabel As Decimal
        Try
            With ConstFeeHoldDoc
                ' A blank number takes the current FeeHoldNumber counter. The counter is advanced
                ' further down only when the document actually used it.
                If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                    .DocumentNumber = BOS.Params.FeeHoldNumber
                End If
                Dim EmplRow As Directories.EmployeesCacheRow
                Dim FeeHoldRow As Directories.WFeesHoldsRow
                ' Only the month of the wage calculation date is used, as text: a calculation date
                ' in March gives "3".
                Dim Month As String = Microsoft.VisualBasic.Month(BOS.Params.WgCalcDate)
                ' Lines whose employee code is not in the cache are left untouched and imported as
                ' they are, without an error. ImportwgPaymentFromAcc throws in the same case.
                For Each Spec In .Specification
                    EmplRow = BOS.Cache.Employees.GetEmployeeByCode(Spec.EmployeeCode, True)
                    If EmplRow IsNot Nothing Then
                        ' In HR mode the department is the one in effect on the document date.
                        ' Otherwise it is the department currently held in the employee cache.
                        If isHR Then
                            Spec.Department = BOS.CS().GetEmplDepartmentByDate(.DocumentDate, EmplRow.EmployeeID)
                        Else
                            Spec.Department = EmplRow.DepartmentCode
                        End If
                        ' The lookup uses the document-level FeeHoldCode, so every line gets the
                        ' same properties and the same Tabel value.
                        FeeHoldRow = BOS.CS().GetFeeHoldProperties(.FeeHoldCode, True)
                        BOS.CS().GetTabelInformation(Month, FeeHoldRow.TabCode, Tabel)
                        ' Without a TabCode the fee hold needs no time data, so days and hours are
                        ' zeroed. With one, Hours must be non-zero. Tabel = 1 then forces Days to
                        ' 0, and any other Tabel also requires Days. For example, TabCode set,
                        ' Hours 8, Days 0 passes when Tabel is 1 but throws
                        ' ConstFeeHoldErrDaysOrHours when Tabel is 2.
                        If String.IsNullOrWhiteSpace(FeeHoldRow.TabCode) Then
                            Spec.Days = 0
                            Spec.Hours = 0
                        Else
                            If Spec.Hours = 0 Then
                                Throw New Exception(QuataVik.Accountant.BusinessObjects.Resources.Resources.ConstFeeHoldErrDaysOrHours)
                            Else
                                If Tabel = 1 Then
                                    Spec.Days = 0
                                ElseIf Spec.Days = 0 Then
                                    Throw New Exception(QuataVik.Accountant.BusinessObjects.Resources.Resources.ConstFeeHoldErrDaysOrHours)
                                End If
                            End If
                        End If
                        ' AmountR is derived from the line's Amount through
                        ' CalcBackAndCoeffSummForOneFeeHold for this fee hold and employee. It is
                        ' recomputed every time, so any caller-supplied AmountR is overwritten.
                        Spec.AmountR = BOS.CS().CalcBackAndCoeffSummForOneFeeHold(FeeHoldRow.Code, EmplRow.EmployeeID, Spec.Amount)
                    End If
                Next
                BOS.BeginTrans()
                .Import(BOS, ImportMode.PreserveState)
                BOS.CommitTrans()
                ' The counter moves on only when the imported number equals the stored counter
                ' after trimming. A caller-supplied number leaves the counter alone. The update
                ' runs after CommitTrans, so it is outside the transaction.
                If BOS.Params().FeeHoldNumber.Trim().Equals(.DocumentNumber.Trim()) Then
                    BOS.Params().FeeHoldNumber = .DocumentNumber.NextDocNum(13)
                End If
                mLastErrorMessage = ""
            End With
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
        ' Reached only when the Try block completed without an exception.
        Return True
    End Function

#End Region

#Region "–§–æ—Ä–º–∏—Ä–æ–≤–∞–Ω–∏–µ –ø–ª–∞—Ç–µ–∂–∞ –ø–æ –æ—Å—Ç–∞–ª—å–Ω—ã–º –≤–≤–µ–¥–µ–Ω–∏—è –¥–æ 2013"
    ''' <summary>
    ''' Returns an empty WGPaymentsFromAcc document that the caller fills and passes to
    ''' ImportwgPaymentFromAcc.
    ''' </summary>
    Public Function CreateWgPaymentFromAcc() As WGPaymentsFromAcc Implements IAccountantExcelConnector.CreateWgPaymentFromAcc
        Return New WGPaymentsFromAcc()
    End Function

    ''' <summary>
    ''' Checks that every line refers to a known employee, stamps departments, then imports the
    ''' payment document under the PaymentFromAccountNumber counter.
    ''' </summary>
    Public Function ImportwgPaymentFromAcc(wgPaymentFromAcc As WGPaymentsFromAcc) As Boolean Implements IAccountantExcelConnector.ImportwgPaymentFromAcc
        Try
            With wgPaymentFromAcc
                If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                    .DocumentNumber = BOS.Params.PaymentFromAccountNumber
                End If
                Dim EmplRow As Directories.EmployeesCacheRow
                ' Any unknown employee code aborts the whole document before the transaction
                ' starts, unlike ImportConstFeeHold, which skips such lines.
                For Each spec In .Specification
                    EmplRow = BOS.Cache.Employees.GetEmployeeByCode(spec.EmployeeCode, True)
                    If EmplRow IsNot Nothing Then
                        If isHR Then
                            spec.Department = BOS.CS().GetEmplDepartmentByDate(.DocumentDate, EmplRow.EmployeeID)
                        Else
                            spec.Department = EmplRow.DepartmentCode
                        End If
                    Else
                        Throw New ASException(String.Format(QuataVik.Accountant.BusinessObjects.Resources.Resources.EmployeeNotExist, spec.EmployeeCode))
                    End If
                Next
                ' PrePaySyntAcc is kept only for PaymentType "2". For every other type it is
                ' cleared, even when the caller set it.
                If .PaymentType <> "2" Then
                    .PrePaySyntAcc = String.Empty
                End If
                ' CalcDate is always taken from the current wage calculation date, so a value set
                ' by the caller is discarded.
                .CalcDate = BOS.Params.WgCalcDate
                BOS.BeginTrans()
                .Import(BOS, ImportMode.PreserveState)
                BOS.CommitTrans()
                ' Same counter rule as the other documents: the counter advances only when this
                ' import used its current value.
                If BOS.Params().PaymentFromAccountNumber.Trim().Equals(.DocumentNumber.Trim()) Then
                    BOS.Params().PaymentFromAccountNumber = .DocumentNumber.NextDocNum(13)
                End If
                mLastErrorMessage = ""
            End With
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
        Return True
    End Function

#End Region

#Region "–§–æ—Ä–º–∏—Ä–æ–≤–∞–Ω–∏–µ –ø–ª–∞—Ç–µ–∂–∞ –ø–æ –æ—Å—Ç–∞–ª—å–Ω—ã–º –Ω–∞—á–∏–Ω–∞—è —Å 2013"
    ''' <summary>
    ''' Returns an empty WGAffirmWages document that the caller fills and passes to
    ''' ImportAffirmWages.
    ''' </summary>
    Public Function CreateAffirmWages() As WGAffirmWages Implements IAccountantExcelConnector.CreateAffirmWages
        Return New WGAffirmWages()
    End Function

    ''' <summary>
    ''' Available only in HR mode. Apart from defaulting the document number, the document is
    ''' imported exactly as the caller built it.
    ''' </summary>
    Public Function ImportAffirmWages(AffirmWagesDoc As WGAffirmWages) As Boolean Implements IAccountantExcelConnector.ImportAffirmWages
        Try
            If Not isHR Then
                Throw New ASException(QuataVik.Accountant.BusinessObjects.Resources.Resources.HRErrorMessage)
            End If
            With AffirmWagesDoc
                If String.IsNullOrWhiteSpace(.DocumentNumber) Then
                    .DocumentNumber = BOS.Params.WGAffirmWagesDocNumber
                End If
                BOS.BeginTrans()
                .Import(BOS, ImportMode.PreserveState)
                BOS.CommitTrans()
                If BOS.Params().WGAffirmWagesDocNumber.Trim().Equals(.DocumentNumber.Trim()) Then
                    BOS.Params().WGAffirmWagesDocNumber = .DocumentNumber.NextDocNum(13)
                End If
                mLastErrorMessage = ""
            End With
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
        Return True
    End Function

#End Region

 #Region "–§–æ—Ä–º–∏—Ä–æ–≤–∞–Ω–∏–µ –ø–æ—Å—Ç—É–ø–ª–µ–Ω–∏—è –û–°"

    ''' <summary>
    ''' Returns an empty InvNum for the caller to fill before ImportInvNum.
    ''' </summary>
    Public Function CreateInvNum() As Exchange.InvNum Implements IAccountantExcelConnector.CreateInvNum
        Return New Exchange.InvNum
    End Function

    ''' <summary>
    ''' Returns an empty FAPPP_PurchasePutting object for the caller to fill.
    ''' </summary>
    Public Function CreatePPTInvNum() As Exchange.FAPPP_PurchasePutting Implements IAccountantExcelConnector.CreatePPTInvNum
        Return New Exchange.FAPPP_PurchasePutting
    End Function

    ''' <summary>
    ''' The only default applied is the partner account, taken from the FAPartnerAccPur parameter
    ''' when blank. This method does no document numbering.
    ''' </summary>
    Public Function ImportInvNum(InvNum As Exchange.InvNum) As Boolean Implements IAccountantExcelConnector.ImportInvNum
        Try
            With InvNum
                BOS.BeginTrans()

                If String.IsNullOrWhiteSpace(.PartnerAccount) Then
                    .PartnerAccount = BOS.Params().FAPartnerAccPur
                End If
                .Import(BOS, ImportMode.PreserveState)
                BOS.CommitTrans()
                mLastErrorMessage = ""
            End With
            Return True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function
    
#End Region

#Region "–§–æ—Ä–º–∏—Ä–æ–≤–∞–Ω–∏–µ –ù–∞–∫–ª–∞–¥–Ω–æ–π"
    ''' <summary>
    ''' Returns an empty MTInvoiceGE for the caller to fill before ImportMTInvoice.
    ''' </summary>
    Public Function CreateMTInvoice() As Exchange.MTInvoiceGE Implements IAccountantExcelConnector.CreateMTInvoice
        Return New Exchange.MTInvoiceGE
    End Function

    ''' <summary>
    ''' Fills an invoice from company parameters and the buyer's partner record, recomputes its VAT
    ''' and total from the lines, then imports it and advances the MTInvoiceNumber counter.
    ''' </summary>
    Public Function ImportMTInvoice(MTInvoiceDoc As Exchange.MTInvoiceGE) As Boolean Implements IAccountantExcelConnector.ImportMTInvoice
        Try
            With MTInvoiceDoc
                ' Unlike the other imports, this uses IsNullOrEmpty, so a number made only of
                ' spaces is kept rather than replaced by the counter.
                If String.IsNullOrEmpty(.DocumentNumber) Then
                    .DocumentNumber = BOS.Params.MTInvoiceNumber
                End If
                ' A blank currency becomes the national currency BOS.NCC at rate 1 and base 1, and
                ' NCC itself is also forced to 1 and 1. A foreign currency with a rate of 1 or
                ' less gets rate and base from GetExchangeRates for the document date, while a
                ' rate above 1 is trusted as supplied. For example, a foreign currency with rate 0
                ' or 1 is looked up, but with rate 2.7 it keeps 2.7 and its given base.
                If Not String.IsNullOrWhiteSpace(.CurrencyCode) Then
                    If .CurrencyCode = BOS.NCC Then
                        .CurrencyExchangeBase = 1
                        .CurrencyExchangeRate = 1
                    ElseIf .CurrencyExchangeRate <= 1 AndAlso .CurrencyCode <> BOS.NCC Then
                        Dim Rate As Decimal = 1, RateBase As Decimal = 1
                        BOS.CS().GetExchangeRates(.CurrencyCode, .DocumentDate, Rate, RateBase, Nothing)
                        .CurrencyExchangeRate = Rate
                        .CurrencyExchangeBase = RateBase
                    End If
                Else
                    .CurrencyCode = BOS.NCC
                    .CurrencyExchangeBase = 1
                    .CurrencyExchangeRate = 1
                End If
                ' Supplier name, legal address, tax code and the manager and chief-accountant
                ' details are always overwritten from company parameters. Only the business
                ' address and settlement account keep caller values when present.
                .SupplierName = BOS.CoreParams().CompanyName
                .SupplierLegalAddress = BOS.Params().CompanyAddress
                If String.IsNullOrWhiteSpace(.SupplierBusinessAddress) Then
                    .SupplierBusinessAddress = BOS.Params().CompanyBusAddr
                End If
                .SupplierTaxCode = BOS.Params().TaxCode
                If String.IsNullOrEmpty(.SupplierSettlementAccount) Then
                    .SupplierSettlementAccount = BOS.CS.GetDefaultSettlementAccount("")
                End If
                .SupplierManagerPost = BOS.Params().ManagerPost
                .SupplierManagerName = BOS.Params().ManagerName
                .SupplierChiefAccountantPost = BOS.Params().ChiefAccountantPost
                .SupplierChiefAccountantName = BOS.Params().ChiefAccountantName
                ' The buyer, prepayment and VAT accounts fall back to the sale debit, deposit and
                ' credit VAT parameters only when blank.
                If String.IsNullOrWhiteSpace(.BuyerSyntAccount) Then
                    .BuyerSyntAccount = BOS.Params().SaleDbAccount
                End If
                If String.IsNullOrWhiteSpace(.PrePaymentAccount) Then
                    .PrePaymentAccount = BOS.Params().GetDepositAcc()
                End If
                If String.IsNullOrWhiteSpace(.VATSyntAccount) Then
                    .VATSyntAccount = BOS.Params().CrVATAccount
                End If

                ' With a buyer code, the partner record is loaded, and its name, legal address,
                ' settlement account, tax code and officers overwrite the caller's values. The
                ' business address is filled only when blank.
                If Not String.IsNullOrWhiteSpace(.BuyerCode) Then
                    Dim PartnerRow = New QuataVik.Accountant.BusinessObjects.Partner(BOS, .BuyerCode, True)
                    .BuyerName = PartnerRow.Caption
                    .BuyerLegalAddress = PartnerRow.Address
                    If String.IsNullOrWhiteSpace(.BuyerBusinessAddress) Then
                        .BuyerBusinessAddress = PartnerRow.BusinessAddress
                    End If
                    .BuyerSettlementAccount = PartnerRow.DefaultSettlementAccount
                    .BuyerTaxCode = PartnerRow.TaxCode
                    .BuyerManagerPost = PartnerRow.ManagerPost
                    .BuyerManagerName = PartnerRow.ManagerFIO
                    .BuyerChiefAccountantPost = PartnerRow.ChiefaccPost
                    .BuyerChiefAccountantName = PartnerRow.ChiefaccFIO

                    ' The partner's contract number and date are used only when no contract number
                    ' was given. ContractDateDefined is set only when the partner actually has a
                    ' contract date.
                    If String.IsNullOrWhiteSpace(.ContractNumber) Then
                        .ContractNumber = PartnerRow.Contract
                        If PartnerRow.ContractDate IsNot Nothing Then
                            .ContractDateDefined = True
                            .ContractDateValue = PartnerRow.ContractDate
                        End If
                    End If
                End If
                ' Totals are reset so that the caller's figures are discarded and rebuilt from the
                ' lines.
                .AmountVAT = 0
                .TotalAmount = 0
                Dim StorDefined As Boolean = False
                Dim DocStorage As String = String.Empty
                ' Lines whose ItemType is not "1" lose their expense account and storage. The
                ' first type-"1" line supplies the document's storage.
                For Each Spec In .Specification
                    If Spec.ItemType <> CStr(1) Then
                        Spec.ExpenseSyntAccount = String.Empty
                    ElseIf Not StorDefined Then
                        DocStorage = Spec.Storage
                        StorDefined = True
                    End If
                    ' VAT is accumulated only for lines with the VAT flag and only when VATType is
                    ' "1" or "2". For any other type, AmountVAT stays 0.
                    If Spec.VAT Then
                        If .VATType = "1" OrElse .VATType = "2" Then
                            .AmountVAT += BOS.CS().CalcVATAmountByType(Spec.Amount, MTInvoiceDoc.VATType, 2)
                        End If
                    End If
                    .TotalAmount += Spec.Amount
                    Spec.Storage = If(Spec.ItemType = CStr(1), Spec.Storage, String.Empty)
                Next
                ' StorDefined is set inside the loop at the first type-1 line, whose storage is
                ' kept in DocStorage before any line is cleared.
                .Storage = If(StorDefined, DocStorage, String.Empty)
                ' For VATType "1" the rounded VAT is added to the total, and for "2" it is
                ' computed but not added. Two VAT lines of 100 and 50 give a TotalAmount of 150
                ' plus AmountVAT under "1", but exactly 150 under "2".
                If .VATType = "1" Then .TotalAmount += .AmountVAT.RoundAs(2)
                BOS.BeginTrans()
                .Import(BOS, ImportMode.PreserveState)
                BOS.CommitTrans()
                ' Advances MTInvoiceNumber only when this invoice used the counter's current
                ' value.
                If BOS.Params().MTInvoiceNumber.Trim().Equals(.DocumentNumber.Trim()) Then
                    BOS.Params().MTInvoiceNumber = .DocumentNumber.NextDocNum(13)
                End If
                mLastErrorMessage = ""
            End With
            Return True
        Catch ex As Exception
            BOS.RollBackTrans()
            mLastErrorMessage = ex.Message
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Applies the same NextDocNum(13) step that the import methods use to advance their counters,
    ''' so a caller can work out the number that follows a given one.
    ''' </summary>
    Public Function GetNextDocNum(DocNum As String) As String Implements IAccountantExcelConnector.GetNextDocNum
        Return DocNum.NextDocNum(13)
    End Function

#Region "–†–æ–∑–Ω–∏—á–Ω–∞—è –Ω–∞–∫–ª–∞–¥–Ω–∞—è"

    ''' <summary>
    ''' Returns an empty MTInvoiceRetailGE object for the caller to fill.
    ''' </summary>
    Public Function CreateMTInvoiceRetail() As Exchange.MTInvoiceRetailGE Implements IAccountantExcelConnector.CreateMTInvoiceRetail
        Return New Exchange.MTInvoiceRetailGE()
    End Function

#End Region

End Class
