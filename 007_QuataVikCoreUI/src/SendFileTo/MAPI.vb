Imports System.Runtime.InteropServices

Namespace SendFileTo

    ''' <summary>
    ''' Hands a message with attached files to the user's mail program through Simple MAPI
    ''' (MAPISendMail in mapi32.dll), which opens the program's own new-message window.
    ''' </summary>
    Public Class MAPI

        ''' <summary>
        ''' MAPI_LOGON_UI lets Simple MAPI ask for a profile when no session exists. MAPI_DIALOG
        ''' shows the message window instead of sending silently.
        ''' </summary>
        Private Const MAPI_LOGON_UI As Integer = &H1
        Private Const MAPI_DIALOG As Integer = &H8
        ''' <summary>
        ''' Recipient class for primary (To) recipients.
        ''' </summary>
        Private Const MAPI_TO As Integer = 1
        ''' <summary>
        ''' The code MAPISendMail returns when the user closes the window without sending.
        ''' </summary>
        Private Const MAPI_USER_ABORT As Integer = 1

        ''' <summary>
        ''' Both lists only grow; nothing here clears them. A later SendMailPopup on the same
        ''' instance therefore sends again to every recipient and attachment added before.
        ''' </summary>
        Private ReadOnly mRecipients As New List(Of String)
        Private ReadOnly mAttachments As New List(Of String)

        ''' <summary>
        ''' A formatted class passed ByVal is marshalled as a pointer to its fields, which is what
        ''' MAPISendMail takes. Field order and types must match the native layout. Strings go out
        ''' as ANSI char pointers.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
        Private Class MapiMessage
            Public ulReserved As Integer
            Public lpszSubject As String
            Public lpszNoteText As String
            Public lpszMessageType As String
            Public lpszDateReceived As String
            Public lpszConversationID As String
            Public flFlags As Integer
            Public lpOriginator As IntPtr
            Public nRecipCount As Integer
            Public lpRecips As IntPtr
            Public nFileCount As Integer
            Public lpFiles As IntPtr
        End Class

        ''' <summary>
        ''' A Structure, copied one element at a time into the unmanaged array that lpRecips points
        ''' to.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
        Private Structure MapiRecipDesc
            Public ulReserved As Integer
            Public ulRecipClass As Integer
            Public lpszName As String
            Public lpszAddress As String
            Public ulEIDSize As Integer
            Public lpEntryID As IntPtr
        End Structure

        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
        Private Structure MapiFileDesc
            Public ulReserved As Integer
            Public flFlags As Integer
            Public nPosition As Integer
            Public lpszPathName As String
            Public lpszFileName As String
            Public lpFileType As IntPtr
        End Structure

        ''' <summary>
        ''' IntPtr.Zero for sess means no existing session. IntPtr.Zero for hwnd means the window
        ''' has no owner.
        ''' </summary>
        <DllImport("MAPI32.DLL", CharSet:=CharSet.Ansi)>
        Private Shared Function MAPISendMail(ByVal sess As IntPtr, ByVal hwnd As IntPtr, ByVal message As MapiMessage, ByVal flg As Integer, ByVal rsv As Integer) As Integer
        End Function

        Public Sub AddRecipientTo(ByVal email As String)
            mRecipients.Add(email)
        End Sub

        Public Sub AddAttachment(ByVal fileName As String)
            mAttachments.Add(fileName)
        End Sub

        ''' <summary>
        ''' Opens the mail program's message window filled with the recipients, subject, body and
        ''' attachments given so far. Each call opens its own window, also when several messages
        ''' are sent one after another (isSeveralMessages). Closing the window without sending is
        ''' not an error; any other MAPI failure throws with its code.
        ''' </summary>
        Public Sub SendMailPopup(ByVal subject As String, ByVal body As String, Optional ByVal isSeveralMessages As Boolean = False)
            Dim msg As New MapiMessage With {.lpszSubject = subject, .lpszNoteText = body}
            ' The sizes are the stride of the unmanaged arrays. With 3 recipients, 3 * recipSize
            ' bytes are allocated and recipient i starts at offset i * recipSize.
            Dim recipSize As Integer = Marshal.SizeOf(GetType(MapiRecipDesc))
            Dim fileSize As Integer = Marshal.SizeOf(GetType(MapiFileDesc))
            msg.nRecipCount = mRecipients.Count
            ' With no recipients, lpRecips stays IntPtr.Zero and nRecipCount is 0, so the window
            ' opens with no addressee.
            If mRecipients.Count > 0 Then
                msg.lpRecips = Marshal.AllocHGlobal(recipSize * mRecipients.Count)
                For i As Integer = 0 To mRecipients.Count - 1
                    ' The e-mail serves as both the display name and the address. The "SMTP:"
                    ' prefix gives the address type.
                    Dim recip As New MapiRecipDesc With {.ulRecipClass = MAPI_TO, .lpszName = mRecipients(i), .lpszAddress = "SMTP:" & mRecipients(i)}
                    ' fDeleteOld is False because the freshly allocated block holds no earlier
                    ' strings to free.
                    Marshal.StructureToPtr(recip, msg.lpRecips + i * recipSize, False)
                Next
            End If
            msg.nFileCount = mAttachments.Count
            If mAttachments.Count > 0 Then
                msg.lpFiles = Marshal.AllocHGlobal(fileSize * mAttachments.Count)
                For i As Integer = 0 To mAttachments.Count - 1
                    ' nPosition -1 leaves the attachment's place in the body to the mail program.
                    ' lpszFileName is the path without its folder and is the name shown for the
                    ' attachment.
                    Dim file As New MapiFileDesc With {.nPosition = -1, .lpszPathName = mAttachments(i), .lpszFileName = IO.Path.GetFileName(mAttachments(i))}
                    Marshal.StructureToPtr(file, msg.lpFiles + i * fileSize, False)
                Next
            End If
            Try
                Dim result As Integer = MAPISendMail(IntPtr.Zero, IntPtr.Zero, msg, MAPI_LOGON_UI Or MAPI_DIALOG, 0)
                ' Zero means success.
                If result <> 0 AndAlso result <> MAPI_USER_ABORT Then
                    Throw New InvalidOperationException("MAPISendMail failed with code " & result)
                End If
            Finally
                ' DestroyStructure frees the ANSI strings that StructureToPtr allocated for each
                ' element. This has to happen before FreeHGlobal, because those strings live
                ' outside the block. The loops run over the same counts as the fill, so nothing
                ' runs when a list is empty.
                For i As Integer = 0 To mRecipients.Count - 1
                    Marshal.DestroyStructure(msg.lpRecips + i * recipSize, GetType(MapiRecipDesc))
                Next
                For i As Integer = 0 To mAttachments.Count - 1
                    Marshal.DestroyStructure(msg.lpFiles + i * fileSize, GetType(MapiFileDesc))
                Next
                ' The blocks are allocated only for non-empty lists, so a zero pointer is skipped.
                If msg.lpRecips <> IntPtr.Zero Then Marshal.FreeHGlobal(msg.lpRecips)
                If msg.lpFiles <> IntPtr.Zero Then Marshal.FreeHGlobal(msg.lpFiles)
            End Try
        End Sub

    End Class

End Namespace
