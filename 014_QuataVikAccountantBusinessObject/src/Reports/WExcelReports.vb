' Builds per-employee figures for payroll tax reports, benefit tables and pay lists, mostly by
' reading entry rows from WENTRIES over the connection held in mBOS. The income-tax and social-tax
' builders come in two forms. The range-wide form sums every entry in the dates into one row and
' returns True when the type 1 and listed-code sums differ from the type 9 and 2 sums. The
' Payments form finds the fDATE values of 971 entries and asks a private per-month builder for
' each month; that builder throws on the same mismatch and can replace its sums with grouped
' 971/951 totals. The querying methods each open their own command and dispose every reader before
' the next command runs on the shared connection.
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Registers
Imports QuataVik.Accountant.BusinessObjects.Engines
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Documents
Imports QuataVik.Accountant.BusinessObjects.Journals

Namespace Reports

    ''' <summary>
    ''' Besides the nested row classes, the only state is mBOS, so one instance can serve repeated
    ''' calls; every method fills or returns fresh row objects, or appends to a list the caller
    ''' supplies.
    ''' </summary>
    Public Class WExcelReports

        ''' <summary>
        ''' Holder for one employee's tax-table values; strings start empty and amounts start at
        ''' zero, so a row that is created but never filled reads as blank rather than Nothing.
        ''' </summary>
        Public Class TaxTableRow
            Public FullName As String = ""
            Public SocCardNum As String = ""
            Public SalaryBaseIncome As Decimal = 0
            Public CivilContractIncome As Decimal = 0
            Public OtherIncome As Decimal = 0
            Public ReducedSumm As Decimal = 0
            Public BenefitsByEmployer As Decimal = 0
            Public BenefitsByState As Decimal = 0
            Public IncomeTax As Decimal = 0
            Public MandPens As Decimal = 0
            Public CivilContractMandPens As Decimal = 0
            Public ParticipationType As String = ""
            Public ActualWorkedHours As Decimal = 0
        End Class

        ''' <summary>
        ''' Income-tax row for one employee, split into salary-base, civil-contract and other
        ''' income. WgIncomeTaxRepRowGE fills the Total, WithTax and TotalTax fields;
        ''' IncTaxReportRowForOneMonth fills Total, WithTax, WithSocTax, IncTax, SocTax and
        ''' PartialPay.
        ''' </summary>
        Public Class GEEmployeeIncomeTaxTableRow
            Public SalaryBaseIncomeTotal As Decimal = 0
            Public SalaryBaseIncomeWithTax As Decimal = 0
            Public SalaryBaseIncomeWithSocTax As Decimal = 0
            Public CivilContractIncomeTotal As Decimal = 0
            Public CivilContractIncomeWithTax As Decimal = 0
            Public CivilContractIncomeWithSocTax As Decimal = 0
            Public OtherIncomeTotal As Decimal = 0
            Public OtherIncomeWithTax As Decimal = 0
            Public OtherIncomeWithSocTax As Decimal = 0
            Public IncTax As Decimal = 0
            Public SocTax As Decimal = 0
            ''' <summary>
            ''' Set True only by IncTaxReportRowForOneMonth, and only when its grouped 971/951 check
            ''' switched the row to those grouped sums.
            ''' </summary>
            Public PartialPay As Boolean = False
            Public SalaryBaseIncomeTotalTax As Decimal = 0
            Public CivilContractIncomeTotalTax As Decimal = 0
            Public OtherIncomeTotalTax As Decimal = 0
        End Class

        ''' <summary>
        ''' Social-tax row; WgSocailTaxRepRowGE and SocTaxReportRowForOneMonth set only IncomeTotal
        ''' and SocTax, so RowNum and isVoluntarily keep their defaults unless a caller assigns
        ''' them.
        ''' </summary>
        Public Class GEEmployeeSocTaxTableRow
            Public RowNum As Integer
            Public IncomeTotal As Decimal = 0
            Public SocTax As Decimal = 0
            Public isVoluntarily As Boolean = False
        End Class

        ''' <summary>
        ''' Report line keyed by EmplID; IncomeType is the only field without an initializer, so it
        ''' is Nothing until assigned, while the other strings start empty.
        ''' </summary>
        Public Class GEIncomeTaxReportRow
            Public EmplID As Integer
            Public FullName As String = ""
            Public SocCardNum As String = ""
            Public Address As String = ""
            Public Country As String = ""
            Public IncomeType As String
            Public TotalIncome As Decimal = 0
            Public IncomeWithTax As Decimal = 0
            Public IncomeWithoutTax As Decimal = 0
            Public IncomeTax As Decimal = 0
            Public SocTax As Decimal = 0
        End Class

        ''' <summary>
        ''' Social-tax report line with its own RowNum and EmplID; amounts start at zero.
        ''' </summary>
        Public Class GESocialTaxReportRow
            Public RowNum As Integer
            Public EmplID As Integer
            Public FullName As String = ""
            Public SocCardNum As String = ""
            Public TotalIncome As Decimal = 0
            Public SocTax As Decimal = 0
        End Class

        ''' <summary>
        ''' One benefit line built by FillBenefitTable for one operation and one benefit code; the
        ''' employer and state parts are kept separate and combined only through Summ.
        ''' </summary>
        Public Class BenefitTableRow
            Public SocCardNum As String = ""
            Public Code As String = ""
            Public StartDate As Date
            Public EndDate As Date
            Public BenefitsByEmployer As Decimal = 0
            Public BenefitsByState As Decimal = 0
            ''' <summary>
            ''' Computed on every read, so it always agrees with the two parts; for example, 300 by
            ''' employer and 700 by state give 1000.
            ''' </summary>
            Public ReadOnly Property Summ As Decimal
                Get
                    Return BenefitsByEmployer + BenefitsByState
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Pay-list line built by GetPayListRowsFrom951 or GetPayListRowsFromDoc; those methods
        ''' number rows in the order they add them, and only the document variant sets Passport.
        ''' </summary>
        Public Class WPayListRow
            Public RowNumber As Integer
            Public EmployeeCode As String
            Public EmployeeName As String
            Public SocCardNum As String = ""
            Public Passport As String = ""
            Public SettlAccount As String
            Public GrossSumm As Decimal
            Public NetSumm As Decimal
            ''' <summary>
            ''' Set by GetPayListRowsFrom951 when gross minus SumPays does not equal the 951 credit,
            ''' or when the credit is zero or less; the document variant leaves it False.
            ''' </summary>
            Public Asterisk As Boolean = False
        End Class

        ''' <summary>
        ''' Used by every method for its connection, parameters, caches and CS; no method here opens
        ''' or closes the connection, so it has to be open before any query runs, or ExecuteReader
        ''' throws.
        ''' </summary>
        Dim mBOS As BusinessObjectsServer

        ''' <summary>
        ''' Only stores the server; nothing is read until a method is called.
        ''' </summary>
        Public Sub New(BOS As BusinessObjectsServer)
            mBOS = BOS
        End Sub

        ''' <summary>
        ''' Заполнение строки  1DSN для заданного сотрудника, взятого из накопительной. 
        ''' Если есть ошибка, возвращает True, и тогда нужно искать неучтённые удержания.
        ''' </summary>
        ''' <param name="EmplID">Employee ID.</param>
        ''' <param name="DateBegin">Start Date.</param>
        ''' <param name="DateEnd">End Date.</param>
        ''' <param name="EmplTaxTableRow">Строка 1DSN.</param>
        Public Function WgIncomeTaxRepRowGE(EmplID As Integer, DateBegin As Date, DateEnd As Date,
                                            ByRef EmplTaxTableRow As GEEmployeeIncomeTaxTableRow) As Boolean
            ' Some ordinals carry names of other columns: SocSecurityCode points at fINCTAXSUMM
            ' and MandNalogAdjustSum at fSUMM. The code below uses them only by position.
            Dim isNativefieldOrdinal As Integer, SocSecurityCode As Integer, MandNalogAdjustSum As Integer
            Dim SummFieldOrdinal As Integer, IncomeTaxFieldOrdinal As Integer, IncomeTypeFieldOrdinal As Integer
            Dim EmplIncomeTaxFieldOrdinal As Integer, ReducedIncomeFieldOrdinal As Integer
            Dim FeeholdFieldOrdinal As Integer, CalcDueFieldOrdinal As Integer, EmplEmployeeSocialFieldOrdinal As Integer, EmplEmployerSocialFieldOrdinal As Integer
            ' The two balance sums. The range counts as balanced, and the method returns False,
            ' only when they end equal.
            Dim IncludeSumm As Decimal = 0, OutcludeSumm As Decimal = 0

            ' The ByRef row is replaced with a fresh zeroed instance before the query, so the
            ' caller's earlier values are discarded even when no entries exist.
            EmplTaxTableRow = New GEEmployeeIncomeTaxTableRow
            Using Cmd As New SqlClient.SqlCommand

                Cmd.Connection = mBOS.Connection
                ' Takes every entry of the employee whose fDATE falls in the range, BETWEEN
                ' including both ends, leaving out codes 948 and 987. The ORDER BY does not change
                ' the result because every figure below is an order-independent sum.
                Cmd.CommandText = "SELECT fFHTYPE, fFEEHOLD, fSUMMR, fSUMM, fINCTAXSUMM , " &
                                  "fFHCALCDUE, fFHINCOMETAX, fEMPLINCOMETAX, fFHREDUCEDINCOME, fFHINCOMETYPE " &
                                  "FROM WENTRIES WHERE fDATE BETWEEN @DateBegin AND @DateEnd  " &
                                  " AND fEMPLID = @EmplID AND fFEEHOLD <> '948' AND fFEEHOLD <> '987' " &
                                  "ORDER BY fDATE, fFHTYPE, fFEEHOLD "

                With Cmd.Parameters
                    .Add("@EmplID", SqlDbType.Int).Value = EmplID
                    ' SmallDateTime keeps minute precision, so any seconds in the dates are
                    ' rounded by the server before the comparison.
                    .Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
                    .Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd
                End With
                Using Rdr As SqlClient.SqlDataReader = Cmd.ExecuteReader
                    With Rdr
                        ' Ordinals are resolved once before the loop, so each row is read by
                        ' position.
                        isNativefieldOrdinal = .GetOrdinal("fFHTYPE")
                        FeeholdFieldOrdinal = .GetOrdinal("fFEEHOLD")
                        CalcDueFieldOrdinal = .GetOrdinal("fFHCALCDUE")
                        IncomeTaxFieldOrdinal = .GetOrdinal("fFHINCOMETAX")
                        EmplIncomeTaxFieldOrdinal = .GetOrdinal("fEMPLINCOMETAX")
                        ReducedIncomeFieldOrdinal = .GetOrdinal("fFHREDUCEDINCOME")
                        IncomeTypeFieldOrdinal = .GetOrdinal("fFHINCOMETYPE")
                        SummFieldOrdinal = .GetOrdinal("fSUMMR")
                        MandNalogAdjustSum = .GetOrdinal("fSUMM")
                        SocSecurityCode = .GetOrdinal("fINCTAXSUMM")
                        ' With no rows both balance sums stay zero, the loop is skipped and the
                        ' method falls through to return False with an all-zero row.
                        If .HasRows Then
                            While .Read
                                ' Balance check: type 1 rows and rows with the listed codes add to
                                ' IncludeSumm, and type 9 or 2 rows add to OutcludeSumm. A row
                                ' that matches the first test never reaches the second, so a type
                                ' 9 row with a listed code counts as included. Example: a type 1
                                ' row of 1000 against type 9 and type 2 rows of 150 and 850 gives
                                ' 1000 on both sides.
                                If (.GetString(isNativefieldOrdinal) = "1") OrElse
                                   (.GetString(FeeholdFieldOrdinal).Inlist("920", "921", "922", "924", "941", "942", "943", "944", "945", "946", "947")) Then
                                    ' Rows flagged fFHCALCDUE stay out of both balance sums, but
                                    ' they can still fall into an income bucket below, because the
                                    ' classification does not test that flag.
                                    If Not .GetBoolean(CalcDueFieldOrdinal) Then
                                        IncludeSumm = IncludeSumm + .GetDecimal(SummFieldOrdinal)
                                    End If
                                ElseIf (.GetString(isNativefieldOrdinal) = "9") OrElse (.GetString(isNativefieldOrdinal) = "2") Then
                                    If Not .GetBoolean(CalcDueFieldOrdinal) Then
                                        OutcludeSumm = OutcludeSumm + .GetDecimal(SummFieldOrdinal)
                                    End If
                                End If

                                ' Classification runs separately from the balance check. Type 1
                                ' rows and codes 941 and 945 are split by fFHINCOMETYPE: 1 is
                                ' salary base, 2 civil contract, 3 other. Rows flagged
                                ' fFHREDUCEDINCOME go into no bucket, and any other income-type
                                ' value matches no Case and adds nothing.
                                If (.GetString(isNativefieldOrdinal) = "1") OrElse
                                    (.GetString(FeeholdFieldOrdinal) = "941") OrElse (.GetString(FeeholdFieldOrdinal) = "945") Then
                                    If Not .GetBoolean(ReducedIncomeFieldOrdinal) Then
                                        Select Case .GetString(IncomeTypeFieldOrdinal)
                                            Case "1"
                                                ' Total takes the row's fSUMMR and TotalTax its
                                                ' fINCTAXSUMM. WithTax also takes fSUMMR, but only
                                                ' when the line flag fFHINCOMETAX and the employee
                                                ' flag fEMPLINCOMETAX are both set.
                                                EmplTaxTableRow.SalaryBaseIncomeTotal += .GetDecimal(SummFieldOrdinal)
                                                EmplTaxTableRow.SalaryBaseIncomeTotalTax += .GetDecimal(SocSecurityCode)
                                                If (.GetBoolean(IncomeTaxFieldOrdinal) = True) AndAlso (.GetBoolean(EmplIncomeTaxFieldOrdinal) = True) Then
                                                    EmplTaxTableRow.SalaryBaseIncomeWithTax += .GetDecimal(SummFieldOrdinal)
                                                End If

                                            Case "2"
                                                EmplTaxTableRow.CivilContractIncomeTotal += .GetDecimal(SummFieldOrdinal)
                                                EmplTaxTableRow.CivilContractIncomeTotalTax += .GetDecimal(SocSecurityCode)
                                                If (.GetBoolean(IncomeTaxFieldOrdinal) = True) AndAlso (.GetBoolean(EmplIncomeTaxFieldOrdinal) = True) Then
                                                    EmplTaxTableRow.CivilContractIncomeWithTax += .GetDecimal(SummFieldOrdinal)
                                                End If

                                            Case "3"
                                                EmplTaxTableRow.OtherIncomeTotal += .GetDecimal(SummFieldOrdinal)
                                                EmplTaxTableRow.OtherIncomeTotalTax += .GetDecimal(SocSecurityCode)
                                                If (.GetBoolean(IncomeTaxFieldOrdinal) = True) AndAlso (.GetBoolean(EmplIncomeTaxFieldOrdinal) = True) Then
                                                    EmplTaxTableRow.OtherIncomeWithTax += .GetDecimal(SummFieldOrdinal)
                                                End If
                                        End Select
                                    End If
                                ' Codes 943, 944, 946 and 947 are reached only by rows that are
                                ' not type 1. They always go to salary base, with no
                                ' reduced-income or income-type test. A non-type-1 row with code
                                ' 942 counts in the balance but lands in no income bucket.
                                ElseIf .GetString(FeeholdFieldOrdinal) = "943" Then
                                    EmplTaxTableRow.SalaryBaseIncomeTotal += .GetDecimal(SummFieldOrdinal)
                                    EmplTaxTableRow.SalaryBaseIncomeTotalTax += .GetDecimal(SocSecurityCode)
                                    If (.GetBoolean(IncomeTaxFieldOrdinal) = True) AndAlso (.GetBoolean(EmplIncomeTaxFieldOrdinal) = True) Then
                                        EmplTaxTableRow.SalaryBaseIncomeWithTax += .GetDecimal(SummFieldOrdinal)
                                    End If
                                ElseIf .GetString(FeeholdFieldOrdinal) = "944" Then
                                    EmplTaxTableRow.SalaryBaseIncomeTotal += .GetDecimal(SummFieldOrdinal)
                                    EmplTaxTableRow.SalaryBaseIncomeTotalTax += .GetDecimal(SocSecurityCode)
                                    If (.GetBoolean(IncomeTaxFieldOrdinal) = True) AndAlso (.GetBoolean(EmplIncomeTaxFieldOrdinal) = True) Then
                                        EmplTaxTableRow.SalaryBaseIncomeWithTax += .GetDecimal(SummFieldOrdinal)
                                    End If
                                ' Codes 920, 921, 922 and 924 go to other income, with the same
                                ' WithTax flag rule.
                                ElseIf .GetString(FeeholdFieldOrdinal).Inlist("920", "921", "922", "924") Then
                                    EmplTaxTableRow.OtherIncomeTotal += .GetDecimal(SummFieldOrdinal)
                                    EmplTaxTableRow.OtherIncomeTotalTax += .GetDecimal(SocSecurityCode)
                                    If (.GetBoolean(IncomeTaxFieldOrdinal) = True) AndAlso (.GetBoolean(EmplIncomeTaxFieldOrdinal) = True) Then
                                        EmplTaxTableRow.OtherIncomeWithTax += .GetDecimal(SummFieldOrdinal)
                                    End If
                                ElseIf (.GetString(FeeholdFieldOrdinal) = "946") OrElse (.GetString(FeeholdFieldOrdinal) = "947") Then
                                    EmplTaxTableRow.SalaryBaseIncomeTotal += .GetDecimal(SummFieldOrdinal)
                                    EmplTaxTableRow.SalaryBaseIncomeTotalTax += .GetDecimal(SocSecurityCode)
                                    If (.GetBoolean(IncomeTaxFieldOrdinal) = True) AndAlso (.GetBoolean(EmplIncomeTaxFieldOrdinal) = True) Then
                                        EmplTaxTableRow.SalaryBaseIncomeWithTax += .GetDecimal(SummFieldOrdinal)
                                    End If
                                End If
                            End While

                            ' A mismatch is signalled by returning True while the row keeps its
                            ' sums, so the caller gets the figures and the warning together.
                            ' Example: 1000 on the include side against only 150 deducted returns
                            ' True.
                            If IncludeSumm <> OutcludeSumm Then
                                Return True
                            End If
                        End If
                    End With
                End Using
            End Using
            ' Reached when the sums match, or when the range had no entries.
            Return False
        End Function

        ''' <summary>
        ''' Appends to the caller's list, which must already exist because it is only added to. One
        ''' month row is added for each distinct fDATE of the employee's 971 entries whose fFACTDATE
        ''' lies in the range, in fDATE order.
        ''' </summary>
        Public Sub WgIncomeTaxRepRowGEPayments(EmplID As Integer, DateBegin As Date, DateEnd As Date,
                                               ByRef EmplTaxTableRowsList As List(Of GEEmployeeIncomeTaxTableRow))
            Dim fPaymentDateOrdinal As Integer
            Dim PaymentDates As New List(Of Date)
            Dim WMonthRow As New GEEmployeeIncomeTaxTableRow
            Dim MonthBegin As Date, MonthEnd As Date

            Using Cmd As New SqlClient.SqlCommand()
                Cmd.Connection = mBOS.Connection
                ' Entries are selected by fFACTDATE but reported by fDATE, so a 971 entry dated
                ' inside the range can bring in the month of an fDATE that lies outside it.
                Cmd.CommandText = " SELECT DISTINCT fDATE " &
                                  " FROM WENTRIES " &
                                  " WHERE fEMPLID = @EmplID " &
                                  "AND fFACTDATE BETWEEN @DateBegin AND @DateEnd " &
                                  "       AND fFEEHOLD = '971'" &
                                  "ORDER BY fDATE "
                With Cmd.Parameters
                    .Add("@EmplID", SqlDbType.Int).Value = EmplID
                    .Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
                    .Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd
                End With

                ' All dates are read and the reader is disposed before any per-month call. Those
                ' calls run new commands on the same connection, and SqlClient allows only one
                ' open reader per connection unless multiple active result sets are enabled.
                Using rdr As SqlClient.SqlDataReader = Cmd.ExecuteReader
                    With rdr
                        fPaymentDateOrdinal = .GetOrdinal("fDATE")

                        While .Read
                            PaymentDates.Add(.GetDateTime(fPaymentDateOrdinal))
                        End While
                    End With
                End Using

                ' Each distinct fDATE value gives its own row, so two different fDATE values in
                ' one calendar month produce two rows for that month.
                For Each PaymentDate As Date In PaymentDates
                    MonthBegin = DateSerial(Year(PaymentDate), Month(PaymentDate), 1)
                    ' The last day of the month is day 1 of the next month minus one day. For
                    ' December, Month + 1 is 13, which DateSerial rolls into January of the next
                    ' year, so the result is December 31.
                    MonthEnd = DateAdd("d", -1, DateSerial(Year(PaymentDate), Month(PaymentDate) + 1, 1))

                    ' The whole report's DateEnd is passed as RepDateEnd so the month builder can
                    ' compare fFACTDATE months with the report's closing month. An exception from
                    ' it stops the loop, and the months already added stay in the list.
                    WMonthRow = IncTaxReportRowForOneMonth(EmplID, MonthBegin, MonthEnd, DateEnd)
                    EmplTaxTableRowsList.Add(WMonthRow)
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Builds one calendar month's income-tax row in three steps. First it sums the month's
        ''' entries much as WgIncomeTaxRepRowGE does, also recording code 911 as IncTax, code 907 as
        ''' SocTax, and the social-tax shares. It then throws if the balance sums differ. Finally it
        ''' calls WGEngine, reads grouped 971/951 totals, and if a positive 951 group or an
        ''' off-month 971 group exists, replaces IncTax and one income category with the grouped
        ''' sums.
        ''' </summary>
        Private Function IncTaxReportRowForOneMonth(EmplID As Integer, DateBegin As Date, DateEnd As Date, RepDateEnd As Date) As GEEmployeeIncomeTaxTableRow
            Dim IsNativefieldOrdinal As Integer, SocSecurityCode As Integer, MandNalogAdjustSum As Integer
            Dim SummFieldOrdinal As Integer, IncomeTaxFieldOrdinal As Integer, IncomeTypeFieldOrdinal As Integer
            Dim EmplIncomeTaxFieldOrdinal As Integer, ReducedIncomeFieldOrdinal As Integer, SumSocFeeFieldOrdinal As Integer, SocAddedFieldOrdinal As Integer
            Dim FeeholdFieldOrdinal As Integer, CalcDueFieldOrdinal As Integer, EmplEmployeeSocialFieldOrdinal As Integer, EmplEmployerSocialFieldOrdinal As Integer
            Dim fPaymentDateOrdinal As Integer
            Dim IncludeSumm As Decimal = 0, OutcludeSumm As Decimal = 0

            Dim WMonthRow As New GEEmployeeIncomeTaxTableRow
            Dim WgE As New WGEngine(mBOS)
            ' Becomes True when a grouped 951 sum is positive or a 971 group's fFACTDATE month
            ' differs from RepDateEnd's month; it decides whether the row is rebuilt from the
            ' grouped figures.
            Dim ToAdd951 As Boolean = False
            ' Both start at zero and collect INCTAXSUMM and SUMMSTAMPFEE only from the groups that
            ' did not raise ToAdd951.
            Dim IncomeTax As Decimal, SocBall As Decimal

            Using Cmd As New SqlClient.SqlCommand
                With Cmd
                    .Connection = mBOS.Connection
                    ' Same row selection as WgIncomeTaxRepRowGE, plus the line and employee
                    ' social-tax flags; fSUMM and fFHREDUCEDINCOME are not selected here.
                    .CommandText = "SELECT fFHTYPE, fFEEHOLD, fSUMMR, fINCTAXSUMM, fEMPLEMPLOYEESOCIAL , " &
                                   "fEMPLEMPLOYERSOCIAL, fFHEMPLOYEESOCIAL, fFHEMPLOYERSOCIAL , " &
                                   "fFHCALCDUE, fFHINCOMETAX, fEMPLINCOMETAX, fFHINCOMETYPE " &
                                   "FROM WENTRIES WHERE fDATE BETWEEN @DateBegin AND @DateEnd " &
                                   " AND fEMPLID = @EmplID  AND fFEEHOLD <> '948' AND fFEEHOLD <> '987' " &
                                   "ORDER BY fDATE, fFHTYPE, fFEEHOLD "

                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                    .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
                    .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd

                    Using Rdr As SqlClient.SqlDataReader = .ExecuteReader
                        With Rdr
                            IsNativefieldOrdinal = .GetOrdinal("fFHTYPE")
                            FeeholdFieldOrdinal = .GetOrdinal("fFEEHOLD")
                            CalcDueFieldOrdinal = .GetOrdinal("fFHCALCDUE")
                            IncomeTaxFieldOrdinal = .GetOrdinal("fFHINCOMETAX")
                            SumSocFeeFieldOrdinal = .GetOrdinal("fFHEMPLOYEESOCIAL")
                            SocAddedFieldOrdinal = .GetOrdinal("fFHEMPLOYERSOCIAL")
                            EmplIncomeTaxFieldOrdinal = .GetOrdinal("fEMPLINCOMETAX")
                            EmplEmployeeSocialFieldOrdinal = .GetOrdinal("fEMPLEMPLOYEESOCIAL")
                            EmplEmployerSocialFieldOrdinal = .GetOrdinal("fEMPLEMPLOYERSOCIAL")
                            ' ReducedIncomeFieldOrdinal is bound to fFHINCOMETYPE here, so the
                            ' Select Case below branches on the income type, and no reduced-income
                            ' test is applied in this method.
                            ReducedIncomeFieldOrdinal = .GetOrdinal("fFHINCOMETYPE")
                            SummFieldOrdinal = .GetOrdinal("fSUMMR")
                            MandNalogAdjustSum = .GetOrdinal("fINCTAXSUMM")

                            ' A month without entries skips the balance check, so it cannot throw
                            ' and goes straight to the grouped step.
                            If .HasRows Then
                                While .Read
                                    ' 911 and 907 are assigned, not added. If the month has
                                    ' several such rows, the last one read in fDATE, fFHTYPE,
                                    ' fFEEHOLD order wins.
                                    If .GetString(FeeholdFieldOrdinal) = "911" Then
                                        WMonthRow.IncTax = .GetDecimal(SummFieldOrdinal)
                                    End If

                                    If .GetString(FeeholdFieldOrdinal) = "907" Then
                                        WMonthRow.SocTax = .GetDecimal(SummFieldOrdinal)
                                    End If


                                    'цифры для проверки на непогашенные ЗП-ведомости
                                    If (.GetString(IsNativefieldOrdinal) = "1") OrElse
                                       (.GetString(FeeholdFieldOrdinal).Inlist("920", "921", "922", "924", "941", "942", "943", "944", "945", "946", "947")) Then
                                        ' These balance sums follow the same rules as in
                                        ' WgIncomeTaxRepRowGE, and here they only decide whether
                                        ' the exception below is thrown.
                                        If Not .GetBoolean(CalcDueFieldOrdinal) Then
                                            IncludeSumm = IncludeSumm + .GetDecimal(SummFieldOrdinal)
                                        End If
                                    ElseIf (.GetString(IsNativefieldOrdinal) = "9") OrElse (.GetString(IsNativefieldOrdinal) = "2") Then
                                        If Not .GetBoolean(CalcDueFieldOrdinal) Then
                                            OutcludeSumm = OutcludeSumm + .GetDecimal(SummFieldOrdinal)
                                        End If
                                    End If

                                    ' Same classification as WgIncomeTaxRepRowGE, except that no
                                    ' TotalTax is collected, and type 1, 941 and 945 rows also
                                    ' feed the matching WithSocTax field.
                                    If (.GetString(IsNativefieldOrdinal) = "1") OrElse
                                        (.GetString(FeeholdFieldOrdinal) = "941") OrElse (.GetString(FeeholdFieldOrdinal) = "945") Then
                                        Select Case .GetString(ReducedIncomeFieldOrdinal)
                                            Case "1"
                                                WMonthRow.SalaryBaseIncomeTotal += .GetDecimal(SummFieldOrdinal)
                                                If (.GetBoolean(IncomeTaxFieldOrdinal) = True) AndAlso (.GetBoolean(EmplIncomeTaxFieldOrdinal) = True) Then
                                                    WMonthRow.SalaryBaseIncomeWithTax += .GetDecimal(SummFieldOrdinal)
                                                End If
                                                ' A row feeds WithSocTax when both the line and
                                                ' employee employee-social flags are set, or both
                                                ' employer-social flags are set. Example:
                                                ' fFHEMPLOYEESOCIAL and fEMPLEMPLOYEESOCIAL both
                                                ' true adds fSUMMR even when both employer flags are
                                                ' false.
                                                If (.GetBoolean(SumSocFeeFieldOrdinal) AndAlso .GetBoolean(EmplEmployeeSocialFieldOrdinal)) OrElse (.GetBoolean(SocAddedFieldOrdinal) AndAlso .GetBoolean(EmplEmployerSocialFieldOrdinal)) Then
                                                    WMonthRow.SalaryBaseIncomeWithSocTax += .GetDecimal(SummFieldOrdinal)
                                                End If

                                            Case "2"
                                                WMonthRow.CivilContractIncomeTotal += .GetDecimal(SummFieldOrdinal)
                                                If (.GetBoolean(IncomeTaxFieldOrdinal) = True) AndAlso (.GetBoolean(EmplIncomeTaxFieldOrdinal) = True) Then
                                                    WMonthRow.CivilContractIncomeWithTax += .GetDecimal(SummFieldOrdinal)
                                                End If
                                                If (.GetBoolean(SumSocFeeFieldOrdinal) AndAlso .GetBoolean(EmplEmployeeSocialFieldOrdinal)) OrElse (.GetBoolean(SocAddedFieldOrdinal) AndAlso .GetBoolean(EmplEmployerSocialFieldOrdinal)) Then
                                                    WMonthRow.CivilContractIncomeWithSocTax += .GetDecimal(SummFieldOrdinal)
                                                End If


                                            Case "3"
                                                WMonthRow.OtherIncomeTotal += .GetDecimal(SummFieldOrdinal)
                                                If (.GetBoolean(IncomeTaxFieldOrdinal) = True) AndAlso (.GetBoolean(EmplIncomeTaxFieldOrdinal) = True) Then
                                                    WMonthRow.OtherIncomeWithTax += .GetDecimal(SummFieldOrdinal)
                                                End If
                                                If (.GetBoolean(SumSocFeeFieldOrdinal) AndAlso .GetBoolean(EmplEmployeeSocialFieldOrdinal)) OrElse (.GetBoolean(SocAddedFieldOrdinal) AndAlso .GetBoolean(EmplEmployerSocialFieldOrdinal)) Then
                                                    WMonthRow.OtherIncomeWithSocTax += .GetDecimal(SummFieldOrdinal)
                                                End If
                                        End Select
                                    ' The fallback branches for 943, 944, 920-924, 946 and 947 add
                                    ' only to Total and WithTax and never feed WithSocTax.
                                    ElseIf .GetString(FeeholdFieldOrdinal) = "943" Then
                                        WMonthRow.SalaryBaseIncomeTotal += .GetDecimal(SummFieldOrdinal)
                                        If (.GetBoolean(IncomeTaxFieldOrdinal) = True) AndAlso (.GetBoolean(EmplIncomeTaxFieldOrdinal) = True) Then
                                            WMonthRow.SalaryBaseIncomeWithTax += .GetDecimal(SummFieldOrdinal)
                                        End If
                                    ElseIf .GetString(FeeholdFieldOrdinal) = "944" Then
                                        WMonthRow.SalaryBaseIncomeTotal += .GetDecimal(SummFieldOrdinal)
                                        If (.GetBoolean(IncomeTaxFieldOrdinal) = True) AndAlso (.GetBoolean(EmplIncomeTaxFieldOrdinal) = True) Then
                                            WMonthRow.SalaryBaseIncomeWithTax += .GetDecimal(SummFieldOrdinal)
                                        End If
                                    ElseIf .GetString(FeeholdFieldOrdinal).Inlist("920", "921", "922", "924") Then
                                        WMonthRow.OtherIncomeTotal += .GetDecimal(SummFieldOrdinal)
                                        If (.GetBoolean(IncomeTaxFieldOrdinal) = True) AndAlso (.GetBoolean(EmplIncomeTaxFieldOrdinal) = True) Then
                                            WMonthRow.OtherIncomeWithTax += .GetDecimal(SummFieldOrdinal)
                                        End If
                                    ElseIf (.GetString(FeeholdFieldOrdinal) = "946") OrElse (.GetString(FeeholdFieldOrdinal) = "947") Then
                                        WMonthRow.SalaryBaseIncomeTotal += .GetDecimal(SummFieldOrdinal)
                                        If (.GetBoolean(IncomeTaxFieldOrdinal) = True) AndAlso (.GetBoolean(EmplIncomeTaxFieldOrdinal) = True) Then
                                            WMonthRow.SalaryBaseIncomeWithTax += .GetDecimal(SummFieldOrdinal)
                                        End If
                                    End If
                                End While

                                'проверка на непогашенные ЗП-ведомости по суммам до выплаты зарплаты
                                If IncludeSumm <> OutcludeSumm Then
                                    ' Unlike the range-wide builders, this one throws, with
                                    ' DateBegin's month number put into the resource text. An
                                    ' unbalanced month therefore returns no row and ends the
                                    ' Payments caller's loop.
                                    Throw New ASException(String.Format(Resources.Resources.CalcSalaryForIncomeTaxReport, CStr(Month(DateBegin))))
                                End If
                            End If
                        End With
                    End Using

                    'по оплатам
                    WgE.CalcIncomeAndSocTaxByPaymentsForOneEmpl(EmplID, DateBegin, True)

                    ' The engine is called just before this, with the month start. Cmd is reused,
                    ' so @EmplID, @DateBegin and @DateEnd stay bound to the same month. 971 and
                    ' 951 rows are summed per code and fFACTDATE, and ordered by code, so every
                    ' 951 group is read before any 971 group.
                    .CommandText = "SELECT fFACTDATE, fFEEHOLD, " &
                                   "Sum(fINCTAXSUMM) AS INCTAXSUMM , " &
                                   "Sum(fSUMMSTAMPFEE) AS SUMMSTAMPFEE, " &
                                   "Sum(fSUMMMANDPENS) AS SUMMMANDPENS, " &
                                   "SUM(fSUMMR) AS SUMMR " &
                                   "FROM WENTRIES " &
                                   "WHERE (fFEEHOLD = '971'" &
                                   "     OR fFEEHOLD = '951')" &
                                   "     AND fDATE BETWEEN @DateBegin AND @DateEnd " &
                                   "     AND fEMPLID = @EmplID " &
                                   "GROUP BY fFEEHOLD, fFACTDATE" &
                                   " ORDER BY fFEEHOLD, fFACTDATE "

                    Using rdr As SqlClient.SqlDataReader = .ExecuteReader
                        With rdr
                            ' INCTAXSUMM is read through SocSecurityCode and SUMMSTAMPFEE through
                            ' MandNalogAdjustSum, the same variables used for other columns in the
                            ' first pass.
                            fPaymentDateOrdinal = .GetOrdinal("fFACTDATE")
                            FeeholdFieldOrdinal = .GetOrdinal("fFEEHOLD")
                            SummFieldOrdinal = .GetOrdinal("SUMMR")
                            SocSecurityCode = .GetOrdinal("INCTAXSUMM")
                            MandNalogAdjustSum = .GetOrdinal("SUMMSTAMPFEE")

                            While .Read
                                'Если тут есть начисление, то неучтенное удержание не может быть сделанно за соц пакет прошлого месяца. Нужно проверять дальше
                                If (.GetString(FeeholdFieldOrdinal) = "951") AndAlso (.GetDecimal(SummFieldOrdinal) > 0) Then
                                    ToAdd951 = True
                                ElseIf (.GetString(FeeholdFieldOrdinal) = "971") AndAlso (Month(.GetDateTime(fPaymentDateOrdinal)) <> Month(RepDateEnd)) Then   'не нужно добавлять проверять
                                    ToAdd951 = True
                                Else
                                    ' Example: a 971 group in the report month with INCTAXSUMM 80
                                    ' and SUMMSTAMPFEE 400 adds 80 to IncomeTax and 400 to
                                    ' SocBall. A 951 group summing to zero or less also lands
                                    ' here.
                                    IncomeTax += .GetDecimal(SocSecurityCode)
                                    SocBall += .GetDecimal(MandNalogAdjustSum)
                                End If
                            End While
                        End With
                    End Using

                    'Если на неучтенное удержание, ставится символ оплача аванса. Ноль идет в 7 колонку ИП, а выплаченные суммы проявляются в 8 и 9 колонке ИП
                    If ToAdd951 Then
                        'Тип дохода из последней загрузки, не из начисления/удержания с неутвержденной зп-ведомости
                        .CommandText = "SELECT TOP (1) fFHINCOMETYPE FROM WENTRIES " &
                                       "WHERE fDATE BETWEEN @DateBegin AND @DateEnd " &
                                       "  AND fFEEHOLD <> '971' " &
                                       "  AND fEMPLID = @EmplID "

                        ' ExecuteScalar returns the first column of the first row. TOP (1) has no
                        ' ORDER BY, so the server decides which entry supplies the type. With no
                        ' matching row the result is Nothing, and no Case below applies.
                        Dim IncomeType As String = .ExecuteScalar

                        ' From here the row uses the grouped figures: IncTax is replaced by the
                        ' summed INCTAXSUMM, and PartialPay records that the switch happened.
                        WMonthRow.IncTax = IncomeTax
                        WMonthRow.PartialPay = ToAdd951

                        ' Only the category named by IncomeType is overwritten, with SocBall going
                        ' to both its Total and WithTax. Other categories, WithSocTax and SocTax
                        ' keep their first-pass values. Example: IncomeType 2 with SocBall 400
                        ' sets CivilContractIncomeTotal and CivilContractIncomeWithTax to 400.
                        Select Case IncomeType
                            Case "1"
                                WMonthRow.SalaryBaseIncomeTotal = SocBall
                                WMonthRow.SalaryBaseIncomeWithTax = SocBall

                            Case "2"
                                WMonthRow.CivilContractIncomeTotal = SocBall
                                WMonthRow.CivilContractIncomeWithTax = SocBall

                            Case "3"
                                WMonthRow.OtherIncomeTotal = SocBall
                                WMonthRow.OtherIncomeWithTax = SocBall
                        End Select
                    End If
                    'Конец неучтённых удержаний
                End With
            End Using

            ' A month with neither entries nor grouped rows returns all zeros with PartialPay
            ' False.
            Return WMonthRow
        End Function

        ''' <summary>
        ''' Вносит строку в таблицу отчета по социальному налогу для сотрудника за заданный период.
        ''' Из накопительной.
        ''' Если есть ошибка, возвращает True, и тогда нужно искать неучтённые удержания.
        ''' </summary>
        ''' <param name="EmplID">Employee ID.</param>
        ''' <param name="DateBegin">Start Date.</param>
        ''' <param name="DateEnd">End Date.</param>
        ''' <param name="EmplTaxTableRow">Строка 1DSN.</param>
        Public Function WgSocailTaxRepRowGE(EmplID As Integer, DateBegin As Date, DateEnd As Date,
                                           ByRef EmplTaxTableRow As GEEmployeeSocTaxTableRow) As Boolean
            ' Below, the EmplEmployee and EmplEmployer ordinals hold the line-level fFH social
            ' flags, and SumSocFee and SocAdded hold the employee-level fEMPL flags. Each test
            ' pairs one of each, so the result does not depend on the names.
            Dim IsNativefieldOrdinal As Integer
            Dim SummFieldOrdinal As Integer
            Dim IncTaxFieldOrdinal As Integer, FeeholdFieldOrdinal As Integer, CalcDueFieldOrdinal As Integer
            Dim EmplEmployeeSocialFieldOrdinal As Integer, EmplEmployerSocialFieldOrdinal As Integer, FixedIncomeFieldOrdinal As Integer
            Dim MandNalogAdjustSum As Integer, SumSocFeeFieldOrdinal As Integer, SocAddedFieldOrdinal As Integer
            Dim IncludeSumm As Decimal = 0, OutcludeSumm As Decimal = 0

            ' As in the income-tax builder, the ByRef row is replaced before the query, so the
            ' caller always receives a new zeroed instance.
            EmplTaxTableRow = New GEEmployeeSocTaxTableRow
            Using Cmd As New SqlClient.SqlCommand

                Cmd.Connection = mBOS.Connection
                ' Only 948 is excluded here, so 987 rows are read and add to SocTax; the balance
                ' check below leaves them out explicitly.
                Cmd.CommandText = "SELECT fFHTYPE, fFEEHOLD, fSUMMR, fSUMM, fINCTAXSUMM , " &
                                  "fFHCALCDUE, fFHEMPLOYEESOCIAL, fFHEMPLOYERSOCIAL, fEMPLEMPLOYEESOCIAL, fEMPLEMPLOYERSOCIAL, fFHREDUCEDINCOME " &
                                  "FROM WENTRIES WHERE fDATE BETWEEN @DateBegin AND @DateEnd  " &
                                  " AND fEMPLID = @EmplID AND fFEEHOLD <> '948' " &
                                  "ORDER BY fDATE, fFHTYPE, fFEEHOLD "

                With Cmd.Parameters
                    .Add("@EmplID", SqlDbType.Int).Value = EmplID
                    .Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
                    .Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd
                End With
                Using Rdr As SqlClient.SqlDataReader = Cmd.ExecuteReader
                    With Rdr
                        IsNativefieldOrdinal = .GetOrdinal("fFHTYPE")
                        CalcDueFieldOrdinal = .GetOrdinal("fFHCALCDUE")
                        EmplEmployeeSocialFieldOrdinal = .GetOrdinal("fFHEMPLOYEESOCIAL")
                        EmplEmployerSocialFieldOrdinal = .GetOrdinal("fFHEMPLOYERSOCIAL")
                        SumSocFeeFieldOrdinal = .GetOrdinal("fEMPLEMPLOYEESOCIAL")
                        SocAddedFieldOrdinal = .GetOrdinal("fEMPLEMPLOYERSOCIAL")
                        FixedIncomeFieldOrdinal = .GetOrdinal("fFHREDUCEDINCOME")
                        FeeholdFieldOrdinal = .GetOrdinal("fFEEHOLD")
                        SummFieldOrdinal = .GetOrdinal("fSUMMR")
                        MandNalogAdjustSum = .GetOrdinal("fSUMM")
                        If .HasRows Then
                            While .Read
                                'цифры для проверки на непогашенные ЗП-ведомости
                                If (.GetString(IsNativefieldOrdinal) = "1") OrElse
                            (.GetString(FeeholdFieldOrdinal).Inlist("920", "921", "922", "924", "941", "942", "943", "944", "945", "946", "947")) Then
                                    ' Balance check as in the income-tax builder: type 1 rows and
                                    ' the listed codes feed IncludeSumm unless fFHCALCDUE is set.
                                    If Not .GetBoolean(CalcDueFieldOrdinal) Then
                                        IncludeSumm = IncludeSumm + .GetDecimal(SummFieldOrdinal)
                                    End If
                                ElseIf (.GetString(IsNativefieldOrdinal) = "9") OrElse (.GetString(IsNativefieldOrdinal) = "2") Then
                                    ' Type 9 and 2 rows feed OutcludeSumm, except code 987, which
                                    ' is counted in SocTax but not balanced against the include
                                    ' side.
                                    If (Not .GetBoolean(CalcDueFieldOrdinal)) AndAlso (.GetString(FeeholdFieldOrdinal) <> "987") Then
                                        OutcludeSumm = OutcludeSumm + .GetDecimal(SummFieldOrdinal)
                                    End If
                                End If

                                'Большой итог
                                If (.GetString(FeeholdFieldOrdinal) = "907") OrElse (.GetString(FeeholdFieldOrdinal) = "987") Then
                                    ' SocTax is a running total, so every 907 and 987 row in the
                                    ' range adds to it. Example: 907 rows of 60 and 40 and a 987
                                    ' row of 10 give 110.
                                    EmplTaxTableRow.SocTax += .GetDecimal(SummFieldOrdinal)
                                End If

                                ' IncomeTotal takes type 1 rows not flagged fFHREDUCEDINCOME whose
                                ' employee-social flags are set on both line and employee, or
                                ' whose employer-social flags are. Unlike the balance sums,
                                ' fFHCALCDUE is not tested here.
                                If .GetString(IsNativefieldOrdinal) = "1" Then     'Если начисление
                                    If (.GetBoolean(FixedIncomeFieldOrdinal) = False) Then
                                        If (.GetBoolean(EmplEmployeeSocialFieldOrdinal) AndAlso .GetBoolean(SumSocFeeFieldOrdinal)) OrElse
                                           (.GetBoolean(EmplEmployerSocialFieldOrdinal) AndAlso .GetBoolean(SocAddedFieldOrdinal)) Then
                                            EmplTaxTableRow.IncomeTotal += .GetDecimal(SummFieldOrdinal)
                                        End If
                                    End If
                                End If
                            End While

                            ' True reports unbalanced entries while the row keeps its sums;
                            ' matching sums, or no rows at all, give False.
                            If IncludeSumm <> OutcludeSumm Then
                                Return True
                            End If
                        End If
                    End With
                End Using
            End Using
            Return False
        End Function

        ''' <summary>
        ''' Вносит в коллекцию строку таблицы отчета для сотрудника - по оплатам.
        ''' </summary>
        ''' <param name="EmplID">Employee ID.</param>
        ''' <param name="DateBegin">Start Date.</param>
        ''' <param name="DateEnd">End Date.</param>
        ''' <param name="EmplTaxTableRowsList">Коллекция строк 2DSN.</param>
        Public Sub WgSocialTaxRepRowGEPayments(EmplID As Integer, DateBegin As Date, DateEnd As Date,
                                               ByRef EmplTaxTableRowsList As List(Of GEEmployeeSocTaxTableRow))
            ' Same flow as WgIncomeTaxRepRowGEPayments: collect the distinct fDATE values of 971
            ' entries whose fFACTDATE is in the range, then append one SocTaxReportRowForOneMonth
            ' row per value to the existing list.
            Dim fPaymentDateOrdinal As Integer
            Dim PaymentDates As New List(Of Date)
            Dim WMonthRow As New GEEmployeeSocTaxTableRow
            Dim MonthBegin As Date, MonthEnd As Date

            Using Cmd As New SqlClient.SqlCommand()
                Cmd.Connection = mBOS.Connection
                ' As in the income-tax variant, selection is by fFACTDATE while the month rows
                ' come from fDATE, so two distinct fDATE values in one month give two rows.
                Cmd.CommandText = " SELECT DISTINCT fDATE " &
                                  " FROM WENTRIES " &
                                  " WHERE fEMPLID = @EmplID " &
                                  "AND fFACTDATE BETWEEN @DateBegin AND @DateEnd " &
                                  "       AND fFEEHOLD = '971' " &
                                  "ORDER BY fDATE "
                With Cmd.Parameters
                    .Add("@EmplID", SqlDbType.Int).Value = EmplID
                    .Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
                    .Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd
                End With

                ' The reader is closed before the loop because each month builder runs further
                ' commands on mBOS.Connection.
                Using rdr As SqlClient.SqlDataReader = Cmd.ExecuteReader
                    With rdr
                        fPaymentDateOrdinal = .GetOrdinal("fDATE")

                        While .Read
                            PaymentDates.Add(.GetDateTime(fPaymentDateOrdinal))
                        End While
                    End With
                End Using

                For Each PaymentDate As Date In PaymentDates
                    MonthBegin = DateSerial(Year(PaymentDate), Month(PaymentDate), 1)
                    ' Month end is the first day of the next month minus one day; DateSerial rolls
                    ' month 13 into January of the following year.
                    MonthEnd = DateAdd("d", -1, DateSerial(Year(PaymentDate), Month(PaymentDate) + 1, 1))

                    ' DateEnd goes on as RepDateEnd for the month comparison. An exception here
                    ' leaves the earlier months already in the list.
                    WMonthRow = SocTaxReportRowForOneMonth(EmplID, MonthBegin, MonthEnd, DateEnd)
                    EmplTaxTableRowsList.Add(WMonthRow)
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Social-tax counterpart of IncTaxReportRowForOneMonth. It sums one month's 907/987
        ''' amounts and qualifying type 1 income, and throws when the balance sums differ. It then
        ''' calls WGEngine and re-reads the grouped 971/951 totals, replacing SocTax and IncomeTotal
        ''' with them when a positive 951 group or an off-month 971 group is found.
        ''' </summary>
        Private Function SocTaxReportRowForOneMonth(EmplID As Integer, DateBegin As Date, DateEnd As Date, RepDateEnd As Date) As GEEmployeeSocTaxTableRow
            Dim IsNativefieldOrdinal As Integer
            Dim SummFieldOrdinal As Integer
            Dim IncTaxFieldOrdinal As Integer, FeeholdFieldOrdinal As Integer, CalcDueFieldOrdinal As Integer
            Dim EmplEmployeeSocialFieldOrdinal As Integer, EmplEmployerSocialFieldOrdinal As Integer, FixedIncomeFieldOrdinal As Integer
            Dim MandNalogAdjustSum As Integer, SumSocFeeFieldOrdinal As Integer, SocAddedFieldOrdinal As Integer
            Dim fPaymentDateOrdinal As Integer, SocSecurityCode As Integer
            Dim IncludeSumm As Decimal = 0, OutcludeSumm As Decimal = 0
            Dim WgE As New WGEngine(mBOS)
            Dim ToAdd951 As Boolean = False
            Dim SocBall As Decimal, IncomeTotal As Decimal
            Dim WMonthRow As New GEEmployeeSocTaxTableRow

            Using Cmd As New SqlClient.SqlCommand()
                With Cmd
                    .Connection = mBOS.Connection
                    'Начисления и удержания
                    .CommandText = "SELECT fFHTYPE, fFEEHOLD, fSUMMR, fINCTAXSUMM , fFHCALCDUE, fFHEMPLOYEESOCIAL, fFHEMPLOYERSOCIAL, fEMPLEMPLOYEESOCIAL, " &
                                   "fEMPLEMPLOYERSOCIAL, fFHREDUCEDINCOME " &
                                   "FROM WENTRIES WHERE fDATE BETWEEN @DateBegin AND @DateEnd " &
                                   " AND fEMPLID = @EmplID " &
                                   " AND fFEEHOLD <> '948' " & 'подтверждение заработной платы за прошлый месяц
                                   "ORDER BY fDATE, fFHTYPE, fFEEHOLD "

                    ' The month's entries are read with only 948 excluded, so unlike the
                    ' income-tax month builder, 987 rows are included and can count toward SocTax.
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID
                    .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
                    .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd

                    Using Rdr As SqlClient.SqlDataReader = .ExecuteReader
                        With Rdr
                            ' fFHREDUCEDINCOME is selected but no ordinal is taken for it, so
                            ' reduced-income rows are not filtered in this method.
                            IsNativefieldOrdinal = .GetOrdinal("fFHTYPE")
                            FeeholdFieldOrdinal = .GetOrdinal("fFEEHOLD")
                            CalcDueFieldOrdinal = .GetOrdinal("fFHCALCDUE")

                            SumSocFeeFieldOrdinal = .GetOrdinal("fFHEMPLOYEESOCIAL")
                            SocAddedFieldOrdinal = .GetOrdinal("fFHEMPLOYERSOCIAL")
                            EmplEmployeeSocialFieldOrdinal = .GetOrdinal("fEMPLEMPLOYEESOCIAL")
                            EmplEmployerSocialFieldOrdinal = .GetOrdinal("fEMPLEMPLOYERSOCIAL")
                            SummFieldOrdinal = .GetOrdinal("fSUMMR")
                            ' As in the income-tax month builder, a month without entries skips
                            ' the balance check.
                            If .HasRows Then
                                While .Read
                                    ' A 907 or 987 row is handled only by this branch and never
                                    ' counts as type 1 income. Both add to SocTax; only 907 is
                                    ' also added to OutcludeSumm, and it is added whether or not
                                    ' fFHCALCDUE is set.
                                    If .GetString(FeeholdFieldOrdinal) = "907" OrElse .GetString(FeeholdFieldOrdinal) = "987" Then      'Страховые взносы
                                        If (.GetString(FeeholdFieldOrdinal) = "907") Then
                                            OutcludeSumm += .GetDecimal(SummFieldOrdinal)
                                        End If

                                        WMonthRow.SocTax += .GetDecimal(SummFieldOrdinal)
                                    ' Type 1 rows with fFHCALCDUE clear always enter IncludeSumm,
                                    ' but enter IncomeTotal only when both employee-social flags
                                    ' or both employer-social flags are set. Example: rows of 1000
                                    ' and 200 where only the first qualifies give IncomeTotal 1000
                                    ' and IncludeSumm 1200.
                                    ElseIf .GetString(IsNativefieldOrdinal) = "1" Then     'начисления
                                        If (.GetBoolean(CalcDueFieldOrdinal) = False) Then
                                            If (.GetBoolean(SumSocFeeFieldOrdinal) AndAlso .GetBoolean(EmplEmployeeSocialFieldOrdinal)) OrElse
                                               (.GetBoolean(SocAddedFieldOrdinal) AndAlso .GetBoolean(EmplEmployerSocialFieldOrdinal)) Then
                                                WMonthRow.IncomeTotal += .GetDecimal(SummFieldOrdinal)
                                            End If

                                            IncludeSumm += .GetDecimal(SummFieldOrdinal)   'не вычитаем для проверки
                                        End If
                                    ' Other type 9 and 2 rows with fFHCALCDUE clear go to
                                    ' OutcludeSumm; the 920-947 code list used by the range-wide
                                    ' builders plays no part here.
                                    ElseIf .GetString(IsNativefieldOrdinal) = "9" OrElse .GetString(IsNativefieldOrdinal) = "2" Then
                                        If Not .GetBoolean(CalcDueFieldOrdinal) Then
                                            OutcludeSumm += .GetDecimal(SummFieldOrdinal)
                                        End If
                                    End If

                                End While

                                'проверка на непогашенные ЗП-ведомости по суммам до выплаты зарплаты
                                If IncludeSumm <> OutcludeSumm Then
                                    ' Same exception and month text as the income-tax month
                                    ' builder. Example: IncludeSumm 1200 against a 907 row of 120
                                    ' and type 9 rows of 1080 balances; if 100 of those were
                                    ' absent, it would throw.
                                    Throw New ASException(String.Format(Resources.Resources.CalcSalaryForIncomeTaxReport, CStr(Month(DateBegin))))
                                End If
                            End If
                        End With
                    End Using

                    'по оплатам
                    WgE.CalcIncomeAndSocTaxByPaymentsForOneEmpl(EmplID, DateBegin, True)

                    ' Reuses Cmd and its month parameters after the engine call, with the same
                    ' grouping as the income-tax month builder; here SUMMMANDPENS feeds SocBall
                    ' and SUMMSTAMPFEE feeds IncomeTotal.
                    .CommandText = "SELECT fFACTDATE, fFEEHOLD, " &
                                   "Sum(fINCTAXSUMM) AS INCTAXSUMM , " &
                                   "Sum(fSUMMSTAMPFEE) AS SUMMSTAMPFEE, " &
                                   "Sum(fSUMMMANDPENS) AS SUMMMANDPENS, " &
                                   "SUM(fSUMMR) AS SUMMR " &
                                   "FROM WENTRIES " &
                                   "WHERE (fFEEHOLD = '971'" &
                                   "     OR fFEEHOLD = '951')" &
                                   "     AND fDATE BETWEEN @DateBegin AND @DateEnd " &
                                   "     AND fEMPLID = @EmplID " &
                                   "GROUP BY fFEEHOLD, fFACTDATE" &
                                   " ORDER BY fFEEHOLD, fFACTDATE "

                    Using rdr As SqlClient.SqlDataReader = .ExecuteReader
                        With rdr
                            fPaymentDateOrdinal = .GetOrdinal("fFACTDATE")
                            FeeholdFieldOrdinal = .GetOrdinal("fFEEHOLD")
                            SummFieldOrdinal = .GetOrdinal("SUMMR")
                            SocSecurityCode = .GetOrdinal("SUMMMANDPENS")
                            MandNalogAdjustSum = .GetOrdinal("SUMMSTAMPFEE")

                            While .Read
                                'Если тут есть начисление, то неучтенное удержание не может быть сделанно за соц пакет прошлого месяца. Нужно проверять дальше
                                If (.GetString(FeeholdFieldOrdinal) = "951") AndAlso (.GetDecimal(SummFieldOrdinal) > 0) Then
                                    ToAdd951 = True
                                ElseIf (.GetString(FeeholdFieldOrdinal) = "971") AndAlso (Month(.GetDateTime(fPaymentDateOrdinal)) <> Month(RepDateEnd)) Then   'не нужно добавлять проверять
                                    ToAdd951 = True
                                Else
                                    ' Example: one 971 group in the report month with SUMMSTAMPFEE
                                    ' 500 and SUMMMANDPENS 50 leaves IncomeTotal 500 and SocBall
                                    ' 50, ready in case another group raises the flag.
                                    IncomeTotal += .GetDecimal(MandNalogAdjustSum)
                                    SocBall += .GetDecimal(SocSecurityCode)
                                End If
                            End While
                        End With
                    End Using

                    'Если на неучтенное удержание, ставится символ оплача аванса. Ноль идет в 7 колонку ИП, а выплаченные суммы проявляются в 8 и 9 колонке ИП
                    If ToAdd951 Then
                        'Тип дохода из последней загрузки. Плохая практика, но других средств нет.
                        .CommandText = "SELECT TOP (1) fFHINCOMETYPE FROM WENTRIES " &
                                       "WHERE fDATE BETWEEN @DateBegin AND @DateEnd " &
                                       "  AND fFEEHOLD <> '971' " &
                                       "  AND fEMPLID = @EmplID "

                        Dim IncomeType As String = .ExecuteScalar

                        ' When switched, both fields are replaced outright, dropping the
                        ' first-pass 907/987 total and qualifying income; without the switch the
                        ' first-pass figures are returned.
                        WMonthRow.SocTax = SocBall
                        WMonthRow.IncomeTotal = IncomeTotal
                    End If
                    'Конец неучтённых удержаний
                End With

            End Using
            Return WMonthRow
        End Function

        ''' <summary>
        ''' Appends one BenefitTableRow per operation and benefit code among the employee's entries
        ''' in the range, splitting amounts into employer and state parts by fPAIDBY. SocCardNum is
        ''' copied into each row as given. Rows already in the caller's list are kept, and the list
        ''' must exist because it is only added to and read from its end.
        ''' </summary>
        Public Sub FillBenefitTable(ByRef BenefitTable As List(Of BenefitTableRow), EmplID As Integer,
                                    SocCardNum As String, DateBegin As Date, DateEnd As Date,
                                    bOldForm As Boolean)
            Dim BenefitTableRecord As BenefitTableRow
            Dim CurrentFeehold As String = ""
            Dim CurrentOpISN As Guid
            Dim FeeholdOrdinal As Integer, SummOrdinal As Integer
            Dim StartDateOrdinal As Integer, EndDateOrdinal As Integer
            Dim PaidByOrdinal As Integer
            Dim OpISNOrdinal As Integer

            Using Cmd As New SqlClient.SqlCommand
                With Cmd
                    .Connection = mBOS.Connection
                    ' The CTE unions two selections. The first takes rows matched by the
                    ' CreateListCondition over 920, 921, 922 and 924, limited to lines and
                    ' employees flagged for income tax. The second takes rows matched over 946 and
                    ' 947 with no flag test, relabelled '946' so both merge into one row per
                    ' operation. Each entry joins WGFACTPERIOD by fOPISN for its period, so
                    ' entries without a matching period drop out.
                    .CommandText = "WITH BEN AS " &
                                   "( " &
                                   "  SELECT fOPISN, fFEEHOLD, fSUMMR, fPAIDBY " &
                                   "  FROM WENTRIES " &
                                   "  WHERE fDATE BETWEEN @DateBegin AND @DateEnd " &
                                   "    AND fEMPLID = @EmplID" &
                                   " AND fFHINCOMETAX = 1 AND fEMPLINCOMETAX = 1 " &
                                   "+ 920 921 922 924".CreateListCondition("fFEEHOLD", " ", True) &
                                   "  UNION ALL " &
                                   "  SELECT fOPISN, '946' AS fFEEHOLD, fSUMMR, fPAIDBY " &
                                   "  FROM WENTRIES " &
                                   "  WHERE fDATE BETWEEN @DateBegin AND @DateEnd " &
                                   "    AND fEMPLID = @EmplID " &
                                   "+ 946 947".CreateListCondition("fFEEHOLD", " ", True) &
                                   ") SELECT BEN.fOPISN, BEN.fFEEHOLD, BEN.fSUMMR, BEN.fPAIDBY, " &
                                   "PER.fSTARTDATE, PER.fENDDATE " &
                                   "FROM BEN " &
                                   "  INNER JOIN WGFACTPERIOD AS PER " &
                                   "          ON (PER.fISN = BEN.fOPISN) " &
                                   "ORDER BY BEN.fOPISN, BEN.fFEEHOLD "

                    ' The parameters are added in a different order from the query text, which
                    ' does not matter because SqlClient binds them by name.
                    .Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = DateBegin
                    .Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = DateEnd
                    .Parameters.Add("@EmplID", SqlDbType.Int).Value = EmplID

                    Using Rdr As SqlClient.SqlDataReader = .ExecuteReader
                        With Rdr
                            FeeholdOrdinal = .GetOrdinal("fFEEHOLD")
                            SummOrdinal = .GetOrdinal("fSUMMR")
                            StartDateOrdinal = .GetOrdinal("fSTARTDATE")
                            EndDateOrdinal = .GetOrdinal("fENDDATE")
                            PaidByOrdinal = .GetOrdinal("fPAIDBY")
                            OpISNOrdinal = .GetOrdinal("fOPISN")

                            While .Read
                                ' ORDER BY fOPISN, fFEEHOLD makes entries of the same operation
                                ' and code adjacent. A change in either starts a new row, and a
                                ' repeat adds to the last row. Example: one operation with a 946
                                ' entry of 300 paid by the employer and a 947 entry of 200
                                ' otherwise gives one row with 300 and 200.
                                If CurrentFeehold <> .GetString(FeeholdOrdinal) OrElse CurrentOpISN <> .GetGuid(OpISNOrdinal) Then   'В таблице льгот разные суммы от одного невычета
                                    CurrentFeehold = .GetString(FeeholdOrdinal)
                                    CurrentOpISN = .GetGuid(OpISNOrdinal)
                                    BenefitTableRecord = New BenefitTableRow
                                    With BenefitTableRecord
                                        .SocCardNum = SocCardNum
                                        ' Code 946, which also carries the 947 amounts, maps to 4
                                        ' for the old form and 8 otherwise; a code outside the
                                        ' Case list would leave Code empty.
                                        Select Case CurrentFeehold
                                            Case "920"
                                                .Code = "1"
                                            Case "921"
                                                .Code = "2"
                                            Case "922"
                                                .Code = "3"
                                            Case "946"
                                                If bOldForm Then
                                                    .Code = "4"
                                                Else
                                                    .Code = "8"
                                                End If
                                            Case "924"
                                                .Code = "5"
                                        End Select

                                        ' The period dates come from the first entry of the group;
                                        ' later entries of the same operation and code only add
                                        ' amounts.
                                        .StartDate = Rdr.GetDateTime(StartDateOrdinal)
                                        .EndDate = Rdr.GetDateTime(EndDateOrdinal)

                                        ' fPAIDBY "1" puts the amount on the employer side; every
                                        ' other value goes to the state side.
                                        If Rdr.GetString(PaidByOrdinal) = "1" Then
                                            .BenefitsByEmployer = Rdr.GetDecimal(SummOrdinal)
                                        Else
                                            .BenefitsByState = Rdr.GetDecimal(SummOrdinal)
                                        End If
                                    End With

                                    BenefitTable.Add(BenefitTableRecord)
                                Else
                                    ' Continues the current group by changing the last row in the
                                    ' list; BenefitTableRow is a class, so the update happens in
                                    ' place without re-adding.
                                    BenefitTableRecord = BenefitTable(BenefitTable.Count - 1)
                                    With BenefitTableRecord
                                        If Rdr.GetString(PaidByOrdinal) = "1" Then
                                            .BenefitsByEmployer += Rdr.GetDecimal(SummOrdinal)
                                        Else
                                            .BenefitsByState += Rdr.GetDecimal(SummOrdinal)
                                        End If
                                    End With
                                End If

                            End While
                        End With
                    End Using
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Возвращает список формул для таблицы отчета по подоходному налогу.
        ''' </summary>
        ''' <returns>Список всех формул формы 07.</returns>
        Public Function GetWGIncomeTaxFormulas() As List(Of String)
            ' The result is always a list; when nothing matches it is empty rather than Nothing.
            Dim FormulasList As New List(Of String)
            Dim FormulasOrdinal As Integer

            Using Cmd As New SqlClient.SqlCommand()
                Cmd.Connection = mBOS.Connection
                ' Selects fCODE values whose first three characters are '07/', combined with the
                ' condition CreateListCondition builds over the listed codes, sorted ascending by
                ' fCODE.
                Cmd.CommandText = "SELECT fCODE FROM FORMULAS " &
                                  "WHERE substring(fCODE,1,3) = '07/' AND " &
                                  "- 07/101 07/102 07/201 07/202 07/22a 07/22b 07/23a 07/23b 07/25a 07/25b 07/42a 07/42b 07/43a 07/43b".CreateListCondition(
                                   "fCODE", " ", False) &
                                  "ORDER BY fCODE "
                Using rdr As SqlClient.SqlDataReader = Cmd.ExecuteReader
                    With rdr
                        FormulasOrdinal = .GetOrdinal("fCODE")
                        While .Read
                            FormulasList.Add(.GetString(FormulasOrdinal))
                        End While
                    End With
                End Using
            End Using
            Return FormulasList
        End Function

        ''' <summary>
        ''' Проверка подставляемых таблиц на год ставок.
        ''' </summary>
        'Функция проверки таблиц
        Public Sub CheckTabelValidity(TabCode As String)
            ' The year to check against comes from the WgCalcDate parameter of the server, not
            ' from any argument of the method.
            Dim WReportDate As Date = mBOS.Params.WgCalcDate.Value

            Using Cmd As New SqlClient.SqlCommand()
                Cmd.Connection = mBOS.Connection
                ' TOP(1) without ORDER BY reads a single row for the code; if several rows share
                ' the code, the server decides which year is compared.
                Cmd.CommandText = "SELECT TOP(1) fYEAR FROM WTABELS WHERE fCODE = @Code "
                ' With a size of 2, SqlClient sends at most the first two characters of TabCode.
                Cmd.Parameters.Add("@Code", SqlDbType.NChar, 2).Value = TabCode

                Using rdr As SqlClient.SqlDataReader = Cmd.ExecuteReader
                    With rdr
                        ' Two cases throw. If a row is found but its fYEAR differs from the
                        ' calculation year, the message carries the code, the table year and the
                        ' calculation year. If no row exists for the code, the message names the
                        ' code.
                        If rdr.Read Then
                            ' fYEAR is read as a 16-bit integer, so GetInt16 works only when the
                            ' column is a smallint.
                            If .GetInt16(.GetOrdinal("fYEAR")) <> WReportDate.Year Then
                                Throw New ASException(String.Format(Resources.Resources.WgInvalidTabelYear,
                                                                     TabCode, .GetInt16(.GetOrdinal("fYEAR")), WReportDate.Year))
                            End If
                        Else
                            Throw New ASException(String.Format(Resources.Resources.WgNoSuchTabelsCode, TabCode))
                        End If
                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Наименование подразделения по коду.
        ''' </summary>
        ''' <param name="Code">Код подразделения.</param>
        ''' <returns>Наименование подразделения.</returns>
        Public Function GetDepartmentCaption(Code As String) As String
            ' Reads the cached DEPARTMENTS code/caption pairs instead of querying the database; an
            ' unknown code gives an empty string rather than Nothing.
            Dim Dep As CodeCaptionPairsRow = mBOS.Cache.CodeCaptionCache("DEPARTMENTS").GetRowByCode(Code, True)

            If Dep IsNot Nothing Then
                Return Dep.Caption
            Else
                Return ""
            End If
        End Function


        ''' <summary>
        ''' Builds a pay list for ReportDate's month from WENTRIES, running one query per employee
        ''' ID and keeping only employees with something to list. Per employee it sums entries into
        ''' SumDebet, SumPays and SumCredit (the 951 amounts), then adds a numbered row with gross
        ''' and net sums, marked with Asterisk when they disagree.
        ''' </summary>
        Public Function GetPayListRowsFrom951(ReportDate As Date, EmployeeIDList As List(Of Integer)) As List(Of WPayListRow)
            Dim EmpCodeOrdinal As Integer, EmpNameOrdinal As Integer, EmpAccOrdinal As Integer, EmpSocCardNumOrdinal As Integer
            Dim fFHTypeOrdinal As Integer, fFeeholdOrdinal As Integer, fSummROrdinal As Integer
            Dim fDateOrdinal As Integer, fFCALCDUE As Integer
            Dim WFfCode As Integer
            Dim WPayListRow As WPayListRow
            ' Counts only rows actually added to the result.
            Dim N As Integer = 0
            Dim WFeeHold As String, FHType As String
            Dim WEmplPaymentsList As New List(Of WPayListRow)
            ' Only entries dated exactly the first day of the report month are read, because the
            ' WHERE clause compares fDATE for equality with this date.
            Dim StartDate As Date = DateSerial(Year(ReportDate), Month(ReportDate), 1)
            Dim SumDebet As Decimal, SumCredit As Decimal, SumPays As Decimal
            Dim CollectData As Boolean = False

            ' An empty ID list is rejected at once with the WgNoInform message instead of
            ' returning an empty list.
            If EmployeeIDList.Count = 0 Then
                Throw New ASException(Resources.Resources.WgNoInform)
            End If

            Using Cmd As New SqlClient.SqlCommand
                With Cmd
                    .Connection = mBOS.Connection
                    ' Employee data comes from EMPLOYEES through an inner join, so an employee
                    ' without a matching EMPLOYEES row yields no rows. The left join to WFEESHOLDS
                    ' leaves WFfCODE null when an entry's code has no definition, which is checked
                    ' on every row.
                    .CommandText = " SELECT E.fEMPLCODE AS fEMPLCODE," &
                                                "E.fCAPTION AS fCAPTION , " &
                                                "E.fDEPOSITACC AS fDEPOSITACC, " &
                                                 "E.fSOCCARDNUM AS fSOCCARDNUM , " &
                                                 "W.fFHTYPE AS fFHTYPE, " &
                                                 "W.fFEEHOLD AS fFEEHOLD, " &
                                                 "W.fDATE AS fDATE , " &
                                                 "W.fFHCALCDUE AS WFHCALCDUE, " &
                                                 "WF.fCODE AS WFfCODE, " &
                                                 "W.fSUMMR AS fSUMMR " &
                                   " FROM WENTRIES AS W " &
                                   "         INNER JOIN EMPLOYEES AS E " &
                                   "                 ON (W.fEMPLID = E.fEMPLID) " &
                                   "   LEFT OUTER JOIN WFEESHOLDS AS WF " &
                                   "                 ON (W.fFEEHOLD = WF.fCODE) " &
                                   " WHERE W.fDATE = @Date AND W.fEMPLID = @EmplID "
                    ' @EmplID is created once without a value and set for each employee, so the
                    ' same command text runs once per ID.
                    .Parameters.Add("@EmplID", SqlDbType.Int)
                    .Parameters.Add("@Date", SqlDbType.SmallDateTime).Value = StartDate
                End With

                'Добавляет в таблицу ведомости только тех сотрудников, по которым есть выплаты

                For Each EmplID In EmployeeIDList
                    ' CollectData marks whether the header fields have been copied; it is reset
                    ' per employee so each row gets its own employee's details.
                    CollectData = False
                    Cmd.Parameters("@EmplID").Value = EmplID

                    ' Each employee's reader is disposed before the next ID's query runs on the
                    ' same command and connection.
                    Using rdr As SqlClient.SqlDataReader = Cmd.ExecuteReader
                        With rdr
                            EmpCodeOrdinal = .GetOrdinal("fEMPLCODE")
                            EmpNameOrdinal = .GetOrdinal("fCAPTION")
                            EmpAccOrdinal = .GetOrdinal("fDEPOSITACC")
                            EmpSocCardNumOrdinal = .GetOrdinal("fSOCCARDNUM")

                            fFHTypeOrdinal = .GetOrdinal("fFHTYPE")
                            fFeeholdOrdinal = .GetOrdinal("fFEEHOLD")
                            fDateOrdinal = .GetOrdinal("fDATE")
                            fFCALCDUE = .GetOrdinal("WFHCALCDUE")
                            WFfCode = .GetOrdinal("WFfCODE")
                            fSummROrdinal = .GetOrdinal("fSUMMR")

                            ' Employees without entries on that date add nothing. The three sums
                            ' are shared locals, so they are reset here for each employee.
                            If .HasRows Then
                                ' A new row is created for each employee with entries, but it
                                ' joins the result only if the test after the loop passes.
                                WPayListRow = New WPayListRow

                                SumDebet = 0
                                SumCredit = 0
                                SumPays = 0
                                While .Read
                                    ' An entry whose code has no WFEESHOLDS row aborts the whole
                                    ' list, including the rows already built for earlier
                                    ' employees.
                                    If .IsDBNull(WFfCode) Then
                                        Throw New ASException(Resources.Resources.WgNoSuchFeeHoldCode)
                                    End If

                                    ' Header fields are copied from the first row only; they come
                                    ' from the joined EMPLOYEES row, so they are the same on every
                                    ' row of that employee.
                                    If Not CollectData Then
                                        WPayListRow.EmployeeCode = .GetString(EmpCodeOrdinal)
                                        WPayListRow.EmployeeName = .GetString(EmpNameOrdinal)
                                        WPayListRow.SettlAccount = .GetString(EmpAccOrdinal)
                                        WPayListRow.SocCardNum = .GetString(EmpSocCardNumOrdinal)

                                        CollectData = True
                                    End If

                                    ' Code and type are read once per row; the code lists compare
                                    ' the value as stored, while the benefit lookup trims it
                                    ' first.
                                    WFeeHold = .GetString(fFeeholdOrdinal)
                                    FHType = .GetString(fFHTypeOrdinal)

                                    ' A row takes the first branch when its type is not 9, its
                                    ' code is 971, 904, one of 941-945 or 905, or CS reports the
                                    ' trimmed code as a benefit. All other type 9 rows go to the
                                    ' second branch.
                                    If (FHType <> "9") OrElse (WFeeHold.Inlist("971", "904", "941", "942", "943", "944", "945", "905")) OrElse
                                        (mBOS.CS.SysFeeIsBenefit(WFeeHold.Trim)) Then     'дополнительный элемент, причем отдельной строкой, но не в ЭСОП
                                        ' In the first branch, type 2 rows and codes 971, 973, 904
                                        ' and 905 go to SumPays; everything else goes to SumDebet
                                        ' unless fFHCALCDUE is set.
                                        If (FHType = "2") OrElse (WFeeHold.Inlist("971", "973", "904", "905")) Then     'дополнительный элемент, причем отдельной строкой, но не в ЭСОП
                                            SumPays += .GetDecimal(fSummROrdinal)
                                        Else
                                            If Not .GetBoolean(fFCALCDUE) Then
                                                SumDebet += .GetDecimal(fSummROrdinal)
                                            End If
                                        End If
                                    Else
                                        ' For the remaining type 9 rows, 902 and 911 go to SumPays
                                        ' and 951 to SumCredit; all other codes are ignored.
                                        If WFeeHold = "902" Or WFeeHold = "911" Then
                                            SumPays += .GetDecimal(fSummROrdinal)
                                        End If

                                        If WFeeHold = "951" Then
                                            SumCredit += .GetDecimal(fSummROrdinal)
                                        End If
                                    End If
                                End While

                                ' An employee is listed when SumDebet still exceeds SumPays or a
                                ' positive 951 credit exists. Example: SumDebet 1000, SumPays 200
                                ' and SumCredit 800 add a row with gross 1000, net 800 and no
                                ' asterisk. With SumCredit 0 the row is still added, but flagged.
                                If (SumDebet - SumPays > 0) OrElse (SumCredit > 0) Then
                                    WPayListRow.GrossSumm = SumDebet
                                    WPayListRow.NetSumm = SumCredit

                                    ' Asterisk marks a gross-minus-payments figure that differs
                                    ' from the credit, or a credit of zero or less; for example,
                                    ' 1000 - 200 against 750 is flagged.
                                    If (SumDebet - SumPays <> SumCredit) OrElse (SumCredit <= 0) Then
                                        WPayListRow.Asterisk = True
                                    End If

                                    ' N advances only for rows that are added, so row numbers run
                                    ' 1, 2, 3 without gaps even when employees are skipped.
                                    N += 1
                                    WPayListRow.RowNumber = N
                                    WEmplPaymentsList.Add(WPayListRow)
                                End If
                            End If
                        End With
                    End Using
                Next
            End Using

            ' Returns an empty list when no employee qualifies; only an empty input list throws.
            Return WEmplPaymentsList
        End Function

        ''' <summary>
        ''' Builds the pay list straight from a payment document: one row per EmplList entry,
        ''' numbered from 1, with employee details from the employee cache and amounts from the
        ''' document. No balance check is made, so Asterisk stays False.
        ''' </summary>
        Public Function GetPayListRowsFromDoc(WGPaymentDoc As WG_PaymentsFromAccount) As List(Of WPayListRow)
            Dim EmpRow As EmployeesCacheRow
            Dim WPayListRow As WPayListRow
            Dim N As Integer = 0
            Dim WEmplPaymentsList As New List(Of WPayListRow)

            ' An empty document is rejected with the same WgNoInform message as the entry-based
            ' builder.
            If WGPaymentDoc.EmplList.Count = 0 Then
                Throw New ASException(Resources.Resources.WgNoInform)
            End If

            ' Rows follow EmplList order, and an employee listed twice yields two rows.
            For Each WA As WG_ConstFeeHold.WGConstFeeHoldSpecificationRow In WGPaymentDoc.EmplList
                WPayListRow = New WPayListRow
                N += 1
                WPayListRow.RowNumber = N
                ' Employee details are taken from the cached record by ID; Passport is filled only
                ' on this path.
                EmpRow = mBOS.Cache.Employees().GetEmployeeByID(WA.EmplID, True)
                WPayListRow.EmployeeCode = EmpRow.EmployeeCode
                WPayListRow.EmployeeName = EmpRow.Caption
                WPayListRow.SettlAccount = EmpRow.DepositAcc
                WPayListRow.SocCardNum = EmpRow.SocCardNum
                WPayListRow.Passport = EmpRow.Passport

                ' Summa becomes GrossSumm and SummaR becomes NetSumm, taken from the document
                ' without recomputation.
                WPayListRow.GrossSumm = WA.Summa
                WPayListRow.NetSumm = WA.SummaR

                WEmplPaymentsList.Add(WPayListRow)
            Next

            Return WEmplPaymentsList
        End Function
    End Class

End Namespace
