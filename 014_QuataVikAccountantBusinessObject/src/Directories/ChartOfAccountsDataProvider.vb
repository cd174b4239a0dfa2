' Loads the chart of accounts from CHARTOFACC into ChartOfAccountsRow objects and imports account
' description files into the same table. Before any query runs, the constructor fills a dictionary
' from type code to caption and builds an extendable row schema. InnerMakeUpdatedSQLCommand then
' reads either every account ordered by path or one account by code. BeforeFillRows caches
' ordinals that ProcessDataReaderRow uses to build each row, deriving the indented tree code, the
' type name and the description flag. ImportCOADescriptions walks the cached account list and
' writes each matching .rtf file's bytes into fDESCR.
Imports System.IO
Imports QuataVik.Accountant.BusinessObjects.DirectoriesInner
Imports QuataVik.Core
Imports QuataVik.Core.Text


Namespace Directories

#Region "Chart of accounts"

    ''' <summary>
    ''' Row of the chart of accounts, with extension columns described by the schema passed in. An
    ''' update key matches it by account code.
    ''' </summary>
    Public Class ChartOfAccountsRow
        Inherits ExtendableRow
        Implements IMatchedUpdateKey

        Public Sub New(schema As MetaData.ExtendableRowSchema)
            MyBase.New(schema)
        End Sub

        Public Property Acc As String = ""
        Public Property AccCodeForTree As String = ""
        Public Property Caption As String = ""
        Public Property ParentAcc As String = ""
        Public Property Type As String = ""
        Public Property TypeName As String = ""
        Public Property Leaf As Boolean
        Public Property Path As String = ""
        Public Property CountCurr As Int16
        Public Property CurrString As String = ""
        Public Property OffBalance As Boolean
        Public Property Ident As Boolean
        Public Property Analytic1 As Boolean
        Public Property Analytic2 As Boolean
        Public Property DescrExists As Boolean = False
        Public Property Body As String
        ''' <summary>
        ''' Eight bytes (indices 0 to 7), which is the length ProcessDataReaderRow copies from fTS.
        ''' </summary>
        Public TS(7) As Byte

        ''' <summary>
        ''' The key is converted to String and compared with Acc, so a key for a different account
        ''' gives False.
        ''' </summary>
        Public Function Matched(key As Object) As Boolean Implements IMatchedUpdateKey.Matched
            Return CType(key, String) = Acc
        End Function

        ''' <summary>
        ''' TS is assigned by reference, so the clone shares the original's byte array. Body is
        ''' copied along with the other fields.
        ''' </summary>
        Public Function Clone() As ChartOfAccountsRow
            Return New ChartOfAccountsRow(Schema) With {
                .Acc = Acc,
                .AccCodeForTree = AccCodeForTree,
                .Caption = Caption,
                .ParentAcc = ParentAcc,
                .Type = Type,
                .TypeName = TypeName,
                .Leaf = Leaf,
                .Path = Path,
                .CountCurr = CountCurr,
                .CurrString = CurrString,
                .OffBalance = OffBalance,
                .Ident = Ident,
                .Analytic1 = Analytic1,
                .Analytic2 = Analytic2,
                .DescrExists = DescrExists,
                .Body = Body,
                .TS = TS
            }
        End Function
    End Class

    Public Class ChartOfAccountsDataProvider
        Inherits UpdatableDataProviderBase(Of ChartOfAccountsRow, BusinessObjectsServer)

        Private fAccOrdinal As Integer
        Private fCaptionOrdinal As Integer
        Private fParentOrdinal As Integer
        Private fAccTypeOrdinal As Integer
        Private fAccLeafOrdinal As Integer
        Private fPathOrdinal As Integer
        Private fCurrenciesOrdinal As Integer
        Private fOffBalanceOrdinal As Integer
        Private fIdentOrdinal As Integer
        Private fAnalytic1Ordinal As Integer
        Private fAnalytic2Ordinal As Integer
        Private fDescrLenOrdinal As Integer
        Private fBodyOrdinal As Integer
        Private fTSOrdinal As Integer

        ''' <summary>
        ''' Maps account type code to caption. It is filled once in the constructor and used to set
        ''' TypeName on each row.
        ''' </summary>
        Private AccountsTypes As New Dictionary(Of String, String)


        ''' <summary>
        ''' Dictionary.Add throws if the type provider returns the same code twice. The schema gets
        ''' XML columns from the Account extension definition, stored in Body. It must be set before
        ''' rows are built, because every row is created with it.
        ''' </summary>
        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)

            ' Setting Accounts Types
            With BOS.Data().GetSyntheticAccountsTypesDataProviderInnerDir(True)
                For Each row In .Execute()
                    AccountsTypes.Add(row.Code, row.Caption)
                Next
            End With

            ' Setting Schema
            Schema = New MetaData.ExtendableRowSchema(GetType(ChartOfAccountsRow))
            Schema.AddXMLColumns(BOS.MetaDataInfo.GetDocumentExtensionDefinition("Account"), "Body", "")
        End Sub

        Protected Overrides Function MakeSQLCommand() As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand()
        End Function

        Protected Overrides Function MakeUpdatedSQLCommand(key As Object) As SqlClient.SqlCommand
            Return InnerMakeUpdatedSQLCommand(key)
        End Function

        ''' <summary>
        ''' A key selects the single account with that code, without ordering; no key returns all
        ''' accounts ordered by fPATH. Only the byte length of fDESCR is fetched, not its content.
        ''' fBODY is turned from NULL into '' so that GetString can read it.
        ''' </summary>
        Private Function InnerMakeUpdatedSQLCommand(Optional Key As Object = Nothing) As SqlClient.SqlCommand
            Dim cmd As New SqlClient.SqlCommand()
            With cmd
                .Connection = BOS.Connection()

                ' Common part
                .CommandText =
                        " SELECT fACC, fCAPTION, fPARENT, fTYPE, fLEAF " &
                        " , fPATH, fCURRENCIES, fOFFBALANCE, fIDENT, fTS " &
                        " , fANALYTIC1, fANALYTIC2, cast(DATALENGTH(fDESCR) AS int) as fDESCRLEN " &
                        " , isnull(fBODY, '') as fBODY " &
                        " FROM CHARTOFACC "

                ' Updated part
                If Key IsNot Nothing Then
                    .CommandText += " WHERE fACC = @acc "
                    .Parameters.Add("@acc", SqlDbType.NVarChar, 12).Value = CType(Key, String)
                Else
                    .CommandText += " ORDER BY fPATH "
                End If
            End With
            Return cmd
        End Function

        ''' <summary>
        ''' Must run before ProcessDataReaderRow, which reads each column through these ordinals.
        ''' </summary>
        Protected Overrides Sub BeforeFillRows(reader As System.Data.SqlClient.SqlDataReader)
            With reader
                fAccOrdinal = .GetOrdinal("fACC")
                fCaptionOrdinal = .GetOrdinal("fCAPTION")
                fParentOrdinal = .GetOrdinal("fPARENT")
                fAccTypeOrdinal = .GetOrdinal("fTYPE")
                fAccLeafOrdinal = .GetOrdinal("fLEAF")
                fPathOrdinal = .GetOrdinal("fPATH")
                fCurrenciesOrdinal = .GetOrdinal("fCURRENCIES")

                fOffBalanceOrdinal = .GetOrdinal("fOFFBALANCE")

                fIdentOrdinal = .GetOrdinal("fIDENT")

                fAnalytic1Ordinal = .GetOrdinal("fANALYTIC1")
                fAnalytic2Ordinal = .GetOrdinal("fANALYTIC2")
                fDescrLenOrdinal = .GetOrdinal("fDESCRLEN")
                fBodyOrdinal = .GetOrdinal("fBODY")
                fTSOrdinal = .GetOrdinal("fTS")
            End With
        End Sub

        Protected Overrides Sub ProcessDataReaderRow(reader As SqlClient.SqlDataReader)
            Dim str() As String
            Dim Spaces As String
            Dim row As New ChartOfAccountsRow(Schema)
            With row
                .Acc = reader.GetString(fAccOrdinal)
                ' Space Count for Acc.Code in tree projection (if Path = '!01!1' , retrieves '            01']
                .Path = reader.GetString(fPathOrdinal)
                ' The indent is two spaces for each '!'-separated part beyond the first. For
                ' example, Path '!01!1' trims and splits into '', '01' and '1'; UBound is 2, so
                ' Acc gets 4 leading spaces.
                str = Split(.Path.Trim, Delimiter:="!")
                Spaces = Space(2 * UBound(str))
                .AccCodeForTree = Spaces & .Acc

                .Caption = reader.GetString(fCaptionOrdinal)
                .Type = reader.GetString(fAccTypeOrdinal)
                ' Unknown type codes leave TypeName at its empty default.
                If AccountsTypes.ContainsKey(.Type) Then
                    .TypeName = AccountsTypes(.Type)
                End If

                .ParentAcc = reader.GetString(fParentOrdinal)
                .Leaf = reader.GetBoolean(fAccLeafOrdinal)
                .CurrString = reader.GetString(fCurrenciesOrdinal)
                .OffBalance = reader.GetBoolean(fOffBalanceOrdinal)

                .Ident = reader.GetBoolean(fIdentOrdinal)
                .Analytic1 = reader.GetBoolean(fAnalytic1Ordinal)
                .Analytic2 = reader.GetBoolean(fAnalytic2Ordinal)
                ' fDESCRLEN is NULL when there is no description, so the null check comes first.
                ' An empty description also counts as absent.
                .DescrExists = Not reader.IsDBNull(fDescrLenOrdinal) AndAlso reader.GetInt32(fDescrLenOrdinal) > 0
                .Body = reader.GetString(fBodyOrdinal)
                ' Copies exactly 8 bytes into the existing TS array, which is sized for them.
                reader.GetBytes(fTSOrdinal, 0, .TS, 0, 8)
            End With
            Me.AddRow(row)
        End Sub

#Region "File Import"

        ' Imports synthetic account descriptions from a given folder
        Private Sub ImportSyntAccDescription(SyntAcc As String, FileName As String)
            ' Reading Description
            Dim desc As Byte() = File.ReadAllBytes(FileName)
            ' An empty file leaves the stored description unchanged. Otherwise the whole file goes
            ' into fDESCR as a VarBinary parameter sized to the file length.
            If desc IsNot Nothing AndAlso desc.Length > 0 Then
                ' Updating Description
                Using cmd As New SqlClient.SqlCommand()
                    With cmd
                        .Connection = BOS.Connection()
                        .CommandText =
                            " Update CHARTOFACC " &
                            "Set fDESCR = @Descr " &
                            " Where fACC = @Acc "

                        .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntAcc
                        .Parameters.Add("@Descr", SqlDbType.VarBinary, desc.Length).Value = desc

                        ' Zero affected rows means no account has this code. This is reported as
                        ' an ASException with the RowChangedWhenEdited resource message.
                        Dim effectedRows As Integer = .ExecuteNonQuery()
                        If effectedRows = 0 Then
                            Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
                        End If
                    End With
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Only accounts that have a file in Path, named after the transliterated account code plus
        ''' .rtf, are updated; others are skipped without error. Files are imported one at a time,
        ''' so an exception stops the loop and leaves earlier accounts already updated.
        ''' </summary>
        Public Sub ImportCOADescriptions(Path As String)
            Dim FileName As String = ""

            For Each accInfo In BOS.Cache.Accounts().GetList(ChartOfAccountsNodeType.All,
                                                             ChartOfAccountsPartnerIdentType.All,
                                                             "", "", False, True)
                FileName = IO.Path.Combine(Path, StringConverter.TranslitArmenian(accInfo.Acc, False) & ".rtf")
                If IO.File.Exists(FileName) Then
                    ImportSyntAccDescription(accInfo.Acc, FileName)
                End If
            Next
        End Sub

#End Region
    End Class

#End Region

End Namespace
