' Converts b2b product records into local Product and ProductUnit objects, trimming text, casting
' state to StateEnum, and building each unit through the ProductUnit constructor.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Namespace b2bSubscriber

    Partial Friend Class Product

        Friend Sub New(p As Global.QuataVik.b2b.Product)
            Me.Id = p.Id
            Me.Guid = p.Guid
            Me.ActorId = p.ActorId
            ' CPA and Category stay unset when the source value is Nothing, while Code, Name and
            ' FullName are trimmed directly and need a value.
            If p.CPA IsNot Nothing Then Me.CPA = p.CPA.Trim
            Me.Code = p.Code.Trim
            Me.Name = p.Name.Trim
            Me.FullName = p.FullName.Trim
            If p.Category IsNot Nothing Then Me.Category = p.Category.Trim
            Me.IsService = p.IsService
            Me.WebAccess = p.WebAccess
            Me.State = CType(p.State, StateEnum)
            ' Units always ends as a list, empty when the source has none.
            Me.Units = New List(Of ProductUnit)
            If p.Units IsNot Nothing AndAlso p.Units.Count > 0 Then
                For Each u In p.Units
                    Me.Units.Add(New ProductUnit(u))
                Next
            End If
        End Sub

    End Class

    Partial Friend Class ProductUnit

        Friend Sub New(u As Global.QuataVik.b2b.ProductUnit)
            Me.UnitId = u.UnitId
            Me.Name = u.Name.Trim
            Me.IsDefault = u.isDefault
            Me.HasFraction = u.HasFraction
            ' Unlike Units, BarCodes is left Nothing for a missing or empty source list.
            If u.BarCodes Is Nothing OrElse u.BarCodes.Count = 0 Then
                Me.BarCodes = Nothing
            Else
                Me.BarCodes = New List(Of String)
                For Each b In u.BarCodes
                    Me.BarCodes.Add(b.Trim)
                Next
            End If
        End Sub

    End Class

End Namespace
