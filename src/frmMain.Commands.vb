' Drives the form's tag-writing and tag-reading commands and applies changed options. Writing is a
' cycle: StartWritingTag passes CurrentTag to the reader, and HandleWriteTagResult reports the
' outcome. On success it also advances _tagManager and sends an observation through _coreClient,
' then normally calls WriteNextTag. Reading switches between Idle and ReadTags from one button,
' with a timer refreshing tag ages. _runMode gates the commands: each start or stop checks it
' before touching _readerControl. The options handler copies settings before its dialog, then
' rebuilds managers or restarts the reader only for values that differ afterwards.
Imports Westwind.Utilities.Configuration
Imports NorthernApex
Imports NorthernApex.CabineTRACK.AWC
Imports NorthernApex.RFID.EPCglobal
Imports NorthernApex.RFID
Imports NorthernApex.CabineTRACK.CWS.Comm
Imports NorthernApex.Windows.Forms

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Does nothing unless a tag initialization is running. fullStop True also clears the job
    ''' fields (item, run number, quantity, panel size); False keeps them. In both cases focus
    ''' returns to the run number box.
    ''' </summary>
    Private Sub StopTagInitialization(ByVal fullStop As Boolean)
        If _runMode = RunModes.TagInitialization Then
            NextTagIdValueLabel.Text = Nothing
            SetScanning(False)
            SetRunMode(RunModes.Idle)

            If fullStop Then
                ItemNumberValueLabel.Text = Nothing
                RunNumberTextBox.Text = Nothing
                QtyValueLabel.Text = Nothing
                PanelSizeValueLabel.Text = Nothing
            End If
            RunNumberTextBox.Focus()

        End If
    End Sub


    ''' <summary>
    ''' IsStarted picks between a first write and a rewrite; both get a 10000 timeout. The tag must
    ''' be a TDS.EPCEncoding, or DirectCast throws InvalidCastException.
    ''' </summary>
    Private Sub StartWritingTag(ByVal tag As IAWCTag)
        SetScanning(True)

        CurrentTag = tag
        If Not IsStarted Then
            _readerControl.StartWriteTag(10000, DirectCast(tag, TDS.EPCEncoding))
        Else
            _readerControl.StartReWriteTag(10000, DirectCast(tag, TDS.EPCEncoding))
        End If
    End Sub
    Private Sub HandleWriteTagResult(ByVal record As WriteTagRecord)
        If record.Success Then
            SendTagObservation(DirectCast(record.NewTag, IAWCTag))
            TagsWritten += 1
            ' The manager advances before ShowNextTag, so the display moves on to the following ID
            ' rather than the one just written.
            _tagManager.NextTag()
            ResultValueLabel.Text = ResourceStringLookup.GetString(3451)
            ResultValueLabel.ForeColor = Color.Green
            LastTagIdValueLabel.Text = record.NewTag.ToString()

            CurrentTag = Nothing
            ShowNextTag()
            CountStatusLabel.BackColor = Color.Yellow
            FlashCountTimer.Enabled = False
        Else

            ' NoTagFound returns early, so neither the quota check nor WriteNextTag runs for it.
            ' WrongTag leaves ResultValueLabel unchanged and skips to the next tag only when not
            ' IsStarted.
            Select Case record.ErrorCode
                Case WriteTagRecord.TagError.NoTagFound
                    ResultValueLabel.Text = record.FailureMsg
                    ResultValueLabel.ForeColor = Color.Green
                    Return

                Case WriteTagRecord.TagError.MultipleTags
                    ResultValueLabel.Text = String.Format(ResourceStringLookup.GetString(3486), record.FailureMsg)
                    ResultValueLabel.ForeColor = Color.Red
                Case WriteTagRecord.TagError.WrongTag
                    If Not IsStarted Then
                        _tagManager.NextTag()
                    End If

                    ShowNextTag()
                Case WriteTagRecord.TagError.None
                    ResultValueLabel.Text = record.FailureMsg
                    ResultValueLabel.ForeColor = Color.Green
                Case Else
                    ResultValueLabel.Text = String.Format(ResourceStringLookup.GetString(3486), record.FailureMsg)
                    ResultValueLabel.ForeColor = Color.Red
            End Select
        End If
        ' TagsToWrite of 0 means no quota, and every result that gets here goes straight to
        ' WriteNextTag, failures included. Example: with TagsToWrite 5, the fifth success makes
        ' TagsWritten 5 and brings up the Yes/No prompt; No stops scanning and does a full stop.
        If TagsToWrite > 0 And TagsWritten >= TagsToWrite And record.Success Then
            Dim result As DialogResult = MessageBox.Show(ResourceStringLookup.GetString(3503), ResourceStringLookup.GetString(3598), MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If result = DialogResult.Yes Then
                WriteNextTag()
            ElseIf result = DialogResult.No Then
                SetScanning(False)
                StopTagInitialization(True)

            End If
        Else
            WriteNextTag()
        End If
    End Sub
    Private Sub OnReadTagsStartStopClick(ByVal sender As Object, ByVal e As EventArgs)
        ' Clicks are ignored while the reader is disabled.
        If IsReaderEnabled Then
            ' During tag initialization the button is disabled instead of starting a read, so
            ' reading cannot overlap writing.
            Select Case _runMode
                Case RunModes.Idle

                    StartReadingTags()
                Case RunModes.TagInitialization
                    ReadTagsStartStopButton.Enabled = False
                    Exit Select
                Case RunModes.ReadTags

                    StopReadingTags()
            End Select
        End If
    End Sub

    Private Sub OnClearInventoryClick(ByVal sender As Object, ByVal e As EventArgs)
        InventoryListView.Items.Clear()
        ' The list and its count of tags start again from nothing.
        TagsInList = 0
        CountLabel.Text = CStr(TagsInList)

    End Sub

    Private Sub StartReadingTags()
        ' Only Idle starts reading; any other mode leaves the reader untouched.
        If _runMode = RunModes.Idle Then
            SetRunMode(RunModes.ReadTags)
            ' Tag ages are refreshed once every 1000 ms while reading runs.
            InventoryColorUpdateTimer.Interval = 1000
            InventoryColorUpdateTimer.Enabled = True
            ' An infinite timeout keeps the reader reading until StopReadingTags stops it.
            _readerControl.StartReadTag(System.Threading.Timeout.Infinite)
        End If
    End Sub
    Private Sub StopReadingTags()
        If _runMode = RunModes.ReadTags Then
            InventoryColorUpdateTimer.Enabled = False

            ' Waits up to 1500 for the reader to stop before the mode goes back to Idle.
            _readerControl.StopReadTagWithWait(1500)
            SetRunMode(RunModes.Idle)
        End If
    End Sub


    Private Sub OnInventoryColorUpdateTick(ByVal sender As Object, ByVal e As EventArgs)
        UpdateTagAges()
    End Sub

    Private Sub OnMenuButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        MenuContextStrip.Show(MenuButton.PointToScreen(New Point(0, 0)), ToolStripDropDownDirection.AboveRight)
    End Sub


    Private Sub OnOptionsMenuItemClick(ByVal sender As Object, ByVal e As EventArgs)


        ' The configured SQL password has to be entered before the options dialog opens.
        If ValidatePassword(App.Configuration.SQLPassword) Then
            ' The second argument is True whenever any run mode other than Idle is active.
            Dim optionsForm As New frmOptions(_readerControl, _runMode <> RunModes.Idle)
            Try
                ' These copies are taken before the dialog so that its edits show up as
                ' differences from App.Configuration afterwards.
                Dim oldMfrCode As Byte = App.Configuration.AWC96_MfrCode
                Dim oldFilterValue As Byte = App.Configuration.AWC96_FilterValue
                Dim oldProcCode As Byte = App.Configuration.AWC96_ProcCode
                Dim oldPlantCode As Byte = App.Configuration.AWC96_PlantCode

                Dim oldShift1Start As TimeSpan = App.Configuration.Shift1StartTime
                Dim oldShift2Start As TimeSpan = App.Configuration.Shift2StartTime
                Dim oldShift3Start As TimeSpan = App.Configuration.Shift3StartTime
                Dim oldEndpointName As String = App.Configuration.CoreEndpointName

                optionsForm.ShowDialog()

                ' The endpoint name is compared case-insensitively, so a change only in letter
                ' case does not touch the client.
                If String.Compare(App.Configuration.CoreEndpointName, oldEndpointName, True) <> 0 Then
                    _coreClient.EndpointName = App.Configuration.CoreEndpointName
                End If

                ' New shift times rebuild the shift manager, re-attach OnShiftChanged and take a
                ' new tag manager from it. The ElseIf covers changed AWC96 codes, which only need
                ' a new tag manager from the existing shift manager. If both change, the first
                ' branch already covers the codes.
                If App.Configuration.Shift1StartTime <> oldShift1Start OrElse _
                   App.Configuration.Shift2StartTime <> oldShift2Start OrElse _
                   App.Configuration.Shift3StartTime <> oldShift3Start Then
                    _shiftManager = ShiftManager.CreateDefaultManager(App.Configuration.Shift1StartTime, App.Configuration.Shift2StartTime, App.Configuration.Shift3StartTime)
                    AddHandler _shiftManager.OnShiftChange, AddressOf OnShiftChanged
                    UpdateShiftLabel()
                    _tagManager = ShiftManager.GetTagManager(_shiftManager)
                ElseIf App.Configuration.AWC96_MfrCode <> oldMfrCode OrElse _
                       App.Configuration.AWC96_FilterValue <> oldFilterValue OrElse _
                       App.Configuration.AWC96_ProcCode <> oldProcCode OrElse _
                       App.Configuration.AWC96_PlantCode <> oldPlantCode Then
                    _tagManager = ShiftManager.GetTagManager(_shiftManager)
                End If
                ' Example: connected to serial A while the settings now say B (compared
                ' case-insensitively), the reader is stopped. The next block then starts it with
                ' B.
                If _readerControl.IsConnected Then
                    If Not IsReaderEnabled OrElse String.Compare(_readerControl.SerialNumber, App.Configuration.RG900_SerialNumber, True) <> 0 Then
                        _readerControl.Stop(2000)
                    End If
                End If
                If Not _readerControl.IsConnected Then
                    _readerControl.SerialNumber = App.Configuration.RG900_SerialNumber
                    _readerControl.Start()
                End If

                ' Transmit power is applied each time the dialog closes, whether it changed or
                ' not.
                _readerControl.TxPower_dBm = App.Configuration.RG900_TxPower_dBm

            Finally
                ' The dialog is disposed even if one of the reader or manager calls above throws.
                If optionsForm IsNot Nothing Then
                    optionsForm.Dispose()
                End If
            End Try
        End If
    End Sub
    Private Sub OnFormShown(ByVal sender As Object, ByVal e As EventArgs)
        IdleManager.Start(Me)
    End Sub
    ''' <summary>
    ''' RfidRecord must already be set, or reading its warehouse throws a NullReferenceException.
    ''' The tag has the same TDS.EPCEncoding requirement as in StartWritingTag.
    ''' </summary>
    Private Sub SendTagObservation(ByVal tag As IAWCTag)
        ' The observation is stamped with local time, and ReaderId and Antenna are fixed at 1.
        Dim observation As New TagObservation()
        observation.Timestamp = DateTime.Now
        observation.Warehouse = RfidRecord.WareHouse
        observation.RunNumber = RfidRecord.RunNumber
        observation.StationName = App.Configuration.StationName
        observation.ObsType = TagObservation.ObservationType.TagWritten
        observation.ReaderId = 1
        observation.Antenna = 1
        observation.Tag = DirectCast(tag, TDS.EPCEncoding)
        _coreClient.SendTagObservation(observation)
    End Sub
    Private Sub UpdateShiftLabel()
        ' The resource string receives the current shift as placeholder 0 and its start time as
        ' placeholder 1.
        Dim format As String = ResourceStringLookup.GetString(3623)
        CurrentShiftLabel.Text = String.Format(format, _shiftManager.CurrentShift, _shiftManager.CurrentShiftStart)

    End Sub
End Class
