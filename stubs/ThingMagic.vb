' Stand-in for the outside NorthernApex library's ThingMagic M5e types: reader enums, the select
' filter, the reader information and the Gen2 tag as the reader reports it.
Imports NorthernApex.RFID.EPCglobal.TDS

Namespace NorthernApex.RFID.ThingMagic

    Public Enum Antennas As Byte
        Antenna1 = 1
        Antenna2 = 2
    End Enum

    Public Enum RegionCodes As Byte
        NorthAmerica = 1
    End Enum

    Public Enum ReaderConfigCode As Byte
        TxPowerStress = 1
        MaxNominalTxPower = 2
    End Enum

    Public Enum ProtocolValue As Byte
        Gen2 = 5
    End Enum

    Public Enum MetaDataFlags As UShort
        All = &HFFFF
    End Enum

    Public Enum AntennaSelection As Byte
        SelectCustom = 0
    End Enum

    Public Enum SelectContents As Byte
        TID = 2
    End Enum

    ''' <summary>
    ''' A Gen2 select on a bit range of the tag's TID.
    ''' </summary>
    Public Class SelectFilter

        Private ReadOnly mInvert As Boolean
        Private ReadOnly mBitPointer As Integer
        Private ReadOnly mBitLength As Integer
        Private ReadOnly mData As Byte()

        ''' <summary>
        ''' BitLength bits of Data are compared with the TID from BitPointer on. Invert selects the
        ''' tags that do not match. Truncate only shapes a real tag's reply and is not modelled.
        ''' </summary>
        Public Sub New(ByVal Contents As SelectContents, ByVal Invert As Boolean, ByVal Truncate As Boolean, _
                       ByVal BitPointer As Integer, ByVal BitLength As Integer, ByVal Data As Byte())
            mInvert = Invert
            mBitPointer = BitPointer
            mBitLength = BitLength
            mData = Data
        End Sub

        Public Function Matches(ByVal Tid As Byte()) As Boolean
            Dim Match As Boolean = mData.Length * 8 >= mBitLength AndAlso Tid.Length * 8 >= mBitPointer + mBitLength
            For i As Integer = 0 To mBitLength - 1
                If Not Match Then Exit For
                Match = Bit(Tid, mBitPointer + i) = Bit(mData, i)
            Next
            Return Match Xor mInvert
        End Function

        Private Shared Function Bit(ByVal Data As Byte(), ByVal Index As Integer) As Integer
            Return (Data(Index \ 8) >> (7 - Index Mod 8)) And 1
        End Function

    End Class

    Public Class ReaderInformation

        Friend Sub New(ByVal SerialNumber As String)
            Me.SerialNumber = SerialNumber
        End Sub

        ''' <summary>
        ''' The serial number or port the reader was connected by.
        ''' </summary>
        Public ReadOnly Property SerialNumber As String

    End Class

End Namespace

Namespace NorthernApex.RFID.ThingMagic.C1G2

    Public Enum Session As Byte
        S0 = 0
        S1 = 1
        S2 = 2
        S3 = 3
    End Enum

    Public Enum Target As Byte
        A = 0
        B = 1
        AB = 2
        BA = 3
    End Enum

    Public Enum MemoryBank As Byte
        Reserved = 0
        EPC = 1
        TID = 2
        User = 3
    End Enum

    ''' <summary>
    ''' A tag as the reader reports it: its EPC and the data read from its TID bank.
    ''' </summary>
    Public Class RFIDTag

        Public Sub New(ByVal EPCData As EPCEncoding, ByVal TagData As Byte())
            Me.EPCData = EPCData
            Me.TagData = TagData
        End Sub

        ''' <summary>
        ''' The EPC, decoded as AWC96/AWC128 when it carries an AWC header.
        ''' </summary>
        Public ReadOnly Property EPCData As EPCEncoding

        ''' <summary>
        ''' The TID data read.
        ''' </summary>
        Public ReadOnly Property TagData As Byte()

        Public ReadOnly Property TagDataBytes As Byte()
            Get
                Return TagData
            End Get
        End Property

        ''' <summary>
        ''' The length of TagData in bits.
        ''' </summary>
        Public ReadOnly Property TagDataLength As Integer
            Get
                Return TagData.Length * 8
            End Get
        End Property

        ''' <summary>
        ''' Upper-case hex of TagData.
        ''' </summary>
        Public ReadOnly Property TagId As String
            Get
                Return HexText.FromBytes(TagData)
            End Get
        End Property

        ''' <summary>
        ''' True for at least 8 bytes (64 bits), what a TID select needs.
        ''' </summary>
        Public Shared Function IsValidTagData(ByVal Data As Byte()) As Boolean
            Return Data IsNot Nothing AndAlso Data.Length >= 8
        End Function

    End Class

End Namespace
