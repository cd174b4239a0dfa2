Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
''' <summary>
''' Ապրանքային նյութական արժեքների նկարագիր
''' </summary>
<Guid("FFA15180-11A9-446F-81E2-CA6D28B1C586")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class Product
	Public Property Id() As Integer

	''' <summary>
	''' Արտաքին Guid
	''' </summary>
	Public Property Guid() As Guid

	''' <summary>
	''' Ակտորի նույնականացուցիչը
	''' </summary>
	Public Property ActorId() As Integer
	''' <summary>
	''' ԳՄԱ կոդը
	''' </summary>
	Public Property CPA() As String
	''' <summary>
	''' Ապրանքի կարճ կոդը
	''' </summary>
	Public Property Code() As String
	''' <summary>
	''' Ապրանքի անվանումը
	''' </summary>
	Public Property Name() As String
	''' <summary>
	''' Ապրանքի լրակազմ անվանումը
	''' </summary>
	Public Property FullName() As String
	''' <summary>
	''' Ապրանքի կատեգորիան
	''' </summary>
	Public Property Category() As String
	''' <summary>
	''' Ցույց է տալիս, թե արդյոք նյութական ռեսուրսը ծառայություն է
	''' </summary>
	Public Property IsService() As Boolean
	''' <summary>
	''' Ցույց է տալիս, թե արդյոք նյութական արժեքը տեսանելի է արտաքին ցանցի օգտագործողների համար
	''' </summary>
	Public Property WebAccess() As Boolean

	''' <summary>
	''' Արդյոք տվյալ նյութական արտքը ունի պատկեր համակարգում
	''' </summary>
	Public Property HasImage() As Boolean

	''' <summary>
	''' Արդյոք տվյալ նյութական արտքը ունի նկարագրություն համակարգում
	''' </summary>
	Public Property HasDescription() As Boolean

	''' <summary>
	''' Արդյոք տվյալ նյութական արտքը ունի կցված ֆայլեր
	''' </summary>
	Public Property HasAttachment() As Boolean

	''' <summary>
	''' Նյութական արժեքի տեսակը
	''' </summary>
	Public Property State() As ProductState

	''' <summary>
	''' Ապրանքի չափի միավորների ցանկը
	''' </summary>
	Public Property Units() As ProductUnit()

	''' <summary>
	''' Returns a unit with default values; it is not part of Units until it is passed to
	''' AddUnit.
	''' </summary>
	Public Function CreateUnit() As ProductUnit
		Return New ProductUnit
	End Function
	''' <summary>
	''' Ապրանքի չափի միավորի ավելացում է արվում
	''' </summary>
	''' <param name="unit">Ապրանքի չափի միավորի օրինակը</param>
	Public Sub AddUnit(unit As ProductUnit)
		' Grows the array by one element per call and copies the existing units each time, so
		' adding n units costs on the order of n squared copies. A Nothing or empty Units
		' array is replaced by a one-element array. The unit is stored as given, even when it
		' is Nothing.
		If Not Units Is Nothing AndAlso Units.Count > 0 Then
			Dim size As Integer = Units.Count
			ReDim Preserve Units(size)
			Units(size) = unit
		Else
			ReDim Units(0)
			Units(0) = unit
		End If
	End Sub
	''' <summary>
	'''Կանչվում է միայն b2b ինտերֆեյսի կողմից
	''' </summary>
	Friend Sub New(ByVal p As b2b.Product)
		' No source string may be Nothing: TrimEnd on a Nothing string throws
		' NullReferenceException before the object is fully built.
		Me.Id = p.Id
		Me.Guid = p.Guid
		Me.ActorId = p.ActorId
		Me.CPA = p.CPA.TrimEnd(" "c)
		Me.Code = p.Code.TrimEnd(" "c)
		Me.Name = p.Name.TrimEnd(" "c)
		Me.FullName = p.FullName.TrimEnd(" "c)
		Me.Category = p.Category.TrimEnd(" "c)
		Me.IsService = p.IsService
		Me.WebAccess = p.WebAccess
		Me.HasImage = p.HasImage
		Me.HasDescription = p.HasDescription
		Me.HasAttachment = p.HasAttachment
		' The enum conversion does not validate, so a source value with no ProductState member
		' is kept as its raw number.
		Me.State = CType(p.State, ProductState)
		' Units is never Nothing after this constructor; a missing or empty source list gives
		' a zero-length array.
		Me.Units = New ProductUnit() {}
		If Not p.Units Is Nothing AndAlso p.Units.Count > 0 Then
			ReDim Me.Units(p.Units.Count - 1)
			Dim i As Integer = 0
			For Each u As b2b.ProductUnit In p.Units
				Me.Units(i) = New ProductUnit(u)
				i += 1
			Next u
		End If
	End Sub
	''' <summary>
	'''Կանչվում է միայն b2bSubscriber ինտերֆեյսի կողմից
	''' </summary>
	Friend Sub New(ByVal p As b2bSubscriber.Product)
		' Maps the same fields as the b2b constructor and also requires that no source string
		' is Nothing.
		Me.Id = p.Id
		Me.Guid = p.Guid
		Me.ActorId = p.ActorId
		Me.CPA = p.CPA.TrimEnd(" "c)
		Me.Code = p.Code.TrimEnd(" "c)
		Me.Name = p.Name.TrimEnd(" "c)
		Me.FullName = p.FullName.TrimEnd(" "c)
		Me.Category = p.Category.TrimEnd(" "c)
		Me.IsService = p.IsService
		Me.WebAccess = p.WebAccess
		Me.HasImage = p.HasImage
		Me.HasDescription = p.HasDescription
		Me.HasAttachment = p.HasAttachment
		Me.State = CType(p.State, ProductState)
		Me.Units = New ProductUnit() {}
		If Not p.Units Is Nothing AndAlso p.Units.Count > 0 Then
			ReDim Me.Units(p.Units.Count - 1)
			Dim i As Integer = 0
			For Each u As b2bSubscriber.ProductUnit In p.Units
				Me.Units(i) = New ProductUnit(u)
				i += 1
			Next u
		End If
	End Sub
	''' <summary>
	''' COM clients need a public parameterless constructor to create the class. Strings start
	''' empty rather than Nothing, and Units starts as a zero-length array.
	''' </summary>
	Public Sub New()
		Me.Id = 0
		Me.Guid = Guid.Empty
		Me.ActorId = 0
		Me.CPA = ""
		Me.Code = ""
		Me.Name = ""
		Me.FullName = ""
		Me.Category = ""
		Me.IsService = False
		Me.WebAccess = False
		Me.HasImage = False
		Me.HasDescription = False
		Me.HasAttachment = False
		Me.State = ProductState.Basic
		Me.Units = New ProductUnit() {}
	End Sub
End Class
''' <summary>
''' Ապրանքի չափի միավորի նկարագիր
''' </summary>
<Guid("D7B69C70-948C-4E1D-AB02-E7B62756446F")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class ProductUnit

	Public Property UnitId() As Int16

	Public Property Name() As String

	Public Property HasFraction() As Boolean
	''' <summary>
	''' Սահմանվում է, եթե Գործողություն միավորը հիմնական միավորը կարող է.
	''' </summary>

	Public Property isDefault() As Boolean

	''' <summary>
	''' Apply չափի կողմի բարի կոդը
	''' </summary>
	Public Property BarCodes() As String()

	''' <summary>
	''' Apply չափի կողմի բարի կոդ
	''' </summary>
	<ComVisible(True)> _
	Public Sub SetBarCodes(<MarshalAs(UnmanagedType.SafeArray)> ByRef barCodes As String())
		' barCodes must not be Nothing. An empty array gives a zero-length BarCodes array. The
		' elements are copied into a new array, so later changes to the caller's array do not
		' reach this unit.
		ReDim Me.BarCodes(barCodes.Count - 1)
		For i = 0 To barCodes.Count - 1
			Me.BarCodes(i) = barCodes(i)
		Next
	End Sub

	Public Sub New()
		Me.UnitId = 0
		Me.Name = ""
		Me.isDefault = False
		' BarCodes starts as Nothing, not as an empty array, so callers must check it before
		' reading Count.
		Me.BarCodes = Nothing
		Me.HasFraction = False
	End Sub

	''' <summary>
	'''Կանչվում է միայն b2b ինտերֆեյսի կողմից
	''' </summary>
	Friend Sub New(ByVal u As b2b.ProductUnit)
		Me.UnitId = u.UnitId
		Me.Name = u.Name.TrimEnd(" "c)
		Me.isDefault = u.IsDefault
		Me.HasFraction = u.HasFraction
		' Nothing and an empty list stay distinct. Nothing stays Nothing, and an empty list
		' becomes a zero-length array through ReDim with upper bound -1.
		If u.BarCodes Is Nothing Then
			Me.BarCodes = Nothing
		Else
			If u.BarCodes.Count = 0 Then
				ReDim Me.BarCodes(-1)
			Else
				ReDim Me.BarCodes(u.BarCodes.Count - 1)
				For i As Integer = 0 To u.BarCodes.Count - 1
					Me.BarCodes(i) = u.BarCodes(i)
				Next
			End If
		End If
	End Sub
	''' <summary>
	'''Կանչվում է միայն b2bSubscriber ինտերֆեյսի կողմից
	''' </summary>
	Friend Sub New(ByVal u As b2bSubscriber.ProductUnit)
		Me.UnitId = u.UnitId
		Me.Name = u.Name.TrimEnd(" "c)
		Me.isDefault = u.IsDefault
		Me.HasFraction = u.HasFraction
		If u.BarCodes Is Nothing Then
			Me.BarCodes = Nothing
		Else
			If u.BarCodes.Count = 0 Then
				ReDim Me.BarCodes(-1)
			Else
				ReDim Me.BarCodes(u.BarCodes.Count - 1)
				For i As Integer = 0 To u.BarCodes.Count - 1
					Me.BarCodes(i) = u.BarCodes(i)
				Next
			End If
		End If
	End Sub
End Class
