Imports System.Data.SqlClient
Imports Microsoft.Win32

Public Module SetupChecks

    ''' <summary>
    ''' Opens the master database of the named SQL Server with Windows authentication. False
    ''' means no connection, and ErrorObject then holds the reason.
    ''' </summary>
    Public Function SQLCheckConnection(ByVal ServerName As String, ByRef ErrorObject As String) As Boolean
        Try
            Dim builder As New SqlConnectionStringBuilder
            builder.DataSource = ServerName
            builder.InitialCatalog = "master"
            builder.IntegratedSecurity = True

            Using connection As New SqlConnection(builder.ConnectionString)
                connection.Open()
            End Using
            ErrorObject = ""
            Return True
        Catch ex As Exception
            ErrorObject = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Folder of an installed client, or "" when none is found. The uninstall entry of
    ''' "SolriVik 7" names it; without one, the default folder under Program Files counts
    ''' when it holds SolriVik.exe.
    ''' </summary>
    Public Function DetectProgramPath() As String
        Dim Uninstall As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall")
        If Uninstall IsNot Nothing Then
            For Each Name As String In Uninstall.GetSubKeyNames
                Using Product As RegistryKey = Uninstall.OpenSubKey(Name)
                    Dim Location As String = CStr(Product?.GetValue("InstallLocation", ""))
                    If CStr(Product?.GetValue("DisplayName", "")).StartsWith("SolriVik 7") AndAlso Location <> "" AndAlso IO.Directory.Exists(Location) Then
                        Uninstall.Close()
                        Return Location
                    End If
                End Using
            Next
            Uninstall.Close()
        End If

        Dim DefaultPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Example Vendor\SolriVik 7"
        If IO.File.Exists(IO.Path.Combine(DefaultPath, "SolriVik.exe")) Then
            Return DefaultPath
        End If
        Return ""
    End Function

End Module
