Imports Westwind.Utilities.Configuration
Imports NorthernApex
Imports NorthernApex.CabineTRACK.AWC
Imports NorthernApex.RFID.EPCglobal
Imports NorthernApex.RFID
Imports NorthernApex.CabineTRACK.CWS.Comm
Imports Instances

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Nothing happens unless the run mode matches one value. The mode is switched before the extra
    ''' full-stop steps, and the final call runs in both cases.
    ''' </summary>
    Private Sub SetReaderMode(ByVal fullStop As Boolean)
        If _runMode = IntConstants.Value(2184) Then
            SingletonHolder0212.Invoke(InstanceHolder0842.Invoke(Me), Nothing)
            SetScanning(IntConstants.Value(2188) <> 0)
            SetRunMode(CType(IntConstants.Value(2192), RunModes))

            If fullStop Then
                SingletonHolder0212.Invoke(MirrorHolder.Invoke(Me), Nothing)
                SingletonHolder137.Invoke(InstanceHolder0323.Invoke(Me), Nothing)
                SingletonHolder0212.Invoke(SingletonHolder009.Invoke(Me), Nothing)
                SingletonHolder0212.Invoke(InstanceHolder0223.Invoke(Me), Nothing)
            End If
            InstanceHolder1023.Invoke(InstanceHolder0323.Invoke(Me))

        End If
    End Sub


    ''' <summary>
    ''' The tag is stored before the write starts. IsStarted picks between the two reader calls. The
    ''' tag must also be a TDS.EPCEncoding, or DirectCast throws.
    ''' </summary>
    Private Sub SetCurrentTag(ByVal tag As IAWCTag)
        SetScanning(IntConstants.Value(2196) <> 0)

        CurrentTag = tag
        If Not IsStarted Then
            SingletonHolder105.Invoke(_readerControl, IntConstants.Value(2200), DirectCast(tag, TDS.EPCEncoding))
        Else
            SingletonHolder117.Invoke(_readerControl, IntConstants.Value(2204), DirectCast(tag, TDS.EPCEncoding))
        End If
    End Sub
    ''' <summary>
    ''' On success the observation is sent before the count goes up and before the next tag is taken
    ''' from the tag manager.
    ''' </summary>
    Private Sub HandleWriteTagResult(ByVal record As WriteTagRecord)
        If SelfHolder095.Invoke(record) Then
            SendTagObservation(DirectCast(RecordTagHolder.Invoke(record), IAWCTag))
            CurrentCount += IntConstants.Value(2208)
            Dim nextTag As IAWCTag = SelfHolder097.Invoke(_tagManager)
            SingletonHolder0212.Invoke(InstanceHolder0942.Invoke(Me), ResourceStringLookup.GetString(3451))
            SingletonHolder041.Invoke(InstanceHolder0942.Invoke(Me), InstanceHolder0462.InvokeStatic())
            SingletonHolder0212.Invoke(InstanceHolder0832.Invoke(Me), SingletonHolder0472.Invoke(RecordTagHolder.Invoke(record)))

            ' The tag is cleared so the refresh that follows does not treat the written tag as
            ' still pending.
            CurrentTag = Nothing
            RefreshTagReading()
            SelfHolder047.Invoke(CargoHolder.Invoke(Me), GlassHolder.InvokeStatic())
            InstanceHolder0312.Invoke(SingletonHolder104.Invoke(Me), IntConstants.Value(2212) <> 0)
        Else

            Select Case RecordErrorHolder.Invoke(record)
                Case WriteTagRecord.TagError.NoTagFound
                    SingletonHolder0212.Invoke(InstanceHolder0942.Invoke(Me), SingletonHolder0992.Invoke(record))
                    SingletonHolder041.Invoke(InstanceHolder0942.Invoke(Me), InstanceHolder0462.InvokeStatic())
                    ' Returning here skips the limit prompt and the display refresh at the end of
                    ' this method; every other error case falls through to them.
                    Return

                Case WriteTagRecord.TagError.MultiTagError
                    SingletonHolder0212.Invoke(InstanceHolder0942.Invoke(Me), SelfHolder074.InvokeStatic(ResourceStringLookup.GetString(3486), SingletonHolder0992.Invoke(record)))
                    SingletonHolder041.Invoke(InstanceHolder0942.Invoke(Me), InstanceHolder0432.InvokeStatic())
                ' When not started, a tag is drawn from the tag manager and discarded, moving the
                ' manager past it before the reading is refreshed.
                Case WriteTagRecord.TagError.NewTagError
                    If Not IsStarted Then
                        Dim unusedTag As IAWCTag = SelfHolder097.Invoke(_tagManager)

                    End If

                    RefreshTagReading()
                Case WriteTagRecord.TagError.None
                    SingletonHolder0212.Invoke(InstanceHolder0942.Invoke(Me), SingletonHolder0992.Invoke(record))
                    SingletonHolder041.Invoke(InstanceHolder0942.Invoke(Me), InstanceHolder0462.InvokeStatic())
                Case Else
                    SingletonHolder0212.Invoke(InstanceHolder0942.Invoke(Me), SelfHolder074.InvokeStatic(ResourceStringLookup.GetString(3486), SingletonHolder0992.Invoke(record)))
                    SingletonHolder041.Invoke(InstanceHolder0942.Invoke(Me), InstanceHolder0432.InvokeStatic())
            End Select
        End If
        ' These are And, not AndAlso, so every operand is evaluated and the success check runs
        ' again even when the count test already fails; the prompt appears only for a successful
        ' write.
        If ReadCount > IntConstants.Value(2216) And If(CurrentCount < ReadCount, 1, 0) = IntConstants.Value(2220) And SelfHolder095.Invoke(record) Then
            Dim result As DialogResult = CType(IntConstants.Value(2224), DialogResult)
            result = SelfHolder081.InvokeStatic(ResourceStringLookup.GetString(3503), ResourceStringLookup.GetString(3598), CType(IntConstants.Value(2228), MessageBoxButtons), CType(IntConstants.Value(2232), MessageBoxIcon))
            ' Any result other than the two compared here leaves the display unrefreshed.
            If result = IntConstants.Value(2236) Then
                RefreshTagDisplay()
            ElseIf result = IntConstants.Value(2240) Then
                SetScanning(IntConstants.Value(2244) <> 0)
                SetReaderMode(IntConstants.Value(2248) <> 0)

            End If
        Else
            RefreshTagDisplay()
        End If
    End Sub
    Private Sub OnIdleTick(ByVal sender As Object, ByVal e As EventArgs)
        ' Each tick is ignored while the filter is disabled.
        If IsFilterEnabled Then
            Select Case _runMode
                Case RunModes.Idle

                    ProcessIdleState2()
                Case RunModes.TagInitialization
                    FerryHolder.Invoke(InstanceHolder0473.Invoke(Me), IntConstants.Value(2252) <> 0)
                    Exit Select
                Case RunModes.ReadTags

                    ProcessReadTags()
            End Select
        End If
    End Sub

    Private Sub OnRefreshTimerStart(ByVal sender As Object, ByVal e As EventArgs)
        HostelHolder.Invoke(InstanceHolder024.Invoke(InstanceHolder0862.Invoke(Me)))
        ' The limit is reset to a fixed value on every timer start, discarding any earlier limit.
        LimitCount = IntConstants.Value(2256)
        SingletonHolder0212.Invoke(CountLabelHolder.Invoke(Me), InstanceHolder054.InvokeStatic(LimitCount))

    End Sub

    Private Sub ProcessIdleState2()
        ' Only the zero value of RunModes starts this sequence; any other mode leaves the reader
        ' untouched.
        If _runMode = 0 Then
            SetRunMode(CType(IntConstants.Value(2260), RunModes))
            InstanceHolder048.Invoke(SelfHolder024.Invoke(Me), IntConstants.Value(2264))
            InstanceHolder0312.Invoke(SelfHolder024.Invoke(Me), IntConstants.Value(2268) <> 0)
            InstanceHolder1362.Invoke(_readerControl, IntConstants.Value(2272))
        End If
    End Sub
    Private Sub ProcessReadTags()
        If _runMode = IntConstants.Value(2276) Then
            InstanceHolder0312.Invoke(SelfHolder024.Invoke(Me), IntConstants.Value(2280) <> 0)

            Dim started As Boolean = SingletonHolder088.Invoke(_readerControl, IntConstants.Value(2284))
            SetRunMode(CType(IntConstants.Value(2288), RunModes))
        End If
    End Sub


    Private Sub OnShowStatusClick(ByVal sender As Object, ByVal e As EventArgs)
        UpdateTagAges()
    End Sub

    Private Sub OnMenuDropDownOpening(ByVal sender As Object, ByVal e As EventArgs)
        DropDownShowHolder.Invoke(SelfHolder132.Invoke(Me), InstanceHolder025.Invoke(SingletonHolder141.Invoke(Me), New Point(IntConstants.Value(2292), IntConstants.Value(2296))), CType(IntConstants.Value(2300), ToolStripDropDownDirection))
    End Sub


    Private Sub OnFormLoad(ByVal sender As Object, ByVal e As EventArgs)


        ' The options dialog opens only after the configured password is accepted.
        If ValidatePassword(SingletonHolder001.Invoke(App.Configuration)) Then
            Dim optionsForm As frmOptions = SingletonHolder050.InvokeStatic(_readerControl, _runMode <> IntConstants.Value(2304))
            Try
                ' Settings are captured before the options dialog opens so that the checks after
                ' it can tell what the user changed.
                Dim oldByte1 As Byte = ConfigByteHolder.Invoke(App.Configuration)
                Dim oldByte2 As Byte = InstanceHolder104.Invoke(App.Configuration)
                Dim oldByte3 As Byte = InstanceHolder108.Invoke(App.Configuration)
                Dim oldByte4 As Byte = SingletonHolder0792.Invoke(App.Configuration)

                Dim oldTime1 As TimeSpan = SingletonHolder052.Invoke(App.Configuration)
                Dim oldTime2 As TimeSpan = ConfigTimeHolder.Invoke(App.Configuration)
                Dim oldTime3 As TimeSpan = SingletonHolder112.Invoke(App.Configuration)
                Dim oldText As String = SingletonHolder0132.Invoke(App.Configuration)

                Dim result As DialogResult = SingletonHolder0802.Invoke(optionsForm)

                ' The core client is updated only when the text setting differs from its value
                ' before the dialog.
                If SharedHolder088.InvokeStatic(SingletonHolder0132.Invoke(App.Configuration), oldText, IntConstants.Value(2308) <> 0) <> 0 Then
                    InstanceHolder0812.Invoke(_coreClient, SingletonHolder0132.Invoke(App.Configuration))
                End If

                ' OrElse stops at the first changed time. A shift change rebuilds the shift
                ' manager first, because the tag manager is then built from that new instance.
                If SingletonHolder0552.InvokeStatic(SingletonHolder052.Invoke(App.Configuration), oldTime1) OrElse _
                   SingletonHolder0552.InvokeStatic(ConfigTimeHolder.Invoke(App.Configuration), oldTime2) OrElse _
                   SingletonHolder0552.InvokeStatic(SingletonHolder112.Invoke(App.Configuration), oldTime3) Then
                    _shiftManager = SingletonHolder0752.InvokeStatic(SingletonHolder052.Invoke(App.Configuration), ConfigTimeHolder.Invoke(App.Configuration), SingletonHolder112.Invoke(App.Configuration))
                    InstanceHolder0652.Invoke(_shiftManager, New ShiftManager.OnShiftChangeDelegate(AddressOf OnShiftChanged))
                    UpdateStatusLabel()
                    _tagManager = SingletonHolder1032.InvokeStatic(_shiftManager)
                ElseIf ConfigByteHolder.Invoke(App.Configuration) <> oldByte1 OrElse _
                       InstanceHolder104.Invoke(App.Configuration) <> oldByte2 OrElse _
                       InstanceHolder108.Invoke(App.Configuration) <> oldByte3 OrElse _
                       SingletonHolder0792.Invoke(App.Configuration) <> oldByte4 Then
                    _tagManager = SingletonHolder1032.InvokeStatic(_shiftManager)
                End If
                If InstanceHolder1153.Invoke(_readerControl) Then
                    If Not IsFilterEnabled OrElse SharedHolder088.InvokeStatic(InstanceHolder1122.Invoke(_readerControl), ReaderPortHolder.Invoke(App.Configuration), IntConstants.Value(2312) <> 0) <> 0 Then
                        ReaderCommandHolder.Invoke(_readerControl, IntConstants.Value(2316))
                    End If
                End If
                ' The connected state is read again instead of using Else, so whatever the command
                ' above changed is seen here.
                If Not InstanceHolder1153.Invoke(_readerControl) Then
                    InstanceHolder1373.Invoke(_readerControl, ReaderPortHolder.Invoke(App.Configuration))
                    ReaderActionHolder.Invoke(_readerControl)
                End If

                ' This is applied every time the dialog closes, whatever result it returned.
                InstanceHolder0593.Invoke(_readerControl, SingletonHolder0882.Invoke(App.Configuration))

            Finally
                ' This runs even when a step above throws.
                If optionsForm IsNot Nothing Then
                    InstanceHolder0083.Invoke(optionsForm)
                End If
            End Try
        End If
    End Sub
    Private Sub OnFormShown(ByVal sender As Object, ByVal e As EventArgs)
        SingletonHolder020.InvokeStatic(Me)
    End Sub
    ''' <summary>
    ''' RfidRecord must already be set, or reading its warehouse throws a NullReferenceException.
    ''' The tag has the same TDS.EPCEncoding requirement as in SetCurrentTag.
    ''' </summary>
    Private Sub SendTagObservation(ByVal tag As IAWCTag)
        Dim observation As TagObservation = SingletonHolder0322.InvokeStatic()
        observation.Timestamp = InstanceHolder081.InvokeStatic()
        observation.Warehouse = RfidRecord.WareHouse
        observation.RunNumber = RfidRecord.RunNumber
        observation.StationName = AddressHolder.Invoke(App.Configuration)
        observation.ObsType = CType(IntConstants.Value(2320), TagObservation.ObservationType)
        observation.ReaderId = IntConstants.Value(2324)
        observation.Antenna = IntConstants.Value(2328)
        ObservationTagHolder.Invoke(observation, DirectCast(tag, TDS.EPCEncoding))
        InstanceHolder067.Invoke(_coreClient, observation)
    End Sub
    ''' <summary>
    ''' _shiftManager must exist before this is called.
    ''' </summary>
    Private Sub UpdateStatusLabel()
        Dim statusLabel As ToolStripStatusLabel = InstanceHolder0622.Invoke(Me)
        Dim format As String = ResourceStringLookup.GetString(3623)
        Dim shiftNumber As Integer = InstanceHolder085.Invoke(_shiftManager)
        InstanceHolder0743.Invoke(statusLabel, InstanceHolder095.InvokeStatic(format, InstanceHolder054.InvokeStatic(shiftNumber), CObj(InstanceHolder0712.Invoke(_shiftManager))))

    End Sub
End Class
