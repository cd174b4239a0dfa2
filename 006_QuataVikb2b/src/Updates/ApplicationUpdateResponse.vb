' Holds the result of an update check. The Friend constructor copies a b2b.AppUpdateResponse field
' by field, turns its UpdateSteps value into a flag and replaces a blank token with an empty
' string. The public constructor builds a no-update result whose strings are all empty.
Namespace Updates
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class ApplicationUpdateResponse

        Public Property isAvailalble As System.Boolean
        Public Property isCritical As System.Boolean
        Public Property forcedKeyUpdate As System.Boolean
        Public Property Message As System.String
        Public Property RecommendVesion As System.String
        Public Property VersionURL As System.String
        Public Property IsOldUpdater As System.Boolean?
        Public Property Token As System.String

        Friend Sub New(ByVal appUpdateResponse As b2b.AppUpdateResponse)


            With appUpdateResponse
                isAvailalble = .isAvailalble
                isCritical = .isCritical
                ' True only when UpdateSteps equals KeyUpdate; any other step gives False.
                forcedKeyUpdate = (.UpdateSteps = b2b.AppUpdateStepsEnum.KeyUpdate)
                Message = .Message
                RecommendVesion = .Version
                VersionURL = .VersionURL
                IsOldUpdater = .IsOldUpdater
                ' A null, empty or whitespace-only token, such as "  ", is stored as "", so Token
                ' is never Nothing after this constructor.
                If String.IsNullOrWhiteSpace(.Token) Then
                    Token = ""
                Else
                    Token = .Token
                End If

            End With
        End Sub

        Public Sub New()
            isAvailalble = False
            isCritical = False
            forcedKeyUpdate = False
            Message = ""
            RecommendVesion = ""
            VersionURL = ""
            IsOldUpdater = False
            Token = ""

        End Sub
    End Class
End Namespace
