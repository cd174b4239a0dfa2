Imports System.Data
Imports System.Data.SqlClient

Namespace Global.QuataVik.Core.Reports

    ''' <summary>
    ''' Counts the operations users made on directory items (DIRSLOG) in a period, by directory,
    ''' item, user, kind of operation and month.
    ''' </summary>
    Public Class UserActivityDataProvider
        Inherits DataProviderBase(Of UserActivityDataProvider.UserActivityDataRow, BusinessObjectsServerBase)

        ''' <summary>
        ''' One instance per row of the grouped query, so each describes one directory, item, user,
        ''' kind of operation and month. DirectoryCaption holds the fID number as text, and OpPeriod
        ''' the first day of the month at midnight.
        ''' </summary>
        Public Class UserActivityDataRow
            Public Property OpTypeParam As String
            Public Property DirectoryCaption As String
            Public Property ObjectKey As Integer
            Public Property ObjectCaption As String
            Public Property NumberOfOperations As Integer
            Public Property UserName As String
            Public Property OpPeriod As Date
        End Class

        ''' <summary>
        ''' Kinds of operation the report can be limited to: 0 all, -1 changes, -2 deletions
        ''' (a deleted item's log is removed with it, so these find no rows).
        ''' </summary>
        Public Const OpTypeAll As Integer = 0
        Public Const OpTypeUpdate As Integer = -1
        Public Const OpTypeDelete As Integer = -2

        ''' <summary>
        ''' Both bounds are optional, and Nothing leaves that side open. When set, a bound is
        ''' inclusive and compared with fDATE including its time of day.
        ''' </summary>
        Public Property DateBegin As Date?
        Public Property DateEnd As Date?
        ''' <summary>
        ''' -1 for every user.
        ''' </summary>
        Public Property UserId As Short = -1
        Public Property OpType As Integer = OpTypeAll

        Public Sub New(BOS As BusinessObjectsServerBase)
            MyBase.New(BOS)
        End Sub

        ''' <summary>
        ''' Only fixed text fragments are joined into the SQL; every filter value goes in as a typed
        ''' parameter. "WHERE 1 = 1" is there so that each optional condition can start with AND,
        ''' whatever combination is present.
        ''' </summary>
        Protected Overrides Function MakeSQLCommand() As SqlCommand
            Dim cmd As New SqlCommand()
            cmd.Connection = BOS.Connection()
            Dim where As String = " WHERE 1 = 1"
            If DateBegin.HasValue Then
                where &= " AND fDATE >= @DATEBEGIN"
                cmd.Parameters.Add("@DATEBEGIN", SqlDbType.DateTime).Value = DateBegin.Value
            End If
            If DateEnd.HasValue Then
                where &= " AND fDATE <= @DATEEND"
                cmd.Parameters.Add("@DATEEND", SqlDbType.DateTime).Value = DateEnd.Value
            End If
            ' Any negative value, not only -1, leaves the user unfiltered.
            If UserId >= 0 Then
                where &= " AND fUSERID = @USERID"
                cmd.Parameters.Add("@USERID", SqlDbType.SmallInt).Value = UserId
            End If
            ' Values other than OpTypeUpdate and OpTypeDelete, including OpTypeAll, add no
            ' condition on fOP.
            Select Case OpType
                Case OpTypeUpdate
                    where &= " AND fOP IN (@OPEDITED, @OPEDITEDCODE, @OPGROUPEDITED)"
                    cmd.Parameters.Add("@OPEDITED", SqlDbType.TinyInt).Value = CByte(DirectoriesLogOp.Edited)
                    cmd.Parameters.Add("@OPEDITEDCODE", SqlDbType.TinyInt).Value = CByte(DirectoriesLogOp.EditedOnlyCodeOfDirectories)
                    cmd.Parameters.Add("@OPGROUPEDITED", SqlDbType.TinyInt).Value = CByte(DirectoriesLogOp.GroupEdited)
                Case OpTypeDelete
                    where &= " AND 1 = 0"
            End Select
            ' DATEADD(month, DATEDIFF(month, 0, fDATE), 0) counts the whole months since SQL
            ' Server's base date and adds them back, truncating to the month start. For example,
            ' the 17th of a month at 14:05 becomes the 1st of that month at 00:00. COUNT(*) counts
            ' log rows per group. MAX(IsNull(fCOMMENT, '')) picks one caption per group and gives
            ' an empty string when all comments are NULL, so GetString never meets NULL.
            cmd.CommandText = "SELECT fID, fITEMID, fUSERID, fOP, DATEADD(month, DATEDIFF(month, 0, fDATE), 0) AS fPERIOD," &
                " COUNT(*) AS fCOUNT, MAX(IsNull(fCOMMENT, '')) AS fCOMMENT FROM DIRSLOG" & where &
                " GROUP BY fID, fITEMID, fUSERID, fOP, DATEADD(month, DATEDIFF(month, 0, fDATE), 0)"
            Return cmd
        End Function

        ''' <summary>
        ''' Called for each row the reader returns. The typed getters require matching column types:
        ''' tinyint for fID and fOP, int for fITEMID and fCOUNT, smallint for fUSERID, datetime for
        ''' fPERIOD. A mismatch throws InvalidCastException.
        ''' </summary>
        Protected Overrides Sub ProcessDataReaderRow(reader As SqlDataReader)
            Dim row As New UserActivityDataRow()
            row.DirectoryCaption = reader.GetByte(reader.GetOrdinal("fID")).ToString()
            row.ObjectKey = reader.GetInt32(reader.GetOrdinal("fITEMID"))
            row.ObjectCaption = reader.GetString(reader.GetOrdinal("fCOMMENT"))
            row.NumberOfOperations = reader.GetInt32(reader.GetOrdinal("fCOUNT"))
            row.OpPeriod = reader.GetDateTime(reader.GetOrdinal("fPERIOD"))
            ' The fOP byte is cast to DirectoriesLogOp before it is decoded, so the byte values
            ' must match that enum.
            row.OpTypeParam = DocumentUtils.DecodeDirectoriesLog(CType(reader.GetByte(reader.GetOrdinal("fOP")), DirectoriesLogOp))
            ' A user missing from the cache, for example a deleted one, gets an empty name.
            Dim u As Directories.UsersRow = BOS.CacheBase().Users(reader.GetInt16(reader.GetOrdinal("fUSERID")))
            row.UserName = If(u Is Nothing, "", u.Name)
            AddRow(row)
        End Sub
    End Class

End Namespace
