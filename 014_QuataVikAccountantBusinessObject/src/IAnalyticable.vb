''' <summary>
''' Exposes a read-write code and caption for each of two analytic groups.
''' </summary>
Public Interface IAnalyticable
    Property AnalyticGroup1Code() As String
    Property AnalyticGroup1Caption() As String
    Property AnalyticGroup2Code() As String
    Property AnalyticGroup2Caption() As String
End Interface
