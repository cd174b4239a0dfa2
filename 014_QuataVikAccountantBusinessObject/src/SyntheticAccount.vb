' Represents one synthetic account row of the CHARTOFACC table: it loads a row by code, validates
' edits against the parent account, child accounts, remainders and currencies, and saves through
' the asp_addAcc or asp_editAcc stored procedures. StoredInDb, set by Load and by a successful
' Store, decides whether Store edits or adds and whether the edit-only checks run. The 8-byte TS
' stamp read by Load travels into the edit and delete procedures, and a zero row count from either
' means the row changed since it was read. Delete first runs ValidateDelete, which searches many
' tables and PARAMS for references to the code, and then removes the row inside a transaction.
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Accountant.BusinessObjects.Directories
''' <summary>
''' BOS, TS, StoredInDb, Extension and HasExtension are used throughout but not declared here, so
''' they come from AccountantPersistableObject. Every database call goes through BOS.Connection.
''' </summary>
Public Class SyntheticAccount
    Inherits AccountantPersistableObject
    ''' <summary>
    ''' Holds the account's currency codes in memory. Load fills it by splitting fCURRENCIES on "!",
    ''' callers change it through Currencies, and Store joins it back into CurrString.
    ''' </summary>
    Dim mCurrenciesCodes As Generic.List(Of String)
    Public Property AccountCode As String = ""                '<Key: 12
    Public Property Caption As String = ""                   '<Required: 255
    ''' <summary>
    ''' An empty value makes the account a root, and Store then sets the path to the code alone.
    ''' Store trims it before comparing it with AccountCode.
    ''' </summary>
    Public Property ParentAcc As String = ""                 '<FieldName: fPARENT,  Required: 12
    ''' <summary>
    ''' Store requires a non-blank value that exists among the account-type codes. The values "1",
    ''' "2" and "3" drive the parent and child compatibility rules.
    ''' </summary>
    Public Property Type As String = ""                      '<FieldName: fTYPE, Required: 1
    ''' <summary>
    ''' Only Load fills this, by looking Type up in the account-type provider. Store never sends it
    ''' to the database.
    ''' </summary>
    Public Property TypeName As String = ""
    Public Property Leaf As Boolean = True
    ''' <summary>
    ''' Has no setter. Store rebuilds it from the parent's path, "!" and the code; for example,
    ''' parent path "1!12" and code "123" give "1!12!123". It may be at most 104 characters long.
    ''' </summary>
    Public ReadOnly Property Path As String
        Get
            Return mPath
        End Get
    End Property
    ''' <summary>
    ''' Store overwrites this from Currencies before saving, so assigning it directly has no effect
    ''' on what gets stored.
    ''' </summary>
    Public Property CurrString As String = ""
    Public Property OffBalance As Boolean                    ' DEFAULT 0
    Public Property Ident As Boolean
    Public Property Analytic1 As Boolean
    Public Property Analytic2 As Boolean
    ''' <summary>
    ''' Load does not read this. It is written to fDESCR by StoreDescription only when it holds at
    ''' least one byte, so Nothing or an empty array leaves the stored description as it is.
    ''' </summary>
    Public Property Description As Byte()
    Dim mPath As String = ""
    ''' <summary>
    ''' Created and executed once in init so that Load can resolve TypeName without a further query.
    ''' </summary>
    Dim mDtpSyntheticAccountsTypes As DirectoriesInner.SyntheticAccountsTypesDataProvider
    ''' <summary>
    ''' Prepares an empty, unsaved account. StoredInDb stays false until Load or Store succeeds, so
    ''' a later Store takes the add path.
    ''' </summary>
    Sub New(ByVal BOS As BusinessObjectsServer)
        MyBase.New(BOS)
        init()
        ExtensionDefinition = BOS.MetaDataInfo.GetDocumentExtensionDefinition("Account")
    End Sub
    ''' <summary>
    ''' Builds the account and loads it by code. It throws AccNotExist if no row matches.
    ''' </summary>
    Sub New(ByVal BOS As BusinessObjectsServer, ByVal SyntheticAcc As String)
        Me.New(BOS)
        Load(SyntheticAcc)
    End Sub
    ''' <summary>
    ''' Executes the type provider immediately because Load calls GetValueByKey on it right after
    ''' reading fTYPE.
    ''' </summary>
    Private Sub init()
        mCurrenciesCodes = New Generic.List(Of String)
        mDtpSyntheticAccountsTypes = BOS.Data().GetSyntheticAccountsTypesDataProviderInnerDir(True)
        mDtpSyntheticAccountsTypes.Execute(Nothing)
    End Sub
    ''' <summary>
    ''' Returns the live list rather than a copy, so callers add and remove codes in place, and
    ''' Store and PrepareToExport see those changes.
    ''' </summary>
    Public ReadOnly Property Currencies As Generic.List(Of String)
        Get
            Return mCurrenciesCodes
        End Get
    End Property

    ''' <summary>
    ''' Reads a single CHARTOFACC row into the properties, the extension body, TS and the currency
    ''' list. A missing row throws before StoredInDb is set, so the object stays marked unsaved.
    ''' </summary>
    Private Sub Load(ByVal SyntheticAcc As String)
        Using cmd As New SqlClient.SqlCommand
            cmd.Connection = BOS.Connection
            cmd.CommandText = " SELECT fACC, fCAPTION, fPARENT, fTYPE, fLEAF  , fPATH, fCURRENCIES, fOFFBALANCE, fIDENT, fTS " _
                                      & ", fANALYTIC1, fANALYTIC2, fBODY " _
                                      & " FROM CHARTOFACC " _
                                      & " WHERE fACC = @Account "
            With cmd.Parameters
                ' Declared as NVarChar(12) to match the key length of AccountCode.
                .Add("@Account", SqlDbType.NVarChar, 12).Value = SyntheticAcc
            End With
            Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                With dr
                    If .Read Then
                        AccountCode = .GetString(.GetOrdinal("fACC"))
                        Caption = .GetString(.GetOrdinal("fCAPTION"))
                        ParentAcc = .GetString(.GetOrdinal("fPARENT"))
                        Type = .GetString(.GetOrdinal("fTYPE"))
                        ' Resolves the caption of the type code from the provider executed in
                        ' init.
                        TypeName = mDtpSyntheticAccountsTypes.GetValueByKey(Type)
                        Leaf = .GetBoolean(.GetOrdinal("fLEAF"))
                        mPath = .GetString(.GetOrdinal("fPATH"))
                        CurrString = .GetString(.GetOrdinal("fCURRENCIES"))
                        OffBalance = .GetBoolean(.GetOrdinal("fOFFBALANCE"))
                        Ident = .GetBoolean(.GetOrdinal("fIDENT"))
                        Analytic1 = .GetBoolean(.GetOrdinal("fANALYTIC1"))
                        Analytic2 = .GetBoolean(.GetOrdinal("fANALYTIC2"))

                        ' The XML body is loaded only when an extension definition exists and the
                        ' column is not NULL. Otherwise Extension keeps its defaults.
                        If HasExtension AndAlso (Not .IsDBNull(.GetOrdinal("fBODY"))) Then
                            Extension.LoadFromXML(.GetString(.GetOrdinal("fBODY")))
                        End If
                        ' Copies the 8-byte row stamp into TS, which must already be a buffer of
                        ' at least 8 bytes. Edit and delete later send this value back to detect
                        ' concurrent changes.
                        .GetBytes(.GetOrdinal("fTS"), 0, TS, 0, 8)

                        ' A blank string adds nothing. Otherwise the trimmed text is split on "!",
                        ' so "A!B" adds "A" and "B" to the list.
                        If Not String.IsNullOrWhiteSpace(CurrString) Then
                            For Each Cur As String In Split(CurrString.Trim(), "!")
                                mCurrenciesCodes.Add(Cur)
                            Next
                        End If
                    Else
                        Throw New ASException(String.Format(Resources.Resources.AccNotExist, SyntheticAcc))
                    End If
                End With
            End Using
            ' Reached only after a row was read, because the Else branch throws first. This
            ' switches Store to the edit path.
            StoredInDb = True
        End Using
    End Sub

    ''' <summary>
    ''' Returns True when both types are equal or the parent type is "3". For example, ("1","3")
    ''' gives True, and ("2","1") gives False.
    ''' </summary>
    Public Shared Function isAcceptableAccountType(ByVal AccType As String, ByVal ParentAccType As String) As Boolean
        If AccType = ParentAccType OrElse ParentAccType = "3" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Trims and validates the fields, computes Path, runs extra checks when editing an existing
    ''' row, validates the extension, rebuilds CurrString, and then calls asp_editAcc or asp_addAcc.
    ''' The description and TS are updated only after the procedure succeeds.
    ''' </summary>
    Public Overrides Sub Store(ByVal sr As Core.StoreRequest)
        Dim ParAcc As SyntheticAccount = Nothing
        Dim Status As Integer
        Dim newTS As Byte()

        ' Runs before trimming and the code checks, so the validations see the values that will
        ' actually be saved.
        RemoveIllegalChars()
        AccountCode = AccountCode.Trim
        ParentAcc = ParentAcc.Trim
        ' "!" is rejected because Path and CurrString both use it as their separator.
        If InStr(AccountCode, "!") <> 0 Then Throw New ASException(Resources.Resources.ValidateCodeContainsSymb, "Code")
        ' An account cannot be its own parent. Both values are already trimmed, so "12 " and "12"
        ' also match here.
        If ParentAcc = AccountCode Then Throw New ASException(Resources.Resources.AccountAndParentValidate, "Code")
        If String.IsNullOrWhiteSpace(Type) Then Throw New ASException(Resources.Resources.ValidateEmptyTypeName, "Type")

        ' Counts the account-type directory rows whose Code equals Type. Zero matches means the
        ' type is unknown and is reported against the "Type" field.
        If ((From row As Core.DirectoriesInner.CodeCaptionPairsRow In BOS.Data().GetSyntheticAccountsTypesDataProviderInnerDir(False).Execute(Nothing)
              Where row.Code = Type
              Select row.Caption).Count() = 0) Then
            Throw New ASException(String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName, Core.Resources.TypeWord, Type, Resources.Resources.AccTypes), "Type")
        End If

        If Not String.IsNullOrWhiteSpace(ParentAcc) Then
            ' Checks that the parent exists through the accounts cache before the parent is loaded
            ' from the database further down.
            If BOS.Cache.Accounts().GetAccountByCode(ParentAcc, True) Is Nothing Then Throw New ASException(String.Format(Resources.Resources.ParentAccNotExist, AccountCode, ParentAcc), "Parent")
        End If
        ' A root's path is its own code. A child's path is the parent's stored path plus "!" and
        ' the code, so the parent must be loaded first.
        If String.IsNullOrWhiteSpace(ParentAcc) Then
            mPath = AccountCode
        Else
            ' Loads the parent from the database to get its Path, Type and OffBalance. ParAcc is
            ' reused later by the edit-only type check.
            ParAcc = New SyntheticAccount(BOS, ParentAcc)
            mPath = ParAcc.Path & "!" & AccountCode
            ' AndAlso binds tighter than OrElse, so this rejects a parent of type "1" with a child
            ' that is not "1", and a parent of type "2" with a child that is not "2". A parent of
            ' type "3" accepts any child type.
            If ParAcc.Type = "1" AndAlso Type <> "1" OrElse ParAcc.Type = "2" AndAlso Type <> "2" Then
                Throw New ASException(Resources.Resources.ValidAccParentType, "Type")
            End If
            ' A child must have the same off-balance flag as its parent.
            If ParAcc.OffBalance <> OffBalance Then
                Throw New ASException(Resources.Resources.ValidAccParentOffBal, "OffBalance")
            End If
            ' 104 matches the size of the @Path parameter. A deeper chain of codes would not fit
            ' in the column.
            If Len(Path) > 104 Then Throw New ASException(Resources.Resources.ValidateDepthLevIsLimit, "Parent")

            ' When editing, the code-prefix rule is checked only if the stored parent differs from
            ' the new one. With parent "12", code "123" passes and code "213" fails while
            ' CheckSyntheticSubAccountCode is on.
            If StoredInDb Then ' Խմբագրում 
                Dim storedAccount As New SyntheticAccount(BOS, AccountCode)
                If storedAccount.ParentAcc <> ParentAcc Then ' Փոխվել է հաշվի հայրը, պետք է հսկվի որ մասնակի հաշվի կոդը լինի մայր հաշվի կոդը պարունակող 
                    If BOS.Params().CheckSyntheticSubAccountCode AndAlso Left(AccountCode, Len(ParentAcc)) <> ParentAcc Then
                        Throw New ASException(Resources.Resources.SyntheticSubAccountAndParentAccountCodesInconsistency, "Parent")
                    End If
                End If
            Else
                ' New accounts always face the prefix rule while the parameter is on. The error is
                ' reported against "Code" here instead of "Parent".
                If BOS.Params().CheckSyntheticSubAccountCode AndAlso Left(AccountCode, Len(ParentAcc)) <> ParentAcc Then
                    Throw New ASException(Resources.Resources.SyntheticSubAccountAndParentAccountCodesInconsistency, "Code")
                End If
            End If
        End If
        ' Edit-only checks. They compare against the row as currently stored and against the
        ' account's children and remainders.
        If StoredInDb Then
            ' A fresh copy of the stored row, loaded so that the parent and type changes can be
            ' detected against the database state.
            Dim Prev As New SyntheticAccount(BOS, AccountCode)
            If Prev.ParentAcc.Trim <> ParentAcc Then
                If Not String.IsNullOrWhiteSpace(ParentAcc) Then
                    ' When the parent changes, the type must equal the parent's type or the parent
                    ' must be "3". ParAcc was loaded above whenever ParentAcc is not blank.
                    If Not SyntheticAccount.isAcceptableAccountType(Type, ParAcc.Type) Then
                        Throw New ASException(Resources.Resources.ValidAccParentType, "Parent")
                    End If
                End If
            End If

            ' A type "3" account accepts any children. For other types, the loop stops at the
            ' first conflicting child: any child of type "3", or a "1"/"2" child whose type
            ' differs from this account's. For example, Type "1" with a child of type "2" sets
            ' Correct and throws.
            If Type <> "3" Then
                Dim Correct As Boolean = False
                For Each ChildType As String In BOS.Cache.Accounts().GetChildAccountsTypes(AccountCode, True)
                    Select Case ChildType
                        Case "1"
                            If Type <> "1" Then
                                Correct = True
                                Exit For
                            End If
                        Case "2"
                            If Type <> "2" Then
                                Correct = True
                                Exit For
                            End If
                        Case "3"
                            Correct = True
                            Exit For
                    End Select
                Next
                If Correct Then Throw New ASException(Resources.Resources.ValidParentSubsetAccType, "Type")
            End If

            ' Each current currency is passed with the new Type to BOS.CS.CheckRems. An empty list
            ' skips this step.
            For Each Cur As String In Currencies
                BOS.CS.CheckRems(AccountCode, Cur, Type)
            Next
            ' When the type changes, the existing remainders are verified against a row that
            ' carries the new type.
            If Prev.Type <> Type Then
                'ստուգում ենք փոխված բաղադրիչի սիմվոլի վրա
                Dim SyntAccountRow As AccountsCacheRow = BOS.Cache().Accounts.GetAccountByCode(AccountCode, True)
                If SyntAccountRow Is Nothing Then
                    Throw New ASException(String.Format(Resources.Resources.AccNotExist, AccountCode))
                End If
                'Փոխարինում ենք նախորդ տողի անձնագիրը նորով
                SyntAccountRow = New AccountsCacheRow(SyntAccountRow.Acc, SyntAccountRow.AccCodeForTree, SyntAccountRow.Caption, SyntAccountRow.ParentAcc, Type,
                                                     SyntAccountRow.TypeName, SyntAccountRow.Leaf, SyntAccountRow.Path, SyntAccountRow.CountCurr, SyntAccountRow.CurrString,
                                                     SyntAccountRow.OffBalance, SyntAccountRow.Ident, SyntAccountRow.Analytic1, SyntAccountRow.Analytic2, SyntAccountRow.DescrExists, SyntAccountRow.Body, SyntAccountRow.Schema)
                VerifyAccountRemainsByPartnerCurAnalytics(SyntAccountRow)
            End If
            ' Passes the full in-memory currency list to BOS.CS.CheckAccountCurrencies before
            ' saving.
            BOS.CS().CheckAccountCurrencies(AccountCode, Currencies)

        End If
        ' Extension validation runs after all the account checks and before anything is written.
        If HasExtension Then
            Extension.ValidateAndCalculate(Me, BOS, sr)
        End If
        Dim strBody As String = Nothing
        ' Rebuilds CurrString from the list. ["A","B"] becomes "!A!B", and Mid removes the leading
        ' "!" to give "A!B". An empty list leaves "".
        CurrString = ""
        If Currencies.Count > 0 Then
            For Each CurCode As String In Currencies
                CurrString &= "!" & CurCode.Trim
            Next
            CurrString = Mid(CurrString, 2)
        End If
        Using updCmd As New SqlClient.SqlCommand
            With updCmd
                .Connection = BOS.Connection
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = AccountCode
                .Parameters.Add("@Caption", SqlDbType.NVarChar, 255).Value = Caption
                .Parameters.Add("@Path", SqlDbType.NVarChar, 104).Value = Path
                .Parameters.Add("@Parent", SqlDbType.NVarChar, 12).Value = ParentAcc
                .Parameters.Add("@Leaf", SqlDbType.Bit).Value = Leaf
                .Parameters.Add("@Type", SqlDbType.Char, 1).Value = Type
                .Parameters.Add("@Ident", SqlDbType.Bit).Value = Ident
                .Parameters.Add("@Analytic1", SqlDbType.Bit).Value = Analytic1
                .Parameters.Add("@Analytic2", SqlDbType.Bit).Value = Analytic2
                .Parameters.Add("@OffBalance", SqlDbType.Bit).Value = OffBalance
                ' The joined currency string must fit in 90 characters.
                .Parameters.Add("@Currencies", SqlDbType.NVarChar, 90).Value = CurrString
                If HasExtension Then strBody = Extension.ToXML

                ' A blank or missing extension body is stored as NULL rather than as an empty
                ' string.
                With .Parameters.Add("@BODY", SqlDbType.NVarChar, 3000)
                    If String.IsNullOrWhiteSpace(strBody) Then
                        .Value = DBNull.Value
                    Else
                        .Value = strBody
                    End If
                End With
                ' When editing, @TSI carries the stamp read by Load. A @RowCount of 0 means the
                ' row changed or disappeared since then, and @TSO returns the new stamp.
                If StoredInDb Then
                    .CommandText = "asp_editAcc"
                    .Parameters.Add("@TSI", SqlDbType.VarBinary, 8).Value = TS
                    .Parameters.Add("@TSO", SqlDbType.VarBinary, 8).Direction = ParameterDirection.Output
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    If CType(.Parameters("@RowCount").Value, Integer) = 0 Then Throw New ASException(Core.Resources.RowChangedWhenEdited)
                    newTS = CType(.Parameters("@TSO").Value, Byte())
                Else
                    ' When adding, a @Status of 2 reports that the code already exists. @TS
                    ' returns the stamp of the new row.
                    .Connection = BOS.Connection()
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "asp_addAcc"
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Direction = ParameterDirection.Output
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    Status = CType(.Parameters("@Status").Value, Integer)
                    If Status = 2 Then Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, AccountCode, Core.Resources.Account), "Code")
                    newTS = CType(.Parameters("@TS").Value, Byte())
                End If
            End With
        End Using

        ' Runs after the insert or update because its UPDATE needs the row to exist, and it throws
        ' if no row matches.
        StoreDescription()
        BOS.Cache.Accounts().UpdateTS()
        ' TS and StoredInDb change only after every write has succeeded, so a failure leaves the
        ' object in its previous state.
        TS = newTS
        StoredInDb = True
    End Sub

    ''' <summary>
    ''' Calls VerifyRemains once for each combination of partner (only when Ident is set; otherwise
    ''' -1), currency, and distinct analytic values found in ACCREST. A missing analytic is sent as
    ''' " ", except An2, which is "" when only Analytic1 is on. For example, 2 partners, 1 currency
    ''' and 3 Analytic1 values make 6 calls, and an empty currency list makes none.
    ''' </summary>
    Private Sub VerifyAccountRemainsByPartnerCurAnalytics(ByVal SyntAccountRow As AccountsCacheRow)
        Dim AnalitycList1 As New Generic.List(Of String)
        Dim AnalitycList2 As New Generic.List(Of String)
        If Analytic1 Then
            AnalitycList1 = GetAnalytic1List()
        End If
        If Analytic2 Then
            AnalitycList2 = GetAnalytic2List()
        End If
        If Ident Then
            ' Partners are the distinct fPARTID values already recorded in ACCREST for this code.
            For Each Partner As Integer In GetPartnerList()
                For Each Cur As String In Currencies
                    If Analytic1 AndAlso Analytic2 Then
                        For Each An1 As String In AnalitycList1
                            For Each An2 As String In AnalitycList2
                                BOS.CS().VerifyRemains(SyntAccountRow, Partner, An1, An2, Cur, True)
                            Next
                        Next
                    Else
                        If Analytic1 Then
                            For Each An1 As String In AnalitycList1
                                BOS.CS.VerifyRemains(SyntAccountRow, Partner, An1, "", Cur, True)
                            Next
                        Else
                            If Analytic2 Then
                                For Each An2 As String In AnalitycList2
                                    BOS.CS.VerifyRemains(SyntAccountRow, Partner, " ", An2, Cur, True)
                                Next
                            Else
                                BOS.CS.VerifyRemains(SyntAccountRow, Partner, " ", " ", Cur, True)
                            End If
                        End If

                    End If
                Next
            Next
        Else
            ' Without Ident, no partner list is read, and -1 is passed in place of a partner id.
            For Each Cur As String In Currencies
                If Analytic1 AndAlso Analytic2 Then
                    For Each An1 As String In AnalitycList1
                        For Each An2 As String In AnalitycList2
                            BOS.CS().VerifyRemains(SyntAccountRow, -1, An1, An2, Cur, True)
                        Next
                    Next
                Else
                    If Analytic1 Then
                        For Each An1 As String In AnalitycList1
                            BOS.CS.VerifyRemains(SyntAccountRow, -1, An1, "", Cur, True)
                        Next
                    Else
                        If Analytic2 Then
                            For Each An2 As String In AnalitycList2
                                BOS.CS.VerifyRemains(SyntAccountRow, -1, " ", An2, Cur, True)
                            Next
                        Else
                            BOS.CS.VerifyRemains(SyntAccountRow, -1, " ", " ", Cur, True)
                        End If
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Writes Description into fDESCR of the account's row, with the parameter size taken from the
    ''' array length. It throws RowChangedWhenEdited if no row matches the code.
    ''' </summary>
    Private Sub StoreDescription()
        If Description IsNot Nothing AndAlso Description.Length > 0 Then
            Using updCmd As New SqlClient.SqlCommand
                updCmd.Connection = BOS.Connection
                updCmd.CommandText = " Update CHARTOFACC Set fDESCR = @Descr " _
                            & " Where fACC = @Acc "
                With updCmd.Parameters
                    .Add("@Acc", SqlDbType.NVarChar, 12).Value = AccountCode
                    .Add("@Descr", SqlDbType.VarBinary, Description.Length).Value = Description
                End With

                If updCmd.ExecuteNonQuery = 0 Then Throw New ASException(Core.Resources.RowChangedWhenEdited)
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Copies the fields, a separate currency list and a cloned extension into a new object. The
    ''' copy keeps an empty AccountCode and the default TS, and it is not marked stored, so storing
    ''' it takes the add path once a code is set.
    ''' </summary>
    Public Function Clone() As SyntheticAccount
        Dim result As New SyntheticAccount(BOS)
        With result
            .Caption = Caption
            .ParentAcc = ParentAcc
            .Type = Type
            .TypeName = TypeName
            .Leaf = Leaf
            .mPath = Path
            .CurrString = CurrString
            .OffBalance = OffBalance
            .Ident = Ident
            .Analytic1 = Analytic1
            .Analytic2 = Analytic2
            For Each Cur As String In Currencies
                .Currencies.Add(Cur)
            Next
            If HasExtension Then
                .Extension = Extension.Clone()
            End If
        End With
        Return result
    End Function

    ''' <summary>
    ''' Builds one ChartOfAccount exchange record. The description is read from the database rather
    ''' than from the Description property, and it is Base64-encoded only when present.
    ''' </summary>
    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim accToExport As New Accountant.BusinessObjects.Exchange.ChartOfAccount()
        With accToExport
            .Acc = Me.AccountCode
            .Name = Me.Caption
            .ParentAcc = Me.ParentAcc
            .Type = Me.Type
            .Ident = Me.Ident
            .Leaf = Me.Leaf
            .OffBalance = Me.OffBalance
            .Analytic1 = Me.Analytic1
            .Analytic2 = Me.Analytic2

            Dim d As Byte() = BOS.CS.LoadSyntAccDescr(.Acc)
            If (d IsNot Nothing) Then
                .Description = Convert.ToBase64String(d)
            End If

            ' init always creates the list, so the record always gets an AvailableCurrencies
            ' collection, possibly empty.
            If Me.Currencies IsNot Nothing Then
                .AvailableCurrencies = New Exchange.AvailableCurrencies()
                For Each currency As String In Me.Currencies
                    .AvailableCurrencies.Add(currency)
                Next
            End If
            If Me.HasExtension Then
                .Extension = Me.Extension.ToExchange("http://www.quatavik.example/Accountant/6.0")
            End If
        End With
        Return New Core.Exchange.ExchangeBase() {accToExport}
    End Function
    ''' <summary>
    ''' Returns the distinct partner ids in ACCREST for this code, using the report timeout. The
    ''' Finally block disposes the command even if the reader throws.
    ''' </summary>
    Private Function GetPartnerList() As Generic.List(Of Integer)
        Dim Cmd As New SqlClient.SqlCommand
        Dim partner As Integer
        Dim res As New Generic.List(Of Integer)
        Try
            Cmd.Connection = BOS.Connection
            Cmd.CommandTimeout = BOS.ReportQueryTimeout
            Cmd.CommandText = "SELECT DISTINCT fPARTID FROM ACCREST WHERE fACC = @Acc "
            Cmd.Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = AccountCode
            Using dr As SqlClient.SqlDataReader = Cmd.ExecuteReader()
                Do While dr.Read()
                    partner = dr.GetInt32(0)
                    res.Add(partner)
                Loop
            End Using
        Finally
            If (Cmd IsNot Nothing) Then
                Cmd.Dispose()
            End If

        End Try
        Return res
    End Function
    ''' <summary>
    ''' Returns the distinct fANALYTIC1 values in ACCREST for this code, using the same pattern as
    ''' GetPartnerList.
    ''' </summary>
    Private Function GetAnalytic1List() As Generic.List(Of String)
        Dim Cmd As New SqlClient.SqlCommand
        Dim anal1 As String
        Dim res As New Generic.List(Of String)
        Try
            Cmd.Connection = BOS.Connection
            Cmd.CommandTimeout = BOS.ReportQueryTimeout
            Cmd.CommandText = "SELECT DISTINCT fANALYTIC1 FROM ACCREST WHERE fACC = @Acc "
            Cmd.Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = AccountCode
            Using dr As SqlClient.SqlDataReader = Cmd.ExecuteReader()
                Do While dr.Read()
                    anal1 = dr.GetString(0)
                    res.Add(anal1)
                Loop
            End Using
        Finally
            If (Cmd IsNot Nothing) Then
                Cmd.Dispose()
            End If

        End Try
        Return res
    End Function
    ''' <summary>
    ''' Returns the distinct fANALYTIC2 values in ACCREST for this code, using the same pattern as
    ''' GetPartnerList.
    ''' </summary>
    Private Function GetAnalytic2List() As Generic.List(Of String)
        Dim Cmd As New SqlClient.SqlCommand
        Dim anal2 As String
        Dim res As New Generic.List(Of String)
        Try
            Cmd.Connection = BOS.Connection
            Cmd.CommandTimeout = BOS.ReportQueryTimeout
            Cmd.CommandText = "SELECT DISTINCT fANALYTIC2 FROM ACCREST WHERE fACC = @Acc "
            Cmd.Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = AccountCode
            Using dr As SqlClient.SqlDataReader = Cmd.ExecuteReader()
                Do While dr.Read()
                    anal2 = dr.GetString(0)
                    res.Add(anal2)
                Loop
            End Using
        Finally
            If (Cmd IsNot Nothing) Then
                Cmd.Dispose()
            End If

        End Try
        Return res
    End Function

    ''' <summary>
    ''' Throws on the first usage that blocks deletion. For a non-leaf account, that is children or
    ''' correspondences. For a leaf, it is correspondences, entries, draft entries, non-zero
    ''' remainders, quantity rows, references in the listed tables, and matching PARAMS values. On
    ''' success, bExistZeroRemains is True only when ACCREST rows exist and all of them are zero.
    ''' </summary>
    Public Sub ValidateDelete(ByRef bExistZeroRemains As Boolean)
        bExistZeroRemains = False
        If Not Leaf Then ' Troxely synectik hashivs chi kari jnjvi
            If BOS.CS.ExistChildAcc(AccountCode) Then Throw New ASException(String.Format(Resources.Resources.ValidateAccHaveLeafs, AccountCode))
            If ExistCorrespondanceSyntAcc(AccountCode) Then Throw New ASException(String.Format(Resources.Resources.ExistCorrByAcc, AccountCode))
        Else
            Dim s As AccountUsage = GetUsage()
            If s.Correspondance Then Throw New ASException(String.Format(Resources.Resources.ExistCorrByAcc, AccountCode))
            If s.Entries Then Throw New ASException(String.Format(Resources.Resources.ValidateAccHaveEntry, AccountCode))
            If s.DraftEntries Then Throw New ASException(String.Format(Resources.Resources.ValidateAccHaveDraftEntry, AccountCode))
            If s.NoneZeroRemainders Then Throw New ASException(String.Format(Resources.Resources.ValidateAccHaveRemains, AccountCode))
            If s.MTRows Then Throw New ASException(String.Format(Resources.Resources.AccHasTurnOverWithMT, AccountCode))
            ' Reaching this line means NoneZeroRemainders was False, so any remainder rows that
            ' exist are all zero.
            bExistZeroRemains = s.Remainders
            ' Each entry is a "TABLE FIELD" pair naming a column that may hold an account code. A
            ' table appears more than once when several of its columns are checked.
            Dim sections As Generic.List(Of String) = New Generic.List(Of String) From {String.Concat("ACCOUNTSINBANK", " ", "fACC"), String.Concat("CASHES", " ", "fACC") _
                                        , String.Concat("MATERIALS", " ", "fACC"), String.Concat("SERVICES", " ", "fACC") _
                                        , String.Concat("GROUPREVALUATIONLIST", " ", "fACC"), String.Concat("RECONCILIATIONACCLIST", " ", "fACCOUNT") _
                                        , String.Concat("MTHI", " ", "fACC"), String.Concat("MTINCOMELIST", " ", "fACC"), String.Concat("MTINCOMEREMLIST", " ", "fACC") _
                                        , String.Concat("MTMOVELIST", " ", "fACCINCEXP") _
                                        , String.Concat("MTINVOICELIST", " ", "fACCEXPENSE"), String.Concat("MTINVOICELIST", " ", "fACCINCOME") _
                                        , String.Concat("MTCOMPLECTATIONLIST", " ", "fACC"), String.Concat("MTDECOMPLECTATIONLIST", " ", "fACC") _
                                        , String.Concat("MTOVERHEADEXPLIST", " ", "fACC"), String.Concat("MTIMPORTDECLARATIONLIST", " ", "fACC") _
                                        , String.Concat("MTREVALUATIONLIST", " ", "fACC"), String.Concat("MTVATCORRECTIONLIST", " ", "fACC") _
                                        , String.Concat("MTEXPDRAFTLIST", " ", "fACC"), String.Concat("MTRETFROMCUSTLIST", " ", "fACCCOST") _
                                        , String.Concat("MTRETFROMCUSTLIST", " ", "fACCEXPENSE"), String.Concat("MTRETFROMCUSTLIST", " ", "fACCINCOME") _
                                        , String.Concat("RECEIVEDSERVICELIST", " ", "fACC"), String.Concat("FADEPARTMENTS", " ", "fEXPACC") _
                                        , String.Concat("FADEPARTMENTS", " ", "fEXPACCQW"), String.Concat("FATYPES", " ", "fBALACC") _
                                        , String.Concat("FATYPES", " ", "fDEPACC"), String.Concat("FAINVNUM", " ", "fPARTACC") _
                                        , String.Concat("FAMOVELIST", " ", "fBALACC"), String.Concat("FAMOVELIST", " ", "fDEPACC") _
                                        , String.Concat("FAMOVELIST", " ", "fEXPACC"), String.Concat("FAAMTLIST", " ", "fEXPACC") _
                                        , String.Concat("FADRAFTMOVELIST", " ", "fBALACC"), String.Concat("FADRAFTMOVELIST", " ", "fDEPACC") _
                                        , String.Concat("FADRAFTMOVELIST", " ", "fEXPACC"), String.Concat("FADRAFTAMTLIST", " ", "fEXPACC") _
                                        , String.Concat("EMPLOYEES", " ", "fSALARYACC"), String.Concat("WFEESHOLDS", " ", "fACCCODE") _
                                        , String.Concat("WENTRIES", " ", "fACC"), String.Concat("WENTRIES", " ", "fACCCORR")}
            Dim sqlTableName As String
            Dim sqlFieldName As String
            Using cmd As New SqlClient.SqlCommand
                With cmd
                    .Connection = BOS.Connection()
                    .CommandTimeout = BOS.ReportQueryTimeout
                    .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = AccountCode

                    ' Splits each pair on the space. For example, "FATYPES fBALACC" gives table
                    ' FATYPES and field fBALACC. The names are concatenated into the SQL, and the
                    ' code value stays a parameter.
                    For Each s1 As String In sections
                        Dim sp() As String = Split(s1, " ")
                        sqlTableName = sp(0)
                        sqlFieldName = sp(1)
                        .CommandText = " IF EXISTS(SELECT * FROM " & sqlTableName & "  " _
                                                & " WHERE " & sqlFieldName & " = @Acc )  SELECT 1 ELSE SELECT 0 "
                        ' The first table that references the code stops the loop with a message
                        ' naming that table and field.
                        If CType(.ExecuteScalar, Short) > 0 Then Throw New ASException(GetErrorText(sqlTableName, sqlFieldName))
                    Next
                    ' A space-separated list of fPARID values. It is turned into a filter
                    ' condition on fPARID for the PARAMS query below.
                    Dim GroupOfParams As String
                    GroupOfParams = CStr(31) & " " & CStr(32) & " " _
                                    & CStr(33) & " " & CStr(34) & " " _
                                    & CStr(36) & " " & CStr(37) & " " _
                                    & CStr(39) & " " & CStr(41) & " " _
                                    & CStr(126) & " " & CStr(125) & " " _
                                    & CStr(146) & " " & CStr(147) & " " _
                                    & CStr(83) & " " & CStr(102) & " " _
                                    & CStr(103) & " " & CStr(104) & " " _
                                    & CStr(128) & " " & CStr(111) & " " _
                                    & CStr(112) & " " & CStr(122) & " " _
                                    & CStr(121) & " " & CStr(152) & " " _
                                    & CStr(153) & " " & CStr(154) & " " _
                                    & CStr(155) & " " & CStr(156) & " " _
                                    & CStr(157) & " " & CStr(10024) & " " _
                                    & CStr(10025) & " " & CStr(10031)
                    GroupOfParams = GroupOfParams & " " & CStr(166)

                    ' Fails if any PARAMS row among the listed ids has fVALUE equal to the code.
                    .CommandText = " IF EXISTS(SELECT * FROM PARAMS " _
                                & " WHERE fVALUE = @Acc " & StringExtension.CreateListCondition("+ " & GroupOfParams, "fPARID", " ", True) & "  )  SELECT 1 ELSE SELECT 0 "
                    If CType(.ExecuteScalar, Short) > 0 Then Throw New ASException(String.Format(Resources.Resources.SyntheticAccExistenceInPARAMSTable, AccountCode.Trim()))

                End With
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Produces the localized table and field text, followed by the trimmed code in parentheses.
    ''' </summary>
    Private Function GetErrorText(ByVal sqlTableName As String, ByVal sqlFieldName As String) As String
        Return GetErrorTextInner(sqlTableName, GetFieldName(sqlFieldName)) & " (" & AccountCode.Trim() & ")"
    End Function

    ''' <summary>
    ''' Directory tables use one message template. Any other table name is passed to the
    ''' document-list mapping with its own template.
    ''' </summary>
    Private Function GetErrorTextInner(ByVal sqlTableName As String, ByVal FieldName As String) As String
        Dim IsSectionTable As Boolean = True
        Dim ErrorText As String = ""
        sqlTableName = sqlTableName.Trim
        Select Case sqlTableName.ToUpper
            Case "ACCOUNTSINBANK"
                ErrorText = Core.Resources.AccountInBank
            Case "CASHES"
                ErrorText = Core.Resources.Cashes
            Case "MATERIALS"
                ErrorText = Resources.Resources.Materials
            Case "SERVICES"
                ErrorText = Core.Resources.Services
            Case "MTHI"
                ErrorText = Resources.Resources.MTOperationsJournal
            Case "FADEPARTMENTS"
                ErrorText = Resources.Resources.FAStructDepartments
            Case "FATYPES"
                ErrorText = Resources.Resources.FATypes
            Case "FAINVNUM"
                ErrorText = Resources.Resources.FAInvNums
            Case "EMPLOYEES"
                ErrorText = Core.Resources.Employees
            Case "WFEESHOLDS"
                ErrorText = Resources.Resources.FeesHolds
            Case "WENTRIES"
                ErrorText = Resources.Resources.WgEntriesCaption
            Case Else
                ErrorText = GetErrorTextInnerForDocList(sqlTableName, FieldName)
                IsSectionTable = False
        End Select

        If (IsSectionTable) Then
            Return BuildErrorTextForDirectories(ErrorText, FieldName)
        Else
            Return ErrorText
        End If
    End Function

    ''' <summary>
    ''' Maps column names, case-insensitively, to localized field captions. An unknown column
    ''' returns its trimmed name unchanged.
    ''' </summary>
    Private Function GetFieldName(ByVal sqlFieldName As String) As String
        sqlFieldName = sqlFieldName.Trim
        GetFieldName = ""
        Select Case sqlFieldName.ToUpper

            Case "FACC", "FACCCODE"
                GetFieldName = Core.Resources.Account
            Case "FACCINCEXP"
                GetFieldName = Resources.Resources.IncomeAccount & "/" & Resources.Resources.ExpenseAccount
            Case "FACCEXPENSE"
                GetFieldName = Resources.Resources.ExpenseAccount
            Case "FACCINCOME"
                GetFieldName = Resources.Resources.EarnAcc
            Case "FEXPACC", "FEXPACCQW"
                GetFieldName = Resources.Resources.ExpAcc
            Case "FBALACC"
                GetFieldName = Resources.Resources.FAFirstCostAcc
            Case "FDEPACC"
                GetFieldName = Resources.Resources.FAAmortAcc
            Case "FPARTACC"
                GetFieldName = Resources.Resources.MatakararAccount
            Case "FSALARYACC"
                GetFieldName = Resources.Resources.EmplSalaryFundAccount
            Case "FACCCORR"
                GetFieldName = Core.Resources.CorrAcc
            Case Else
                GetFieldName = sqlFieldName
        End Select
    End Function

    Private Function BuildErrorTextForDirectories(ByVal TableName As String, ByVal FieldName As String) As String
        Return String.Format(Resources.Resources.SyntheticAccExistenceInTableByField, TableName, FieldName)
    End Function
    Private Function BuildErrorTextForDocLilst(ByVal TableName As String, ByVal FieldName As String) As String
        Return String.Format(Resources.Resources.SyntheticAccExistenceInDocListTableByField, TableName, FieldName)
    End Function

    ''' <summary>
    ''' Maps document-list table names to localized captions, matching case-sensitively. Unknown
    ''' names and MTEXPDRAFTLIST are shown as the raw table name.
    ''' </summary>
    Private Function GetErrorTextInnerForDocList(ByVal sqlTableName As String, ByVal FieldName As String) As String
        Dim ErrorText As String = ""
        Select Case sqlTableName
            Case "MTMOVELIST"
                ErrorText = Resources.Resources.DocMTMove
            Case "MTINVOICELIST"
                ErrorText = Core.Resources.Invoice
            Case "MTCOMPLECTATIONLIST"
                ErrorText = Resources.Resources.MTComplectation
            Case "MTDECOMPLECTATIONLIST"
                ErrorText = Resources.Resources.DocMTDeComplectation
            Case "MTOVERHEADEXPLIST"
                ErrorText = Core.Resources.DocMTOverheadExpenses
            Case "MTIMPORTDECLARATIONLIST"
                ErrorText = Resources.Resources.DocMTImportDeclaration
            Case "MTREVALUATIONLIST"
                ErrorText = Resources.Resources.MaterialRevaluation
            Case "MTVATCORRECTIONLIST"
                ErrorText = Resources.Resources.MTVATCorrectionDoc
            Case "MTEXPDRAFTLIST"
                ErrorText = "MTEXPDRAFTLIST"
            Case "RECEIVEDSERVICELIST"
                ErrorText = Core.Resources.BoughtServices
            Case "MTINCOMELIST"
                ErrorText = Core.Resources.DocMTIncome
            Case "MTINCOMEREMLIST"
                ErrorText = Resources.Resources.DocMTIncomeRem
            Case "MTRETFROMCUSTLIST"
                ErrorText = Resources.Resources.DocMTReturnFromCustomer
            Case "FAMOVELIST"
                ErrorText = Resources.Resources.FAMOVOp
            Case "FAAMTLIST"
                ErrorText = Resources.Resources.FAAMTOp
            Case "FADRAFTMOVELIST"
                ErrorText = Resources.Resources.FAMOVOp & "(" & Core.Resources.Draft & ")"
            Case "FADRAFTAMTLIST"
                ErrorText = Resources.Resources.FAAMTOp & "(" & Core.Resources.Draft & ")"
            Case "GROUPREVALUATIONLIST"
                ErrorText = Resources.Resources.AccGroupRevaluation & "/" & Resources.Resources.PartnersGroupRevaluation
            Case Else
                ErrorText = sqlTableName
        End Select
        Return BuildErrorTextForDocLilst(ErrorText, FieldName)
    End Function

    Public Overrides Sub Delete(Optional ByVal isFullDelete As Boolean = False)
        BOS.BeginTrans()
        Dim bExistZeroRemains As Boolean
        ValidateDelete(bExistZeroRemains)
        Using delCmd As New SqlClient.SqlCommand
            With delCmd
                .Connection = BOS.Connection
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = AccountCode
                ' Deletes the remainder rows first, and only when ValidateDelete found that all of
                ' them are zero.
                If bExistZeroRemains Then
                    .CommandText = "DELETE FROM ACCREST WHERE fACC = @Acc "
                    .ExecuteNonQuery()
                End If

                ' Reuses the same command. @Acc stays in its Parameters collection from the text
                ' query above, and the command type switches to a stored procedure afterwards.
                .CommandType = CommandType.StoredProcedure
                .CommandText = "asp_deleteAcc"
                .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                If CType(.Parameters("@RowCount").Value, Integer) = 0 Then Throw New ASException(Core.Resources.RowChangedWhenDeleted)
            End With
        End Using
        MyBase.Delete(True)
        BOS.Cache().Accounts.UpdateTS()
        BOS.CommitTrans()
    End Sub

    ''' <summary>
    ''' Usage flags filled by GetUsage and checked in order by ValidateDelete.
    ''' </summary>
    Public Class AccountUsage
        Public Property MTRows As Boolean                   'Քանակական տողերի  առկայությունը   
        Public Property Correspondance As Boolean
        Public Property Entries As Boolean
        Public Property DraftEntries As Boolean
        Public Property Remainders As Boolean
        Public Property NoneZeroRemainders As Boolean
    End Class
    ''' <summary>
    ''' Runs separate existence checks against ACCCORRS, ENTRIES and DRAFTENTRIES, scans the ACCREST
    ''' amounts, and asks BOS.CS about quantity rows.
    ''' </summary>
    Public Function GetUsage() As AccountUsage
        Dim Res As New AccountUsage

        Using updCmd As New SqlClient.SqlCommand
            With updCmd
                Res.Correspondance = ExistCorrespondanceSyntAcc(AccountCode)
                .Connection = BOS.Connection
                .CommandTimeout = BOS.ReportQueryTimeout
                .CommandText = " IF EXISTS(SELECT * FROM ENTRIES " _
                            & " WHERE fACC = @Acc )  SELECT 1 ELSE SELECT 0 "
                .Parameters.Add("@Acc", SqlDbType.NVarChar, 12).Value = AccountCode
                Res.Entries = CType(.ExecuteScalar, Short) > 0

                .CommandText = " IF EXISTS(SELECT * FROM DRAFTENTRIES " _
                            & " WHERE fACCDB = @Acc Or fACCCR = @Acc)  SELECT 1 ELSE SELECT 0 "
                Res.DraftEntries = CType(.ExecuteScalar, Short) > 0

                .CommandText = " SELECT fREM, fCURREM, fINITREM, fINITCURREM " _
                            & "FROM ACCREST " _
                            & " WHERE fACC = @Acc "
                Using dr As SqlClient.SqlDataReader = .ExecuteReader
                    With dr
                        Dim iRem As Integer = .GetOrdinal("fREM")
                        Dim iCurRem As Integer = .GetOrdinal("fCURREM")
                        Dim iInitRem As Integer = .GetOrdinal("fINITREM")
                        Dim iInitCurRem As Integer = .GetOrdinal("fINITCURREM")
                        ' HasRows is read before the loop. Any ACCREST row at all sets Remainders,
                        ' even if every amount in it is zero.
                        Res.Remainders = .HasRows
                        While .Read()
                            ' A row with fREM 0 and fCURREM 5 sets NoneZeroRemainders and stops
                            ' the scan. Rows where all four amounts are 0 leave it False.
                            If .GetDecimal(iRem) <> 0 OrElse .GetDecimal(iCurRem) <> 0 OrElse .GetDecimal(iInitRem) <> 0 OrElse .GetDecimal(iInitCurRem) <> 0 Then
                                Res.NoneZeroRemainders = True
                                Exit While
                            End If
                        End While
                    End With
                End Using

            End With
        End Using
        Res.MTRows = BOS.CS().ExistMTHIRowsByAcc(AccountCode)

        Return Res
    End Function

    ''' <summary>
    ''' True when the code appears as either side of a correspondence in ACCCORRS.
    ''' </summary>
    Private Function ExistCorrespondanceSyntAcc(ByVal SyntAccountCode As String) As Boolean
        Using Cmd As New SqlClient.SqlCommand
            Cmd.Connection = BOS.Connection
            Cmd.CommandTimeout = BOS.ReportQueryTimeout
            Cmd.CommandText = " IF EXISTS(SELECT * FROM ACCCORRS " _
                     & " WHERE fACC = @Acc Or fACCCORR = @Acc )  SELECT 1 ELSE SELECT 0 "
            With Cmd.Parameters
                .Add("@Acc", SqlDbType.NVarChar, 12).Value = SyntAccountCode

                Return CType(Cmd.ExecuteScalar(), Short) > 0 ' Եթե գոյություն ունի միջհաշվային կորեսպոնդեցիաներ  
            End With
        End Using
    End Function
End Class
