' Turns any StringEnumeration type into a drop-down-capable data view with Code and Name columns,
' sorted on Code. One constructor lists every element through the provider, and the other limits
' the rows to a given element list. The caption and the value length fall back to, or are
' delegated to, the StringEnumerationDataProvider that both constructors create.
Option Strict On
Imports QuataVik.Core.DirectoriesInner
Namespace DirectoriesInner
    ''' <summary>
    ''' The self-referencing constraint lets the provider work with the concrete enumeration type.
    ''' </summary>
    Public Class StringEnumerationDataView(Of TStringEnumeration As StringEnumeration(Of TStringEnumeration))
        Inherits DataView(Of StringEnumerationDataProvider(Of TStringEnumeration).DataRow, BusinessObjectsServerBase)

        Public Sub New(Optional caption As String = "")
            MyBase.New()
            DataProvider = New StringEnumerationDataProvider(Of TStringEnumeration)(HostingEnvironment.BOS())
            ConfigureColumns()
            mCaption = caption
        End Sub

        Public Sub New(elements As Global.System.Collections.Generic.List(Of TStringEnumeration), Optional caption As String = "")
            MyBase.New()

            ' Only the passed elements become rows, instead of the provider's default set.
            DataProvider = New StringEnumerationDataProvider(Of TStringEnumeration)(HostingEnvironment.BOS(), elements)
            ConfigureColumns()
            mCaption = caption
        End Sub

        Private Sub ConfigureColumns()
            With Columns
                .Add("Code", Resources.Code)
                .Add("Caption", Resources.Name)
                ' Both constructors share this setup, so rows are always sorted on Code whichever
                ' constructor is used.
                .AddSorting("Code", False)
            End With
        End Sub

        ''' <summary>
        ''' This stays as passed to the constructor and is empty when the optional argument is
        ''' omitted.
        ''' </summary>
        Private mCaption As String

        Public Overrides Function Caption() As String
            ' For example, New() or New(" ") both fall back to the provider's own caption, while
            ' New("Units") returns "Units".
            If String.IsNullOrWhiteSpace(mCaption) Then
                Return CType(DataProvider, StringEnumerationDataProvider(Of TStringEnumeration)).Caption
            Else
                Return mCaption
            End If
        End Function

        Public Overrides ReadOnly Property Name As String
            Get
                Return "StringEnumeration"
            End Get
        End Property

        Protected Overrides ReadOnly Property DropDownSupported As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            ' The cast always succeeds, because both constructors assign a provider of exactly
            ' this type.
            Return CType(DataProvider, StringEnumerationDataProvider(Of TStringEnumeration)).ValueMemberLength
        End Function

        Protected Overrides Function ValueMember(index As Integer) As String
            Return Data(index).Code
        End Function

        Protected Overrides Function CommentMember(index As Integer) As String
            Return Data(index).Caption
        End Function
    End Class
End Namespace
