' Caches the partner group hierarchy from PARTTYPE. Each group carries an fPATH of "!"-separated
' segments, used for indentation and subtree filtering, and an fPARENT code, used for direct
' children. Reload reads rows in fPATH order into a list and a code dictionary. Public getters
' call ReloadIfNecessary once and then use the private InnerGetPartnerGroupByCode, which does not
' reload again, before returning clones of the matching rows.
Imports QuataVik.Core
Imports QuataVik.Core.DBCache
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace DBCache

    Public Class PartnerGroupCache
        Inherits DBCache(Of BusinessObjectsServer)

        Private PartnerGroupList As List(Of PartnerGroupRow)
        Private PartnerGroupByCode As Dictionary(Of String, PartnerGroupRow)

        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            CacheId = 101
            PartnerGroupList = New List(Of PartnerGroupRow)
            PartnerGroupByCode = New Dictionary(Of String, PartnerGroupRow)
        End Sub

        Protected Overrides Sub Reload()
            PartnerGroupList.Clear()
            PartnerGroupByCode.Clear()
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = BOS.Connection
                cmd.CommandText = _
                " SELECT   fCODE, fCAPTION, fPATH, fPARENT, fTS " & _
                " FROM PARTTYPE " & _
                " ORDER BY fPATH "
                Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                    Dim fCODE As Integer = dr.GetOrdinal("fCODE")
                    Dim fCAPTION As Integer = dr.GetOrdinal("fCAPTION")
                    Dim fPATH As Integer = dr.GetOrdinal("fPATH")
                    Dim fPARENT As Integer = dr.GetOrdinal("fPARENT")
                    Dim fTS As Integer = dr.GetOrdinal("fTS")
                    While dr.Read
                        Dim P As New PartnerGroupRow
                        With P
                            .Code = dr.GetString(fCODE)
                            .Caption = dr.GetString(fCAPTION)
                            .Path = dr.GetString(fPATH)
                            .Parent = dr.GetString(fPARENT)
                            ' Indents the code by two spaces per "!" separator. Example: a Path of
                            ' "01!02!03" splits into 3 parts, UBound is 2, so 4 spaces go before
                            ' the code. A path with no "!" gets no indentation.
                            .CodeForTree = Space(2 * UBound(Split(.Path.Trim, "!"))) & .Code
                            dr.GetBytes(fTS, 0, .TS, 0, 8)
                        End With
                        PartnerGroupList.Add(P)
                        ' A duplicate fCODE makes Dictionary.Add throw, which ends the reload
                        ' partway through.
                        PartnerGroupByCode.Add(P.Code, P)
                    End While
                End Using
            End Using
        End Sub

        Public Function GetList(Optional ByVal ParentGroup As String = "", Optional ByVal SortAsTree As Boolean = True) As List(Of PartnerGroupRow)
            ReloadIfNecessary()
            Dim L As New List(Of PartnerGroupRow)
            Dim Parent As PartnerGroupRow = Nothing
            Dim ParentPath As String = ""
            ' An unknown parent group yields an empty list rather than the full tree.
            If Not String.IsNullOrWhiteSpace(ParentGroup) Then
                Parent = InnerGetPartnerGroupByCode(ParentGroup)
                If Parent IsNot Nothing Then
                    ' The trailing "!" limits matches to real descendants and excludes the parent
                    ' itself. Example: "01" becomes "01!", so "01!02" matches, but "01" and "012"
                    ' do not.
                    ParentPath = Parent.Path.Trim & "!"
                Else
                    Return L
                End If
            End If
            For Each item In PartnerGroupList
                Dim Condition As Boolean = True
                If Not String.IsNullOrWhiteSpace(ParentGroup) Then
                    Condition = item.Path.StartsWith(ParentPath)
                End If
                If Condition Then
                    L.Add(item.Clone)
                End If
            Next
            ' With SortAsTree left True, the list keeps the fPATH order from the query, so each
            ' group comes before the groups whose paths extend its own.
            If Not SortAsTree Then
                ' Re-sorts the filtered clones by Code alone, so the tree grouping is lost.
                Dim t = From row As PartnerGroupRow In L Order By row.Code Select row
                Dim l2 As List(Of PartnerGroupRow) = New List(Of PartnerGroupRow)
                For Each item In t
                    l2.Add(item)
                Next
                L = l2
            End If
            Return L
        End Function

        Public Function GetPartnerGroupByCode(Code As String) As PartnerGroupRow
            ReloadIfNecessary()
            ' Reloads if needed, then delegates to the inner lookup, which GetList and
            ' GetSubTreeList reuse so they reload only once.
            Return InnerGetPartnerGroupByCode(Code)
        End Function

        Private Function InnerGetPartnerGroupByCode(ByVal Code As String) As PartnerGroupRow
            ' The key is LeftAlign(5) of the argument, unlike the 3-wide codes in the unit and
            ' storage caches.
            If PartnerGroupByCode.ContainsKey(Code.LeftAlign(5)) Then
                Return PartnerGroupByCode(Code.LeftAlign(5)).Clone
            Else
                Return Nothing
            End If
        End Function

        Public Function GetDictionary() As Dictionary(Of String, PartnerGroupRow)
            ReloadIfNecessary()
            Dim D As New Dictionary(Of String, PartnerGroupRow)
            For Each item As PartnerGroupRow In PartnerGroupList
                D.Add(item.Code, item.Clone)
            Next
            Return D
        End Function

        Public Function GetChildrenList(ByVal Code As String) As List(Of PartnerGroupRow)
            ReloadIfNecessary()
            Dim L As New List(Of PartnerGroupRow)
            ' Compares fPARENT to the argument exactly, without LeftAlign, and returns only direct
            ' children, in fPATH order.
            Dim t = From row As PartnerGroupRow In PartnerGroupList Where row.Parent = Code Select row
            For Each item In t
                L.Add(item.Clone)
            Next
            Return L
        End Function

        Public Function GetSubTreeList(ByVal Code As String) As List(Of PartnerGroupRow)
            ReloadIfNecessary()
            Dim L As New List(Of PartnerGroupRow)
            Dim PartnerGroup = InnerGetPartnerGroupByCode(Code)
            If PartnerGroup Is Nothing Then
                Return L
            End If
            ' Uses the same trailing-"!" prefix as GetList: it returns descendants at every depth
            ' but not the group itself, and an unknown code gives an empty list.
            Dim Path As String = PartnerGroup.Path.Trim & "!"
            Dim t = From row As PartnerGroupRow In PartnerGroupList Where row.Path.StartsWith(Path) Select row
            For Each item In t
                L.Add(item.Clone)
            Next
            Return L
        End Function


    End Class

End Namespace
