' Keeps the ANALYTICGROUPS1 table in memory as a list in fPATH order plus a dictionary keyed by
' code, both rebuilt by Reload. Reload is triggered through ReloadIfNecessary from the base
' DBCache before queries, unless a caller passes CheckRelevance = False. Paths are segments
' separated by "!", so subtree queries match a parent's trimmed path plus "!" as a prefix.
' GetDataViewColumns only builds column descriptors and never reads the cache.
Imports System.Collections.ObjectModel
Imports QuataVik.Accountant.BusinessObjects.Directories 
Imports QuataVik.Core.DBCache 
Imports System.Data.SqlClient 

Namespace DBCache 
	Public Class AnalyticGroup1Cache 
		Inherits Global.QuataVik.Core.DBCache.DBCache(Of BusinessObjectsServer)
 

		Friend Sub New(BOS As BusinessObjectsServer) 
			MyBase.New(BOS)
			Me.CacheId = 110 
			AnalyticGroup1List = New List(Of AnalyticGroup1CacheRow)
			AnalyticGroup1ByCode = New Dictionary(Of String, AnalyticGroup1CacheRow)
		End Sub 

		''' <summary>
		''' Keeps the query's fPATH order, which GetList returns unchanged when SortAsTree is True.
		''' </summary>
		Dim AnalyticGroup1List As List(Of AnalyticGroup1CacheRow)
		''' <summary>
		''' Holds the same row objects as the list, keyed by each row's Code, for the lookup
		''' functions.
		''' </summary>
		Dim AnalyticGroup1ByCode As Dictionary(Of String, AnalyticGroup1CacheRow)

		''' <summary>
		''' Clears both collections first, so each reload replaces every row. Adding a second row
		''' with the same code to the dictionary throws.
		''' </summary>
		Protected Overrides Sub Reload() 
			AnalyticGroup1List.Clear()
			AnalyticGroup1ByCode.Clear()
			Using cmd As SqlCommand = New SqlCommand() 
				cmd.Connection = BOS.Connection() 
				' The LEFT JOIN keeps root groups that have no parent, and isnull turns their
				' missing parent caption into an empty string. Ordering by fPATH places each
				' group's descendants after it.
				cmd.CommandText =  " SELECT   AG1.fCODE, AG1.fCAPTION, AG1.fACCUMULATIVE, AG1.fPATH, AG1.fPARENT  , isnull(AG1PARENTS.fCAPTION, '') AS fPARENTCAPTION, AG1.fTS  FROM ANALYTICGROUPS1 AS AG1      LEFT JOIN ANALYTICGROUPS1 AS AG1PARENTS ON AG1.fPARENT = AG1PARENTS.fCODE  ORDER BY fPATH " 
				Using reader As SqlDataReader = cmd.ExecuteReader() 
				Dim iCode As Integer = reader.GetOrdinal("fCODE")
		Dim iCaption As Integer = reader.GetOrdinal("fCAPTION")
		Dim iAccumulative As Integer = reader.GetOrdinal("fACCUMULATIVE")
		Dim iPath As Integer = reader.GetOrdinal("fPATH")
		Dim iParent As Integer = reader.GetOrdinal("fPARENT")
		Dim iParentCaption As Integer = reader.GetOrdinal("fPARENTCAPTION")
		Dim iTS As Integer = reader.GetOrdinal("fTS")

		While reader.Read()
		Dim vCode As String = reader.GetString(iCode)
		Dim vCaption As String = reader.GetString(iCaption)
		Dim vAccumulative As Boolean = reader.GetBoolean(iAccumulative)
		Dim vPath As String = reader.GetString(iPath)
		Dim vParent As String = reader.GetString(iParent)
		Dim vParentCaption As String = reader.GetString(iParentCaption)
		' Indents the code two spaces per path level. For example, "A!B!C" splits into three
		' parts, so UBound is 2, giving four spaces before the code; a single-segment path gets no
		' indent.
		Dim vMaskedCaption As String = Space(2 * UBound(Split(vPath.Trim(), "!"))) + vCode
		' Eight elements (upper bound 7) receive the 8 bytes read from fTS.
		Dim vTS(7) As Byte
		reader.GetBytes(iTS, 0, vTS, 0, 8)
		Dim r As AnalyticGroup1CacheRow = New AnalyticGroup1CacheRow(vCode, vCaption, vMaskedCaption, vAccumulative, vPath, vParent, vParentCaption, vTS)
		AnalyticGroup1List.Add(r)
		AnalyticGroup1ByCode.Add(r.Code , r)
		End While
		End Using
		End Using
		End Sub

		''' <summary>
		''' A blank ParentGroup searches the whole table, and an unknown one returns an empty list.
		''' The parent itself is excluded because its path lacks the trailing "!". Leaf keeps
		''' non-accumulative rows, InnerNode keeps accumulative ones, and All keeps both.
		''' </summary>
		Public Function GetList(Optional ByVal NodeType As ChartOfAccountsNodeType = ChartOfAccountsNodeType.Leaf, Optional ByVal ParentGroup As String = "", Optional ByVal SortAsTree As Boolean = True) As ReadOnlyCollection(Of AnalyticGroup1CacheRow) 
			ReloadIfNecessary()
			Dim l As List(Of AnalyticGroup1CacheRow) = New List(Of AnalyticGroup1CacheRow)
			Dim par As AnalyticGroup1CacheRow = Nothing
			Dim ParentPath As String = ""
			If Not String.IsNullOrWhiteSpace(ParentGroup) Then
			par = InnerGetAnalyticGroup1ByCode(ParentGroup)
			If par IsNot Nothing Then
			' The separator stops a sibling such as "A10" from matching parent path "A1".
			ParentPath = par.Path.Trim + "!"
			Else
			Return l.AsReadOnly()
			End If
			End If
			For Each row In AnalyticGroup1List
			Dim add As Boolean = True
			If Not String.IsNullOrWhiteSpace(ParentGroup) Then
			add = row.Path.StartsWith(ParentPath)
			End If
			If add AndAlso NodeType <> ChartOfAccountsNodeType.All Then
		Select NodeType
		Case ChartOfAccountsNodeType.Leaf
		add = Not row.Accumulative
		Case ChartOfAccountsNodeType.InnerNode
		add = row.Accumulative
		End Select
		End If
		If add Then l.Add(row)
		Next
		If Not SortAsTree Then
		' Without this step the result keeps the cache's fPATH order.
		l = (From row As AnalyticGroup1CacheRow In l Order By row.Code).ToList
		End If
		Return l.AsReadOnly()
		End Function


		''' <summary>
		''' Passing CheckRelevance = False skips the refresh check and reads the current contents.
		''' </summary>
		Public Function GetAnalyticGroup1ByCode(ByVal Code As String, Optional ByVal CheckRelevance As Boolean = True) As AnalyticGroup1CacheRow
			If CheckRelevance Then ReloadIfNecessary()
			Return InnerGetAnalyticGroup1ByCode(Code)
		End Function

		Private Function InnerGetAnalyticGroup1ByCode(ByVal Code As String) As AnalyticGroup1CacheRow
			' Codes are trimmed, so padded input still finds the key.
			Code = Code.Trim()
			If AnalyticGroup1ByCode.ContainsKey(Code) Then
			Return AnalyticGroup1ByCode(Code)
			Else
			Return Nothing
			End If
		End Function

	''' <summary>
	''' Returns direct children only. ParentCode is compared to Code exactly, with no trimming.
	''' </summary>
	Public Function GetChildrenList(ByVal Code As String, Optional ByVal CheckRelevance As Boolean = True) As ReadOnlyCollection(Of AnalyticGroup1CacheRow)
			 If CheckRelevance Then ReloadIfNecessary()
			 Dim l As List(Of AnalyticGroup1CacheRow) = New List(Of AnalyticGroup1CacheRow)
			 For Each row In (From row2 As AnalyticGroup1CacheRow In AnalyticGroup1List Where row2.ParentCode = Code Select row2)
			 l.Add(row)
			 Next
			 Return l.AsReadOnly()
		End Function

	''' <summary>
	''' Returns every descendant at any depth by path prefix, excluding the node itself. An unknown
	''' code gives an empty list.
	''' </summary>
	Public Function GetSubTreeList(ByVal Code As String, Optional ByVal CheckRelevance As Boolean = True) As ReadOnlyCollection(Of AnalyticGroup1CacheRow)
			 If CheckRelevance Then ReloadIfNecessary()
			 Dim l As List(Of AnalyticGroup1CacheRow) = New List(Of AnalyticGroup1CacheRow)
			 Dim par As AnalyticGroup1CacheRow = InnerGetAnalyticGroup1ByCode(Code)
			 If (par Is Nothing) Then Return l.AsReadOnly()
			 Dim ParentPath As String = par.Path.Trim() + "!"
			 For Each row In (From row2 As AnalyticGroup1CacheRow In AnalyticGroup1List Where row2.Path.StartsWith(ParentPath) Select row2)
			 l.Add(row)
			 Next
			 Return l.AsReadOnly()
		End Function

	''' <summary>
	''' Each column's name and caption are built by prepending the given prefixes. The result is
	''' empty when both include flags are False.
	''' </summary>
	Public Function GetDataViewColumns(ByVal Group As String, ByVal NamePrefix As String, ByVal CaptionPrefix As String, Optional ByVal includeCode As Boolean = False, Optional ByVal includeCaption As Boolean = False) As List(Of Global.QuataVik.Core.DataColumn)
		 Dim columns As List(Of Global.QuataVik.Core.DataColumn) = New List(Of Global.QuataVik.Core.DataColumn)
		 If includeCode Then columns.Add(New Global.QuataVik.Core.DataColumn(NamePrefix + "AnalyticGroup1Code", CaptionPrefix + Global.QuataVik.Core.Resources.Code, "AnalyticGroup1Code", Global.QuataVik.Core.DataColumnType.String, Group))
		 If includeCaption Then columns.Add(New Global.QuataVik.Core.DataColumn(NamePrefix + "AnalyticGroup1Caption", CaptionPrefix + Global.QuataVik.Core.Resources.Name, "AnalyticGroup1Caption", Global.QuataVik.Core.DataColumnType.String, Group))
		 Return columns
		 End Function

	End Class
End Namespace
