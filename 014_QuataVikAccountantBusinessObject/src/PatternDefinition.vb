' Represents one accounting pattern: a code, a caption and a list of rows, each row giving debit
' and credit accounts, partners, two analytics, currencies, two amounts and a comment. Load reads
' a PATTERNS record by code, turns its text body into rows through ParseBody and keeps the
' record's timestamp in TS. Store writes the rows back into the same keyword text through
' MakeBody, then updates or inserts, and afterwards reads TS again. Update and Delete send TS back
' to the database, so they only succeed for an object whose TS matches the current record, which
' means after Load or Store.
Imports System.Text
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Core.Exchange
Imports ExchangeBase = QuataVik.Core.Exchange.ExchangeBase

Public Class PatternDefinition
    Inherits AccountantPersistableObject

#Region " Class Properties "

    Public Property Code As String

    Public Property Caption As String

#End Region

#Region " Constructors "

    Public Sub New(ByVal BOS As BusinessObjectsServer)
        MyBase.New(BOS)
    End Sub

    ''' <summary>
    ''' Loads at once, so a code with no PATTERNS record throws from the constructor and no object
    ''' is returned.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal PatternCode As String)
        Me.New(BOS)
        Me.Load(PatternCode)
    End Sub

#End Region

#Region " Pattern rows "

    ''' <summary>
    ''' ParseBody replaces this list as a whole. Rows hands out the live list, so whatever callers
    ''' add or remove there is what MakeBody writes on the next Store.
    ''' </summary>
    Private mRows As New List(Of EntriesEngine.PatternRow)

    Public ReadOnly Property Rows As List(Of EntriesEngine.PatternRow)
        Get
            Return mRows
        End Get
    End Property

#End Region

#Region " Body keywords "

    ''' <summary>
    ''' These names are matched by ParseBody and written out again, spelled the same, by MakeBody.
    ''' Changing one spelling without the other stops stored bodies from reading back.
    ''' </summary>
    Private Const mConstRow As String = "ROW"
    Private Const mConstAccDb As String = "ACCDB"
    Private Const mConstPartnerDb As String = "PARTNERCDB"
    Private Const mConstAnalytic1Db As String = "ANALYTIC1DB"
    Private Const mConstAnalytic2Db As String = "ANALYTIC2DB"
    Private Const mConstCurrencyDb As String = "CURRENCYDB"
    Private Const mConstAccCr As String = "ACCCR"
    Private Const mConstPartnerCr As String = "PARTNERCR"
    Private Const mConstAnalytic1Cr As String = "ANALYTIC1CR"
    Private Const mConstAnalytic2Cr As String = "ANALYTIC2CR"
    Private Const mConstCurrencyCr As String = "CURRENCYCR"
    Private Const mConstSum As String = "SUM"
    Private Const mConstSumNC As String = "SUMNC"
    Private Const mConstComment As String = "COMMENT"

#End Region

#Region " Populate "
    Public Sub Load(ByVal PatternCode As String)
        Dim strBody As String
        Using cmd As New SqlCommand()
            cmd.Connection = BOS.Connection()
            cmd.CommandText = "SELECT fCAPTION, fBODY, fTS FROM PATTERNS WHERE fCODE = @fCODE"
            cmd.Parameters.Add("@fCODE", SqlDbType.NVarChar, 8).Value = PatternCode
            ' SequentialAccess requires the columns to be read in SELECT order, so caption, then
            ' body, then timestamp. Reordering these reads or the SELECT list breaks the reader.
            Using dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.SequentialAccess)
                With dr
                    If (.Read()) Then
                        ' Code and Caption are only set when a record is found. On the else branch
                        ' the object keeps its earlier values.
                        Code = PatternCode
                        Caption = .GetString(.GetOrdinal("fCAPTION"))
                        strBody = SettingsHelper.ColumnToString(dr, .GetOrdinal("fBODY"))
                        ParseBody(strBody)
                        ' Copies the 8-byte row version into TS. Store and Delete later pass it
                        ' back as the concurrency check.
                        .GetBytes(.GetOrdinal("fTS"), 0, TS, 0, 8)
                        ' Marks the object as existing, which sends the next Store down the UPDATE
                        ' path instead of the INSERT path.
                        Me.StoredInDb = True
                    Else
                        Throw New ASException(String.Format(Resources.Resources.ValueDoesNotExistInTheListWithName, QuataVik.Core.Resources.Code, PatternCode, Resources.Resources.Patterns))
                    End If
                End With
            End Using
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Parses the body text and rebuilds the rows from it. Only complex ROW entries become rows.
    ''' Other top-level entries, such as the NAME and CAPTION that MakeBody writes, are ignored
    ''' here, because Caption comes from its own column. Inside a row, unknown keys and nested
    ''' complex entries are skipped, and a repeated key keeps its last value.
    ''' </summary>
    Private Sub ParseBody(ByVal Source As String)
        Dim lst As List(Of AsScriptParser.CLexem)
        Dim lstTransRows As List(Of EntriesEngine.PatternRow) = Nothing
        Dim P As New AsScriptParser.CParser
        P.Body = Source
        P.Parse()
        lst = P.Value
        ' The first lexem is forced to be complex, and its children are used as the pattern's
        ' entries. This needs the parser to return at least one lexem, or Item(0) throws.
        lst.Item(0).Complexity = AsScriptParser.CParser.E_Complexity.ECComplex
        lst.Item(0).Identifier = "ParsePattern"
        lst = lst(0).ComplexValue

        For Each lexem As AsScriptParser.CLexem In lst
            Select Case lexem.Identifier
                Case mConstRow
                    If lexem.IsComplex Then

                        Dim tr As New EntriesEngine.PatternRow

                        ' The list is created only when the first ROW is met, so a body with no
                        ' rows ends up with the empty list assigned below.
                        If (IsNothing(lstTransRows)) Then lstTransRows = New List(Of EntriesEngine.PatternRow)
                        lstTransRows.Add(tr)
                        ' A row with no CURRENCYDB or CURRENCYCR key keeps "?" as its currency.
                        ' Every other field stays at whatever PatternRow starts with.
                        tr.CurrCodeDb = "?"
                        tr.CurrCodeCr = "?"
                        For Each l As AsScriptParser.CLexem In lexem.ComplexValue
                            If Not l.IsComplex Then
                                Select Case l.Identifier
                                    Case mConstAccDb
                                        tr.SyntAccountCodeDb = l.SimpleValue
                                    Case mConstPartnerDb
                                        tr.PartCodeDb = l.SimpleValue
                                    Case mConstAnalytic1Db
                                        tr.Analytic1CodeDb = l.SimpleValue
                                    Case mConstAnalytic2Db
                                        tr.Analytic2CodeDb = l.SimpleValue
                                    Case mConstCurrencyDb
                                        tr.CurrCodeDb = l.SimpleValue
                                    Case mConstAccCr
                                        tr.SyntAccountCodeCr = l.SimpleValue
                                    Case mConstPartnerCr
                                        tr.PartCodeCr = l.SimpleValue
                                    Case mConstAnalytic1Cr
                                        tr.Analytic1CodeCr = l.SimpleValue
                                    Case mConstAnalytic2Cr
                                        tr.Analytic2CodeCr = l.SimpleValue
                                    Case mConstCurrencyCr
                                        tr.CurrCodeCr = l.SimpleValue
                                    Case mConstSum
                                        tr.SummCurr = l.SimpleValue
                                    Case mConstSumNC
                                        tr.SummNCC = l.SimpleValue
                                    Case mConstComment
                                        tr.Comment = l.SimpleValue
                                End Select
                            End If
                        Next
                    End If
            End Select
        Next
        ' A body with no complex ROW entry leaves Rows as an empty list.
        mRows = If(lstTransRows, New List(Of EntriesEngine.PatternRow))
    End Sub

#Region " Storage "

    Public Overrides Sub Store(ByVal sr As StoreRequest)
        ' Illegal characters are removed before the body is built, so the stored text is built
        ' from the cleaned values.
        RemoveIllegalChars()

        Dim strBody As String = MakeBody()

        If (Me.StoredInDb) Then
            Using cmd As New SqlCommand()
                cmd.Connection = BOS.Connection()
                ' The fTS condition makes this an optimistic update. If another save or a delete
                ' changed the record since it was loaded, no row matches and the edit is rejected.
                ' fCODE is the key and is never changed by this statement.
                cmd.CommandText = "    UPDATE PATTERNS       SET fCAPTION = @Caption         ,    fBODY = @Body        WHERE fCODE = @Code AND fTS = @TS "
                With cmd
                    .Parameters.Add("@Code", SqlDbType.NVarChar, 8).Value = Code
                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                    ' The parameter size follows the body's length, so a body of any length is
                    ' sent whole.
                    .Parameters.Add("@Body", SqlDbType.NVarChar, strBody.Length + 1).Value = strBody
                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                    Dim rowsAffected As Integer = .ExecuteNonQuery
                    If (rowsAffected = 0) Then
                        Throw New ASException(QuataVik.Core.Resources.RowChangedWhenEdited)
                    End If
                End With
            End Using
        Else
            Using cmd As New SqlCommand()
                cmd.Connection = BOS.Connection()
                ' The existence check and the insert run as one batch. @Status is 1 when the
                ' record was inserted and 2 when the code already exists. The insert does not
                ' supply fTS, so the timestamp is read back below.
                cmd.CommandText = "  IF EXISTS( SELECT * FROM PATTERNS WHERE fCODE = @Code)     SET @Status = 2   ELSE     BEGIN       INSERT INTO PATTERNS(fCODE, fCAPTION, fBODY)                     VALUES(@Code, @Caption, @Body)       SET @Status = 1     END "
                With cmd
                    .Parameters.Add("@Code", SqlDbType.NVarChar, 8).Value = Code
                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption
                    .Parameters.Add("@Body", SqlDbType.NVarChar, strBody.Length + 1).Value = strBody
                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    Dim intStatus As Integer = CInt(.Parameters("@Status").Value)
                    If (intStatus = 2) Then
                        ' Names the "Code" field in the error, so a duplicate code is reported
                        ' against that property.
                        Throw New ASException(String.Format(QuataVik.Core.Resources.RowWithCodeAlreadyExists, Code, Resources.Resources.Pattern), "Code")
                    End If
                End With
            End Using
        End If

        ' Reads the new row version after either path, so that a following Store or Delete
        ' matches. If no record is found, TS keeps its old bytes.
        Using cmd As New SqlCommand
            cmd.Connection = BOS.Connection()
            cmd.CommandText = "SELECT fTS FROM PATTERNS WHERE fCODE = @fCODE"
            With cmd
                .Parameters.Add("@fCODE", SqlDbType.NVarChar, 8).Value = Code
                Using dr As SqlDataReader = .ExecuteReader()
                    With dr
                        If (.Read()) Then
                            .GetBytes(.GetOrdinal("fTS"), 0, TS, 0, 8)
                            Me.StoredInDb = True
                        End If
                    End With
                End Using
            End With
        End Using
        ' Set even when the read above found nothing, so the next Store always tries an UPDATE.
        Me.StoredInDb = True
    End Sub

    ''' <summary>
    ''' Builds the text that ParseBody reads: PATTERN { NAME; CAPTION; one ROW block per row; }.
    ''' Each row writes all 13 keys, even empty ones, ending each with a semicolon and a new line,
    ''' and each row block ends with "};".
    ''' </summary>
    Private Function MakeBody() As String
        Dim sb As New StringBuilder
        sb.Append("PATTERN { ")
        ' Each double quote inside a value is doubled. For example, the caption A"B is written as
        ' CAPTION = "A""B".
        sb.Append("NAME = """ + Replace(Code, """", """""") + """")
        sb.Append(";" & vbNewLine)
        sb.Append("CAPTION = """ + Replace(Caption, """", """""") + """")
        sb.Append(";" + vbNewLine)
        For Each pr As EntriesEngine.PatternRow In mRows

            sb.Append("ROW { ")

            sb.Append(vbTab & "ACCDB = """ + Replace(pr.SyntAccountCodeDb, """", """""") + """")
            sb.Append(";" + vbNewLine)
            sb.Append(vbTab & "PARTNERCDB = """ + Replace(pr.PartCodeDb, """", """""") + """")
            sb.Append(";" + vbNewLine)
            sb.Append(vbTab & "ANALYTIC1DB = """ + Replace(pr.Analytic1CodeDb, """", """""") + """")
            sb.Append(";" + vbNewLine)
            sb.Append(vbTab & "ANALYTIC2DB = """ + Replace(pr.Analytic2CodeDb, """", """""") + """")
            sb.Append(";" + vbNewLine)
            sb.Append(vbTab & "CURRENCYDB = """ + Replace(pr.CurrCodeDb, """", """""") + """")
            sb.Append(";" + vbNewLine)
            sb.Append(vbTab & "ACCCR = """ + Replace(pr.SyntAccountCodeCr, """", """""") + """")
            sb.Append(";" + vbNewLine)
            sb.Append(vbTab & "PARTNERCR = """ + Replace(pr.PartCodeCr, """", """""") + """")
            sb.Append(";" + vbNewLine)
            sb.Append(vbTab & "ANALYTIC1CR = """ + Replace(pr.Analytic1CodeCr, """", """""") + """")
            sb.Append(";" + vbNewLine)
            sb.Append(vbTab & "ANALYTIC2CR = """ + Replace(pr.Analytic2CodeCr, """", """""") + """")
            sb.Append(";" + vbNewLine)
            sb.Append(vbTab & "CURRENCYCR = """ + Replace(pr.CurrCodeCr, """", """""") + """")
            sb.Append(";" + vbNewLine)
            sb.Append(vbTab & "SUM = """ + Replace(pr.SummCurr, """", """""") + """")
            sb.Append(";" + vbNewLine)
            sb.Append(vbTab & "SUMNC = """ + Replace(pr.SummNCC, """", """""") + """")
            sb.Append(";" + vbNewLine)
            sb.Append(vbTab & "COMMENT = """ + Replace(pr.Comment, """", """""") + """")
            sb.Append(";" + vbNewLine)
            sb.Append("};" + vbNewLine)

        Next
        sb.Append("};" + vbNewLine)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Copies the code, the caption and each row through PatternRow.Clone, so editing the copy's
    ''' rows leaves this object untouched. TS and StoredInDb are not copied; the copy starts from
    ''' the BOS-only constructor.
    ''' </summary>
    Public Function Clone() As PatternDefinition
        Dim pd As New PatternDefinition(BOS)
        pd.Code = Code
        pd.Caption = Caption

        For Each row As EntriesEngine.PatternRow In mRows
            pd.Rows.Add(row.Clone())
        Next

        Return pd
    End Function
#End Region

    ''' <summary>
    ''' Maps the pattern to a single exchange Pattern in a one-element array. Caption goes to Name,
    ''' and each row is copied field by field, with SummCurr becoming Amount and SummNCC becoming
    ''' AmountNCC.
    ''' </summary>
    Public Overrides Function PrepareToExport() As ExchangeBase()
        Dim result As New Exchange.Pattern
        With Me
            result.Code = .Code
            result.Name = .Caption
            result.Rows = New List(Of Exchange.Pattern.PatternRow)

            For Each item As EntriesEngine.PatternRow In .Rows
                Dim row As New Exchange.Pattern.PatternRow

                row.AccountDb = item.SyntAccountCodeDb
                row.PartnerDb = item.PartCodeDb
                row.Analytic1Db = item.Analytic1CodeDb
                row.Analytic2Db = item.Analytic2CodeDb
                row.CurrDb = item.CurrCodeDb
                row.AccountCr = item.SyntAccountCodeCr
                row.PartnerCr = item.PartCodeCr
                row.Analytic1Cr = item.Analytic1CodeCr
                row.Analytic2Cr = item.Analytic2CodeCr
                row.CurrCr = item.CurrCodeCr
                row.Amount = item.SummCurr
                row.AmountNCC = item.SummNCC
                row.Comment = item.Comment

                result.Rows.Add(row)
            Next

        End With
        Return New ExchangeBase() {result}
    End Function

    Public Overrides Sub Delete(Optional ByVal isFullDelete As Boolean = False)
        Using cmd As New SqlCommand()
            cmd.Connection = BOS.Connection()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "asp_deletePattern"
            With cmd
                .Parameters.Add("@Code", SqlDbType.NVarChar, 8).Value = Code
                .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS
                .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
                .ExecuteNonQuery()
                Dim rowsAffected As Integer = CInt(cmd.Parameters("@RowCount").Value)
                If (rowsAffected = 0) Then Throw New ASException(QuataVik.Core.Resources.RowChangedWhenDeleted)
            End With
        End Using
    End Sub

End Class
