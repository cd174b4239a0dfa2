' Models one debit/credit entry with account codes, partners, currencies and two amounts, plus a
' partner type that formats its code and caption together.
Namespace PrintUtils
    Public Class OrderEntries
        Public Property Trans As Short = 0
        Public Property SyntAccountCodeDb As String = ""
        Public Property SyntAccountCodeCr As String = ""
        ''' <summary>
        ''' Each entry creates its own partner instances, so PartDb and PartCr are not Nothing
        ''' unless reassigned.
        ''' </summary>
        Public Property PartDb As New MemOrderPartner()
        Public Property PartCr As New MemOrderPartner()
        Public Property CurrCodeDb As String = ""
        Public Property CurrCodeCr As String = ""
        Public Property SumAMD As Decimal = 0@
        Public Property SumCUR As Decimal = 0@
        Public Property Comment As String = ""

    End Class

    Public Class MemOrderPartner
        Public Property Code As String = ""
        Public Property Caption As String = ""

        Public ReadOnly Property CodeCaption As String
            Get
                ' A blank or null Code yields "" even when Caption is set. For example, Code "12"
                ' with Caption "X" gives "12/X".
                If Not String.IsNullOrWhiteSpace(Code) Then
                    Return Code & "/" & Caption
                End If
                Return ""
            End Get
        End Property
    End Class
End Namespace
