''' <summary>
''' The start: the settings are loaded before the main window opens.
''' </summary>
Module Program
    Sub Main()
        Dim settings As AppConfig = App.Configuration
        Application.Run(New frmMain())
    End Sub
End Module
