' Builds opening-balance, turnover and closing-balance rows for one synthetic account, broken down
' by partner, by first or second analytic code, or by combinations of these. Each public turnover
' method follows the same path. First, a key list is built: a private ACCREST query here, or a
' helper defined elsewhere in the class. Then, for each key, a shared turnover routine fills eight
' Decimal outputs, which are copied into a new PartnersTurnOverDataProvider.DataRow. The key lists
' use PartnersRemainsDataProvider.DataRow as a carrier, so the PartID and analytic codes set or
' left unset there decide what the turnover routine is asked for. All queries run on
' myBOS.Connection with myBOS.ReportQueryTimeout.
Imports System.Data.SqlClient
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Core

Partial Public Class CommonServices
    Inherits CommonServicesBase

#Region " Declarations "



#End Region 'Declarations

#Region "Получение остатков по контрагенту (используется в взаимозачетах и обработках)"

    ''' <summary>
    ''' Получение оcтатков контрагентов по счетам
    ''' </summary>
    ''' <param name="SyntheticAcc">Синтетический счет</param>
    ''' <param name="intPartID">ID контрагента</param>
    ''' <param name="CurrCode">Код валюты</param>
    ''' <param name="dRemDate">Дата остатка</param>
    ''' <param name="dRemCurr">Остаток в валюте</param>
    ''' <param name="dRemNCC">Остаток в нацвалюте</param>
    Public Overloads Sub GetRemByPartner(SyntheticAcc As String, intPartID As Integer, CurrCode As String, _
                                         dRemDate As Date, ByRef dRemCurr As Decimal, ByRef dRemNCC As Decimal)
        ' Passes Guid.Empty as the last argument. That is the only difference from
        ' GetRemByPartnerForAccNetting, which forwards a caller-supplied BaseISN in that position.
        ' Results come back through the ByRef dRemCurr and dRemNCC.
        GetRemByPartnerInner(SyntheticAcc, intPartID, CurrCode, dRemDate, dRemCurr, dRemNCC, Guid.Empty)
    End Sub


    ''' <summary>
    ''' Same lookup as GetRemByPartner, except that the caller's BaseISN reaches
    ''' GetRemByPartnerInner in place of Guid.Empty. The ByRef outputs come after BaseISN in this
    ''' parameter list but before it in the inner call.
    ''' </summary>
    Public Overloads Sub GetRemByPartnerForAccNetting(SyntheticAcc As String, intPartID As Integer, CurrCode As String,
                                         dRemDate As Date, BaseISN As Guid,
                                         ByRef dRemCurr As Decimal, ByRef dRemNCC As Decimal)
        GetRemByPartnerInner(SyntheticAcc, intPartID, CurrCode, dRemDate, dRemCurr, dRemNCC, BaseISN)
    End Sub

#End Region 'Получение остатков по контрагенту (используется в взаимозачетах и обработках)

    ''' <summary>
    ''' Returns one row per partner that GetPartnersListByAcc reports for the account and currency.
    ''' Each row holds that partner's opening balance, debit and credit turnovers and closing
    ''' balance for dBeginDate to dEndDate, in both currency and national currency. An empty partner
    ''' list yields an empty list, never Nothing.
    ''' </summary>
    Public Function GetPartTurnFullByAcc(ByVal SyntheticAcc As String, ByVal dBeginDate As Date, ByVal dEndDate As Date,
                                         ByVal CurrCode As String) As List(Of PartnersTurnOverDataProvider.DataRow)
        ' GetPartnersListByAcc supplies the PartID, PartCode and PartCaption that are copied into
        ' each output row.
        Dim Parteners = GetPartnersListByAcc(SyntheticAcc, CurrCode)
        Dim ResultList As New List(Of PartnersTurnOverDataProvider.DataRow)
        Dim dr As PartnersTurnOverDataProvider.DataRow

        ' These output buffers for the turnover call are declared once and reused on each
        ' iteration. Decimal is a value type, so assigning them into the row copies the numbers,
        ' and later iterations cannot change rows already added.
        Dim StartRemDbCurr As Decimal
        Dim TurnOverDbCurr As Decimal
        Dim TurnOverCrCurr As Decimal
        Dim EndRemDbCurr As Decimal
        Dim StartRemDbNCC As Decimal
        Dim TurnOverDbNCC As Decimal
        Dim TurnOverCrNCC As Decimal
        Dim EndRemDbNCC As Decimal

        For Each Part In Parteners
            ' Fills the eight buffers for one partner. The row below must be built after this call
            ' because it reads them.
            GetTurnFullByPartner(SyntheticAcc, Part.PartID, dBeginDate, dEndDate, CurrCode, StartRemDbCurr,
                                 TurnOverDbCurr, TurnOverCrCurr, EndRemDbCurr, StartRemDbNCC,
                                 TurnOverDbNCC, TurnOverCrNCC, EndRemDbNCC)


            ' A new row per partner is required. Reusing one instance would add the same object
            ' repeatedly, and every list entry would show the last partner's figures.
            dr = New PartnersTurnOverDataProvider.DataRow(Nothing)

            dr.AccountCode = SyntheticAcc
            dr.PartID = Part.PartID
            dr.PartCode = Part.PartCode
            dr.PartCaption = Part.PartCaption
            dr.TurnOverDbNCC = TurnOverDbNCC
            dr.TurnOverDbCurr = TurnOverDbCurr
            dr.TurnOverCrNCC = TurnOverCrNCC
            dr.TurnOverCrCurr = TurnOverCrCurr
            dr.StartRemDbCurr = StartRemDbCurr
            dr.StartRemDbNCC = StartRemDbNCC
            dr.EndRemDbCurr = EndRemDbCurr
            dr.EndRemDbNCC = EndRemDbNCC
            ResultList.Add(dr)

        Next

        Return ResultList
    End Function

    ''' <summary>
    ''' Same pattern as GetPartTurnFullByAcc, but keyed by first analytic code across all partners.
    ''' The key rows come from GetAnalytic1sListByAcc, which sets PartID to -1 and assigns no
    ''' Analytic2Code, PartCode or PartCaption. Those defaults are what the turnover routine
    ''' receives and what the output rows carry in the partner fields.
    ''' </summary>
    Public Function GetAnalytic1TurnFullByAcc(ByVal SyntheticAcc As String, ByVal dBeginDate As Date,
                                              ByVal dEndDate As Date, ByVal CurrCode As String) _
            As List(Of PartnersTurnOverDataProvider.DataRow)
        Dim Analytic1Items = GetAnalytic1sListByAcc(SyntheticAcc, CurrCode)
        Dim ResultList As New List(Of PartnersTurnOverDataProvider.DataRow)
        Dim dr As PartnersTurnOverDataProvider.DataRow

        Dim StartRemDbCurr As Decimal
        Dim TurnOverDbCurr As Decimal
        Dim TurnOverCrCurr As Decimal
        Dim EndRemDbCurr As Decimal
        Dim StartRemDbNCC As Decimal
        Dim TurnOverDbNCC As Decimal
        Dim TurnOverCrNCC As Decimal
        Dim EndRemDbNCC As Decimal

        For Each Analytic1Item In Analytic1Items
            ' The key row's PartID and both analytic codes are forwarded unchanged, so the
            ' breakdown depends entirely on how the list method filled the carrier.
            GetTurnFullByPartnerAndAnalytics(SyntheticAcc, Analytic1Item.PartID, Analytic1Item.Analytic1Code,
                                             Analytic1Item.Analytic2Code, dBeginDate, dEndDate, CurrCode, StartRemDbCurr,
                                             TurnOverDbCurr, TurnOverCrCurr, EndRemDbCurr, StartRemDbNCC,
                                             TurnOverDbNCC, TurnOverCrNCC, EndRemDbNCC)

            dr = New PartnersTurnOverDataProvider.DataRow(Nothing)

            dr.AccountCode = SyntheticAcc
            dr.PartID = Analytic1Item.PartID
            dr.PartCode = Analytic1Item.PartCode
            dr.PartCaption = Analytic1Item.PartCaption
            ' Only the first analytic code and caption are copied, so the output's Analytic2
            ' fields stay at their defaults.
            dr.Analytic1Code = Analytic1Item.Analytic1Code
            dr.Analytic1Caption = Analytic1Item.Analytic1Caption
            dr.TurnOverDbNCC = TurnOverDbNCC
            dr.TurnOverDbCurr = TurnOverDbCurr
            dr.TurnOverCrNCC = TurnOverCrNCC
            dr.TurnOverCrCurr = TurnOverCrCurr
            dr.StartRemDbCurr = StartRemDbCurr
            dr.StartRemDbNCC = StartRemDbNCC
            dr.EndRemDbCurr = EndRemDbCurr
            dr.EndRemDbNCC = EndRemDbNCC
            ResultList.Add(dr)

        Next

        Return ResultList
    End Function

    'Получение субсчетов
    Private Function GetAnalytic1sListByAcc(ByVal SyntheticAcc As String, ByVal CurrCode As String) _
            As List(Of PartnersRemainsDataProvider.DataRow)

        ' Lists each first analytic code used in ACCREST for the account, with its caption from
        ' ANALYTICGROUPS1, as carrier rows for the turnover methods. The result has one row per
        ' code and caption pair. For example, ACCREST rows for the account coded "02", "01", "02"
        ' give two rows, "02" then "01", because of the GROUP BY and the descending ORDER BY.
        Dim ResultList As New List(Of PartnersRemainsDataProvider.DataRow)
        Dim dr As PartnersRemainsDataProvider.DataRow

        Using Cmd As New SqlCommand
            With Cmd
                ' The command does not open the connection, so myBOS.Connection must already be
                ' open or ExecuteReader throws.
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                ' with(nolock) reads without shared locks, so the list can include uncommitted
                ' ACCREST rows. The INNER JOIN drops codes with no ANALYTICGROUPS1 entry,
                ' including NULL codes, because NULL never satisfies an equality join.
                .CommandText = "SELECT ACCREST.fANALYTIC1 AS fCODE " &
                               " ,     ANALYTIC1.fCAPTION " &
                               " FROM ACCREST with(nolock) " &
                               " INNER JOIN ANALYTICGROUPS1 AS ANALYTIC1 with(nolock) " &
                               "ON (ACCREST.fANALYTIC1 = ANALYTIC1.fCODE) " &
                               " WHERE ACCREST.fACC = @Acc "

                ' The currency filter is optional. A CurrCode that is Nothing, empty or whitespace
                ' lists codes across all currencies, and @Cur is then never added. The clause has
                ' to be appended before the GROUP BY text, which is why the command is built in
                ' this order.
                If Not String.IsNullOrWhiteSpace(CurrCode) Then
                    .CommandText &= " And ACCREST.fCUR = @Cur "
                    .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = CurrCode
                End If

                .CommandText &= " GROUP BY ACCREST.fANALYTIC1, ANALYTIC1.fCAPTION " &
                               " ORDER BY ACCREST.fANALYTIC1 DESC"

                ' @Acc is added after the text is complete. SqlClient binds parameters by name, so
                ' their order in the collection does not matter.
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                Using rd2 As SqlDataReader = .ExecuteReader()

                    Dim codeIdx As Integer
                    Dim captionIdx As Integer
                    With rd2
                        ' Column ordinals are resolved once, before the loop, rather than per row.
                        codeIdx = .GetOrdinal("fCODE")
                        captionIdx = .GetOrdinal("fCAPTION")
                        Do While .Read()
                            dr = New PartnersRemainsDataProvider.DataRow(Nothing)
                            ' Every key row gets PartID -1, and the callers pass that value
                            ' straight to GetTurnFullByPartnerAndAnalytics.
                            dr.PartID = -1
                            dr.AccountCode = SyntheticAcc
                            ' GetString throws on DBNull, so a NULL caption in ANALYTICGROUPS1
                            ' would stop the read. NULL codes cannot arrive here because the join
                            ' excluded them.
                            dr.Analytic1Code = .GetString(codeIdx)
                            dr.Analytic1Caption = .GetString(captionIdx)
                            ResultList.Add(dr)
                        Loop
                    End With
                End Using
            End With
        End Using

        ' Empty when no ACCREST row matches, but never Nothing.
        Return ResultList
    End Function

    'Получение субсчетов
    Private Function GetAnalytic2sListByAcc(ByVal SyntheticAcc As String, ByVal CurrCode As String) _
            As List(Of PartnersRemainsDataProvider.DataRow)

        ' Mirror of GetAnalytic1sListByAcc for the second analytic. It returns distinct
        ' ACCREST.fANALYTIC2 codes for the account joined to ANALYTICGROUPS2 captions, one row per
        ' code and caption pair, descending by code, with the same optional currency filter.
        Dim ResultList As New List(Of PartnersRemainsDataProvider.DataRow)
        Dim dr As PartnersRemainsDataProvider.DataRow

        Using Cmd As New SqlCommand
            With Cmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandText = "SELECT ACCREST.fANALYTIC2 AS fCODE " &
                               " ,     ANALYTIC2.fCAPTION " &
                               " FROM ACCREST with(nolock) " &
                               " INNER JOIN ANALYTICGROUPS2 AS ANALYTIC2 with(nolock) " &
                               "ON (ACCREST.fANALYTIC2 = ANALYTIC2.fCODE) " &
                               " WHERE ACCREST.fACC = @Acc "

                ' A blank CurrCode means no currency restriction and no @Cur parameter.
                If Not String.IsNullOrWhiteSpace(CurrCode) Then
                    .CommandText &= " And ACCREST.fCUR = @Cur "
                    .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = CurrCode
                End If

                .CommandText &= " GROUP BY ACCREST.fANALYTIC2, ANALYTIC2.fCAPTION " &
                               " ORDER BY ACCREST.fANALYTIC2 DESC"

                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                Using rd2 As SqlDataReader = .ExecuteReader()

                    Dim codeIdx As Integer
                    Dim captionIdx As Integer
                    With rd2
                        codeIdx = .GetOrdinal("fCODE")
                        captionIdx = .GetOrdinal("fCAPTION")
                        Do While .Read()
                            dr = New PartnersRemainsDataProvider.DataRow(Nothing)
                            ' These key rows also carry PartID -1 and only the second analytic
                            ' fields; Analytic1Code is left unset.
                            dr.PartID = -1
                            dr.AccountCode = SyntheticAcc
                            ' The same DBNull rule applies as in the first-analytic list: both
                            ' selected columns must be non-NULL for GetString.
                            dr.Analytic2Code = .GetString(codeIdx)
                            dr.Analytic2Caption = .GetString(captionIdx)
                            ResultList.Add(dr)
                        Loop
                    End With
                End Using
            End With
        End Using

        Return ResultList
    End Function

    ''' <summary>
    ''' Per-partner variant of GetAnalytic1TurnFullByAcc. Its keys are the first analytic codes that
    ''' PartID used on the account, and the carrier rows hold that PartID rather than -1. The list
    ''' query fills no PartCode or PartCaption, so those output fields stay at the carrier's
    ''' defaults.
    ''' </summary>
    Public Function GetAnalytic1TurnFullByAccAndPartner(ByVal SyntheticAcc As String, PartID As Integer,
                                                        ByVal dBeginDate As Date,
                                                        ByVal dEndDate As Date, ByVal CurrCode As String) _
            As List(Of PartnersTurnOverDataProvider.DataRow)
        Dim Analytic1Items = GetAnalytic1sListByAccAndPartner(SyntheticAcc, PartID, CurrCode)
        Dim ResultList As New List(Of PartnersTurnOverDataProvider.DataRow)
        Dim dr As PartnersTurnOverDataProvider.DataRow

        Dim StartRemDbCurr As Decimal
        Dim TurnOverDbCurr As Decimal
        Dim TurnOverCrCurr As Decimal
        Dim EndRemDbCurr As Decimal
        Dim StartRemDbNCC As Decimal
        Dim TurnOverDbNCC As Decimal
        Dim TurnOverCrNCC As Decimal
        Dim EndRemDbNCC As Decimal

        For Each Analytic1Item In Analytic1Items
            ' The carrier's PartID equals the PartID argument on every row that
            ' GetAnalytic1sListByAccAndPartner returns.
            GetTurnFullByPartnerAndAnalytics(SyntheticAcc, Analytic1Item.PartID, Analytic1Item.Analytic1Code,
                                             Analytic1Item.Analytic2Code, dBeginDate, dEndDate, CurrCode, StartRemDbCurr,
                                             TurnOverDbCurr, TurnOverCrCurr, EndRemDbCurr, StartRemDbNCC,
                                             TurnOverDbNCC, TurnOverCrNCC, EndRemDbNCC)

            dr = New PartnersTurnOverDataProvider.DataRow(Nothing)

            dr.AccountCode = SyntheticAcc
            dr.PartID = Analytic1Item.PartID
            dr.PartCode = Analytic1Item.PartCode
            dr.PartCaption = Analytic1Item.PartCaption
            dr.Analytic1Code = Analytic1Item.Analytic1Code
            dr.Analytic1Caption = Analytic1Item.Analytic1Caption
            dr.TurnOverDbNCC = TurnOverDbNCC
            dr.TurnOverDbCurr = TurnOverDbCurr
            dr.TurnOverCrNCC = TurnOverCrNCC
            dr.TurnOverCrCurr = TurnOverCrCurr
            dr.StartRemDbCurr = StartRemDbCurr
            dr.StartRemDbNCC = StartRemDbNCC
            dr.EndRemDbCurr = EndRemDbCurr
            dr.EndRemDbNCC = EndRemDbNCC
            ResultList.Add(dr)

        Next

        Return ResultList
    End Function

    'Получение субсчетов
    Private Function GetAnalytic1sListByAccAndPartner(ByVal SyntheticAcc As String, ByVal PartID As Integer,
                                                      ByVal CurrCode As String) _
            As List(Of PartnersRemainsDataProvider.DataRow)

        ' Same query as GetAnalytic1sListByAcc with an extra fPARTID filter. For example, partner
        ' 7 with ACCREST rows coded "01" and "03" yields "03" then "01", each carrier row holding
        ' PartID 7.
        Dim ResultList As New List(Of PartnersRemainsDataProvider.DataRow)
        Dim dr As PartnersRemainsDataProvider.DataRow

        Using Cmd As New SqlCommand
            With Cmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandText = "SELECT ACCREST.fANALYTIC1 AS fCODE " &
                               " ,     ANALYTIC1.fCAPTION " &
                               " FROM ACCREST with(nolock) " &
                               " INNER JOIN ANALYTICGROUPS1 AS ANALYTIC1 with(nolock) " &
                               "ON (ACCREST.fANALYTIC1 = ANALYTIC1.fCODE) " &
                               " WHERE ACCREST.fACC = @Acc And ACCREST.fPARTID = @PartID "

                ' @PartID is always added because the fixed WHERE text already refers to it. @Cur,
                ' by contrast, exists only when the currency clause is appended.
                .Parameters.Add("@PartID", SqlDbType.Int).Value = PartID

                If Not String.IsNullOrWhiteSpace(CurrCode) Then
                    .CommandText &= " And ACCREST.fCUR = @Cur "
                    .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = CurrCode
                End If

                .CommandText &= " GROUP BY ACCREST.fANALYTIC1, ANALYTIC1.fCAPTION " &
                               " ORDER BY ACCREST.fANALYTIC1 DESC"

                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                Using rd2 As SqlDataReader = .ExecuteReader()

                    Dim codeIdx As Integer
                    Dim captionIdx As Integer
                    With rd2
                        codeIdx = .GetOrdinal("fCODE")
                        captionIdx = .GetOrdinal("fCAPTION")
                        Do While .Read()
                            dr = New PartnersRemainsDataProvider.DataRow(Nothing)
                            ' Copies the argument rather than reading fPARTID, which the query
                            ' does not select. Every returned row matches the argument through the
                            ' WHERE clause.
                            dr.PartID = PartID
                            dr.AccountCode = SyntheticAcc
                            dr.Analytic1Code = .GetString(codeIdx)
                            dr.Analytic1Caption = .GetString(captionIdx)
                            ResultList.Add(dr)
                        Loop
                    End With
                End Using
            End With
        End Using

        Return ResultList
    End Function

    ''' <summary>
    ''' Second-analytic breakdown across all partners, fed by GetAnalytic2sListByAcc. Each key row
    ''' carries PartID -1 and no first analytic code, and both are passed to the turnover routine as
    ''' they are.
    ''' </summary>
    Public Function GetAnalytic2TurnFullByAcc(ByVal SyntheticAcc As String, ByVal dBeginDate As Date,
                                              ByVal dEndDate As Date, ByVal CurrCode As String) _
            As List(Of PartnersTurnOverDataProvider.DataRow)
        Dim Analytic2Items = GetAnalytic2sListByAcc(SyntheticAcc, CurrCode)
        Dim ResultList As New List(Of PartnersTurnOverDataProvider.DataRow)
        Dim dr As PartnersTurnOverDataProvider.DataRow

        Dim StartRemDbCurr As Decimal
        Dim TurnOverDbCurr As Decimal
        Dim TurnOverCrCurr As Decimal
        Dim EndRemDbCurr As Decimal
        Dim StartRemDbNCC As Decimal
        Dim TurnOverDbNCC As Decimal
        Dim TurnOverCrNCC As Decimal
        Dim EndRemDbNCC As Decimal

        For Each Analytic2Item In Analytic2Items
            GetTurnFullByPartnerAndAnalytics(SyntheticAcc, Analytic2Item.PartID, Analytic2Item.Analytic1Code,
                                             Analytic2Item.Analytic2Code, dBeginDate, dEndDate, CurrCode, StartRemDbCurr,
                                             TurnOverDbCurr, TurnOverCrCurr, EndRemDbCurr, StartRemDbNCC,
                                             TurnOverDbNCC, TurnOverCrNCC, EndRemDbNCC)

            dr = New PartnersTurnOverDataProvider.DataRow(Nothing)

            dr.AccountCode = SyntheticAcc
            dr.PartID = Analytic2Item.PartID
            dr.PartCode = Analytic2Item.PartCode
            dr.PartCaption = Analytic2Item.PartCaption
            ' Only the second analytic code and caption go into the output; its Analytic1 fields
            ' stay at their defaults.
            dr.Analytic2Code = Analytic2Item.Analytic2Code
            dr.Analytic2Caption = Analytic2Item.Analytic2Caption
            dr.TurnOverDbNCC = TurnOverDbNCC
            dr.TurnOverDbCurr = TurnOverDbCurr
            dr.TurnOverCrNCC = TurnOverCrNCC
            dr.TurnOverCrCurr = TurnOverCrCurr
            dr.StartRemDbCurr = StartRemDbCurr
            dr.StartRemDbNCC = StartRemDbNCC
            dr.EndRemDbCurr = EndRemDbCurr
            dr.EndRemDbNCC = EndRemDbNCC
            ResultList.Add(dr)

        Next

        Return ResultList
    End Function

    ''' <summary>
    ''' Second-analytic breakdown for one partner. The keys come from
    ''' GetAnalytic2sListByAccAndPartner, so each key row holds the given PartID and no first
    ''' analytic code.
    ''' </summary>
    Public Function GetAnalytic2TurnFullByAccAndPartner(ByVal SyntheticAcc As String, PartID As Integer,
                                                        ByVal dBeginDate As Date,
                                                        ByVal dEndDate As Date, ByVal CurrCode As String) _
            As List(Of PartnersTurnOverDataProvider.DataRow)
        Dim Analytic2Items = GetAnalytic2sListByAccAndPartner(SyntheticAcc, PartID, CurrCode)
        Dim ResultList As New List(Of PartnersTurnOverDataProvider.DataRow)
        Dim dr As PartnersTurnOverDataProvider.DataRow

        Dim StartRemDbCurr As Decimal
        Dim TurnOverDbCurr As Decimal
        Dim TurnOverCrCurr As Decimal
        Dim EndRemDbCurr As Decimal
        Dim StartRemDbNCC As Decimal
        Dim TurnOverDbNCC As Decimal
        Dim TurnOverCrNCC As Decimal
        Dim EndRemDbNCC As Decimal

        For Each Analytic2Item In Analytic2Items
            GetTurnFullByPartnerAndAnalytics(SyntheticAcc, Analytic2Item.PartID, Analytic2Item.Analytic1Code,
                                             Analytic2Item.Analytic2Code, dBeginDate, dEndDate, CurrCode, StartRemDbCurr,
                                             TurnOverDbCurr, TurnOverCrCurr, EndRemDbCurr, StartRemDbNCC,
                                             TurnOverDbNCC, TurnOverCrNCC, EndRemDbNCC)

            dr = New PartnersTurnOverDataProvider.DataRow(Nothing)

            dr.AccountCode = SyntheticAcc
            dr.PartID = Analytic2Item.PartID
            dr.PartCode = Analytic2Item.PartCode
            dr.PartCaption = Analytic2Item.PartCaption
            dr.Analytic2Code = Analytic2Item.Analytic2Code
            dr.Analytic2Caption = Analytic2Item.Analytic2Caption
            dr.TurnOverDbNCC = TurnOverDbNCC
            dr.TurnOverDbCurr = TurnOverDbCurr
            dr.TurnOverCrNCC = TurnOverCrNCC
            dr.TurnOverCrCurr = TurnOverCrCurr
            dr.StartRemDbCurr = StartRemDbCurr
            dr.StartRemDbNCC = StartRemDbNCC
            dr.EndRemDbCurr = EndRemDbCurr
            dr.EndRemDbNCC = EndRemDbNCC
            ResultList.Add(dr)

        Next

        Return ResultList
    End Function

    'Получение субсчетов
    Private Function GetAnalytic2sListByAccAndPartner(ByVal SyntheticAcc As String, ByVal PartID As Integer,
                                                      ByVal CurrCode As String) _
            As List(Of PartnersRemainsDataProvider.DataRow)

        ' Second-analytic counterpart of GetAnalytic1sListByAccAndPartner. It returns distinct
        ' fANALYTIC2 codes the partner used on the account, with ANALYTICGROUPS2 captions, in
        ' descending code order.
        Dim ResultList As New List(Of PartnersRemainsDataProvider.DataRow)
        Dim dr As PartnersRemainsDataProvider.DataRow

        Using Cmd As New SqlCommand
            With Cmd
                .Connection = myBOS.Connection
                .CommandTimeout = myBOS.ReportQueryTimeout
                .CommandText = "SELECT ACCREST.fANALYTIC2 AS fCODE " &
                               " ,     ANALYTIC2.fCAPTION " &
                               " FROM ACCREST with(nolock) " &
                               " INNER JOIN ANALYTICGROUPS2 AS ANALYTIC2 with(nolock) " &
                               "ON (ACCREST.fANALYTIC2 = ANALYTIC2.fCODE) " &
                               " WHERE ACCREST.fACC = @Acc And ACCREST.fPARTID = @PartID "

                ' This parameter must be added unconditionally because @PartID is in the fixed
                ' WHERE text; a missing value would make ExecuteReader fail.
                .Parameters.Add("@PartID", SqlDbType.Int).Value = PartID

                If Not String.IsNullOrWhiteSpace(CurrCode) Then
                    .CommandText &= " And ACCREST.fCUR = @Cur "
                    .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = CurrCode
                End If

                .CommandText &= " GROUP BY ACCREST.fANALYTIC2, ANALYTIC2.fCAPTION " &
                               " ORDER BY ACCREST.fANALYTIC2 DESC"

                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntheticAcc
                Using rd2 As SqlDataReader = .ExecuteReader()

                    Dim codeIdx As Integer
                    Dim captionIdx As Integer
                    With rd2
                        codeIdx = .GetOrdinal("fCODE")
                        captionIdx = .GetOrdinal("fCAPTION")
                        Do While .Read()
                            dr = New PartnersRemainsDataProvider.DataRow(Nothing)
                            ' The argument PartID is stamped on each row, since fPARTID is
                            ' filtered on but not selected.
                            dr.PartID = PartID
                            dr.AccountCode = SyntheticAcc
                            dr.Analytic2Code = .GetString(codeIdx)
                            dr.Analytic2Caption = .GetString(captionIdx)
                            ResultList.Add(dr)
                        Loop
                    End With
                End Using
            End With
        End Using

        Return ResultList
    End Function

    ''' <summary>
    ''' Breaks one first analytic code down by second analytic code, using the key rows from
    ''' GetAnalytic2sListByAccAndAnalytic1. The Analytic1 argument, not any code on the key row,
    ''' reaches both the turnover routine and the output.
    ''' </summary>
    Public Function GetAnalytic2TurnFullByAccAndAnalytic1(ByVal SyntheticAcc As String, ByVal Analytic1 As String,
                                                          ByVal dBeginDate As Date,
                                                          ByVal dEndDate As Date, ByVal CurrCode As String) _
            As List(Of PartnersTurnOverDataProvider.DataRow)
        Dim Analytic2Items = GetAnalytic2sListByAccAndAnalytic1(SyntheticAcc, Analytic1, CurrCode)
        Dim ResultList As New List(Of PartnersTurnOverDataProvider.DataRow)
        Dim dr As PartnersTurnOverDataProvider.DataRow

        Dim StartRemDbCurr As Decimal
        Dim TurnOverDbCurr As Decimal
        Dim TurnOverCrCurr As Decimal
        Dim EndRemDbCurr As Decimal
        Dim StartRemDbNCC As Decimal
        Dim TurnOverDbNCC As Decimal
        Dim TurnOverCrNCC As Decimal
        Dim EndRemDbNCC As Decimal

        For Each Analytic2Item In Analytic2Items
            ' Analytic1 comes from the argument, so every row's turnover is computed under the
            ' same first analytic code.
            GetTurnFullByPartnerAndAnalytics(SyntheticAcc, Analytic2Item.PartID, Analytic1,
                                             Analytic2Item.Analytic2Code, dBeginDate, dEndDate, CurrCode, StartRemDbCurr,
                                             TurnOverDbCurr, TurnOverCrCurr, EndRemDbCurr, StartRemDbNCC,
                                             TurnOverDbNCC, TurnOverCrNCC, EndRemDbNCC)

            dr = New PartnersTurnOverDataProvider.DataRow(Nothing)

            dr.AccountCode = SyntheticAcc
            dr.PartID = Analytic2Item.PartID
            dr.PartCode = Analytic2Item.PartCode
            dr.PartCaption = Analytic2Item.PartCaption
            ' Analytic1Caption is not set, so output rows carry the first analytic code without
            ' its caption.
            dr.Analytic1Code = Analytic1
            dr.Analytic2Code = Analytic2Item.Analytic2Code
            dr.Analytic2Caption = Analytic2Item.Analytic2Caption
            dr.TurnOverDbNCC = TurnOverDbNCC
            dr.TurnOverDbCurr = TurnOverDbCurr
            dr.TurnOverCrNCC = TurnOverCrNCC
            dr.TurnOverCrCurr = TurnOverCrCurr
            dr.StartRemDbCurr = StartRemDbCurr
            dr.StartRemDbNCC = StartRemDbNCC
            dr.EndRemDbCurr = EndRemDbCurr
            dr.EndRemDbNCC = EndRemDbNCC
            ResultList.Add(dr)

        Next

        Return ResultList
    End Function

    ''' <summary>
    ''' Narrowest breakdown: second analytic codes for a given first analytic code and partner, with
    ''' keys from GetAnalytic2sListByAccAndAnalytic1AndPartner. The result is empty when the helper
    ''' finds no matching codes.
    ''' </summary>
    Public Function GetAnalytic2TurnFullByAccAndAnalytic1AndPartner(ByVal SyntheticAcc As String,
                                                                    Analytic1 As String, PartID As Integer,
                                                                    ByVal dBeginDate As Date,
                                                                    ByVal dEndDate As Date, ByVal CurrCode As String) _
            As List(Of PartnersTurnOverDataProvider.DataRow)
        ' The helper takes PartID before Analytic1, the reverse of this method's own parameter
        ' order. Keep the arguments matched to the helper's signature when editing.
        Dim Analytic2Items = GetAnalytic2sListByAccAndAnalytic1AndPartner(SyntheticAcc, PartID, Analytic1, CurrCode)
        Dim ResultList As New List(Of PartnersTurnOverDataProvider.DataRow)
        Dim dr As PartnersTurnOverDataProvider.DataRow

        Dim StartRemDbCurr As Decimal
        Dim TurnOverDbCurr As Decimal
        Dim TurnOverCrCurr As Decimal
        Dim EndRemDbCurr As Decimal
        Dim StartRemDbNCC As Decimal
        Dim TurnOverDbNCC As Decimal
        Dim TurnOverCrNCC As Decimal
        Dim EndRemDbNCC As Decimal

        For Each Analytic2Item In Analytic2Items
            ' Uses each key row's PartID, not the PartID argument. Which partner reaches the
            ' turnover routine therefore depends on how the helper fills its rows.
            GetTurnFullByPartnerAndAnalytics(SyntheticAcc, Analytic2Item.PartID, Analytic1,
                                             Analytic2Item.Analytic2Code, dBeginDate, dEndDate, CurrCode, StartRemDbCurr,
                                             TurnOverDbCurr, TurnOverCrCurr, EndRemDbCurr, StartRemDbNCC,
                                             TurnOverDbNCC, TurnOverCrNCC, EndRemDbNCC)

            dr = New PartnersTurnOverDataProvider.DataRow(Nothing)

            dr.AccountCode = SyntheticAcc
            dr.PartID = Analytic2Item.PartID
            dr.PartCode = Analytic2Item.PartCode
            dr.PartCaption = Analytic2Item.PartCaption
            ' The output's first analytic code is the argument; no caption for it is set.
            dr.Analytic1Code = Analytic1
            dr.Analytic2Code = Analytic2Item.Analytic2Code
            dr.Analytic2Caption = Analytic2Item.Analytic2Caption
            dr.TurnOverDbNCC = TurnOverDbNCC
            dr.TurnOverDbCurr = TurnOverDbCurr
            dr.TurnOverCrNCC = TurnOverCrNCC
            dr.TurnOverCrCurr = TurnOverCrCurr
            dr.StartRemDbCurr = StartRemDbCurr
            dr.StartRemDbNCC = StartRemDbNCC
            dr.EndRemDbCurr = EndRemDbCurr
            dr.EndRemDbNCC = EndRemDbNCC
            ResultList.Add(dr)

        Next

        Return ResultList
    End Function

End Class
