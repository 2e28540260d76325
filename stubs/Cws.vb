' Stand-in for the outside NorthernApex library's CWS core server client, and for the server itself:
' the server for endpoint E is the folder E in the working directory. E/runs.csv holds the runs, each
' observation sent is appended to E/observations.csv, and while the folder is missing the client is
' disconnected and stores observations (when offline work is allowed) until it returns.
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports NorthernApex.RFID.EPCglobal.TDS

Namespace NorthernApex.CabineTRACK.CWS

    ''' <summary>
    ''' One run as the core server describes it.
    ''' </summary>
    Public Class CWSRFIDRecord
        Public Property RunNumber As String
        Public Property WareHouse As String
        Public Property ItemNumber As String
        Public Property Quantity As Integer
        Public Property PanelWidthASCII As String
        Public Property PanelLengthASCII As String
    End Class

End Namespace

Namespace NorthernApex.CabineTRACK.CWS.Comm

    ''' <summary>
    ''' A tag read or written at a station, as sent to the core server.
    ''' </summary>
    Public Class TagObservation

        Public Enum ObservationType
            Unknown = 0
            TagRead = 1
            TagWritten = 2
        End Enum

        Public Property Timestamp As DateTime
        Public Property Warehouse As String
        Public Property RunNumber As String
        Public Property StationName As String
        Public Property ObsType As ObservationType
        Public Property ReaderId As Integer
        Public Property Antenna As Integer
        Public Property Tag As EPCEncoding

    End Class

    ''' <summary>
    ''' Client of the core server: looks up runs, and from its thread watches the connection and
    ''' sends the tag observations given to it.
    ''' </summary>
    Public Class CoreClientControl
        Inherits NorthernApex.Threading.ThreadManager

        Public Delegate Sub ConnectionStatusChangedDelegate(ByVal client As CoreClientControl, ByVal status As Boolean)
        Public Delegate Sub TagObservationSentDelegate(ByVal client As CoreClientControl, ByVal total As Integer)
        Public Delegate Sub TagObservationStoredDelegate(ByVal client As CoreClientControl, ByVal total As Integer)

        Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
        Public Event TagObservationSent As TagObservationSentDelegate
        Public Event TagObservationStored As TagObservationStoredDelegate

        Private Const CheckInterval_ms As Integer = 250

        Private ReadOnly mCabinetId As String
        Private ReadOnly mAllowOffline As Boolean
        Private ReadOnly mPending As New NorthernApex.Threading.BlockingQueue(Of TagObservation)
        ' Observations waiting for the server; only the thread changes this list.
        Private ReadOnly mStored As New List(Of TagObservation)
        Private mConnected As Boolean
        Private mSentTotal As Integer
        Private mSendEnabled As Boolean
        Private mLookupEnabled As Boolean
        Private mClientEnabled As Boolean

        Private Sub New(ByVal cabinetId As String, ByVal endpointName As String, ByVal allowOffline As Boolean)
            mCabinetId = cabinetId
            Me.EndpointName = endpointName
            mAllowOffline = allowOffline
        End Sub

        ''' <summary>
        ''' Creates a client for the endpoint; it is not started.
        ''' </summary>
        Public Shared Function CreateClient(ByVal cabinetId As String, ByVal endpointName As String, ByVal allowOffline As Boolean) As CoreClientControl
            Return New CoreClientControl(cabinetId, endpointName, allowOffline)
        End Function

        ''' <summary>
        ''' Turns sending, lookups and the enabled status on or off.
        ''' </summary>
        Public Shared Sub EnableOptions(ByVal client As CoreClientControl, ByVal enableSend As Boolean, ByVal enableLookup As Boolean, ByVal enableStatus As Boolean)
            client.mSendEnabled = enableSend
            client.mLookupEnabled = enableLookup
            client.mClientEnabled = enableStatus
        End Sub

        ''' <summary>
        ''' The station's mode decides whether the client's own controls are open; the stand-in has
        ''' none, so only the lookup flag is kept.
        ''' </summary>
        Public Sub UpdateEnabledState(ByVal clientEnabled As Boolean, ByVal lookupEnabled As Boolean, ByVal readerEnabled As Boolean)
            mLookupEnabled = lookupEnabled
        End Sub

        ''' <summary>
        ''' The folder of the server; a new name is used from the next connection check.
        ''' </summary>
        Public Property EndpointName As String

        Public Overrides ReadOnly Property Name As String
            Get
                Return "CoreClient " & mCabinetId
            End Get
        End Property

        ''' <summary>
        ''' True while the thread runs, the server is there and the client is enabled.
        ''' </summary>
        Public Overrides ReadOnly Property Enabled As Boolean
            Get
                Return MyBase.Enabled AndAlso mConnected AndAlso mClientEnabled
            End Get
        End Property

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return mConnected
            End Get
        End Property

        ''' <summary>
        ''' -1 while the thread is not running, 0 connected, 1 disconnected, 2 disconnected with
        ''' observations stored.
        ''' </summary>
        Public ReadOnly Property StatusImageIndex As Integer
            Get
                If Not MyBase.Enabled Then Return -1
                If mConnected Then Return 0
                Return If(mStored.Count > 0, 2, 1)
            End Get
        End Property

        ''' <summary>
        ''' Fills a new record from the run's line in runs.csv; False for an unknown run or when the
        ''' server is away. The stand-in reads the file on every call, so useCache and since do nothing.
        ''' </summary>
        Public Function LookupCWSRFIDTag(ByVal runNumber As String, ByRef record As CWSRFIDRecord, ByVal useCache As Boolean, ByVal since As DateTime) As Boolean
            Dim runsFile As String = Path.Combine(EndpointName, "runs.csv")
            If Not mLookupEnabled OrElse Not File.Exists(runsFile) Then Return False
            Try
                For Each line As String In File.ReadAllLines(runsFile)
                    Dim f As String() = Array.ConvertAll(line.Split(","c), Function(s) s.Trim())
                    Dim quantity As Integer
                    ' A line whose first field is not a number (the header) is skipped.
                    If f.Length >= 6 AndAlso f(0) = runNumber AndAlso Long.TryParse(f(0), NumberStyles.None, CultureInfo.InvariantCulture, Nothing) AndAlso
                       Integer.TryParse(f(3), NumberStyles.None, CultureInfo.InvariantCulture, quantity) Then
                        record = New CWSRFIDRecord With {.RunNumber = f(0), .WareHouse = f(1), .ItemNumber = f(2), .Quantity = quantity,
                                                         .PanelWidthASCII = f(4), .PanelLengthASCII = f(5)}
                        Return True
                    End If
                Next
            Catch ex As IOException
                Logger.Log(Logging.LogLevel.Warning, "Run lookup in {0} failed: {1}", runsFile, ex.Message)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Queues the observation for the thread to send; dropped while sending is disabled.
        ''' </summary>
        Public Sub SendTagObservation(ByVal obs As TagObservation)
            If mSendEnabled Then
                mPending.Enqueue(obs)
            Else
                Logger.Log(Logging.LogLevel.Warning, "Sending is disabled: tag observation {0} dropped", obs.Tag)
            End If
        End Sub

        ''' <summary>
        ''' Stops the thread; True when it ended within Timeout_ms.
        ''' </summary>
        Public Function Disconnect(ByVal Timeout_ms As Integer) As Boolean
            If Not [Stop](Timeout_ms) Then Return False
            SetConnected(False)
            Return True
        End Function

        Protected Overrides Sub ThreadMain()
            Dim stopping As Boolean
            Do
                ' One more pass after the stop signal sends what was queued before it.
                stopping = WaitHandle.WaitAny({StopEvent, mPending.WaitHandle}, CheckInterval_ms) = 0
                Dim folder As String = EndpointName
                SetConnected(Directory.Exists(folder))
                Dim stored As Integer = 0
                Do Until mPending.IsEmpty
                    Dim obs As TagObservation = mPending.Dequeue()
                    If mConnected OrElse mAllowOffline Then
                        mStored.Add(obs)
                        stored += 1
                    Else
                        Logger.Log(Logging.LogLevel.Warning, "Core server {0} is away: tag observation {1} dropped", folder, obs.Tag)
                    End If
                Loop
                If mConnected Then SendStored(folder)
                If Not mConnected AndAlso stored > 0 Then RaiseEvent TagObservationStored(Me, mStored.Count)
            Loop Until stopping
        End Sub

        ''' <summary>
        ''' Appends the stored observations to observations.csv, oldest first, until one fails.
        ''' </summary>
        Private Sub SendStored(ByVal folder As String)
            Do While mStored.Count > 0
                Dim obs As TagObservation = mStored(0)
                Try
                    File.AppendAllText(Path.Combine(folder, "observations.csv"), String.Join(",",
                        obs.Timestamp.ToString("o", CultureInfo.InvariantCulture), obs.Warehouse, obs.RunNumber,
                        obs.StationName, obs.ObsType, obs.ReaderId, obs.Antenna, obs.Tag) & Environment.NewLine)
                Catch ex As IOException
                    Logger.Log(Logging.LogLevel.Warning, "Sending to core server {0} failed: {1}", folder, ex.Message)
                    SetConnected(False)
                    Return
                End Try
                mStored.RemoveAt(0)
                mSentTotal += 1
                RaiseEvent TagObservationSent(Me, mSentTotal)
            Loop
        End Sub

        Private Sub SetConnected(ByVal connected As Boolean)
            If connected = mConnected Then Return
            mConnected = connected
            RaiseEvent ConnectionStatusChanged(Me, connected)
        End Sub

    End Class

End Namespace
