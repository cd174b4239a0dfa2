' After deserialization, turns null string properties into empty strings when their single
' DataMember attribute is not required; DocumentsListRow, whose members are all required, keeps
' its nulls.
Imports System.Reflection
Imports System.Runtime.Serialization
<DataContract([Namespace]:="http://www.quatavik.am/Accountant/6.0")>
Public MustInherit Class SerializationBase
	<OnDeserialized>
	Private Sub OnDeserialized(Context As StreamingContext)
		For Each prop As PropertyInfo In Me.GetType().GetProperties()
			If prop.PropertyType Is GetType(String) Then
				If prop.GetValue(Me, Nothing) Is Nothing Then
					Dim dataMemberAttributes() As Object = prop.GetCustomAttributes(GetType(DataMemberAttribute), False)
					If dataMemberAttributes.Length = 1 Then
						' Attributes are read with inherit set to False.
						If Not CType(dataMemberAttributes(0), DataMemberAttribute).IsRequired Then prop.SetValue(Me, "", Nothing)
					End If
				End If
			End If
		Next
	End Sub
End Class
