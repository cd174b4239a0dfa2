Imports QuataVik.Core
Namespace AccountantKey
Public Class NetRockey4NDKey

#Region "Constants"
    ''' <summary>
    ''' Which of these two addresses is read depends on SettingsHelper.IsPublicSector.
    ''' </summary>
    Const AddressProductId As UShort = 516 '(&H204)
    Const PSAddressProductId As UShort = 528

    ' Базовые пароли, чтобы достичь LevelMAX.
    Const BasicPassword1 As UShort = &H8731
    Const BasicPassword2 As UShort = &H7844

#End Region

#Region " Variables "

    Dim mProductId As UShort = 0
    Dim mModuleNo As UShort = 0
    Dim mSharedMode As Boolean = False
    Dim mUnitFound As Boolean = False
    Dim mRockey As New NETROCKEY4ND_INFO
#End Region

#Region " Properties "
    '    Прочитать или записать значение уникального идентификатора программного продукта
    Public Property ProductId() As UShort
        Get
            Return mProductId
        End Get
        Set(value As UShort)
            mProductId = value
        End Set
    End Property

    '    Прочитать или записать значение номера модуля, который нужно открыть
    Public Property ModuleNo() As UShort
        Get
            Return mModuleNo
        End Get
        Set(value As UShort)
            mModuleNo = value
        End Set
    End Property

    '    Получить или установить режим открытия модуля
    Public Property SharedMode As Boolean
        Get
            Return mSharedMode
        End Get
        Set(value As Boolean)
            mSharedMode = value
        End Set
    End Property


#End Region

#Region " Public Functions "

    Public Sub FindUnit()
        Dim ret As UInteger
        Dim intData As UInteger

        '    Инициализировать поля объекта
        RockeyInit(mRockey)

        '    Найти первый ключ
        ret = RockeyFindFirstUnit(mRockey, BasicPassword1, BasicPassword2)

        If ret <> Ry4ErrCode.ERR_SUCCESS Then
            If ret = Ry4ErrCode.ERR_NO_ROCKEY Then
                Throw New ASException("Rockey4ND hardware key not found.")
            Else
                Throw New ASException(String.Format("RockeyFindFirstUnit failed with code :{0}", CStr(ret)))
            End If
        End If

        ' Each found unit is opened and its stored product number compared with ProductId. The
        ' first match is left open. A non-match is closed; a unit that fails to open is skipped
        ' without closing.
        Do
            '    Открыть найденные ключи
            ret = RockeyOpenUnit(mRockey, BasicPassword1, BasicPassword2, ModuleNo, SharedMode)

            '    Посмотреть, тот ли это ключ
            If ret = Ry4ErrCode.ERR_SUCCESS Then
                If QuataVik.Core.SettingsHelper.IsPublicSector Then
                    ret = RockeyReadProductId(mRockey, PSAddressProductId, intData)
                Else
                    ret = RockeyReadProductId(mRockey, AddressProductId, intData)
                End If


                ' A failed read counts as a mismatch, so the search moves on rather than stopping.
                If ret = Ry4ErrCode.ERR_SUCCESS AndAlso intData = ProductId Then
                    mUnitFound = True
                    Exit Do
                Else

                    '    Закрыть
                    ret = RockeyCloseUnit(mRockey)
                End If
            End If
        Loop While RockeyFindNextUnit(mRockey, BasicPassword1, BasicPassword2) = Ry4ErrCode.ERR_SUCCESS

        ' Reached after the last unit when none matched.
        If Not mUnitFound Then
            Throw New ASException("Rockey4ND hardware key not found.")
        End If

    End Sub

    '    Прочитать указанный адрес памяти Rockey и преобразовать из LSB/MSB в UInteger.
    Public Function ReadMemory(ByVal intAddress As UShort) As UInteger
        ' Константы и переменные
        Dim ret As UInteger
        Dim intData As UInteger

        '    Проверить, чтобы первый ключ был найден
        If Not mUnitFound Then
            Throw New ASException("Rockey4ND hardware key not found.")
        End If

        ret = RockeyReadUDZInteger(mRockey, intAddress, intData)

        If ret <> Ry4ErrCode.ERR_SUCCESS Then
            Throw New ASException(String.Format("RockeyReadUDZInteger failed with following code :{0}", CStr(ret)))

        End If

        ReadMemory = intData

    End Function

    Public Sub ReleaseUnit()
        '    Закрыть открытую единицу
        If mUnitFound Then
            RockeyCloseUnit(mRockey)
        End If
        ' Always clears the flag, so later reads throw until FindUnit succeeds again.
        mUnitFound = False
    End Sub

    Public ReadOnly Property SerialNumber() As String
        Get
            '    Проверить, чтобы первый ключ был найден
            If Not mUnitFound Then
                Throw New ASException("Rockey4ND hardware key not found.")
            End If

            ' Uppercase hex without leading zeros, e.g. ID 255 gives "FF".
            Return Hex(mRockey.HardwareID)
        End Get
    End Property

    Public ReadOnly Property ServerName() As String
        Get
            '    Проверить, чтобы первый ключ был найден
            If Not mUnitFound Then
                Throw New ASException("Rockey4ND hardware key not found.")
            End If

            ' This is the hex text built from the find buffer, not readable server text.
            Return mRockey.ServerName
        End Get
    End Property

    '============================================
    '=            FUNCTION Ping                 =
    '============================================
    '=   Checks the physical connection to the  =
    '=            Rockey4ND key.                =
    '=                                          =
    '= The key must be open prior to calling   =
    '= this method.                            =
    '============================================
    Public Function Ping() As Boolean
        '    Проверить, чтобы первый ключ был найден
        If Not mUnitFound Then
            Throw New ASException("Rockey4ND hardware key not found.")
        End If

        ' Throws rather than returning False when no unit was found.
        Return RockeyRandom(mRockey) = Ry4ErrCode.ERR_SUCCESS
    End Function

#End Region


End Class


End Namespace
