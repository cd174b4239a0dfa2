' Data contract classes for a login exchange. LoginRequest carries a user name, password,
' challenge, response and culture name, and LoginResponse carries a status, prompt and challenge.
' The private fields are serialized, not the properties, and each has an explicit member name, so
' renaming a field or property leaves the message format unchanged but changing a Name value
' breaks it. Both classes start every string as empty. After deserialization they replace any
' Nothing string with an empty one, so callers never need to null-check these strings.
Namespace InternetBank

    ''' <summary>
    ''' The serializer matches this contract to the peer's by this namespace together with the
    ''' member names below, so both sides must keep them identical.
    ''' </summary>
    <Runtime.Serialization.DataContractAttribute( Namespace:="http://schemas.datacontract.org/2004/07/LandeNix.InternetBank.WebUI.ImportService" )> _
    Public Class LoginResponse

        ''' <summary>
        ''' A newly constructed response reports a failed login until Status is set explicitly.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(Name:="Status")> _
        Private mStatus As LoginResponseStatus = LoginResponseStatus.InvalidUsernameOrPassword

        <Runtime.Serialization.DataMemberAttribute(Name:="Prompt")> _
        Private mPrompt As String = String.Empty

        <Runtime.Serialization.DataMemberAttribute(Name:="Challenge")> _
        Private mChallenge As String = String.Empty


        Public Property Status() As LoginResponseStatus
            Get
                Return Me.mStatus
            End Get
            Set(ByVal value As LoginResponseStatus)
                Me.mStatus = value
            End Set
        End Property

        Public Property Prompt() As String
            Get
                Return Me.mPrompt
            End Get
            Set(ByVal value As String)
                Me.mPrompt = value
            End Set
        End Property

        Public Property Challenge() As String
            Get
                Return Me.mChallenge
            End Get
            Set(ByVal value As String)
                Me.mChallenge = value
            End Set
        End Property


        ''' <summary>
        ''' The data contract serializer builds the object without running the constructor or field
        ''' initializers, so a string missing from the message arrives as Nothing. This hook
        ''' restores the empty-string defaults. Status is an enum and cannot be Nothing, so it is
        ''' not reset; a missing Status arrives as the enum's zero value, not the initializer's
        ''' value.
        ''' </summary>
        <Runtime.Serialization.OnDeserialized()> _
        Private Sub OnDeserialized(ByVal context As Runtime.Serialization.StreamingContext)

            If Me.Prompt Is Nothing Then
                Me.Prompt = String.Empty
            End If
            If Me.Challenge Is Nothing Then
                Me.Challenge = String.Empty
            End If

        End Sub

    End Class


    <Runtime.Serialization.DataContractAttribute( Namespace:="http://schemas.datacontract.org/2004/07/LandeNix.InternetBank.WebUI.ImportService" )> _
    Public Class LoginRequest

        <Runtime.Serialization.DataMemberAttribute(Name:="UserName")> _
        Private mUserName As String = String.Empty

        <Runtime.Serialization.DataMemberAttribute(Name:="Password")> _
        Private mPassword As String = String.Empty

        <Runtime.Serialization.DataMemberAttribute(Name:="Challenge")> _
        Private mChallenge As String = String.Empty

        <Runtime.Serialization.DataMemberAttribute(Name:="Response")> _
        Private mResponse As String = String.Empty

        <Runtime.Serialization.DataMemberAttribute(Name:="CultureName")> _
        Private mCultureName As String = String.Empty


        Public Property UserName() As String
            Get
                Return Me.mUserName
            End Get
            Set(ByVal value As String)
                Me.mUserName = value
            End Set
        End Property

        Public Property Password() As String
            Get
                Return Me.mPassword
            End Get
            Set(ByVal value As String)
                Me.mPassword = value
            End Set
        End Property

        Public Property Challenge() As String
            Get
                Return Me.mChallenge
            End Get
            Set(ByVal value As String)
                Me.mChallenge = value
            End Set
        End Property

        Public Property Response() As String
            Get
                Return Me.mResponse
            End Get
            Set(ByVal value As String)
                Me.mResponse = value
            End Set
        End Property

        Public Property CultureName() As String
            Get
                Return Me.mCultureName
            End Get
            Set(ByVal value As String)
                Me.mCultureName = value
            End Set
        End Property

        ''' <summary>
        ''' Applies the same rule as LoginResponse to all five strings, so a request that omits a
        ''' member, for example Response, still presents String.Empty to the code that handles it.
        ''' </summary>
        <Runtime.Serialization.OnDeserialized()> _
        Private Sub OnDeserialized(ByVal context As Runtime.Serialization.StreamingContext)

            If Me.UserName Is Nothing Then
                Me.UserName = String.Empty
            End If
            If Me.Password Is Nothing Then
                Me.Password = String.Empty
            End If
            If Me.Challenge Is Nothing Then
                Me.Challenge = String.Empty
            End If
            If Me.Response Is Nothing Then
                Me.Response = String.Empty
            End If
            If Me.CultureName Is Nothing Then
                Me.CultureName = String.Empty
            End If

        End Sub

    End Class


End Namespace
