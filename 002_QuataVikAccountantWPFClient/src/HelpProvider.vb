' Opens online help in the default browser. Georgian localization goes to its own help site and
' all others go to a general one. A help id, when given, is appended as a page query; local help
' is reported as off.
Imports QuataVik.Core

Public Class HelpProvider
    Private Const DefaultLocalHelpPort As Integer = 8815
    Public Shared Sub Show()
        ' Passing an empty id opens the help index page.
        Show(String.Empty)
    End Sub


    ''' <summary>
    ''' A null, empty or whitespace id opens the index page. Otherwise the id is added after the
    ''' index page as "?id.htm", so "Invoices" asks for Invoices.htm.
    ''' </summary>
    Public Shared Sub Show(HelpID As String)
        If String.IsNullOrWhiteSpace(HelpID) Then
            If SettingsHelper.Localization = Localizations.Georgia Then
                System.Diagnostics.Process.Start("http://help-ge.example/accountant7/index.html")
            Else
                System.Diagnostics.Process.Start("http://help.example/acc7/index.html")

            End If
        Else

            If SettingsHelper.Localization = Localizations.Georgia Then
                System.Diagnostics.Process.Start($"http://help-ge.example/accountant7/index.html?{HelpID}.htm")
            Else
                System.Diagnostics.Process.Start($"http://help.example/acc7/index.html?{HelpID}.htm")

            End If
        End If
    End Sub

    Public Shared ReadOnly Property UseLocalHelp As Boolean
        Get
            Return False
        End Get
    End Property
End Class
