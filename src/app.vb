' Loads the shared configuration once, on first use of App; if the stored file cannot be read, it
' renames that file aside and starts again from defaults.
Imports NorthernApex
Imports Westwind.Utilities.Configuration

Public Class App
    Public Shared Configuration As AppConfig

    Shared Sub New()
        Configuration = New AppConfig()
        Try
            Configuration.Initialize()
        Catch ex As Exception
            ' The configuration file could not be read: set it aside and start over with the defaults
            Dim configFile As String = CType(Configuration.Provider, ConfigurationFileConfigurationProvider(Of AppConfig)).ConfigurationFile
            Dim configFolder As String = IO.Path.GetDirectoryName(configFile)
            Dim backupFile As String
            ' The timestamp uses dots rather than colons, which Windows file names cannot contain,
            ' and the quoted '.XML' is copied as literal text.
            backupFile = IO.Path.Combine(configFolder, "Corrupted Configuration" & " Backup " & Now.ToString("yyyy-MM-dd HH.mm.ss'.XML'"))
            IO.File.Move(configFile, backupFile)
            Configuration = New AppConfig()
            Configuration.Initialize()
            Logger.Log(Logger.LogLevel.Warning, "The configuration file could not be read and was reset to its defaults: {0}", ex)
        End Try
    End Sub
End Class
