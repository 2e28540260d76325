' Holds the application's persisted settings: reader and antenna options, tag-encoding fields,
' shift and numbering state, station identity, database connection and window placement. Each
' setting is an auto-property whose starting value comes from a matching constant that SetDefaults
' applies. The constructor runs SetDefaults, so a new instance is complete before anything is
' read. The Westwind AppConfiguration base class then loads and saves these properties through the
' provider built in OnCreateDefaultProvider, which keeps one XML file per section.
Imports System.ComponentModel
Imports Westwind.Utilities.Configuration

Public Class AppConfig
    Inherits AppConfiguration

    ''' <summary>
    ''' Friend, so it is visible across the assembly; unlike the DEFAULT_ constants it is not copied
    ''' into any property of this class.
    ''' </summary>
    Friend Const AppName As String = "DrawerEncoder"

#Region "Default Settings"
    Private Const DEFAULT_SettingsUpgraded As Boolean = False
    Private Const DEFAULT_RG900_SerialNumber As String = ""
    ''' <summary>
    ''' Antenna 1 and 21.0 dBm transmit power stay in effect until the stored file supplies other
    ''' values.
    ''' </summary>
    Private Const DEFAULT_RG900_Antenna As Byte = 1
    Private Const DEFAULT_RG900_TxPower_dBm As Double = 21.0

    Private Const DEFAULT_AWC96_MfrCode As Byte = 2
    Private Const DEFAULT_AWC96_FilterValue As Byte = 0
    Private Const DEFAULT_AWC96_ProcCode As Byte = 0
    Private Const DEFAULT_AWC96_PlantCode As Byte = 0
    Private Const DEFAULT_AWC96_StationId As Byte = 0

    Private Const DEFAULT_LastShiftNum As Integer = 0
    ''' <summary>
    ''' UShort holds 0 to 65535, so a fresh configuration starts this stored counter at zero.
    ''' </summary>
    Private Const DEFAULT_LastSerialNumber As UShort = 0
    Private Const DEFAULT_LastItemNumber As String = ""

    Private Const DEFAULT_StationName As String = ""
    Private Const DEFAULT_InstalledResourceCode As String = "VszE3PyWU0sG/AwIowG+JPE7SRSE1dmElTzA26m7uJo="
    Private Const DEFAULT_InstalledResourceCode2 As String = "IuRt0b0Wzqjnj3dIbqMTrD+K8PVMfD9WvHN7IAE8ktQ="
    Private Const DEFAULT_InstalledResourceCode3 As String = "8nGhIr9CMMfCF7TLimb4tDJbnBghYn3KFpJP/zLWqnE="
    Private Const DEFAULT_VerboseLogging As Boolean = False
    Private Const DEFAULT_AllowOffline As Boolean = True
    Private Const DEFAULT_WindowState As FormWindowState = FormWindowState.Normal

    Private Const DEFAULT_SQLInitialCatalog As String = "CWSSnapshot"
    Private Const DEFAULT_SQLIntegratedSecurity As Boolean = False
    ''' <summary>
    ''' Friend rather than Private, unlike its neighbours, so code elsewhere in the assembly can
    ''' read it; SetDefaults assigns it to CoreEndpointName.
    ''' </summary>
    Friend Const CoreEndpointDefault As String = "netTcp_Core_bvrfid"
    Private Const DEFAULT_SQLDataSource As String = "sqlserver.example\SQLExpress"
    Private Const DEFAULT_SQLUser As String = "rfiduser"
    Private Const DEFAULT_SQLPassword As String = "SQL_PASSWORD_PLACEHOLDER"
    Private Const DEFAULT_SQLTableName As String = "RFIDP1L1"

    ''' <summary>
    ''' Nothing for a DateTime in Visual Basic is DateTime.MinValue, so a fresh configuration holds
    ''' that minimum date here.
    ''' </summary>
    Private Shared ReadOnly DEFAULT_LastStartShiftDateTime As DateTime = Nothing
    ''' <summary>
    ''' With 6:00, 14:00 and 22:00 the default day splits into three eight-hour shifts, the third
    ''' running past midnight up to the next 6:00 start.
    ''' </summary>
    Private Shared ReadOnly DEFAULT_Shift1StartTime As TimeSpan = New TimeSpan(6, 0, 0)
    Private Shared ReadOnly DEFAULT_Shift2StartTime As TimeSpan = New TimeSpan(14, 0, 0)
    Private Shared ReadOnly DEFAULT_Shift3StartTime As TimeSpan = New TimeSpan(22, 0, 0)
    Private Shared ReadOnly DEFAULT_Location As Point = New Point(0, 0)
    Private Shared ReadOnly DEFAULT_WindowSize As Size = New Size(796, 551)
#End Region

    ''' <summary>
    ''' Every property gets a value here, before Initialize on the base class overlays whatever the
    ''' stored file holds.
    ''' </summary>
    Public Sub New()
        SetDefaults()
    End Sub

    ''' <summary>
    ''' Public, so an existing instance can also be reset; it only assigns properties and does not
    ''' save, so the reset lasts only until something is written through the base class.
    ''' </summary>
    Public Sub SetDefaults()
        SettingsUpgraded = DEFAULT_SettingsUpgraded
        RG900_SerialNumber = DEFAULT_RG900_SerialNumber
        RG900_Antenna = DEFAULT_RG900_Antenna
        RG900_TxPower_dBm = DEFAULT_RG900_TxPower_dBm

        AWC96_MfrCode = DEFAULT_AWC96_MfrCode
        AWC96_FilterValue = DEFAULT_AWC96_FilterValue
        AWC96_ProcCode = DEFAULT_AWC96_ProcCode
        AWC96_PlantCode = DEFAULT_AWC96_PlantCode
        AWC96_StationId = DEFAULT_AWC96_StationId

        LastStartShiftDateTime = DEFAULT_LastStartShiftDateTime
        LastShiftNum = DEFAULT_LastShiftNum
        LastSerialNumber = DEFAULT_LastSerialNumber
        LastItemNumber = DEFAULT_LastItemNumber

        Shift1StartTime = DEFAULT_Shift1StartTime
        Shift2StartTime = DEFAULT_Shift2StartTime
        Shift3StartTime = DEFAULT_Shift3StartTime

        CoreEndpointName = CoreEndpointDefault
        StationName = DEFAULT_StationName
        InstalledResourceCode = DEFAULT_InstalledResourceCode
        InstalledResourceCode2 = DEFAULT_InstalledResourceCode2
        InstalledResourceCode3 = DEFAULT_InstalledResourceCode3
        VerboseLogging = DEFAULT_VerboseLogging
        AllowOffline = DEFAULT_AllowOffline

        ' Defaults when starting the application
        Location = DEFAULT_Location
        WindowSize = DEFAULT_WindowSize
        WindowState = DEFAULT_WindowState

        SQLDataSource = DEFAULT_SQLDataSource
        SQLInitialCatalog = DEFAULT_SQLInitialCatalog
        SQLIntegratedSecurity = DEFAULT_SQLIntegratedSecurity
        SQLUser = DEFAULT_SQLUser
        SQLPassword = DEFAULT_SQLPassword
        SQLTableName = DEFAULT_SQLTableName
    End Sub

#Region "Properties"
    Public Property SettingsUpgraded As Boolean

    ' RFID Stuff
    Public Property RG900_SerialNumber As String
    Public Property RG900_Antenna As Byte
    Public Property RG900_TxPower_dBm As Double

    'EPCglobal
    Public Property AWC96_MfrCode As Byte
    Public Property AWC96_FilterValue As Byte
    Public Property AWC96_ProcCode As Byte
    Public Property AWC96_PlantCode As Byte
    Public Property AWC96_StationId As Byte

    Public Property LastStartShiftDateTime As DateTime
    Public Property LastShiftNum As Integer
    Public Property LastSerialNumber As UShort
    Public Property LastItemNumber As String

    Public Property Shift1StartTime As TimeSpan
    Public Property Shift2StartTime As TimeSpan
    Public Property Shift3StartTime As TimeSpan

    ' App settings
    Public Property CoreEndpointName As String
    Public Property StationName As String
    Public Property InstalledResourceCode As String
    Public Property InstalledResourceCode2 As String
    Public Property InstalledResourceCode3 As String
    Public Property VerboseLogging As Boolean
    ' Observations are stored while the core server is away
    Public Property AllowOffline As Boolean

    ' DBMS
    Public Property SQLDataSource As String
    Public Property SQLInitialCatalog As String

    Public Property SQLIntegratedSecurity As Boolean
    Public Property SQLUser As String
    Public Property SQLPassword As String
    Public Property SQLTableName As String

    ' The window's location on the screen
    Public Property Location As Point

    ' The window's size
    Public Property WindowSize As Size

    ' The window's state (minimized, normal, maximized)
    <DefaultValue(FormWindowState.Normal)>
    Public Property WindowState As FormWindowState

#End Region

    ''' <summary>
    ''' The base class calls this when it needs a storage provider for the named section. It creates
    ''' the storage folder first, because the provider writes its XML file there, then builds a file
    ''' provider typed to AppConfig.
    ''' </summary>
    Protected Overrides Function OnCreateDefaultProvider(ByVal sectionName As String, ByVal configData As Object) As IConfigurationProvider
        If Not IO.Directory.Exists(ConfigStore.StoragePath) Then _
            IO.Directory.CreateDirectory(ConfigStore.StoragePath)

        Dim provider As New ConfigurationFileConfigurationProvider(Of AppConfig)() With {.ConfigurationSection = sectionName}
        With provider
            ' Each section gets its own XML file, named after it, in the storage folder.
            .ConfigurationFile = IO.Path.Combine(ConfigStore.StoragePath, sectionName & ".XML")
            ' Only these two properties, given as a comma-separated list, are written encrypted
            ' with the key on the next line; all other settings are stored as readable XML.
            .PropertiesToEncrypt = "SQLUser,SQLPassword"
            .EncryptionKey = "ENCRYPTION_KEY_PLACEHOLDER"
        End With
        Return provider
    End Function

End Class
