' Procedural helpers around one shared NetRockey4ND COM client: each sends a numbered command and
' returns the raw status code. A NETROCKEY4ND_INFO object carries state between calls. A find
' fills HardwareID and ServerName, an open stores Handle, and read, random and close act on that
' Handle. CheckKey runs the whole search through Main.AccKey and turns any exception into a false
' result with a message.
Imports System.Runtime.InteropServices
Imports NetRockey4NDCom
Imports System.Text
Imports QuataVik.Core
Imports System.IO

Namespace AccountantKey
Friend Module NetRockey4NDUtils

#Region " Private Constants "

    Private Const NetRockeyIniFileName As String = "NetRockey4ND.ini"

#End Region

#Region " Public Enums "

    ''' <summary>
    ''' Command codes passed as the first NetRockey argument, numbered from RY_FIND = 1 to RY_RANDOM
    ''' = 7.
    ''' </summary>
    Public Enum Ry4CMD As UShort
        RY_FIND = 1
        RY_FIND_NEXT
        RY_OPEN
        RY_CLOSE
        RY_READ
        RY_WRITE
        RY_RANDOM
    End Enum

    ''' <summary>
    ''' ERR_SUCCESS is 0 and the following members count up to ERR_RANDOM = 12; ERR_PRNPORT_BUSY
    ''' follows ERR_RECEIVE_NULL as 257.
    ''' </summary>
    Public Enum Ry4ErrCode As UInteger
        ERR_SUCCESS
        ERR_NO_PARALLEL_PORT
        ERR_NO_DRIVER
        ERR_NO_ROCKEY
        ERR_INVALID_PASSWORD
        ERR_INVALID_PASSWORD_OR_ID
        ERR_SETID
        ERR_INVALID_ADDR_OR_SIZE
        ERR_UNKNOWN_COMMAND
        ERR_NOTBELEVEL3
        ERR_READ
        ERR_WRITE
        ERR_RANDOM
        ERR_RECEIVE_NULL = 256
        ERR_PRNPORT_BUSY
    End Enum

#End Region

#Region " Public Types "

    ''' <summary>
    ''' It is a class, so each helper changes the caller's own instance even though it is passed
    ''' ByVal.
    ''' </summary>
    Public Class NETROCKEY4ND_INFO
        Public NetworkMode As Boolean
        Public HardwareID As UInteger
        Public ServerName As String
        Public Handle As UShort
    End Class

#End Region

#Region " API "

    <DllImport("Nrclient.DLL")> _
    Private Function SetIniPathName(ByVal Path As String) As Integer
    End Function

#End Region

#Region " Variables "

    Dim Key As New CCNetRockey4ND

#End Region

#Region " Public Subprocedures "

    ' Подготавливет переменную типа TNETROCKEY4ND_INFO к использованию
    Public Sub RockeyInit(udtRockey As NETROCKEY4ND_INFO)

        udtRockey.NetworkMode = False
        udtRockey.HardwareID = 0
        udtRockey.ServerName = ""
        udtRockey.Handle = 0
    End Sub

    Public Function RockeyFindFirstUnit(udtRockey As NETROCKEY4ND_INFO, ByVal BasicPwd1 As UShort, ByVal BasicPwd2 As UShort) As UInteger

        Dim deviceID As UInteger = 0
        Dim byteServerName(1024) As Byte
        Dim anyDUMMY As Object = byteServerName
        Dim appStartupPath As String = AppDomain.CurrentDomain.BaseDirectory + NetRockeyIniFileName

        ' When NetRockey4ND.ini sits in the application base directory, it is opened for reading
        ' with writes locked and its path is passed to the client library before the search.
        If File.Exists(appStartupPath) Then
            appStartupPath = AppDomain.CurrentDomain.BaseDirectory + NetRockeyIniFileName
            FileSystem.FileOpen(FileSystem.FreeFile, appStartupPath, OpenMode.Input, OpenAccess.Default, OpenShare.LockWrite)
            SetIniPathName(appStartupPath)
        End If

        ' Clears earlier results, so a failed find leaves zeros and an empty server name.
        RockeyInit(udtRockey)

        ' Find first available unit
        Dim ret As UInteger = Key.NetRockey(Ry4CMD.RY_FIND, 0, deviceID, 0, BasicPwd1, BasicPwd2, 0, 0, anyDUMMY)

        ' On success the hardware ID comes back through deviceID and the server name through the
        ' byte buffer.
        If ret = Ry4ErrCode.ERR_SUCCESS Then
            udtRockey.NetworkMode = True
            ' Rockey found
            If Not IsNothing(byteServerName) Then
                udtRockey.ServerName = ByteArrayToStr(anyDUMMY)
            End If

            udtRockey.HardwareID = deviceID
        End If

        RockeyFindFirstUnit = CUInt(ret)
    End Function

    Public Function RockeyFindNextUnit(udtRockey As NETROCKEY4ND_INFO, ByVal BasicPwd1 As UShort, ByVal BasicPwd2 As UShort) As UInteger

        Dim deviceID As UInteger
        Dim byteServerName(1024) As Byte
        Dim anyDUMMY As Object = byteServerName
        ' The current HardwareID is passed to RY_FIND_NEXT; on failure the previous key's ID and
        ' server name stay unchanged.
        deviceID = udtRockey.HardwareID

        ' Find next available unit
        Dim ret As UInteger = Key.NetRockey(Ry4CMD.RY_FIND_NEXT, 0, deviceID, 0, BasicPwd1, BasicPwd2, 0, 0, anyDUMMY)

        If ret = Ry4ErrCode.ERR_SUCCESS Then
            udtRockey.HardwareID = deviceID

            If Not IsNothing(byteServerName) Then
                udtRockey.ServerName = ByteArrayToStr(anyDUMMY)
            End If
        End If

        RockeyFindNextUnit = CUInt(ret)
    End Function

    Public Function RockeyOpenUnit(udtRockey As NETROCKEY4ND_INFO, ByVal BasicPwd1 As UShort, ByVal BasicPwd2 As UShort, ByVal ModuleNo As Integer, ByVal SharedMode As Boolean) As UInteger

        Dim ret As UInteger
        Dim intHandle As UShort
        ' The mode flag goes above the low 16 bits and the module number below: shared mode with
        ' ModuleNo 3 gives 65536 + 3 = &H10003, exclusive mode gives 3.
        ret = Key.NetRockey(Ry4CMD.RY_OPEN, intHandle, udtRockey.HardwareID, CUInt((CShort(IIf(SharedMode, 1, 0)) * &H10000) + ModuleNo), BasicPwd1, BasicPwd2, 0, 0, Nothing)

        If ret = Ry4ErrCode.ERR_SUCCESS Then
            udtRockey.Handle = intHandle
        End If

        RockeyOpenUnit = ret
    End Function

    Public Function RockeyCloseUnit(udtRockey As NETROCKEY4ND_INFO) As UInteger
        Dim ret As UInteger
        ret = Key.NetRockey(Ry4CMD.RY_CLOSE, udtRockey.Handle, 0, 0, 0, 0, 0, 0, Nothing)
        ' The handle is cleared whatever code the close returns.
        udtRockey.Handle = 0
        Return ret
    End Function

    Public Function RockeyReadUDZInteger(udtRockey As NETROCKEY4ND_INFO, ByVal intOffset As UShort, ByRef intData As UInteger) As UInteger
        Dim anyDummy As Object = New Byte(1) {}
        Dim ret As UInteger = Key.NetRockey(Ry4CMD.RY_READ, udtRockey.Handle, 0, 0, intOffset, 4, 0, 0, anyDummy)

        Dim bytTemp() As Byte = anyDummy

        RockeyReadUDZInteger = ret

        If ret = Ry4ErrCode.ERR_SUCCESS Then
            ' The first two buffer bytes form a big-endian value: &H12, &H34 give &H1234 = 4660.
            ' On failure intData keeps its earlier value.
            intData = CUInt((bytTemp(0) * &H100) + bytTemp(1))
        End If
    End Function

    ' Считывает уникальный идентификатор продукта программы и заносит его в аргумент объекта.
    Public Function RockeyReadProductId(udtRockey As NETROCKEY4ND_INFO, ByVal intOffset As UShort, ByRef intData As UInteger) As UInteger
        RockeyReadProductId = RockeyReadUDZInteger(udtRockey, intOffset, intData)
    End Function

    Public Function RockeyReadUDZString(udtRockey As NETROCKEY4ND_INFO, ByVal intOffset As UShort, ByVal intLength As UShort, ByRef strData As String) As UInteger
        Dim ret As UInteger
        Dim anyDummy As Object = New Byte(1024) {}

        ret = Key.NetRockey(Ry4CMD.RY_READ, udtRockey.Handle, 0, 0, intOffset, intLength, 0, 0, anyDummy)

        RockeyReadUDZString = ret

        If ret = Ry4ErrCode.ERR_SUCCESS Then
            ' strData receives hex text, not characters.
            strData = ByteArrayToStr(anyDummy)
        End If

    End Function

    ''' <summary>
    ''' Two uppercase hex digits per byte, skipping every zero byte wherever it falls: &amp;H41, 0,
    ''' &amp;H0A give "410A".
    ''' </summary>
    Private Function ByteArrayToStr(arrInput() As Byte) As String

        Dim sb As New StringBuilder(arrInput.Length)
        For i As Integer = 0 To arrInput.Length - 1
            If Not arrInput(i) = 0 Then

                sb.Append(arrInput(i).ToString("X2"))
            End If
        Next
        Return sb.ToString()
    End Function

    ' Пустая функция, нужна только для избежания залипания Рокея в Локальном режиме.
    Public Function RockeyRandom(udtRockey As NETROCKEY4ND_INFO) As UInteger
        ' No buffer is passed, so only the status code returns; Ping treats ERR_SUCCESS as a live
        ' connection.
        Return Key.NetRockey(Ry4CMD.RY_RANDOM, udtRockey.Handle, 0, 0, 0, 0, 0, 0, Nothing)
    End Function

    ''' <summary>
    ''' The unit is released on both paths so the check leaves no open handle. strError is empty on
    ''' success.
    ''' </summary>
    Public Function CheckKey(ByRef strError As String) As Boolean
        Dim boolCheckKey As Boolean

        Try
            Main.AccKey.FindUnit()
            boolCheckKey = True
            strError = ""
            Main.AccKey.ReleaseUnit()
        Catch ex As Exception
            boolCheckKey = False
            Main.AccKey.ReleaseUnit()
            strError = ex.Message
        End Try

        Return boolCheckKey
    End Function
#End Region

End Module
End Namespace
