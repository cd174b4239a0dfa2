' Keeps in-memory copies of two directory tables, fixed-asset groups and material groups. Each
' table has a Reload override that clears a list and a code dictionary, then refills both from one
' SQL query. The inherited ReloadIfNecessary decides when Reload runs. The public getters call it
' first, unless the caller passes False for the relevance flag, and then answer from the list or
' the dictionary. Every getter returns clones made by the row's Clone, not the cached objects.
' Material groups form a tree stored as "!"-separated paths, and the tree queries filter rows by
' path prefix.
Imports System.Data
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Core.DBCache
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace DBCache

    Public Class FAGroupsCache
        Inherits DBCache(Of BusinessObjectsServer)

        ''' <summary>
        ''' Both collections hold the same row objects. The list keeps the query's fCODE order, and
        ''' the dictionary gives lookup by code.
        ''' </summary>
        Private FAGroupsList As List(Of FAGroupsRow)
        Private FAGroupByCode As Dictionary(Of String, FAGroupsRow)

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            Me.CacheId = 15
            FAGroupsList = New List(Of FAGroupsRow)
            FAGroupByCode = New Dictionary(Of String, FAGroupsRow)
        End Sub

        ''' <summary>
        ''' Both collections are cleared before reading. If the read fails partway, for example when
        ''' a repeated fCODE makes Dictionary.Add throw, the cache holds only the rows read before
        ''' the error.
        ''' </summary>
        Protected Overrides Sub Reload()
            FAGroupsList.Clear()
            FAGroupByCode.Clear()
            Using SC As New SqlClient.SqlCommand
                SC.Connection = BOS.Connection
                SC.CommandText = " SELECT * FROM FAGROUPS " _
                        & " ORDER BY fCODE "

                Using SDR As SqlDataReader = SC.ExecuteReader
                    Dim FCODE As Integer = SDR.GetOrdinal("fCODE")
                    Dim FCAPTION As Integer = SDR.GetOrdinal("fCAPTION")
                    Dim FDEPPERCENT As Integer = SDR.GetOrdinal("fDEPPERCENT")
                    Dim FTS As Integer = SDR.GetOrdinal("fTS")
                    Do While SDR.Read
                        Dim R As New FAGroupsRow
                        With R
                            .Code = SDR.GetString(FCODE)
                            .Caption = SDR.GetString(FCAPTION)
                            .DepPercent = SDR.GetDecimal(FDEPPERCENT)
                            ' GetBytes writes up to eight bytes of fTS into the array the row
                            ' already holds in TS rather than creating one, so FAGroupsRow must
                            ' supply that array with room for eight bytes.
                            SDR.GetBytes(FTS, 0, .TS, 0, 8)
                        End With
                        FAGroupsList.Add(R)
                        FAGroupByCode.Add(R.Code, R)
                    Loop
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Each call builds a new list of clones in fCODE order, so later reloads do not change the
        ''' caller's list.
        ''' </summary>
        Public Function GetList() As List(Of FAGroupsRow)
            ReloadIfNecessary()
            Dim result As New List(Of FAGroupsRow)
            For Each row In FAGroupsList
                result.Add(row.Clone)
            Next
            Return result
        End Function

        Public Function GetFAGroupByCode(Code As String, Optional CheckRelevance As Boolean = True) As FAGroupsRow
            If CheckRelevance Then ReloadIfNecessary()
            ' The LeftAlign(2) form of the code is used for both the test and the lookup. The
            ' dictionary keys are the fCODE strings exactly as read, so a lookup hits only when
            ' that form equals a stored code. An unknown code gives Nothing.
            If FAGroupByCode.ContainsKey(Code.LeftAlign(2)) Then
                Return FAGroupByCode(Code.LeftAlign(2)).Clone
            Else
                Return Nothing
            End If
        End Function
    End Class


    ''' <summary>
    ''' Treats fPATH as a "!"-separated path. The number of separators sets a group's depth, and a
    ''' path that starts with another path plus "!" belongs to that group's subtree.
    ''' </summary>
    Public Class MTGroupCache
        Inherits DBCache(Of BusinessObjectsServer)

        Private MTGroupList As List(Of MTGroupRow)
        Private MTGroupByCode As Dictionary(Of String, MTGroupRow)

        Friend Sub New(bos As BusinessObjectsServer)
            MyBase.New(bos)
            Me.CacheId = 102
            MTGroupList = New List(Of MTGroupRow)
            MTGroupByCode = New Dictionary(Of String, MTGroupRow)
        End Sub

        Protected Overrides Sub Reload()
            MTGroupList.Clear()
            MTGroupByCode.Clear()
            Using SC As New SqlClient.SqlCommand
                SC.Connection = BOS.Connection
                ' Ordering by fPATH puts each group before the groups whose paths extend it.
                ' GetList keeps this order when sortAsTree is True.
                SC.CommandText = " SELECT   fCODE, fCAPTION, fPATH, fPARENT, fTS " _
                              & " FROM MATERGRP " _
                              & " ORDER BY fPATH "

                Using SDR As SqlDataReader = SC.ExecuteReader
                    Dim FCODE As Integer = SDR.GetOrdinal("fCODE")
                    Dim FCAPTION As Integer = SDR.GetOrdinal("fCAPTION")
                    Dim FPATH As Integer = SDR.GetOrdinal("fPATH")
                    Dim FPARENT As Integer = SDR.GetOrdinal("fPARENT")
                    Dim FTS As Integer = SDR.GetOrdinal("fTS")
                    Do While SDR.Read
                        Dim R As New MTGroupRow
                        With R
                            .Code = SDR.GetString(FCODE)
                            .Caption = SDR.GetString(FCAPTION)
                            .Path = SDR.GetString(FPATH)
                            .Parent = SDR.GetString(FPARENT)
                            ' The indent is two spaces per separator. A path "10!20!30" splits
                            ' into three parts, so UBound is 2 and CodeForTree gets four leading
                            ' spaces. A path with no "!" gets none.
                            .CodeForTree = Space(2 * UBound(Split(.Path.Trim, "!"))) & .Code
                            SDR.GetBytes(FTS, 0, .TS, 0, 8)
                        End With
                        MTGroupList.Add(R)
                        MTGroupByCode.Add(R.Code, R)
                    Loop
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' An empty or blank parentGroup returns all groups. Otherwise the result holds only the
        ''' descendants of that group, excluding the group itself, and an unknown code gives an
        ''' empty list.
        ''' </summary>
        Public Function GetList(Optional parentGroup As String = "", Optional sortAsTree As Boolean = True) As List(Of MTGroupRow)
            ReloadIfNecessary()
            Dim result As New List(Of MTGroupRow)
            Dim groupRow As MTGroupRow = Nothing
            Dim PathForCompare As String = ""
            If Not String.IsNullOrWhiteSpace(parentGroup) Then
                groupRow = InnerGetMTGroupByCode(parentGroup)
                If Not groupRow Is Nothing Then
                    ' The trailing "!" stops codes that merely share leading characters from
                    ' matching. With parent path "10" the prefix is "10!", which accepts "10!20"
                    ' but rejects "100" and "10" itself.
                    PathForCompare = groupRow.Path.Trim & "!"
                Else
                    Return result
                End If
            End If

            For Each row In MTGroupList
                Dim PassesTheFilter As Boolean = True
                If Not String.IsNullOrWhiteSpace(parentGroup) Then
                    PassesTheFilter = row.Path.StartsWith(PathForCompare)
                End If
                If PassesTheFilter Then
                    result.Add(row.Clone)
                End If
            Next

            ' When sortAsTree is False, the clones are re-sorted by Code. Otherwise they keep the
            ' fPATH order from Reload.
            If Not sortAsTree Then result = (From row In result Select row Order By row.Code).ToList

            Return result
        End Function

        Public Function GetMTGroupByCode(code As String, Optional checkRelevance As Boolean = True) As MTGroupRow
            If checkRelevance Then ReloadIfNecessary()
            Return InnerGetMTGroupByCode(code)
        End Function

        ''' <summary>
        ''' Does not call ReloadIfNecessary, so GetList and GetSubTreeList can use it after their
        ''' own refresh. It looks up the LeftAlign(5) form of the code and returns a clone, or
        ''' Nothing when the code is absent.
        ''' </summary>
        Private Function InnerGetMTGroupByCode(code As String) As MTGroupRow
            If MTGroupByCode.ContainsKey(code.LeftAlign(5)) Then
                Return MTGroupByCode(code.LeftAlign(5)).Clone
            Else
                Return Nothing
            End If
        End Function

        Public Function GetDictionary() As Dictionary(Of String, MTGroupRow)
            ReloadIfNecessary()
            Dim result As New Dictionary(Of String, MTGroupRow)
            For Each row In MTGroupList
                ' This Add cannot meet a duplicate, because Reload already inserted every Code
                ' into MTGroupByCode with Add.
                result.Add(row.Code, row.Clone)
            Next
            Return result
        End Function

        Public Function GetChildrenList(code As String) As List(Of MTGroupRow)
            ReloadIfNecessary()
            Dim result As New List(Of MTGroupRow)
            ' Parent is compared with code exactly as passed, without LeftAlign, and only direct
            ' children match. GetSubTreeList, by contrast, returns all depths.
            For Each row In (From row1 In MTGroupList Where row1.Parent = code)
                result.Add(row.Clone)
            Next
            Return result
        End Function

        Public Function GetSubTreeList(code As String) As List(Of MTGroupRow)
            ReloadIfNecessary()
            Dim result As New List(Of MTGroupRow)
            Dim groupRow As MTGroupRow = InnerGetMTGroupByCode(code)
            If groupRow Is Nothing Then
                Return result
            End If
            ' Uses the same prefix rule as GetList. It yields descendants at any depth but not the
            ' group itself, and an unknown code gives an empty list.
            Dim PathForCompare As String = groupRow.Path.Trim & "!"
            For Each row In (From row1 In MTGroupList Where row1.Path.StartsWith(PathForCompare))
                result.Add(row.Clone)
            Next
            Return result
        End Function

    End Class

End Namespace
