' Gives COM clients dictionary-style access to a date-to-DayType map by forwarding each call to a
' private Dictionary. Every constructor makes its own dictionary, and the one taking a dictionary
' copies its entries, so changes here never reach the caller's dictionary.
Imports System.Runtime.InteropServices

<Guid("9FDED9E2-7DE5-4B78-A893-A62D9384AF6A")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class SpecialDatesComWrapper
    Private SpecialDates As Generic.Dictionary(Of Date, DayType)
    Public Sub New()
        SpecialDates = New Generic.Dictionary(Of Date, DayType)
    End Sub
    Public Sub New(ByVal capacity As Integer)
        SpecialDates = New Generic.Dictionary(Of Date, DayType)(capacity)
    End Sub
    Public Sub New(ByVal dates As Generic.Dictionary(Of Date, DayType))
        SpecialDates = New Generic.Dictionary(Of Date, DayType)(dates)
    End Sub
    ''' <summary>
    ''' Throws if the date is already present; use Item to replace an entry.
    ''' </summary>
    Public Sub Add(ByVal key As Date, ByVal value As DayType)
        SpecialDates.Add(key, value)
    End Sub
    Public Function ContainsKey(ByVal key As Date) As Boolean
        Return SpecialDates.ContainsKey(key)
    End Function
    ''' <summary>
    ''' Returns a snapshot array that does not follow later changes. Keys and Values read with no
    ''' changes in between line up index by index.
    ''' </summary>
    Public ReadOnly Property Keys() As Date()
        Get
            Return SpecialDates.Keys.ToArray
        End Get
    End Property
    Public Function Remove(ByVal key As Date) As Boolean
        Return SpecialDates.Remove(key)
    End Function
    Public Function TryGetValue(ByVal key As Date, ByRef value As DayType) As Boolean
        Return SpecialDates.TryGetValue(key, value)
    End Function
    Public ReadOnly Property Values() As DayType()
        Get
            Return SpecialDates.Values.ToArray
        End Get
    End Property
    ''' <summary>
    ''' Reading a missing date throws KeyNotFoundException, while setting adds or overwrites.
    ''' </summary>
    Default Public Property Item(Key As Date) As DayType
        Get
            Return SpecialDates.Item(Key)
        End Get
        Set(value As DayType)
            SpecialDates.Item(Key) = value
        End Set
    End Property
    Public Sub Clear()
        SpecialDates.Clear()
    End Sub
    Public ReadOnly Property Count As Integer
        Get
            Return SpecialDates.Count
        End Get
    End Property
End Class
