' WiX bootstrapper entry point, registered with the engine through the assembly attribute. Run
' builds the setup window, starts detection and shows the window. It then pumps a WPF dispatcher
' until that dispatcher shuts down. Finally it quits the engine with the window's final result.
Imports Microsoft.Tools.WindowsInstallerXml
Imports Microsoft.Tools.WindowsInstallerXml.Bootstrapper

<Assembly: BootstrapperApplication(GetType(SetupUI))>

Public Class SetupUI : Inherits BootstrapperApplication

    Protected Overrides Sub Run()
        Dim Window As SetupWindow = Nothing
        Try
            Window = New SetupWindow(Me)
            Engine.Detect()
            Window.Show()
            System.Windows.Threading.Dispatcher.Run()
            Engine.Quit(Window.FinalResult)
        Catch ex As Exception
            If Window IsNot Nothing Then
                Window.Close()
            Else
                Engine.Quit(1)
            End If
        End Try
    End Sub

End Class
