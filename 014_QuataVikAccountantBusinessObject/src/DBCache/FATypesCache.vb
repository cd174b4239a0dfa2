' Keeps an in-memory copy of the FATYPES table and answers lookups and tree queries from it.
' Reload rebuilds two views of the same rows: a list in fPATH order and a dictionary keyed by
' code. Each public query except GetDataViewColumns calls ReloadIfNecessary first. The tree comes
' from fPATH, whose trimmed segments are separated by "!", so a row's descendants are the rows
' whose path starts with its own path plus "!".
Imports QuataVik.Core.DBCache
Imports System.Collections.ObjectModel
Imports QuataVik.Core
Imports System.Runtime.InteropServices
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace DBCache
  Public Class FATypesCache
    Inherits DBCache(Of BusinessObjectsServer)

    ''' <summary>
    ''' Holds rows in reader order, which the query sorts by fPATH; GetList and the subtree queries
    ''' return them in that order.
    ''' </summary>
    Private FATypesList As New List(Of FATypesCacheRow)
    ''' <summary>
    ''' Keyed by the code exactly as read, so a duplicate code makes Add throw and leaves the reload
    ''' half-filled.
    ''' </summary>
    Private FATypesByCode As New Dictionary(Of String, FATypesCacheRow)
    ''' <summary>
    ''' One shared schema instance is handed to every row built by Reload.
    ''' </summary>
    Friend mRowSchema As New MetaData.ExtendableRowSchema(GetType(FATypesCacheRow))

    Friend Sub New(ByVal BOS As BusinessObjectsServer)
      MyBase.New(BOS)
      Me.CacheId = 11
    End Sub

    ''' <summary>
    ''' Clears both collections before reading, so an exception during the read leaves them only
    ''' partly refilled.
    ''' </summary>
    Protected Overrides Sub Reload()
      FATypesList.Clear()
      FATypesByCode.Clear()
      Using Cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Cm.Connection = BOS.Connection
        Cm.CommandText = " SELECT * FROM FATYPES  ORDER BY fPATH "
        Using R As SqlClient.SqlDataReader = Cm.ExecuteReader
          Dim IcodeOrdinal As Integer = R.GetOrdinal("fCODE")
          Dim IcaptionOrdinal As Integer = R.GetOrdinal("fCAPTION")
          Dim IbalAccOrdinal As Integer = R.GetOrdinal("fBALACC")
          Dim IdepAccOrdinal As Integer = R.GetOrdinal("fDEPACC")
          Dim IuseLifeOrdinal As Integer = R.GetOrdinal("fUSLIFE")
          Dim IfaGroupOrdinal As Integer = R.GetOrdinal("fFAGROUP")
          Dim IpathOrdinal As Integer = R.GetOrdinal("fPATH")
          Dim IparentOrdinal As Integer = R.GetOrdinal("fPARENT")
          Dim ItsOrdinal As Integer = R.GetOrdinal("fTS")
          Dim Code As String
          Dim Caption As String
          Dim CaptionPrefix As String
          Dim BalAcc As String
          Dim DepAcc As String
          Dim UseLife As Int16
          Dim FAGroup As String
          Dim Path As String
          Dim Parent As String

          While R.Read
            Code = R.GetString(IcodeOrdinal)
            Caption = R.GetString(IcaptionOrdinal)
            BalAcc = R.GetString(IbalAccOrdinal)
            DepAcc = R.GetString(IdepAccOrdinal)
            UseLife = R.GetInt16(IuseLifeOrdinal)
            FAGroup = R.GetString(IfaGroupOrdinal)
            Path = R.GetString(IpathOrdinal)
            Parent = R.GetString(IparentOrdinal)

            ' Indents the code by two spaces per "!" in the trimmed path. For example, "01!02!05"
            ' splits into three parts, so UBound is 2 and four spaces go before the code; a path
            ' with no "!" gets none.
            CaptionPrefix = Space(2 * UBound(Split(Path.Trim, "!"))) & Code
            Dim TS(7) As Byte
            ' Copies the first 8 bytes of fTS into the row's timestamp array.
            R.GetBytes(ItsOrdinal, 0, TS, 0, 8)

            Dim FAType = New FATypesCacheRow(Code, CaptionPrefix, Caption, UseLife, BalAcc, DepAcc, FAGroup, Path, Parent, TS, mRowSchema)
            FATypesList.Add(FAType)

            FATypesByCode.Add(FAType.Code, FAType)

          End While
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' A blank parent returns every row. A known parent returns only its descendants, not the
    ''' parent itself, and an unknown parent returns an empty collection. When SortAsTree is False,
    ''' the path order is replaced by code order.
    ''' </summary>
    Public Function GetList(Optional ByVal ParentFAType As String = "", Optional ByVal SortAsTree As Boolean = True) As ReadOnlyCollection(Of FATypesCacheRow)

      ReloadIfNecessary()

      Dim FATypesItems As New List(Of FATypesCacheRow)
      Dim TN As FATypesCacheRow = Nothing
      Dim ParentPath As String = ""

      If Not String.IsNullOrWhiteSpace(ParentFAType) Then
        ' Passes False because the cache was already refreshed above.
        TN = GetFATypeByCode(ParentFAType, False)
        If TN IsNot Nothing Then
          ' The trailing "!" keeps a path such as "01" from matching a sibling path like "010".
          ParentPath = TN.Path.Trim & "!"
        Else
          Return FATypesItems.AsReadOnly
        End If
      End If

      For Each itm In FATypesList
        Dim IsNeccessaryRow As Boolean = True
        If Not String.IsNullOrWhiteSpace(ParentFAType) Then IsNeccessaryRow = itm.Path.StartsWith(ParentPath)
        If IsNeccessaryRow Then FATypesItems.Add(itm)
      Next

      If SortAsTree = False Then
        Dim OrderedList = (From row In FATypesItems Select row Order By row.Code)
        Dim NewList As New List(Of FATypesCacheRow)
        For Each itm In OrderedList
          NewList.Add(itm)
        Next
        FATypesItems = NewList
      End If

      Return FATypesItems.AsReadOnly
    End Function

    ''' <summary>
    ''' Returns only direct children, by comparing each row's Parent with Code as given. No padding
    ''' is applied here, unlike in GetFATypeByCode.
    ''' </summary>
    Public Function GetChildrenList(ByVal Code As String) As ReadOnlyCollection(Of FATypesCacheRow)

      ReloadIfNecessary()

      Dim FATypesItems As New List(Of FATypesCacheRow)

      Dim NewList = (From row In FATypesList Where row.Parent = Code Select row)
      For Each itm In NewList
        FATypesItems.Add(itm)
      Next

      Return FATypesItems.AsReadOnly
    End Function

    ''' <summary>
    ''' Returns every descendant at any depth, excluding the row itself, by the same path-prefix
    ''' test GetList uses. An unknown code gives an empty collection.
    ''' </summary>
    Public Function GetSubTreeList(ByVal Code As String) As ReadOnlyCollection(Of FATypesCacheRow)

      ReloadIfNecessary()

      Dim FATypesItems As New List(Of FATypesCacheRow)

      Dim FATypeRow = GetFATypeByCode(Code, False)
      If FATypeRow Is Nothing Then Return FATypesItems.AsReadOnly
      Dim TreePath As String = FATypeRow.Path.Trim() & "!"
      Dim NewList = (From row In FATypesList Where row.Path.StartsWith(TreePath) Select row)
      For Each itm In NewList
        FATypesItems.Add(itm)
      Next

      Return FATypesItems.AsReadOnly
    End Function

    ''' <summary>
    ''' Pads the code with LeftAlign(3) before the dictionary lookup. Returns Nothing when the code
    ''' is absent. CheckRelevance False skips the refresh for callers that have just done one.
    ''' </summary>
    Public Function GetFATypeByCode(ByVal Code As String, Optional ByVal CheckRelevance As Boolean = True) As FATypesCacheRow
      If CheckRelevance Then ReloadIfNecessary()
      If FATypesByCode.ContainsKey(Code.LeftAlign(3)) Then
        Return FATypesByCode(Code.LeftAlign(3))
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Builds column descriptors only and never reads cache data. The code and caption columns are
    ''' added only on request, while the four account, use-life and group columns are always added.
    ''' NamePrefix and CaptionPrefix are prepended, but the binding names stay fixed.
    ''' </summary>
    Public Function GetDataViewColumns(ByVal Group As String, ByVal NamePrefix As String, ByVal CaptionPrefix As String, Optional includeCode As Boolean = False, Optional includeCaption As Boolean = False) As List(Of QuataVik.Core.DataColumn)
      Dim L As New List(Of QuataVik.Core.DataColumn)

      If includeCode Then
        L.Add(New QuataVik.Core.DataColumn(NamePrefix & "FATypeCode", CaptionPrefix & QuataVik.Core.Resources.Code, "FATypeCode", QuataVik.Core.DataColumnType.String, Group))
      End If
      If includeCaption Then
        L.Add(New QuataVik.Core.DataColumn(NamePrefix & "FATypeCaption", CaptionPrefix & QuataVik.Core.Resources.Name, "FATypeCaption", QuataVik.Core.DataColumnType.String, Group))
      End If

      L.Add(New QuataVik.Core.DataColumn(NamePrefix & "FATypeBalAcc", CaptionPrefix & Accountant.BusinessObjects.Resources.Resources.FAFirstCostAcc, "FATypeBalAcc", QuataVik.Core.DataColumnType.String, Group))
      L.Add(New QuataVik.Core.DataColumn(NamePrefix & "FATypeDepAcc", CaptionPrefix & Accountant.BusinessObjects.Resources.Resources.FAAmortAcc, "FATypeDepAcc", QuataVik.Core.DataColumnType.String, Group))
      L.Add(New QuataVik.Core.DataColumn(NamePrefix & "FATypeUseLife", CaptionPrefix & Accountant.BusinessObjects.Resources.Resources.FADeadline, "FATypeUseLife", QuataVik.Core.DataColumnType.String, Group))
      L.Add(New QuataVik.Core.DataColumn(NamePrefix & "FATypeFAGroup", CaptionPrefix & Accountant.BusinessObjects.Resources.Resources.FAGroup, "FATypeFAGroup", QuataVik.Core.DataColumnType.String, Group))

      Return L
    End Function
  End Class

End Namespace
