' Holds one storage row, matched by its code through IMatchedUpdateKey and copied with Clone. The
' string fields start as empty strings, and TS starts as an 8-byte array, the same length as the
' @TS parameter the provider sends.
Imports QuataVik.Core

Namespace Directories

    Public Class StoragesRow
        Implements IMatchedUpdateKey

        Private _Code As System.String = ""
        Private _Caption As System.String = ""
        Private _Response As System.String = ""
        Private _Address As System.String = ""
        Private _IsDefault As Boolean

        Public TS() As Byte = New Byte(7) {}

        Public Property Code As String
            Get
                Return _Code
            End Get
            Set(ByVal value As String)
                _Code = value
            End Set
        End Property

        Public Property Caption As String
            Get
                Return _Caption
            End Get
            Set(ByVal value As String)
                _Caption = value
            End Set
        End Property

        Public Property Response As String
            Get
                Return _Response
            End Get
            Set(ByVal value As String)
                _Response = value
            End Set
        End Property

        Public Property Address As String
            Get
                Return _Address
            End Get
            Set(ByVal value As String)
                _Address = value
            End Set
        End Property

        Public Property IsDefault As Boolean
            Get
                Return _IsDefault
            End Get
            Set(ByVal value As Boolean)
                _IsDefault = value
            End Set
        End Property

        Public Function Matched(ByVal key As Object) As Boolean _
            Implements QuataVik.Core.IMatchedUpdateKey.Matched

            ' DirectCast throws InvalidCastException for a key that is not a String. Under VB
            ' string equality, a Nothing key matches a row whose Code is empty.
            Return DirectCast(key, String) = Code

        End Function

        Public Function Clone() As StoragesRow

            ' The strings are immutable, so sharing them is harmless. TS is an array, though, and
            ' the clone receives the same array reference, so changing its bytes through one row
            ' changes the other.
            Return New StoragesRow() With {.Code = Code, .Caption = Caption, .Response = Response, .Address = Address, .IsDefault = IsDefault, .TS = TS}

        End Function

    End Class

End Namespace
