Imports System.Collections.Concurrent
Imports System.Threading
Imports NorthernApex.CabineTRACK.AWC
Imports NorthernApex.RFID.EPCglobal.TDS
Imports NorthernApex.RFID.ThingMagic.C1G2

''' <summary>
''' The reader controller's operations run against the stand-in reader, one reader (and field file) a test.
''' </summary>
Public Class ReaderTests

    ''' <summary>
    ''' Each test gets new collections in StartReader; the reader's event handlers add to them from
    ''' its own threads, and Take waits on them with a timeout.
    ''' </summary>
    Private Reader As M5eControl
    Private Name As String
    Private Writes As BlockingCollection(Of WriteTagRecord)
    Private Recodes As BlockingCollection(Of (Status As Boolean, Record As WriteTagRecord, Message As String))
    Private Kills As BlockingCollection(Of (Status As Boolean, Tag As EPCEncoding, Message As String))
    Private Reads As BlockingCollection(Of List(Of RFIDTag))
    Private Timeouts As BlockingCollection(Of DateTime)

    ''' <summary>
    ''' Starts the reader named after the test (the settings' reader, or the controller given) on an
    ''' empty field and waits until it is connected.
    ''' </summary>
    Private Sub StartReader(Optional ByVal control As M5eControl = Nothing)
        ' The test's method name serves as both the reader's serial number and its field file,
        ' which keeps each test's field separate.
        Name = TestContext.CurrentContext.Test.MethodName
        If control IsNot Nothing Then control.SerialNumber = Name
        ' With no lines given, the field starts empty.
        Scratch.WriteField(Name)
        App.Configuration.RG900_SerialNumber = Name
        Writes = New BlockingCollection(Of WriteTagRecord)
        Recodes = New BlockingCollection(Of (Boolean, WriteTagRecord, String))
        Kills = New BlockingCollection(Of (Boolean, EPCEncoding, String))
        Reads = New BlockingCollection(Of List(Of RFIDTag))
        Timeouts = New BlockingCollection(Of DateTime)
        ' Handlers are attached before Start so that no event fired during connection is missed.
        Dim connected As New ManualResetEvent(False)
        Reader = If(control, M5eControl.CreateReader())
        AddHandler Reader.ConnectionStatusChanged, Sub(isConnected) If isConnected Then connected.Set()
        AddHandler Reader.TagWriteResponse, Sub(sender, record) Writes.Add(record)
        AddHandler Reader.RecodeResponse, Sub(sender, ok, record, message) Recodes.Add((ok, record, message))
        AddHandler Reader.KillTagResponse, Sub(sender, tag, ok, message) Kills.Add((ok, tag, message))
        AddHandler Reader.RFIDTagsRead, Sub(sender, tags) Reads.Add(tags)
        AddHandler Reader.RFIDProcessTimeout, Sub(sender) Timeouts.Add(DateTime.Now)
        Reader.Start()
        ' Both the connected event and the running worker thread are required within 10 s each.
        Assert.That(connected.WaitOne(10000) AndAlso SpinWait.SpinUntil(Function() Reader.Enabled, 10000), "The reader did not connect")
    End Sub

    <TearDown>
    Public Sub StopReader()
        ' Teardown destroys the reader even when a test fails, so its thread does not carry over
        ' into the next test.
        If Reader IsNot Nothing Then M5eControl.DestroyReader(Reader)
        Reader = Nothing
    End Sub

    Private Shared Function Take(Of T)(ByVal events As BlockingCollection(Of T), Optional ByVal seconds As Integer = 5) As T
        Dim item As T
        ' Assert.Fail throws, so a timed-out Take never returns the default item.
        If Not events.TryTake(item, seconds * 1000) Then Assert.Fail("No event within {0} s", seconds)
        Return item
    End Function

    Private Shared Sub Drain(Of T)(ByVal events As BlockingCollection(Of T))
        ' Nothing passed to the ByRef item discards every pending event.
        Do While events.TryTake(Nothing)
        Loop
    End Sub

    ''' <summary>
    ''' A tag coded AWC96 with the item given; its TID differs from the others' within the first 64 bits.
    ''' </summary>
    Private Shared Function AwcTag(ByVal number As Integer, ByVal item As String) As String
        ' The TID is E2801170, then number as 8 hex digits, then 8 zeros, for 96 bits; number 9
        ' gives E28011700000000900000000, so different numbers differ inside the first 64 bits
        ' that a TID select needs.
        Return String.Format("E2801170{0:X8}00000000,{1},0000000000000000", number, New AWC96 With {.ItemNumber = item, .SerialNumber = CUShort(number)})
    End Function

    ''' <summary>
    ''' One write on the field given: its first response, once the write has stopped.
    ''' </summary>
    Private Function WriteOnce(ByVal tag As AWC96, ByVal ParamArray field As String()) As WriteTagRecord
        Scratch.WriteField(Name, field)
        ' The first argument is the process timeout in milliseconds, as the empty-field timeout
        ' test shows.
        Reader.StartWriteTag(5000, tag)
        Dim record As WriteTagRecord = Take(Writes)
        Assert.That(Reader.StopWriteTagWithWait(), "The write did not stop")
        ' Responses the write made before it stopped are discarded, so the next WriteOnce's Take
        ' sees only its own.
        Drain(Writes)
        Return record
    End Function

    <Test>
    Public Sub WriteCodesTheOneBlankTag()
        StartReader()
        Assert.That(SpinWait.SpinUntil(Function() Reader.StatusText = M5eControl.CtrlState.Idle.ToString(), 5000), "Connected, the reader is idle")
        Dim tag As New AWC96 With {.ItemNumber = "204518", .SerialNumber = 1}
        Dim record As WriteTagRecord = WriteOnce(tag, Scratch.BlankTag(1))
        Assert.That(record.Success, record.FailureMsg)
        Assert.That(record.ErrorCode, [Is].EqualTo(WriteTagRecord.TagError.None))
        ' The field keeps its single line, and that line's second column now holds the new EPC.
        Assert.That(Scratch.ReadField(Name).Single().Split(","c)(1), [Is].EqualTo(tag.ToString()))
    End Sub

    <Test>
    Public Sub RewriteKeepsTheTagsOwnFieldsAndFindsTheReader()
        StartReader()
        Dim coded As New AWC96 With {.ItemNumber = "111", .SerialNumber = 7, .Shift = 2, .OriginCode = 3}
        ' The tag's TID embeds 7, and its EPC holds item 111, serial 7, shift 2 and origin 3.
        Scratch.WriteField(Name, "E28011700000000700000000," & coded.ToString() & ",0000000000000000")
        Reader.StartReWriteTag(5000, New AWC96 With {.ItemNumber = "222", .SerialNumber = 1, .Shift = 1})
        Assert.That(Take(Writes).Success, [Is].True)
        Dim written As AWC96 = DirectCast(EPCEncoding.FromHex(Scratch.ReadField(Name).Single().Split(","c)(1)), AWC96)
        ' Only the item comes from the request; serial 7, shift 2 and origin 3 stay as the tag had
        ' them.
        Assert.That({written.ItemNumber, CStr(written.SerialNumber), CStr(written.Shift), CStr(written.OriginCode)}, [Is].EqualTo({"222", "7", "2", "3"}))
        Assert.That({M5eControl.DetectReader(Name), M5eControl.DetectReader("NoSuchReader")}, [Is].EqualTo({True, False}))
    End Sub

    <Test>
    Public Sub WriteRefusesAnEmptyCrowdedOrCodedField()
        StartReader()
        Dim tag As New AWC96 With {.ItemNumber = "204518", .SerialNumber = 2}
        Dim coded As String = AwcTag(9, "17")
        Dim empty As WriteTagRecord = WriteOnce(tag)
        Dim crowded As WriteTagRecord = WriteOnce(tag, Scratch.BlankTag(1), Scratch.BlankTag(2))
        ' The field is read before the next WriteOnce replaces it, to show that a crowded field is
        ' left unchanged.
        Dim crowdedField As String() = Scratch.ReadField(Name)
        Dim written As WriteTagRecord = WriteOnce(tag, coded)
        ' Assert.Multiple reports every failing case, not just the first.
        Assert.Multiple(
            Sub()
                Assert.That(empty.ErrorCode, [Is].EqualTo(WriteTagRecord.TagError.NoTagFound))
                Assert.That(empty.Success, [Is].False)
                Assert.That(crowded.ErrorCode, [Is].EqualTo(WriteTagRecord.TagError.MultipleTags))
                Assert.That(crowded.Success, [Is].False)
                Assert.That(crowdedField, [Is].EqualTo({Scratch.BlankTag(1), Scratch.BlankTag(2)}))
                Assert.That(written.Status, [Is].EqualTo(WriteTagRecord.TagStatus.Ignored))
                Assert.That(written.Success, [Is].False)
                Assert.That(Scratch.ReadField(Name), [Is].EqualTo({coded}))
            End Sub)
    End Sub

    <Test>
    Public Sub RecodeRewritesTheRequestedItemOnly()
        StartReader()
        Dim other As String = AwcTag(2, "222")
        ' Items 111, 222 and 111 with serial numbers 1, 2 and 3; only the two 111 tags should be
        ' recoded.
        Scratch.WriteField(Name, AwcTag(1, "111"), other, AwcTag(3, "111"))
        Reader.StartRecodeTag("111", "333", ProcessCodes.Finished, 2)
        ' Three responses are expected: two recodes and one refusal for the 222 tag.
        Dim responses = {Take(Recodes), Take(Recodes), Take(Recodes)}
        Assert.That(SpinWait.SpinUntil(Function() Reader.IsIdle, 1000), "The recode did not end after the second tag")
        Dim field As String() = Scratch.ReadField(Name)
        Dim tags As AWC96() = field.Select(Function(line) DirectCast(EPCEncoding.FromHex(line.Split(","c)(1)), AWC96)).ToArray()
        Assert.Multiple(
            Sub()
                Assert.That(responses.Count(Function(r) r.Status), [Is].EqualTo(2))
                Dim refused = responses.Single(Function(r) Not r.Status)
                Assert.That(refused.Record.TagId, [Is].EqualTo(other.Split(","c)(0)))
                Assert.That(refused.Message, [Is].Not.Empty)
                ' No fourth response may follow, since the count of 2 ends the recode.
                Assert.That(Recodes.Count, [Is].EqualTo(0))
                Assert.That(field(1), [Is].EqualTo(other))
                Assert.That(tags.Select(Function(t) t.ItemNumber), [Is].EqualTo({"333", "222", "333"}))
                ' The refused tag keeps the Raw process code; the recoded ones get Finished.
                Assert.That(tags.Select(Function(t) t.ProcessCode), [Is].EqualTo({ProcessCodes.Finished, ProcessCodes.Raw, ProcessCodes.Finished}))
                Assert.That(tags.Select(Function(t) CInt(t.SerialNumber)), [Is].EqualTo({1, 2, 3}))
            End Sub)
    End Sub

    <Test>
    Public Sub KillRemovesTheTagReadAndRefusesOneNotInTheField()
        StartReader()
        Scratch.WriteField(Name, Scratch.BlankTag(1))
        ' A single read supplies the RFIDTag that the kill needs.
        Reader.ReadTag()
        Dim tag As RFIDTag = Take(Reads).Single()
        Reader.StartKillTag(3000, tag)
        Dim killed = Take(Kills)
        Assert.That(killed.Status, killed.Message)
        Assert.That(killed.Tag, [Is].EqualTo(tag.EPCData))
        Assert.That(Scratch.ReadField(Name), [Is].Empty)

        Scratch.WriteField(Name, Scratch.BlankTag(2))
        ' Tag 1 is gone and only blank tag 2 is in the field, so this kill must be refused and the
        ' field left as it is.
        Reader.StartKillTag(3000, tag)
        Dim refused = Take(Kills)
        Assert.That(refused.Status, [Is].False)
        Assert.That(refused.Message, [Is].Not.Empty)
        Assert.That(Scratch.ReadField(Name), [Is].EqualTo({Scratch.BlankTag(2)}))
    End Sub

    <Test>
    Public Sub ReadPollReportsEveryTagUntilStopped()
        StartReader()
        Scratch.WriteField(Name, Scratch.BlankTag(1), Scratch.BlankTag(2))
        ' With an infinite timeout the poll runs until it is stopped; two reads in a row must each
        ' report both tags.
        Reader.StartReadTag(Timeout.Infinite)
        Dim tids = {Scratch.BlankTag(1).Split(","c)(0), Scratch.BlankTag(2).Split(","c)(0)}
        Assert.That(Take(Reads).Select(Function(t) t.TagId), [Is].EquivalentTo(tids))
        Assert.That(Take(Reads).Select(Function(t) t.TagId), [Is].EquivalentTo(tids))
        Assert.That(Reader.StopReadTagWithWait(), [Is].True)
        Drain(Reads)
        ' After the stop and the drain, no further read may arrive within 700 ms.
        Assert.That(Reads.TryTake(Nothing, 700), [Is].False, "The poll went on after the stop")
    End Sub

    ''' <summary>
    ''' Queues a finish-recode request, which only a derived controller can do.
    ''' </summary>
    Private Class FinishingReader
        Inherits M5eControl
        Public Sub StartFinishRecode()
            ' The 60 s timeout is much longer than Take's 5 s, so a read arriving in time shows
            ' the finish recode does not hold the controller for its whole timeout.
            mProcessTimeOut_ms = 60000
            ' The request goes straight onto the controller's protected event queue, which only a
            ' derived class can reach.
            mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.FinishRecodeStart, New FinishTagRequest(1, False, False, False)))
        End Sub
    End Class

    <Test>
    Public Sub FinishRecodeLeavesThePollItsTurn()
        Dim finishing As New FinishingReader()
        StartReader(finishing)
        Scratch.WriteField(Name, Scratch.BlankTag(1))
        finishing.StartFinishRecode()
        Reader.StartReadTag(Timeout.Infinite)
        Assert.That(Take(Reads).Single().TagId, [Is].EqualTo(Scratch.BlankTag(1).Split(","c)(0)))
    End Sub

    <Test>
    Public Sub WriteOnAnEmptyFieldEndsAtTheProcessTimeout()
        StartReader()
        Dim started As DateTime = DateTime.Now
        Reader.StartWriteTag(1000, New AWC96 With {.ItemNumber = "204518"})
        ' The timeout event must come at least the 1000 ms process timeout after the write
        ' started.
        Assert.That(Take(Timeouts) - started, [Is].GreaterThanOrEqualTo(TimeSpan.FromSeconds(1)))
        Assert.That(Reader.IsIdle)
        Drain(Writes)
        ' Once the timeout has fired, the write must send no more responses.
        Assert.That(Writes.TryTake(Nothing, 700), [Is].False, "The write went on after the timeout")
    End Sub

    <Test>
    Public Sub TxPowerIsKeptToTheReaderRange()
        Dim control As New M5eControl()
        Try
            ' The setter's effect is read back through the property.
            Dim clamp = Function(dBm As Double)
                            control.TxPower_dBm = dBm
                            Return control.TxPower_dBm
                        End Function
            ' The power is kept within 10 to 23 dBm: for example 9.9 becomes 10.0, 23.1 becomes
            ' 23.0, and 17.5 stays as it is.
            Assert.That({5.0, 9.9, 10.0, 17.5, 23.0, 23.1, 30.0}.Select(clamp), [Is].EqualTo({10.0, 10.0, 10.0, 17.5, 23.0, 23.0, 23.0}))
            ' TxPowerIsValid uses the same inclusive bounds, so 10.0 and 23.0 pass while 9.9 and
            ' 23.1 fail.
            Assert.That({10.0, 23.0, 9.9, 23.1}.Select(AddressOf M5eControl.TxPowerIsValid), [Is].EqualTo({True, True, False, False}))
        Finally
            ' The controller was never started, but it is still destroyed so the test leaves
            ' nothing behind.
            M5eControl.DestroyReader(control)
        End Try
    End Sub

End Class
