' Offers purchase document types filtered by the current user's access rights, and defines the
' plain row classes that carry document type and document state entries.
' PurchaseDocTypesDataProvider calls BOS.UserAccess once for each candidate type in FillData. For
' each type allowed, it builds a DocumentTypesRow whose code, type and caption all come from the
' DocumentType value.
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner

Namespace DirectoriesInner

    Public Class PurchaseDocTypesDataProvider
        Inherits DocumentTypesPairsDataProvider
        Public Sub New(ByVal BOS As BusinessObjectsServer)
            MyBase.New(BOS)
        End Sub

        Protected Overrides Sub FillData(ByVal callback As RowProcessedCallback, ByRef TS() As Byte)
            ' Each type is listed only when its UserAccess call returns True. A user passing
            ' neither check gets an empty list, and one passing both gets MTIncomeDoc followed by
            ' ReceivedServiceDoc.
            If BOS.UserAccess(4, &HC5, True) Then
                Me.AddRowInDocumentTypes(DocumentType.MTIncomeDoc)
            End If
            If BOS.UserAccess(1, 252, True) Then
                Me.AddRowInDocumentTypes(DocumentType.ReceivedServiceDoc)
            End If
        End Sub

        Private Sub AddRowInDocumentTypes(ByVal DocType As DocumentType)
            Dim newRow As New DocumentTypesRow
            ' Pads the enum's numeric value to two characters: 7 gives "07" and 12 gives "12". A
            ' value of 105 would give "05", because only the last two characters are kept.
            newRow.fCode = Right(("0" + CStr(DocType)), 2)
            newRow.fType = DocType
            ' The caption text comes from modDocs.DecodeDocType for the same enum value.
            newRow.fComment = modDocs.DecodeDocType(DocType, True)
            Me.AddRow(newRow)
        End Sub
    End Class

    Public Class DocumentTypesRow

        ''' <summary>
        ''' Starts both strings as "" rather than Nothing, while fType keeps the enum's default
        ''' value until it is set.
        ''' </summary>
        Public Sub New()
            fCode = ""
            fComment = ""
        End Sub

        Private _fCode As String
        Public Property fCode As String
            Get
                Return _fCode
            End Get
            Set(ByVal value As String)
                _fCode = value
            End Set
        End Property

        Private _fType As DocumentType
        Public Property fType As DocumentType
            Get
                Return _fType
            End Get
            Set(ByVal value As DocumentType)
                _fType = value
            End Set
        End Property

        Private _fComment As String
        Public Property fComment As String
            Get
                Return _fComment
            End Get
            Set(ByVal value As String)
                _fComment = value
            End Set
        End Property
    End Class

    Public Class DocumentStatesRow

        ''' <summary>
        ''' Uses the same empty-string defaults as DocumentTypesRow, and fState starts at 0.
        ''' </summary>
        Public Sub New()
            fCode = ""
            fComment = ""
        End Sub

        Private _fCode As String
        Public Property fCode As String
            Get
                Return _fCode
            End Get
            Set(ByVal value As String)
                _fCode = value
            End Set
        End Property

        Private _fState As [Byte]
        Public Property fState As [Byte]
            Get
                Return _fState
            End Get
            Set(ByVal value As [Byte])
                _fState = value
            End Set
        End Property

        Private _fComment As String
        Public Property fComment As String
            Get
                Return _fComment
            End Get
            Set(ByVal value As String)
                _fComment = value
            End Set
        End Property
    End Class

End Namespace
