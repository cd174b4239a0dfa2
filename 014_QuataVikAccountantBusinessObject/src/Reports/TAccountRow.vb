' Holds one row of an account report as a plain data object with no behaviour: operation date,
' account and currency codes, debit and credit details, amounts, correspondent account details and
' document references. Callers fill the settable properties one by one and read them back, and
' nothing here checks them or links them to each other.
Namespace Reports
    Public Class TAccountRow

#Region " Property "

        Public Property OpDate() As Date
        Public Property AccountCode() As String = ""
        'Код валюты
#End Region

        Public Property CurrCode() As String = ""
        Public Property PartCode() As String = ""
        ''' <summary>
        ''' PartID starts at -1 rather than 0, as do PartDbID, PartCrID and PartIDCorr, so an
        ''' unassigned row carries -1.
        ''' </summary>
        Public Property PartID() As Integer = -1
        Public Property AccountCodeDb() As String = ""
        ''' <summary>
        ''' The debit and credit sides each get their own account, currency, part and two analytic
        ''' code/caption pairs, marked Db and Cr.
        ''' </summary>
        Public Property AccountCodeCr() As String = ""
        Public Property CurrCodeDb() As String = ""
        Public Property CurrCodeCr() As String = ""
        Public Property PartDbID() As Integer = -1
        Public Property PartCrID() As Integer = -1
        Public Property PartCodeDb() As String = ""
        Public Property PartCaptionDb() As String = ""
        Public Property Analytic1CodeDb() As String = ""
        Public Property Analytic1CaptionDb() As String = ""
        Public Property Analytic2CodeDb() As String = ""
        Public Property Analytic2CaptionDb() As String = ""
        Public Property PartCodeCr() As String = ""
        Public Property PartCaptionCr() As String = ""
        Public Property Analytic1CodeCr() As String = ""
        Public Property Analytic1CaptionCr() As String = ""
        Public Property Analytic2CodeCr() As String = ""
        Public Property Analytic2CaptionCr() As String = ""
        ''' <summary>
        ''' Each side's amount is kept twice, once in the Curr pair and once in the NCC pair, and
        ''' all four start at zero.
        ''' </summary>
        Public Property SummDbCurr() As Decimal = 0
        Public Property SummCrCurr() As Decimal = 0
        Public Property SummDbNCC() As Decimal = 0
        Public Property SummCrNCC() As Decimal = 0
        Public Property AccountCodeCorr() As String = ""
        Public Property AccountCaptionCorr() As String = ""
        Public Property AccountPathCorr() As String = ""
        Public Property PartIDCorr As Integer = -1
        Public Property PartCodeCorr As String = ""
        Public Property PartCaptionCorr As String = ""
        Public Property AnalyticCorr As String = ""
        Public Property AnalyticCaptionCorr As String = ""
        ''' <summary>
        ''' Base and Trans have no initializers, so they start at Guid.Empty and 0.
        ''' </summary>
        Public Property Base As System.Guid
        Public Property Trans As Short
        Public Property Comment As String = ""
        Public Property Op As String = ""
        Public Property DocNum As String = ""
    End Class

End Namespace
