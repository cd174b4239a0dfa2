' Holds special dates and monthly time sheets, either empty for COM creation or converted from a
' b2b calendar by the Friend constructor. COM clients reach the dates through SpecialDatesCom, a
' lazily built wrapper that owns its own copy.
Imports System.Runtime.InteropServices
<Guid("D4DA16E2-A729-4BD2-B6FB-F326E7957665")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class Calendar
    <ComVisible(False)> Public SpecialDates As Generic.Dictionary(Of Date, DayType)
    Public TimeSheet As TimeSheet()
    Private mSpecialDatesCom As SpecialDatesComWrapper

    Public ReadOnly Property SpecialDatesCom As SpecialDatesComWrapper
        Get
            ' Built once by copying the dictionary, so later changes to SpecialDates are not seen
            ' here and wrapper edits do not reach SpecialDates. If SpecialDates is Nothing, the
            ' copy throws.
            If mSpecialDatesCom Is Nothing Then
                mSpecialDatesCom = New SpecialDatesComWrapper(SpecialDates)
            End If
            Return mSpecialDatesCom
        End Get
    End Property

    Public Sub New()
        SpecialDates = Nothing
        TimeSheet = Nothing
    End Sub
    Friend Sub New(b2bCalendar As QuataVik.b2b.b2b.Calendar)
        Dim timeSheetList As New Generic.List(Of QuataVik.b2b.TimeSheet)
        Dim tSpeciaDates As New Generic.Dictionary(Of Date, DayType)
        For Each kv As KeyValuePair(Of Date, QuataVik.b2b.b2b.DayType) In b2bCalendar.SpecialDates
            tSpeciaDates.Add(kv.Key, CType(kv.Value, DayType))
        Next
        SpecialDates = tSpeciaDates
        For Each b2bTimeSheet As QuataVik.b2b.b2b.TimeSheet In b2bCalendar.TimeSheet
            timeSheetList.Add(New QuataVik.b2b.TimeSheet(b2bTimeSheet))
        Next
        TimeSheet = timeSheetList.ToArray
    End Sub
End Class
