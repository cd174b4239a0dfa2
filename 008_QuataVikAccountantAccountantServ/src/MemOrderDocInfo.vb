' Data contract for a memorial order document, serialized in Order 0–7 after the BaseDocInfo
' members. It carries a header (number, date, amount, comment, analytic groups, ISN) and an
' optional list of ManualEntryRow entries. Only DocumentDate is required on input.
Imports System.Runtime.Serialization
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Accountant.BusinessObjects.Exchange

<DataContract([Namespace]:="http://www.vendor.example/Accountant/6.0")>
Public Class MemOrderDocInfo
    Inherits BaseDocInfo

    Private _DocumentNumber As String
    Private _DocumentDate As Date
    Private _Amount As Decimal
    Private _Comment As String
    Private _AnalyticGroup1 As String
    Private _AnalyticGroup2 As String
    Private _ISN As String
    Private _ManualEntriesList As List(Of ManualEntryRow)

    ''' <summary>
    ''' Gives four string members a non-Nothing start for instances created in code; ISN is not set
    ''' here. DataContractSerializer skips constructors when deserializing, so a received document
    ''' missing these elements still has Nothing in them.
    ''' </summary>
    Public Sub New()
        MyBase.New
        DocumentNumber = ""
        Comment = ""
        AnalyticGroup1 = ""
        AnalyticGroup2 = ""
    End Sub

    <DataMember(IsRequired:=False, Order:=0)>
    Public Property DocumentNumber() As String
        Get
            Return _DocumentNumber
        End Get
        Set
            _DocumentNumber = Value
        End Set
    End Property

    <DataMember(IsRequired:=True, Order:=1)>
    Public Property DocumentDate() As Date
        Get
            Return _DocumentDate
        End Get
        Set
            _DocumentDate = Value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=2)>
    Public Property Amount() As Decimal
        Get
            Return _Amount
        End Get
        Set
            _Amount = Value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=3)>
    Public Property Comment() As String
        Get
            Return _Comment
        End Get
        Set
            _Comment = Value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=4)>
    Public Property AnalyticGroup1() As String
        Get
            Return _AnalyticGroup1
        End Get
        Set
            _AnalyticGroup1 = Value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=5)>
    Public Property AnalyticGroup2() As String
        Get
            Return _AnalyticGroup2
        End Get
        Set
            _AnalyticGroup2 = Value
        End Set
    End Property

    <DataMember(IsRequired:=False, Order:=6)>
    Public Property ISN() As String
        Get
            Return _ISN
        End Get
        Set
            _ISN = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until assigned or received. An empty list element deserializes to an empty list,
    ''' while a missing element leaves Nothing.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=7)>
    Public Property ManualEntriesList() As List(Of ManualEntryRow)
        Get
            Return _ManualEntriesList
        End Get
        Set
            _ManualEntriesList = Value
        End Set
    End Property

End Class
