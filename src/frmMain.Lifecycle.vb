' Runs the main form's life cycle for an RFID tag-writing station. On load it sets up logging, the
' run-number validator, shifts, a comms client and a reader, and routes their events to handlers.
' On close it asks before leaving an active run, then releases the reader, the client and GPIO.
' Validating the run number looks it up through the client and fills the item, quantity and
' panel-size labels. Starting tag initialization reads those labels back. _runMode is the shared
' state that gates start/stop clicks, refresh ticks and closing.
Imports NorthernApex.CabineTRACK.CWS.Comm
Imports NorthernApex.Logger
Imports NorthernApex.Windows.Forms
Imports NorthernApex.RFID
Imports NorthernApex.RFID.ThingMagic

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Member Variables"

    ' Form validator for Run # field

    ' RFID reader to use

    ' Our comms client

    'stores panel info looked up by our comms client

    ' Current run mode

    ' Current shift

#End Region

#Region "Initialization"

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)

        MyBase.OnLoad(e)

        ' Show the version
        VersionLabel.Text = String.Format(ResourceStringLookup.GetString(3126), My.Application.Info.Version.ToString())

        CenterToScreen()
        RestoreWindowState()

        GPIO_Start()

        ' Set the log level based on configuration
        If App.Configuration.VerboseLogging Then
            ' Verbose configuration turns on every log level; otherwise logging is switched off
            ' entirely rather than reduced.
            Globals.Logger.LogLevel = LogLevel.All
        Else
            Globals.Logger.LogLevel = LogLevel.None
        End If

        ' The logged text names the chosen mode by picking one of two resource strings on the same
        ' flag.
        Logger.Log(LogLevel.Info, ResourceStringLookup.GetString(3151), If(App.Configuration.VerboseLogging, ResourceStringLookup.GetString(3207), ResourceStringLookup.GetString(3190)))

        'setup our form validator
        _formValidator = New FormValidator
        AddHandler _formValidator.ControlValidated, AddressOf OnControlValidated
        ' Only the run number box is validated, and ValidateRunNumber both checks it and fills the
        ' item, quantity and panel-size labels as a side effect.
        _formValidator.AddCustomValidator(RunNumberTextBox, Nothing, AddressOf ValidateRunNumber, True)

        ' Clear our fields
        CurrentShiftLabel.Text = Nothing
        ' Blanking these labels at start means nothing is shown until a run lookup succeeds.
        MessageValueLabel.Text = Nothing
        CountStatusLabel.Text = Nothing
        NextTagIdValueLabel.Text = Nothing
        ResultValueLabel.Text = Nothing
        ItemNumberValueLabel.Text = Nothing
        QtyValueLabel.Text = Nothing
        PanelSizeValueLabel.Text = Nothing

        ' Disable unallowed modes
        DisableRunModes()
        UpdateReaderStatus()
        UpdateHostStatus()

        ' Reset our run mode
        _runMode = RunModes.Idle

        '--Setup our shift
        _shiftManager = ShiftManager.CreateDefaultManager(App.Configuration.Shift1StartTime, App.Configuration.Shift2StartTime, App.Configuration.Shift3StartTime)
        AddHandler _shiftManager.OnShiftChange, AddressOf OnShiftChanged
        ' The tag manager comes from the shift manager, so it can only be fetched after the shift
        ' manager exists.
        _tagManager = ShiftManager.GetTagManager(_shiftManager)

        'load our data
        UpdateShiftLabel()

        ' Fall back to the default cabinet ID
        If String.IsNullOrEmpty(App.Configuration.StationName) Then

            ' The fallback name is written back to configuration, so later starts reuse it; this
            ' must happen before CreateClient below, which takes the station name.
            App.Configuration.StationName = ResourceStringLookup.GetString(172)

            App.Configuration.Write()

        End If

        ' Create our comms client
        _coreClient = CoreClientControl.CreateClient(App.Configuration.StationName, Globals.SiteComms, App.Configuration.AllowOffline)
        AddHandler _coreClient.ConnectionStatusChanged, AddressOf OnClientConnectionChanged
        AddHandler _coreClient.TagObservationSent, AddressOf OnTagObservationSent
        AddHandler _coreClient.TagObservationStored, AddressOf OnTagObservationStored
        IdleManager.AddControl(_coreClient)
        CoreClientControl.EnableOptions(_coreClient, True, True, True)

        ' Create our RFID reader
        _readerControl = M5eControl.CreateReader

        ' All reader events are wired before antenna and power are set and before the reader is
        ' handed to the idle manager.
        AddHandler _readerControl.ConnectionStatusChanged, AddressOf OnM5eConnectionChanged
        AddHandler _readerControl.ReaderInformationChange, AddressOf OnReaderInformationChanged
        AddHandler _readerControl.StatusChange, AddressOf OnReaderStatusChanged
        AddHandler _readerControl.RFIDProcessTimeout, AddressOf OnRfidProcessTimeout
        AddHandler _readerControl.RFIDTagsRead, AddressOf OnRfidTagsRead
        AddHandler _readerControl.TagWriteResponse, AddressOf OnTagWriteResponse
        AddHandler _readerControl.KillTagResponse, AddressOf OnKillTagResponse
        AddHandler _readerControl.RecodeResponse, AddressOf OnRecodeResponse
        AddHandler _readerControl.RFIDTagRead, AddressOf OnRfidTagRead
        _readerControl.Antenna = Antennas.Antenna1
        _readerControl.TxPower_dBm = App.Configuration.RG900_TxPower_dBm
        IdleManager.AddControl(_readerControl)

        ' Finally, start up the UI in a known state.
        SelectButton(MenuInitTagButton)

    End Sub

#End Region

#Region "Form Closing"

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)

        MyBase.OnClosing(e)

        ' The prompt only appears while a run is active; an idle form closes without asking.
        If _runMode <> RunModes.Idle Then

            ' Get the mode - used in messagbox
            Dim modeMsg As String = If(_runMode = RunModes.TagInitialization, ResourceStringLookup.GetString(3245), ResourceStringLookup.GetString(3222))

            Dim Result As DialogResult = MessageBox.Show(String.Format(ResourceStringLookup.GetString(3282), modeMsg), Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)

            ' Stop automatically?
            Select Case _runMode
                ' The menu button for the current mode is selected whatever the user answered;
                ' e.Cancel is only set afterwards, so answering No keeps the form open.
                Case RunModes.TagInitialization
                    SelectButton(MenuInitTagButton)
                Case RunModes.ReadTags
                    SelectButton(MenuReadTagButton)
                Case RunModes.Idle
                    ' Can't be Idle at this point.
            End Select

            e.Cancel = (Result = DialogResult.No)

        End If

    End Sub

    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)

        MyBase.OnClosed(e)
        SaveWindowState()

        'stop and release our rfid processor
        If _readerControl IsNot Nothing Then
            ' The reader is destroyed before the comms client is shut down.
            M5eControl.DestroyReader(_readerControl)
        End If

        ' Release the comm client
        If _coreClient IsNot Nothing Then
            ' Options are disabled and the observation handlers detached before Disconnect(5000);
            ' the connection-status handler is removed only after it, so status changes raised
            ' while disconnecting still reach OnClientConnectionChanged.
            CoreClientControl.EnableOptions(_coreClient, False, False, False)

            RemoveHandler _coreClient.TagObservationSent, AddressOf OnTagObservationSent
            RemoveHandler _coreClient.TagObservationStored, AddressOf OnTagObservationStored
            _coreClient.Disconnect(5000)
            RemoveHandler _coreClient.ConnectionStatusChanged, AddressOf OnClientConnectionChanged
        End If

        'release the gpio controller
        GPIO_Stop()

    End Sub

#End Region

#Region "Properties"

    Private ReadOnly Property IsReaderEnabled() As Boolean
        Get
            ' A reader that was never created counts as disabled, so start/stop clicks do nothing.
            Return If(_readerControl Is Nothing, False, _readerControl.Enabled)
        End Get
    End Property

#End Region

#Region "Tab Control Logic"

    Private Sub OnTabChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.TabControlEventArgs)

        ' Only switching to the tag initialization page clears the run number and its looked-up
        ' details.
        If e.TabPage Is Me.TagInitializingTabPage Then
            ' Clear our form.
            RunNumberTextBox.Text = Nothing
            ItemNumberValueLabel.Text = Nothing
            ' StartTagInitialization reads these labels, so clearing them stops an old run's item and
            ' quantity from starting a new run.
            QtyValueLabel.Text = Nothing
            PanelSizeValueLabel.Text = Nothing
        End If

    End Sub

    Private Sub OnTagInitStartStopClick(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Clicks are ignored entirely while the reader is disabled.
        If IsReaderEnabled Then
            Select Case _runMode
                Case RunModes.Idle
                    StartTagInitialization()
                Case RunModes.TagInitialization
                    StopTagInitialization(True)
                Case RunModes.ReadTags, RunModes.RecodeTags, RunModes.KillTags, RunModes.RepairFinishTags
                    ' In the other run modes a click only stops the flash timer; the run mode
                    ' itself is left unchanged.
                    FlashCountTimer.Enabled = False
            End Select
            ' Controls are refreshed after every branch, including the Idle start that may not
            ' have changed mode.
            SetRunModeControls()
        End If

    End Sub

    Private Sub OnRefreshTick(ByVal sender As Object, ByVal e As EventArgs)

        ' Each tick rewrites the tag manager's current tag, but only during tag initialization; at
        ' other times ticks do nothing.
        If _readerControl IsNot Nothing AndAlso _runMode = RunModes.TagInitialization Then
            StartWritingTag(_tagManager.CurrentTag)
        End If

    End Sub

    Private Sub WriteNextTag()
        StartWritingTag(_tagManager.CurrentTag)
    End Sub

#End Region

#Region "Validations"

    Protected Function ValidateRunNumber(ByVal Ctrl As Control) As Boolean

        ' The labels are cleared first, so a blank, non-numeric or not-found run number leaves
        ' them empty and StartTagInitialization cannot start.
        ItemNumberValueLabel.Text = Nothing
        QtyValueLabel.Text = Nothing
        PanelSizeValueLabel.Text = Nothing

        Dim Result As Boolean

        ' A blank run number passes validation, but with empty labels no run can start.
        If String.IsNullOrWhiteSpace(Ctrl.Text) Then
            Result = True
        Else

            Dim runNumber As String = Ctrl.Text.Trim()

            ' Only a numeric run number is looked up; a successful lookup fills RfidRecord, whose
            ' fields become the label texts.
            If FormControlValidator.IsNumericCheck(runNumber, ResourceStringLookup.GetString(3385)) Then 'if we get a good value to look up

                'Do a lookup using our client
                If _coreClient.LookupCWSRFIDTag(runNumber, RfidRecord, False, DateTime.MinValue) Then

                    ItemNumberValueLabel.Text = RfidRecord.ItemNumber
                    QtyValueLabel.Text = RfidRecord.Quantity.ToString()

                    ' The panel size is formatted from the record's width and length text.
                    PanelSizeValueLabel.Text = String.Format(ResourceStringLookup.GetString(3432), RfidRecord.PanelWidthASCII, RfidRecord.PanelLengthASCII)

                    Result = True

                Else
                    ' A failed lookup fails validation and leaves the labels blank.
                    Result = False
                End If
            Else
                Result = False
            End If

        End If

        Return Result

    End Function

#End Region

#Region "Run Mode Selection"

    Private Sub StartTagInitialization()

        If _runMode = RunModes.Idle Then

            ' The item number comes from the label the lookup filled, not from the run number box.
            _tagManager.ItemNumber = ItemNumberValueLabel.Text
            _tagManager.StationID = App.Configuration.AWC96_StationId

            ' TagsToWrite comes from the quantity label that a successful run lookup filled in.
            ' Empty, non-numeric, zero or negative values leave the screen Idle and start nothing.
            If Integer.TryParse(QtyValueLabel.Text.Trim(), TagsToWrite) AndAlso TagsToWrite >= 1 Then

                ' For example, a quantity label of " 12 " trims and parses to TagsToWrite = 12 and
                ' the written count restarts at 0; a label of "0" fails the check and nothing
                ' starts.
                TagsWritten = 0

                ' The item number is saved to configuration only once a valid quantity has been
                ' accepted.
                App.Configuration.LastItemNumber = ItemNumberValueLabel.Text

                ' Save it.
                App.Configuration.Write()

                ' The mode is set before the first write is started. A tick or click that comes in
                ' between already sees TagInitialization. Reading starts with an infinite timeout
                ' before WriteNextTag issues the first write.
                SetRunMode(RunModes.TagInitialization)
                ShowNextTag()
                _readerControl.StartReadTag(System.Threading.Timeout.Infinite)
                WriteNextTag()

            End If
        End If

    End Sub

#End Region

End Class
