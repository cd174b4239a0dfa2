' Stands in for the WPF MessageBox static API. Every Show overload forwards to ShowCoreShow,
' filling the missing arguments with an empty caption, OK, no icon, no default result, no owner, a
' time-to-live of -1 and no help ID. ShowCoreShow checks the enums and plays a system sound that
' matches the icon. It then builds a MessageBoxWindow, picks an owner and shows the box modally,
' returning the window's result field. When no owner is given, CalcOwner chooses one from the
' application's open windows.
Imports System.ComponentModel
Imports System.Media
Imports System.Windows

Public NotInheritable Class MessageBox
    Public Shared Function Show(ByVal messageBoxText As String) As MessageBoxResult
        Return ShowCoreShow(messageBoxText, String.Empty, MessageBoxButton.OK, MessageBoxImage.None, MessageBoxResult.None, Nothing, -1, Nothing)
    End Function

    Public Shared Function Show(ByVal messageBoxText As String, ByVal caption As String) As MessageBoxResult
        Return ShowCoreShow(messageBoxText, caption, MessageBoxButton.OK, MessageBoxImage.None, MessageBoxResult.None, Nothing, -1, Nothing)
    End Function

    Public Shared Function Show(ByVal messageBoxText As String, ByVal caption As String, ByVal button As MessageBoxButton) As MessageBoxResult
        Return ShowCoreShow(messageBoxText, caption, button, MessageBoxImage.None, MessageBoxResult.None, Nothing, -1, Nothing)
    End Function

    Public Shared Function Show(ByVal messageBoxText As String, ByVal caption As String, ByVal button As MessageBoxButton, ByVal icon As MessageBoxImage) As MessageBoxResult
        Return ShowCoreShow(messageBoxText, caption, button, icon, MessageBoxResult.None, Nothing, -1, Nothing)
    End Function

    Public Shared Function Show(ByVal messageBoxText As String, ByVal caption As String, ByVal button As MessageBoxButton, ByVal icon As MessageBoxImage,
    ByVal defaultResult As MessageBoxResult) As MessageBoxResult
        Return ShowCoreShow(messageBoxText, caption, button, icon, defaultResult, Nothing, -1, Nothing)
    End Function

    Public Shared Function Show(ByVal messageBoxText As String, ByVal caption As String, ByVal button As MessageBoxButton, ByVal icon As MessageBoxImage,
    ByVal defaultResult As MessageBoxResult, ByVal owner As Window) As MessageBoxResult
        Return ShowCoreShow(messageBoxText, caption, button, icon, defaultResult, owner, -1, Nothing)
    End Function

    ''' <summary>
    ''' Only this overload passes timeToLive and helpID through. The shorter ones send -1 and
    ''' Nothing.
    ''' </summary>
    Public Shared Function Show(ByVal messageBoxText As String, ByVal caption As String, ByVal button As MessageBoxButton, ByVal icon As MessageBoxImage,
    ByVal defaultResult As MessageBoxResult, ByVal owner As Window, ByVal timeToLive As Integer, Optional ByVal helpID As String = "") As MessageBoxResult
        Return ShowCoreShow(messageBoxText, caption, button, icon, defaultResult, owner, timeToLive, helpID)
    End Function

    Private Shared Function ShowCoreShow(ByVal messageBoxText As String,
    ByVal caption As String,
    ByVal button As MessageBoxButton,
    ByVal icon As MessageBoxImage,
    ByVal defaultResult As MessageBoxResult,
    ByVal owner As Window,
    ByVal timeToLive As Integer,
    Optional ByVal helpID As String = "") As MessageBoxResult
        ' Undefined values throw InvalidEnumArgumentException naming the parameter before any
        ' sound or window. OKCancel is not in the accepted button set, so it is rejected too.
        If Not MessageBox.IsValidMessageBoxButton(button) Then
            Throw New InvalidEnumArgumentException("button", CInt(button), GetType(MessageBoxButton))
        End If

        If Not MessageBox.IsValidMessageBoxImage(icon) Then
            Throw New InvalidEnumArgumentException("icon", CInt(icon), GetType(MessageBoxImage))
        End If

        If Not MessageBox.IsValidMessageBoxResult(defaultResult) Then
            Throw New InvalidEnumArgumentException("defaultResult", CInt(defaultResult), GetType(MessageBoxResult))
        End If

        Dim sound As System.Media.SystemSound = Nothing
        ' In the WPF enum, Hand and Stop share Error's value, Exclamation shares Warning's, and
        ' Information shares Asterisk's, so those names hit the same cases. None plays nothing.
        Select Case icon
            Case MessageBoxImage.Error
                sound = SystemSounds.Hand
            Case MessageBoxImage.Question
                sound = SystemSounds.Question
            Case MessageBoxImage.Asterisk
                sound = SystemSounds.Asterisk
            Case MessageBoxImage.Warning
                sound = SystemSounds.Exclamation
        End Select
        If Not sound Is Nothing Then
            ' A failure to play the sound is swallowed so the box still appears.
            Try
                sound.Play()
            Catch ex As Exception

            End Try
        End If
        Dim msgBox As New MessageBoxWindow(messageBoxText, caption, button, icon, defaultResult, timeToLive, helpID)
        If owner Is Nothing Then
            Dim calculatedOwner As Window = CalcOwner()
            ' The new box already exists when CalcOwner runs, so it is excluded to avoid making it
            ' its own owner.
            If (calculatedOwner IsNot Nothing) AndAlso (calculatedOwner IsNot msgBox) Then
                msgBox.Owner = calculatedOwner
            End If
        Else
            msgBox.Owner = owner
        End If

        msgBox.ShowDialog()
        ' Read after ShowDialog returns, which is once the box has closed.
        Return msgBox.result
    End Function

    ''' <summary>
    ''' Works only on the application's dispatcher thread, and returns Nothing with no Application
    ''' or when called from another thread. The loop keeps the last active window it meets. If none
    ''' is active, it falls back to the first open window.
    ''' </summary>
    Private Shared Function CalcOwner() As Window
        Dim calculatedOwner As Window = Nothing
        If (Application.Current IsNot Nothing) AndAlso Application.Current.Dispatcher.CheckAccess() Then
            For Each window As Window In Application.Current.Windows
                If window.IsActive Then calculatedOwner = window
            Next
            If (calculatedOwner Is Nothing) AndAlso (Application.Current.Windows.Count > 0) Then calculatedOwner = Application.Current.Windows(0)
        End If
        Return calculatedOwner
    End Function

    ''' <summary>
    ''' Every named MessageBoxImage passes, including aliases such as Hand that share a listed
    ''' value. Only undefined numeric casts fail.
    ''' </summary>
    Private Shared Function IsValidMessageBoxImage(ByVal value As MessageBoxImage) As Boolean
        Select Case value
            Case MessageBoxImage.Asterisk,
            MessageBoxImage.[Error],
            MessageBoxImage.Information,
            MessageBoxImage.None,
            MessageBoxImage.Question,
            MessageBoxImage.Stop,
            MessageBoxImage.Warning
                Return True
        End Select

        Return False
    End Function

    Private Shared Function IsValidMessageBoxButton(ByVal value As MessageBoxButton) As Boolean
        Select Case value
            Case MessageBoxButton.OK, MessageBoxButton.YesNo, MessageBoxButton.YesNoCancel
                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' All five MessageBoxResult members are accepted, so only undefined numeric casts fail.
    ''' </summary>
    Private Shared Function IsValidMessageBoxResult(ByVal value As MessageBoxResult) As Boolean
        Select Case value
            Case MessageBoxResult.OK,
            MessageBoxResult.Yes,
            MessageBoxResult.No,
            MessageBoxResult.Cancel,
            MessageBoxResult.None
                Return True
        End Select

        Return False
    End Function
End Class
