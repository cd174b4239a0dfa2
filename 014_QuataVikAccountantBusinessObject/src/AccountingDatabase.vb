' Represents one accounting database listed in the master database, together with a table of which
' users may use each of its subsystems. Both constructors open a master connection and load every
' row of USERS into UsersAccess with all flags cleared. The constructor that takes a name first
' reads that database's record, then fills each user's six subsystem flags through the connection
' manager. GrantAccessForCurrentUser and Clone both work on that loaded list, so it must be filled
' before they are called.
Imports System.Data.SqlClient
Imports QuataVik.Core
Imports QuataVik.Core.ConnectionManagment

Public Class AccountingDatabase
    Inherits AccountantPersistableObject

    ''' <summary>
    ''' One user's access flags for this database; the six subsystem flags are the ones SelectAll
    ''' reads and writes, and B2B is left out of it.
    ''' </summary>
    Public Class UserAccessRow
        Public Property UserID() As Short = 0
        Public Property User() As String = ""
        Public Property UserDescription() As String = ""

        Public Sub New()

        End Sub

        Public Property Accounting() As Boolean = False
        Public Property Materials() As Boolean = False
        Public Property ShortLifeItems() As Boolean = False
        Public Property Salary() As Boolean = False
        Public Property FixedAssets() As Boolean = False
        Public Property Bank() As Boolean = False
        Public Property B2B() As Boolean = False

        ''' <summary>
        ''' Tri-state summary: True when all six flags are set, False when none are, Nothing when
        ''' they are mixed. For example, Accounting True with the other five False gives Nothing.
        ''' Setting Nothing changes no flag.
        ''' </summary>
        Public Property SelectAll() As Boolean?
            Get
                If Accounting AndAlso Materials AndAlso ShortLifeItems AndAlso Salary AndAlso FixedAssets AndAlso Bank Then
                    Return True
                ElseIf Not Accounting AndAlso Not Materials AndAlso Not ShortLifeItems AndAlso Not Salary AndAlso Not FixedAssets AndAlso Not Bank Then
                    Return False
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Boolean?)
                If value.HasValue Then
                    Accounting = value.Value
                    Materials = value.Value
                    ShortLifeItems = value.Value
                    Salary = value.Value
                    FixedAssets = value.Value
                    Bank = value.Value
                End If
            End Set
        End Property
    End Class

    Public Property ServerName() As String = ""

    Public Property Name() As String = ""

    Public Property Caption() As String = ""

    Private mUsersAccess As New List(Of UserAccessRow)
    Public ReadOnly Property UsersAccess() As List(Of UserAccessRow)
        Get
            Return mUsersAccess
        End Get
    End Property

    ''' <summary>
    ''' Gives a new, unsaved database with every user listed and every flag False.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer)
        MyBase.New(BOS)

        Using cn As SqlConnection = BOS.ConnectionManager.CreateSQLMasterDBConnection
            FillUsersList(cn)
        End Using
    End Sub
    Public Sub New(ByVal BOS As BusinessObjectsServer, ByVal DBName As String)
        MyBase.New(BOS)

        Using cn As SqlConnection = BOS.ConnectionManager.CreateSQLMasterDBConnection
            Using cmd As New SqlCommand
                cmd.Connection = cn
                ' A NULL server name falls back to the master server; the result is trimmed and
                ' uppercased, so " srv1 " becomes "SRV1".
                cmd.CommandText = "SELECT fDBNAME, fCAPTION, UPPER(LTRIM(RTRIM(IsNull(fSERVERNAME, @DefaultServerName)))) AS fSERVERNAME, fTS FROM DATABASES WHERE fDBNAME = @Name"
                With cmd.Parameters
                    .Add("@DefaultServerName", SqlDbType.NVarChar, 32).Value = BOS.MasterSQLServer
                    .Add("@Name", SqlDbType.NVarChar, 20).Value = DBName
                End With
                Using sdr As SqlDataReader = cmd.ExecuteReader
                    With sdr
                        If .Read Then
                            Name = .GetString(.GetOrdinal("fDBNAME"))
                            Caption = .GetString(.GetOrdinal("fCAPTION"))
                            ServerName = .GetString(.GetOrdinal("fSERVERNAME"))
                            ' Copies 8 bytes of fTS into the inherited TS buffer, which must
                            ' already hold at least 8 bytes or GetBytes throws.
                            .GetBytes(.GetOrdinal("fTS"), 0, TS, 0, 8)
                            StoredInDb = True
                        Else
                            ' An unknown name throws before the user list is loaded.
                            Throw New ASException
                        End If
                    End With
                End Using
            End Using
            ' Starts again from an empty list so FillUsersList does not add to earlier rows.
            mUsersAccess = New List(Of UserAccessRow)
            FillUsersList(cn)

            ' Обновляем права доступа пользователя на дату модели
            With BOS.ConnectionManager
                ' Each CanAccessDB call reuses cn, which is still open because it is inside the
                ' outer Using block; order matters, since the list must be filled first.
                For Each UAR As UserAccessRow In mUsersAccess
                    UAR.Accounting = .CanAccessDB(UAR.UserID, DBName, Common.SubSystemTypes.AccountantSS, cn)          ' обязательно аккаунтинг
                    UAR.Materials = .CanAccessDB(UAR.UserID, DBName, Common.SubSystemTypes.MaterialsSS, cn)            ' материалы (фактура)
                    UAR.ShortLifeItems = .CanAccessDB(UAR.UserID, DBName, Common.SubSystemTypes.ShortLifeItemsSS, cn)  ' краткосрочка
                    UAR.Salary = .CanAccessDB(UAR.UserID, DBName, Common.SubSystemTypes.SalarySS, cn)                  ' зарплата
                    UAR.FixedAssets = .CanAccessDB(UAR.UserID, DBName, Common.SubSystemTypes.FixedAssetsSS, cn)        ' основные средства
                    UAR.Bank = .CanAccessDB(UAR.UserID, DBName, Common.SubSystemTypes.BankSS, cn)        ' банк
                Next
            End With
        End Using
    End Sub
    ''' <summary>
    ''' Adds one row per USERS record to the current list without clearing it. fUSERID must be
    ''' readable as a 16-bit integer or GetInt16 throws.
    ''' </summary>
    Private Sub FillUsersList(SQLMasterConnection As SqlConnection)
        Using cmd As New SqlCommand
            cmd.Connection = SQLMasterConnection
            cmd.CommandText = "SELECT fUSERID, fNAME, fCAPTION FROM USERS"
            Using sdr As SqlDataReader = cmd.ExecuteReader
                With sdr
                    Dim OUserID As Integer = .GetOrdinal("fUSERID")
                    Dim OUSERNAME As Integer = .GetOrdinal("fNAME")
                    Dim ONAME As Integer = .GetOrdinal("fCAPTION")
                    While .Read
                        Dim UAR As New UserAccessRow With {
                            .UserID = sdr.GetInt16(OUserID),
                            .User = sdr.GetString(OUSERNAME),
                            .UserDescription = sdr.GetString(ONAME),
                            .SelectAll = False
                        }
                        mUsersAccess.Add(UAR)
                    End While
                End With
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Sets all six flags for the first row whose UserID equals the session user; if no row
    ''' matches, nothing changes.
    ''' </summary>
    Public Sub GrantAccessForCurrentUser()

        For Each UAR As UserAccessRow In mUsersAccess
            If UAR.UserID = BOS.UserId Then
                UAR.SelectAll = True
                Exit For
            End If
        Next
    End Sub

    Public Function Clone() As AccountingDatabase
        ' The one-argument constructor queries USERS again; that list is cleared below and
        ' replaced with copies.
        Dim Res As New AccountingDatabase(BOS)
        With Res
            .ServerName = Me.ServerName
            .Name = Me.Name
            .Caption = Me.Caption
            .UsersAccess.Clear()
            For Each UAR As UserAccessRow In Me.UsersAccess
                ' New row objects, so editing flags on the clone does not change this instance's
                ' rows.
                Dim newUAR As New UserAccessRow
                With newUAR
                    .UserID = UAR.UserID
                    .User = UAR.User
                    .UserDescription = UAR.UserDescription
                    .Accounting = UAR.Accounting
                    .Materials = UAR.Materials
                    .ShortLifeItems = UAR.ShortLifeItems
                    .Salary = UAR.Salary
                    .FixedAssets = UAR.FixedAssets
                    .Bank = UAR.Bank
                End With
                .UsersAccess.Add(newUAR)
            Next
        End With
        Return Res
    End Function
End Class
