' Drives one RFID reader from a controller thread. Public Start and Stop methods only queue a
' CtrlEvent. ThreadMain, the single consumer, connects the reader when needed, drains the queue
' through HandleEvent, then waits on the stop event, the queue and five manual-reset events; while
' one of these stays set, its write, recode, finish-recode, kill or read pass repeats. A one-shot
' timer queues ProcessTimeout when a started operation runs too long, and a wait that lasts the
' whole wake-up interval probes the reader, disconnecting it on failure so the loop reconnects.
' Results leave through the public events, raised from the controller thread.
Imports NorthernApex.Threading
Imports NorthernApex.Logger
Imports NorthernApex.FTDI
Imports NorthernApex.Utility
Imports NorthernApex.Utility.StringUtils
Imports NorthernApex.RFID.ThingMagic
Imports NorthernApex.RFID.ThingMagic.C1G2
Imports NorthernApex.RFID.EPCglobal.TDS
Imports NorthernApex.CabineTRACK.AWC

Partial Public Class M5eControl
    Inherits ThreadManager

    ''' <summary>
    ''' Bounds for mWakeupInterval, the longest ThreadMain waits before probing the reader; the
    ''' constructor sets the 60000 ms default.
    ''' </summary>
    Protected Const MIN_WAKEUP_INTERVAL_MS As Integer = 10000
    Protected Const MAX_WAKEUP_INTERVAL_MS As Integer = 60000
    Protected Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 60000
    Protected mWakeupInterval As Integer

    Private Const cGen2MaxBlockBytes As Integer = 500
    Private Const cGen2MaxWordsToRead As Integer = 300
    ''' <summary>
    ''' Created on the first connect attempt and reused afterwards, so it is Nothing until
    ''' ThreadMain first runs ConnectToReader.
    ''' </summary>
    Protected mMercuryComm As MercuryComm
    Protected mComPort As String                'The address of the Mercury5e reader
    Protected mSerialNumber As String

    'Loaded from the config file
    Protected mAntenna As Antennas

    'Reading of temperature
    Protected mTempDegreesC As Byte

    ''' <summary>
    ''' Transmit power for reads and writes, kept between 10 and 23 dBm by the TxPower_dBm setter
    ''' and sent to the reader in hundredths of a dBm by ConfigureReader.
    ''' </summary>
    Protected mTxPower_dBm As Double

    Protected Const KILL_PASSWORD As UInteger = &HDEADC0DEUI

    ''' <summary>
    ''' Splits the 32-bit kill password into its high 16-bit word and then its low one, the order
    ''' KillTag writes them from Reserved bank word 0.
    ''' </summary>
    Protected Shared ReadOnly KILL_PASSWORD_ARRAY As UShort() = New UShort() {KILL_PASSWORD >> 16, _
                                                                              KILL_PASSWORD And &HFFFFUI}

    Protected mGen2StartingQ As Byte
    Protected mGen2Session As C1G2.Session
    Protected mGen2Target As C1G2.Target
    ''' <summary>
    ''' TagId of the tag a write run is working on. It is set when HandleTagWrite takes a tag, and
    ''' cleared when a run ends with a response or ClearWriteTagBuffer runs, so a different tag seen
    ''' mid-run is reported as WrongTag.
    ''' </summary>
    Private mCurrentTagId As String

    'Control variables
    Protected mWriteTagMgr As WriteTagManager
    Protected mTagToWrite As String
    Protected mTagDataToWrite As EPCEncoding    'The EPCEncoding object to write
    ''' <summary>
    ''' Set from the event id when a write starts; True selects the rewrite rules, which take only
    ''' tags already encoded as AWC and keep their fixed fields.
    ''' </summary>
    Protected mTagRewrite As Boolean            'Indicates whether the tag can be overwritten

    Protected mFinishTagReq As FinishTagRequest 'The request parameters to process for finishing
    Protected mRecodeTagReq As RecodeTagRequest
    Protected mRecodeCount As Integer
    ''' <summary>
    ''' Replaced at each recode or finish-recode start, so every tag is new to the run.
    ''' </summary>
    Protected mRecodeTagMgr As RecodeTagManager
    Protected mTagToKill As RFIDTag             'The tag to kill
    ''' <summary>
    ''' Public methods and the timer callback queue events from any thread, and only ThreadMain
    ''' takes them off, so HandleEvent runs on the controller thread.
    ''' </summary>
    Protected mEventQueue As BlockingQueue(Of CtrlEvent) 'Used to stack events

    'State variables
    Protected mCurrentState As CtrlState
    Protected mIsIdle As Boolean            'Is the controller idle
    ''' <summary>
    ''' One-shot timer: each started operation arms it with mProcessTimeOut_ms and no period, and
    ''' stop handling disarms it with Infinite.
    ''' </summary>
    Protected mProcessTimeOutTimer As System.Threading.Timer
    ''' <summary>
    ''' Written by the public Start methods when they queue and read when the event is handled, so
    ''' the last value set before handling is used; StartRecodeTag sets 5000.
    ''' </summary>
    Protected mProcessTimeOut_ms As Integer

    ''' <summary>
    ''' Each stays set for the whole of an operation, so every WaitAny in ThreadMain returns at once
    ''' and runs another pass, until stop, timeout or completion handling resets it.
    ''' </summary>
    Protected mKillTagEvent As System.Threading.ManualResetEvent
    Protected mRecodeTagEvent As System.Threading.ManualResetEvent
    Protected mFinishRecodeTagEvent As System.Threading.ManualResetEvent
    Protected mWriteTagEvent As System.Threading.ManualResetEvent
    Protected mPollReaderEvent As System.Threading.ManualResetEvent

    ''' <summary>
    ''' Set by HandleEvent when the matching stop is handled; StopReadTagWithWait and the other
    ''' waiting stop methods block on them.
    ''' </summary>
    Protected mReadTagStopped As System.Threading.AutoResetEvent 'Signaled when a read process has stopped
    Protected mWriteTagStopped As System.Threading.AutoResetEvent 'Signaled when a write process has stopped
    Protected mKillTagStopped As System.Threading.AutoResetEvent 'Signaled when a kill process has stopped
    Protected Const ThreadSleep As Integer = 250

    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event RFIDTagRead As RFIDTagReadDelegate
    Public Event RecodeResponse As RecodeResponseDelegate
    Public Event RFIDTagsRead As RFIDTagsReadDelegate
    Public Event StatusChange As StatusChangeDelegate
    Public Event TagWriteResponse As TagWriteResponseDelegate
    Public Event WriteDataResponse As WriteDataResponseDelegate
    Public Event KillTagResponse As KillTagResponseDelegate
    Public Event RFIDProcessTimeout As RFIDProcessTimeoutDelegate
    Public Event ReaderInformationChange As ReaderInformationChangeDelegate

    ''' <summary>
    ''' Rates tried in order when connecting; the first that connects is used.
    ''' </summary>
    Protected BaudRateList As List(Of Integer)

    Public Const MinTxPower_dBm As Double = 10.0        '10 dBm
    Public Const MaxTxPower_dBm As Double = 23.0        '23 dBm

    ''' <summary>
    ''' Setting the COM port clears the serial number, and the reverse, so ConnectToReader, which
    ''' prefers the serial number, uses whichever was set last.
    ''' </summary>
    Public Property ComPort() As String
        Get
            Return mComPort
        End Get
        Set(ByVal value As String)
            mComPort = value
            mSerialNumber = Nothing
        End Set
    End Property

    Public Property SerialNumber() As String
        Get
            Return mSerialNumber
        End Get
        Set(ByVal value As String)
            mSerialNumber = value
            mComPort = Nothing
        End Set
    End Property

    ''' <summary>
    ''' False until a connection object exists.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            If mMercuryComm IsNot Nothing Then
                Return mMercuryComm.IsConnected
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Set and cleared by HandleEvent as operations start and stop, and set after a successful
    ''' connect.
    ''' </summary>
    Public ReadOnly Property IsIdle() As Boolean
        Get
            Return mIsIdle
        End Get
    End Property

    ''' <summary>
    ''' The power the reader will transmit at expressed in dBm
    ''' </summary>
    Public Property TxPower_dBm() As Double
        Get
            Return mTxPower_dBm
        End Get
        Set(ByVal value As Double)
            ' Clamps into range, so 25 becomes 23 and 5 becomes 10; the reader gets the new value
            ' at the next ConfigureReader call, which each operation start makes.
            If value < MinTxPower_dBm Then
                value = MinTxPower_dBm
            ElseIf value > MaxTxPower_dBm Then
                value = MaxTxPower_dBm
            End If
            mTxPower_dBm = value
        End Set
    End Property

    Public Property Antenna() As Antennas
        Get
            Return mAntenna
        End Get
        Set(ByVal value As Antennas)
            mAntenna = value
        End Set
    End Property

    ''' <summary>
    ''' The Gen2 session that is used with the inventory command
    ''' </summary>
    Public Property Gen2Session() As C1G2.Session
        Get
            Return mGen2Session
        End Get
        Set(ByVal value As C1G2.Session)
            mGen2Session = value
        End Set
    End Property

    ''' <summary>
    ''' The Gen2 target that is used with the inventory command
    ''' </summary>
    Public Property Gen2Target() As C1G2.Target
        Get
            Return mGen2Target
        End Get
        Set(ByVal value As C1G2.Target)
            mGen2Target = value
        End Set
    End Property

    ''' <summary>
    ''' The starting Q value that is used with the inventory command
    ''' </summary>
    Public Property Gen2StartingQ() As Byte
        Get
            Return mGen2StartingQ
        End Get
        Set(ByVal newVal As Byte)
            'Q Values are 4 bits
            If newVal >= 0 AndAlso newVal <= 15 Then
                ' Reached only for 0 through 15; a value of 16 or more leaves the previous Q in
                ' place.
                mGen2StartingQ = newVal
            End If
        End Set
    End Property

    ''' <summary>
    ''' Every event starts unsignaled and the timer disarmed, so nothing runs until a public call
    ''' queues work; no connection is made here, only in ThreadMain.
    ''' </summary>
    Public Sub New()
        mEventQueue = New BlockingQueue(Of CtrlEvent)
        mKillTagEvent = New System.Threading.ManualResetEvent(False)
        mRecodeTagEvent = New System.Threading.ManualResetEvent(False)
        mFinishRecodeTagEvent = New System.Threading.ManualResetEvent(False)
        mWriteTagEvent = New System.Threading.ManualResetEvent(False)
        mPollReaderEvent = New System.Threading.ManualResetEvent(False)
        mReadTagStopped = New System.Threading.AutoResetEvent(False)
        mWriteTagStopped = New System.Threading.AutoResetEvent(False)
        mKillTagStopped = New System.Threading.AutoResetEvent(False)
        mProcessTimeOutTimer = New System.Threading.Timer(AddressOf ProcessTimeoutCallback, Nothing, _
                                                          System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
        BaudRateList = New List(Of Integer) From {9600, 115200, 230400}
        mWakeupInterval = DEFAULT_WAKEUP_INTERVAL_MS
        mAntenna = Antennas.Antenna1
    End Sub

    ''' <summary>
    ''' The reader that the settings name, at the settings' transmit power.
    ''' </summary>
    Public Shared Function CreateReader() As M5eControl
        ' The TxPower_dBm setter clamps the configured power, and setting SerialNumber clears any
        ' COM port.
        Return New M5eControl With {.SerialNumber = App.Configuration.RG900_SerialNumber, _
                                    .TxPower_dBm = App.Configuration.RG900_TxPower_dBm}
    End Function

    ''' <summary>
    ''' Stops the controller thread, which disconnects the reader, and releases the timer.
    ''' </summary>
    Public Shared Sub DestroyReader(ByVal Reader As M5eControl)
        Reader.Stop(2000)
        Reader.mProcessTimeOutTimer.Dispose()
    End Sub

    ''' <summary>
    ''' True while the controller runs with a reader connected.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return MyBase.Enabled AndAlso IsConnected
        End Get
    End Property

    Public ReadOnly Property StatusText As String
        Get
            ' Name of the last state passed to SetState.
            Return mCurrentState.ToString()
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Mercury5eControl"
        End Get
    End Property

    ''' <summary>
    ''' Start reading a tag
    ''' </summary>
    Public Sub ReadTag()
        ReadTag(500)
    End Sub
    Public Sub ReadTag(ByVal Timeout_ms As UInt16)
        ' The read happens when the controller thread drains the queue, not here, and reports
        ' through RFIDTagsRead.
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTag, Timeout_ms))
    End Sub

    ''' <summary>
    ''' Starts continuous reading: the queued ReadTagStart sets the poll event, so each controller
    ''' loop reads again until ReadTagStop or the timeout.
    ''' </summary>
    Public Sub StartReadTag(ByVal TimeOut_ms As Integer)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStart))
    End Sub

    ''' <summary>
    ''' Waits on mReadTagStopped, which is set when the queued ReadTagStop is handled; after
    ''' Timeout_ms, 1500 by default, it logs and returns False.
    ''' </summary>
    Public Function StopReadTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
        Dim StopTagReadSuccess As Boolean = False 'Kind of pessimistic
        Me.StopReadTag()
        If mReadTagStopped.WaitOne(Timeout_ms, True) Then
            StopTagReadSuccess = True
        Else
            'Timed out waiting on Read Tag to stop
            Log(LogLevel.Warning, "Controller - Timed out waiting in Stop Read Tag")
        End If
        Return StopTagReadSuccess
    End Function

    Public Sub StopReadTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStop))
    End Sub

    ''' <summary>
    ''' Drops every stored write record and the followed tag; HandleEvent calls it at each write
    ''' start.
    ''' </summary>
    Public Sub ClearWriteTagBuffer()
        mCurrentTagId = Nothing
        mWriteTagMgr = New WriteTagManager
    End Sub

    ''' <summary>
    ''' The EPC to write travels in the event; the timeout goes through mProcessTimeOut_ms.
    ''' </summary>
    Public Sub StartWriteTag(ByVal TimeOut_ms As Integer, ByVal NewTag As EPCEncoding)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStart, NewTag))
    End Sub

    ''' <summary>
    ''' Same as StartWriteTag, but selects the rewrite rules, which keep the fixed fields of a tag
    ''' already encoded.
    ''' </summary>
    Public Sub StartReWriteTag(ByVal TimeOut_ms As Integer, ByVal NewTag As EPCEncoding)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReWriteTagStart, NewTag))
    End Sub

    Public Function StopWriteTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
        Dim StopTagWriteSuccess As Boolean = False 'Kind of pessimistic
        Me.StopWriteTag()
        If mWriteTagStopped.WaitOne(Timeout_ms, True) Then
            StopTagWriteSuccess = True
        Else
            'Timed out waiting on Write Tag to stop
            Log(LogLevel.Warning, "Controller - Timed out waiting in Stop Write Tag")
        End If
        Return StopTagWriteSuccess
    End Function

    Public Sub StopWriteTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStop))
    End Sub

    Public Sub StartRecodeTag(ByVal CurrentItemNum As String, ByVal NewItemNum As String, _
                              ByVal NewProcCode As ProcessCodes, ByVal NumTagsToRecode As Integer)
        ' Every recode run gets a 5000 ms timeout whatever the caller passes; a NumTagsToRecode of
        ' 0 ends only by stop or timeout, since no tag is ever counted complete.
        Dim TagRequest As New RecodeTagRequest(CurrentItemNum, NewItemNum, NewProcCode, NumTagsToRecode)
        mProcessTimeOut_ms = 5000
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.RecodeTagStart, TagRequest))
    End Sub

    Public Sub StartKillTag(ByVal TimeOut_ms As Integer, ByVal TagToKill As RFIDTag)
        mProcessTimeOut_ms = TimeOut_ms
        ' The tag travels in the event; KillTag goes ahead only if it is the single tag in the
        ' field.
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.KillTagStart, TagToKill))
    End Sub

    Public Function StopKillTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
        Dim StopTagKillSuccess As Boolean = False 'Kind of pessimistic
        Me.StopKillTag()
        If mKillTagStopped.WaitOne(Timeout_ms, True) Then
            StopTagKillSuccess = True
        Else
            'Timed out waiting on Kill Tag to stop
            Log(LogLevel.Warning, "Controller - Timed out waiting in Stop Kill Tag")
        End If
        Return StopTagKillSuccess
    End Function

    Public Sub StopKillTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.KillTagStop))
    End Sub

    ''' <summary>
    ''' This is the thread's primary method of control
    ''' All state changes are controlled from this method
    ''' </summary>
    Protected Overrides Sub ThreadMain()
        ' Order matters: WaitAny returns the lowest index among handles already signaled, so stop
        ' (0) and queued events (1) win over a running operation, and the write event (2) is
        ' served before recode (3), finish (4), kill (5) and polling (6).
        Dim WaitHandles As System.Threading.WaitHandle() = New System.Threading.WaitHandle() {StopEvent, mEventQueue.WaitHandle, _
                                                            mWriteTagEvent, mRecodeTagEvent, mFinishRecodeTagEvent, _
                                                            mKillTagEvent, mPollReaderEvent}
        Dim Done As Boolean = False
        Dim WaitEvent As Integer = System.Threading.WaitHandle.WaitTimeout
        Do
            Try
                ' Checked first on each loop, so a stop is honored even while no reader is
                ' connected.
                If StopEvent.WaitOne(0, False) Then
                    Done = True
                    Dim WriteReset As Boolean = mWriteTagEvent.Reset()
                    Dim PollReset As Boolean = mPollReaderEvent.Reset()
                ElseIf Not IsConnected Then
                    'Attempt to acquire the attached reader
                    ConnectToReader()
                Else
                    ' Drains every queued event before waiting, including events HandleEvent
                    ' queues itself, such as the KillTagStop queued while handling TagKilled.
                    Do While Not mEventQueue.IsEmpty
                        HandleEvent(mEventQueue.Dequeue())
                    Loop

                    ' Returns at once while any operation event is set, so a running operation
                    ' repeats back to back; with none set it sleeps up to mWakeupInterval, 60000
                    ' ms by default.
                    WaitEvent = System.Threading.WaitHandle.WaitAny(WaitHandles, mWakeupInterval, False)
                    Select Case WaitEvent
                        Case 0, 1
                            'Nothing to do
                        Case 2
                            HandleTagWrite()
                        Case 3
                            HandleRecodeTags()
                        Case 4
                            ' No finish-recode pass is made here, so the event is reset; left set, it
                            ' would win every wait and starve the kill and poll work.
                            Dim FinishReset As Boolean = mFinishRecodeTagEvent.Reset()
                        Case 5
                            Dim FailedMsg As String = Nothing
                            Dim KilledTag As EPCEncoding = Nothing
                            ' One kill attempt per KillTagStart: the next drain handles TagKilled
                            ' or TagKillFailed, which queues KillTagStop, and that same drain
                            ' handles it and resets the kill event before the next wait.
                            If KillTag(mTagToKill, KilledTag, FailedMsg) Then
                                mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagKilled, KilledTag))
                            Else
                                mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagKillFailed, FailedMsg))
                            End If
                        Case 6
                            HandleReadTag(500)
                        Case System.Threading.WaitHandle.WaitTimeout
                            'Comm must be lost
                            If Not mMercuryComm.GetTemperature(mTempDegreesC) Then
                                SetState(CtrlState.Faulted)
                                Dim Result As Integer = DisconnectFromReader()
                            End If
                    End Select
                End If
            Catch ex As Exception
                'Attempt recovery by disconnecting
                SetState(CtrlState.Faulted)
                ' The loop keeps running after an exception, with the state showing Faulted.
                Log(LogLevel.Error, "Controller - Unhandled exception - %s", ex.Message)
            End Try
        Loop Until Done

        ' Runs once the loop ends, so the reader is disconnected and Stopped is reported as the
        ' thread exits.
        Dim DisconnectResult As Integer = DisconnectFromReader()
        SetState(CtrlState.Stopped)
    End Sub

    ''' <summary>
    ''' Called only from ThreadMain's drain loop, so every state change here happens on the
    ''' controller thread.
    ''' </summary>
    Private Sub HandleEvent(ByVal Event_ As CtrlEvent)
        Select Case Event_.EventId
            Case CtrlEventId.ReadTagStart
                ' Reader settings are sent again at each start, so changes to power, antenna,
                ' session or target take effect here.
                Dim Configured As Boolean = ConfigureReader()
                mPollReaderEvent.Set()
                mIsIdle = False
                SetState(CtrlState.ReadingTag)
                ' Arms the one-shot timeout; when it fires, ProcessTimeout stops the reading.
                mProcessTimeOutTimer.Change(mProcessTimeOut_ms, System.Threading.Timeout.Infinite)

            Case CtrlEventId.ReadTag
                ' A single read with the timeout given to ReadTag; the poll event is left as it
                ' is.
                HandleReadTag(DirectCast(Event_.Data, UShort))

            Case CtrlEventId.ReadTagStop
                mProcessTimeOutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
                mPollReaderEvent.Reset()
                SetState(CtrlState.Idle)
                mIsIdle = True
                Dim ReadStopped As Boolean = mReadTagStopped.Set()

            Case CtrlEventId.FinishRecodeStart
                StartFinishRecodeTag(TryCast(Event_.Data, FinishTagRequest))

            Case CtrlEventId.RecodeTagStart
                Dim RecodeStarted As Boolean = HandleRecodeTagStart(TryCast(Event_.Data, RecodeTagRequest))

            Case CtrlEventId.WriteTagStart, CtrlEventId.ReWriteTagStart
                ' Each write starts with no tags seen, so a tag written before is judged anew.
                ClearWriteTagBuffer()
                ' The EPC to write comes in the event data, and mTagRewrite records which of the
                ' two start events arrived.
                mTagDataToWrite = DirectCast(Event_.Data, EPCEncoding)
                mTagRewrite = (Event_.EventId = CtrlEventId.ReWriteTagStart)
                mIsIdle = False
                SetState(CtrlState.Gen2WriteEPC)

                'Be sure tag reading is initialized
                ConfigureReader()
                ' With the write event set, each following loop runs HandleTagWrite until
                ' RaiseTagWriteResponse, a stop or the timeout resets it.
                Dim WriteSignaled As Boolean = mWriteTagEvent.Set()
                mProcessTimeOutTimer.Change(mProcessTimeOut_ms, System.Threading.Timeout.Infinite)

            Case CtrlEventId.KillTagStart
                mTagToKill = DirectCast(Event_.Data, RFIDTag)
                mIsIdle = False
                SetState(CtrlState.KillingTag)
                ConfigureReader()
                Dim KillSignaled As Boolean = mKillTagEvent.Set()
                mProcessTimeOutTimer.Change(mProcessTimeOut_ms, System.Threading.Timeout.Infinite)

            Case CtrlEventId.TagKilled
                StopKillTag()
                RaiseEvent KillTagResponse(Me, TryCast(Event_.Data, EPCEncoding), True, Nothing)

            Case CtrlEventId.TagKillFailed
                StopKillTag()
                RaiseEvent KillTagResponse(Me, Nothing, False, CStr(Event_.Data))

            Case CtrlEventId.WriteTagStop, CtrlEventId.ReWriteTagStop, _
                 CtrlEventId.RecodeTagStop, CtrlEventId.FinishRecodeStop
                ' One shared stop for write, recode and finish runs: all three pass events are
                ' reset whatever was running, and the state goes back to ReadingTag if the poll
                ' event is still set, else Idle; WaitOne(0) tests it without blocking.
                Dim TimerStopped As Boolean = mProcessTimeOutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
                Dim WriteReset As Boolean = mWriteTagEvent.Reset()
                Dim RecodeReset As Boolean = mRecodeTagEvent.Reset()
                Dim FinishReset As Boolean = mFinishRecodeTagEvent.Reset()
                If Not mPollReaderEvent.WaitOne(0, False) Then
                    'We've stopped getting tag events
                    mIsIdle = True
                    SetState(CtrlState.Idle)
                Else
                    SetState(CtrlState.ReadingTag)
                End If
                Dim WriteStopped As Boolean = mWriteTagStopped.Set()

            Case CtrlEventId.KillTagStop
                ' Reports ReadingTag or Idle the same way as the shared stop above, then releases
                ' StopKillTagWithWait.
                Dim KillTimerStopped As Boolean = mProcessTimeOutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
                Dim KillReset As Boolean = mKillTagEvent.Reset()
                If Not mPollReaderEvent.WaitOne(0, False) Then
                    'We've stopped getting tag events
                    mIsIdle = True
                    SetState(CtrlState.Idle)
                Else
                    SetState(CtrlState.ReadingTag)
                End If
                Dim KillStopped As Boolean = mKillTagStopped.Set()

            Case CtrlEventId.ProcessTimeout
                ' On timeout, polling and the write, recode and finish passes are all reset before
                ' RFIDProcessTimeout is raised.
                mIsIdle = True
                Dim PollReset As Boolean = mPollReaderEvent.Reset()
                Dim WriteTimeoutReset As Boolean = mWriteTagEvent.Reset()
                Dim RecodeTimeoutReset As Boolean = mRecodeTagEvent.Reset()
                Dim FinishTimeoutReset As Boolean = mFinishRecodeTagEvent.Reset()
                SetState(CtrlState.Idle)
                RaiseEvent RFIDProcessTimeout(Me)

            Case CtrlEventId.TagRead, CtrlEventId.GetReaderStatus
                'Nothing to do
        End Select
    End Sub

    Protected Sub SetState(ByVal NewState As CtrlState)
        ' StatusChange fires only on an actual change; setting the same state twice raises
        ' nothing.
        If mCurrentState <> NewState Then
            RaiseEvent StatusChange(Me, NewState)
        End If
        mCurrentState = NewState
    End Sub

    ''' <summary>
    ''' Makes one connect attempt per call; ThreadMain keeps calling it while the reader is
    ''' disconnected.
    ''' </summary>
    Private Sub ConnectToReader()
        Dim ErrMsg As String = Nothing
        Dim BaudRateCode As Integer = 9600

        SetState(CtrlState.Initializing)

        'Attempt to connect to the reader
        If Not String.IsNullOrEmpty(mSerialNumber) Then
            ' A serial number wins over a COM port; with neither set the attempt fails.
            ErrMsg = ConnectToReaderBySerialNum(mSerialNumber, BaudRateCode)
        ElseIf Not String.IsNullOrEmpty(mComPort) Then
            ErrMsg = ConnectToReaderByComPort(mComPort, BaudRateCode)
        Else
            ErrMsg = "Reader ID has not been set"
        End If

        If Not String.IsNullOrEmpty(ErrMsg) Then
            SetState(CtrlState.Faulted)
            ' A failed attempt sleeps 250 ms, so the reconnect loop in ThreadMain does not spin.
            System.Threading.Thread.Sleep(ThreadSleep)
            Return
        End If

        If BaudRateCode <> 9600 Then
            ' Asks the reader to switch to 9600 when it answered at another rate.
            mMercuryComm.SetBaudRate(9600)
        End If

        ' Success raises ConnectionStatusChanged(True) a second time, after the connect helper
        ' raised it; failure disconnects, and the next loop tries again.
        If InitializeReader() Then
            'Notify interested parties about the connection
            RaiseEvent ConnectionStatusChanged(True)
            RaiseEvent ReaderInformationChange(Me, mMercuryComm.ReaderInformation)
            mIsIdle = True
            SetState(CtrlState.Idle)
        Else
            Dim Result As Integer = DisconnectFromReader()
        End If
    End Sub

    ''' <summary>
    ''' Drops any earlier connection, then tries each rate in BaudRateList until one connects;
    ''' NewBaudRateCode is left unchanged when none does, and the result is reported through
    ''' ConnectionStatusChanged.
    ''' </summary>
    Private Function ConnectToReaderByComPort(ByVal ComPort As String, ByRef NewBaudRateCode As Integer) As String
        If mMercuryComm Is Nothing Then
            mMercuryComm = New MercuryComm
        Else
            'Make sure the connection is disconnected
            mMercuryComm.Disconnect()
        End If

        Dim ErrMsg As String

        'Connecting via COM Port
        If Not String.IsNullOrEmpty(ComPort) Then
            For Each NewBR As Integer In BaudRateList
                mMercuryComm.Connect(ComPort, NewBR)
                If mMercuryComm.IsConnected Then
                    NewBaudRateCode = NewBR
                    Exit For
                End If
            Next        'Loop until we have a connection
        End If

        'Notify interested parties about the connection
        RaiseEvent ConnectionStatusChanged(mMercuryComm.IsConnected)
        If Not mMercuryComm.IsConnected Then
            ErrMsg = "Connection failed"
        Else
            ErrMsg = Nothing
        End If

        Return ErrMsg
    End Function

    Private Function ConnectToReaderBySerialNum(ByVal SerialNum As String, ByRef NewBaudRateCode As Integer) As String
        If mMercuryComm Is Nothing Then
            mMercuryComm = New MercuryComm
        Else
            'Make sure the connection is disconnected
            mMercuryComm.Disconnect()
        End If

        Dim ErrMsg As String

        'Connecting via Serial Number
        If Not String.IsNullOrEmpty(SerialNum) Then
            ' Opens the USB device with this serial number at each rate in turn, with 8 data bits,
            ' no parity and one stop bit.
            For Each NewBR As Integer In BaudRateList
                Dim ftdiConn As FTDIUSBConnection = FTDIUSBConnection.FromSerialNumber(SerialNum, _
                                                        NewBR, FTDI.Data_Bits.EightBits, _
                                                        FTDI.Parity.No_Parity, FTDI.Stop_Bits.One_Stop_bit)

                mMercuryComm.Connect(ftdiConn)
                If mMercuryComm.IsConnected Then
                    NewBaudRateCode = NewBR
                    Exit For
                End If
            Next        'Loop until we have a connection
        End If

        'Notify interested parties about the connection
        RaiseEvent ConnectionStatusChanged(mMercuryComm.IsConnected)
        If Not mMercuryComm.IsConnected Then
            ErrMsg = "Connection failed"
        Else
            ErrMsg = Nothing
        End If

        Return ErrMsg
    End Function

    ''' <summary>
    ''' Raises ConnectionStatusChanged(False) even when no connection was open, and returns 0 in
    ''' every case.
    ''' </summary>
    Private Function DisconnectFromReader() As Integer
        If mMercuryComm IsNot Nothing AndAlso mMercuryComm.IsConnected Then
            mMercuryComm.Disconnect()
        End If
        'Notify interested parties about the disconnection
        RaiseEvent ConnectionStatusChanged(False)
        Return 0
    End Function

    ''' <summary>
    ''' This method sets up the interface to support read, write and other commands
    ''' </summary>
    Private Function InitializeReader() As Boolean
        ' Each step runs only if every step before it succeeded; Region is written back as
        ' GetRegion leaves it, NorthAmerica unless that call changes it.
        Dim Success As Boolean = True
        Dim Region As RegionCodes = RegionCodes.NorthAmerica
        Dim RegionRead As Boolean = mMercuryComm.GetRegion(Region)

        Success = mMercuryComm.SetProtocol(ProtocolValue.Gen2)

        If Success Then
            Success = mMercuryComm.SetRegion(Region)
        End If

        If Success Then
            Success = mMercuryComm.SetReaderConfiguration(ReaderConfigCode.MaxNominalTxPower, 1)
        End If

        If Success Then
            Success = mMercuryComm.SetReaderConfiguration(ReaderConfigCode.TxPowerStress, 0)
        End If

        If Success Then
            Success = ConfigureReader()
        End If

        Return Success
    End Function

    ''' <summary>
    ''' Sends the per-operation settings and stops at the first failing call. Power goes in
    ''' hundredths of a dBm, so 23.0 dBm is sent as 2300, and the same antenna is used to transmit
    ''' and receive.
    ''' </summary>
    Private Function ConfigureReader() As Boolean
        Dim Success As Boolean = True

        Success = mMercuryComm.SetReadTxPower(CUShort(mTxPower_dBm * 100))

        If Success Then
            Success = mMercuryComm.SetWriteTxPower(CUShort(mTxPower_dBm * 100))
        End If

        If Success Then
            Success = mMercuryComm.SetAntennaPort(mAntenna, mAntenna)
        End If

        If Success Then
            ' Session and target are sent as the byte values of their enums.
            Success = mMercuryComm.SetProtocolParameter(ProtocolValue.Gen2, &H0, Nothing, CByte(mGen2Session))
        End If

        If Success Then
            Success = mMercuryComm.SetProtocolParameter(ProtocolValue.Gen2, &H12, 0, Nothing)
        End If

        If Success Then
            Success = mMercuryComm.SetProtocolParameter(ProtocolValue.Gen2, &H1, 1, CByte(mGen2Target))
        End If

        If Success Then
            Success = mMercuryComm.SetProtocolParameter(ProtocolValue.Gen2, &H2, Nothing, 0)
        End If

        Return Success
    End Function

    ''' <summary>
    ''' Applies the same clamp as the TxPower_dBm setter, in place through ByRef, so 9.5 becomes 10.
    ''' </summary>
    Private Sub ValidateTxPower(ByRef TxPower_dBm As Double)
        If TxPower_dBm < MinTxPower_dBm Then
            TxPower_dBm = MinTxPower_dBm
        ElseIf TxPower_dBm > MaxTxPower_dBm Then
            TxPower_dBm = MaxTxPower_dBm
        End If
    End Sub

    ''' <summary>
    ''' Sets up a finish-recode run with the request, a fresh record store and the finish event,
    ''' which ThreadMain resets without making a pass; the timeout is whatever mProcessTimeOut_ms
    ''' holds.
    ''' </summary>
    Private Sub StartFinishRecodeTag(ByVal FinishTagReq As FinishTagRequest)
        mRecodeCount = 0
        mFinishTagReq = FinishTagReq
        mRecodeTagMgr = New RecodeTagManager
        mIsIdle = False
        SetState(CtrlState.Gen2Inventory)

        'Be sure tag reading is initialized
        Dim Configured As Boolean = ConfigureReader()

        mFinishRecodeTagEvent.Set()

        Dim TimerStarted As Boolean = mProcessTimeOutTimer.Change(mProcessTimeOut_ms, System.Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts a recode run on a copy of the request, and a fresh RecodeTagManager makes every tag
    ''' in the field new to this run.
    ''' </summary>
    Protected Function HandleRecodeTagStart(ByVal RecodeTagReq As RecodeTagRequest) As Boolean
        mRecodeCount = 0
        mRecodeTagReq = New RecodeTagRequest(RecodeTagReq)
        mRecodeTagMgr = New RecodeTagManager
        mIsIdle = False
        SetState(CtrlState.Gen2Inventory)

        'Be sure tag reading is initialized
        Dim Configured As Boolean = ConfigureReader()

        mRecodeTagEvent.Set()
        Dim TimerStarted As Boolean = mProcessTimeOutTimer.Change(mProcessTimeOut_ms, System.Threading.Timeout.Infinite)
    End Function

    ''' <summary>
    ''' One inventory, 500 ms by default; tags are gathered from the reader buffer in batches until
    ''' GetTagsRemaining reports none left.
    ''' </summary>
    Private Sub HandleReadTag(Optional ByVal Timeout_ms As UInt16 = 500)
        Dim ReturnedTags As List(Of RFIDTag) = New List(Of RFIDTag)
        Dim AWCTagList As List(Of RFIDTag) = New List(Of RFIDTag)

        Dim TagCount As Byte
        Dim Status As Boolean = True
        Dim TagsRemaining As Integer = 0

        Try
            ' The buffer is cleared first, so only tags from this inventory are returned.
            Status = mMercuryComm.ClearTagBuffer()
            Status = mMercuryComm.ReadTagMultiple(Timeout_ms, TagCount)

            If Status Then
                If TagCount > 0 Then
                    Do
                        Status = mMercuryComm.GetTagBuffer(MetaDataFlags.All, ReturnedTags)
                        Status = mMercuryComm.GetTagsRemaining(TagsRemaining)

                        AWCTagList.AddRange(ReturnedTags)
                    Loop While TagsRemaining > 0
                End If
            End If

            ' Status holds only the result of the last call, and the state goes Faulted only when
            ' that call failed with a nonzero error code.
            If Not Status AndAlso mMercuryComm.LastErrorCode <> 0 Then
                SetState(CtrlState.Faulted)
            End If
        Catch ex As Exception
            Log(LogLevel.Error, "Controller - Reading tags failed - %s", ex.Message)
            SetState(CtrlState.Faulted)
        End Try

        ' Raised on every path, with an empty list after a failure or exception.
        RaiseEvent RFIDTagsRead(Me, AWCTagList)
    End Sub

    ''' <summary>
    ''' Inventories and reads WordCount TID words from word 0 of each tag; the callers in this class
    ''' pass 6. Tags whose TID fails IsValidTagData are dropped, so TagList can hold fewer tags than
    ''' TagCount, and it is a new list even on failure.
    ''' </summary>
    Private Function ReadTagData(ByVal WordCount As Byte, ByVal Timeout_ms As UShort, ByRef TagList As List(Of RFIDTag)) As Boolean
        TagList = New List(Of RFIDTag)
        Dim ReturnedTags As List(Of RFIDTag) = New List(Of RFIDTag)
        Dim TagCount As Byte = 0
        Dim Status As Boolean = True
        Dim TagsRemaining As Integer = 0

        Try
            Status = mMercuryComm.ClearTagBuffer()
            Status = mMercuryComm.ReadTagMultiple(AntennaSelection.SelectCustom, C1G2.MemoryBank.TID, 0, _
                                                  WordCount, Timeout_ms, TagCount)

            If Status AndAlso TagCount > 0 Then
                Do
                    Status = mMercuryComm.GetTagBuffer(MetaDataFlags.All, ReturnedTags)
                    For Each MemTag As RFIDTag In ReturnedTags
                        If RFIDTag.IsValidTagData(MemTag.TagData) Then
                            TagList.Add(MemTag)
                        End If
                    Next
                    Status = mMercuryComm.GetTagsRemaining(TagsRemaining)
                Loop While TagsRemaining > 0
            End If

            ' A failure with error code 0 or &H400 leaves the state as it is, and any other error
            ' marks the controller Faulted; the returned Status is that of the last call made.
            If Not Status AndAlso mMercuryComm.LastErrorCode <> 0 AndAlso mMercuryComm.LastErrorCode <> &H400 Then
                SetState(CtrlState.Faulted)
            End If
        Catch ex As Exception
            Log(LogLevel.Error, "Controller - Reading tag data failed - %s", ex.Message)
            SetState(CtrlState.Faulted)
        End Try

        Return Status
    End Function

    Private Sub UpdateReaderInformation()
        If Not mMercuryComm.RefreshReaderInformation() Then
            SetState(CtrlState.Faulted)
            Return
        End If
        RaiseEvent ReaderInformationChange(Me, mMercuryComm.ReaderInformation)
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, so it only queues ProcessTimeout and leaves the handling to
    ''' the controller thread.
    ''' </summary>
    Private Sub ProcessTimeoutCallback(ByVal State As Object)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ProcessTimeout))
    End Sub

    Protected Function TryGetItemCrossRefId(ByVal ItemRefId As String, ByRef NewItemRefId As String) As Boolean
        ' Returns False with NewItemRefId left as Nothing when the key is absent; mFinishTagReq
        ' must already be set by a finish-recode start.
        TryGetItemCrossRefId = False           'Don't assume success
        NewItemRefId = Nothing                 'Don't return an invalid ID
        If mFinishTagReq.FinishRecodeList.ContainsKey(ItemRefId) Then
            NewItemRefId = mFinishTagReq.FinishRecodeList.Item(ItemRefId)
            TryGetItemCrossRefId = True
        End If
    End Function

    ''' <summary>
    ''' Connects with the library's default settings, reports whether that worked and disconnects;
    ''' any exception counts as not found.
    ''' </summary>
    Public Shared Function DetectReader(ByVal ComPort As String) As Boolean
        Dim Found As Boolean = False

        'Try to find the reader
        Dim m5eComm As MercuryComm = New MercuryComm

        Try
            m5eComm.Connect(ComPort)
            Found = m5eComm.IsConnected
            m5eComm.Disconnect()
            m5eComm = Nothing
        Catch ex As Exception
            Found = False
        End Try

        Return Found
    End Function

    Public Shared Function TxPowerIsValid(ByVal TxPower As Double) As Boolean
        ' Both ends are valid, so 10.0 and 23.0 return True.
        Return MinTxPower_dBm <= TxPower And TxPower <= MaxTxPower_dBm
    End Function

    ''' <summary>
    ''' A command queued for the controller thread: an event id plus optional data whose type
    ''' depends on the id, such as an EPCEncoding for write starts or an RFIDTag for kill starts.
    ''' </summary>
    Public Class CtrlEvent

        Public EventId As CtrlEventId
        Public Data As Object

        Public Sub New(ByVal EventId As CtrlEventId)
            Me.New(EventId, Nothing)
        End Sub

        Public Sub New(ByVal EventId As CtrlEventId, ByVal Data As Object)
            Me.EventId = EventId
            Me.Data = MayBeDBNull(Data)
        End Sub

        Public Overrides Function ToString() As String
            Dim Text As String = Me.EventId.ToString

            If Me.Data IsNot Nothing Then
                Text = Text & " - " & CStr(Me.Data)
            End If

            Return Text
        End Function

    End Class

    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal IsConnected As Boolean)

    ''' <summary>
    ''' Ids handled in HandleEvent; TagRead and GetReaderStatus are accepted and ignored.
    ''' </summary>
    Public Enum CtrlEventId As Integer
        ReadTagStart = 0
        ReadTagStop = 1
        ReadTag = 2
        TagRead = 3
        WriteTagStart = 4
        WriteTagStop = 5
        ReWriteTagStart = 6
        ReWriteTagStop = 7
        RecodeTagStart = 8
        RecodeTagStop = 9
        FinishRecodeStart = 10
        FinishRecodeStop = 11
        KillTagStart = 12
        KillTagStop = 13
        TagKilled = 14
        TagKillFailed = 15
        ProcessTimeout = 16
        GetReaderStatus = 17
    End Enum

    ''' <summary>
    ''' Reported through StatusChange and StatusText; Stopped is set when ThreadMain's loop ends.
    ''' </summary>
    Public Enum CtrlState As Integer
        Idle = 0
        Initializing = 1
        ReadingTag = 2
        WritingTag = 3
        Gen2Inventory = 4
        Gen2AutoInventory = 5
        GetReaderStatus = 6
        Gen2WriteEPC = 7              'Writes all Gen2 tags from a list
        KillingTag = 8
        Stopped = 9
        Faulted = 10
    End Enum

    ''' <summary>
    ''' TagKilled carries the EPC read before the kill; on failure it is Nothing and FailedMsg holds
    ''' the reason.
    ''' </summary>
    Public Delegate Sub KillTagResponseDelegate(ByVal sender As M5eControl, ByVal TagKilled As EPCEncoding, _
                                                ByVal Status As Boolean, ByVal FailedMsg As String)
    Public Delegate Sub RFIDProcessTimeoutDelegate(ByVal sender As M5eControl)
    Public Delegate Sub RFIDTagReadDelegate(ByVal sender As M5eControl, ByVal AWCTag As IAWCTag)
    Public Delegate Sub RFIDTagsReadDelegate(ByVal sender As M5eControl, ByVal TagList As List(Of RFIDTag))
    Public Delegate Sub ReaderInformationChangeDelegate(ByVal sender As M5eControl, ByVal ReaderInfo As ReaderInformation)
    ''' <summary>
    ''' Status is True only for a verified recode; TagRec is Nothing when no tag was found in the
    ''' field.
    ''' </summary>
    Public Delegate Sub RecodeResponseDelegate(ByVal sender As M5eControl, ByVal Status As Boolean, _
                                               ByVal TagRec As WriteTagRecord, ByVal FailedMsg As String)
    Public Delegate Sub StatusChangeDelegate(ByVal sender As M5eControl, ByVal Status As CtrlState)
    Public Delegate Sub TagWriteResponseDelegate(ByVal sender As Object, ByVal TagRec As WriteTagRecord)
    Public Delegate Sub WriteDataResponseDelegate(ByVal sender As M5eControl, ByVal Status As Boolean, ByVal TagRec As WriteTagRecord)

End Class
