' Fills a printable fixed-asset record from an InvNum, once, in the constructor after the base
' FAMovePrint setup. Supplier details come from the partner cache and the type caption from the
' fixed-asset types cache; the text fields are trimmed.
Imports QuataVik.Accountant.BusinessObjects.PrintUtils

Public Class FAPPPPrint
    Inherits FAMovePrint

    Public Property Supplier As SupplierInfo
    Public Property Name As String = ""
    Public Property FullName As String = ""
    Public Property FABrand As String = ""
    Public Property FAPassport As String = ""
    Public Property QntUnit As String = Resources.Resources.QntUnitPiece
    Public Property Quantity As Decimal = 1
    Public Property Price As Decimal = 0
    Public Property Value As Decimal = 0
    Public Property FAType As String = ""
    Public Property FASerialNumber As String = ""
    Public Property FAInvNum As String = ""
    Public Sub New(ByVal FAPPP_OR_FAPUR As InvNum, ByVal BOS As BusinessObjectsServer)
        MyBase.New(FAPPP_OR_FAPUR, BOS)
        Supplier = New SupplierInfo()
        With FAPPP_OR_FAPUR
            Name = .Caption
            FullName = .FullCaption.Trim()
            ' With a blank partner code, Supplier stays an empty SupplierInfo; if the code is set
            ' but no cache row is found, only SyntAcc and Code are filled.
            If Not String.IsNullOrWhiteSpace(.PartnerCode) Then
                Dim PR As Directories.PartnersCacheRow = BOS.Cache.Partners.GetPartnerByCode(.PartnerCode, True)
                If PR IsNot Nothing Then
                    ' Falls back to the short caption when the full caption is blank.
                    Supplier.FullName = If(String.IsNullOrWhiteSpace(PR.FullCaption), PR.Caption, PR.FullCaption)
                    Supplier.Name = PR.Caption
                    Supplier.PhoneNumber = PR.Phone
                End If
                Supplier.SyntAcc = .PartnerSyntAcc
                Supplier.Code = .PartnerCode
            End If
            FABrand = .Brand.Trim()
            FAPassport = .Passport.Trim()
            Price = .FinBalSum
            ' Value equals Price because Quantity keeps its default of one piece.
            Value = Price
            Dim FAT As Directories.FATypesCacheRow = BOS.Cache.FATypes.GetFATypeByCode(.Type, True)
            ' FAType stays empty when the type code has no cache row.
            If FAT IsNot Nothing Then FAType = FAT.Caption
            FASerialNumber = .SerialNum.Trim()
            FAInvNum = .InvNumCode.Trim()
        End With
    End Sub
End Class
