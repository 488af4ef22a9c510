Imports System.Configuration
Imports System.IO
Imports GarviVio.modDeclaration

Namespace My
    ''' <summary>
    ''' Reads the program's settings from App.config and starts with the splash screen.
    ''' </summary>
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            ' Val yields 0 when the setting is missing or not numeric.
            intApplicationType = Val(ConfigurationManager.AppSettings("intApplicationType"))
            ' A relative strDBPath resolves under the startup folder, and the trailing separator
            ' lets file names be appended directly.
            strDBPath = Path.Combine(Windows.Forms.Application.StartupPath, ConfigurationManager.AppSettings("strDBPath")) & Path.DirectorySeparatorChar
            strConfigDBName = ConfigurationManager.AppSettings("strConfigDBName")
            ' Appending "" turns a missing setting into an empty string instead of Nothing.
            strSchedularFilePath = ConfigurationManager.AppSettings("strSchedularFilePath") & ""
            Me.MainForm = Global.IxbeNor.SplashScreen
        End Sub
    End Class
End Namespace
