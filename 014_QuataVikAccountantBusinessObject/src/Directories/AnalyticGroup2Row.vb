' Holds one analytic group as loaded or built by the data provider, adding tree indent,
' accumulative flag, Path and Parent.
Namespace Directories
	Public Class AnalyticGroup2Row
		Inherits CodeCaptionPairsRow
		Property CodeForTree As String = ""
		Property Accumulative As Boolean
		''' <summary>
		''' Ancestor codes and own code joined by "!".
		''' </summary>
		Property Path As String = ""
		Property Parent As String = ""
		Public Function Clone() As AnalyticGroup2Row
			Return New AnalyticGroup2Row With {.Code = Code, .CodeForTree = CodeForTree, .Caption = Caption, .Accumulative = Accumulative, .Path = Path, .Parent = Parent, .TS = TS}
		End Function
	End Class
End Namespace
