' Holds one cached entry of the first analytic group directory: code, caption, tree code,
' accumulative flag, path, parent code and caption, and a row timestamp. Values are set once in
' the constructor and then only read through read-only properties. Matched finds the row by its
' code, and GetReferenceValue answers only the code and caption reference names.
Namespace Directories
    Public Class AnalyticGroup1CacheRow
        Implements QuataVik.Core.IMatchedUpdateKey


        ''' <summary>
        ''' Private auto-properties act as backing storage; only the constructor assigns them, which
        ''' keeps the public view read-only.
        ''' </summary>
        Private Property mCode As String
        Private Property mCaption As String
        Private Property mCodeForTree As String
        Private Property mAccumulative As Boolean
        Private Property mPath As String
        Private Property mParentCode As String
        Private Property mParentCaption As String
        ''' <summary>
        ''' The timestamp array is stored by reference, so the caller and this row share the same
        ''' array object.
        ''' </summary>
        Private Property mTS As Byte()

        ''' <summary>
        ''' The CStr-converted key is compared with the Code property; under VB string equality a
        ''' Nothing key matches an empty code.
        ''' </summary>
        Public Function Matched(ByVal key As Object) As Boolean Implements QuataVik.Core.IMatchedUpdateKey.Matched
            Return CStr(key) = Code
        End Function

        Public ReadOnly Property Code As String
            Get
                Return mCode
            End Get
        End Property

        Public ReadOnly Property Caption As String
            Get
                Return mCaption
            End Get
        End Property

        Public ReadOnly Property CodeForTree As String
            Get
                Return mCodeForTree
            End Get
        End Property

        Public ReadOnly Property Accumulative As Boolean
            Get
                Return mAccumulative
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                Return mPath
            End Get
        End Property

        Public ReadOnly Property ParentCode As String
            Get
                Return mParentCode
            End Get
        End Property

        Public ReadOnly Property ParentCaption As String
            Get
                Return mParentCaption
            End Get
        End Property

        Public ReadOnly Property TS() As Byte()
            Get
                Return mTS
            End Get
        End Property

        Public Sub New(ByVal code As String, ByVal caption As String, ByVal codeFortree As String, ByVal accumulative As Boolean, ByVal path As String,
                       ByVal parentCode As String, ByVal parentCaption As String, ByVal ts() As Byte)

            ' No base class is declared, so this calls Object's constructor.
            MyBase.New()

            mCode = code
            mCaption = caption
            mCodeForTree = codeFortree
            mAccumulative = accumulative
            mPath = path
            mParentCode = parentCode
            mParentCaption = parentCaption

            mTS = ts
        End Sub

        Public Function GetReferenceValue(ByVal name As String) As Object

            Select Case name
                Case "AnalyticGroup1Code"
                    Return Code
                Case "AnalyticGroup1Caption"
                    Return Caption
                Case Else
                    ' Unknown names yield an empty string instead of Nothing or an exception, so
                    ' callers always get a string back.
                    Return ""
            End Select

        End Function

    End Class
End Namespace
