Imports System.IO
Imports NorthernApex.CabineTRACK.AWC

''' <summary>
''' The settings file, the shifts and the tag serial numbers that the settings keep.
''' </summary>
Public Class SettingsTests

    ' Each test works on settings read fresh from the file; the settings from before it are put
    ' back, in memory and in the file, afterwards.
    Private mSaved As AppConfig

    <SetUp>
    Public Sub UseFreshSettings()
        mSaved = App.Configuration
        App.Configuration = ReadSettings()
    End Sub

    <TearDown>
    Public Sub RestoreSettings()
        App.Configuration = mSaved
        mSaved.Write()
    End Sub

    Private Shared Function ReadSettings() As AppConfig
        Dim settings As New AppConfig()
        settings.Initialize()
        Return settings
    End Function

    <Test>
    Public Sub CorruptSettingsFileIsSetAsideAndDefaultsLoaded()
        Dim configFile As String = Path.Combine(ConfigStore.StoragePath, "AppConfig.XML")
        App.Configuration.Shift1StartTime = New TimeSpan(7, 0, 0)
        App.Configuration.Write()
        Dim good As String = File.ReadAllText(configFile)
        ' Shift1StartTime, 07:00, comes before the value that cannot be read, so it is read before the failure.
        Dim bad As String = good.Replace("""22:00:00""", """late""")
        File.WriteAllText(configFile, bad)

        GetType(App).TypeInitializer.Invoke(Nothing, Nothing)

        Dim backups As String() = Directory.GetFiles(ConfigStore.StoragePath, "Corrupted Configuration Backup *.XML")
        Assert.That(backups.Select(Function(f) File.ReadAllText(f)), Has.Member(bad))
        Array.ForEach(backups, AddressOf File.Delete)
        Assert.That(App.Configuration.Shift1StartTime, [Is].EqualTo(New TimeSpan(6, 0, 0)))
        Assert.That(App.Configuration.CoreEndpointName, [Is].EqualTo("netTcp_Core_bvrfid"))
        Assert.That(ReadSettings().Shift1StartTime, [Is].EqualTo(New TimeSpan(6, 0, 0)), "the defaults are written again")
    End Sub

    <Test>
    Public Sub WrittenSettingsAreReadBack()
        With App.Configuration
            .StationName = "Drawer line 2"
            .Shift2StartTime = New TimeSpan(13, 30, 0)
            .SQLPassword = "s3cret!"
            .Write()
        End With

        Dim settings As AppConfig = ReadSettings()
        Assert.That(settings.StationName, [Is].EqualTo("Drawer line 2"))
        Assert.That(settings.Shift2StartTime, [Is].EqualTo(New TimeSpan(13, 30, 0)))
        Assert.That(settings.SQLPassword, [Is].EqualTo("s3cret!"))
        ' The password is stored encrypted.
        Assert.That(File.ReadAllText(Path.Combine(ConfigStore.StoragePath, "AppConfig.XML")), Does.Not.Contain("s3cret!"))
    End Sub

    <Test>
    Public Sub WindowLocationSurvivesRestart()
        App.Configuration.RG900_SerialNumber = ""
        Dim where As New Point(123, 87)
        Using form As New frmMain()
            form.Show()
            form.Location = where
            form.Close()
        End Using

        App.Configuration = ReadSettings()
        Using form As New frmMain()
            form.Show()
            Assert.That(form.Location, [Is].EqualTo(where))
            form.Close()
        End Using
    End Sub

    <Test>
    Public Sub ShiftIsTheLatestStartBefore()
        Dim shifts As ShiftManager = ShiftManager.CreateDefaultManager(New TimeSpan(6, 0, 0), New TimeSpan(14, 0, 0), New TimeSpan(22, 0, 0))
        Dim day As New DateTime(2026, 3, 10)
        ' Time of day, shift, hours from midnight of the day to the shift's start
        Dim cases(,) As Double = {{3, 3, -2}, {6, 1, 6}, {13.99, 1, 6}, {14, 2, 14}, {21.5, 2, 14}, {23, 3, 22}}
        For i As Integer = 0 To cases.GetUpperBound(0)
            Dim time As DateTime = day.AddHours(cases(i, 0))
            Assert.That(shifts.ShiftAt(time), [Is].EqualTo(CInt(cases(i, 1))), "shift at {0}", time)
            Assert.That(shifts.ShiftStartAt(time), [Is].EqualTo(day.AddHours(cases(i, 2))), "start at {0}", time)
        Next
    End Sub

    <Test>
    Public Sub SerialNumbersCountUpAndRestartEachShift()
        ' The second shift began at the top of this hour, so it stays current through the test.
        Dim hour As Integer = DateTime.Now.Hour
        Dim shifts As ShiftManager = ShiftManager.CreateDefaultManager(New TimeSpan((hour + 16) Mod 24, 0, 0), New TimeSpan(hour, 0, 0), New TimeSpan((hour + 8) Mod 24, 0, 0))
        With App.Configuration
            .AWC96_MfrCode = 5 : .AWC96_FilterValue = 3 : .AWC96_PlantCode = 9 : .AWC96_ProcCode = ProcessCodes.Assembled
            ' The last tag written was number 41 of the shift before.
            .LastStartShiftDateTime = shifts.CurrentShiftStart.AddHours(-8)
            .LastShiftNum = 1
            .LastSerialNumber = 41
        End With
        Dim tags As TagManager = ShiftManager.GetTagManager(shifts)
        tags.ItemNumber = "123456789"
        tags.StationID = 17

        Dim tag As IAWCTag = tags.CurrentTag
        Assert.That({tag.MfrCode, tag.FilterValue, tag.PlantCode, CInt(tag.ProcessCode), tag.StationId, tag.Shift, tag.SerialNumber},
                    [Is].EqualTo({5, 3, 9, CInt(ProcessCodes.Assembled), 17, 2, 1}))
        Assert.That(tag.ItemNumber, [Is].EqualTo("123456789"))
        Assert.That(tags.NextTag().SerialNumber, [Is].EqualTo(2))
        Assert.That(tags.NextTag().SerialNumber, [Is].EqualTo(3))

        ' A restart reads the serial number back from the settings file.
        App.Configuration = ReadSettings()
        Assert.That(ShiftManager.GetTagManager(shifts).CurrentTag.SerialNumber, [Is].EqualTo(3))
    End Sub

End Class
