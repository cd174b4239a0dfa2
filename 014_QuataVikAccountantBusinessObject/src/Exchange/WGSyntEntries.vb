' Defines the exchange contract for a synthetic entries document and its employee specification
' rows, and imports it as a WG_SyntEntries document. Import creates a store request, validates
' attributes, builds the document and stores it. The private InitializeDocument copies the header
' fields and converts each exchange row into the document's own nested row type.
Imports System.Runtime.Serialization
Imports QuataVik.Core
Imports QuataVik.Core.Exchange


Namespace Exchange

    ''' <summary>
    ''' This exchange-side row shares its name with WG_SyntEntries.SyntEntriesSpecificationRow, so
    ''' the document type is written fully qualified where rows are built.
    ''' </summary>
    <DataContract(Namespace:="http://contracts.vendor.example/Accountant/6.0")>
    Public Class SyntEntriesSpecificationRow

        <DataMember(IsRequired:=True, Order:=0)>
        <StringValidator(3, True, trimMode:=TrimMode.All)>
        Public Property Department As String = String.Empty

        <DataMember(IsRequired:=True, Order:=1)>
        <StringValidator(12, True, trimMode:=TrimMode.All)>
        Public Property EmployeeCode As String = String.Empty

    End Class

    <DataContract(Namespace:="http://contracts.vendor.example/Accountant/6.0")>
    Public Class WGSyntEntries
        Inherits ExchangeBaseDoc

        <DataMember(IsRequired:=True, Order:=0)>
        <DateValidator()>
        Public Property DocumentDate As Date

        <DataMember(IsRequired:=False, Order:=1)>
        <StringValidator(13, trimMode:=TrimMode.All)>
        Public Property DocumentNumber As String = String.Empty


        <DataMember(IsRequired:=False, Order:=2)>
        <StringValidator(3, trimMode:=TrimMode.All)>
        Public Property Department As String = String.Empty

        <DataMember(IsRequired:=False, Order:=3)>
        <StringValidator(12, trimMode:=TrimMode.All)>
        Public Property AnalyticGroup1 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=4)>
        <StringValidator(12, trimMode:=TrimMode.All)>
        Public Property AnalyticGroup2 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=5)>
        <StringValidator(255, trimMode:=TrimMode.All)>
        Public Property Comment As String = String.Empty


        <DataMember(IsRequired:=True, Order:=6)>
        <DateValidator()>
        Public Property CalcDate As Date

        ''' <summary>
        ''' Optional list with no validator; when the element is absent or nil, the property stays
        ''' Nothing and the document gets no specification rows.
        ''' </summary>
        <DataMember(IsRequired:=False, Order:=7)>
        Public Property Specification As List(Of SyntEntriesSpecificationRow)

        Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)
            Dim sr = CreateStoreRequest(mode)
            Me.DoAttributeValidations(sr.MakeDraft OrElse Me.IsDeleted)

            Dim bos = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc = New WG_SyntEntries(bos)
            InitializeDocument(bos, doc)

            StoreDocument(bos, doc, sr, False)
        End Sub

        Private Sub InitializeDocument(ByVal bos As BusinessObjectsServer, ByVal doc As WG_SyntEntries)
            With doc
                .DocNum = Me.DocumentNumber
                .DocDate = Me.DocumentDate
                .Comment = Me.Comment
                .Department = Me.Department
                .AnalyticGroup1 = Me.AnalyticGroup1
                .AnalyticGroup2 = Me.AnalyticGroup2
                .CalcDate = Me.CalcDate

                ' Rows are appended in list order with no de-duplication, so two entries with the
                ' same employee and department produce two document rows. Each new row receives
                ' doc in its constructor.
                If Not Me.Specification Is Nothing Then
                    For Each sp As SyntEntriesSpecificationRow In Me.Specification
                        ' EmployeeCode is written to EmplCode, and the department comes from the
                        ' row itself, not from the header Department.
                        .SyntEntriesEmplList.Add(New WG_SyntEntries.SyntEntriesSpecificationRow(doc) With {.EmplCode = sp.EmployeeCode, .Department = sp.Department})
                    Next
                End If

            End With
        End Sub

    End Class
End Namespace
