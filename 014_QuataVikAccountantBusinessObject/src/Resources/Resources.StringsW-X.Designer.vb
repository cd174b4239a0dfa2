Option Strict On
Option Explicit On

Namespace Resources

    Partial Public Module Resources

        '''<summary>
        '''  Looks up a localized string similar to Этот вид расчета недоступен, т.к. в текущей штатной единице документации нет части &quot;{0}&quot;.
        '''</summary>
        Public ReadOnly Property WEntriesPartNotExist() As String
            Get
                Return ResourceManager.GetString("WEntriesPartNotExist", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Этот вид расчета недоступен, поскольку в текущей штатной единице документации нет части, обозначенной табельным номером &quot;{0}&quot;.
        '''</summary>
        Public ReadOnly Property WEntriesTabcodeNotExist() As String
            Get
                Return ResourceManager.GetString("WEntriesTabcodeNotExist", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Коды Д942 и Д943 у &quot;{0}&quot; не указаны или указаны не верно.
        '''</summary>
        Public ReadOnly Property Wg942and943CodesIsInvalid() As String
            Get
                Return ResourceManager.GetString("Wg942and943CodesIsInvalid", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Коды Д942 и Д943 у &quot;{0}&quot; дублируются.
        '''</summary>
        Public ReadOnly Property Wg942and943DoubleChecked() As String
            Get
                Return ResourceManager.GetString("Wg942and943DoubleChecked", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Все работники.
        '''</summary>
        Public ReadOnly Property WgAllEmployees() As String
            Get
                Return ResourceManager.GetString("WgAllEmployees", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Принять как действительный.
        '''</summary>
        Public ReadOnly Property WgAstBtn1() As String
            Get
                Return ResourceManager.GetString("WgAstBtn1", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to С использованием вознаграждения...
        '''</summary>
        Public ReadOnly Property WgAstBtn21() As String
            Get
                Return ResourceManager.GetString("WgAstBtn21", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Вознаграждение действительное.
        '''</summary>
        Public ReadOnly Property WgAstBtn22Itm1() As String
            Get
                Return ResourceManager.GetString("WgAstBtn22Itm1", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Вознаграждение года - исключено.
        '''</summary>
        Public ReadOnly Property WgAstBtn22Itm3() As String
            Get
                Return ResourceManager.GetString("WgAstBtn22Itm3", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Принять как исключенный.
        '''</summary>
        Public ReadOnly Property WgAstBtn41() As String
            Get
                Return ResourceManager.GetString("WgAstBtn41", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Выплаты - исключенные.
        '''</summary>
        Public ReadOnly Property WgAstBtn42Itm2() As String
            Get
                Return ResourceManager.GetString("WgAstBtn42Itm2", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Вознаграждение года - исключено.
        '''</summary>
        Public ReadOnly Property WgAstBtn42Itm3() As String
            Get
                Return ResourceManager.GetString("WgAstBtn42Itm3", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Расчет начислен.
        '''</summary>
        Public ReadOnly Property WgAstBtn6() As String
            Get
                Return ResourceManager.GetString("WgAstBtn6", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to WgAstStep1.
        '''</summary>
        Public ReadOnly Property WgAstStep1() As String
            Get
                Return ResourceManager.GetString("WgAstStep1", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to WgAstStep2.
        '''</summary>
        Public ReadOnly Property WgAstStep2() As String
            Get
                Return ResourceManager.GetString("WgAstStep2", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to WgAstStep3.
        '''</summary>
        Public ReadOnly Property WgAstStep3() As String
            Get
                Return ResourceManager.GetString("WgAstStep3", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to WgAstStep4.
        '''</summary>
        Public ReadOnly Property WgAstStep4() As String
            Get
                Return ResourceManager.GetString("WgAstStep4", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to WgAstStep5.
        '''</summary>
        Public ReadOnly Property WgAstStep5() As String
            Get
                Return ResourceManager.GetString("WgAstStep5", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to WgAstStep6.
        '''</summary>
        Public ReadOnly Property WgAstStep6() As String
            Get
                Return ResourceManager.GetString("WgAstStep6", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to {0} &quot;{1}&quot; не действительный.
        '''</summary>
        Public ReadOnly Property WgAstTitle() As String
            Get
                Return ResourceManager.GetString("WgAstTitle", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Средне-дневная зарплата.
        '''</summary>
        Public ReadOnly Property WgAverageByDay() As String
            Get
                Return ResourceManager.GetString("WgAverageByDay", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Средняя зарплата.
        '''</summary>
        Public ReadOnly Property WgAverageWages() As String
            Get
                Return ResourceManager.GetString("WgAverageWages", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Средний коэффициент выплат по больничному листу.
        '''</summary>
        Public ReadOnly Property WgAvgCoeffForWorkersCompensation() As String
            Get
                Return ResourceManager.GetString("WgAvgCoeffForWorkersCompensation", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WgBudgetMandatoryPercent() As String
            Get
                Return ResourceManager.GetString("WgBudgetMandatoryPercent", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WgBudgetMaxPayment() As String
            Get
                Return ResourceManager.GetString("WgBudgetMaxPayment", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to {0}.{1}.
        '''</summary>
        Public ReadOnly Property WGCalcMonthYear() As String
            Get
                Return ResourceManager.GetString("WGCalcMonthYear", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Расчитано.
        '''</summary>
        Public ReadOnly Property WgCalculatedBy() As String
            Get
                Return ResourceManager.GetString("WgCalculatedBy", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Доплата.
        '''</summary>
        Public ReadOnly Property WgDebt() As String
            Get
                Return ResourceManager.GetString("WgDebt", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Внимание! У работника ({0}) не указано обязательное поле – Отдел.
        '''</summary>
        Public ReadOnly Property WGDepIsMissing() As String
            Get
                Return ResourceManager.GetString("WGDepIsMissing", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Журнал &quot;Выплаты&quot;.
        '''</summary>
        Public ReadOnly Property WGDocumentsJournal() As String
            Get
                Return ResourceManager.GetString("WGDocumentsJournal", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to На дату:.
        '''</summary>
        Public ReadOnly Property WgEmplListAsOfDateCaption() As String
            Get
                Return ResourceManager.GetString("WgEmplListAsOfDateCaption", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to На дату:.
        '''</summary>
        Public ReadOnly Property WgEmplListAsOfDateLable() As String
            Get
                Return ResourceManager.GetString("WgEmplListAsOfDateLable", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Вид списка:.
        '''</summary>
        Public ReadOnly Property WgEmplListType() As String
            Get
                Return ResourceManager.GetString("WgEmplListType", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WgEmployerPercentReduce() As String
            Get
                Return ResourceManager.GetString("WgEmployerPercentReduce", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Табель.
        '''</summary>
        Public ReadOnly Property WgEntriesCaption() As String
            Get
                Return ResourceManager.GetString("WgEntriesCaption", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Исключение невозможно, т.к. имеются выплаты (ВнДата = {0})..
        '''</summary>
        Public ReadOnly Property WgExistPaymsCantDelete() As String
            Get
                Return ResourceManager.GetString("WgExistPaymsCantDelete", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Изменение невозможно, т.к. имеются выплаты в &quot;{0} г.&quot;..
        '''</summary>
        Public ReadOnly Property WgExistPaymsCantEdit() As String
            Get
                Return ResourceManager.GetString("WgExistPaymsCantEdit", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В &quot;{0}&quot; имеются сотрудники с созданными &quot;{2} {1}&quot;. Изменение &quot;{1}&quot;невозможно, т.к. имеются созданные &quot;Выплаты&quot;..
        '''</summary>
        Public ReadOnly Property WgFeesHoldsWithoutTabel() As String
            Get
                Return ResourceManager.GetString("WgFeesHoldsWithoutTabel", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Вид.
        '''</summary>
        Public ReadOnly Property WgFHType() As String
            Get
                Return ResourceManager.GetString("WgFHType", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Уволено.
        '''</summary>
        Public ReadOnly Property WgFiredEmployees() As String
            Get
                Return ResourceManager.GetString("WgFiredEmployees", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Из расчета.
        '''</summary>
        Public ReadOnly Property WgFromCalcSalary() As String
            Get
                Return ResourceManager.GetString("WgFromCalcSalary", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Причитается.
        '''</summary>
        Public ReadOnly Property WgGetting() As String
            Get
                Return ResourceManager.GetString("WgGetting", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Сумма начисленных сотруднику доходов.
        '''</summary>
        Public ReadOnly Property WgIncomeSumm() As String
            Get
                Return ResourceManager.GetString("WgIncomeSumm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Подоходный налог.
        '''</summary>
        Public ReadOnly Property WgIncomeTax() As String
            Get
                Return ResourceManager.GetString("WgIncomeTax", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Информация об удержанном с работников подоходном налоге (Форма №2).
        '''</summary>
        Public ReadOnly Property WgIncomeTaxReport() As String
            Get
                Return ResourceManager.GetString("WgIncomeTaxReport", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Вид дохода.
        '''</summary>
        Public ReadOnly Property WgIncomeType() As String
            Get
                Return ResourceManager.GetString("WgIncomeType", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Виды доходов.
        '''</summary>
        Public ReadOnly Property WgIncomeTypes() As String
            Get
                Return ResourceManager.GetString("WgIncomeTypes", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Данные для построения отчета &quot;Информация об удержанном с работников подоходном налоге&quot;.
        '''</summary>
        Public ReadOnly Property WgIncTax2013RepData() As String
            Get
                Return ResourceManager.GetString("WgIncTax2013RepData", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Подоходный налог сотрудника.
        '''</summary>
        Public ReadOnly Property WgIncTaxSumm() As String
            Get
                Return ResourceManager.GetString("WgIncTaxSumm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to На руки.
        '''</summary>
        Public ReadOnly Property WgInHand() As String
            Get
                Return ResourceManager.GetString("WgInHand", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Ввод первоначальных остатков.
        '''</summary>
        Public ReadOnly Property WgInitialDataInput() As String
            Get
                Return ResourceManager.GetString("WgInitialDataInput", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Остальной долг.
        '''</summary>
        Public ReadOnly Property WGInitialDebt() As String
            Get
                Return ResourceManager.GetString("WGInitialDebt", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Пособие сотрудника.
        '''</summary>
        Public ReadOnly Property WgInsBenefit() As String
            Get
                Return ResourceManager.GetString("WgInsBenefit", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Пособия сотрудника.
        '''</summary>
        Public ReadOnly Property WgInsBenefits() As String
            Get
                Return ResourceManager.GetString("WgInsBenefits", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Неверно указан год табеля. Табель за указанный год не формируется..
        '''</summary>
        Public ReadOnly Property WgInvalidTabelYear() As String
            Get
                Return ResourceManager.GetString("WgInvalidTabelYear", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to При обратном расчете необходимо учитывать пенсию.
        '''</summary>
        Public ReadOnly Property WGInversCalcWithPension() As String
            Get
                Return ResourceManager.GetString("WGInversCalcWithPension", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Сумма по расчету.
        '''</summary>
        Public ReadOnly Property WgListEntryCalcSumm() As String
            Get
                Return ResourceManager.GetString("WgListEntryCalcSumm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Пров. дни.
        '''</summary>
        Public ReadOnly Property WgListEntryDay() As String
            Get
                Return ResourceManager.GetString("WgListEntryDay", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Окончательная сумма.
        '''</summary>
        Public ReadOnly Property WgListEntryEndSumm() As String
            Get
                Return ResourceManager.GetString("WgListEntryEndSumm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Пров. часы.
        '''</summary>
        Public ReadOnly Property WgListEntryHour() As String
            Get
                Return ResourceManager.GetString("WgListEntryHour", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Начальная сумма.
        '''</summary>
        Public ReadOnly Property WgListEntryInitSumm() As String
            Get
                Return ResourceManager.GetString("WgListEntryInitSumm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Процент соц. страхования.
        '''</summary>
        Public ReadOnly Property WgMandatoryPercent() As String
            Get
                Return ResourceManager.GetString("WgMandatoryPercent", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Ни один расчет не проведен..
        '''</summary>
        Public ReadOnly Property WgNoCalcPayroll() As String
            Get
                Return ResourceManager.GetString("WgNoCalcPayroll", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Нет уволенных работников.
        '''</summary>
        Public ReadOnly Property WgNoFiredEmployees() As String
            Get
                Return ResourceManager.GetString("WgNoFiredEmployees", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Нет необходимой информации для формирования отчета.
        '''</summary>
        Public ReadOnly Property WgNoInform() As String
            Get
                Return ResourceManager.GetString("WgNoInform", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В списке денежных удержаний не найдено ни одного удержания с кодом &quot;{0}&quot;.
        '''</summary>
        Public ReadOnly Property WgNoSuchFeeHoldCode() As String
            Get
                Return ResourceManager.GetString("WgNoSuchFeeHoldCode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В текучке не найдено ни одного табеля с кодом &quot;{0}&quot;.
        '''</summary>
        Public ReadOnly Property WgNoSuchTabelsCode() As String
            Get
                Return ResourceManager.GetString("WgNoSuchTabelsCode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Утверждение зарплаты.
        '''</summary>
        Public ReadOnly Property WgOperAffirmWages() As String
            Get
                Return ResourceManager.GetString("WgOperAffirmWages", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Авторасчет удержаний.
        '''</summary>
        Public ReadOnly Property WgOperAutoFees() As String
            Get
                Return ResourceManager.GetString("WgOperAutoFees", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Расчет зарплаты.
        '''</summary>
        Public ReadOnly Property WgOperCalcSalary() As String
            Get
                Return ResourceManager.GetString("WgOperCalcSalary", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Расчет налоговых выплат.
        '''</summary>
        Public ReadOnly Property WgOperCalcTaxesByPayments() As String
            Get
                Return ResourceManager.GetString("WgOperCalcTaxesByPayments", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Постоянные удержания.
        '''</summary>
        Public ReadOnly Property WgOperConstFees() As String
            Get
                Return ResourceManager.GetString("WgOperConstFees", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Удаление расчета.
        '''</summary>
        Public ReadOnly Property WgOperDeleteCalc() As String
            Get
                Return ResourceManager.GetString("WgOperDeleteCalc", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Удаление выплат.
        '''</summary>
        Public ReadOnly Property WgOperDeletePaym() As String
            Get
                Return ResourceManager.GetString("WgOperDeletePaym", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Списки работников.
        '''</summary>
        Public ReadOnly Property WgOperEmployeeList() As String
            Get
                Return ResourceManager.GetString("WgOperEmployeeList", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Расчет пособий.
        '''</summary>
        Public ReadOnly Property WgOperInsBenefitCalc() As String
            Get
                Return ResourceManager.GetString("WgOperInsBenefitCalc", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Неверно указана дата операции..
        '''</summary>
        Public ReadOnly Property WGOperInvalidDate() As String
            Get
                Return ResourceManager.GetString("WGOperInvalidDate", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Выплаты.
        '''</summary>
        Public ReadOnly Property WgOperPayments() As String
            Get
                Return ResourceManager.GetString("WgOperPayments", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Выплаты из расчетного счета.
        '''</summary>
        Public ReadOnly Property WgOperPaymentsFromAcc() As String
            Get
                Return ResourceManager.GetString("WgOperPaymentsFromAcc", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Расчет отпускных.
        '''</summary>
        Public ReadOnly Property WgOperVacation() As String
            Get
                Return ResourceManager.GetString("WgOperVacation", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Выплаты на пенсию.
        '''</summary>
        Public ReadOnly Property WgOperVacCompensation() As String
            Get
                Return ResourceManager.GetString("WgOperVacCompensation", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Коэффициент выплаты средне-дневной зарплаты по отпускным.
        '''</summary>
        Public ReadOnly Property WgOptionAverageCoeff() As String
            Get
                Return ResourceManager.GetString("WgOptionAverageCoeff", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Количество месяцев формирования базы для выплаты отпускных.
        '''</summary>
        Public ReadOnly Property WgOptionVacationMonthQTY() As String
            Get
                Return ResourceManager.GetString("WgOptionVacationMonthQTY", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Выплачено.
        '''</summary>
        Public ReadOnly Property WgPayed() As String
            Get
                Return ResourceManager.GetString("WgPayed", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Неверно указана сумма в строке №{0}. Строка сохранена не будет..
        '''</summary>
        Public ReadOnly Property WGPayListAmountError() As String
            Get
                Return ResourceManager.GetString("WGPayListAmountError", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Неверно указан расчетный счет в строке №{0}. Строка сохранена не будет..
        '''</summary>
        Public ReadOnly Property WGPayListBankAccountError() As String
            Get
                Return ResourceManager.GetString("WGPayListBankAccountError", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Журнал &quot;Выплаты&quot;.
        '''</summary>
        Public ReadOnly Property WGPaymentsJournal() As String
            Get
                Return ResourceManager.GetString("WGPaymentsJournal", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Шахматка табеля.
        '''</summary>
        Public ReadOnly Property WgRepChess() As String
            Get
                Return ResourceManager.GetString("WgRepChess", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Итоги табеля за период.
        '''</summary>
        Public ReadOnly Property WgRepChessItogiInPeriod() As String
            Get
                Return ResourceManager.GetString("WgRepChessItogiInPeriod", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Список работников.
        '''</summary>
        Public ReadOnly Property WgRepEmployList() As String
            Get
                Return ResourceManager.GetString("WgRepEmployList", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Табель.
        '''</summary>
        Public ReadOnly Property WgRepEntries() As String
            Get
                Return ResourceManager.GetString("WgRepEntries", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Подетальный табель за период.
        '''</summary>
        Public ReadOnly Property WgRepEntriesInPeriod() As String
            Get
                Return ResourceManager.GetString("WgRepEntriesInPeriod", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Итоги табеля.
        '''</summary>
        Public ReadOnly Property WgRepItogi() As String
            Get
                Return ResourceManager.GetString("WgRepItogi", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Итоги табеля за период.
        '''</summary>
        Public ReadOnly Property WgRepItogiInPeriod() As String
            Get
                Return ResourceManager.GetString("WgRepItogiInPeriod", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Расчётно-платёжная ведомость.
        '''</summary>
        Public ReadOnly Property WgRepPayList() As String
            Get
                Return ResourceManager.GetString("WgRepPayList", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Доходы сотрудников за период.
        '''</summary>
        Public ReadOnly Property WgRepPeriodIncomes() As String
            Get
                Return ResourceManager.GetString("WgRepPeriodIncomes", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Расчётная ведомость.
        '''</summary>
        Public ReadOnly Property WgRepRList() As String
            Get
                Return ResourceManager.GetString("WgRepRList", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Расчётная ведомость за период.
        '''</summary>
        Public ReadOnly Property WgRepRListInPeriod() As String
            Get
                Return ResourceManager.GetString("WgRepRListInPeriod", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Коэффициент для расчета средне-дневной зарплаты по отпускным (К2).
        '''</summary>
        Public ReadOnly Property WgShortAverageCoeff() As String
            Get
                Return ResourceManager.GetString("WgShortAverageCoeff", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Отчисления на государственное социальное страхование и накопительный счет в Нацна государственное социальное страхование.
        '''</summary>
        Public ReadOnly Property WGSocTaxReport() As String
            Get
                Return ResourceManager.GetString("WGSocTaxReport", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Сумма отпусных начисленная в текущем месяце.
        '''</summary>
        Public ReadOnly Property WgSummVacationCurrMonth() As String
            Get
                Return ResourceManager.GetString("WgSummVacationCurrMonth", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Сумма отпусных начисленная в следующем месяце.
        '''</summary>
        Public ReadOnly Property WgSummVacationNextMonth() As String
            Get
                Return ResourceManager.GetString("WgSummVacationNextMonth", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Всего начислено.
        '''</summary>
        Public ReadOnly Property WgTotalFees() As String
            Get
                Return ResourceManager.GetString("WgTotalFees", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Всего удержано.
        '''</summary>
        Public ReadOnly Property WgTotalHolds() As String
            Get
                Return ResourceManager.GetString("WgTotalHolds", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WgTradeUnionEmplPercent() As String
            Get
                Return ResourceManager.GetString("WgTradeUnionEmplPercent", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Отпускные в текущем месяце.
        '''</summary>
        Public ReadOnly Property WgVacationCurrMonth() As String
            Get
                Return ResourceManager.GetString("WgVacationCurrMonth", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Отпускные в следующем месяце.
        '''</summary>
        Public ReadOnly Property WgVacationNextMonth() As String
            Get
                Return ResourceManager.GetString("WgVacationNextMonth", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Отпускные в последующих месяцах.
        '''</summary>
        Public ReadOnly Property WgVacationThirdMonth() As String
            Get
                Return ResourceManager.GetString("WgVacationThirdMonth", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Сумма отпускных на последующие месяцы начислена не в полном размере..
        '''</summary>
        Public ReadOnly Property WgVacThirdMonthSummValid() As String
            Get
                Return ResourceManager.GetString("WgVacThirdMonthSummValid", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to со-себеоптовой ценой с НДС в {0}.
        '''</summary>
        Public ReadOnly Property WholeSalePriceWithCurrency() As String
            Get
                Return ResourceManager.GetString("WholeSalePriceWithCurrency", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to со-себеоптовой ценой.
        '''</summary>
        Public ReadOnly Property WholeSalePriceWithNCC() As String
            Get
                Return ResourceManager.GetString("WholeSalePriceWithNCC", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Вдова.
        '''</summary>
        Public ReadOnly Property Widow() As String
            Get
                Return ResourceManager.GetString("Widow", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Жена.
        '''</summary>
        Public ReadOnly Property Wife() As String
            Get
                Return ResourceManager.GetString("Wife", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to По аналитике &quot;{0}&quot; есть остаток средств в &quot;{1}&quot;..
        '''</summary>
        Public ReadOnly Property WithAccAndAnalytic1ExistDraftTransaction() As String
            Get
                Return ResourceManager.GetString("WithAccAndAnalytic1ExistDraftTransaction", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to По аналитике &quot;{0}&quot; есть остаток средств в &quot;{1}&quot;..
        '''</summary>
        Public ReadOnly Property WithAccAndAnalytic1ExistTransaction() As String
            Get
                Return ResourceManager.GetString("WithAccAndAnalytic1ExistTransaction", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to По аналитике &quot;{0}&quot; есть остаток.
        '''</summary>
        Public ReadOnly Property WithAccAndAnalytic1RemExist() As String
            Get
                Return ResourceManager.GetString("WithAccAndAnalytic1RemExist", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to По аналитике &quot;{0}&quot; есть остаток средств в &quot;{1}&quot;..
        '''</summary>
        Public ReadOnly Property WithAccAndAnalytic2ExistDraftTransaction() As String
            Get
                Return ResourceManager.GetString("WithAccAndAnalytic2ExistDraftTransaction", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to По аналитике &quot;{0}&quot; есть остаток средств в &quot;{1}&quot;..
        '''</summary>
        Public ReadOnly Property WithAccAndAnalytic2ExistTransaction() As String
            Get
                Return ResourceManager.GetString("WithAccAndAnalytic2ExistTransaction", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to По аналитике &quot;{0}&quot; есть остаток.
        '''</summary>
        Public ReadOnly Property WithAccAndAnalytic2RemExist() As String
            Get
                Return ResourceManager.GetString("WithAccAndAnalytic2RemExist", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to По подразделению &quot;{0}&quot; есть остаток средств в &quot;{1}&quot;..
        '''</summary>
        Public ReadOnly Property WithAccAndPartExistDraftTransaction() As String
            Get
                Return ResourceManager.GetString("WithAccAndPartExistDraftTransaction", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to По подразделению &quot;{0}&quot; есть остаток средств в &quot;{1}&quot;..
        '''</summary>
        Public ReadOnly Property WithAccAndPartExistTransaction() As String
            Get
                Return ResourceManager.GetString("WithAccAndPartExistTransaction", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to По подразделению &quot;{0}&quot; есть остаток.
        '''</summary>
        Public ReadOnly Property WithAccAndPartRemExist() As String
            Get
                Return ResourceManager.GetString("WithAccAndPartRemExist", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В &quot;{0}&quot; по валюте &quot;{1}&quot; уже есть проведения по аналитике &quot;{2}&quot;.
        '''</summary>
        Public ReadOnly Property WithAccCurrAn1An2EntryExist() As String
            Get
                Return ResourceManager.GetString("WithAccCurrAn1An2EntryExist", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В &quot;{0}&quot; по валюте &quot;{1}&quot; уже есть проведения по аналитике &quot;{2}&quot;.
        '''</summary>
        Public ReadOnly Property WithAccCurrAn1EntryExist() As String
            Get
                Return ResourceManager.GetString("WithAccCurrAn1EntryExist", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В &quot;{0}&quot; по валюте &quot;{1}&quot; уже есть проведения по аналитике &quot;{2}&quot;.
        '''</summary>
        Public ReadOnly Property WithAccCurrAn2EntryExist() As String
            Get
                Return ResourceManager.GetString("WithAccCurrAn2EntryExist", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В &quot;{0}&quot; по валюте &quot;{1}&quot; уже есть проведения.
        '''</summary>
        Public ReadOnly Property WithAccCurrEntryExist() As String
            Get
                Return ResourceManager.GetString("WithAccCurrEntryExist", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В &quot;{0}&quot; по валюте &quot;{1}&quot; не существует остатка.
        '''</summary>
        Public ReadOnly Property WithAccCurrNotExistAccRest() As String
            Get
                Return ResourceManager.GetString("WithAccCurrNotExistAccRest", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В &quot;{0}&quot; по валюте &quot;{1}&quot; по подразделению &quot;{2}&quot; уже есть проведения по аналитике &quot;{3}&quot; и &quot;{4}&quot;.
        '''</summary>
        Public ReadOnly Property WithAccPartCurrAn1An2EntryExist() As String
            Get
                Return ResourceManager.GetString("WithAccPartCurrAn1An2EntryExist", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В &quot;{0}&quot; по валюте &quot;{1}&quot; по подразделению &quot;{2}&quot; и по аналитике &quot;{3}&quot; есть остаток и не равен 0.
        '''</summary>
        Public ReadOnly Property WithAccPartCurrAn1An2RemExist() As String
            Get
                Return ResourceManager.GetString("WithAccPartCurrAn1An2RemExist", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В &quot;{0}&quot; по валюте &quot;{1}&quot; по подразделению &quot;{2}&quot; уже есть проведения по аналитике &quot;{3}&quot;.
        '''</summary>
        Public ReadOnly Property WithAccPartCurrAn1EntryExist() As String
            Get
                Return ResourceManager.GetString("WithAccPartCurrAn1EntryExist", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В &quot;{0}&quot; по валюте &quot;{1}&quot; по подразделению &quot;{2}&quot; и по аналитике &quot;{3}&quot; есть остаток и не равен 0.
        '''</summary>
        Public ReadOnly Property WithAccPartCurrAn1RemExist() As String
            Get
                Return ResourceManager.GetString("WithAccPartCurrAn1RemExist", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В &quot;{0}&quot; по валюте &quot;{1}&quot; по подразделению &quot;{2}&quot; уже есть проведения по аналитике &quot;{3}&quot;.
        '''</summary>
        Public ReadOnly Property WithAccPartCurrAn2EntryExist() As String
            Get
                Return ResourceManager.GetString("WithAccPartCurrAn2EntryExist", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В &quot;{0}&quot; по валюте &quot;{1}&quot; по подразделению &quot;{2}&quot; и по аналитике &quot;{3}&quot; есть остаток и не равен 0.
        '''</summary>
        Public ReadOnly Property WithAccPartCurrAn2RemExist() As String
            Get
                Return ResourceManager.GetString("WithAccPartCurrAn2RemExist", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В &quot;{0}&quot; по валюте &quot;{1}&quot; по подразделению &quot;{2}&quot; уже есть проведения.
        '''</summary>
        Public ReadOnly Property WithAccPartCurrEntryExist() As String
            Get
                Return ResourceManager.GetString("WithAccPartCurrEntryExist", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В &quot;{0}&quot; по валюте &quot;{1}&quot; по подразделению &quot;{2}&quot; не существует остатка.
        '''</summary>
        Public ReadOnly Property WithAccPartCurrNotExistAccRest() As String
            Get
                Return ResourceManager.GetString("WithAccPartCurrNotExistAccRest", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В &quot;{0}&quot; по валюте &quot;{1}&quot; по подразделению &quot;{2}&quot; есть остаток и не равен 0.
        '''</summary>
        Public ReadOnly Property WithAccPartCurrRemExist() As String
            Get
                Return ResourceManager.GetString("WithAccPartCurrRemExist", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Вобщем с НДС, без НДС.
        '''</summary>
        Public ReadOnly Property WithCurr() As String
            Get
                Return ResourceManager.GetString("WithCurr", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Подкоммисия на ввоз с посредником.
        '''</summary>
        Public ReadOnly Property WithMediator() As String
            Get
                Return ResourceManager.GetString("WithMediator", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to При авторасчете удержаний необходимо выбрать &quot;Удержание&quot;. &quot;Удержание&quot; в текущей штатной единице документации не описано..
        '''</summary>
        Public ReadOnly Property WOperAutoFeesProcNoFH() As String
            Get
                Return ResourceManager.GetString("WOperAutoFeesProcNoFH", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to При авторасчете удержаний необходимо выбрать либо &quot;Сумма&quot;, либо &quot;Процент&quot;..
        '''</summary>
        Public ReadOnly Property WOperAutoFeesSumOrProc() As String
            Get
                Return ResourceManager.GetString("WOperAutoFeesSumOrProc", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Расчет подоходного налога по выплатам с указанным видом дохода не проведен за период с {0} по {1}. Расчет зарплаты не проводится..
        '''</summary>
        Public ReadOnly Property WOperCalcIncTaxByPayDoneForNN() As String
            Get
                Return ResourceManager.GetString("WOperCalcIncTaxByPayDoneForNN", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Расчет зарплаты за период с {0} по {1} проведен. Расчет зарплаты не проводится..
        '''</summary>
        Public ReadOnly Property WOperCalcSalaryDoneForNN() As String
            Get
                Return ResourceManager.GetString("WOperCalcSalaryDoneForNN", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to По одному из табельных номеров расчет зарплаты не проведен. Расчет зарплаты не проводится..
        '''</summary>
        Public ReadOnly Property WOperCalcSalaryNotDone() As String
            Get
                Return ResourceManager.GetString("WOperCalcSalaryNotDone", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Дата начисленного расчета не должна быть ранее последнего по табелю..
        '''</summary>
        Public ReadOnly Property WOperDateMustBeGrateCalcDate() As String
            Get
                Return ResourceManager.GetString("WOperDateMustBeGrateCalcDate", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Удаление расчета невозможно. Другие операции проведены по &quot;ВнДатам&quot; внутри дат удаляемого расчета..
        '''</summary>
        Public ReadOnly Property WOperDeleteCalcDoneForNN() As String
            Get
                Return ResourceManager.GetString("WOperDeleteCalcDoneForNN", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Расчет не проведен для увольняемого работника. Проведение операции не возможно..
        '''</summary>
        Public ReadOnly Property WOperDeleteCalcNotDone() As String
            Get
                Return ResourceManager.GetString("WOperDeleteCalcNotDone", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Удаление выплат не возможно. Другие операции проведены по &quot;Внутренним датам&quot; внутри дат удаляемых выплат..
        '''</summary>
        Public ReadOnly Property WOperDeletePaymDoneForNN() As String
            Get
                Return ResourceManager.GetString("WOperDeletePaymDoneForNN", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property WOperDeletePaymNotDone() As String
            Get
                Return ResourceManager.GetString("WOperDeletePaymNotDone", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to В указанной дате еще не был проведен расчет подоходного налога по выплатам с видом дохода &quot;{2}&quot; за период с &quot;{0}&quot; по &quot;{1}&quot;..
        '''</summary>
        Public ReadOnly Property WOperNoCalcIncTaxByPay() As String
            Get
                Return ResourceManager.GetString("WOperNoCalcIncTaxByPay", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Список приказов.
        '''</summary>
        Public ReadOnly Property WOrdersList() As String
            Get
                Return ResourceManager.GetString("WOrdersList", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Рабочие дни.
        '''</summary>
        Public ReadOnly Property WorkingDays() As String
            Get
                Return ResourceManager.GetString("WorkingDays", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Списание расходов будущих периодов и НМА.
        '''</summary>
        Public ReadOnly Property WriteOffTaxInvoicesJournal() As String
            Get
                Return ResourceManager.GetString("WriteOffTaxInvoicesJournal", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Сумма списаний.
        '''</summary>
        Public ReadOnly Property WrittenOffDepSum() As String
            Get
                Return ResourceManager.GetString("WrittenOffDepSum", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Указанный Вид расчета не подходит для этой штатной единицы документации..
        '''</summary>
        Public ReadOnly Property WrongComplectPart() As String
            Get
                Return ResourceManager.GetString("WrongComplectPart", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Внутренняя ошибка. Заполнен вид платежа не из приходного документа и не из счета покупателя..
        '''</summary>
        Public ReadOnly Property WrongPaymentType() As String
            Get
                Return ResourceManager.GetString("WrongPaymentType", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Удаляется операция для всех работников.
        '''</summary>
        Public ReadOnly Property WThisOperForAllEmployees() As String
            Get
                Return ResourceManager.GetString("WThisOperForAllEmployees", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Не указано имя сервера MS Excel.
        '''</summary>
        Public ReadOnly Property XlEmptyServerName() As String
            Get
                Return ResourceManager.GetString("XlEmptyServerName", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
