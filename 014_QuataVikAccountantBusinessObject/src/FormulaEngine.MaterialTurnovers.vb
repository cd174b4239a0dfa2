' Formula functions for material turnovers: outflow totals, outflow by operation type, movements
' between storages, and sales. Each public function reads optional positional arguments from its
' ParamArray and turns the two date slots into a concrete period through GetStartDate and
' GetLastDate. It then hands everything to a lower-level calculation: MTTurnSum, MTTurnCount,
' GetMTTurnOperSum, GetMTTurnOperCount, the MTMoveSum and MTMoveCount overloads, or GetMTSaleSum.
' Each Group variant repeats the parsing of its single-code twin, expands group codes into
' material codes with BOS.CS.GetMTCodeByGroups, calls the same calculation once per code and adds
' the results in a Decimal. The functions declare only locals, and the order of slots in Arr
' differs per function, which is the contract callers must follow.
#Region "Imports"

Imports System.Data.SqlClient

Imports QuataVik.Accountant.BusinessObjects.Common.CommonConst

Imports QuataVik.Accountant.BusinessObjects.Common



Imports b2bClient

Imports QuataVik.Accountant.BusinessObjects.DataProviderManager


Imports System.Data.OleDb

Imports System.Runtime.InteropServices
#End Region

Partial Public Class FormulaEngine
#Region "Variables"
#End Region

#Region "Turnout"
    ''' <summary>
    ''' Անբաժանելի ելքի գումար
    ''' </summary>
    Public Function MTTurnOutSum(ByVal Materials As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double

        ' Unfilled slots keep these defaults: Nothing for the dates, empty strings for the
        ' filters, and, since SummaType has no initializer, the enum's default zero value.
        Dim SDate As Object = Nothing
        Dim LDate As Object = Nothing
        Dim BuhClass As String = ""
        Dim Partners As String = ""
        Dim SummaType As SummaTypes

        ' A ParamArray called with no extra arguments arrives as an empty array, so UBound gives
        ' -1, every slot test below fails and all defaults stand. The IsNothing guard covers an
        ' explicit Nothing passed for the whole array.
        If IsNothing(Arr) = False Then

            ' Slot order here is start date, end date, accounting class, partners, sum type. CDate
            ' throws on a value that cannot be converted to a date, so bad input fails the whole
            ' call rather than falling back to a default. Example: Arr with three items has UBound
            ' 2, so slots 0 to 2 are read and partners and sum type keep their defaults.
            If UBound(Arr) >= 0 Then : If IsNothing(Arr(0)) = False Then : SDate = CDate(Arr(0)) : End If : End If
            If UBound(Arr) >= 1 Then : If IsNothing(Arr(1)) = False Then : LDate = CDate(Arr(1)) : End If : End If

            If UBound(Arr) >= 2 Then
                If IsNothing(Arr(2)) = False Then
                    BuhClass = CStr(Arr(2))
                End If
            End If
            If UBound(Arr) >= 3 Then
                If IsNothing(Arr(3)) = False Then
                    Partners = CStr(Arr(3))
                End If
            End If
            If UBound(Arr) >= 4 Then
                If IsNothing(Arr(4)) = False Then
                    ' CShort narrows the value before it is assigned to the enum, so a value
                    ' outside the Short range raises an overflow exception instead of reaching
                    ' MTTurnSum.
                    SummaType = CShort(Arr(4))
                End If
            End If

        End If

        ' The possibly-Nothing date objects become concrete bounds only here; what period a
        ' Nothing produces is decided inside GetStartDate and GetLastDate, not by this function.
        Dim DStart As Date = GetStartDate(SDate)
        Dim DEnd As Date = GetLastDate(LDate)
        ' The trailing False is forwarded unchanged to MTTurnSum, and the result is converted to
        ' Double only at this return.
        Return CDbl(MTTurnSum(SummaType, DStart, DEnd, BuhClass, Materials, Partners, False))

    End Function

    ''' <summary>
    ''' Անբաժանելի խմբի համախառն ելք
    ''' </summary>
    Public Function MTGroupTurnOutSum(ByVal MTGroups As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double

        Dim SDate As Object = Nothing
        Dim LDate As Object = Nothing
        Dim BuhClass As String = ""
        Dim Partners As String = ""
        Dim SummaType As SummaTypes
        ' Summa accumulates in Decimal so per-material amounts are added without binary
        ' floating-point rounding, with a single CDbl conversion at the end.
        Dim Summa As Decimal = 0

        If IsNothing(Arr) = False Then

            If UBound(Arr) >= 0 Then : If IsNothing(Arr(0)) = False Then : SDate = CDate(Arr(0)) : End If : End If
            If UBound(Arr) >= 1 Then : If IsNothing(Arr(1)) = False Then : LDate = CDate(Arr(1)) : End If : End If

            If UBound(Arr) >= 2 Then
                If IsNothing(Arr(2)) = False Then
                    BuhClass = CStr(Arr(2))
                End If
            End If
            If UBound(Arr) >= 3 Then
                If IsNothing(Arr(3)) = False Then
                    Partners = CStr(Arr(3))
                End If
            End If
            If UBound(Arr) >= 4 Then
                If IsNothing(Arr(4)) = False Then
                    SummaType = CShort(Arr(4))
                End If
            End If

        End If

        Dim DStart As Date = GetStartDate(SDate)
        Dim DEnd As Date = GetLastDate(LDate)

        ' Group codes are expanded to material codes with a comma given as the separator, and
        ' every returned code is computed with the same period, accounting class, partners and sum
        ' type.
        Dim Materials As List(Of String) = BOS.CS.GetMTCodeByGroups(MTGroups, ",")
        For Each Material As String In Materials
            ' One call is made per returned code, so a code listed twice is added twice, and an
            ' empty list leaves Summa at 0, which is then returned.
            Summa += MTTurnSum(SummaType, DStart, DEnd, BuhClass, Material, Partners, False)
        Next
        Return CDbl(Summa)

    End Function

    ''' <summary>
    ''' Անբաժանելի ելքի որակական
    ''' </summary>
    Public Function MTTurnOutCount(ByVal Materials As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double

        ' Count variants read no sum type: the slots are start date, end date, accounting class
        ' and partners, and anything past index 3 is ignored.
        Dim SDate As Object = Nothing
        Dim LDate As Object = Nothing
        Dim BuhClass As String = ""
        Dim Partners As String = ""

        If IsNothing(Arr) = False Then

            If UBound(Arr) >= 0 Then : If IsNothing(Arr(0)) = False Then : SDate = CDate(Arr(0)) : End If : End If
            If UBound(Arr) >= 1 Then : If IsNothing(Arr(1)) = False Then : LDate = CDate(Arr(1)) : End If : End If

            If UBound(Arr) >= 2 Then
                If IsNothing(Arr(2)) = False Then
                    BuhClass = CStr(Arr(2))
                End If
            End If
            If UBound(Arr) >= 3 Then
                If IsNothing(Arr(3)) = False Then
                    Partners = CStr(Arr(3))
                End If
            End If

        End If

        Dim DStart As Date = GetStartDate(SDate)
        Dim DEnd As Date = GetLastDate(LDate)
        ' Same flow as MTTurnOutSum, but through MTTurnCount, which takes no sum type; the
        ' trailing False is again forwarded unchanged.
        Return CDbl(MTTurnCount(DStart, DEnd, BuhClass, Materials, Partners, False))

    End Function

    ''' <summary>
    ''' Անբաժանելի խմբի համախառն ելք
    ''' </summary>
    Public Function MTGroupTurnOutCount(ByVal MTGroups As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double

        Dim SDate As Object = Nothing
        Dim LDate As Object = Nothing
        Dim BuhClass As String = ""
        Dim Partners As String = ""
        ' Quantities are summed in Decimal too before the Double conversion. Example: codes A and
        ' B with counts 2 and 3.5 give 5.5.
        Dim Summa As Decimal = 0

        If IsNothing(Arr) = False Then

            If UBound(Arr) >= 0 Then : If IsNothing(Arr(0)) = False Then : SDate = CDate(Arr(0)) : End If : End If
            If UBound(Arr) >= 1 Then : If IsNothing(Arr(1)) = False Then : LDate = CDate(Arr(1)) : End If : End If

            If UBound(Arr) >= 2 Then
                If IsNothing(Arr(2)) = False Then
                    BuhClass = CStr(Arr(2))
                End If
            End If
            If UBound(Arr) >= 3 Then
                If IsNothing(Arr(3)) = False Then
                    Partners = CStr(Arr(3))
                End If
            End If

        End If

        Dim DStart As Date = GetStartDate(SDate)
        Dim DEnd As Date = GetLastDate(LDate)


        Dim Materials As List(Of String) = BOS.CS.GetMTCodeByGroups(MTGroups, ",")
        For Each Material As String In Materials
            Summa += MTTurnCount(DStart, DEnd, BuhClass, Material, Partners, False)
        Next
        Return CDbl(Summa)

    End Function
#End Region

#Region "Տեղաշարժ Ելք"
    ''' <summary>
    ''' Անբաժանելի ցանկացած փաստաթղթում տեղափոխելու տեսակի գործողությամբ ելքի գումարը
    ''' </summary>
    Public Function MTTurnOperSum(ByVal Materials As String, ByVal OpType As String,
                        ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double

        ' Operation variants take the operation type as a fixed parameter and have no partners
        ' slot, so the sum type moves up to index 3.
        Dim SDate As Object = Nothing
        Dim LDate As Object = Nothing
        Dim BuhClass As String = ""
        Dim SummaType As SummaTypes

        If IsNothing(Arr) = False Then
            If UBound(Arr) >= 0 Then : If IsNothing(Arr(0)) = False Then : SDate = CDate(Arr(0)) : End If : End If
            If UBound(Arr) >= 1 Then : If IsNothing(Arr(1)) = False Then : LDate = CDate(Arr(1)) : End If : End If

            If UBound(Arr) >= 2 Then
                If IsNothing(Arr(2)) = False Then
                    BuhClass = CStr(Arr(2))
                End If
            End If
            If UBound(Arr) >= 3 Then
                If IsNothing(Arr(3)) = False Then
                    ' Index 3 is partners in the turnover functions but the sum type here.
                    ' Arguments passed in turnover order would therefore send a partner code
                    ' through CShort, which throws on a non-numeric value.
                    SummaType = CShort(Arr(3))
                End If
            End If
        End If

        Dim DStart As Date = GetStartDate(SDate)
        Dim DEnd As Date = GetLastDate(LDate)

        ' GetMTTurnOperSum expects the sum type first, then material, operation type, period and
        ' class, an order different from this function's own parameters.
        Return CDbl(GetMTTurnOperSum(SummaType, Materials, OpType, DStart, DEnd, BuhClass))
    End Function

    ''' <summary>
    '''  Անբաժանելի խմբի համախառն տեղափոխելու տեսակի գործողությամբ ելքի գումարը
    ''' </summary>
    Public Function MTGroupTurnOperSum(ByVal MTGroups As String, ByVal OpType As String,
                                       ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double

        Dim SDate As Object = Nothing
        Dim LDate As Object = Nothing
        Dim BuhClass As String = ""
        Dim SummaType As SummaTypes
        Dim Summa As Decimal = 0

        If IsNothing(Arr) = False Then
            If UBound(Arr) >= 0 Then : If IsNothing(Arr(0)) = False Then : SDate = CDate(Arr(0)) : End If : End If
            If UBound(Arr) >= 1 Then : If IsNothing(Arr(1)) = False Then : LDate = CDate(Arr(1)) : End If : End If

            If UBound(Arr) >= 2 Then
                If IsNothing(Arr(2)) = False Then
                    BuhClass = CStr(Arr(2))
                End If
            End If
            If UBound(Arr) >= 3 Then
                If IsNothing(Arr(3)) = False Then
                    SummaType = CShort(Arr(3))
                End If
            End If
        End If

        Dim DStart As Date = GetStartDate(SDate)
        Dim DEnd As Date = GetLastDate(LDate)

        ' Each expanded code is passed with the same OpType and period, so the group total is the
        ' plain sum of per-material operation amounts.
        Dim Materials As List(Of String) = BOS.CS.GetMTCodeByGroups(MTGroups, ",")
        For Each Material As String In Materials
            Summa += GetMTTurnOperSum(SummaType, Material, OpType, DStart, DEnd, BuhClass)
        Next
        Return CDbl(Summa)

    End Function


    ''' <summary>
    ''' Անբաժանելի ցանկացած փաստաթղթում տեղափոխելու տեսակի գործողությամբ ելքի քանակը
    ''' </summary>
    Public Function MTTurnOperCount(ByVal Materials As String, ByVal OpType As String,
                        ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double

        ' Only start date, end date and accounting class are read; further slots are ignored.
        Dim SDate As Object = Nothing
        Dim LDate As Object = Nothing
        Dim BuhClass As String = ""

        If IsNothing(Arr) = False Then
            If UBound(Arr) >= 0 Then : If IsNothing(Arr(0)) = False Then : SDate = CDate(Arr(0)) : End If : End If
            If UBound(Arr) >= 1 Then : If IsNothing(Arr(1)) = False Then : LDate = CDate(Arr(1)) : End If : End If

            If UBound(Arr) >= 2 Then
                If IsNothing(Arr(2)) = False Then
                    BuhClass = CStr(Arr(2))
                End If
            End If
        End If

        Dim DStart As Date = GetStartDate(SDate)
        Dim DEnd As Date = GetLastDate(LDate)

        Return CDbl(GetMTTurnOperCount(Materials, OpType, DStart, DEnd, BuhClass))
    End Function

    ''' <summary>
    '''  Անբաժանելի խմբի համախառն տեղափոխելու տեսակի գործողությամբ ելքի քանակը
    ''' </summary>
    Public Function MTGroupTurnOperCount(ByVal MTGroups As String, ByVal OpType As String,
                                       ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double

        Dim SDate As Object = Nothing
        Dim LDate As Object = Nothing
        Dim BuhClass As String = ""
        Dim Summa As Decimal = 0

        If IsNothing(Arr) = False Then
            If UBound(Arr) >= 0 Then : If IsNothing(Arr(0)) = False Then : SDate = CDate(Arr(0)) : End If : End If
            If UBound(Arr) >= 1 Then : If IsNothing(Arr(1)) = False Then : LDate = CDate(Arr(1)) : End If : End If

            If UBound(Arr) >= 2 Then
                If IsNothing(Arr(2)) = False Then
                    BuhClass = CStr(Arr(2))
                End If
            End If
        End If

        Dim DStart As Date = GetStartDate(SDate)
        Dim DEnd As Date = GetLastDate(LDate)

        ' Quantities per code are summed exactly as in MTGroupTurnOutCount; a duplicated code adds
        ' its count twice.
        Dim Materials As List(Of String) = BOS.CS.GetMTCodeByGroups(MTGroups, ",")
        For Each Material As String In Materials
            Summa += GetMTTurnOperCount(Material, OpType, DStart, DEnd, BuhClass)
        Next
        Return CDbl(Summa)

    End Function

#End Region

#Region "Տեղաշարժ"
    ''' <summary>
    ''' Անբաժանելի տեղափոխության գումարը
    ''' </summary>
    ''' <param name="Materials">Անբաժանելի ծածկագիր</param>
    ''' <param name="StorageIn">Սկզբնակետ</param>
    ''' <param name="StorageOut">Վերջնակետ</param>
    ''' <param name="Arr">Սկզբի ամսաթիվ, Ավարտ ամսաթվ</param>
    Public Function MTMoveSum(ByVal Materials As String, ByVal StorageIn As String, ByVal StorageOut As String,
                              ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double

        ' Movement functions take the two storages as fixed parameters, so Arr holds only start
        ' date, end date and, at index 2, the sum type.
        Dim SDate As Object = Nothing
        Dim LDate As Object = Nothing
        Dim SummaType As SummaTypes
        If IsNothing(Arr) = False Then
            If UBound(Arr) >= 0 Then : If IsNothing(Arr(0)) = False Then : SDate = CDate(Arr(0)) : End If : End If
            If UBound(Arr) >= 1 Then : If IsNothing(Arr(1)) = False Then : LDate = CDate(Arr(1)) : End If : End If
            ' The sum type sits at index 2 here, where turnover functions expect an accounting
            ' class, so it goes through CShort with the same overflow and conversion failures.
            If UBound(Arr) >= 2 Then : If IsNothing(Arr(2)) = False Then : SummaType = CShort(Arr(2)) : End If : End If
        End If
        Dim DStart As Date = GetStartDate(SDate)
        Dim DEnd As Date = GetLastDate(LDate)
        ' This resolves to a different MTMoveSum overload, selected by its leading SummaTypes
        ' argument. The material code moves to the last position, while the two storage arguments
        ' keep their order.
        Return CDbl(MTMoveSum(SummaType, StorageIn, StorageOut, DStart, DEnd, Materials))

    End Function

    ''' <summary>
    ''' Անբաժանելի խմբի տեղափոխությունների գումարը
    ''' </summary>
    ''' <param name="MTGroups">Անբաժանելի խմբի ծածկագիր</param>
    ''' <param name="StorageIn">Սկզբնակետ</param>
    ''' <param name="StorageOut">Վերջնակետ</param>
    ''' <param name="Arr">Սկզբի ամսաթիվ, Ավարտ ամսաթվ</param>
    Public Function MTGroupMoveSum(ByVal MTGroups As String, ByVal StorageIn As String, ByVal StorageOut As String,
                              ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double

        Dim SDate As Object = Nothing
        Dim LDate As Object = Nothing
        Dim SummaType As SummaTypes
        Dim Summa As Decimal = 0
        If IsNothing(Arr) = False Then
            If UBound(Arr) >= 0 Then : If IsNothing(Arr(0)) = False Then : SDate = CDate(Arr(0)) : End If : End If
            If UBound(Arr) >= 1 Then : If IsNothing(Arr(1)) = False Then : LDate = CDate(Arr(1)) : End If : End If
            If UBound(Arr) >= 2 Then : If IsNothing(Arr(2)) = False Then : SummaType = CShort(Arr(2)) : End If : End If
        End If
        Dim DStart As Date = GetStartDate(SDate)
        Dim DEnd As Date = GetLastDate(LDate)
        Dim Materials As List(Of String) = BOS.CS.GetMTCodeByGroups(MTGroups, ",")
        For Each Material As String In Materials
            ' The per-code overload is called with identical storages, period and sum type for
            ' every material in the groups.
            Summa += MTMoveSum(SummaType, StorageIn, StorageOut, DStart, DEnd, Material)
        Next
        Return CDbl(Summa)

    End Function

    ''' <summary>
    ''' Անբաժանելի տեղափոխության քանակը
    ''' </summary>
    ''' <param name="Materials">Անբաժանելի ծածկագիր</param>
    ''' <param name="StorageIn">Սկզբնակետ</param>
    ''' <param name="StorageOut">Վերջնակետ</param>
    ''' <param name="Arr">Սկզբի ամսաթիվ, Ավարտ ամսաթվ</param>
    Public Function MTMoveCount(ByVal Materials As String, ByVal StorageIn As String, ByVal StorageOut As String,
                              ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double

        ' Only the two date slots are read; any extra arguments are ignored.
        Dim SDate As Object = Nothing
        Dim LDate As Object = Nothing

        If IsNothing(Arr) = False Then
            If UBound(Arr) >= 0 Then : If IsNothing(Arr(0)) = False Then : SDate = CDate(Arr(0)) : End If : End If
            If UBound(Arr) >= 1 Then : If IsNothing(Arr(1)) = False Then : LDate = CDate(Arr(1)) : End If : End If

        End If

        Dim DStart As Date = GetStartDate(SDate)
        Dim DEnd As Date = GetLastDate(LDate)
        ' This calls the MTMoveCount overload that starts with the storage strings and takes the
        ' material code last; it has no sum type.
        Return CDbl(MTMoveCount(StorageIn, StorageOut, DStart, DEnd, Materials))

    End Function

    ''' <summary>
    ''' Անբաժանելի խմբի տեղափոխությունների քանակը
    ''' </summary>
    ''' <param name="MTGroups">Անբաժանելի խմբի ծածկագիր</param>
    ''' <param name="StorageIn">Սկզբնակետ</param>
    ''' <param name="StorageOut">Վերջնակետ</param>
    ''' <param name="Arr">Սկզբի ամսաթիվ, Ավարտ ամսաթվ</param>
    Public Function MTGroupMoveCount(ByVal MTGroups As String, ByVal StorageIn As String, ByVal StorageOut As String,
                              ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double

        Dim SDate As Object = Nothing
        Dim LDate As Object = Nothing
        Dim Summa As Decimal = 0
        If IsNothing(Arr) = False Then
            If UBound(Arr) >= 0 Then : If IsNothing(Arr(0)) = False Then : SDate = CDate(Arr(0)) : End If : End If
            If UBound(Arr) >= 1 Then : If IsNothing(Arr(1)) = False Then : LDate = CDate(Arr(1)) : End If : End If

        End If
        Dim DStart As Date = GetStartDate(SDate)
        Dim DEnd As Date = GetLastDate(LDate)

        Dim Materials As List(Of String) = BOS.CS.GetMTCodeByGroups(MTGroups, ",")
        For Each Material As String In Materials
            ' A code returned more than once by the group expansion contributes its count more
            ' than once, and an empty expansion returns 0.
            Summa += MTMoveCount(StorageIn, StorageOut, DStart, DEnd, Material)
        Next
        Return CDbl(Summa)

    End Function
#End Region

#Region "Վաճառքը"
    ''' <summary>
    ''' Անբաժանելի վաճառքը
    ''' </summary>
    ''' <param name="bGetQty">True եթե վերադարձվում է որակական արտահայտությունը հակառակ դեպքում՝ դրամային</param>
    ''' <param name="Materials">Անբաժանելի ծածկագիր</param>
    ''' <param name="Arr">Սկզբի ամսաթիվ, Ավարտ ամսաթվ, Գործող դրամանիշ, Գույք գնորդի ծածկագիր, Գումարի տեսակ</param>
    Public Function MTSaleSum(ByVal bGetQty As Boolean, ByVal Materials As String, ByVal ParamArray Arr() As Object) As <MarshalAs(UnmanagedType.R8)> Double
        ' bGetQty is forwarded unchanged to GetMTSaleSum, so this one function serves both the
        ' quantity and the amount result. Slots are start date, end date, currency, partner and
        ' sum type.
        Dim SDate As Object = Nothing
        Dim LDate As Object = Nothing
        Dim Cur As String = ""
        Dim Partner As String = ""
        Dim SummaType As SummaTypes

        If IsNothing(Arr) = False Then
            If UBound(Arr) >= 0 Then : If IsNothing(Arr(0)) = False Then : SDate = CDate(Arr(0)) : End If : End If
            If UBound(Arr) >= 1 Then : If IsNothing(Arr(1)) = False Then : LDate = CDate(Arr(1)) : End If : End If
            ' Currency and partner default to empty strings when their slots are missing or
            ' Nothing.
            If UBound(Arr) >= 2 Then : If IsNothing(Arr(2)) = False Then : Cur = CStr(Arr(2)) : End If : End If
            If UBound(Arr) >= 3 Then : If IsNothing(Arr(3)) = False Then : Partner = CStr(Arr(3)) : End If : End If
            ' As in the turnover functions, CShort converts the sum type and throws on a
            ' non-numeric or out-of-range value.
            If UBound(Arr) >= 4 Then : If IsNothing(Arr(4)) = False Then : SummaType = CShort(Arr(4)) : End If : End If

        End If
        Dim DStart As Date = GetStartDate(SDate)
        Dim DEnd As Date = GetLastDate(LDate)

        ' The empty string between currency and partner is a fixed argument; callers cannot set it
        ' through Arr.
        Return CDbl(GetMTSaleSum(bGetQty, SummaType, Materials, DStart, DEnd, Cur, "", Partner))

    End Function
#End Region
End Class
