' Holds print options for a data view: three flags, a list of print templates and which of them is
' the default. The constructor that takes a server object and document type runs Init and then
' Fill, which loads templates from the "D" template cache and picks the default. A default index
' of -1 means no default, and DefaultTemplate then returns Nothing.
Imports QuataVik.Core.Directories

Public Class DataViewPrintDescriptor
    Private mIndexOfDefault As Integer
    Private mTemplates As List(Of PrintTemplate)

    Public Property ShowDialog() As Boolean

    Public Property PrintSelectedRows() As Boolean

    Public Property InsertPageBreaks() As Boolean

    Public ReadOnly Property Templates As List(Of PrintTemplate)
        Get
            Return mTemplates
        End Get
    End Property

    Public ReadOnly Property DefaultTemplate As PrintTemplate
        Get
            If mIndexOfDefault = -1 Then
                Return Nothing
            Else
                Return mTemplates(mIndexOfDefault)
            End If
        End Get
    End Property

    Public Property IndexOfDefault As Integer
        Get
            Return mIndexOfDefault
        End Get
        Set(ByVal value As Integer)
            ' Any negative value resets to -1 instead of failing, while an index at or past the
            ' template count throws.
            If value < 0 Then
                mIndexOfDefault = -1
                Return
            End If
            If value >= mTemplates.Count Then Throw New InvalidOperationException("Invalid index " + CStr(value))
            mIndexOfDefault = value
        End Set
    End Property
    Public Sub New()
        Init()
    End Sub

    Public Sub New(ByVal BOS As BusinessObjectsServerBase, ByVal docType As Byte)
        Init()
        Fill(BOS, docType)
    End Sub
    ''' <summary>
    ''' Init must run before Fill, because Fill adds to the list created here.
    ''' </summary>
    Private Sub Init()
        mIndexOfDefault = -1
        mTemplates = New List(Of PrintTemplate)

        ShowDialog = True
        PrintSelectedRows = False
        InsertPageBreaks = True

    End Sub
    Public Sub Fill(ByVal BOS As BusinessObjectsServerBase, ByVal docType As Byte)
        Templates.AddRange(BOS.CacheBase.Templates("D").GetDocumentPrintTemplates(docType, ""))
        ' With several templates, the default is found by matching both name and file extension;
        ' if nothing matches, the index stays -1.
        If Templates.Count > 1 Then
            Dim defTemplate As PrintTemplate = BOS.CacheBase.Templates("D").GetDocumentDefaultPrintTemplate(docType, "")
            For i As Integer = 0 To Templates.Count - 1
                If Templates(i).Name = defTemplate.Name AndAlso Templates(i).FileExtension = defTemplate.FileExtension Then
                    IndexOfDefault = i
                    Exit For
                End If
            Next
        Else
            ' A single template becomes the default at index 0 without querying the cache.
            If Templates.Count = 1 Then
                Me.IndexOfDefault = 0
            End If
        End If
    End Sub
End Class
