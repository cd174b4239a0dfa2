' Loads the stored description of a synthetic account through BOS.CS() and exposes it as RTFText,
' decoded as ASCII; RTFText stays empty when no data comes back.
Option Strict On
Option Explicit On

''' <summary>
''' Класс печати Описания синтетического счета
''' </summary>
Public Class SyntAccDescriptionPrint
    Public Property RTFText As String = ""
    Private mBOS As BusinessObjectsServer
    Private mProvider As Core.Directories.TemplatesDataProvider

    Public Sub New(ByVal SyntAcc As String, ByVal BOS As BusinessObjectsServer)
        Dim data As Byte()
        data = BOS.CS().LoadSyntAccDescr(SyntAcc)
        If Not data Is Nothing Then
            RTFText = System.Text.Encoding.ASCII.GetString(data)
        End If
    End Sub

End Class
