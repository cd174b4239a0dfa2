' Caches the whole LOADMCVAL table in memory, keyed by fNUM. Reload clears a list and a dictionary
' and refills both from one query. The getters call the inherited ReloadIfNecessary before
' reading, unless the caller passes False where that option exists. Lookup by number returns a
' clone, while the list getters return the cached row objects themselves, either filtered by SKLAD
' or wrapped read-only.
Imports System.Data
Imports System.Data.SqlClient
Imports QuataVik.Core.DBCache
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports Quatavik.Core.GE.Common

Namespace DBCache

    Partial Public Class LoadMCValCache
        Inherits DBCache(Of BusinessObjectsServer)

        ''' <summary>
        ''' Both collections are created at declaration, so the constructor only sets CacheId. They
        ''' share the same row instances.
        ''' </summary>
        Private LoadMCValList As New List(Of LoadMCValRow)
        Private LoadMCValByNum As New Dictionary(Of Integer, LoadMCValRow)

        Friend Sub New(bos As BusinessObjectsServer)
            MyBase.New(bos)
            Me.CacheId = 112
        End Sub

        Protected Overrides Sub Reload()
            LoadMCValList.Clear()
            LoadMCValByNum.Clear()
            Using SC As New SqlClient.SqlCommand
                SC.Connection = BOS.Connection
                SC.CommandText = " SELECT   fNUM, fSKLAD, fMTGRP, fMATER, fCURRENCY, fCREDIT, fDATEBEG, " _
                 & " fDATEEND, fCOUNT, fSUMMAAM, fSUMMA, fAVPRICE, fPAYER, fPASS, fNDOC, fDOCDATE, fMODULEID, " _
                 & " fMODULENUM, fAMCET, fPROJECT, fPromotion, fLevel1, fLevel2, fLevel3, fLevel4, fRowOrder,  fTS " _
                            & " FROM LOADMCVAL " _
                            & " ORDER BY fNUM "

                ' Column ordinals are resolved once per reload by name, so the order of the SELECT
                ' list does not matter. Every named column must be present, or GetOrdinal throws.
                Using SDR As SqlDataReader = SC.ExecuteReader
                    Dim FLPromotion As Integer = SDR.GetOrdinal("fPromotion")
                    Dim FLevel1 As Integer = SDR.GetOrdinal("fLevel1")
                    Dim FLevel2 As Integer = SDR.GetOrdinal("fLevel2")
                    Dim FLevel3 As Integer = SDR.GetOrdinal("fLevel3")
                    Dim FLevel4 As Integer = SDR.GetOrdinal("fLevel4")
                    Dim FNUM As Integer = SDR.GetOrdinal("fNUM")
                    Dim FSKLAD As Integer = SDR.GetOrdinal("fSKLAD")
                    Dim FMTGRP As Integer = SDR.GetOrdinal("fMTGRP")
                    Dim FMATER As Integer = SDR.GetOrdinal("fMATER")
                    Dim FCURRENCY As Integer = SDR.GetOrdinal("fCURRENCY")
                    Dim FCREDIT As Integer = SDR.GetOrdinal("fCREDIT")
                    Dim FDATEBEG As Integer = SDR.GetOrdinal("fDATEBEG")
                    Dim FDATEEND As Integer = SDR.GetOrdinal("fDATEEND")
                    Dim FCOUNT As Integer = SDR.GetOrdinal("fCOUNT")
                    Dim FSUMMAAM As Integer = SDR.GetOrdinal("fSUMMAAM")
                    Dim FSUMMA As Integer = SDR.GetOrdinal("fSUMMA")
                    Dim FAVPRICE As Integer = SDR.GetOrdinal("fAVPRICE")
                    Dim FPAYER As Integer = SDR.GetOrdinal("fPAYER")
                    Dim FPASS As Integer = SDR.GetOrdinal("fPASS")
                    Dim FNDOC As Integer = SDR.GetOrdinal("fNDOC")
                    Dim FDOCDATE As Integer = SDR.GetOrdinal("fDOCDATE")
                    Dim FMODULEID As Integer = SDR.GetOrdinal("fMODULEID")
                    Dim FMODULENUM As Integer = SDR.GetOrdinal("fMODULENUM")
                    Dim FAMCET As Integer = SDR.GetOrdinal("fAMCET")
                    Dim FPROJECT As Integer = SDR.GetOrdinal("fPROJECT")
                    Dim FROWORDER As Integer = SDR.GetOrdinal("fRowOrder")
                    Dim FTS As Integer = SDR.GetOrdinal("fTS")
                    Do While SDR.Read
                        Dim R As New LoadMCValRow
                        ' Each typed getter must match the column's SQL type: Int16 for fCREDIT,
                        ' Double for fPromotion and the four levels, and Int32 for fNUM and
                        ' fPROJECT. A NULL in any column makes its getter throw, which ends the
                        ' reload with only the earlier rows cached.
                        With R
                            .NUM = SDR.GetInt32(FNUM)
                            .SKLAD = SDR.GetString(FSKLAD)
                            .MTGRP = SDR.GetString(FMTGRP)
                            .MATER = SDR.GetString(FMATER)
                            .CURRENCY = SDR.GetString(FCURRENCY)
                            .CREDIT = SDR.GetInt16(FCREDIT)
                            .DATEBEG = SDR.GetDateTime(FDATEBEG)
                            .DATEEND = SDR.GetDateTime(FDATEEND)
                            .COUNT = SDR.GetDecimal(FCOUNT)
                            .SUMMAAM = SDR.GetDecimal(FSUMMAAM)
                            .SUMMA = SDR.GetDecimal(FSUMMA)
                            .AVPRICE = SDR.GetDecimal(FAVPRICE)
                            .PAYER = SDR.GetString(FPAYER)
                            .PASS = SDR.GetString(FPASS)
                            .NDOC = SDR.GetString(FNDOC)
                            .DOCDATE = SDR.GetDateTime(FDOCDATE)
                            .MODULEID = SDR.GetString(FMODULEID)
                            .MODULENUM = SDR.GetString(FMODULENUM)
                            .AMCET = SDR.GetString(FAMCET)
                            .PROJECT = SDR.GetInt32(FPROJECT)
                            .RowOrder = SDR.GetString(FROWORDER)
                            .Promotion=SDR.GetDouble(FLPromotion)
                            .Level1=SDR.GetDouble(FLevel1)
                            .Level2=SDR.GetDouble(FLevel2)
                            .Level3=SDR.GetDouble(FLevel3)
                            .Level4=SDR.GetDouble(FLevel4)
                            ' TS takes the array from SqlBytes.Buffer directly, so its length
                            ' follows the stored value rather than being fixed.
                            .TS = SDR.GetSqlBytes(FTS).Buffer
                        End With
                        LoadMCValList.Add(R)
                        ' Dictionary.Add throws on a repeated fNUM. ORDER BY fNUM keeps the list
                        ' in number order.
                        LoadMCValByNum.Add(R.NUM, R)
                    Loop
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Returns the cached row objects, not clones, so any change a caller makes to them is seen
        ''' by later callers until the next Reload. SKLAD is matched by plain string equality.
        ''' </summary>
        Public Function GetList(SKLAD As String) As List(Of LoadMCValRow)
            ReloadIfNecessary()
            Return (From row In LoadMCValList Where row.SKLAD = SKLAD).ToList
        End Function

        ''' <summary>
        ''' Gives Nothing for an unknown number. Otherwise it returns a copy from the row's Clone,
        ''' not the cached object.
        ''' </summary>
        Private Function InnerGetLoadMCValByNum(num As Integer) As LoadMCValRow
            If LoadMCValByNum.ContainsKey(num) Then
                Return LoadMCValByNum(num).Clone
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Passing False skips ReloadIfNecessary and reads whatever Reload last loaded.
        ''' </summary>
        Public Function GetLoadMCValByNum(num As Integer, Optional checkRelevance As Boolean = True) As LoadMCValRow

            If checkRelevance Then ReloadIfNecessary()
            Return InnerGetLoadMCValByNum(num)
        End Function

        ''' <summary>
        ''' The read-only wrapper stops callers from adding or removing items. It wraps a new list
        ''' holding the same cached row objects, so their properties can still be changed.
        ''' </summary>
        Public Function GetLoadMCValList(Optional checkRelevance As Boolean = True) As ObjectModel.ReadOnlyCollection(Of LoadMCValRow)

            If checkRelevance Then ReloadIfNecessary()
            Return New ObjectModel.ReadOnlyCollection(Of LoadMCValRow)((From row In LoadMCValList).ToList)
        End Function

    End Class

End Namespace
