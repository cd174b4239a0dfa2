Imports QuataVik.Accountant.SetupUI
Imports Xunit

Public Class Part004Tests

    ' The Test connection button and a client install's planning both rest on this check.
    <Fact>
    Public Sub SQLCheckConnection_UnreachableServer_ReportsWhy()
        Dim errorobject As String = ""
        Assert.False(SQLCheckConnection("127.0.0.1,1", errorobject))
        Assert.NotEqual("", errorobject)
    End Sub

End Class
