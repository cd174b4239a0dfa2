' Builds and runs a SQL query that lists distinct accounts, currencies or partners found in rows
' of ACCREST. ACCREST is joined to currencies, the chart of accounts and partners, and the content
' kind is set in the constructor. The constructor stores the content kind and the optional
' filters. InnerMakeUpdatedSQLCommand turns them into a parameterised command, either for the full
' grouped list or for the one row of an update key. BeforeFillRows caches column ordinals, and
' ProcessDataReaderRow uses them to turn each reader row into an AccountsPartnersCurrenciesRow.
' AfterFillRows can then build a code-to-caption dictionary from the finished rows.
Imports QuataVik.Core

Namespace Directories
    Public Class AccountsPartnersCurrenciesDataProvider
        Inherits UpdatableDataProviderBase(Of AccountsPartnersCurrenciesRow, BusinessObjectsServer)

        ''' <summary>
        ''' Column ordinals cached by BeforeFillRows. ProcessDataReaderRow reads through them, so
        ''' they are only valid for the reader they were taken from.
        ''' </summary>
        Private fAccOrdinal As Integer
        Private fAccCaptionOrdinal As Integer
        Private fPartnerOrdinal As Integer
        Private fPartnerCaptionOrdinal As Integer
        ''' <summary>
        ''' Set only for Partner content; otherwise it keeps its last value and is not read.
        ''' </summary>
        Private fTaxCodeOrdinal As Integer
        Private fCurrOrdinal As Integer
        Private fCurrCaptionOrdinal As Integer
        ''' <summary>
        ''' Set only for Currency content, the only select list that has fUNITNAME and fCENTNAME.
        ''' </summary>
        Private fUnitNameOrdinal As Integer
        Private fCentNameOrdinal As Integer

        ''' <summary>
        ''' Query settings fixed at construction. Every command built later reads them, so one
        ''' instance always produces the same kind of list.
        ''' </summary>
        Private mContent As EntriesDropDownContent
        Private mNodeType As ChartOfAccountsNodeType
        Private mPartnerIdentType As ChartOfAccountsPartnerIdentType
        Private mAccount As String
        Private mPartner As String
        Private mCurrencyCode As String
        Private mEnableKeyValuesDictionary As Boolean

        ''' <summary>
        ''' Empty strings for Account, Partner and CurrencyCode mean no filter. The defaults keep
        ''' only leaf accounts and accept both partner-identified and other accounts.
        ''' </summary>
        Friend Sub New(BOS As BusinessObjectsServer,
                        Content As EntriesDropDownContent,
                        Optional NodeType As ChartOfAccountsNodeType = ChartOfAccountsNodeType.Leaf,
                       Optional PartnerIdentType As ChartOfAccountsPartnerIdentType = ChartOfAccountsPartnerIdentType.All,
                       Optional Account As String = "",
                       Optional Partner As String = "",
                       Optional CurrencyCode As String = "",
                       Optional IsEnableKeyValuesDictionary As Boolean = False)

            MyBase.New(BOS)

            mContent = Content
            mNodeType = NodeType
            mPartnerIdentType = PartnerIdentType
            mAccount = Account
            mCurrencyCode = CurrencyCode
            mPartner = Partner
            mEnableKeyValuesDictionary = IsEnableKeyValuesDictionary


        End Sub

        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function

        Protected Overrides Function MakeUpdatedSQLCommand(Key As Object) As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(Key)
        End Function

        Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As SqlClient.SqlCommand
            Dim cmd As New SqlClient.SqlCommand()
            Dim SelectColumns As String
            Dim selectedWhere As String = String.Empty
            SelectColumns = String.Empty
            With cmd
                .Connection = BOS.Connection()


                ' Every select list has the Acc, AccCaption, Partner, PartnerCaption, Curr and
                ' CurrCaption aliases, with '' literals for the ones that do not apply. This lets
                ' the ordinal lookups in BeforeFillRows find them whatever the content.
                Select Case mContent


                    Case EntriesDropDownContent.Acc
                        SelectColumns += "  a.fACC As Acc, a.fCAPTION As AccCaption , '' As Partner, '' As PartnerCaption , '' As Curr, '' As CurrCaption"

                    Case EntriesDropDownContent.Currency
                        SelectColumns += "  '' As Acc, '' As AccCaption , '' As Partner, '' As PartnerCaption , c.fCUR As Curr, c.fCAPTION As CurrCaption , c.fUNITNAME As fUNITNAME, c.fCENTNAME As fCENTNAME "

                    Case EntriesDropDownContent.Partner
                        SelectColumns += "  '' As Acc, '' As AccCaption , p.fPARTCODE As Partner, p.fCAPTION As PartnerCaption, p.fTAXCODE as TaxCode , '' As Curr, '' As CurrCaption"

                End Select

                ' The inner joins keep only rows whose currency and account exist. The left join
                ' keeps rows without a matching partner, whose p columns are then NULL.
                .CommandText = " SELECT " & SelectColumns & " FROM ACCREST r " &
                               "        INNER JOIN CURR c " &
                               "                ON (c.fCUR = r.fCUR) " &
                               "        INNER JOIN CHARTOFACC a " &
                               "                ON (a.fACC = r.fACC) " &
                                "   LEFT OUTER JOIN PARTNERS p " &
                               "                ON (p.fPARTID = r.fPARTID) "

                If Not String.IsNullOrWhiteSpace(mAccount) Then
                    selectedWhere += " WHERE a.fACC = @Account "
                    .Parameters.Add("@Account", SqlDbType.NVarChar, 12).Value = mAccount
                End If
                If Not String.IsNullOrWhiteSpace(mPartner) Then
                    selectedWhere += If(String.IsNullOrWhiteSpace(selectedWhere), " WHERE ", " AND ") & " p.fPARTCODE = @Partner "
                    .Parameters.Add("@Partner", SqlDbType.NVarChar, 12).Value = mPartner
                End If

                ' Matches accounts whose fCURRENCIES text contains the code anywhere; for example,
                ' 'USD' becomes the pattern '%USD%'.
                If Not String.IsNullOrWhiteSpace(mCurrencyCode) Then
                    selectedWhere += If(String.IsNullOrWhiteSpace(selectedWhere), " WHERE ", " AND ") & " a.fCURRENCIES like @CurrencyCode "
                    .Parameters.Add("@CurrencyCode", SqlDbType.NChar, 5).Value = "%" & mCurrencyCode & "%"
                End If

                If mNodeType <> ChartOfAccountsNodeType.All Then
                    ' Leaf selects fLEAF = 1 and any other non-All value selects 0. The value is
                    ' written into the text as a literal, not passed as a parameter.
                    selectedWhere += If(String.IsNullOrWhiteSpace(selectedWhere), " WHERE ", " AND ") & " a.fLEAF = " & If(mNodeType = ChartOfAccountsNodeType.Leaf, " 1 ", " 0 ")
                End If

                If mPartnerIdentType <> ChartOfAccountsPartnerIdentType.All Then
                    selectedWhere += If(String.IsNullOrWhiteSpace(selectedWhere), " WHERE ", " AND ") & " a.fIDENT = " & If(mPartnerIdentType = ChartOfAccountsPartnerIdentType.PartnerIdent, " 1 ", " 0 ")
                End If

                ' Under SQL's three-valued logic this also drops rows with no partner, because NOT
                ' (NULL = -1) is not true.
                If (mContent = EntriesDropDownContent.Partner) Then
                    selectedWhere += If(String.IsNullOrWhiteSpace(selectedWhere), " WHERE ", " AND ") & " NOT p.fPARTID = -1"
                End If

                .CommandText += selectedWhere

                ' GROUP BY over the selected columns collapses the many ACCREST rows per code into
                ' one row per distinct combination.
                If Key Is Nothing Then
                    Select Case mContent
                        Case EntriesDropDownContent.Acc
                            .CommandText += " GROUP BY a.fACC, a.fCAPTION ORDER BY a.fACC "
                        Case EntriesDropDownContent.Currency
                            .CommandText += " GROUP BY c.fCUR, c.fCAPTION, c.fUNITNAME, c.fCENTNAME ORDER BY c.fCUR "
                        Case EntriesDropDownContent.Partner
                            .CommandText += " GROUP BY p.fPARTCODE, p.fCAPTION, p.fTAXCODE ORDER BY p.fPARTCODE "
                    End Select
                Else
                    Select Case mContent
                        Case EntriesDropDownContent.Acc
                            ' Appended after selectedWhere, so the key test joins any filters
                            ' already present rather than replacing them.
                            .CommandText += If(String.IsNullOrWhiteSpace(selectedWhere), " WHERE ", " AND ") & " a.fACC = @Acc " & " GROUP BY a.fACC, a.fCAPTION "
                            .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = CType(Key, String)
                        Case EntriesDropDownContent.Currency
                            .CommandText += If(String.IsNullOrWhiteSpace(selectedWhere), " WHERE ", " AND ") & " c.fCUR = @Cur " & " GROUP BY c.fCUR, c.fCAPTION, c.fUNITNAME, c.fCENTNAME "
                            .Parameters.Add("@Cur", SqlDbType.NChar, 3).Value = CType(Key, String)
                        Case EntriesDropDownContent.Partner
                            .CommandText += If(String.IsNullOrWhiteSpace(selectedWhere), " WHERE ", " AND ") & " p.fPARTCODE = @Part " & " GROUP BY p.fPARTCODE, p.fCAPTION, p.fTAXCODE "
                            .Parameters.Add("@Part", SqlDbType.NVarChar, 12).Value = CType(Key, String)
                        Case Else
                    End Select
                End If


            End With

            Return cmd
        End Function

        ''' <summary>
        ''' Must run before ProcessDataReaderRow, which reads through these ordinals. TaxCode and
        ''' the unit and cent names are looked up only when the select list includes them, since
        ''' GetOrdinal fails on a missing column.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(reader As System.Data.SqlClient.SqlDataReader)
            With reader
                fAccOrdinal = .GetOrdinal("Acc")
                fAccCaptionOrdinal = .GetOrdinal("AccCaption")
                fPartnerOrdinal = .GetOrdinal("Partner")
                fPartnerCaptionOrdinal = .GetOrdinal("PartnerCaption")
                If mContent = EntriesDropDownContent.Partner Then
                    fTaxCodeOrdinal = .GetOrdinal("TaxCode")
                End If

                fCurrOrdinal = .GetOrdinal("Curr")
                fCurrCaptionOrdinal = .GetOrdinal("CurrCaption")
                If mContent = EntriesDropDownContent.Currency Then
                    fUnitNameOrdinal = .GetOrdinal("fUNITNAME")
                    fCentNameOrdinal = .GetOrdinal("fCENTNAME")
                End If
            End With
        End Sub

        Protected Overrides Sub ProcessDataReaderRow(reader As System.Data.SqlClient.SqlDataReader)
            ' Fields that the content's query does not supply stay empty strings, matching the
            ' conditional ordinal lookups in BeforeFillRows.
            AddRow(New AccountsPartnersCurrenciesRow With {
                      .Acc = reader.GetString(fAccOrdinal),
                     .AccCaption = reader.GetString(fAccCaptionOrdinal),
                    .Partner = reader.GetString(fPartnerOrdinal),
                       .PartnerCaption = reader.GetString(fPartnerCaptionOrdinal),
                       .TaxCode = If(mContent = EntriesDropDownContent.Partner, reader.GetString(fTaxCodeOrdinal), ""),
                       .Curr = reader.GetString(fCurrOrdinal),
                       .CurrCaption = reader.GetString(fCurrCaptionOrdinal),
                     .UnitName = If(mContent = EntriesDropDownContent.Currency, reader.GetString(fUnitNameOrdinal), ""),
                .CentName = If(mContent = EntriesDropDownContent.Currency, reader.GetString(fCentNameOrdinal), "")})
        End Sub

        Public Overrides ReadOnly Property EnableKeyValuesDictionary As Boolean
            Get
                Return mEnableKeyValuesDictionary
            End Get
        End Property

        ''' <summary>
        ''' With the flag on, rebuilds the inherited mKeyValuesDict from the finished Rows, mapping
        ''' the content's code column to its caption. Dictionary.Add throws if a code appears twice;
        ''' the GROUP BY allows that only when one code comes with different captions or other
        ''' grouped values. Content kinds without a case, including the analytic groups, leave the
        ''' dictionary empty.
        ''' </summary>
        Protected Overrides Sub AfterFillRows(callback As RowProcessedCallback)
            If mEnableKeyValuesDictionary Then
                mKeyValuesDict = New Dictionary(Of String, String)
                Select Case mContent
                    Case EntriesDropDownContent.AnalyticGroup1

                    Case EntriesDropDownContent.AnalyticGroup2

                    Case EntriesDropDownContent.Acc
                        For Each row In Rows
                            mKeyValuesDict.Add(row.Acc, row.AccCaption)
                        Next
                    Case EntriesDropDownContent.Currency
                        For Each row In Rows
                            mKeyValuesDict.Add(row.Curr, row.CurrCaption)
                        Next
                    Case EntriesDropDownContent.Partner
                        For Each row In Rows
                            mKeyValuesDict.Add(row.Partner, row.PartnerCaption)
                        Next
                    Case Else
                End Select
            End If
        End Sub


    End Class

    ''' <summary>
    ''' One row type serves all three content kinds; columns not filled for a kind keep their
    ''' empty-string defaults.
    ''' </summary>
    Public Class AccountsPartnersCurrenciesRow
        Public Sub New()


        End Sub

        Public Property Acc As String = ""
        Public Property AccCaption As String = ""
        Public Property Partner As String = ""
        Public Property PartnerCaption As String = ""
        Public Property TaxCode As String = ""
        Public Property Analytic1 As String = ""
        Public Property Analytic1Caption As String = ""
        Public Property Analytic2 As String = ""
        Public Property Analytic2Caption As String = ""
        Public Property Curr As String = ""
        Public Property CurrCaption As String = ""
        Public Property UnitName As String = ""
        Public Property CentName As String = ""
    End Class

End Namespace
