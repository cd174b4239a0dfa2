' Defines the serializable result of an internet bank login, with explicit values 0 to 5. Each
' member is marked EnumMember, so its name is what travels on the wire.
Option Strict On
Option Explicit On

#Region " Imports "

#End Region

Namespace InternetBank

#Region " Enumeration "

    ''' <summary>
    ''' The data contract namespace must equal the one the service uses for this type; a different
    ''' namespace, or a renamed member, stops the status from deserializing.
    ''' </summary>
    <Runtime.Serialization.DataContract(
        Namespace:="http://schemas.datacontract.org/2004/07/LandeNix.InternetBank.WebUI.ImportService")>
Public Enum LoginResponseStatus

        <Runtime.Serialization.EnumMember()>
        Success = 0

        <Runtime.Serialization.EnumMember()>
        InvalidUsernameOrPassword = 1

        <Runtime.Serialization.EnumMember()>
        SecureAuthenticationRequired = 2

        <Runtime.Serialization.EnumMember()>
        InvalidSecureAuthenticationCredentials = 3

        <Runtime.Serialization.EnumMember()>
        ChangePasswordRequired = 4

        <Runtime.Serialization.EnumMember()>
        UnallowableIPAddress = 5

    End Enum

#End Region

End Namespace
