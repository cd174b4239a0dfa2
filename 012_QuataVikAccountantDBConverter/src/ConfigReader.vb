Imports System.Configuration

''' <summary>
''' Reads the program's settings from its config file (app.config).
''' </summary>
Public Module ConfigReader

    ''' <summary>
    ''' The SQL server the window connects to first; empty when the config names none.
    ''' </summary>
    Public ReadOnly Property DBServer As String
        Get
            Return If(ConfigurationManager.AppSettings("DBServer"), "")
        End Get
    End Property

End Module
