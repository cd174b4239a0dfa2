Namespace Directories

    ''' <summary>
    ''' One row of LOADMCVAL as LoadMCValCache reads it, one property per column.
    ''' </summary>
    Public Class LoadMCValRow
        Public Property NUM As Integer
        Public Property SKLAD As String
        Public Property MTGRP As String
        Public Property MATER As String
        Public Property CURRENCY As String
        Public Property CREDIT As Short
        Public Property DATEBEG As Date
        Public Property DATEEND As Date
        Public Property COUNT As Decimal
        Public Property SUMMAAM As Decimal
        Public Property SUMMA As Decimal
        Public Property AVPRICE As Decimal
        Public Property PAYER As String
        Public Property PASS As String
        Public Property NDOC As String
        Public Property DOCDATE As Date
        Public Property MODULEID As String
        Public Property MODULENUM As String
        Public Property AMCET As String
        Public Property PROJECT As Integer
        Public Property RowOrder As String
        Public Property Promotion As Double
        Public Property Level1 As Double
        Public Property Level2 As Double
        Public Property Level3 As Double
        Public Property Level4 As Double
        Public Property TS As Byte()

        ''' <summary>
        ''' A copy of every field; TS is shared, as it is never changed in place.
        ''' </summary>
        Public Function Clone() As LoadMCValRow
            Return CType(MemberwiseClone(), LoadMCValRow)
        End Function
    End Class

End Namespace
