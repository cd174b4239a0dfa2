' Walks an object graph by reflection and turns its property values into a
' PrintTemplateSubstition. Simple values become keyed atomic substitutions, collection items
' become grid rows, and a property named Img becomes an image substitution. GetPrintSubstitution
' puts a fresh substitution object in the shared pts field, and DoRecursive then descends nested
' class properties, building dotted key prefixes. AddAtomicSubstitution formats each leaf value
' through GetStringValue. Because pts is an instance field, calls on one instance must not
' overlap.
Imports QuataVik.Accountant.BusinessObjects
Imports QuataVik.Core.PrintTemplatesSubstitution
Imports QuataVik.Core
Public Class TemplateBinding
  Public Property DocType As DocumentType
  Public Property RepType As ReportType
  ''' <summary>
  ''' Replaced on every GetPrintSubstitution call, so a result returned earlier is not touched by
  ''' later calls.
  ''' </summary>
  Dim pts As PrintTemplateSubstition
  Public Function GetPrintSubstitution(ByVal Source As Object) As PrintTemplateSubstition
    pts = New PrintTemplateSubstition()
    FillSubstitution(Source)
    Return pts
  End Function

  Private Sub FillSubstitution(ByVal sourceDoc As Object)
    DoRecursive(sourceDoc.GetType, sourceDoc, "", -1)
  End Sub

  Private Sub DoRecursive(ByVal tType As Type, ByVal sourceDoc As Object, ByVal sTypePrephix As String, ByVal RowNum As Integer)
    Dim sPrephix As String
    ' Properties are read from the runtime type of sourceDoc, not from tType.
    For Each aProperty As System.Reflection.PropertyInfo In sourceDoc.GetType.GetProperties
      sPrephix = aProperty.Name
      ' Sealed types such as String, Date and Decimal are leaves; String is also IEnumerable but
      ' is caught here first.
      If aProperty.PropertyType.IsSealed Then
        AddAtomicSubstitution(sPrephix, aProperty.GetValue(sourceDoc, Nothing), sTypePrephix, RowNum, aProperty.PropertyType)
      ElseIf GetType(System.Collections.IEnumerable).IsAssignableFrom(aProperty.PropertyType) Then
        Dim listValue As Object = aProperty.GetValue(sourceDoc, Nothing)
        If listValue Is Nothing Then Continue For
        Dim list As IEnumerable = CType(listValue, IEnumerable).Cast(Of Object)()
        Dim i As Integer = 0
        If sTypePrephix <> "" Then
          sPrephix = sTypePrephix & "." & sPrephix
        End If
        ' Columns are declared only the first time a prefix is seen; later collections with that
        ' prefix only add or overwrite rows.
        If Not pts.GridSubstitutions.Contains(sPrephix) Then
          Dim tGridType As Type = list.GetType().GetGenericArguments()(0)
          pts.GridSubstitutions.Add(sPrephix)
          Dim scrGrid As PrintTemplateSubstitionGrid = pts.GridSubstitutions.Value(sPrephix)
          For Each aCol As System.Reflection.PropertyInfo In tGridType.GetProperties()
            scrGrid.AddColumn(aCol.Name, aCol.Name)
          Next
        End If
        ' Row indexes restart at 0 for each collection, and row properties are formatted directly,
        ' with no recursion into nested objects.
        For Each row In list
          For Each aCol As System.Reflection.PropertyInfo In row.GetType.GetProperties
            AddAtomicSubstitution(aCol.Name, aCol.GetValue(row, Nothing), sPrephix, i, aCol.PropertyType)
          Next
          i += 1
        Next
      ElseIf aProperty.PropertyType.IsClass Then
        ' Builds a dotted path, e.g. prefix "Customer" and property "Address" give
        ' "Customer.Address".
        If sTypePrephix <> "" Then
          sPrephix = sTypePrephix & "." & sPrephix
        End If
        Dim nested As Object = aProperty.GetValue(sourceDoc, Nothing)
        If nested IsNot Nothing Then
          DoRecursive(aProperty.PropertyType, nested, sPrephix, -1)
        End If
      End If
    Next
  End Sub

  Private Sub AddAtomicSubstitution(ByVal sPrephix As String, ByVal p2 As Object, ByVal sTypePrephix As String, ByVal RowNum As Integer, ByVal tType As Type)
    Dim fName As String
    ' The key is the bare name Img, whatever the nesting. Width is fixed at 31.5 and height keeps
    ' the aspect ratio: a 400x200 image gives 31.5*200/400 = 15.75. An unreadable file falls back
    ' to a square.
    If sPrephix = "Img" Then
      fName = GetStringValue(p2, tType, sPrephix)
      Dim h As Double
      Try
        Using img = System.Drawing.Image.FromFile(fName)
          h = 31.5 * img.Height / img.Width
        End Using
      Catch ex As Exception
        h = 31.5
      End Try
      pts.ImageSubstitutions.Add(sPrephix, fName, 31.5, h)
      Exit Sub
    End If
    ' RowNum -1 marks a value outside any grid, so it is keyed by its full dotted path.
    If RowNum = -1 Then
      Dim prSubst As AtomicSubstitutions = pts.AtomicSubstitutions
      If sTypePrephix <> "" Then
        sTypePrephix = sTypePrephix & "." & sPrephix
      Else
        sTypePrephix = sPrephix
      End If
      prSubst.Add(sTypePrephix, GetStringValue(p2, tType, sPrephix))
      Exit Sub
    End If
    ' The grid is created here if it is missing.
    Dim scrGrid As PrintTemplateSubstitionGrid = pts.GridSubstitutions.Value(sTypePrephix)
    If IsNothing(scrGrid) Then
      pts.GridSubstitutions.Add(sTypePrephix)
      scrGrid = pts.GridSubstitutions.Value(sTypePrephix)
    End If
    ' Appends rows until index RowNum exists: RowCount 0 and RowNum 2 give three AddRow calls.
    While scrGrid.RowCount - 1 < RowNum
      scrGrid.AddRow()
    End While
    scrGrid.Value(RowNum, sPrephix) = GetStringValue(p2, tType, sPrephix)
  End Sub

  Private Function GetStringValue(ByVal p2 As Object, ByVal tType As Type, ByVal PropertyName As String) As String
    ' The name check runs before the type check and ignores case, so these two properties always
    ' get 4 decimals.
    If PropertyName.ToLower = "quantity" Then
      Return CType(p2, Decimal).CurrencyFormat(18, 4)
    End If
    If PropertyName.ToLower = "pricewithvat" Then
      Return CType(p2, Decimal).CurrencyFormat(18, 4)
    End If
    Select Case tType
      Case GetType(String)
        Return If(p2 Is Nothing, "", p2.ToString)
      Case GetType(Date)
        Return CType(p2, Date).FormatDDMMYY
      Case GetType(Date?)
        If CType(p2, Date?).HasValue Then
          Return CType(p2, Date).FormatDDMMYY
        Else
          Return ""
        End If
      Case GetType(Decimal)
        ' A zero amount renders as empty text rather than 0.
        If CType(p2, Decimal) = 0 Then
          Return ""
        Else
          Return CType(p2, Decimal).CurrencyFormat(16, 2)
        End If
      Case GetType(Integer)
        ' Integers are converted to Decimal so they share the currency formatting, with no
        ' decimals.
        If CType(p2, Decimal) = 0 Then
          Return ""
        Else
          Return CType(p2, Decimal).CurrencyFormat(16, 0)
        End If
      Case Else
        Return If(p2 Is Nothing, "", p2.ToString)
    End Select
  End Function

End Class
