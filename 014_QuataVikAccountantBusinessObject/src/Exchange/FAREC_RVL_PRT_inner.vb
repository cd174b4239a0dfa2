' Carries a document header for one inventory number: date, optional number, department,
' responsible person, two analytic groups and a comment. It is exposed both as a data contract and
' as a COM class; no Import override or other behaviour is defined here.
Imports System.Runtime.Serialization
Imports QuataVik.Core.Validators
Imports QuataVik.Core.Exchange
Imports QuataVik.Core.ValidatorAttributes
Imports QuataVik.Core
Imports System.Runtime.InteropServices

Namespace Exchange

    ''' <summary>
    ''' AutoDual publishes a class interface whose layout follows the member order, and the Guid
    ''' fixes the class identity. Reordering members or changing the Guid breaks existing COM
    ''' clients.
    ''' </summary>
    <ComVisible(True)>
    <DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
    <Guid("F353ACB5-BDE9-49E2-9AEC-048F81C3C649")>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Public Class FAREC_RVL_PRT_inner
        Inherits ExchangeBaseDoc

        ''' <summary>
        ''' As a non-nullable Date, this holds Date's default value until set. IsRequired makes
        ''' deserialization fail when the element is absent.
        ''' </summary>
        <DataMember(IsRequired:=True, Order:=0)>
        <DateValidator(False)>
        Public Property DocumentDate As Date

        <DataMember(IsRequired:=False, Order:=1)>
        <StringValidator(13, False, TrimMode.All)>
        Public Property DocumentNumber As String = String.Empty

        <DataMember(IsRequired:=True, Order:=2)>
        <StringValidator(12, True, TrimMode.All)>
        Public Property InvNumCode As String = String.Empty

        <DataMember(IsRequired:=True, Order:=3)>
        <StringValidator(3, True, TrimMode.All)>
        Public Property Department As String = String.Empty

        <DataMember(IsRequired:=True, Order:=4)>
        <StringValidator(12, True, TrimMode.All)>
        Public Property ResponsePersonCode As String = String.Empty

        <DataMember(IsRequired:=False, Order:=5)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property AnalyticGroup1 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=6)>
        <StringValidator(12, False, TrimMode.All)>
        Public Property AnalyticGroup2 As String = String.Empty

        <DataMember(IsRequired:=False, Order:=7)>
        <StringValidator(255, False, TrimMode.All)>
        Public Property Comment As String = String.Empty

    End Class

End Namespace
