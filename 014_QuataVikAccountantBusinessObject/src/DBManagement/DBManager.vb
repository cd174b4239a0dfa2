' Creates, registers, converts and upgrades SQL Server databases through the BusinessObjectsServer
' passed to the constructor, which every method uses for connections, data providers and
' transactions. The creation methods open a connection to the named database and hand it to
' DBCreater. Conversion of an older-format source database runs a BKDBConverter on a separate
' server object and relays its progress through ConvertProgress. TryUpgrade reads the stored
' version and walks it forward through ConvertSQL's chain of per-version steps. Only if the chain
' ends at DBVersion does it then rebuild stored procedures, views, compiled scripts and templates.
Imports System.Data.SqlClient
Imports QuataVik.Accountant.Directories
Imports QuataVik.Core
Imports QuataVik.Core.ConnectionManagment
Imports QuataVik.Core.DBManagement
Imports QuataVik.Core.ScriptManagment
Imports QuataVik.Core.CommonConstants
Imports QuataVik.Accountant.Resources
Imports System.Text
Imports System.IO
Imports Microsoft.Win32
Imports QuataVik.Accountant.BusinessObjects.ConvertorNew
Imports QuataVik.Accountant.BusinessObjects.Reports
Imports QuataVik.Accountant.BusinessObjects.DBManagement.ImportExport
Imports System.ServiceModel
Imports Ciloci.Flee.CalcEngine
Imports QuataVik.Accountant.BusinessObjects.Common
Imports QuataVik.Accountant.BusinessObjects.Leasing
Imports QuataVik.Accountant.BusinessObjects.Directories
Imports QuataVik.Accountant.BusinessObjects.Events

Namespace DBManagement
Partial Public Class DBManager

    Inherits DBManagerBase

#Region "Public Constants"
    ''' <summary>
    ''' Schema version this build targets. TryUpgrade refuses any database stored with a higher
    ''' number, and ConvertSQL's final branch sets the version to this value. A new upgrade step
    ''' therefore needs a branch in ConvertSQL as well as a change here.
    ''' </summary>
    Public Const DBVersion As Integer = 7016
    Public Const LastDataBaseVersionForConverted As Integer = 25
#End Region

#Region "Private Members"
    ''' <summary>
    ''' Raised with a message and a tag. It relays each converter message, and after a failed
    ''' conversion it carries the converter's FileName with an empty tag.
    ''' </summary>
    Public Event ConvertProgress As ConvertProgressEventHandler
    Private mBOS As BusinessObjectsServer
    Private mIsPSDatabase As Boolean = False
    ''' <summary>
    ''' Declared WithEvents so that xBKDBConverter_ConvertProgress receives its events. It is
    ''' assigned only inside ConvertBookKeeperDB and reset to Nothing in that method's Finally
    ''' block.
    ''' </summary>
    Private WithEvents xBKDBConverter As BKDBConverter

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' The base class gets the same server object; mBOS keeps the typed reference used below for
    ''' the connection manager, data providers and transaction calls.
    ''' </summary>
    Public Sub New(ByVal BOS As BusinessObjectsServer)
        MyBase.New(BOS)
        mBOS = BOS
    End Sub


    ''' <summary>
    ''' Returns DBVersion, so callers compare against the same number that TryUpgrade checks.
    ''' </summary>
    Public Overrides Function SupportedDBVersion() As Integer
        Return DBVersion
    End Function


    ''' <summary>
    ''' The base creates the database first, with an empty server name. A connection to it on
    ''' MasterSQLServer is then handed to DBCreater to build its contents, and the Using closes that
    ''' connection even if Create throws.
    ''' </summary>
    Public Sub CreateDB(ByVal DBName As String)
        MyBase.CreateDatabase(DBName, "")
        Using xConn As SqlConnection = mBOS.ConnectionManager.CreateConnection(DBName, mBOS.MasterSQLServer, False)
            Dim xDBCreater As New DBCreater(xConn)
            xDBCreater.Create()
        End Using
    End Sub

    ''' <summary>
    ''' Creates the database only; unlike CreateDB, it builds no objects inside it.
    ''' </summary>
    Public Sub CreateEmptyDB(ByVal DBName As String, ByVal ServerName As String)
        MyBase.CreateDatabase(DBName, ServerName)
    End Sub

    ''' <summary>
    ''' Blank or whitespace arguments fall back to the connection manager's current database and to
    ''' mBOS.SqlServer. Called with no arguments, it therefore rebuilds procedures in the database
    ''' already in use.
    ''' </summary>
    Public Sub CreateStoredProcedures(Optional ByVal DBName As String = "", Optional ByVal ServerName As String = "")
        If String.IsNullOrWhiteSpace(DBName) Then
            DBName = mBOS.ConnectionManager.DbName
        End If
        If String.IsNullOrWhiteSpace(ServerName) Then
            ServerName = mBOS.SqlServer
        End If
        Using xConn As SqlConnection = mBOS.ConnectionManager.CreateConnection(DBName:=DBName, ServerName:=ServerName)
            Dim xDBCreater As New DBCreater(xConn)
            xDBCreater.CreateStoredProcedures()
        End Using
    End Sub

    ''' <summary>
    ''' Same fallback rules as CreateStoredProcedures, but DBCreater builds views instead.
    ''' </summary>
    Public Sub CreateViews(Optional ByVal DBName As String = "", Optional ByVal ServerName As String = "")
        If String.IsNullOrWhiteSpace(DBName) Then
            DBName = mBOS.ConnectionManager.DbName
        End If
        If String.IsNullOrWhiteSpace(ServerName) Then
            ServerName = mBOS.SqlServer
        End If
        Using xConn As SqlConnection = mBOS.ConnectionManager.CreateConnection(DBName:=DBName, ServerName:=ServerName)
            Dim xDBCreater As New DBCreater(xConn)
            xDBCreater.CreateViews()
        End Using
    End Sub

    ''' <summary>
    ''' Creates AccMaster60 and converts it through MasterDBConverter on the master connection. With
    ''' AddAdminUser set, it counts the USERS rows named ADMIN and inserts one only when the count
    ''' is zero, so running it again adds no duplicate. The insert is passed xConn, so it uses the
    ''' same connection.
    ''' </summary>
    Public Sub BookKeeperConvertAccMasterDB(ByVal AddAdminUser As Boolean)
        MyBase.CreateDatabase("AccMaster60", "")
        Using xConn As SqlConnection = mBOS.ConnectionManager.CreateSQLMasterDBConnection()
            Dim xDBCreater As New MasterDBConverter(xConn)
            xDBCreater.ConvertBookKeeper()
            If AddAdminUser Then
                Using xCmd As SqlCommand = xConn.CreateCommand
                    xCmd.CommandText = " SELECT count(*) FROM USERS WHERE fNAME = @User "
                    xCmd.Parameters.Add("@User", SqlDbType.NVarChar, CommonConstants.LenMaxUsrName).Value = "ADMIN"
                    Dim xCount As Integer = xCmd.ExecuteScalar
                    If xCount = 0 Then
                        mBOS.Data.GetUsersDataProvider.Add("ADMIN", QuataVik.Core.Resources.SystemAdministrator, "", True, True, xConn)
                    End If
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Lists every row of DATABASES in BKMaster60 as name and caption; an empty table gives an
    ''' empty list. GetString throws if either column holds NULL.
    ''' </summary>
    Public Function GetBookKeeperDatabases() As List(Of AvailableDatabase)
        Dim xDataBases As New List(Of AvailableDatabase)
        Using xConn As SqlConnection = mBOS.ConnectionManager.CreateConnection("BKMaster60", mBOS.MasterSQLServer, False)
            Using xCmd As New SqlCommand
                xCmd.Connection = xConn
                xCmd.CommandText = "SELECT fDBNAME, fCAPTION FROM DATABASES "
                Using xReader As SqlDataReader = xCmd.ExecuteReader
                    While xReader.Read
                        Dim x As New AvailableDatabase
                        x.Name = xReader.GetString(0)
                        x.Caption = xReader.GetString(1)
                        xDataBases.Add(x)
                    End While
                End Using
            End Using
        End Using
        Return xDataBases
    End Function

    ''' <summary>
    ''' A source version below 601 is rejected before anything is created. The destination is
    ''' created next. A fresh BusinessObjectsServer pointed at the destination, in ConvertMode, runs
    ''' the conversion, so mBOS's own database setting is not changed. The source is switched to
    ''' single-user for the conversion and set back to multi-user on both the success and the
    ''' failure path.
    ''' </summary>
    Public Sub ConvertBookKeeperDB(ByVal SourceDBName As String, ByVal DestinationDBName As String, ByVal Caption As String)
        Dim xDBVersion As Integer = mBOS.CSBase.GetDBVersionByDBName(mBOS.MasterSQLServer, SourceDBName)
        If xDBVersion < 601 Then
            Throw New ASException(Resources.Resources.BKDBVersionInconsistencyForConverted)
        End If
        MyBase.CreateDatabase(DestinationDBName, "")
        Dim xBOS As New BusinessObjectsServer(mBOS.ConnectionManager.SQLServer)
        With xBOS
            .ConnectionManager.DbName = DestinationDBName
            .ConvertMode = True
            Try
                xBKDBConverter = New BKDBConverter(xBOS)
                xBKDBConverter.Set_SINGLE_USER(SourceDBName)
                xBKDBConverter.Convert(SourceDBName, DestinationDBName, Caption, xDBVersion)
                xBKDBConverter.Set_MULTI_USER(SourceDBName)
            Catch ex As Exception
                If xBKDBConverter IsNot Nothing Then
                    xBKDBConverter.Set_MULTI_USER(SourceDBName)
                End If
                .ListenException(ex, "DBManagement.CriticalError")
                If xBKDBConverter IsNot Nothing Then
                    RaiseEvent ConvertProgress(xBKDBConverter.FileName, "")
                End If
                Throw New ASException(" Message    --- " & ex.Message & vbCrLf _
                               & " HelpLink   --- " & ex.HelpLink & vbCrLf _
                               & " Source     --- " & ex.Source & vbCrLf _
                               & " StackTrace --- " & ex.StackTrace & vbCrLf _
                               & " TargetSite --- " & ex.TargetSite.ToString)
            Finally
                ' The converter's log is closed here, once the catch above has written to it.
                If xBKDBConverter IsNot Nothing Then xBKDBConverter.SW.Dispose()
                ' Runs whatever the outcome: the converter is dropped, ConvertMode is cleared and
                ' the temporary server logs out.
                xBKDBConverter = Nothing
                .ConvertMode = False
                .ConnectionManager.Logout()
            End Try
        End With
    End Sub


    ''' <summary>
    ''' Every converter message is passed on to DBManager's listeners. Messages with a blank tag
    ''' also go back to the converter's MessageListener. For example, ("Copying", "") reaches both,
    ''' while ("Copying", "Step") is only relayed.
    ''' </summary>
    Private Sub xBKDBConverter_ConvertProgress(ByVal msg As String, ByVal tag As String) Handles xBKDBConverter.ConvertProgress
        RaiseEvent ConvertProgress(msg, tag)
        If String.IsNullOrWhiteSpace(tag) Then
            xBKDBConverter.MessageListener(msg, tag)
        End If
    End Sub

    Public Function GetOldDatabaseSize(ByVal DBName As String) As String
        Dim res As String = ""
        Using xConn As SqlConnection = mBOS.ConnectionManager.CreateConnection(DBName, mBOS.MasterSQLServer, False)
            Using xCmd As New SqlCommand
                xCmd.Connection = xConn
                xCmd.CommandType = CommandType.StoredProcedure
                xCmd.CommandText = DBName & ".dbo.asp_databaseSystemInfo"
                With xCmd
                    .Parameters.Add("@databaseName", SqlDbType.VarChar, 20).Direction = ParameterDirection.Output
                    .Parameters.Add("@databaseSize", SqlDbType.VarChar, 18).Direction = ParameterDirection.Output
                    .Parameters.Add("@unallocatedSpace", SqlDbType.VarChar, 18).Direction = ParameterDirection.Output
                    .Parameters.Add("@serverName", SqlDbType.VarChar, 50).Direction = ParameterDirection.Output
                    .Parameters.Add("@DBFullPath", SqlDbType.VarChar, 260).Direction = ParameterDirection.Output
                    .ExecuteNonQuery()
                    res = .Parameters("@databaseSize").Value
                End With
            End Using
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Checks whether the name is already registered in DATABASES on the master connection. Only if
    ''' it is absent does it register the name and grant ADMIN access. CreateNewDB runs in both
    ''' cases: for a registered name "A" the count is 1, the transaction is skipped, and
    ''' CreateNewDB("A", "ADMIN", "") still executes.
    ''' </summary>
    Public Overrides Sub AddDatabase(DBName As String, Caption As String)
        Dim DPS As DatabasesDataProvider = mBOS.Data.GetDatabasesDataProvider(mBOS.MasterSQLServer, False)
        Dim UDS As UsersDataProvider = mBOS.Data.GetUsersDataProvider
        Dim xAlreadyExist As Boolean
        Using xConn As SqlConnection = mBOS.ConnectionManager.CreateSQLMasterDBConnection
            Using xCmd As New SqlCommand
                xCmd.Connection = xConn
                xCmd.CommandText = "SELECT count(*) FROM DATABASES WHERE fDBNAME = @DBName "
                xCmd.Parameters.Add("@DBName", SqlDbType.NVarChar, 20).Value = DBName
                xAlreadyExist = CInt(xCmd.ExecuteScalar) <> 0
            End Using
            If Not xAlreadyExist Then
                ' ADMIN's id is looked up on the same connection before the transaction opens,
                ' because each AddUserDB grant needs it.
                Dim xUserID As Short = UDS.GetUserIDbyName("ADMIN", xConn)
                Try
                    ' The registration and ADMIN's access to all six modules are written in one
                    ' transaction, so a failure leaves neither. The exception is rethrown after the
                    ' rollback, so CreateNewDB does not run.
                    mBOS.BeginTrans(xConn)
                    DPS.Add(DBName, Caption, xConn)
                    DPS.AddUserDB(xUserID, DBName, Common.SubSystemTypes.AccountantSS, True, xConn)
                    DPS.AddUserDB(xUserID, DBName, Common.SubSystemTypes.MaterialsSS, True, xConn)
                    DPS.AddUserDB(xUserID, DBName, Common.SubSystemTypes.SalarySS, True, xConn)
                    DPS.AddUserDB(xUserID, DBName, Common.SubSystemTypes.BankSS, True, xConn)
                    DPS.AddUserDB(xUserID, DBName, Common.SubSystemTypes.ShortLifeItemsSS, True, xConn)
                    DPS.AddUserDB(xUserID, DBName, Common.SubSystemTypes.FixedAssetsSS, True, xConn)
                    mBOS.CommitTrans(xConn)
                Catch ex As Exception
                    mBOS.RollBackTrans(xConn)
                    Throw
                End Try
            End If
        End Using
        ' Runs after the master connection has been closed, and only if registration did not
        ' throw.
        DPS.CreateNewDB(DBName, "ADMIN", "")
    End Sub

    ''' <summary>
    ''' UpgradeMode stays set for the whole upgrade, and the Finally block clears it even when a
    ''' step throws. DBCreater uses mBOS.Connection, so every step acts on the current database.
    ''' </summary>
    Public Overrides Sub TryUpgrade()
        mBOS.UpgradeMode = True
        Dim xDBCreater As New DBCreater(mBOS.Connection)
        Try

            Dim xDatasbaseVersion As Integer = mBOS.Params.DBVersion
            ' A database newer than this build stops the upgrade, and the message names both
            ' versions. A database already at DBVersion matches no branch in ConvertSQL, passes
            ' through unchanged, and still gets the rebuild steps below.
            If xDatasbaseVersion > DBVersion Then
                Throw New ASException(String.Format(Core.Resources.ExeVersOlderThenDBVers, SupportedDBVersion, xDatasbaseVersion))
            End If

            xDatasbaseVersion = ConvertSQL(xDatasbaseVersion, xDBCreater)

            ' The rebuild runs only if the chain ends exactly at DBVersion. A stored value that no
            ' branch recognises, such as 7005, comes back unchanged, so these steps are skipped.
            ' Procedures and views are rebuilt after the schema steps, old compiled scripts are
            ' deleted before extensions are compiled again, and ConvertVB receives the final
            ' version.
            If xDatasbaseVersion = DBVersion Then
                xDBCreater.CreateStoredProcedures()
                xDBCreater.CreateViews()
                DeleteCompiledScripts()

                CompileAndStoreExtensions()

                ConvertVB(xDatasbaseVersion)
                Dim xImportTemplate As New ImportElement(mBOS)
                xImportTemplate.ImportTemplates()
            End If

        Finally
            mBOS.UpgradeMode = False
        End Try
    End Sub


    ''' <summary>
    ''' Each test is a separate If rather than an ElseIf, so each step's result feeds the next test
    ''' and one call can walk a database from its stored version up to DBVersion. Bare assignments
    ''' mark versions that need no SQL change. For example, 7011 becomes 7012, then 7013, which goes
    ''' to Convert7013To7014_SQL; if that returns 7014, the value goes on to 7015 and then to
    ''' DBVersion.
    ''' </summary>
    Private Function ConvertSQL(ByVal CurrentDBVersion As Integer,
                                ByVal xDBCreater As DBCreater) As Integer

        If CurrentDBVersion = 601 Then
            CurrentDBVersion = Convert601To602_SQL(xDBCreater)
        End If
        If CurrentDBVersion = 602 Then
            CurrentDBVersion = 603
        End If

        If CurrentDBVersion = 603 Then
            CurrentDBVersion = Convert603To604_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 604 Then
            CurrentDBVersion = Convert604To605_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 605 Then
            CurrentDBVersion = Convert605To606_SQL(xDBCreater)
        End If
        If CurrentDBVersion = 606 Then
            CurrentDBVersion = Convert606To607_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 607 Then
            CurrentDBVersion = 608
        End If

        If CurrentDBVersion = 608 Then
            CurrentDBVersion = 609
        End If

        ' Stored values 609 and 610 both take the same conversion step.
        If CurrentDBVersion = 609 OrElse CurrentDBVersion = 610 Then
            CurrentDBVersion = Convert609To6010_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 6010 Then
            CurrentDBVersion = Convert6010To6011_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 6011 Then
            CurrentDBVersion = Convert6011To6012_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 6012 Then
            CurrentDBVersion = Convert6012To6013_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 6013 Then
            CurrentDBVersion = Convert6013To6014_SQL(xDBCreater)
        End If
        If CurrentDBVersion = 6014 Then
            CurrentDBVersion = 6015
        End If
        If CurrentDBVersion = 6015 Then
            CurrentDBVersion = Convert6015To6016_SQL(xDBCreater)
        End If
        If CurrentDBVersion = 6016 Then
            CurrentDBVersion = 6017
        End If

        If CurrentDBVersion = 6017 Then
            CurrentDBVersion = Convert6017To6018_SQL(xDBCreater)
        End If
        If CurrentDBVersion = 6018 Then
            CurrentDBVersion = 6019
        End If
        If CurrentDBVersion = 6019 Then
            CurrentDBVersion = 6020
        End If
        If CurrentDBVersion = 6020 Then
            CurrentDBVersion = Convert6020To6021_SQL()
        End If
        If CurrentDBVersion = 6021 Then
            CurrentDBVersion = 6022
        End If
        If CurrentDBVersion = 6022 Then
            CurrentDBVersion = 6023
        End If
        If CurrentDBVersion = 6023 Then
            CurrentDBVersion = Convert6023To6024_SQL(xDBCreater)
        End If
        ' This range test catches any value below 6030 that is still present at this point, such
        ' as 6024 through 6029, or a value that matched no earlier branch. Each such value goes to
        ' Convert6027To6030_SQL.
        If CurrentDBVersion < 6030 Then
            CurrentDBVersion = Convert6027To6030_SQL(xDBCreater)
        End If
        If CurrentDBVersion = 6030 Then
            CurrentDBVersion = 6040
        End If
        If CurrentDBVersion = 6040 Then
            CurrentDBVersion = 6041
        End If
        If CurrentDBVersion = 6041 Then
            CurrentDBVersion = 6042
        End If
        If CurrentDBVersion = 6042 Then
            CurrentDBVersion = Convert6042To6043_SQL(xDBCreater)
        End If
        If CurrentDBVersion = 6043 Then
            CurrentDBVersion = 6044
        End If
        If CurrentDBVersion = 6044 Then
            CurrentDBVersion = 6045
        End If
        If CurrentDBVersion = 6045 Then
            CurrentDBVersion = 6046
        End If
        If CurrentDBVersion = 6046 Then
            CurrentDBVersion = Convert6046To6047_SQL(xDBCreater)
        End If
        If CurrentDBVersion = 6047 Then
            CurrentDBVersion = 6048
        End If
        If CurrentDBVersion = 6048 Then
            CurrentDBVersion = Convert6048To6101_SQL(xDBCreater)
        End If
        If CurrentDBVersion = 6101 Then
            CurrentDBVersion = 6102
        End If
        If CurrentDBVersion = 6102 Then
            CurrentDBVersion = 6103
        End If
        If CurrentDBVersion = 6103 Then
            CurrentDBVersion = Convert6103To6104_SQL(xDBCreater)
        End If
        If CurrentDBVersion = 6104 Then
            CurrentDBVersion = Convert6104To6105_SQL(xDBCreater)
        End If
        If CurrentDBVersion = 6105 Then
            CurrentDBVersion = Convert6105To6106_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 6106 Then
            CurrentDBVersion = Convert6106To6107_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 6107 Then
            CurrentDBVersion = Convert6107To6108_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 6108 Then
            CurrentDBVersion = Convert6108To6109_SQL(xDBCreater)
        End If
        If CurrentDBVersion = 6109 Then
            CurrentDBVersion = Convert6109To6110_SQL(xDBCreater)
        End If
        If CurrentDBVersion = 6110 Then
            CurrentDBVersion = 6111
        End If
        If CurrentDBVersion = 6111 Then
            CurrentDBVersion = 6112
        End If
        If CurrentDBVersion = 6112 Then
            CurrentDBVersion = Convert6112To6113_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 6113 Then
            CurrentDBVersion = Convert6113To6114_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 6114 Then
            CurrentDBVersion = Convert6114To6201_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 6201 Then
            CurrentDBVersion = 6202
        End If
        If CurrentDBVersion = 6202 Then
            CurrentDBVersion = Convert6202To6203_SQL(xDBCreater)
        End If
        If CurrentDBVersion = 6203 Then
            CurrentDBVersion = 6204
        End If
        If CurrentDBVersion = 6204 Then
            CurrentDBVersion = Convert6204To6205_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 6205 Then
            CurrentDBVersion = Convert6205To6206_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 6206 Then
            CurrentDBVersion = 6207
        End If
        If CurrentDBVersion = 6207 Then
            CurrentDBVersion = Convert6207To6208_SQL(xDBCreater)
        End If
        If CurrentDBVersion = 6208 Then
            CurrentDBVersion = Convert6208To6209_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 6209 Then
            CurrentDBVersion = Convert6209To6210_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 6210 Then
            CurrentDBVersion = 6211
        End If
        If CurrentDBVersion = 6211 Then
            CurrentDBVersion = Convert6211To6212_SQL(xDBCreater)
        End If
        If CurrentDBVersion = 6212 Then
            CurrentDBVersion = Convert6212To7001_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 7001 Then
            CurrentDBVersion = 7002
        End If

        If CurrentDBVersion = 7002 Then
            CurrentDBVersion = 7003
        End If

        If CurrentDBVersion = 7003 Then
            CurrentDBVersion = Convert7003To7004_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 7004 Then
            CurrentDBVersion = Convert7004To7006_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 7006 Then
            CurrentDBVersion = Convert7006To7007_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 7007 Then
            CurrentDBVersion = Convert7007To7008_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 7008 Then
            CurrentDBVersion = 7009
        End If

        If CurrentDBVersion = 7009 Then
            CurrentDBVersion = Convert7009To7010_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 7010 Then
            CurrentDBVersion = Convert7010To7011_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 7011 Then
            CurrentDBVersion = 7012
        End If

        If CurrentDBVersion = 7012 Then
            CurrentDBVersion = 7013
        End If

        If CurrentDBVersion = 7013 Then
            CurrentDBVersion = Convert7013To7014_SQL(xDBCreater)
        End If

        If CurrentDBVersion = 7014 Then
            CurrentDBVersion = 7015
        End If
        ' 7015 is mapped straight to DBVersion. A new step added later must go before this
        ' assignment, or 7015 databases will skip it.
        If CurrentDBVersion = 7015 Then
            CurrentDBVersion = DBVersion
        End If

        ' Runs on every call, including when no conversion step applied.
        RestoreRegistryKey()
        Return CurrentDBVersion
    End Function


    ''' <summary>
    ''' Opens or creates the settings key under the current user and sets a show flag and today's
    ''' date. The value names ending in PS are used when SettingsHelper.IsPublicSector is true.
    ''' Nothing is written if CreateSubKey returns Nothing, and Close releases the key handle.
    ''' </summary>
    Private Sub RestoreRegistryKey()
        Dim Reg As RegistryKey = Registry.CurrentUser.CreateSubKey(QuataVik.Core.SettingsHelper.RegistryKey)
        If Reg IsNot Nothing Then
            If SettingsHelper.IsPublicSector Then
                Reg.SetValue("ShowQuatavikInfoPS", True)
                Reg.SetValue("QuatavikInfoLastDatePS", Date.Now.Date)
            Else
                Reg.SetValue("ShowQuatavikInfo", True)
                Reg.SetValue("QuatavikInfoLastDate", Date.Now.Date)
            End If
            Reg.Close()
        End If
    End Sub

#End Region

End Class
End Namespace
