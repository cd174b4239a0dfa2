' Holds one price list line: fixed material fields plus a dictionary of dynamic values keyed by
' lower-case name. Names containing PD_ hold dates and all others hold decimal prices. The default
' indexer reads and writes that dictionary, GetDynamicValue routes PT_ and PD_ names to it and
' other names to the base row, and reference values come from the attached materials cache row.
Namespace Reports
    Public Class PriceListRow
        Inherits QuataVik.Core.ExtendableRow
        Implements QuataVik.Core.IDynamicValue

        Public Property MTID As Integer = -1
        Public Property MTCode As String = ""
        Public Property Caption As String = ""
        Public Property Unit As String = ""
        Public Property Group As String = ""
        Public Property GroupCaption As String = ""
        Public Property Descr As String = ""
        Public Property Image As Byte() = Nothing
        Public Property ImageExists As Boolean = False
        Public Property CurrCode As String = ""
        Public Property PricesStr As String = ""
        ''' <summary>
        ''' Simply exposes MTID.
        ''' </summary>
        Public ReadOnly Property ImgStr As Integer
            Get
                Return MTID
            End Get
        End Property
        Public Property Material As Directories.MaterialsCacheRow


        Default Public Property DynamicValue(name As String) As Object
            Get
                ' Lookups are case-insensitive because keys are stored lower-cased. A missing date
                ' name yields Nothing, and a missing price name yields 0D.
                name = name.ToLower
                If dictionary.ContainsKey(name) Then
                    Return dictionary(name)
                Else
                    Return IIf(name.Contains("PD_".ToLower), Nothing, 0D)
                End If
            End Get
            Set(ByVal value As Object)
                ' The name is checked for "PD_" before lowercasing. Matching names store the value
                ' converted to Date and all others convert it to Decimal, so a value that cannot
                ' convert throws.
                If name.Contains("PD_") Then
                    name = name.ToLower
                    If dictionary.ContainsKey(name) Then
                        dictionary(name) = CType(value, Date)
                    Else
                        dictionary.Add(name, CType(value, Date))
                    End If
                Else
                    name = name.ToLower
                    If dictionary.ContainsKey(name) Then
                        dictionary(name) = CType(value, Decimal)
                    Else
                        dictionary.Add(name, CType(value, Decimal))
                    End If
                End If
            End Set
        End Property

        Public Overrides Function ReferenceValue(Name As String, Source As String) As Object
            ' Returns Nothing when no Material is attached.
            Return Material?.GetReferenceValue(Source)
        End Function


#Region "GetDynamicValue"

        Public Function GetDynamicValue(ByVal name As String) As Object Implements QuataVik.Core.IDynamicValue.GetDynamicValue
            ' Only names containing PT_ or PD_ (case-sensitive) go to the dictionary indexer.
            If name.Contains("PD_") OrElse name.Contains("PT_") Then
                Return Me(name)
            End If
            Return Value(name)
        End Function

#End Region
        Private dictionary As New Dictionary(Of String, Object)


        Public Sub New(schema As QuataVik.Core.MetaData.ExtendableRowSchema)
            MyBase.New(schema)
        End Sub


    End Class

End Namespace
