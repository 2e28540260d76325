Imports NorthernApex
Imports NorthernApex.CabineTRACK
Imports NorthernApex.CabineTRACK.CWS
Imports NorthernApex.CabineTRACK.CWS.Comm
Imports NorthernApex.CabineTRACK.AWC
Imports NorthernApex.Logger
Imports NorthernApex.RFID.EPCglobal
Imports NorthernApex.RFID.EPCglobal.TDS
Imports NorthernApex.RFID.ThingMagic.C1G2

Partial Public Class frmMain
	Inherits Form

	' Members

	' Methods
	Private Sub OnKillTagResponse(sender As M5eControl, epc As EPCEncoding, success As Boolean, errorMessage As String)

		Try
			' A call from another thread is queued to the UI thread and this call returns; the
			' queued call runs the body.
			If Me.InvokeRequired Then Me.BeginInvoke(New M5eControl.KillTagResponseDelegate(AddressOf OnKillTagResponse), New Object() {sender, epc, success, errorMessage}) : Exit Sub

			' Reports a successful kill as failed when the tag is not an AWC tag.
			If success AndAlso Not TypeOf epc Is IAWCTag Then success = False : errorMessage = "Killing of CWS Non-AWC tags is not supported."

			Select Case _runMode
			End Select

		Catch ex As Exception
			' Log the error
			Logger.Log(LogLevel.Error, "KillTagResponse Error: ", ex.Message)
		End Try

	End Sub

	Private Sub OnRecodeResponse(sender As M5eControl, success As Boolean, record As WriteTagRecord, errorMessage As String)
		If Me.InvokeRequired Then Me.BeginInvoke(New M5eControl.RecodeResponseDelegate(AddressOf OnRecodeResponse), New Object() {sender, success, record, errorMessage}) : Exit Sub

	End Sub

	Private Sub OnRfidTagRead(sender As M5eControl, awcTag As IAWCTag)
		If Me.InvokeRequired Then Me.BeginInvoke(New M5eControl.RFIDTagReadDelegate(AddressOf OnRfidTagRead), New Object() {sender, awcTag}) : Exit Sub

	End Sub

	Private Sub OnRfidProcessTimeout(sender As M5eControl)
		' Redirect thread to GUI if necessary
		If Me.InvokeRequired Then Me.BeginInvoke(New M5eControl.RFIDProcessTimeoutDelegate(AddressOf OnRfidProcessTimeout), New Object() {sender}) : Exit Sub

		Select Case _runMode
			Case RunModes.Idle
				' Nothing to do

			Case RunModes.TagInitialization
				' Timeout of initialization is error
				HandleWriteTagResult(New WriteTagRecord("", WriteTagRecord.TagError.Timeout))

			Case RunModes.ReadTags
				' Just ignore timeouts

			Case RunModes.RecodeTags
				' Just ignore timeouts

			Case RunModes.ReadTagForItemNumber
				' Just ignore timeouts

		End Select

	End Sub

	Private Sub AddTagsToList(tags As List(Of RFIDTag))

		SuspendLayout()

		For Each tag As RFIDTag In tags

			Dim epc As String = tag.EPCData.ToString()

			' Check for existing item
			Dim listItems() As ListViewItem = InventoryListView.Items.Find(epc, False)
			Dim lvi As ListViewItem

			' Update existing item
			If listItems IsNot Nothing AndAlso listItems.Length > 0 Then

				lvi = listItems(0)

				' Update the count
				Dim lvsi As ListViewItem.ListViewSubItem = lvi.SubItems(2)

				Dim tagCount As Integer = Integer.Parse(lvi.SubItems(2).Text) + 1

				lvsi.Text = tagCount.ToString()

				' Update the detection time
				lvi.BackColor = Color.White
				' A repeat read restarts the fade from white.
				lvi.Tag = DateTime.Now

			' Add a new item
			Else

				Dim itemNumber As String = String.Empty

				' Fill in the initial data
				Dim values() As String = New String() {epc, itemNumber, (1).ToString()}
				lvi = New ListViewItem(values)
				lvi.Name = epc
				lvi.BackColor = Color.White
				lvi.Tag = DateTime.Now
				lvi.UseItemStyleForSubItems = True
				InventoryListView.Items.Add(lvi)

				' Only new items are counted, so repeat reads never change the total.
				TagsInList += 1
				CountLabel.Text = TagsInList.ToString()

			End If

		Next

		ResumeLayout()

	End Sub

	Private Sub UpdateTagAges()

		SuspendLayout()

		For Each lvi As ListViewItem In InventoryListView.Items

			' Get the tag
			If lvi.Tag Is Nothing Then Continue For

			' Get the last detected time
			Dim time As DateTime = If(TypeOf lvi.Tag Is DateTime, DirectCast(lvi.Tag, DateTime), DateTime.MinValue)

			' Get the seconds since the last detection
			Dim age As Integer = CInt(DateTime.Now.Subtract(time).TotalSeconds)

			' Items seen within the last minute keep whatever colour they already have.
			If age < 61 Then Continue For
			If age > 91 Then age = 91

			' Get the percentage of the fade
			Dim pct As Double = (age - 61) / 30

			Dim alpha As Integer = 71
			Dim red As Integer = 99

			Dim green As Integer = 99 - CInt(30 * pct)
			Dim blue As Integer = 99 - CInt(30 * pct)

			' Update the color
			lvi.BackColor = Color.FromArgb(alpha, red, green, blue)

			' Clearing Tag at the end of the fade makes later passes skip this item, so it keeps
			' its final colour until the tag is read again.
			If age = 91 Then lvi.Tag = Nothing

		Next

		ResumeLayout()

	End Sub

	Private Sub SetRunModeControls()
		' Controls stay enabled only while Idle or reading tags.
		Dim ena As Boolean = (_runMode = RunModes.Idle OrElse _runMode = RunModes.ReadTags)
		_coreClient.UpdateEnabledState(ena, True, IsReaderEnabled)
	End Sub

	Private Sub UpdateHostStatus()

		Dim ena As Boolean = False
		' A value of -1 means no status index is added to the label.
		Dim statusImageIndex As Integer = -1

		' Determine if the client control is enabled and get the status icon
		If _coreClient IsNot Nothing Then
			ena = _coreClient.Enabled
			statusImageIndex = _coreClient.StatusImageIndex
		End If

		Dim lbl As String = String.Format("CABINETRACK_SITE", If(ena, "Enabled", "Not Enabled"))

		If statusImageIndex > -1 Then lbl = lbl & String.Format("CABINETRACK_SITE_INDEX", statusImageIndex)

		HostStatusLabel.Text = lbl
		HostStatusLabel.BackColor = If(ena, Color.LightGreen, Color.White)
		HostStatusLabel.ForeColor = If(ena, Color.Black, Color.Gray)

	End Sub

	Private Sub SetRunMode(mode As RunModes)
		_runMode = mode
		UpdateControls()
	End Sub

	Private Sub SetScanning(active As Boolean)
		IsActive = active

		If IsActive Then
			Dim scanButton As Button = TagInitStartStopButton
			Dim text As String
			If Not TagInitStartStopButton.Enabled Then
				text = ""
			Else
				text = ""
			End If
			scanButton.Text = text
		ElseIf TagInitStartStopButton.Text.Trim() = "" Then
			TagInitStartStopButton.Focus()
		End If

		Cursor = If(IsActive, Cursors.WaitCursor, Cursors.Default)
		UpdateControls()
	End Sub

	Private Sub UpdateReaderStatus()
		Dim ena As Boolean = False
		Dim statusText As String = "Idle"

		If _readerControl IsNot Nothing Then
			ena = IsReaderEnabled
			statusText = _readerControl.StatusText
		End If

		Rg900StatusLabel.Text = String.Format("", statusText)
		Rg900StatusLabel.BackColor = If(ena, Color.LightGreen, Color.White)
		Rg900StatusLabel.ForeColor = If(ena, Color.Black, Color.Gray)
	End Sub

	Protected Sub SaveWindowState()
		' Set the coords for the screen
		If WindowState = FormWindowState.Normal Then

			App.Configuration.Location = Location

		Else

			' When the window is maximized or minimized, Location is not its normal position, so
			' the restore bounds are saved instead.
			Dim restoreRect As Rectangle = RestoreBounds
			App.Configuration.Location = restoreRect.Location
		End If

		App.Configuration.WindowState = WindowState
		App.Configuration.Write()
	End Sub

	Protected Sub RestoreWindowState()
		' Restore the size and location if possible
		Dim pt As Point = App.Configuration.Location
		' A saved point of 0,0 counts as empty and leaves the default placement.
		If Not pt.IsEmpty Then Location = pt
		Size = App.Configuration.WindowSize
	End Sub


	' The last validation failure that the form validator reported
	Private validEx As Exception

	Private Sub OnControlValidated(sender As Object, ctrl As Control, valid As Boolean, ex As Exception)
		validEx = ex
	End Sub

	''' <summary>
	''' Mode buttons and the run number are open only while idle; a start/stop button only with a
	''' reader, and only for its own mode.
	''' </summary>
	Private Sub UpdateControls()
		Dim idle As Boolean = (_runMode = RunModes.Idle)
		MenuInitTagButton.Enabled = idle
		MenuReadTagButton.Enabled = idle
		RunNumberTextBox.Enabled = idle
		TagInitStartStopButton.Enabled = IsReaderEnabled AndAlso (idle OrElse _runMode = RunModes.TagInitialization)
		ReadTagsStartStopButton.Enabled = IsReaderEnabled AndAlso (idle OrElse _runMode = RunModes.ReadTags)
	End Sub

	' No mode can start before the reader is connected.
	Private Sub DisableRunModes()
		TagInitStartStopButton.Enabled = False
		ReadTagsStartStopButton.Enabled = False
	End Sub

	' A lost reader ends the running mode.
	Private Sub DeviceDisconnectedSafe()
		If Not IsReaderEnabled AndAlso _runMode <> RunModes.Idle Then
			SetScanning(False)
			InventoryColorUpdateTimer.Enabled = False
			SetRunMode(RunModes.Idle)
		End If
		UpdateControls()
	End Sub

	' This station has no GPIO controller fitted; the calls only log.
	Private Sub GPIO_Start()
		Logger.Log(LogLevel.Info, "GPIO controller: none fitted")
	End Sub

	Private Sub GPIO_Stop()
		Logger.Log(LogLevel.Info, "GPIO controller released")
	End Sub

End Class
