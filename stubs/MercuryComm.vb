' Stand-in for the M5e RFID reader behind the outside NorthernApex library's MercuryComm. No
' device is used: the reader named X (FTDI serial number or port) is the text file X.field in the
' working directory, one tag a line: TID hex, EPC hex, reserved-bank hex (kill password words 0-1,
' access password words 2-3), comma separated; blank lines are ignored. Every command reads the
' file again and every write saves it, so a change made to the file is seen at once.
Imports System.IO
Imports NorthernApex.FTDI
Imports NorthernApex.Utility
Imports NorthernApex.RFID.EPCglobal.TDS
Imports NorthernApex.RFID.ThingMagic.C1G2

Namespace NorthernApex.RFID.ThingMagic

    Public Class MercuryComm

        Private Const ErrNoTag As Integer = &H400       'No tag answered
        Private Const ErrManyTags As Integer = &H401    'More than one tag answered a write without a filter
        Private Const ErrRefused As Integer = &H402     'Read-only or unmodelled bank, or a zero kill password
        Private Const ErrNoReader As Integer = &H7F00   'Not connected, or the field file is gone

        Private mName As String
        Private mConnected As Boolean
        Private mLastErrorCode As Integer
        Private mReaderInformation As ReaderInformation
        Private mRegion As RegionCodes = RegionCodes.NorthAmerica
        ' The read and write power last set, in hundredths of a dBm
        Private mReadTxPower As UShort
        Private mWriteTxPower As UShort
        Private ReadOnly mBuffer As New List(Of RFIDTag)
        Private mLines As List(Of String)       'The file's lines as last loaded

        Private Class FieldTag
            Public Line As Integer
            Public Tid As Byte()
            Public Epc As UShort()
            Public Reserved As UShort()
        End Class

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return mConnected
            End Get
        End Property

        ''' <summary>
        ''' 0 after a command succeeded (an inventory that found nothing leaves &amp;H400).
        ''' </summary>
        Public ReadOnly Property LastErrorCode As Integer
            Get
                Return mLastErrorCode
            End Get
        End Property

        Public ReadOnly Property ReaderInformation As ReaderInformation
            Get
                Return mReaderInformation
            End Get
        End Property

        Public ReadOnly Property MaxTxPower_dBm As Double = 30.0

        Private ReadOnly Property FilePath As String
            Get
                Return mName & ".field"
            End Get
        End Property

        Public Function Connect(ByVal Connection As FTDIUSBConnection) As Boolean
            Return Connect(Connection.SerialNumber, 9600)
        End Function

        Public Function Connect(ByVal Port As String) As Boolean
            Return Connect(Port, 9600)
        End Function

        ''' <summary>
        ''' Succeeds while Port.field exists, at any baud rate.
        ''' </summary>
        Public Function Connect(ByVal Port As String, ByVal BaudRate As Integer) As Boolean
            mName = Port
            mConnected = True
            mConnected = Answers()
            If mConnected Then mReaderInformation = New ReaderInformation(Port)
            Return mConnected
        End Function

        Public Sub Disconnect()
            mConnected = False
            mBuffer.Clear()
        End Sub

        Public Function SetBaudRate(ByVal BaudRate As Integer) As Boolean
            Return Answers()
        End Function

        Public Function GetRegion(ByRef Region As RegionCodes) As Boolean
            If Not Answers() Then Return False
            Region = mRegion
            Return True
        End Function

        Public Function SetRegion(ByVal Region As RegionCodes) As Boolean
            If Not Answers() Then Return False
            mRegion = Region
            Return True
        End Function

        Public Function SetProtocol(ByVal Protocol As ProtocolValue) As Boolean
            Return Answers()
        End Function

        Public Function SetReaderConfiguration(ByVal Code As ReaderConfigCode, ByVal Value As Byte) As Boolean
            Return Answers()
        End Function

        Public Function SetProtocolParameter(ByVal Protocol As ProtocolValue, ByVal Parameter As Byte, _
                                             ByVal Selector As Byte, ByVal Value As Byte) As Boolean
            Return Answers()
        End Function

        Public Function SetAntennaPort(ByVal TxPort As Antennas, ByVal RxPort As Antennas) As Boolean
            Return Answers()
        End Function

        Public Function SetReadTxPower(ByVal Power As UShort) As Boolean
            If Not Answers() Then Return False
            mReadTxPower = Power
            Return True
        End Function

        Public Function SetWriteTxPower(ByVal Power As UShort) As Boolean
            If Not Answers() Then Return False
            mWriteTxPower = Power
            Return True
        End Function

        Public Function RefreshReaderInformation() As Boolean
            If Not Answers() Then Return False
            mReaderInformation = New ReaderInformation(mName)
            Return True
        End Function

        ''' <summary>
        ''' The stand-in's reader is always at 25 degrees; fails once the reader is gone.
        ''' </summary>
        Public Function GetTemperature(ByRef DegreesC As Byte) As Boolean
            If Not Answers() Then Return False
            DegreesC = 25
            Return True
        End Function

        Public Function ClearTagBuffer() As Boolean
            mBuffer.Clear()
            Return Answers()
        End Function

        ''' <summary>
        ''' Inventory for the whole timeout. Each tag found is buffered with its EPC and its full TID.
        ''' </summary>
        Public Function ReadTagMultiple(ByVal Timeout_ms As UShort, ByRef TagCount As Byte) As Boolean
            Return Inventory(Timeout_ms, Function(t) t.Tid, TagCount)
        End Function

        ''' <summary>
        ''' Inventory that reads WordCount words of the TID bank from WordAddress on. Tags whose TID is
        ''' shorter do not answer; the other banks are not modelled here and no tag answers for them.
        ''' </summary>
        Public Function ReadTagMultiple(ByVal Selection As AntennaSelection, ByVal Bank As MemoryBank, _
                                        ByVal WordAddress As UInteger, ByVal WordCount As Byte, _
                                        ByVal Timeout_ms As UShort, ByRef TagCount As Byte) As Boolean
            Dim First As Integer = CInt(WordAddress) * 2, Count As Integer = WordCount * 2
            Return Inventory(Timeout_ms, Function(t) If(Bank = MemoryBank.TID AndAlso t.Tid.Length >= First + Count, _
                                                        ArrayEx.GetSubset(t.Tid, First, Count), Nothing), TagCount)
        End Function

        ''' <summary>
        ''' Hands over and empties the tag buffer.
        ''' </summary>
        Public Function GetTagBuffer(ByVal Flags As MetaDataFlags, ByRef Tags As List(Of RFIDTag)) As Boolean
            Tags = New List(Of RFIDTag)(mBuffer)
            mBuffer.Clear()
            Return True
        End Function

        Public Function GetTagsRemaining(ByRef Remaining As Integer) As Boolean
            Remaining = mBuffer.Count
            Return True
        End Function

        ''' <summary>
        ''' Writes Words at WordAddress of the EPC bank (word 2 is the first EPC word) or the reserved
        ''' bank of every tag the filter selects. The access password is accepted; locking is not modelled.
        ''' </summary>
        Public Function WriteTagData(ByVal Timeout_ms As UInteger, ByVal Bank As MemoryBank, ByVal WordAddress As UInteger, _
                                     ByVal Filter As SelectFilter, ByVal Words As UShort(), ByVal AccessPassword As UInteger) As Boolean
            Return Write(Bank, WordAddress, Words, Filter)
        End Function

        ''' <summary>
        ''' Writes the one tag in the field; fails when there is not exactly one.
        ''' </summary>
        Public Function WriteTagData(ByVal Timeout_ms As UInteger, ByVal Bank As MemoryBank, ByVal WordAddress As UInteger, _
                                     ByVal Words As UShort()) As Boolean
            Return Write(Bank, WordAddress, Words, Nothing)
        End Function

        ''' <summary>
        ''' Kills the selected tags whose kill password (reserved words 0-1) is not zero; a killed tag
        ''' leaves the file.
        ''' </summary>
        Public Function KillTag(ByVal Timeout_ms As UInteger, ByVal Filter As SelectFilter) As Boolean
            If Not Answers() Then Return False
            Dim Tags As List(Of FieldTag) = LoadTags().Where(Function(t) Filter.Matches(t.Tid)).ToList()
            If Tags.Count = 0 Then Return Fail(ErrNoTag)
            Dim Killed As List(Of FieldTag) = Tags.Where(Function(t) t.Reserved(0) <> 0 OrElse t.Reserved(1) <> 0).ToList()
            Save(Killed, True)
            Return If(Killed.Count = Tags.Count, True, Fail(ErrRefused))
        End Function

        ''' <summary>
        ''' True while connected and the file exists; sets LastErrorCode either way.
        ''' </summary>
        Private Function Answers() As Boolean
            mLastErrorCode = If(mConnected AndAlso File.Exists(FilePath), 0, ErrNoReader)
            Return mLastErrorCode = 0
        End Function

        Private Function Fail(ByVal Code As Integer) As Boolean
            mLastErrorCode = Code
            Return False
        End Function

        ''' <summary>
        ''' Waits the timeout, then buffers every tag for which Data gives something. Finding nothing
        ''' succeeds with TagCount 0 and LastErrorCode &amp;H400.
        ''' </summary>
        Private Function Inventory(ByVal Timeout_ms As Integer, ByVal Data As Func(Of FieldTag, Byte()), ByRef TagCount As Byte) As Boolean
            TagCount = 0
            System.Threading.Thread.Sleep(Timeout_ms)
            If Not Answers() Then Return False
            For Each Tag As FieldTag In LoadTags()
                Dim TagData As Byte() = Data(Tag)
                If TagData Is Nothing Then Continue For
                mBuffer.Add(New RFIDTag(EPCEncoding.FromWords(Tag.Epc), TagData))
                TagCount = CByte(Math.Min(TagCount + 1, 255))
            Next
            If TagCount = 0 Then mLastErrorCode = ErrNoTag
            Return True
        End Function

        Private Function Write(ByVal Bank As MemoryBank, ByVal WordAddress As UInteger, ByVal Words As UShort(), ByVal Filter As SelectFilter) As Boolean
            If Not Answers() Then Return False
            Dim Tags As List(Of FieldTag) = LoadTags().Where(Function(t) Filter Is Nothing OrElse Filter.Matches(t.Tid)).ToList()
            If Tags.Count = 0 Then Return Fail(ErrNoTag)
            If Filter Is Nothing AndAlso Tags.Count > 1 Then Return Fail(ErrManyTags)
            If Bank <> MemoryBank.EPC AndAlso Bank <> MemoryBank.Reserved Then Return Fail(ErrRefused)
            Dim Start As Integer = If(Bank = MemoryBank.EPC, CInt(WordAddress) - 2, CInt(WordAddress))
            For Each Tag As FieldTag In Tags
                Dim Memory As UShort() = If(Bank = MemoryBank.EPC, Tag.Epc, Tag.Reserved)
                If Memory.Length < Start + Words.Length Then ReDim Preserve Memory(Start + Words.Length - 1)
                Array.Copy(Words, 0, Memory, Start, Words.Length)
                If Bank = MemoryBank.EPC Then Tag.Epc = Memory Else Tag.Reserved = Memory
            Next
            Save(Tags, False)
            Return True
        End Function

        Private Function LoadTags() As List(Of FieldTag)
            mLines = File.ReadAllLines(FilePath).ToList()
            Dim Tags As New List(Of FieldTag)
            For i As Integer = 0 To mLines.Count - 1
                If mLines(i).Trim() = "" Then Continue For
                Dim Parts As String() = mLines(i).Split(","c)
                Dim Reserved As UShort() = HexText.ToWords(HexText.ToBytes(If(Parts.Length > 2, Parts(2), "")))
                If Reserved.Length < 4 Then ReDim Preserve Reserved(3)
                Tags.Add(New FieldTag With {.Line = i, .Tid = HexText.ToBytes(Parts(0)), _
                                            .Epc = HexText.ToWords(HexText.ToBytes(Parts(1))), .Reserved = Reserved})
            Next
            Return Tags
        End Function

        ''' <summary>
        ''' Rewrites the lines of the given tags (or removes them) and saves the file.
        ''' </summary>
        Private Sub Save(ByVal Tags As List(Of FieldTag), ByVal Remove As Boolean)
            If Tags.Count = 0 Then Return
            For Each Tag As FieldTag In Tags
                mLines(Tag.Line) = If(Remove, Nothing, String.Join(",", HexText.FromBytes(Tag.Tid), _
                                      HexText.FromBytes(HexText.ToBytes(Tag.Epc)), HexText.FromBytes(HexText.ToBytes(Tag.Reserved))))
            Next
            File.WriteAllLines(FilePath, mLines.Where(Function(l) l IsNot Nothing))
        End Sub

    End Class

End Namespace
