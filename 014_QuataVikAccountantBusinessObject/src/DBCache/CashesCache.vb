' Caches the CASHES table: each row's currency, account, default flag, next in/out numbers and ECR
' settings. Reload fills a list ordered with default rows first and then by code, plus a
' dictionary keyed by the code with trailing spaces removed. Both lookups call ReloadIfNecessary
' first. They hand out the result of each row's Clone rather than the cached instance.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Linq
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Core.DBCache

Namespace DBCache

    Public Class CashesCache
        Inherits DBCache(Of BusinessObjectsServer)

        Private CashesList As New List(Of CashesRow)
        Private CashesByCode As New Dictionary(Of String, CashesRow)

        Friend Sub New(BOS As BusinessObjectsServer)
            MyBase.New(BOS)
            CacheId = 10
        End Sub

        Protected Overrides Sub Reload()

            CashesList.Clear()
            CashesByCode.Clear()

            Using cmd As New SqlClient.SqlCommand
                cmd.Connection = BOS.Connection
                cmd.CommandText =
                    " SELECT   " &
                        " fCODE, fCAPTION, fCURR, fACC, fDEFAULT, fNEXTNUMIN, fNEXTNUMOUT " &
                            " , fECRCRN, fECRIP, fECRPORT, fECRPASSWORD, fECRDEPWITHVAT, fECRDEPWITHOUTVAT, fECRPRINTMODE" &
                            ", fTS " &
                    " FROM CASHES " &
                    " ORDER BY fDEFAULT DESC, fCODE ASC "
                Using dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    Dim colCODE As Integer = dr.GetOrdinal("fCODE")
                    Dim colCAPTION As Integer = dr.GetOrdinal("fCAPTION")
                    Dim colCURR As Integer = dr.GetOrdinal("fCURR")
                    Dim colACC As Integer = dr.GetOrdinal("fACC")
                    Dim colDEFAULT As Integer = dr.GetOrdinal("fDEFAULT")
                    Dim colNEXTNUMIN As Integer = dr.GetOrdinal("fNEXTNUMIN")
                    Dim colNEXTNUMOUT As Integer = dr.GetOrdinal("fNEXTNUMOUT")
                    Dim colECRCRN As Integer = dr.GetOrdinal("fECRCRN")
                    Dim colECRIP As Integer = dr.GetOrdinal("fECRIP")
                    Dim colECRPORT As Integer = dr.GetOrdinal("fECRPORT")
                    Dim colECRPASSWORD As Integer = dr.GetOrdinal("fECRPASSWORD")
                    Dim colECRDEPWITHVAT As Integer = dr.GetOrdinal("fECRDEPWITHVAT")
                    Dim colECRDEPWITHOUTVAT As Integer = dr.GetOrdinal("fECRDEPWITHOUTVAT")
                    Dim colECRPRINTMODE As Integer = dr.GetOrdinal("fECRPRINTMODE")
                    Dim colTS As Integer = dr.GetOrdinal("fTS")

                    Do While dr.Read()
                        Dim Cashesow As New CashesRow
                        With Cashesow
                            .Code = dr.GetString(colCODE)
                            .Caption = dr.GetString(colCAPTION)
                            .Curr = dr.GetString(colCURR)
                            .SyntAcc = dr.GetString(colACC)
                            .IsDefault = dr.GetBoolean(colDEFAULT)
                            .NextNumIn = dr.GetString(colNEXTNUMIN)
                            .NextNumOut = dr.GetString(colNEXTNUMOUT)
                            .ECRCrn = dr.GetString(colECRCRN)
                            .ECRIP = dr.GetString(colECRIP)
                            .ECRPort = dr.GetString(colECRPORT)
                            .ECRPassword = dr.GetString(colECRPASSWORD)
                            .ECRDepWithVAT = dr.GetString(colECRDEPWITHVAT)
                            .ECRDepWithOutVAT = dr.GetString(colECRDEPWITHOUTVAT)
                            .ECRPrintMode = dr.GetString(colECRPRINTMODE)

                            ' GetBytes writes into the row's existing TS array, so that array must
                            ' already hold at least 8 bytes when the row is constructed.
                            dr.GetBytes(colTS, 0, .TS, 0, 8)
                        End With

                        CashesList.Add(Cashesow)
                        ' The key is TrimEnd'ed, matching the TrimEnd in GetCashByCode. Two codes
                        ' that differ only by trailing spaces would make Add throw.
                        CashesByCode.Add(Cashesow.Code.TrimEnd(), Cashesow)
                    Loop
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' A blank or whitespace CurrCode returns every row. Otherwise rows are kept when their
        ''' currency equals CurrCode after trailing spaces are removed from both, and list order is
        ''' preserved.
        ''' </summary>
        Public Function GetList(Optional CurrCode As String = "") As List(Of CashesRow)
            ReloadIfNecessary()
            Dim OutList As New List(Of CashesRow)
            For Each Cashesow As CashesRow In CashesList
                If String.IsNullOrWhiteSpace(CurrCode) _
                        OrElse Cashesow.Curr.TrimEnd() = CurrCode.TrimEnd() Then
                    OutList.Add(Cashesow.Clone)
                End If
            Next
            Return OutList
        End Function

        ''' <summary>
        ''' TrimEnd throws on a Nothing code. An unknown code returns Nothing.
        ''' </summary>
        Public Function GetCashByCode(Code As String) As CashesRow
            ReloadIfNecessary()
            Code = Code.TrimEnd()
            If CashesByCode.ContainsKey(Code) Then
                Return CashesByCode(Code).Clone
            Else
                Return Nothing
            End If
        End Function

    End Class
End Namespace
