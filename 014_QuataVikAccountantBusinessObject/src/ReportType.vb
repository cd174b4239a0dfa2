''' <summary>
''' Host Report Types
''' </summary>
''' <remarks></remarks>
Public Enum ReportType As Byte
    'GE
    [BalanceSheet] = 100
    [AAH] = 101
    EmployeeRegistrationRequest = 102
    IncomeTax = 103
    IncomeTaxXSD = 104
    ''' <summary>
    ''' Declared before 105 but numbered 109, so anything that sorts these members by value puts it
    ''' after WgTableList.
    ''' </summary>
    IncomeTaxAndSocialPayment = 109
    WgTableList = 105
    InvList = 110
    InvListXSD = 111
    WGPayListForASBank = 112

    Form02 = 122
    Form03 = 123
    Form04 = 124
    Form05 = 125
    IncomeTaxGE = 126
    Budget_H4 = 127
    Budget_H2 = 132

    ''' <summary>
    ''' Values must stay within the Byte range of 0 to 255.
    ''' </summary>
    EmplPersonalPaper = 140
    EmplAverageWgReport = 141
    SocialTaxGE = 145

End Enum
