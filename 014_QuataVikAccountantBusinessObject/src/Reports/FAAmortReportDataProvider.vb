' Builds and runs a report query that totals depreciation amounts per fixed asset over a date
' range, and turns each result record into a report row. The constructor loads the calculation
' captions and refreshes the fixed-asset type cache. MakeSQLCommand then builds the query from the
' filter properties, so those must be set first. BeforeFillRows caches column ordinals from the
' reader, and ProcessDataReaderRow depends on them being set before it maps each record into a
' DataRow. WChessRow is a separate row type for employee data with fixed fields plus a bag of
' named decimal amounts.
Imports System.Data.SqlClient
Imports System.Text
Imports QuataVik.Core

Imports QuataVik.Accountant.Enums.Enums
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Operations
Imports QuataVik.Accountant.BusinessObjects.Extensions

Namespace Reports

    ''' <summary>
    ''' Holds one employee's fixed fields and totals, plus any number of extra decimal amounts
    ''' addressed by name without regard to letter case.
    ''' </summary>
    Public Class WChessRow
        Implements IDynamicValue

        Private _EmplID As Integer
        Public Property EmplID As Integer
            Get
                Return _EmplID
            End Get
            Set(ByVal value As Integer)
                _EmplID = value
            End Set
        End Property

        Private _Department As String
        Public Property Department As String
            Get
                Return _Department
            End Get
            Set(ByVal value As String)
                _Department = value
            End Set
        End Property


        Private _EmplTabCode As String
        Public Property EmplTabCode As String
            Get
                Return _EmplTabCode
            End Get
            Set(ByVal value As String)
                _EmplTabCode = value
            End Set
        End Property

        Private _EmployeeName As String
        Public Property EmployeeName As String
            Get
                Return _EmployeeName
            End Get
            Set(ByVal value As String)
                _EmployeeName = value
            End Set
        End Property

        Private _PositionCode As String
        Public Property PositionCode As String
            Get
                Return _PositionCode
            End Get
            Set(ByVal value As String)
                _PositionCode = value
            End Set
        End Property


        Private _Position As String
        Public Property Position As String
            Get
                Return _Position
            End Get
            Set(ByVal value As String)
                _Position = value
            End Set
        End Property

        Private _SocCardNum As String
        Public Property SocCardNum As String
            Get
                Return _SocCardNum
            End Get
            Set(ByVal value As String)
                _SocCardNum = value
            End Set
        End Property

        Private _TotalFees As Decimal
        Public Property TotalFees As Decimal
            Get
                Return _TotalFees
            End Get
            Set(ByVal value As Decimal)
                _TotalFees = value
            End Set
        End Property

        Private _TotalHolds As Decimal
        Public Property TotalHolds As Decimal
            Get
                Return _TotalHolds
            End Get
            Set(ByVal value As Decimal)
                _TotalHolds = value
            End Set
        End Property

        ''' <summary>
        ''' Names are lowercased on both get and set, so "Bonus" and "BONUS" reach the same entry.
        ''' Reading an unknown name returns 0 and adds nothing. Setting either overwrites the entry
        ''' or adds it. Example: set "Bonus" to 5, then read "BONUS" to get 5; reading "Other" gives
        ''' 0.
        ''' </summary>
        Default Public Property DynamicValue(ByVal name As String) As Decimal

            Get
                ' ToLower without a culture uses the current culture, and a null name throws here
                ' before any lookup.
                name = name.ToLower

                Dim result As Decimal
                If dictionary.ContainsKey(name) Then
                    result = dictionary.Item(name)
                Else
                    result = 0D
                End If

                Return result
            End Get

            Set(ByVal value As Decimal)

                name = name.ToLower

                If dictionary.ContainsKey(name) Then
                    dictionary.Item(name) = value
                    Return
                End If

                dictionary.Add(name, value)

            End Set

        End Property

        ''' <summary>
        ''' Keys are always stored lowercased, so entries should only be reached through
        ''' DynamicValue.
        ''' </summary>
        Dim dictionary As New Dictionary(Of String, Decimal)

        ''' <summary>
        ''' Returns the amount boxed as Decimal, which is 0 for names never set.
        ''' </summary>
        Public Function GetDynamicValue(name As String) As Object Implements IDynamicValue.GetDynamicValue
            Return DynamicValue(name)
        End Function
    End Class

    ''' <summary>
    ''' Every filter property is read inside MakeSQLCommand, so changes take effect only when the
    ''' next command is built.
    ''' </summary>
    Public Class FAAmortReportDataProvider
        Inherits DataProviderBase(Of FAAmortReportDataProvider.DataRow, BusinessObjectsServer)

#Region "Properties"

        Private _StartDate As Date
        Public Property StartDate As Date
            Get
                Return _StartDate
            End Get
            Set(ByVal value As Date)
                _StartDate = value
            End Set
        End Property


        Private _EndDate As Date
        Public Property EndDate As Date
            Get
                Return _EndDate
            End Get
            Set(ByVal value As Date)
                _EndDate = value
            End Set
        End Property

        ''' <summary>
        ''' A positive value restricts the report to that one asset and makes Type ignored.
        ''' </summary>
        Private _InvNumID As Integer
        Public Property InvNumID As Integer
            Get
                Return _InvNumID
            End Get
            Set(ByVal value As Integer)
                _InvNumID = value
            End Set
        End Property


        ''' <summary>
        ''' Checked for the characters "1" and "2": "1" adds the fFINDEPSUM totals, "2" the
        ''' fTAXDEPSUM totals, and "12" adds both.
        ''' </summary>
        Private _Calc As String = ""
        Public Property Calc As String
            Get
                Return _Calc
            End Get
            Set(ByVal value As String)
                _Calc = value
            End Set
        End Property

        ''' <summary>
        ''' Fixed-asset type code. When non-blank and InvNumID is not positive, it limits the report
        ''' to that type and the types under it.
        ''' </summary>
        Private _Type As String = ""
        Public Property Type As String
            Get
                Return _Type
            End Get
            Set(ByVal value As String)
                _Type = value
            End Set
        End Property


#End Region

        ''' <summary>
        ''' Filled by BeforeFillRows from column names and then reused for every record, so the
        ''' SELECT column order can change freely.
        ''' </summary>
        Private fCardOrdinal As Integer
        Private fInvNumCodeOrdinal As Integer
        Private fCaptionOrdinal As Integer
        Private fCalcOrdinal As Integer
        Private fDeprAmtOrdinal As Integer
        Private fTypeOrdinal As Integer
        Private fGroupOrdinal As Integer
        Private fDateInOrdinal As Integer


        ''' <summary>
        ''' Loaded once in the constructor and used to turn each fCALC key into a display caption.
        ''' </summary>
        Private faCalculations As FACalculationsDataProvider
        Friend Sub New(ByVal bos As BusinessObjectsServer)
            MyBase.New(bos)

            Me.LockMode = Core.LockReplacmentMode.ReadUnCommitted

            faCalculations = bos.Data.GetFACalculationsDataProviderInnerDir()
            ' Executed here so GetValueByKey already has its data when rows are mapped.
            faCalculations.Execute(Nothing)

            ' The schema is built from the nested DataRow type, which every row created in
            ' ProcessDataReaderRow receives.
            Schema = New MetaData.ExtendableRowSchema(GetType(DataRow))

            ' Refreshed before any query so the Type check in MakeSQLCommand and the per-row type
            ' lookup see current types.
            bos.Cache.FATypes.ReloadIfNecessary()

        End Sub


        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand

            ' Prepended to each half of the UNION, since each SELECT needs its own column list.
            Dim selectFieldsStr As String = " SELECT INV.fCARD, INV.fINVNUMCODE, INV.fCAPTION, INV.fTYPE, INV.fGROUP, INV.fDATEIN "

            ' Shared by both calculation SELECTs, so their joins, filters and grouping stay
            ' identical.
            Dim fromWhereStr As String = " FROM FAAMTLIST AS AMT WITH(#Lock#)" & _
                                             "    INNER JOIN FAOPERATIONS AS OPER WITH(#Lock#)" & _
                                             "            ON (AMT.fOPID = OPER.fOPID)" & _
                                             "    INNER JOIN FAINVNUM AS INV WITH(#Lock#)" & _
                                             "            ON (AMT.fINVNUMID = INV.fINVNUMID) "

            ' FATYPES is joined only for the type filter, which applies only when no single asset
            ' is selected.
            If InvNumID <= 0 Then
                If Not String.IsNullOrWhiteSpace(Type) Then
                    fromWhereStr += "   INNER JOIN FATYPES AS FT WITH(#Lock#)" & _
                                    "            ON (FT.fCODE = INV.fTYPE) "
                End If
            End If

            ' BETWEEN includes both ends, so operations dated exactly on StartDate or EndDate are
            ' counted.
            fromWhereStr += " WHERE OPER.fDATE BETWEEN @StartDate AND @EndDate "

            Dim command As New SqlClient.SqlCommand()

            With command
                ' Any ID of 0 or below, including -1, turns off the single-asset filter. A positive
                ' value filters on that ID and skips the type filter.
                If InvNumID > 0 Then
                    fromWhereStr += " AND AMT.fINVNUMID = @InvNumID "

                    .Parameters.Add("@InvNumID", SqlDbType.Int).Value = InvNumID
                Else
                    If Not String.IsNullOrWhiteSpace(Type) Then
                        ' The code is checked before the query is sent: an unknown code throws
                        ' with the trimmed code in the message.
                        Dim FAType As FATypesCacheRow = BOS.Cache.FATypes.GetFATypeByCode(Type, True)

                        If FAType Is Nothing Then
                            Throw New ASException(String.Format(Resources.Resources.FATypeCodeNotExist, Type.Trim()))
                        End If

                        ' Matches the type itself, or any type whose path begins with this type's
                        ' path plus "!". Example: path "A!B" gives the pattern "A!B!%", which
                        ' matches "A!B!C" but not "A!BX".
                        fromWhereStr += " AND (FT.fCODE = @FAType OR FT.fPATH LIKE @Path) "

                        .Parameters.Add("@FAType", SqlDbType.NChar, 3).Value = Type
                        .Parameters.Add("@Path", SqlDbType.NVarChar, 34).Value = FAType.Path.Trim() & "!%"
                    End If
                End If

                ' One result row per asset. The HAVING clauses appended next then drop assets
                ' whose total for that calculation is zero.
                fromWhereStr += " GROUP BY AMT.fINVNUMID, INV.fINVNUMCODE, INV.fCARD, INV.fCAPTION, INV.fTYPE, INV.fGROUP, INV.fDATEIN "

                Dim sumDeprAMT As String
                Dim sumDeprAMT1 As String

                Dim totalSQLStatement As String = selectFieldsStr

                ' Each SELECT tags its rows with the literal '1' or '2' in fCALC. This keeps an
                ' asset's two totals as separate rows, and that key later picks the caption.
                Dim selectSQLStatement1 As String = ", SUM(AMT.fFINDEPSUM) AS fDEPRAMT, '1' AS fCALC " & fromWhereStr & " HAVING SUM(AMT.fFINDEPSUM) <> 0 "
                Dim selectSQLStatement2 As String = ", SUM(AMT.fTAXDEPSUM) AS fDEPRAMT, '2' AS fCALC " & fromWhereStr & " HAVING SUM(AMT.fTAXDEPSUM) <> 0 "

                Dim totalCalcsStatement As String = ""

                ' Example: Calc "2" uses only the second SELECT; Calc "12" uses the first, then
                ' UNION, then the column list and the second SELECT.
                If Calc.Contains("1") Then
                    totalCalcsStatement = selectSQLStatement1
                End If

                If Calc.Contains("2") Then
                    If Not String.IsNullOrWhiteSpace(totalCalcsStatement) Then
                        ' UNION removes duplicate rows, but the differing fCALC literal keeps rows
                        ' from the two SELECTs from ever merging.
                        totalCalcsStatement &= " UNION " & selectFieldsStr & selectSQLStatement2
                    Else
                        totalCalcsStatement = selectSQLStatement2
                    End If
                End If

                ' The result is the column list, then the sum and calc columns, then FROM through
                ' HAVING, plus any UNION half.
                totalSQLStatement &= totalCalcsStatement

                .Connection = BOS.Connection
                .CommandTimeout = BOS.ReportQueryTimeout
                ' ORDER BY sorts the whole UNION result: by card, then inventory code, then
                ' calculation, so an asset's '1' and '2' totals come out next to each other.
                .CommandText = totalSQLStatement & " ORDER BY INV.fCARD, INV.fINVNUMCODE, fCALC "


                ' Both UNION halves use the same parameter names, so one value of each serves the
                ' whole statement. SmallDateTime keeps only minute precision.
                .Parameters.Add("@StartDate", SqlDbType.SmallDateTime).Value = StartDate
                .Parameters.Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate
            End With

            Return command

        End Function

        ''' <summary>
        ''' Column positions are looked up by name once per reader instead of once per record.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(ByVal reader As SqlDataReader)

            With reader

                fCardOrdinal = .GetOrdinal("fCARD")
                fInvNumCodeOrdinal = .GetOrdinal("fINVNUMCODE")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fCalcOrdinal = .GetOrdinal("fCALC")
                fDeprAmtOrdinal = .GetOrdinal("fDEPRAMT")
                fTypeOrdinal = .GetOrdinal("fTYPE")
                fGroupOrdinal = .GetOrdinal("fGROUP")
                fDateInOrdinal = .GetOrdinal("fDATEIN")

            End With

        End Sub

        ''' <summary>
        ''' Builds one DataRow per record and adds it. GetString and GetDateTime throw if a column
        ''' holds NULL.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(ByVal reader As SqlDataReader)

            Dim row As New DataRow(Schema)

            With row
                .Card = reader.GetString(fCardOrdinal)
                .InvNumCode = reader.GetString(fInvNumCodeOrdinal)
                .Caption = reader.GetString(fCaptionOrdinal)
                ' Turns the literal '1' or '2' from the query into its caption from the
                ' calculation list.
                .CalcCaption = faCalculations.GetValueByKey(reader.GetString(fCalcOrdinal))
                .DeprAMT = reader.GetDecimal(fDeprAmtOrdinal)
                .Type = reader.GetString(fTypeOrdinal)
                ' The type row is resolved now so ReferenceValue can answer type lookups without
                ' another query.
                .FATypeRow = BOS.Cache.FATypes.GetFATypeByCode(.Type, False)
                .Group = reader.GetString(fGroupOrdinal)
                .DateIn = reader.GetDateTime(fDateInOrdinal)
            End With

            AddRow(row)

        End Sub

        ''' <summary>
        ''' One asset's depreciation total for one calculation, together with the asset's
        ''' descriptive fields.
        ''' </summary>
        Public Class DataRow
            Inherits ExtendableRow

            Public Sub New(ByVal schema As MetaData.ExtendableRowSchema)
                MyBase.New(schema)
            End Sub

            Private _Card As String = ""
            Public Property Card As String
                Get
                    Return _Card
                End Get
                Set(ByVal value As String)
                    _Card = value
                End Set
            End Property

            Private _InvNumCode As String = ""
            Public Property InvNumCode As String
                Get
                    Return _InvNumCode
                End Get
                Set(ByVal value As String)
                    _InvNumCode = value
                End Set
            End Property


            Private _Caption As String = ""
            Public Property Caption As String
                Get
                    Return _Caption
                End Get
                Set(ByVal value As String)
                    _Caption = value
                End Set
            End Property

            Private _CalcCaption As String = ""
            Public Property CalcCaption As String
                Get
                    Return _CalcCaption
                End Get
                Set(ByVal value As String)
                    _CalcCaption = value
                End Set
            End Property

            Private _DeprAMT As Decimal
            Public Property DeprAMT As Decimal
                Get
                    Return _DeprAMT
                End Get
                Set(ByVal value As Decimal)
                    _DeprAMT = value
                End Set
            End Property

            Private _Type As String = ""
            Public Property Type As String
                Get
                    Return _Type
                End Get
                Set(ByVal value As String)
                    _Type = value
                End Set
            End Property

            Private _Group As String = ""
            Public Property [Group] As String
                Get
                    Return _Group
                End Get
                Set(ByVal value As String)
                    _Group = value
                End Set
            End Property
            Private _DateIn As Date
            Public Property DateIn As Date
                Get
                    Return _DateIn
                End Get
                Set(ByVal value As Date)
                    _DateIn = value
                End Set
            End Property

            Private _FATypeRow As FATypesCacheRow
            Public Property FATypeRow As FATypesCacheRow
                Get
                    Return _FATypeRow
                End Get
                Set(ByVal value As FATypesCacheRow)
                    _FATypeRow = value
                End Set
            End Property


            ''' <summary>
            ''' Any name beginning with "FAType" (case-sensitive) is passed to the cached type row
            ''' with Source. Other names, or a row without a type, give Nothing.
            ''' </summary>
            Public Overrides Function ReferenceValue(ByVal Name As String, ByVal Source As String) As Object

                If Name.StartsWith("FAType") Then
                    If FATypeRow IsNot Nothing Then
                        Return FATypeRow.GetReferenceValue(Source)
                    End If
                End If

                Return Nothing

            End Function

        End Class

    End Class

End Namespace
