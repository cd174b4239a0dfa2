' Extends the constant fee hold document with four more values: a second fee hold code, an
' automatic sum, a percent and a flag for taking confirmed sums. The values travel through the
' document body. FillBody and ParseBody each run the base step first and then write or read the
' four values under fixed key names. PrepareToExport copies the base document data and these
' values into a single exchange record.
Imports QuataVik.Core

Public Class WG_AutoFeeHold
    Inherits WG_ConstFeeHold

#Region "Body"
#Region "Constructors"
    Public Sub New(ByVal bos As BusinessObjectsServer)
        ' Passing Guid.Empty builds a new, unsaved document without loading anything.
        Me.New(bos, Guid.Empty)
    End Sub
    Public Sub New(ByVal bos As BusinessObjectsServer, ByVal isn As Guid)
        MyBase.New(bos)

        ' Defaults are set before Load, so a loaded body overwrites them, while a new document
        ' keeps zero.
        AutoFHSumma = 0
        Percent = 0

        If isn <> Guid.Empty Then
            Load(isn)
        End If

        ' Runs on both paths, after any loading.
        ReloadCaches()
    End Sub
#End Region ' Constructors

#Region "Publics"

#Region "Props"

    Private _SecondFeeHoldCode As String
    Public Property SecondFeeHoldCode() As String
        Get
            Return _SecondFeeHoldCode
        End Get
        Set(ByVal value As String)
            _SecondFeeHoldCode = value
        End Set
    End Property

    Private _AutoFHSumma As Decimal
    Public Property AutoFHSumma() As Decimal
        Get
            Return _AutoFHSumma
        End Get
        Set(ByVal value As Decimal)
            _AutoFHSumma = value
        End Set
    End Property

    Private _Percent As Decimal
    Public Property Percent() As Decimal
        Get
            Return _Percent
        End Get

        Set(ByVal value As Decimal)
            _Percent = value
        End Set
    End Property

    Private _FromConfirmSumms As Boolean
    Public Property FromConfirmSumms() As Boolean
        Get
            Return _FromConfirmSumms
        End Get

        Set(ByVal value As Boolean)
            _FromConfirmSumms = value
        End Set
    End Property
#End Region ' Props

#End Region ' Publics

#Region "Protecteds"

    Protected Overrides Sub FillBody(ByVal bodyWriter As DocumentBodyWriter)
        MyBase.FillBody(bodyWriter)

        ' These key strings must match the ones ParseBody reads, or saved values come back empty.
        bodyWriter.WriteString("SecondFeeHoldCode", SecondFeeHoldCode)
        bodyWriter.WriteDecimal("AutoFHSumma", AutoFHSumma)
        bodyWriter.WriteDecimal("Percent", Percent)
        bodyWriter.WriteBoolean("FromConfirmSumms", FromConfirmSumms)
    End Sub

    Protected Overrides Sub ParseBody(ByVal bodyReader As DocumentBodyReader)
        MyBase.ParseBody(bodyReader)
        With bodyReader
            SecondFeeHoldCode = .GetString("SecondFeeHoldCode")
            AutoFHSumma = .GetDecimal("AutoFHSumma")
            Percent = .GetDecimal("Percent")
            FromConfirmSumms = .GetBoolean("FromConfirmSumms")
        End With
    End Sub

#End Region ' Protecteds

#End Region ' Body

#Region "Header"
#Region "Publics"

    Public Overrides Function PrepareToExport() As Core.Exchange.ExchangeBase()
        Dim obj As New Exchange.WGAutoFeeHold

        CopyDocForExport(obj)

        obj.SecondFeeHoldCode = SecondFeeHoldCode
        ' The exchange record names these fields differently, for example AutoFeeHoldAmount and
        ' FromConfirmedSumms.
        obj.AutoFeeHoldAmount = AutoFHSumma
        obj.Percent = Percent
        obj.FromConfirmedSumms = FromConfirmSumms

        Return New Core.Exchange.ExchangeBase() {obj}
    End Function

#End Region ' Publics

#End Region ' Header

End Class ' WG_AutoFeeHold
