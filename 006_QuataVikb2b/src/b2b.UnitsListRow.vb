Imports System.Runtime.InteropServices

<Guid("C6421BB3-0B4C-42A9-BE40-80FB3DA3B426")> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
<ComVisible(True)> _
Public Class UnitsListRow
	Public Property Id() As Short
	''' <summary>
	''' Անվանումը
	''' </summary>
	Public Property Name() As String
	''' <summary>
	''' Արդյոք չափման միավորը համակարգային կարգավորածների է թե ներդրած գործողության կողմից
	''' </summary>
	Public Property isSystem() As Boolean

	Friend Sub New(ByVal u As QuataVik.b2b.b2b.Unit)
		Id = u.Id
		Name = u.Name
		' isSystem is True exactly when the source unit's ActorId is zero, and False when
		' it is non-zero.
		isSystem = u.ActorId = 0
	End Sub

	Public Sub New()
		Id = 0
		Name = ""
		isSystem = False
	End Sub


End Class
