''' <summary>
''' Where the settings file lives: a folder under the user's application data.
''' </summary>
Public Class ConfigStore
    Public Shared ReadOnly Property StoragePath As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), AppConfig.AppName)
        End Get
    End Property
End Class
