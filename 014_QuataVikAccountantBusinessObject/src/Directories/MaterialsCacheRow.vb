' Holds a read-only snapshot of one material. The constructor copies 26 values into private fields
' and passes the schema to ExtendableRow, and the properties only return those fields. MTID,
' MTCode and IsB2BPublished also satisfy IB2BPublishMaterialInfo. GetReferenceValue resolves a
' prefixed reference name to one of these properties or, for names it does not list, to the base
' row's default indexer with the prefix cut off.
Imports System.Data.SqlClient
Imports QuataVik.Core

Namespace Directories

   Public Class MaterialsCacheRow
      Inherits ExtendableRow
      Implements IB2BPublishMaterialInfo

      ''' <summary>
      ''' These fields are assigned only in the constructor, and no member here changes them
      ''' afterwards.
      ''' </summary>
      Private mMTID As Integer
      Private mMTCode As String
      Private mCaption As String
      Private mUnit As String
      Private mUnitBrief As String
      Private mGroup As String
      Private mGroupPath As String
      Private mCPACode As String
      Private mSyntAcc As String
      Private mDescription As String
      Private mBarCode As String
      Private mExternalCode As String
      Private mExpenseMethod As String
      Private mFullCaption As String
      Private mVAT As Boolean
      ''' <summary>
      ''' Backs IsB2BPublished, which is exposed through IB2BPublishMaterialInfo.
      ''' </summary>
      Private mb2bPublished As Boolean '20180817
      ''' <summary>
      ''' Coeff and EcoFeeRate are stored as given, with no range check.
      ''' </summary>
      Private mCoeff As Decimal
      Private mEcoFeeRate As Decimal
      ''' <summary>
      ''' MinQty and MaxQty are stored as passed, and nothing here compares them, so keeping MinQty
      ''' at or below MaxQty is up to the caller.
      ''' </summary>
      Private mMinQty As Decimal
      Private mMaxQty As Decimal
      Private mBody As String '20180817
      Private mPrice As Decimal
      Private mRetailPrice As Decimal
      Private mMTSaleIncomeAcc As String
      Private mMTRetailSaleIncomeAcc As String
      Private mMTSaleExpenseAcc As String

      Public ReadOnly Property MTID() As Integer Implements IB2BPublishMaterialInfo.MTID
         Get
            Return mMTID
         End Get
      End Property

      Public ReadOnly Property MTCode() As String Implements IB2BPublishMaterialInfo.MTCode
         Get
            Return mMTCode
         End Get
      End Property

      ''' <summary>
      ''' Caption holds the constructor's mtName argument, and FullCaption holds its mtFullName
      ''' argument.
      ''' </summary>
      Public ReadOnly Property Caption() As String
         Get
            Return mCaption
         End Get
      End Property

      Public ReadOnly Property FullCaption() As String
         Get
            Return mFullCaption
         End Get
      End Property

      ''' <summary>
      ''' Unit and Group have no case in GetReferenceValue, so "MTUnit" looks up "Unit" in the base
      ''' indexer instead of returning this property.
      ''' </summary>
      Public ReadOnly Property Unit() As String
         Get
            Return mUnit
         End Get
      End Property

      Public ReadOnly Property UnitBrief() As String
         Get
            Return mUnitBrief
         End Get
      End Property

      Public ReadOnly Property Group() As String
         Get
            Return mGroup
         End Get
      End Property

      Public ReadOnly Property GroupPath() As String
         Get
            Return mGroupPath
         End Get
      End Property

      Public ReadOnly Property CPACode() As String
         Get
            Return mCPACode
         End Get
      End Property

      Public ReadOnly Property SyntAcc() As String
         Get
            Return mSyntAcc
         End Get
      End Property

      Public ReadOnly Property Description() As String
         Get
            Return mDescription
         End Get
      End Property

      Public ReadOnly Property BarCode() As String
         Get
            Return mBarCode
         End Get
      End Property

      Public ReadOnly Property ExternalCode() As String
         Get
            Return mExternalCode
         End Get
      End Property

      Public ReadOnly Property ExpenseMethod() As String
         Get
            Return mExpenseMethod
         End Get
      End Property

      Public ReadOnly Property VAT() As Boolean
         Get
            Return mVAT
         End Get
      End Property

      Public ReadOnly Property EcoFeeRate() As Decimal
         Get
            Return mEcoFeeRate
         End Get
      End Property

      Public ReadOnly Property Coeff() As Decimal
         Get
            Return mCoeff
         End Get
      End Property

      Public ReadOnly Property MinQty() As Decimal
         Get
            Return mMinQty
         End Get
      End Property

      Public ReadOnly Property MaxQty() As Decimal
         Get
            Return mMaxQty
         End Get
      End Property


      Public ReadOnly Property IsB2BPublished() As Boolean Implements IB2BPublishMaterialInfo.IsB2BPublished
         Get
            Return mb2bPublished
         End Get
      End Property

      Public ReadOnly Property Body() As String
         Get
            Return mBody
         End Get
      End Property

      ''' <summary>
      ''' Price and RetailPrice are the only Decimal values that GetReferenceValue returns by name,
      ''' as MTPrice and MTRetailPrice.
      ''' </summary>
      Public ReadOnly Property Price() As Decimal
         Get
            Return mPrice
         End Get
      End Property

      Public ReadOnly Property RetailPrice() As Decimal
         Get
            Return mRetailPrice
         End Get
      End Property

      ''' <summary>
      ''' None of the three account codes is listed in GetReferenceValue, so "MTSaleIncomeAcc"
      ''' reaches the base indexer as "SaleIncomeAcc".
      ''' </summary>
      Public ReadOnly Property MTSaleIncomeAcc() As String
         Get
            Return mMTSaleIncomeAcc
         End Get
      End Property

      Public ReadOnly Property MTRetailSaleIncomeAcc() As String
         Get
            Return mMTRetailSaleIncomeAcc
         End Get
      End Property

      Public ReadOnly Property MTSaleExpenseAcc() As String
         Get
            Return mMTSaleExpenseAcc
         End Get
      End Property

      ''' <summary>
      ''' Arguments are positional and many share the String type, so swapping two of them still
      ''' compiles and stores the values in the wrong fields.
      ''' </summary>
      Public Sub New(ByVal mtId As Integer, ByVal mtCode As String, ByVal mtName As String,
                     ByVal mtFullName As String, ByVal unit As String, ByVal unitBrief As String,
                     ByVal group As String, ByVal groupPath As String, ByVal cpaCode As String,
                     ByVal syntAcc As String, ByVal description As String, ByVal barCode As String,
                     ByVal externalCode As String, ByVal expenseMethod As String,
                     ByVal minQty As Decimal, ByVal maxQty As Decimal, ByVal vat As Boolean,
                     ByVal ecoFeeRate As Decimal, ByVal coeff As Decimal, ByVal b2bPublished As Boolean,
                     ByVal body As String, ByVal price As Decimal, ByVal retailPrice As Decimal,
                     ByVal MTSaleIncomeAcc As String, ByVal MTRetailSaleIncomeAcc As String,
                     ByVal MTSaleExpenseAcc As String,
                     ByVal schema As MetaData.ExtendableRowSchema)
         MyBase.New(schema)
         mMTID = mtId
         mMTCode = mtCode
         mCaption = mtName
         mFullCaption = mtFullName
         mGroup = group
         mGroupPath = groupPath
         mCPACode = cpaCode
         mSyntAcc = syntAcc
         mUnit = unit
         mUnitBrief = unitBrief
         mDescription = description
         mBarCode = barCode
         mExternalCode = externalCode
         mExpenseMethod = expenseMethod
         mMinQty = minQty
         mMaxQty = maxQty
         mVAT = vat
         mEcoFeeRate = ecoFeeRate
         mCoeff = coeff
         mb2bPublished = b2bPublished
         mBody = body
         mPrice = price
         mRetailPrice = retailPrice
         ' VB names are case-insensitive, so the right-hand MTSaleIncomeAcc is the parameter,
         ' which shadows the property of the same name; the same holds for the next two lines.
         mMTSaleIncomeAcc = MTSaleIncomeAcc
         mMTRetailSaleIncomeAcc = MTRetailSaleIncomeAcc
         mMTSaleExpenseAcc = MTSaleExpenseAcc
      End Sub

      ''' <summary>
      ''' Twelve names map directly to properties; for example, MTCaption returns Caption and MTVAT
      ''' returns the VAT Boolean. Every other name goes to the base default indexer after its first
      ''' two characters are dropped.
      ''' </summary>
      Public Function GetReferenceValue(name As String) As Object
         Select Case name
            Case "MTCode" : Return MTCode
            Case "MTCaption" : Return Caption
            Case "MTFullCaption" : Return FullCaption
            Case "MTUnitBrief" : Return UnitBrief
            Case "MTPrice" : Return Price
            Case "MTRetailPrice" : Return RetailPrice
            Case "MTCPACode" : Return CPACode
            Case "MTSyntAcc" : Return SyntAcc
            Case "MTVAT" : Return VAT
            Case "MTBarCode" : Return BarCode
            Case "MTExternalCode" : Return ExternalCode
            Case "MTDescription" : Return Description
            ' The prefix is cut by length and not checked: "MTMinQty" becomes "MinQty", but
            ' "Weight" would become "ight". A name shorter than two characters throws
            ' ArgumentOutOfRangeException, and a Nothing name throws NullReferenceException.
            Case Else : Return Me(name.Substring("MT".Length))
         End Select
      End Function
   End Class
End Namespace
