' Caches the ANALYTICGROUPS2 hierarchy in memory and answers tree-shaped queries over it. Reload
' fills one list in fPATH order and a code-keyed dictionary over the same row objects. Every query
' first calls the base class's ReloadIfNecessary, unless the caller passes CheckRelevance False,
' and then filters that list. Ancestry is read from the "!"-separated path, and a subtree is
' matched by prefix. The private lookup trims the code it is given and is shared by the parent
' filter, single-row lookup and subtree queries.
Option Strict On
Option Explicit On
Option Infer Off

Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core.DBCache

Namespace DBCache

    Public Class AnalyticGroup2Cache
        Inherits DBCache(Of BusinessObjectsServer)

        Private AnalyticGroup2List As New List(Of AnalyticGroup2CacheRow)
        Private AnalyticGroup2ByCode As New Dictionary(Of String, AnalyticGroup2CacheRow)

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            CacheId = 111
        End Sub

        Protected Overrides Sub Reload()

            ' Both collections are cleared together so the list and the dictionary never describe
            ' different loads.
            AnalyticGroup2List.Clear()
            AnalyticGroup2ByCode.Clear()

            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = BOS.Connection
                cmd.CommandText =
                    " SELECT   AG2.fCODE, AG2.fCAPTION, AG2.fACCUMULATIVE, AG2.fPATH, AG2.fPARENT " & _
                             " , isnull(AG2PARENTS.fCAPTION, '') AS fPARENTCAPTION, AG2.fTS " & _
                    " FROM ANALYTICGROUPS2 AS AG2 " & _
                    "     LEFT JOIN ANALYTICGROUPS2 AS AG2PARENTS ON AG2.fPARENT = AG2PARENTS.fCODE " & _
                    " ORDER BY fPATH "
                ' The fPATH ordering puts the list in path order, so GetList keeps that order when
                ' SortAsTree is True.
                Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    Dim colCODE As Integer = dr.GetOrdinal("fCODE")
                    Dim colCAPTION As Integer = dr.GetOrdinal("fCAPTION")
                    Dim colACCUMULATIVE As Integer = dr.GetOrdinal("fACCUMULATIVE")
                    Dim colPATH As Integer = dr.GetOrdinal("fPATH")
                    Dim colPARENT As Integer = dr.GetOrdinal("fPARENT")
                    Dim colPARENTCAPTION As Integer = dr.GetOrdinal("fPARENTCAPTION")
                    Dim colStamp As Integer = dr.GetOrdinal("fTS")

                    Do While dr.Read()
                        Dim Code As String = dr.GetString(colCODE)
                        Dim Caption As String = dr.GetString(colCAPTION)
                        Dim Accumulative As Boolean = dr.GetBoolean(colACCUMULATIVE)
                        Dim Path As String = dr.GetString(colPATH)
                        Dim Parent As String = dr.GetString(colPARENT)
                        ' The LEFT JOIN with isnull gives top-level groups, or groups whose parent
                        ' code is missing, an empty ParentCaption rather than NULL.
                        Dim ParentCaption As String = dr.GetString(colPARENTCAPTION)

                        Dim DisplayName As String
                        ' Indentation is two spaces per "!" separator in the trimmed path. For
                        ' path "A!B!C", Split yields three parts and UBound is 2, giving four
                        ' spaces before the code; a path with no "!" gets none.
                        DisplayName = Space(2 * UBound(Split(Path.Trim(), "!", , CompareMethod.Binary))) &
                            Code
                        Dim TS(7) As Byte
                        ' Copies the first 8 bytes of fTS into the fixed 8-byte TS array.
                        dr.GetBytes(colStamp, 0, TS, 0, 8)

                        Dim New_AnalyticGroup2Row As New AnalyticGroup2CacheRow(Code, Caption, DisplayName, Accumulative, Path,
                                                                             Parent, ParentCaption, TS)

                        AnalyticGroup2List.Add(New_AnalyticGroup2Row)
                        ' Dictionary.Add throws if two rows share a code, which aborts the reload
                        ' part-way.
                        AnalyticGroup2ByCode.Add(New_AnalyticGroup2Row.Code, New_AnalyticGroup2Row)
                    Loop
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' NodeType All keeps every group, Leaf keeps non-accumulative groups and InnerNode keeps
        ''' accumulative ones. A blank ParentGroup means no subtree filter.
        ''' </summary>
        Public Function GetList(Optional NodeType As ChartOfAccountsNodeType = ChartOfAccountsNodeType.Leaf,
                                Optional ParentGroup As String = "",
                                Optional SortAsTree As Boolean = True) As ObjectModel.ReadOnlyCollection(Of AnalyticGroup2CacheRow)

            ReloadIfNecessary()

            Dim OutList As New List(Of AnalyticGroup2CacheRow)
            Dim ParentGroupRec As AnalyticGroup2CacheRow = Nothing
            Dim ParentPath As String = ""
            If Not String.IsNullOrWhiteSpace(ParentGroup) Then
                ParentGroupRec = InnerGetAnalyticGroup2ByCode(ParentGroup)
                If ParentGroupRec IsNot Nothing Then
                    ' Appending "!" makes the prefix match only true descendants. With parent path
                    ' "A!1", the prefix "A!1!" matches "A!1!5" but not the sibling "A!12" or the
                    ' parent itself.
                    ParentPath = ParentGroupRec.Path.Trim() & "!"
                Else
                    ' An unknown parent code yields an empty collection rather than the whole
                    ' list.
                    Return OutList.AsReadOnly()
                End If
            End If

            For Each AnalyticGroup2 As AnalyticGroup2CacheRow In AnalyticGroup2List
                Dim write_out_group As Boolean = True
                If Not String.IsNullOrWhiteSpace(ParentGroup) Then
                    write_out_group = AnalyticGroup2.Path.StartsWith(ParentPath)
                End If

                If write_out_group Then
                    If NodeType <> ChartOfAccountsNodeType.All Then
                        Select Case NodeType
                            Case ChartOfAccountsNodeType.Leaf
                                write_out_group = Not AnalyticGroup2.Accumulative
                            Case ChartOfAccountsNodeType.InnerNode
                                write_out_group = AnalyticGroup2.Accumulative
                        End Select
                    End If
                End If

                If write_out_group Then
                    OutList.Add(AnalyticGroup2)
                End If
            Next

            ' The default result keeps the fPATH order from Reload; only when SortAsTree is False
            ' are the filtered rows re-sorted by Code.
            If Not SortAsTree Then
                OutList = OutList.
                    Select(Function(row As AnalyticGroup2CacheRow) row).
                    OrderBy(Function(row As AnalyticGroup2CacheRow) row.Code).
                    ToList()
            End If

            Return OutList.AsReadOnly()
        End Function

        ''' <summary>
        ''' With CheckRelevance False the current contents are read without asking the base class to
        ''' refresh. Returns Nothing when the code is absent.
        ''' </summary>
        Public Function GetAnalyticGroup2ByCode(Code As String, Optional CheckRelevance As Boolean = True) As AnalyticGroup2CacheRow
            If CheckRelevance Then
                ReloadIfNecessary()
            End If
            Return InnerGetAnalyticGroup2ByCode(Code)
        End Function

        Private Function InnerGetAnalyticGroup2ByCode(Code As String) As AnalyticGroup2CacheRow
            ' Trim throws on a Nothing code; the trimmed value is the dictionary key that is
            ' looked up.
            Code = Code.Trim()
            If AnalyticGroup2ByCode.ContainsKey(Code) Then
                Return AnalyticGroup2ByCode(Code)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns only direct children: rows whose ParentCode equals Code exactly, with no
        ''' trimming, in path order.
        ''' </summary>
        Public Function GetChildrenList(Code As String, Optional CheckRelevance As Boolean = True) As ObjectModel.ReadOnlyCollection(Of AnalyticGroup2CacheRow)
            If CheckRelevance Then
                ReloadIfNecessary()
            End If
            Dim OutList As New List(Of AnalyticGroup2CacheRow)
            For Each AnalyticGroup2 As AnalyticGroup2CacheRow In AnalyticGroup2List.
                Where(Function(row As AnalyticGroup2CacheRow) row.ParentCode = Code).
                Select(Function(row As AnalyticGroup2CacheRow) row)

                OutList.Add(AnalyticGroup2)
            Next
            Return OutList.AsReadOnly()
        End Function

        ''' <summary>
        ''' Returns all descendants at any depth, excluding the node itself, using the same "path!"
        ''' prefix rule as GetList. An unknown code gives an empty collection.
        ''' </summary>
        Public Function GetSubTreeList(Code As String, Optional CheckRelevance As Boolean = True) As ObjectModel.ReadOnlyCollection(Of AnalyticGroup2CacheRow)
            If CheckRelevance Then
                ReloadIfNecessary()
            End If
            Dim OutList As New List(Of AnalyticGroup2CacheRow)
            Dim AnalyticGroup2 As AnalyticGroup2CacheRow = InnerGetAnalyticGroup2ByCode(Code)
            If AnalyticGroup2 Is Nothing Then
                Return OutList.AsReadOnly()
            End If
            Dim PathStr As String = AnalyticGroup2.Path.Trim() & "!"
            For Each AnalyticGroup2 In AnalyticGroup2List.
                Where(Function(row As AnalyticGroup2CacheRow) row.Path.StartsWith(PathStr)).
                Select(Function(row As AnalyticGroup2CacheRow) row)
                OutList.Add(AnalyticGroup2)
            Next

            Return OutList.AsReadOnly()
        End Function

        ''' <summary>
        ''' Adds only the requested code and caption columns. Their names carry NamePrefix, but the
        ''' third argument stays the unprefixed "AnalyticGroup2Code" or "AnalyticGroup2Caption".
        ''' </summary>
        Public Function GetDataViewColumns(Group As String, NamePrefix As String, CaptionPrefix As String, Optional includeCode As Boolean = False, Optional includeCaption As Boolean = False) As List(Of Core.DataColumn)
            Dim list As New List(Of Core.DataColumn)
            If includeCode Then
                list.Add(New Core.DataColumn(NamePrefix & "AnalyticGroup2Code", CaptionPrefix & Core.Resources.Code, "AnalyticGroup2Code", 0, Group))
            End If
            If includeCaption Then
                list.Add(New Core.DataColumn(NamePrefix & "AnalyticGroup2Caption", CaptionPrefix & Core.Resources.Name, "AnalyticGroup2Caption", 0, Group))
            End If
            Return list
        End Function

    End Class
End Namespace
