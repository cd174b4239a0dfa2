' Represents a fixed-asset stock-taking document: header fields, a list of counted assets with
' book and actual quantities and values, and a list of surplus assets found during the count.
' Header strings travel through the document body via FillBody and ParseBody. Both row lists live
' in their own tables: Load reads them after the base load, and Store rewrites them before the
' base store. In convert mode ParseBody takes the rows and the responsible person from the body
' instead, and Store creates missing asset records. The responsible person is kept both as a code
' and as EmplIDRespIn, translated in each direction by the two Getting overrides, and Summ is the
' total of the actual values of the stock-taking rows.
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Exchange
Imports QuataVik.Core
Public Class FAStockTaking
    Inherits Document

    ' Units. ՄԻԱՎՈՐՆԵՐ
    ' --------------------------------------------------------------------------
    Public Property FADepartment As String = "" ' մասնաշենք
    Public Property FAAccounting As String = "" ' Տնտեսական հաշվարկ

    ''' <summary>
    ''' Not written by FillBody; it is filled from EmplIDRespIn by GettingCodesFromIdentifiers, or
    ''' from the body key ResponsPerson in convert mode only, and is turned back into EmplIDRespIn
    ''' by GettingIdentifiersFromCodes.
    ''' </summary>
    Public Property ResponsePersonCode As String = "" ' Պատասխանատու անձ. կոդը

    'Հանձնաժողովի կազմի պաշտոնյաների տվյալները
    Public Property CommissionHeadName As String = ""
    Public Property CommissionMember1Name As String = ""
    Public Property CommissionMember2Name As String = ""
    Public Property CommissionHeadPosition As String = ""
    Public Property CommissionMember1Position As String = ""
    Public Property CommissionMember2Position As String = ""


    ''' <summary>
    ''' One counted asset. Properties tagged with DocumentGridColumn are bound to the grid column of
    ''' that name; InvNumName and IncomeDate carry no tag, are filled by Load from the asset table
    ''' and are not sent by Store.
    ''' </summary>
    Public Class FAStockTakingSpecificationRow
        Inherits DocumentGridRow

        <DocumentGridColumn("FAInvNum")> _
        Public Property InvNumCode As String = "" ' ՀՄ  կոդը
        ''' <summary>
        ''' Store resolves this again from InvNumCode on every save, so a changed code takes effect;
        ''' Load reads it from the row table.
        ''' </summary>
        <DocumentGridColumn("InvNumID")> _
        Public Property InvNumID As Integer       ' ՀՄ-ի ներքին համարը

        ''' <summary>
        ''' All four amounts are sent to the database as Money; only ActualValue feeds Summ.
        ''' </summary>
        <DocumentGridColumn("AccQTY")> _
        Public Property AccQuantity As Decimal                ' Քանակը հաշվապահական գրքում
        <DocumentGridColumn("ActualQTY")> _
        Public Property ActualQuantity As Decimal             ' Քանակը փաստացի
        <DocumentGridColumn("AccValue")> _
        Public Property AccValue As Decimal               ' Արժեքը հաշվապահական գրքում
        <DocumentGridColumn("ActualValue")> _
        Public Property ActualValue As Decimal            ' Արժեքը փաստացի
        ''' <summary>
        ''' Store overwrites this with the zero-based position in the list, so three rows get 0, 1
        ''' and 2, and Load orders rows by it.
        ''' </summary>
        <DocumentGridColumn("RowNum")> _
        Public Property RowNum As Int16

        Public Property InvNumName As String = "" 'հիմնական միջոցի անվանումը
        Public Property IncomeDate As String = "" 'հիմնական միջոցի մուտքագրման ամսաթիվը
    End Class

    ''' <summary>
    ''' One asset found beyond the books. Unlike the stock-taking row it holds the code and name
    ''' directly rather than an asset id, and its first three grid keys end in 1, so they differ
    ''' from the stock-taking row keys.
    ''' </summary>
    Public Class FASurplusSpecificationRow  'Ավելցուկների մատյան
        Inherits DocumentGridRow

        'Նույն հաշվի՝ գույքի այբբենական կարգով:
        'Տողեր. Գների բարձրացվելիք գույքի անվանումները, Հաշվի կոդը,
        '        Հաշվին սահմանված արժեքային փաստացի գումարը,Հարցաքննվող գույքի տվյալները,
        '        Արտադրման տարեթիվը, Գործարանային (սերիական) համարը, Անձնագիր,Տետրի համարը
        <DocumentGridColumn("FAInvNum1")> _
        Public Property InvNumCode As String = "" ' ՀՄ  կոդը
        <DocumentGridColumn("Name1")> _
        Public Property InvNumName As String = "" 'հիմնական միջոցի անվանումը
        <DocumentGridColumn("ActualValue1")> _
        Public Property ActualValue As Decimal    'Փաստացի արժեքի արդյունքի գումարը
        <DocumentGridColumn("MakeYear")> _
        Public Property MakeYear As Int16     'Արտադրման տարեթիվը
        ''' <summary>
        ''' Store sends InvNumCode as NVarChar 12, InvNumName as 50, SerialNum as 20 and Passport as
        ''' 25.
        ''' </summary>
        <DocumentGridColumn("SerialNum")> _
        Public Property SerialNum As String = ""   'Գործարանային/սերիական համարը
        <DocumentGridColumn("Passport")> _
        Public Property Passport As String = ""    'Անձնագիր
        ''' <summary>
        ''' Not a grid column and not stored; Load fills it from the asset table when the code
        ''' matches an asset and leaves it empty otherwise.
        ''' </summary>
        Public Property IncomeDate As String = "" 'հիմնական միջոցի մուտքագրման ամսաթիվը
        <DocumentGridColumn("RowNum")> _
        Public Property RowNum As Int16
    End Class


    ''' <summary>
    ''' Both lists start empty; Load reads rows from the tables only while a list is still empty,
    ''' and ParseBody in convert mode replaces them with lists from the body.
    ''' </summary>
    Public Property FAStockTakingList As New List(Of FAStockTakingSpecificationRow)
    Public Property FASurplusList As New List(Of FASurplusSpecificationRow)

    ''' <summary>
    ''' Delegates with Guid.Empty, which the second constructor treats as a new document and does
    ''' not load.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer)
        Me.New(BOS, Guid.Empty)
    End Sub

    ''' <summary>
    ''' A non-empty id loads the document at once, including both row lists.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal mISN As Guid)
        MyBase.New(BOS, True)
        If mISN <> Guid.Empty Then
            Load(mISN)
        End If
    End Sub

    ''' <summary>
    ''' Writes only the header strings; the responsible person and both row lists are not put in the
    ''' body, because Store keeps the rows in their own tables.
    ''' </summary>
    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        bodyWriter.WriteString("FADepartment", FADepartment)
        bodyWriter.WriteString("FAAccounting", FAAccounting)
        bodyWriter.WriteString("CommissionHeadName", CommissionHeadName)
        bodyWriter.WriteString("CommissionMember1Name", CommissionMember1Name)
        bodyWriter.WriteString("CommissionMember2Name", CommissionMember2Name)
        bodyWriter.WriteString("CommissionHeadPosition", CommissionHeadPosition)
        bodyWriter.WriteString("CommissionMember1Position", CommissionMember1Position)
        bodyWriter.WriteString("CommissionMember2Position", CommissionMember2Position)
    End Sub

    ''' <summary>
    ''' Reads back the keys FillBody writes, under the same names, so a key renamed in one method
    ''' must be renamed in the other.
    ''' </summary>
    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        With bodyReader
            FADepartment = .GetString("FADepartment")
            FAAccounting = .GetString("FAAccounting")
            CommissionHeadName = .GetString("CommissionHeadName")
            CommissionMember1Name = .GetString("CommissionMember1Name")
            CommissionMember2Name = .GetString("CommissionMember2Name")
            CommissionHeadPosition = .GetString("CommissionHeadPosition")
            CommissionMember1Position = .GetString("CommissionMember1Position")
            CommissionMember2Position = .GetString("CommissionMember2Position")

            ' The responsible person code and the two row lists are read from the body only in
            ' convert mode. The code is resolved to EmplIDRespIn before the lists are read. Summ
            ' is not recalculated here, because GettingIdentifiersFromCodes skips it in this mode.
            If BOS.ConvertMode Then
                ResponsePersonCode = .GetString("ResponsPerson")
                GettingIdentifiersFromCodes()
                ' The body key for surplus rows is FASurPlusList, with a capital P, and each list
                ' is built through the given factory for its row type.
                FAStockTakingList = .GetList("FAList", Function() New FAStockTakingSpecificationRow())
                FASurplusList = .GetList("FASurPlusList", Function() New FASurplusSpecificationRow())
            End If
        End With
    End Sub

    ''' <summary>
    ''' Fills the code from the saved employee id, so the code-based property shows the saved
    ''' person.
    ''' </summary>
    Protected Overrides Sub GettingCodesFromIdentifiers()
        ResponsePersonCode = GetEmployeeCodeFromEmployeeID(BOS, EmplIDRespIn)
    End Sub

    ''' <summary>
    ''' Besides the employee id, outside convert mode this refreshes Summ from the current
    ''' stock-taking rows.
    ''' </summary>
    Protected Overrides Sub GettingIdentifiersFromCodes()
        EmplIDRespIn = GetEmployeeIDFromEmployeeCode(BOS, ResponsePersonCode)
        If Not BOS.ConvertMode Then
            Summ = CalcFAStockTakingListSumm()
        End If
    End Sub

    ''' <summary>
    ''' Adds ActualValue over every stock-taking row and leaves out surplus rows. For rows of 100.50
    ''' and 200 the result is 300.50, and an empty list gives 0.
    ''' </summary>
    Private Function CalcFAStockTakingListSumm() As Decimal
        Dim mSumm As Decimal = 0

        For Each mFaStockTakingLine As FAStockTakingSpecificationRow In FAStockTakingList
            mSumm = Decimal.Add(mSumm, mFaStockTakingLine.ActualValue)
        Next

        Return mSumm
    End Function

    ''' <summary>
    ''' Runs the base load first, then fills each list from its table only when that list is still
    ''' empty, so rows that are already present are not read twice.
    ''' </summary>
    Public Overrides Sub Load(ByVal mISN As System.Guid)
        MyBase.Load(mISN)

        ' The inner join drops any row whose fINVNUMID has no matching asset, and the asset's
        ' code, caption and entry date come from the asset table rather than the row table.
        If FAStockTakingList.Count = 0 Then
            Dim mFAStockTakingListUnit As FAStockTakingSpecificationRow

            Using mCmd As New SqlClient.SqlCommand()
                mCmd.Connection = BOS.Connection()
                mCmd.CommandText = _
                  " SELECT " & _
                  "  LIST.fINVNUMID " & _
                  ", LIST.fACCQUANTITY" & _
                  ", LIST.fACTUALQUANTITY " & _
                  ", LIST.fACCVALUE" & _
                  ", LIST.fACTUALVALUE " & _
                  ", LIST.fROWNUM " & _
                  ", INVNUM.fINVNUMCODE " & _
                  ", INVNUM.fCAPTION AS fINVNUMNAME " & _
                  ", INVNUM.fDATEIN " & _
                  "FROM FASTOCKTAKINGLIST AS LIST " & _
                  "        INNER JOIN FAINVNUM AS INVNUM " & _
                  "                ON (LIST.fINVNUMID = INVNUM.fINVNUMID)" & _
                  "  WHERE fISN = @ISN " & _
                  " ORDER BY fROWNUM "


                ' The document id is passed as a parameter. Rows come back in fROWNUM order, which
                ' Store wrote as zero-based positions.
                mCmd.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN
                Using mReader As SqlClient.SqlDataReader = mCmd.ExecuteReader()
                    With mReader
                        ' Ordinals are looked up once before the loop, so each row is read by
                        ' index.
                        Dim mColInvNumID As Integer = .GetOrdinal("fINVNUMID")
                        Dim mColInvNumName As Integer = .GetOrdinal("fINVNUMNAME")
                        Dim mColAccQuantity As Integer = .GetOrdinal("fACCQUANTITY")
                        Dim mColActualQuantity As Integer = .GetOrdinal("fACTUALQUANTITY")
                        Dim mColAccValue As Integer = .GetOrdinal("fACCVALUE")
                        Dim mColActualValue As Integer = .GetOrdinal("fACTUALVALUE")
                        Dim mColInvNumCode As Integer = .GetOrdinal("fINVNUMCODE")
                        Dim mColRowNum As Integer = .GetOrdinal("fROWNUM")
                        Dim mColDateIN As Integer = .GetOrdinal("fDATEIN")
                        While .Read()
                            mFAStockTakingListUnit = New FAStockTakingSpecificationRow()
                            mFAStockTakingListUnit.InvNumID = .GetInt32(mColInvNumID)   ' ՀՄ-ի ներքին համարը
                            mFAStockTakingListUnit.InvNumName = .GetString(mColInvNumName)   ' ՀՄ-ի անվանումը
                            mFAStockTakingListUnit.AccQuantity = .GetDecimal(mColAccQuantity)
                            mFAStockTakingListUnit.ActualQuantity = .GetDecimal(mColActualQuantity)
                            mFAStockTakingListUnit.AccValue = .GetDecimal(mColAccValue)
                            mFAStockTakingListUnit.ActualValue = .GetDecimal(mColActualValue)
                            mFAStockTakingListUnit.InvNumCode = .GetString(mColInvNumCode)
                            mFAStockTakingListUnit.RowNum = .GetInt16(mColRowNum)
                            ' The entry date is formatted by DateExtension.FormatDDMMYYYY and kept
                            ' as a string, not a date.
                            mFAStockTakingListUnit.IncomeDate = DateExtension.FormatDDMMYYYY(.GetDateTime(mColDateIN)).ToString
                            FAStockTakingList.Add(mFAStockTakingListUnit)
                        End While
                    End With
                End Using
            End Using
        End If
        ' A left join keeps each surplus row even when its code matches no asset; the join only
        ' supplies the entry date.
        If FASurplusList.Count = 0 Then
            Dim mFASurplusListUnit As FASurplusSpecificationRow
            Using mCmd As New SqlClient.SqlCommand()
                mCmd.Connection = BOS.Connection()
                mCmd.CommandText = _
                " SELECT " & _
                "  LIST.fINVNUMCODE" & _
                ", LIST.fINVNUMNAME" & _
                ", LIST.fACTUALVALUE " & _
                ", LIST.fMAKEYEAR" & _
                ", LIST.fSERIALNUM" & _
                ", LIST.fPASSPORT " & _
                ", LIST.fROWNUM " & _
                ",INVNUM.fDATEIN " & _
                " FROM FASURPLUSLIST AS LIST " & _
                "    LEFT JOIN FAINVNUM AS INVNUM " & _
                "        ON (LIST.fINVNUMCODE = INVNUM.fINVNUMCODE) " & _
                " WHERE fISN = @ISN " & _
                " ORDER BY fROWNUM "
                mCmd.Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = mISN
                Using mReader As SqlClient.SqlDataReader = mCmd.ExecuteReader()
                    With mReader
                        Dim mColInvNumCode As Integer = .GetOrdinal("fINVNUMCODE")
                        Dim mColInvNumName As Integer = .GetOrdinal("fINVNUMNAME")
                        Dim mColActualValue As Integer = .GetOrdinal("fACTUALVALUE")
                        Dim mColMakeYear As Integer = .GetOrdinal("fMAKEYEAR")
                        Dim mColSerialNum As Integer = .GetOrdinal("fSERIALNUM")
                        Dim mColPassport As Integer = .GetOrdinal("fPASSPORT")
                        Dim mColRowNum As Integer = .GetOrdinal("fROWNUM")
                        Dim mColIncomeDate As Integer = .GetOrdinal("fDATEIN")
                        While .Read()
                            mFASurplusListUnit = New FASurplusSpecificationRow()

                            mFASurplusListUnit.InvNumCode = .GetString(mColInvNumCode)
                            mFASurplusListUnit.InvNumName = .GetString(mColInvNumName)
                            mFASurplusListUnit.ActualValue = .GetDecimal(mColActualValue)
                            mFASurplusListUnit.MakeYear = .GetInt16(mColMakeYear)
                            mFASurplusListUnit.SerialNum = .GetString(mColSerialNum)
                            mFASurplusListUnit.Passport = .GetString(mColPassport)
                            mFASurplusListUnit.RowNum = .GetInt16(mColRowNum)
                            ' With no matching asset fDATEIN is null, and IncomeDate becomes an
                            ' empty string instead of a formatted date.
                            mFASurplusListUnit.IncomeDate = If(.IsDBNull(mColIncomeDate), "", DateExtension.FormatDDMMYYYY(.GetDateTime(mColIncomeDate)).ToString)
                            FASurplusList.Add(mFASurplusListUnit)

                        End While
                    End With
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Order matters here. Illegal characters are removed and the working period is checked before
    ''' anything is written. The old rows are deleted before the new ones are inserted, and the base
    ''' store runs last.
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As QuataVik.Core.StoreRequest)
        MyBase.RemoveIllegalChars()

        If Not BOS.ConvertMode Then
            ' Checks DocDate against the working period, with Date passed as the field name; this
            ' is skipped in convert mode.
            BOS.CS().CheckWorkingPeriod(DocDate, True, "Date")
        End If

        ' When ProcessStoreMode returns True, Store ends here, and neither the row tables nor the
        ' base store are touched.
        If ProcessStoreMode(sr) Then
            Exit Sub
        End If

        ' The rows of a document already in the database are deleted and inserted again in full,
        ' so edits, removals and reorderings all reach the tables.
        If StoredInDb Then
            DeleteFAStockTakingAndFASurplusList()
        End If

        ' One counter numbers both lists: it starts at 0 here and is reset before the surplus
        ' loop.
        Dim mNumerator As Int16 = 0
        If FAStockTakingList.Count <> 0 Then
            For Each mFAStockTakingLine As FAStockTakingSpecificationRow In FAStockTakingList
                ' Each row gets its own command and one call to the insert procedure.
                Using mCmd As New SqlClient.SqlCommand()
                    mCmd.Connection = BOS.Connection()
                    mCmd.CommandType = CommandType.StoredProcedure
                    mCmd.CommandText = "asp_addFAStockTakingList"

                    With mCmd
                        .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                        ' The id is taken from the code each time. In convert mode, a code that
                        ' yields -1 gets a new asset created from the code and name, and that new
                        ' id is stored.
                        mFAStockTakingLine.InvNumID = modDocs.GetInvNumIDFromInvNumCode(BOS, mFAStockTakingLine.InvNumCode)
                        If BOS.ConvertMode Then
                            If mFAStockTakingLine.InvNumID = -1 Then
                                mFAStockTakingLine.InvNumID = modDocs.GetNewInvNumDocument(BOS, mFAStockTakingLine.InvNumCode, mFAStockTakingLine.InvNumName)
                            End If
                        End If

                        .Parameters.Add("@InvNumID", SqlDbType.Int).Value = mFAStockTakingLine.InvNumID
                        .Parameters.Add("@AccQuantity", SqlDbType.Money).Value = mFAStockTakingLine.AccQuantity
                        .Parameters.Add("@ActualQuantity", SqlDbType.Money).Value = mFAStockTakingLine.ActualQuantity
                        .Parameters.Add("@AccValue", SqlDbType.Money).Value = mFAStockTakingLine.AccValue
                        .Parameters.Add("@ActualValue", SqlDbType.Money).Value = mFAStockTakingLine.ActualValue
                        ' RowNum is rewritten with the list position, so the stored order follows
                        ' the list order; the third row, for example, gets 2.
                        mFAStockTakingLine.RowNum = mNumerator
                        .Parameters.Add("@RowNum", SqlDbType.SmallInt).Value = mFAStockTakingLine.RowNum

                        .ExecuteNonQuery()
                    End With
                End Using
                mNumerator = mNumerator + 1
            Next
        End If

        If FASurplusList.Count <> 0 Then
            ' Restarted, so surplus rows are also numbered from 0, whatever the stock-taking
            ' count.
            mNumerator = 0
            For Each mFASurplusLine As FASurplusSpecificationRow In FASurplusList
                Using mCmd As New SqlClient.SqlCommand()
                    mCmd.Connection = BOS.Connection()
                    mCmd.CommandType = CommandType.StoredProcedure
                    mCmd.CommandText = "asp_addFASurplusList"

                    With mCmd
                        .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                        ' Surplus rows are stored by code and name, with no asset id lookup and no
                        ' asset creation.
                        .Parameters.Add("@InvNumCode", SqlDbType.NVarChar, 12).Value = mFASurplusLine.InvNumCode
                        .Parameters.Add("@InvNumName", SqlDbType.NVarChar, 50).Value = mFASurplusLine.InvNumName
                        .Parameters.Add("@ActualValue", SqlDbType.Money).Value = mFASurplusLine.ActualValue
                        .Parameters.Add("@MakeYear", SqlDbType.SmallInt).Value = mFASurplusLine.MakeYear
                        .Parameters.Add("@SerialNum", SqlDbType.NVarChar, 20).Value = mFASurplusLine.SerialNum
                        .Parameters.Add("@Passport", SqlDbType.NVarChar, 25).Value = mFASurplusLine.Passport
                        mFASurplusLine.RowNum = mNumerator
                        .Parameters.Add("@RowNum", SqlDbType.SmallInt).Value = mFASurplusLine.RowNum

                        .ExecuteNonQuery()
                    End With
                End Using
                mNumerator = mNumerator + 1
            Next
        End If

        ' Called after both row tables have been written.
        MyBase.Store(sr)
    End Sub

    ''' <summary>
    ''' Only a full delete removes the row tables; otherwise the rows stay and only the base delete
    ''' runs.
    ''' </summary>
    Public Overrides Sub Delete(Optional ByVal IsFullDelete As Boolean = False)
        If IsFullDelete Then
            DeleteFAStockTakingAndFASurplusList()
        End If
        MyBase.Delete(IsFullDelete)
    End Sub

    Private Sub DeleteFAStockTakingAndFASurplusList()
        Using mCmd As New SqlClient.SqlCommand()
            mCmd.Connection = BOS.Connection()
            mCmd.CommandType = CommandType.StoredProcedure
            mCmd.CommandText = "asp_deleteFAStockTakingList"

            With mCmd
                .Parameters.Add("@ISN", SqlDbType.UniqueIdentifier).Value = ISN
                .ExecuteNonQuery()
                .CommandText = "asp_deleteFASurplusList"
                .ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Each stock-taking and surplus row is copied through the row's own Clone into a new row
    ''' object.
    ''' </summary>
    Friend Overrides Function Clone() As Document
        ' Built with the one-argument constructor, so nothing is loaded. The header fields below
        ' and both row lists are copied, and ISN is not copied.
        Dim mClone As New FAStockTaking(BOS)
        With mClone
            .DocDate = DocDate
            .DocNum = DocNum
            .FADepartment = FADepartment
            .ResponsePersonCode = ResponsePersonCode
            .FAAccounting = FAAccounting
            .Comment = Comment

            For Each FaStockTakingUnit As FAStockTakingSpecificationRow In FAStockTakingList
                Dim CloneFaStockTakingListUnit As New FAStockTakingSpecificationRow()
                FaStockTakingUnit.Clone(CloneFaStockTakingListUnit)
                mClone.FAStockTakingList.Add(CloneFaStockTakingListUnit)
            Next
            For Each FaSurplusUnit As FASurplusSpecificationRow In FASurplusList
                Dim CloneFaSurplusListUnit As New FASurplusSpecificationRow()
                FaSurplusUnit.Clone(CloneFaSurplusListUnit)
                mClone.FASurplusList.Add(CloneFaSurplusListUnit)
            Next
        End With
        Return mClone
    End Function

    ''' <summary>
    ''' Builds one exchange document. The Acc amounts are exported as Estimated ones, and RowNum,
    ''' InvNumID and IncomeDate are not exported.
    ''' </summary>
    Public Overrides Function PrepareToExport() As QuataVik.Core.Exchange.ExchangeBase()
        Dim exchDoc As New QuataVik.Accountant.BusinessObjects.Exchange.FAStockTaking()

        With exchDoc
            .DocumentNumber = DocNum
            .DocumentDate = DocDate
            .Department = FADepartment
            .PersonInChargeCode = ResponsePersonCode
            .Accounting = FAAccounting
            .Comment = Comment
            .CommissionHeadName = CommissionHeadName
            .CommissionHeadPosition = CommissionHeadPosition
            .CommissionMember1Name = CommissionMember1Name
            .CommissionMember1Position = CommissionMember1Position
            .CommissionMember2Name = CommissionMember2Name
            .CommissionMember2Position = CommissionMember2Position

            ' An empty list leaves the exchange list unassigned rather than setting it to an empty
            ' list.
            If FAStockTakingList.Count <> 0 Then
                Dim exchFAStockTaking As BusinessObjects.Exchange.FAStockTakingSpecificationRow
                .FAStockTakingList = New List(Of BusinessObjects.Exchange.FAStockTakingSpecificationRow)()
                For Each FAStockTakingUnit As FAStockTakingSpecificationRow In FAStockTakingList
                    exchFAStockTaking = New BusinessObjects.Exchange.FAStockTakingSpecificationRow
                    exchFAStockTaking.InvNumCode = FAStockTakingUnit.InvNumCode
                    exchFAStockTaking.EstimatedQuantity = FAStockTakingUnit.AccQuantity
                    exchFAStockTaking.EstimatedValue = FAStockTakingUnit.AccValue
                    exchFAStockTaking.ActualQuantity = FAStockTakingUnit.ActualQuantity
                    exchFAStockTaking.ActualValue = FAStockTakingUnit.ActualValue
                    .FAStockTakingList.Add(exchFAStockTaking)
                Next
            End If

            If FASurplusList.Count <> 0 Then
                Dim exchFASurPlus As BusinessObjects.Exchange.FASurplusSpecificationRow
                .FASurPlusList = New List(Of BusinessObjects.Exchange.FASurplusSpecificationRow)()
                For Each FaSurPlusUnit As FASurplusSpecificationRow In FASurplusList
                    exchFASurPlus = New BusinessObjects.Exchange.FASurplusSpecificationRow
                    exchFASurPlus.InvNumCode = FaSurPlusUnit.InvNumCode
                    exchFASurPlus.Name = FaSurPlusUnit.InvNumName
                    exchFASurPlus.ActualValue = FaSurPlusUnit.ActualValue
                    exchFASurPlus.MakeYear = FaSurPlusUnit.MakeYear
                    exchFASurPlus.SerialNum = FaSurPlusUnit.SerialNum
                    exchFASurPlus.Passport = FaSurPlusUnit.Passport
                    .FASurPlusList.Add(exchFASurPlus)
                Next
            End If

            ' IsDraft takes IsDraftOrDeleted rather than a plain draft flag, and IsDeleted is set
            ' separately.
            .IsDraft = IsDraftOrDeleted
            .IsDeleted = IsDeleted
        End With

        ' Returned as a one-element array of the exchange base type.
        Return New QuataVik.Core.Exchange.ExchangeBase() {exchDoc}
    End Function

End Class
