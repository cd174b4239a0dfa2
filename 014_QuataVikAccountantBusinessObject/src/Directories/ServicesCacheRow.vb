' Holds one service's cached data as a read-only snapshot set by the constructor.
' GetReferenceValue answers the listed Serv-prefixed names from the fixed properties and sends any
' other name, with its first four characters removed, to the base ExtendableRow indexer. Unlike
' the partner cache row, it implements no key-matching interface.
Imports QuataVik.Core
Imports QuataVik.Core.MetaData

Namespace Directories
    Public Class ServicesCacheRow
        Inherits ExtendableRow

        Private mServID As Integer
        Public ReadOnly Property ServID() As Integer
            Get
                Return mServID
            End Get
        End Property

        Private mServCode As String
        Public ReadOnly Property ServCode() As String
            Get
                Return mServCode
            End Get
        End Property

        Private mCaption As String
        Public ReadOnly Property Caption() As String
            Get
                Return mCaption
            End Get
        End Property

        Private mUnit As String
        Public ReadOnly Property Unit() As String
            Get
                Return mUnit
            End Get
        End Property

        Private mUnitBrief As String
        Public ReadOnly Property UnitBrief() As String
            Get
                Return mUnitBrief
            End Get
        End Property

        Private mCPACode As String
        Public ReadOnly Property CPACode() As String
            Get
                Return mCPACode
            End Get
        End Property

        Private mSyntAcc As String
        Public ReadOnly Property SyntAcc() As String
            Get
                Return mSyntAcc
            End Get
        End Property

        Private mBarCode As String
        Public ReadOnly Property BarCode() As String
            Get
                Return mBarCode
            End Get
        End Property

        Private mFullCaption As String
        Public ReadOnly Property FullCaption() As String
            Get
                Return mFullCaption
            End Get
        End Property

        Private mVAT As Boolean
        Public ReadOnly Property VAT() As Boolean
            Get
                Return mVAT
            End Get
        End Property

        Private mb2bPublished As Boolean
        Public ReadOnly Property B2BPublished() As Boolean
            Get
                Return mb2bPublished
            End Get
        End Property

        Private mBody As String
        Public ReadOnly Property Body() As String
            Get
                Return mBody
            End Get
        End Property

        ''' <summary>
        ''' Price and RetailPrice are separate Decimals with no relation enforced between them.
        ''' </summary>
        Private mPrice As Decimal
        Public ReadOnly Property Price() As Decimal
            Get
                Return mPrice
            End Get
        End Property

        Private mRetailPrice As Decimal
        Public ReadOnly Property RetailPrice() As Decimal
            Get
                Return mRetailPrice
            End Get
        End Property

        ''' <summary>
        ''' Arguments are stored as given, with no checks; servName and servFullName become Caption
        ''' and FullCaption. vat and b2bPublished are adjacent Booleans, and price and retailPrice
        ''' adjacent Decimals, so a positional call that swaps either pair still compiles.
        ''' </summary>
        Public Sub New(ByVal servID As Integer, ByVal servCode As String, ByVal servName As String, ByVal servFullName As String, ByVal unit As String,
                       ByVal unitBrief As String, ByVal cpaCode As String, ByVal syntAcc As String, ByVal barCode As String, ByVal vat As Boolean, ByVal b2bPublished As Boolean, ByVal body As String,
                       ByVal price As Decimal, ByVal retailPrice As Decimal, ByVal schema As ExtendableRowSchema)
            MyBase.New(schema)
            mServID = servID
            mServCode = servCode
            mCaption = servName
            mFullCaption = servFullName
            mUnit = unit
            mUnitBrief = unitBrief
            mCPACode = cpaCode
            mSyntAcc = syntAcc
            mBarCode = barCode
            mVAT = vat
            mb2bPublished = b2bPublished
            mBody = body
            mPrice = price
            mRetailPrice = retailPrice
        End Sub

        ''' <summary>
        ''' ServID, Unit, B2BPublished and Body have no case. So ServUnit reaches the base indexer
        ''' as Unit while ServUnitBrief is answered here. Price, RetailPrice and VAT come back
        ''' boxed.
        ''' </summary>
        Public Function GetReferenceValue(ByVal name As String) As Object
            Select Case name
                Case "ServCode"
                    Return ServCode
                Case "ServCaption"
                    Return Caption
                Case "ServFullCaption"
                    Return FullCaption
                Case "ServUnitBrief"
                    Return UnitBrief
                Case "ServPrice"
                    Return Price
                Case "ServRetailPrice"
                    Return RetailPrice
                Case "ServCPACode"
                    Return CPACode
                Case "ServSyntAcc"
                    Return SyntAcc
                Case "ServBarCode"
                    Return BarCode
                Case "ServVAT"
                    Return VAT
            End Select
            ' Serv has four characters, so ServID becomes ID. Any name shorter than four
            ' characters throws ArgumentOutOfRangeException, and Nothing throws
            ' NullReferenceException.
            Return Me(name.Substring("Serv".Length))
        End Function
    End Class
End Namespace
