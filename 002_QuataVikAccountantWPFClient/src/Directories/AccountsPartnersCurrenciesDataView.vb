' Serves three lookup lists (accounts, partners and currencies) from one class, picked by the
' EntriesDropDownContent given to the constructor. The filters from the constructor go to the data
' provider once. Each member that depends on the kind (columns, Name, Caption, default sort,
' drop-down value, comment and value length) switches on mContent. A new kind therefore needs a
' branch in every one of these.
Imports QuataVik.Core
Imports QuataVik.Core.UI
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace Directories
	Public Class AccountsPartnersCurrenciesDataView
		Inherits DataView(Of AccountsPartnersCurrenciesRow, BusinessObjectsServer)

		''' <summary>
		''' Fixed at construction. Any value other than Acc, Partner or Currency gives no columns,
		''' an empty Name and Caption, no default sort, a value length of 0 and empty members.
		''' </summary>
		Private mContent As EntriesDropDownContent

		Public Sub New(ByVal Content As EntriesDropDownContent,
                       Optional NodeType As ChartOfAccountsNodeType = ChartOfAccountsNodeType.All,
                       Optional PartnerIdentType As ChartOfAccountsPartnerIdentType = ChartOfAccountsPartnerIdentType.All,
                       Optional Account As String = "",
                       Optional Partner As String = "",
                       Optional Currency As String = "",
                       Optional IsEnableKeyValuesDictionary As Boolean = False)
			mContent = Content
            ' The node type, partner identification, account, partner and currency filters are
            ' passed straight to the provider. Their defaults (All and empty strings) are given
            ' in this constructor's signature.
            DataProvider = BOS.Data().GetAccountsPartnersCurrenciesDataProvider(
                mContent, NodeType, PartnerIdentType, Account, Partner, Currency, IsEnableKeyValuesDictionary)

            ' The column set depends on the kind: two columns for accounts, three for partners and
            ' four for currencies.
            Select Case mContent
                Case EntriesDropDownContent.Acc
                    With Columns
                        .Add("Acc", Core.Resources.Account)
                        .Add("AccCaption", Core.Resources.Name)
                    End With
                Case EntriesDropDownContent.Partner
                    With Columns
                        .Add("Partner", Core.Resources.Code)
                        .Add("PartnerCaption", Core.Resources.Name)
                        .Add("TaxCode", Core.Resources.OptionsTaxCode)
                    End With
                Case EntriesDropDownContent.Currency
                    With Columns
                        .Add("Curr", Core.Resources.Code)
                        .Add("CurrCaption", Core.Resources.Name)
                        .Add("UnitName", Core.Resources.CurrencyUnit)
                        .Add("CentName", Core.Resources.SmallChange)
                    End With
            End Select
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                ' The view name is picked by kind, separately from the localized caption below.
                Select Case mContent
                    Case EntriesDropDownContent.Acc
                        Return "ChartOfAcc"
                    Case EntriesDropDownContent.Currency
                        Return "Currencies"
                    Case EntriesDropDownContent.Partner
                        Return "Partners"
                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property

        Public Overrides Function Caption() As String
            Select Case mContent
                Case EntriesDropDownContent.Acc
                    Return BusinessObjects.Resources.Resources.ChartOfAccount
                Case EntriesDropDownContent.Currency
                    Return Core.Resources.Currencies
                Case EntriesDropDownContent.Partner
                    Return Core.Resources.Partners
                Case Else
                    Return String.Empty
            End Select
        End Function

        Protected Overrides Sub BeforeLoadData(ByVal dvp As DataViewPanel)
            With dvp
                ' Only when the panel is not already sorted, the code column of the current kind
                ' is sorted ascending; a sort the user chose is kept.
                If Not .IsSorted Then
                    Select Case mContent
                        Case EntriesDropDownContent.Acc
                            .ColumnSortOrder(nameOf(AccountsPartnersCurrenciesRow.Acc)) = DevExpress.Data.ColumnSortOrder.Ascending
                        Case EntriesDropDownContent.Partner
                            .ColumnSortOrder(nameOf(AccountsPartnersCurrenciesRow.Partner)) = DevExpress.Data.ColumnSortOrder.Ascending
                        Case EntriesDropDownContent.Currency
                            .ColumnSortOrder(nameOf(AccountsPartnersCurrenciesRow.Curr)) = DevExpress.Data.ColumnSortOrder.Ascending
                    End Select
                End If
            End With
        End Sub

        Public Overrides ReadOnly Property LoadingIndication As LoadIndication
            Get
                ' Always LoadOnly, whatever the kind.
                Return LoadIndication.LoadOnly
            End Get
        End Property

        Protected Overrides ReadOnly Property DropDownSupported As Boolean
            Get
                ' Declares drop-down support; the three overrides below give each row's code,
                ' caption and code length for that use.
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The length follows the kind: 12 for Acc, 3 for Currency, 12 for Partner and 0 otherwise.
        ''' </summary>
        Protected Overrides Function ValueMemberLength() As Short
            Select Case mContent
                Case EntriesDropDownContent.Acc
                    Return 12
                Case EntriesDropDownContent.Currency
                    Return 3
                Case EntriesDropDownContent.Partner
                    Return 12
                Case Else
                    Return 0
            End Select
        End Function

        Protected Overrides Function ValueMember(Index As Integer) As String
            Select Case mContent
                Case EntriesDropDownContent.Acc
                    ' Returns the same code field that BeforeLoadData sorts on for this kind,
                    ' taken from the row at Index in Data.
                    Return Data(Index).Acc
                Case EntriesDropDownContent.Currency
                    Return Data(Index).Curr
                Case EntriesDropDownContent.Partner
                    Return Data(Index).Partner
                Case Else
                    Return String.Empty
            End Select
        End Function

        Protected Overrides Function CommentMember(Index As Integer) As String
            Select Case mContent
                Case EntriesDropDownContent.Acc
                    ' Gives the caption field that matches the code returned by ValueMember for
                    ' the same Index.
                    Return Data(Index).AccCaption
                Case EntriesDropDownContent.Currency
                    Return Data(Index).CurrCaption
                Case EntriesDropDownContent.Partner
                    Return Data(Index).PartnerCaption
                Case Else
                    Return String.Empty
            End Select
        End Function
    End Class
End Namespace
