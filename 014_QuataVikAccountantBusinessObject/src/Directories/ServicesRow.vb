' Holds one service directory row on an extendable schema, matched by service ID during updates
' and copyable into a new row.
Imports QuataVik.Core

Namespace Directories


  Public Class ServicesRow
    Inherits ExtendableRow
    Implements IMatchedUpdateKey

    Public Property ServID As Integer
    Public Property ServCode As String = ""
    Public Property Caption As String = ""
    Public Property Unit As String = ""
    Public Property UnitBrief As String = ""
    Public Property CPACode As String = ""
    Public Property SyntAcc As String = ""
    Public Property FullCaption As String = ""
    Public Property UserName As String = ""
    Public Property b2bPublished As Boolean
    Public Property ChangeDate As Date?
    Public Property BarCode As String
    Public Property VAT As Boolean
    Public Property Body As String = ""

    Public Sub New(ByVal schema As MetaData.ExtendableRowSchema)
      MyBase.New(schema)
    End Sub

    ''' <summary>
    ''' The key must convert to an Integer, and CInt throws on a key that does not.
    ''' </summary>
    Public Function Matched(ByVal key As Object) As Boolean Implements IMatchedUpdateKey.Matched
      Return CInt(key) = ServID
    End Function

    ''' <summary>
    ''' Copies the identifying, descriptive, VAT, barcode, B2B and Body values into a new row on the
    ''' same schema. UserName and ChangeDate are not copied, and the result is always a plain
    ''' ServicesRow.
    ''' </summary>
    Public Function Clone() As ServicesRow
      Return New ServicesRow(Schema) With {.ServID = ServID, .ServCode = ServCode, .Caption = Caption,
                                            .Unit = Unit, .UnitBrief = UnitBrief, .CPACode = CPACode, .SyntAcc = SyntAcc,
                                            .FullCaption = FullCaption, .VAT = VAT, .BarCode = BarCode, .b2bPublished = b2bPublished, .Body = Body}
    End Function
  End Class

End Namespace
