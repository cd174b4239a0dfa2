Imports System.Runtime.InteropServices

''' <summary>
''' Drops the mouse messages still queued for the thread, so clicks made while a window was
''' opening do not reach it.
''' </summary>
Public Module MouseEvents

    Private Const WM_MOUSEFIRST As UInteger = &H200
    Private Const WM_MOUSELAST As UInteger = &H20E
    Private Const PM_REMOVE As UInteger = &H1

    <StructLayout(LayoutKind.Sequential)>
    Private Structure NativeMessage
        Public Handle As IntPtr
        Public Message As UInteger
        Public WParam As IntPtr
        Public LParam As IntPtr
        Public Time As UInteger
        Public PointX As Integer
        Public PointY As Integer
    End Structure

    <DllImport("user32.dll")>
    Private Function PeekMessage(ByRef msg As NativeMessage, hWnd As IntPtr, filterMin As UInteger, filterMax As UInteger, removeMsg As UInteger) As Boolean
    End Function

    Public Sub FlushMouseMessages()
        Dim msg As New NativeMessage()
        While PeekMessage(msg, IntPtr.Zero, WM_MOUSEFIRST, WM_MOUSELAST, PM_REMOVE)
        End While
    End Sub

End Module
