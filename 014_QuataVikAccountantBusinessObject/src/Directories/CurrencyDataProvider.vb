' Supplies the currency list for a provider built with an optional settlement account. FillData
' keeps only the cached currencies that have an account in bank for that settlement account. When
' the cache returns no list at all, it uses the base class's fill instead. ValidateDelete runs the
' base check, then refuses to delete a currency still referenced in any of a fixed set of table
' columns, and raises on the first one found.
Imports QuataVik.Core
Imports QuataVik.Core.DBCache
Imports QuataVik.Core.Directories

Namespace Directories
    Public Class CurrencyDataProvider
        Inherits CurrencyDataProviderBase


        Private mSettlementAccount As String = ""
        Private mBOS As BusinessObjectsServer
        Friend Sub New(ByVal BOS As BusinessObjectsServer, ByVal bWithOutNCC As Boolean, Optional ByVal CurrString As String = "", Optional ByVal SettlementAccount As String = "")
            MyBase.New(BOS, bWithOutNCC, CurrString)
            mSettlementAccount = SettlementAccount
            mBOS = BOS
        End Sub

        Protected Overrides Sub FillData(ByVal callback As QuataVik.Core.RowProcessedCallback, ByRef TS As Byte())

            Dim lAccountsInBank As List(Of AccountInBanksRow) = mBOS.Cache.AccountInBanks.GetAccountInBankBySettlementAccount(mSettlementAccount)

            ' A Nothing result falls back to the base fill. An empty list passes this check, so
            ' the loop below adds no rows.
            If lAccountsInBank Is Nothing Then
                MyBase.FillData(callback, TS)
                Exit Sub
            End If

            For Each currency As CurrencyRow In BOS.CacheBase.Currencies.GetList(MybWithOutNCC, mCurrString)
                If lAccountsInBank.Exists(Function(item) item.Curr = currency.Curr) Then
                    MyBase.AddRow(currency)
                    ' Stops scanning once as many currencies have been added as there are bank
                    ' accounts. For example, accounts in USD and EUR end the loop at the second
                    ' match.
                    If MyBase.Rows.Count = lAccountsInBank.Count Then
                        Exit For
                    End If
                End If
            Next

            TS = BOS.CacheBase.Currencies.TS
        End Sub

        Public Overrides Sub ValidateDelete(ByVal Curr As String)
            MyBase.ValidateDelete(Curr)

            Using command As New SqlClient.SqlCommand()
                With command
                    .Connection = BOS.Connection
                    .Parameters.Add("@CURR", SqlDbType.NChar, 3).Value = Curr

                    ' Each entry is "TABLE column" and is split on the space below. DRAFTENTRIES
                    ' appears twice so that both of its columns are checked.
                    Dim Tables As New List(Of String) From {
                    "ACCOUNTSINBANK fCURR",
                    "CASHES fCURR",
                    "DOCUMENTS fCUR",
                    "DRAFTENTRIES fCURRCODEDB",
                    "DRAFTENTRIES fCURRCODECR",
                    "SERVPRICELIST fCUR",
                    "MTPRICELIST fCUR",
                    "GROUPREVALUATIONLIST fCUR"
                }

                    Dim Name, Field As String

                    For Each Table In Tables
                        Dim NameField() As String = Split(Table, " ")

                        Name = NameField(0)
                        Field = NameField(1)
                        ' Only the table and column names from the fixed list are concatenated
                        ' into the query. The currency goes in as @CURR, and the query returns 1
                        ' or 0 for ExecuteScalar.
                        .CommandText = " IF EXISTS(SELECT * FROM " & Name & "  WHERE " & Field & " = @CURR)  SELECT 1 ELSE SELECT 0 "

                        If CType(.ExecuteScalar(), Int16) > 0 Then
                            Throw New ASException(String.Format(Core.Resources.CurrCodeExistenceInTableByField, Name, Field))
                        End If
                    Next
                End With
            End Using
        End Sub

    End Class
End Namespace
