' Caches FADEPARTMENTS rows, each with its linked employee code from a left join on EMPLOYEES.
' Rows go into a list ordered by code and a dictionary keyed by code. Every row shares one
' ExtendableRowSchema built in the constructor. GetList and GetFADepartmentByCode write the
' caller's IsShortLifeItems flag onto the cached row objects themselves, so every holder of a row
' sees the value from the most recent call. GetDataViewColumns chooses between the two
' expense-account columns on the same kind of flag.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Linq
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core
Imports QuataVik.Core.DBCache

Namespace DBCache

    Public Class FADepartmentsCache
        Inherits DBCache(Of BusinessObjectsServer)

        Private FADepartmentsList As New List(Of FADepartmentsCacheRow)
        Private FADepartmentsByCode As New Dictionary(Of String, FADepartmentsCacheRow)

        ''' <summary>
        ''' Built once from the FADepartmentsCacheRow type and passed to every row created in
        ''' Reload, so all cached rows share this schema instance.
        ''' </summary>
        Friend mRowSchema As QuataVik.Core.MetaData.ExtendableRowSchema

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            CacheId = 14
            mRowSchema = New Core.MetaData.ExtendableRowSchema(GetType(FADepartmentsCacheRow))
        End Sub

        Protected Overrides Sub Reload()

            FADepartmentsList.Clear()
            FADepartmentsByCode.Clear()

            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = BOS.Connection
                cmd.CommandText =
                    " SELECT FADEP.fCODE, FADEP.fCAPTION " &
                              ", IsNull(EMPL.fEMPLCODE, '') AS fEMPLCODE " &
                              ", FADEP.fEXPACC  " &
                              ", FADEP.fEXPACCQW " &
                              ", FADEP.fEMPLID " &
                    " FROM FADEPARTMENTS AS FADEP  " &
                    "  LEFT OUTER JOIN EMPLOYEES AS EMPL " &
                    "                ON (EMPL.fEMPLID = FADEP.fEMPLID) " &
                    " ORDER BY FADEP.fCODE "
                Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    Dim colCODE As Integer = dr.GetOrdinal("fCODE")
                    Dim colCAPTION As Integer = dr.GetOrdinal("fCAPTION")
                    Dim colEMPLID As Integer = dr.GetOrdinal("fEMPLID")
                    Dim colEMPLCODE As Integer = dr.GetOrdinal("fEMPLCODE")
                    Dim colEXPACC As Integer = dr.GetOrdinal("fEXPACC")
                    Dim colEXPACCQW As Integer = dr.GetOrdinal("fEXPACCQW")

                    Do While dr.Read()
                        Dim Code As String = dr.GetString(colCODE)
                        Dim Caption As String = dr.GetString(colCAPTION)
                        Dim EmplID As Integer = dr.GetInt32(colEMPLID)
                        Dim EmplCode As String = dr.GetString(colEMPLCODE)
                        Dim EXPACC As String = dr.GetString(colEXPACC)
                        Dim EXPACCQW As String = dr.GetString(colEXPACCQW)

                        Dim new_rec As New FADepartmentsCacheRow(Code, Caption, EmplID, EmplCode, EXPACC, EXPACCQW, mRowSchema)

                        FADepartmentsList.Add(new_rec)
                        ' Dictionary.Add throws on a duplicate fCODE, so the codes in the cache
                        ' are unique.
                        FADepartmentsByCode.Add(new_rec.Code, new_rec)
                    Loop
                End Using
            End Using
        End Sub

        Public Function GetList(Optional IsShortLifeItems As Boolean = False) _
            As ObjectModel.ReadOnlyCollection(Of FADepartmentsCacheRow)

            ReloadIfNecessary()
            Dim OutList As New List(Of FADepartmentsCacheRow)
            For Each FADepartments As FADepartmentsCacheRow In FADepartmentsList
                ' This sets the flag on the shared cached row, not on a copy, and the change
                ' persists after the call returns.
                FADepartments.IsShortLifeItems = IsShortLifeItems
                OutList.Add(FADepartments)
            Next
            Return OutList.AsReadOnly()
        End Function

        ''' <summary>
        ''' The lookup key is Code.LeftAlign(3), computed on each of the three uses. With
        ''' CheckRelevance False no refresh is attempted. When a row is found, IsShortLifeItems is
        ''' written onto it before it is returned.
        ''' </summary>
        Public Function GetFADepartmentByCode(Code As String _
                                              , Optional IsShortLifeItems As Boolean = False _
                                              , Optional CheckRelevance As Boolean = True
                                              ) As FADepartmentsCacheRow

            If CheckRelevance Then
                ReloadIfNecessary()
            End If
            If FADepartmentsByCode.ContainsKey(Code.LeftAlign(3)) Then
                FADepartmentsByCode(Code.LeftAlign(3)).IsShortLifeItems = IsShortLifeItems
                Return FADepartmentsByCode(Code.LeftAlign(3))
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Builds a new code-to-caption dictionary on each call. The keys are the same codes that
        ''' Reload already proved unique, so these Add calls do not meet duplicates.
        ''' </summary>
        Public Function GetDictionary() As Dictionary(Of String, String)
            ReloadIfNecessary()
            Dim Dict As New Dictionary(Of String, String)
            For Each FADirItem As FADepartmentsCacheRow In FADepartmentsList
                Dict.Add(FADirItem.Code, FADirItem.Caption)
            Next
            Return Dict
        End Function

        ''' <summary>
        ''' The code and caption columns are optional, but the person-in-charge column is always
        ''' added. Exactly one expense-account column follows: "FADepExpAccQW" when IsShortLiftItems
        ''' is True, otherwise "FADepExpAccFA". With NamePrefix "Src" and the flag True, this yields
        ''' "SrcFADepEmplCode" and "SrcFADepExpAccQW".
        ''' </summary>
        Public Function GetDataViewColumns(Group As String, NamePrefix As String, CaptionPrefix As String _
                                           , IsShortLiftItems As Boolean _
                                           , Optional includeCode As Boolean = False, Optional includeCaption As Boolean = False) As List(Of Core.DataColumn)
            Dim list As New List(Of Core.DataColumn)
            If includeCode Then
                list.Add(New Core.DataColumn(NamePrefix & "FADepCode", CaptionPrefix & Core.Resources.Code,
                                             NamePrefix & "FADepCode", 0, Group))
            End If
            If includeCaption Then
                list.Add(New Core.DataColumn(NamePrefix & "FADepCaption", CaptionPrefix & Core.Resources.Name,
                                             NamePrefix & "FADepCaption", 0, Group))
            End If
            list.Add(New Core.DataColumn(NamePrefix & "FADepEmplCode", CaptionPrefix & Global.QuataVik.Accountant.BusinessObjects.Resources.Resources.FAPersonInCharge,
                                         NamePrefix & "FADepEmplCode", 0, Group))
            If IsShortLiftItems Then
                list.Add(New Core.DataColumn(NamePrefix & "FADepExpAccQW", CaptionPrefix & Global.QuataVik.Accountant.BusinessObjects.Resources.Resources.ExpAcc,
                                             NamePrefix & "FADepExpAccQW", 0, Group))
            Else
                list.Add(New Core.DataColumn(NamePrefix & "FADepExpAccFA", CaptionPrefix & Global.QuataVik.Accountant.BusinessObjects.Resources.Resources.ExpAcc,
                                             NamePrefix & "FADepExpAccFA", 0, Group))
            End If
            Return list
        End Function

    End Class
End Namespace
