''' <summary>
''' The program's start: StartupUri opens the main window.
''' </summary>
Class Application

End Class
