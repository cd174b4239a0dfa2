' Holds one cached account record, with its code, tree code, caption, parent, type, leaf flag,
' path, currency data and analytic flags. The constructor sets every value once, and read-only
' properties expose them, so a row never changes after it is built. Matched lets callers that use
' IMatchedUpdateKey find the row by its account code. GetReferenceValue turns "Account"-prefixed
' reference names into values: some names map to the fields here, and all other names go to the
' base row's schema items.
Namespace Directories
    Public Class AccountsCacheRow
        Inherits QuataVik.Core.ExtendableRow
        Implements QuataVik.Core.IMatchedUpdateKey

        ''' <summary>
        ''' Account code: Matched compares keys against this value, and it is returned for the
        ''' "AccountAcc" reference name.
        ''' </summary>
        Dim mAcc As String

        Dim mAccCodeForTree As String
        Dim mCaption As String
        Dim mParentAcc As String
        Dim mType As String
        Dim mTypeName As String
        Dim mLeaf As Boolean
        Dim mPath As String
        ''' <summary>
        ''' Number of currencies kept as a Short; CurrString holds the currencies as text and is
        ''' what GetReferenceValue returns for "AccountCurrencies".
        ''' </summary>
        Dim mCountCurr As Short
        Dim mCurrString As String
        Dim mOffBalance As Boolean

        Dim mIdent As Boolean
        Dim mAnalytic1 As Boolean

        Dim mAnalytic2 As Boolean

        Dim mDescrExists As Boolean

        Dim mBody As String

        ''' <summary>
        ''' The key is converted with CStr and compared to the account code with VB string equality,
        ''' under which Nothing and "" compare equal, so a Nothing key matches a row whose code is
        ''' Nothing or empty.
        ''' </summary>
        Public Function Matched(ByVal key As Object) As Boolean Implements QuataVik.Core.IMatchedUpdateKey.Matched
            Return CStr(key) = mAcc
        End Function

        Public ReadOnly Property Acc() As String
            Get

                Return mAcc
            End Get
        End Property

        Public ReadOnly Property AccCodeForTree() As String
            Get
                Return mAccCodeForTree
            End Get
        End Property

        Public ReadOnly Property Caption() As String
            Get
                Return mCaption
            End Get
        End Property

        Public ReadOnly Property ParentAcc() As String
            Get
                Return mParentAcc
            End Get
        End Property

        Public ReadOnly Property Type() As String
            Get
                Return mType
            End Get
        End Property

        Public ReadOnly Property TypeName() As String
            Get
                Return mTypeName
            End Get
        End Property

        Public ReadOnly Property Leaf() As Boolean
            Get
                Return mLeaf
            End Get
        End Property

        Public ReadOnly Property Path() As String
            Get
                Return mPath
            End Get
        End Property

        Public ReadOnly Property CountCurr() As Short
            Get
                Return mCountCurr
            End Get
        End Property
        Public ReadOnly Property CurrString() As String

            Get
                Return mCurrString
            End Get
        End Property

        Public ReadOnly Property OffBalance() As Boolean
            Get
                Return mOffBalance
            End Get
        End Property


        Public ReadOnly Property Ident() As Boolean
            Get
                Return mIdent
            End Get
        End Property

        Public ReadOnly Property Analytic1() As Boolean
            Get
                Return mAnalytic1
            End Get
        End Property

        Public ReadOnly Property Analytic2() As Boolean
            Get
                Return mAnalytic2
            End Get
        End Property

        Public ReadOnly Property DescrExists() As Boolean
            Get
                Return mDescrExists
            End Get
        End Property

        Public ReadOnly Property Body() As String
            Get
                Return mBody
            End Get
        End Property

        ''' <summary>
        ''' Every argument is stored unchanged, with no trimming or validation, so Nothing values
        ''' stay Nothing in the properties.
        ''' </summary>
        Public Sub New(ByVal acc As String,
                       ByVal accCodeForTree As String,
                        ByVal caption As String,
                        ByVal parentAcc As String,
                        ByVal type As String,
                        ByVal typeName As String,
                        ByVal leaf As Boolean,
                        ByVal path As String,
                        ByVal countCurr As Short,
                        ByVal currString As String,
                        ByVal offBalance As Boolean,
                        ByVal ident As Boolean,
                        ByVal analytic1 As Boolean,
                        ByVal analytic2 As Boolean,
                       ByVal descrExists As Boolean,
                        ByVal body As String,
                        ByVal schema As QuataVik.Core.MetaData.ExtendableRowSchema)

            ' The schema must reach the base first, because GetReferenceValue's fallback looks up
            ' named items through it.
            MyBase.New(schema)
            mAcc = acc
            mAccCodeForTree = accCodeForTree
            mCaption = caption
            mParentAcc = parentAcc
            mType = type
            mTypeName = typeName
            mLeaf = leaf
            mPath = path
            mCountCurr = countCurr
            mCurrString = currString
            mOffBalance = offBalance
            mIdent = ident
            mAnalytic1 = analytic1
            mAnalytic2 = analytic2
            mDescrExists = descrExists
            mBody = body
        End Sub

        ''' <summary>
        ''' Only the seven listed names read this class's own fields; Path, Leaf, ParentAcc and the
        ''' other fields cannot be reached by name here and resolve through the base item instead.
        ''' </summary>
        Public Function GetReferenceValue(ByVal name As String) As Object
            Select Case name
                Case "AccountAcc"
                    Return Acc
                Case "AccountCaption"
                    Return Caption
                Case "AccountType"
                    Return Type
                Case "AccountTypeName"
                    Return TypeName
                Case "AccountCurrencies"
                    Return CurrString
                Case "AccountAnalytic1"
                    Return Analytic1
                Case "AccountAnalytic2"
                    Return Analytic2
                Case Else
                    ' The first seven characters ("Account".Length) are dropped whatever they are,
                    ' e.g. "AccountNotes" becomes "Notes". A name of exactly seven characters
                    ' gives "", and a shorter name makes Substring throw
                    ' ArgumentOutOfRangeException.
                    Return MyBase.Item(name.Substring("Account".Length))
            End Select
        End Function
    End Class
End Namespace
