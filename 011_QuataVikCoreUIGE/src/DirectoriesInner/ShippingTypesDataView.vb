' Defines three inner directory views of code/caption rows: shipping types, shipping cost types
' and transport types. Each constructor first sets its provider from BOSExtension, passing along
' its option flag if it has one. It then adds a Code column and a Caption column and keeps their
' source properties as the value and comment members. Caption returns a localized title from
' resources, while Name returns a fixed string that does not change with the language.
Imports QuataVik.Core
Imports QuataVik.Core.DirectoriesInner
Imports QuataVik.Core.GE.Common.GECommon
Imports QuataVik.Core.UI.DirectoriesInner

Namespace DirectoriesInner

    Public Class ShippingTypesDataView
        Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

        ''' <summary>
        ''' IsExtented defaults to False and is only forwarded to the provider factory, so a
        ''' parameterless call passes False.
        ''' </summary>
        Public Sub New(Optional ByVal IsExtented As Boolean = False)
            MyBase.DataProvider = BOSExtension.GetShippingTypesDataProviderInnerDir(IsExtented)
            With MyBase.Columns
                piValueMember = MyBase.GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
                piCommentMember = MyBase.GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return Global.QuataVik.Core.GE.Resources.ShippingTypes
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "ShippingTypes"
            End Get
        End Property
    End Class

    Public Class ShippingCostsTypesDataView
        Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

        Public Sub New()
            ' There are no options here, so every instance of this view is built from the same
            ' provider call.
            MyBase.DataProvider = BOSExtension.GetShippingCostsTypesDataProviderInnerDir()
            With MyBase.Columns
                piValueMember = MyBase.GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
                piCommentMember = MyBase.GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return Global.QuataVik.Core.GE.Resources.ShippingCostsTypes
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "ShippingCostsTypes"
            End Get
        End Property
    End Class

    Public Class TransportTypesDataView
        Inherits DataViewInnerDirectories(Of CodeCaptionPairsRow, BusinessObjectsServerBase)

        ''' <summary>
        ''' IncludeCarsCarrier defaults to True, unlike the flag on ShippingTypesDataView, so the
        ''' parameterless constructor passes True to the provider factory.
        ''' </summary>
        Public Sub New(Optional ByVal IncludeCarsCarrier As Boolean = True)
            MyBase.DataProvider = BOSExtension.GetTransportTypesDataProviderInnerDir(IncludeCarsCarrier)
            With MyBase.Columns
                piValueMember = MyBase.GetPropertyInfo(.Add("Code", Core.Resources.Code).Source)
                piCommentMember = MyBase.GetPropertyInfo(.Add("Caption", Core.Resources.Name).Source)
            End With
        End Sub

        Public Overrides Function Caption() As String
            Return Global.QuataVik.Core.GE.Resources.TransportTypes
        End Function

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "TransportTypes"
            End Get
        End Property
    End Class
End Namespace
