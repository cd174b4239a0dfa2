' Extends the vacation calculation import with a benefit type and a timesheet code, and stores the
' result as a WG_SocBenefitCalc document. The base InitializeDocument fills every vacation field
' first, then this override adds its two values.
Imports System.Runtime.Serialization
Imports QuataVik.Core
Imports QuataVik.Core.Exchange


Namespace Exchange

    <DataContract(Namespace:="http://contracts.vendor.example/Accountant/6.0")>
    Public Class WGSocBenefitCalc
        Inherits WGVacationCalc

        ''' <summary>
        ''' Orders 15 and 16 do not clash with the base contract's members of the same order,
        ''' because base members are serialized before derived ones.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=15)>
        <StringValidator(11, True, trimMode:=TrimMode.All)>
        Public Property BenefitType As String = String.Empty

        <DataMember(IsRequired:=False, Order:=16)>
        <StringValidator(2, trimMode:=TrimMode.All)>
        Public Property Timesheet As String = String.Empty

        Public Overrides Sub Import(ByVal bosBase As BusinessObjectsServerBase, ByVal mode As ImportMode)
            Dim sr = CreateStoreRequest(mode)
            Me.DoAttributeValidations(sr.MakeDraft OrElse Me.IsDeleted)

            Dim bos = DirectCast(bosBase, BusinessObjectsServer)
            Dim doc = New WG_SocBenefitCalc(bos)
            InitializeDocument(bos, doc)

            StoreDocument(bos, doc, sr, False)
        End Sub

        Protected Overrides Sub InitializeDocument(bos As BusinessObjectsServer, doc As WG_VacationCalc)
            MyBase.InitializeDocument(bos, doc)

            Dim d = DirectCast(doc, WG_SocBenefitCalc)
            d.BenefitType = Me.BenefitType
            d.Timesheet = Me.Timesheet
        End Sub

    End Class

End Namespace
