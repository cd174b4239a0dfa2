Imports QuataVik.Core.DirectoriesInner

Namespace Directories

    ''' <summary>
    ''' Pick-list of the members of an enumeration. The code is the member name; the caption is
    ''' the one given for that name, or the name itself.
    ''' </summary>
    Public Class EnumDataView
        Inherits DataView(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

        ''' <summary>
        ''' The enumeration type this view lists; Caption returns its bare name and Name returns it
        ''' with a prefix.
        ''' </summary>
        Private ReadOnly mEnumType As Type
        ''' <summary>
        ''' Length of the longest member name, never below 1. It becomes the MaxLength of a
        ''' drop-down column built on this view (see AddDropDownColumn).
        ''' </summary>
        Private ReadOnly mCodeLen As Short

        ''' <summary>
        ''' Walks the names in the order Enum.GetNames returns them. A missing captions dictionary,
        ''' or a name absent from it, falls back to the name: captions {"Low" -&gt; "Small"} on
        ''' members Low and High gives Low/Small and High/High.
        ''' </summary>
        Public Sub New(ByVal enumType As Type, ByVal captions As IDictionary(Of String, String))
            mEnumType = enumType
            Dim pairs As New Dictionary(Of String, String)
            mCodeLen = 1
            For Each memberName As String In [Enum].GetNames(enumType)
                Dim memberCaption As String = Nothing
                If captions Is Nothing OrElse Not captions.TryGetValue(memberName, memberCaption) Then memberCaption = memberName
                ' Names are unique within an enumeration, so this Add cannot meet a duplicate key.
                pairs.Add(memberName, memberCaption)
                If memberName.Length > mCodeLen Then mCodeLen = CShort(memberName.Length)
            Next
            DataProvider = New DynamicColumnsProvider(pairs)
            With Columns
                .Add("Code", Resources.Code)
                .Add("Caption", Resources.Name)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return mEnumType.Name
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                ' The prefix keeps the name distinct from the bare type name that Caption returns.
                Return "Enum" & mEnumType.Name
            End Get
        End Property

        Protected Overrides ReadOnly Property DropDownSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Function ValueMemberLength() As Short
            Return mCodeLen
        End Function

        Protected Overrides Function ValueMember(Index As Integer) As String
            Return Data(Index).Code
        End Function

        Protected Overrides Function CommentMember(Index As Integer) As String
            Return Data(Index).Caption
        End Function
    End Class

End Namespace
