' Exposes the quantity-unit directory to the provider framework and writes changes to it through
' SQL Server stored procedures. Reads never query the database directly: FillData, FillUpdatedRows
' and ReloadRequired all go through BOS.Cache.QntUnits. FillData hands back the cache TS so that a
' later ReloadRequired call can compare against it. Each write method opens a command on
' BOS.Connection(), turns its output parameters into ASException failures, and calls UpdateTS on
' the cache only when nothing was thrown. Delete and EditOnlyQntUnitCode both run ValidateDelete
' first, so a unit used by materials or services is refused before any stored procedure runs.
Imports QuataVik.Core
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports System.Data.SqlClient

Namespace Directories

    ''' <summary>
    ''' Provider for reading of QntUnits 
    ''' </summary>

    Public Class QntUnitsDataProvider
        Inherits UpdatableDataProviderBase(Of QntUnitsRow, BusinessObjectsServer)

        Friend Sub New(ByVal BOS As BusinessObjectsServer)

            MyBase.New(BOS)

        End Sub

        Public Overrides ReadOnly Property IsSSQLBased() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Adds every row from the cached list, then returns the cache TS through the ByRef
        ''' argument. The TS is read after the rows are copied, and callers can later pass it to
        ''' ReloadRequired to learn whether the list must be loaded again.
        ''' </summary>
        Protected Overrides Sub FillData(ByVal callback As RowProcessedCallback, ByRef TS() As Byte)

            For Each row As QntUnitsRow In BOS.Cache.QntUnits.GetList(True)

                MyBase.AddRow(row)
            Next

            TS = BOS.Cache.QntUnits.TS

        End Sub

        Protected Overrides Sub FillUpdatedRows(ByVal key As Object)

            ' Refreshes a single row after an update. The key is converted to a String and used as
            ' the unit code, and a code the cache cannot find adds no row instead of throwing.
            Dim Qnt As QntUnitsRow = BOS.Cache.QntUnits.GetQntUnitByCode(CType(key, System.String), True)

            If (Qnt IsNot Nothing) Then

                MyBase.AddRow(Qnt)

            End If

        End Sub

        ''' <summary>
        ''' Staleness checking is left entirely to the cache, which compares against the TS returned
        ''' by an earlier FillData.
        ''' </summary>
        Public Overrides Function ReloadRequired(ByVal CachedTS() As Byte) As Boolean

            Return BOS.Cache.QntUnits.ReloadRequired(CachedTS)

        End Function


        Public Sub Add(ByVal Code As System.String, ByVal Caption As System.String, ByVal Brief As System.String, ByVal Fraction As System.Boolean, Optional ByVal UnitID As Short = Nothing)

            'Call to avoid SQL injection
            Code = SettingsHelper.RemoveIllegalChars(Code)
            Caption = SettingsHelper.RemoveIllegalChars(Caption)
            Brief = SettingsHelper.RemoveIllegalChars(Brief)

            Using cmd As New SqlClient.SqlCommand

                cmd.Connection = BOS.Connection()

                cmd.CommandType = CommandType.StoredProcedure

                cmd.CommandText = "asp_addQntUnit"

                With cmd

                    .Parameters.Add("@Code", SqlDbType.NChar, 3).Value = Code

                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption

                    .Parameters.Add("@Brief", SqlDbType.NChar, 6).Value = Brief

                    .Parameters.Add("@Fraction", SqlDbType.Bit).Value = Fraction

                    ' UnitID is a Short, so Nothing here means 0, and an omitted argument and an
                    ' explicit 0 both become gOtherUnitID. For example, Add("PCS", "Pieces",
                    ' "pcs", False) sends @UnitID = gOtherUnitID.
                    If UnitID = Nothing Then UnitID = QuataVik.Core.GE.Common.GEConst.gOtherUnitID
                    .Parameters.Add("@UnitID", SqlDbType.SmallInt).Value = UnitID

                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    ' A @Status of 2 is treated as a duplicate code and raises
                    ' RowWithCodeAlreadyExists, formatted with the code and the QntUnit caption.
                    ' Any other status counts as success.
                    If CInt(.Parameters("@Status").Value) = 2 Then _
                        Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, Code, Accountant.BusinessObjects.Resources.Resources.QntUnit))

                End With

            End Using

            ' This line is reached only when no exception was thrown, so a duplicate-code failure
            ' leaves the cache TS unchanged and cached readers are not told to reload.
            BOS.Cache.QntUnits.UpdateTS()

        End Sub

        Public Sub Edit(ByVal Code As String, ByVal Caption As String, ByVal Brief As String, ByVal Fraction As Boolean, ByVal UnitID As Short, ByVal TS() As Byte)

            Using cmd As New SqlClient.SqlCommand

                cmd.Connection = BOS.Connection()

                cmd.CommandType = CommandType.StoredProcedure

                cmd.CommandText = "asp_editQntUnit"

                With cmd

                    .Parameters.Add("@Code", SqlDbType.NChar, 3).Value = Code

                    .Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption

                    .Parameters.Add("@Brief", SqlDbType.NChar, 6).Value = Brief

                    .Parameters.Add("@Fraction", SqlDbType.Bit).Value = Fraction

                    .Parameters.Add("@UnitID", SqlDbType.SmallInt).Value = UnitID

                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS

                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    If CInt(.Parameters("@RowCount").Value) = 0 Then _
                        Throw New ASException(Core.Resources.RowChangedWhenEdited)

                End With

            End Using

            BOS.Cache.QntUnits.UpdateTS()
        End Sub

        Public Sub ValidateDelete(ByVal Code As System.String)

            Using cmd As New SqlClient.SqlCommand

                cmd.Connection = BOS.Connection()

                cmd.CommandText = " IF EXISTS(SELECT * FROM MATERIALS " & _
                                        " WHERE fUNIT = @Code) " & _
                                    " SELECT 1 ELSE SELECT 0 "

                cmd.Parameters.Add("@Code", SqlDbType.NChar, 3).Value = Code

                ' The query returns 1 or 0, so CShort > 0 means at least one row references the
                ' code.
                If CShort(cmd.ExecuteScalar) > 0 Then _
                    Throw New ASException(Resources.MaterialExistsQNT)

                cmd.CommandText = " IF EXISTS(SELECT * FROM SERVICES " & _
                                        " WHERE fUNIT = @Code) " & _
                                    " SELECT 1 ELSE SELECT 0 "

                If CShort(cmd.ExecuteScalar) > 0 Then _
                    Throw New ASException(Resources.ServiceExistsQNT)

            End Using

        End Sub

        Public Sub Delete(ByVal Code As System.String, ByVal TS() As Byte)

            ValidateDelete(Code)

            Using cmd As New SqlClient.SqlCommand

                cmd.Connection = BOS.Connection()

                cmd.CommandType = CommandType.StoredProcedure

                cmd.CommandText = "asp_deleteQntUnit"

                With cmd

                    .Parameters.Add("@Code", SqlDbType.NChar, 3).Value = Code

                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS

                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    If CInt(.Parameters("@RowCount").Value) = 0 Then _
                        Throw New ASException(Core.Resources.RowChangedWhenDeleted)

                End With

            End Using

            BOS.Cache.QntUnits.UpdateTS()

        End Sub

        Public Sub EditOnlyQntUnitCode(OldCode As String, NewCode As String, TS() As Byte)

            ValidateDelete(OldCode)

            Using cmd As New SqlClient.SqlCommand

                cmd.Connection = BOS.Connection()

                cmd.CommandType = CommandType.StoredProcedure

                cmd.CommandText = "asp_EditOnlyQntUnitCode"

                With cmd

                    .Parameters.Add("@OldCode", SqlDbType.NChar, 3).Value = OldCode
                    .Parameters.Add("@NewCode", SqlDbType.NChar, 3).Value = NewCode

                    .Parameters.Add("@TS", SqlDbType.VarBinary, 8).Value = TS

                    .Parameters.Add("@Status", SqlDbType.Int).Direction = ParameterDirection.Output
                    .Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output

                    .ExecuteNonQuery()

                    If CInt(.Parameters("@Status").Value) = 2 Then
                        Throw New ASException(String.Format(Core.Resources.RowWithCodeAlreadyExists, NewCode, Accountant.BusinessObjects.Resources.Resources.QntUnit))
                    End If

                    If CInt(.Parameters("@RowCount").Value) = 0 Then
                        Throw New ASException(Core.Resources.RowChangedWhenEdited)
                    End If
                End With


            End Using

            BOS.Cache.QntUnits.UpdateTS()
        End Sub

    End Class

End Namespace
