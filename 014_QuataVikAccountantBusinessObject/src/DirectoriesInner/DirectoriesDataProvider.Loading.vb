' Supplies fixed lookup lists of codes and captions for months, benefits, absences, employee
' filters, contracts, ID documents, payments, income, pensions, fixed assets and tax reports. Each
' class passes the BusinessObjectsServer to its base provider and overrides FillData. FillData
' builds one new row per entry, sets a code and a localized caption from the resource classes, and
' hands the row to AddRow in the order written. The rows come only from literals, resource strings
' and, for two classes, flags set in the constructor. Three row shapes appear, Code/Caption,
' fCode/fCaption and fType/fComment, each matching the base provider its class derives from.
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner

Namespace DirectoriesInner

#Region "CodeCaptionPairsDataProvider0"

    ''' <summary>
    ''' Lists months, quarters or both, depending on the two flags fixed when the provider is
    ''' constructed.
    ''' </summary>
    Public Class MonthsDataProvider
        Inherits QuataVik.Core.DirectoriesInner.CodeCaptionPairsDataProvider

        ''' <summary>
        ''' When True, FillData emits the twelve month rows "01" to "12". The constructor sets it to
        ''' True unless told otherwise.
        ''' </summary>
        Private bShowMonths As Boolean
        ''' <summary>
        ''' When True, FillData emits the rows "Q1" to "Q4" after any month rows. The constructor
        ''' sets it to False unless told otherwise.
        ''' </summary>
        Private bShowQrt As Boolean

        ''' <summary>
        ''' Friend, so only code in this assembly can create it. With the defaults the list holds 12
        ''' rows, and passing ShowQrt:=True gives 16 (months first, then quarters). Passing
        ''' ShowMonths:=False with ShowQrt left False yields an empty list.
        ''' </summary>
        Friend Sub New(BOS As BusinessObjectsServer, Optional ShowMonths As Boolean = True, Optional ShowQrt As Boolean = False)
            MyBase.New(BOS)
            bShowMonths = ShowMonths
            bShowQrt = ShowQrt
        End Sub

        ''' <summary>
        ''' Month codes are zero-padded to two characters, so text order matches calendar order
        ''' ("02" sorts before "10", whereas "2" would sort after "10"). Quarter codes carry a "Q"
        ''' prefix, so they can never equal a month code when both blocks are loaded.
        ''' </summary>
        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            If (bShowMonths) Then
                Dim newRow As CodeCaptionPairsRow
                ' A fresh row object is created before every AddRow, so setting the next code and
                ' caption never touches a row that was already handed over.
                newRow = New CodeCaptionPairsRow
                newRow.Code = "01"
                ' Month names come from the shared Core resources, while the quarter captions
                ' further down come from this project's own Resources class.
                newRow.Caption = Core.Resources.January
                Me.AddRow(newRow)
                newRow = New CodeCaptionPairsRow
                newRow.Code = "02"
                newRow.Caption = Core.Resources.February
                Me.AddRow(newRow)
                newRow = New CodeCaptionPairsRow
                newRow.Code = "03"
                newRow.Caption = Core.Resources.March
                Me.AddRow(newRow)
                newRow = New CodeCaptionPairsRow
                newRow.Code = "04"
                newRow.Caption = Core.Resources.April
                Me.AddRow(newRow)
                newRow = New CodeCaptionPairsRow
                newRow.Code = "05"
                newRow.Caption = Core.Resources.May
                Me.AddRow(newRow)
                newRow = New CodeCaptionPairsRow
                newRow.Code = "06"
                newRow.Caption = Core.Resources.June
                Me.AddRow(newRow)
                newRow = New CodeCaptionPairsRow
                newRow.Code = "07"
                newRow.Caption = Core.Resources.July
                Me.AddRow(newRow)
                newRow = New CodeCaptionPairsRow
                newRow.Code = "08"
                newRow.Caption = Core.Resources.August
                Me.AddRow(newRow)
                newRow = New CodeCaptionPairsRow
                newRow.Code = "09"
                newRow.Caption = Core.Resources.September
                Me.AddRow(newRow)
                newRow = New CodeCaptionPairsRow
                newRow.Code = "10"
                newRow.Caption = Core.Resources.October
                Me.AddRow(newRow)
                newRow = New CodeCaptionPairsRow
                newRow.Code = "11"
                newRow.Caption = Core.Resources.November
                Me.AddRow(newRow)
                newRow = New CodeCaptionPairsRow
                newRow.Code = "12"
                newRow.Caption = Core.Resources.December
                Me.AddRow(newRow)
            End If
            ' Checked independently of bShowMonths, so quarters can be listed on their own.
            If (bShowQrt) Then
                Dim newRow As CodeCaptionPairsRow
                newRow = New CodeCaptionPairsRow
                newRow.Code = "Q1"
                newRow.Caption = Resources.Resources.Quarter1
                Me.AddRow(newRow)
                newRow = New CodeCaptionPairsRow
                newRow.Code = "Q2"
                newRow.Caption = Resources.Resources.Quarter2
                Me.AddRow(newRow)
                newRow = New CodeCaptionPairsRow
                newRow.Code = "Q3"
                newRow.Caption = Resources.Resources.Quarter3
                Me.AddRow(newRow)
                newRow = New CodeCaptionPairsRow
                newRow.Code = "Q4"
                newRow.Caption = Resources.Resources.Quarter4
                Me.AddRow(newRow)
            End If
        End Sub

    End Class 'MonthsDataProvider

    ''' <summary>
    ''' Four fixed benefit codes, "920", "921", "922" and "924", with no "923". Each caption is the
    ''' FeesHolds resource whose name ends in the same number.
    ''' </summary>
    Public Class BenefitTypesDataProvider
        Inherits QuataVik.Core.DirectoriesInner.CodeCaptionPairsDataProvider

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            Dim newRow As CodeCaptionPairsRow
            newRow = New CodeCaptionPairsRow
            newRow.Code = "920"
            newRow.Caption = Resources.Resources.FeesHolds920
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "921"
            newRow.Caption = Resources.Resources.FeesHolds921
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "922"
            newRow.Caption = Resources.Resources.FeesHolds922
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "924"
            newRow.Caption = Resources.Resources.FeesHolds924
            Me.AddRow(newRow)

        End Sub

    End Class 'BenefitTypesDataProvider

    ''' <summary>
    ''' Two absence codes, "990" and "991", captioned by the FeesHolds resources with matching
    ''' suffixes and built the same way as the benefit list.
    ''' </summary>
    Public Class AbsenceTypesDataProvider
        Inherits QuataVik.Core.DirectoriesInner.CodeCaptionPairsDataProvider

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            Dim newRow As CodeCaptionPairsRow
            newRow = New CodeCaptionPairsRow
            newRow.Code = "990"
            newRow.Caption = Resources.Resources.FeesHolds990
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "991"
            newRow.Caption = Resources.Resources.FeesHolds991
            Me.AddRow(newRow)

        End Sub

    End Class

    ''' <summary>
    ''' Four employee-list choices coded "1" through "4" as text, added in ascending code order.
    ''' </summary>
    Public Class EmployeesStatusDataProvider
        Inherits QuataVik.Core.DirectoriesInner.CodeCaptionPairsDataProvider

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            Dim newRow As CodeCaptionPairsRow
            newRow = New CodeCaptionPairsRow
            newRow.Code = "1"
            newRow.Caption = Resources.Resources.WgAllEmployees
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "2"
            newRow.Caption = Resources.Resources.WgNoFiredEmployees
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "3"
            newRow.Caption = Resources.Resources.WgFiredEmployees
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "4"
            newRow.Caption = Resources.Resources.WgEmplListAsOfDateLable
            Me.AddRow(newRow)
        End Sub

    End Class

    ''' <summary>
    ''' Two contract kinds whose codes stay "1" and "2" whichever caption style is chosen, so the
    ''' short-name option changes only the displayed text.
    ''' </summary>
    Public Class WGContractsDataProvider
        Inherits QuataVik.Core.DirectoriesInner.CodeCaptionPairsDataProvider

        ''' <summary>
        ''' Set once in the constructor. True makes FillData pick the resources ending in Short.
        ''' </summary>
        Dim MybShowShortName As Boolean

        Friend Sub New(BOS As BusinessObjectsServer, Optional bShowShortName As Boolean = False)
            MyBase.New(BOS)
            MybShowShortName = bShowShortName
        End Sub

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            Dim newRow As CodeCaptionPairsRow
            newRow = New CodeCaptionPairsRow
            newRow.Code = "1"
            ' For example, New WGContractsDataProvider(BOS, True) captions code "1" with
            ' LabourContractShort, while the default False uses LabourContract.
            newRow.Caption = If(MybShowShortName, Resources.Resources.LabourContractShort, Resources.Resources.LabourContract)
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "2"
            newRow.Caption = If(MybShowShortName, Resources.Resources.CivilContractShort, Resources.Resources.CivilContract)
            Me.AddRow(newRow)
        End Sub

    End Class

    ''' <summary>
    ''' Seven identity document kinds coded "1" to "7". Codes belong to this list only:
    ''' IdentificationCard is "5" here but "1" in GEIDDocTypesDataProvider, so a code must be read
    ''' together with the list that produced it.
    ''' </summary>
    Public Class IDDocTypesDataProvider
        Inherits QuataVik.Core.DirectoriesInner.CodeCaptionPairsDataProvider

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            ' The first row is created in its declaration, and each later entry gets its own new
            ' row before its fields are set.
            Dim newRow As New CodeCaptionPairsRow
            newRow.Code = "1"
            newRow.Caption = Resources.Resources.RAPassport
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "2"
            newRow.Caption = Resources.Resources.BirthCertificate
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "3"
            newRow.Caption = Resources.Resources.ResidenceCertificate
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "4"
            newRow.Caption = Resources.Resources.TravelDocument
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "5"
            newRow.Caption = Resources.Resources.IdentificationCard
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "6"
            newRow.Caption = Resources.Resources.BiometricPassport
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "7"
            newRow.Caption = Resources.Resources.RussianPassport
            Me.AddRow(newRow)
        End Sub

    End Class

    ''' <summary>
    ''' A separate document list with its own numbering, four rows where BirthCertificate is "3"
    ''' rather than the "2" it has in IDDocTypesDataProvider.
    ''' </summary>
    Public Class GEIDDocTypesDataProvider
        Inherits QuataVik.Core.DirectoriesInner.CodeCaptionPairsDataProvider

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            Dim newRow As New CodeCaptionPairsRow
            newRow = New CodeCaptionPairsRow
            newRow.Code = "1"
            newRow.Caption = Resources.Resources.IdentificationCard
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "2"
            newRow.Caption = Resources.Resources.GEPassport
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "3"
            newRow.Caption = Resources.Resources.BirthCertificate
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "4"
            newRow.Caption = Resources.Resources.ForeignPassport
            Me.AddRow(newRow)
        End Sub

    End Class

#End Region

#Region "fCodefCaptionPairsDataProvider"

    ''' <summary>
    ''' Derives from fCodefCaptionPairsDataProvider, so its rows are fCodefCaptionPairsRow objects
    ''' filled through fCode and fCaption instead of Code and Caption.
    ''' </summary>
    Public Class FeeHoldAverageWageModeDataProvider
        Inherits fCodefCaptionPairsDataProvider

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            Dim newRow As fCodefCaptionPairsRow
            newRow = New fCodefCaptionPairsRow
            ' Codes in this list start at "0", so the two choices are "0" for AvgModeNotIncluded
            ' and "1" for AvgModeIncluded.
            newRow.fCode = "0"
            newRow.fCaption = Resources.Resources.AvgModeNotIncluded
            Me.AddRow(newRow)
            newRow = New fCodefCaptionPairsRow
            newRow.fCode = "1"
            newRow.fCaption = Resources.Resources.AvgModeIncluded
            Me.AddRow(newRow)
        End Sub

    End Class 'FeeHoldAverageWageModeDataProvider


    ''' <summary>
    ''' Six participation kinds coded "0" to "5", with "0" captioned NotParticipant. Rows use the
    ''' fCode/fCaption shape.
    ''' </summary>
    Public Class PensionPartisipationTypeDataProvider
        Inherits fCodefCaptionPairsDataProvider

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            Dim newRow As fCodefCaptionPairsRow
            newRow = New fCodefCaptionPairsRow
            newRow.fCode = "0"
            newRow.fCaption = Resources.Resources.NotParticipant
            Me.AddRow(newRow)
            newRow = New fCodefCaptionPairsRow
            newRow.fCode = "1"
            newRow.fCaption = Resources.Resources.MandPensMandParticipant
            Me.AddRow(newRow)
            newRow = New fCodefCaptionPairsRow
            newRow.fCode = "2"
            newRow.fCaption = Resources.Resources.MandPensVolParticipant
            Me.AddRow(newRow)
            newRow = New fCodefCaptionPairsRow
            newRow.fCode = "3"
            newRow.fCaption = Resources.Resources.VolPensParticipate
            Me.AddRow(newRow)
            newRow = New fCodefCaptionPairsRow
            newRow.fCode = "4"
            newRow.fCaption = Resources.Resources.MandAndVolPensMandParticipant
            Me.AddRow(newRow)
            newRow = New fCodefCaptionPairsRow
            newRow.fCode = "5"
            newRow.fCaption = Resources.Resources.MandAndVolPensVolParticipant
            Me.AddRow(newRow)
        End Sub

    End Class 'PensionPartisipationTypeDataProvider

    ''' <summary>
    ''' Two payment kinds, "1" captioned Salary and "2" captioned PrePayment, in the fCode/fCaption
    ''' shape.
    ''' </summary>
    Public Class PaymentTypesDataProvider
        Inherits fCodefCaptionPairsDataProvider

        ''' <summary>
        ''' Public, unlike most constructors here, so code outside this assembly can build this
        ''' provider.
        ''' </summary>
        Public Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            Dim newRow As fCodefCaptionPairsRow
            newRow = New fCodefCaptionPairsRow
            newRow.fCode = "1"
            newRow.fCaption = Resources.Resources.Salary
            Me.AddRow(newRow)
            newRow = New fCodefCaptionPairsRow
            newRow.fCode = "2"
            newRow.fCaption = Resources.Resources.PrePayment
            Me.AddRow(newRow)

        End Sub

    End Class 'PaymentTypesDataProvider


    ''' <summary>
    ''' Three income kinds coded "1" to "3", built with fCode and fCaption like the other providers
    ''' in this group.
    ''' </summary>
    Public Class IncomeTypesDataProvider
        Inherits fCodefCaptionPairsDataProvider

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            Dim newRow As fCodefCaptionPairsRow
            newRow = New fCodefCaptionPairsRow
            newRow.fCode = "1"
            newRow.fCaption = Resources.Resources.BaseIncome
            Me.AddRow(newRow)
            newRow = New fCodefCaptionPairsRow
            newRow.fCode = "2"
            newRow.fCaption = Resources.Resources.CivilContractIncome
            Me.AddRow(newRow)
            newRow = New fCodefCaptionPairsRow
            newRow.fCode = "3"
            newRow.fCaption = Resources.Resources.OtherIncome
            Me.AddRow(newRow)
        End Sub

    End Class 'IncomeTypesDataProvider

#End Region

#Region "fTypefCommentPairsDataProvider"

#Region "FixedAssets"

#Region "FA Documents"

    ''' <summary>
    ''' Fixed-asset document types keyed by three-letter text codes rather than digits. Rows are
    ''' fTypefCommentPairsRow objects whose fType holds the code and whose fComment holds the
    ''' caption.
    ''' </summary>
    Public Class FADocTypeDataProvider
        Inherits fTypefCommentPairsDataProvider

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        ''' <summary>
        ''' Adds eleven rows, one per call, in the order written. Each code appears once, so the
        ''' list holds no duplicate fType values.
        ''' </summary>
        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            AddRowInFADocType("PUR", Resources.Resources.FAPUROp)
            AddRowInFADocType("PIO", Resources.Resources.FAPIO)
            AddRowInFADocType("AMT", Resources.Resources.FAAMTOp)
            AddRowInFADocType("MOV", Resources.Resources.FAMOV)
            AddRowInFADocType("TMP", Resources.Resources.FATMP)
            AddRowInFADocType("RIO", Resources.Resources.FARIOOp)
            AddRowInFADocType("REC", Resources.Resources.FARECOp)
            AddRowInFADocType("RVL", Resources.Resources.FARVLOp)
            AddRowInFADocType("PRT", Resources.Resources.FAPRTOp)
            AddRowInFADocType("STR", Resources.Resources.FASTROpShort)
            AddRowInFADocType("OFF", Resources.Resources.FAOFF)
        End Sub

        ''' <summary>
        ''' Builds a new row on each call so every entry in FillData stays a single line. Type
        ''' becomes fType and Comment becomes fComment before the row goes to AddRow.
        ''' </summary>
        Private Sub AddRowInFADocType(Type As String, Comment As String)
            Dim newRow = New fTypefCommentPairsRow
            newRow.fType = Type
            newRow.fComment = Comment
            Me.AddRow(newRow)
        End Sub

    End Class 'FADocTypeDataProvider

#End Region

    ''' <summary>
    ''' Two calculation bases, "1" captioned FAFinancial and "2" captioned FATax, using the plain
    ''' Code/Caption row shape.
    ''' </summary>
    Public Class FACalculationsDataProvider
        Inherits QuataVik.Core.DirectoriesInner.CodeCaptionPairsDataProvider

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            Dim newRow As CodeCaptionPairsRow
            newRow = New CodeCaptionPairsRow
            newRow.Code = "1"
            newRow.Caption = Resources.Resources.FAFinancial
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "2"
            newRow.Caption = Resources.Resources.FATax
            Me.AddRow(newRow)
        End Sub

    End Class 'FACalculationsDataProvider

    ''' <summary>
    ''' Three grouping choices. Code "3" takes the FAGroupByStateType caption, which pairs the state
    ''' and type groupings offered singly by "2" and "1".
    ''' </summary>
    Public Class FAGroupByListDataProvider
        Inherits QuataVik.Core.DirectoriesInner.CodeCaptionPairsDataProvider

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            Dim newRow As CodeCaptionPairsRow
            newRow = New CodeCaptionPairsRow
            newRow.Code = "1"
            newRow.Caption = Resources.Resources.FAGroupByType
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "2"
            newRow.Caption = Resources.Resources.FAGroupByState
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "3"
            newRow.Caption = Resources.Resources.FAGroupByStateType
            Me.AddRow(newRow)
        End Sub

    End Class 'FAGroupByListDataProvider

    ''' <summary>
    ''' Four asset states, where code N is captioned by the resource FAStateN; for example, "3" uses
    ''' FAState3.
    ''' </summary>
    Public Class FAStatesDataProvider
        Inherits QuataVik.Core.DirectoriesInner.CodeCaptionPairsDataProvider

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            Dim newRow As CodeCaptionPairsRow
            newRow = New CodeCaptionPairsRow
            newRow.Code = "1"
            newRow.Caption = Resources.Resources.FAState1
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "2"
            newRow.Caption = Resources.Resources.FAState2
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "3"
            newRow.Caption = Resources.Resources.FAState3
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "4"
            newRow.Caption = Resources.Resources.FAState4
            Me.AddRow(newRow)
        End Sub

    End Class 'FAStatesDataProvider

    ''' <summary>
    ''' Two template choices. Code "2" is captioned FA3Template, so the code number does not match
    ''' the number in the resource name.
    ''' </summary>
    Public Class FADocWordTemplateTypesDataProvider
        Inherits QuataVik.Core.DirectoriesInner.CodeCaptionPairsDataProvider

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            Dim newRow As CodeCaptionPairsRow
            newRow = New CodeCaptionPairsRow
            newRow.Code = "1"
            newRow.Caption = Resources.Resources.FA1Template
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "2"
            newRow.Caption = Resources.Resources.FA3Template
            Me.AddRow(newRow)
        End Sub

    End Class 'FADocWordTemplateTypesDataProvider

    ''' <summary>
    ''' Two stock-taking document choices: "1" captioned FAStockTakingList and "2" captioned
    ''' FACollationStatement.
    ''' </summary>
    Public Class FAStockTakingWordTemplatesDataProvider
        Inherits QuataVik.Core.DirectoriesInner.CodeCaptionPairsDataProvider

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            Dim newRow As CodeCaptionPairsRow
            newRow = New CodeCaptionPairsRow
            newRow.Code = "1"
            newRow.Caption = Resources.Resources.FAStockTakingList
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = "2"
            newRow.Caption = Resources.Resources.FACollationStatement
            Me.AddRow(newRow)
        End Sub

    End Class 'FAStockTakingWordTemplatesDataProvider

#End Region

#End Region

#Region "GeTax"

    ''' <summary>
    ''' Two report kinds coded 1 and 2, captioned SalaryCalcMethod and SalaryPaymentMethod.
    ''' </summary>
    Public Class GeIncomeTaxReportTypesDataProvider
        Inherits QuataVik.Core.DirectoriesInner.CodeCaptionPairsDataProvider

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(callback As RowProcessedCallback, ByRef TS() As Byte)
            Dim newRow As CodeCaptionPairsRow
            newRow = New CodeCaptionPairsRow
            ' Integer literals are assigned here instead of the string literals used in the other
            ' lists. They are converted to the Code property's type on assignment.
            newRow.Code = 1
            newRow.Caption = Resources.Resources.SalaryCalcMethod
            Me.AddRow(newRow)
            newRow = New CodeCaptionPairsRow
            newRow.Code = 2
            newRow.Caption = Resources.Resources.SalaryPaymentMethod
            Me.AddRow(newRow)
        End Sub

    End Class 'GeIncomeTaxReportTypesDataProvider


#End Region

End Namespace 'DirectoriesInner
