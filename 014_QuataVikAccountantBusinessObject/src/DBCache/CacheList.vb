' Keeps in-memory copies of two directory tables, quantity units and storages, each in its own
' cache class built on the shared DBCache base. Each class's Reload empties its list and its code
' dictionary, then refills both from one SQL query run on the server object's connection. Public
' getters call ReloadIfNecessary before reading the collections, and some let the caller skip that
' call. Getters return Clone results of the stored rows, and code lookups pass the argument
' through LeftAlign(3) before matching a dictionary key.
Imports QuataVik.Core
Imports QuataVik.Core.DBCache
Imports QuataVik.Accountant.BusinessObjects.Directories

Namespace DBCache

    Public Class QntUnitsCache
        Inherits DBCache(Of BusinessObjectsServer)

        ''' <summary>
        ''' Both collections hold the same row objects: the list keeps the query's fCODE order, and
        ''' the dictionary is keyed by the fCODE string exactly as it was read.
        ''' </summary>
        Private QntUnitsList As List(Of QntUnitsRow)
        Private QntUnitsByCode As Dictionary(Of String, QntUnitsRow)

        Friend Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            CacheId = 13
            QntUnitsList = New List(Of QntUnitsRow)
            QntUnitsByCode = New Dictionary(Of String, QntUnitsRow)
        End Sub

        Protected Overrides Sub Reload()
            ' Clearing both collections first means a reload never mixes rows from an earlier load
            ' with new ones.
            QntUnitsList.Clear()
            QntUnitsByCode.Clear()
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = BOS.Connection
                cmd.CommandText = _
                " SELECT   fCODE, fCAPTION, fBRIEF, fFRACTION, fUNITID, fTS " & _
                " FROM QNTUNIT " & _
                " ORDER BY fCODE "
                Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                    ' Ordinals are resolved once before the loop, so each row is then read by
                    ' column index.
                    Dim fCODE As Integer = dr.GetOrdinal("fCODE")
                    Dim fCAPTION As Integer = dr.GetOrdinal("fCAPTION")
                    Dim fBRIEF As Integer = dr.GetOrdinal("fBRIEF")
                    Dim fFRACTION As Integer = dr.GetOrdinal("fFRACTION")
                    Dim fUNITID As Integer = dr.GetOrdinal("fUNITID")
                    Dim fTS As Integer = dr.GetOrdinal("fTS")
                    While dr.Read

                        Dim c As New QntUnitsRow
                        With c
                            ' SqlDataReader.GetString, GetBoolean and GetInt16 throw on a database
                            ' null, so these columns must be non-null, and GetInt16 also needs
                            ' fUNITID to be stored as a 16-bit integer.
                            .Code = dr.GetString(fCODE)
                            .Caption = dr.GetString(fCAPTION)
                            .Brief = dr.GetString(fBRIEF)
                            .Fraction = dr.GetBoolean(fFRACTION)
                            .UnitID = dr.GetInt16(fUNITID)
                            ' Copies 8 bytes of fTS into the row's TS array, which must already
                            ' exist and have room for 8 bytes.
                            dr.GetBytes(fTS, 0, .TS, 0, 8)
                        End With
                        QntUnitsList.Add(c)
                        ' Dictionary.Add throws on a duplicate fCODE, and the reload then stops
                        ' with only the rows read so far.
                        QntUnitsByCode.Add(c.Code, c)
                    End While
                End Using
            End Using
        End Sub


        Public Function GetList(Optional ByVal checkRelevance As Boolean = True) As List(Of QntUnitsRow)
            ' With False, the method reads whatever the last Reload left, without the relevance
            ' check.
            If checkRelevance Then
                ReloadIfNecessary()
            End If
            Dim list As New List(Of QntUnitsRow)
            For Each item As QntUnitsRow In QntUnitsList
                list.Add(item.Clone)
            Next
            Return list
        End Function

        Public Function GetQntUnitByCode(ByVal code As String, Optional ByVal checkRelevance As Boolean = True) As QntUnitsRow
            If checkRelevance Then
                ReloadIfNecessary()
            End If
            ' Returns Nothing when no key equals LeftAlign(3) of the argument. Otherwise it
            ' returns a clone of the matching row.
            If QntUnitsByCode.ContainsKey(code.LeftAlign(3)) Then
                Return QntUnitsByCode(code.LeftAlign(3)).Clone
            Else
                Return Nothing
            End If
        End Function


        ''' <summary>
        ''' Always checks relevance, and maps each code to its fBRIEF text. A duplicate code cannot
        ''' occur here, because Reload would already have failed on it.
        ''' </summary>
        Public Function GetCodeBriefDictionary() As Dictionary(Of String, String)
            ReloadIfNecessary()
            Dim D As New Dictionary(Of String, String)
            For Each item As QntUnitsRow In QntUnitsList
                D.Add(item.Code, item.Brief)
            Next
            Return D
        End Function

        ''' <summary>
        ''' Works the same way as GetCodeBriefDictionary, but its values are the fCAPTION texts.
        ''' </summary>
        Public Function GetCodeCaptionDictionary() As Dictionary(Of String, String)
            ReloadIfNecessary()
            Dim D As New Dictionary(Of String, String)
            For Each item As QntUnitsRow In QntUnitsList
                D.Add(item.Code, item.Caption)
            Next
            Return D
        End Function

    End Class

    Public Class StoragesCache
        Inherits DBCache(Of BusinessObjectsServer)

        Private StoragesList As List(Of StoragesRow)
        Private StoragesByCode As Dictionary(Of String, StoragesRow)

        Friend Sub New(ByVal bos As BusinessObjectsServer)
            MyBase.New(bos)
            CacheId = 12
            StoragesList = New List(Of StoragesRow)
            StoragesByCode = New Dictionary(Of String, StoragesRow)
        End Sub

        Protected Overrides Sub Reload()
            StoragesList.Clear()
            StoragesByCode.Clear()
            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = BOS.Connection
                cmd.CommandText = _
                " SELECT   fCODE, fCAPTION, fRESPONS, fADDRESS, fDEFAULT, fTS " & _
                " FROM STORAGE " & _
                " ORDER BY fDEFAULT DESC, fCODE ASC "
                ' ORDER BY fDEFAULT DESC puts rows flagged as default ahead of the rest, each
                ' group ordered by code, so GetList returns default storages first.
                Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                    Dim fCODE As Integer = dr.GetOrdinal("fCODE")
                    Dim fCAPTION As Integer = dr.GetOrdinal("fCAPTION")
                    Dim fRESPONS As Integer = dr.GetOrdinal("fRESPONS")
                    Dim fADDRESS As Integer = dr.GetOrdinal("fADDRESS")
                    Dim fDEFAULT As Integer = dr.GetOrdinal("fDEFAULT")
                    Dim fTS As Integer = dr.GetOrdinal("fTS")
                    While dr.Read
                        Dim st As New StoragesRow
                        With st
                            .Code = dr.GetString(fCODE)
                            .Caption = dr.GetString(fCAPTION)
                            .Response = dr.GetString(fRESPONS)
                            .Address = dr.GetString(fADDRESS)
                            .IsDefault = dr.GetBoolean(fDEFAULT)
                            ' Needs a preallocated 8-byte TS buffer on the row, the same as the
                            ' unit cache.
                            dr.GetBytes(fTS, 0, .TS, 0, 8)
                        End With
                        StoragesList.Add(st)
                        StoragesByCode.Add(st.Code, st)
                    End While
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Unlike the unit cache, this GetList offers no way to skip the relevance check.
        ''' </summary>
        Public Function GetList() As List(Of StoragesRow)
            ReloadIfNecessary()
            Dim list As New List(Of StoragesRow)
            For Each item As StoragesRow In StoragesList
                list.Add(item.Clone)
            Next
            Return list
        End Function

        Public Function GetStorageByCode(ByVal code As String, Optional ByVal checkRelevance As Boolean = True) As StoragesRow
            If checkRelevance Then
                ReloadIfNecessary()
            End If
            ' Matching works as in the unit cache: LeftAlign(3) of the argument must equal a
            ' stored fCODE, otherwise the result is Nothing.
            If StoragesByCode.ContainsKey(code.LeftAlign(3)) Then
                Return StoragesByCode(code.LeftAlign(3)).Clone
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns a new dictionary of clones keyed by code, so changes to it do not touch the
        ''' cache's own index.
        ''' </summary>
        Public Function GetDictionary() As Dictionary(Of String, StoragesRow)
            ReloadIfNecessary()
            Dim d As New Dictionary(Of String, StoragesRow)
            For Each item In StoragesList
                d.Add(item.Code, item.clone)
            Next
            Return d
        End Function

    End Class

End Namespace
