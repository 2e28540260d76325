' Stand-in for the outside NorthernApex library's CabineTRACK AWC tag codings and write records.
' The AWC bit layout is this stand-in's own.
Imports NorthernApex.RFID.EPCglobal.TDS

Namespace NorthernApex.CabineTRACK.AWC

    Public Enum ProcessCodes
        Raw = 0
        Cut = 1
        Machined = 2
        Sanded = 3
        Assembled = 4
        Primed = 5
        Painted = 6
        Glazed = 7
        Finished = 8
        Inspected = 9
        Packed = 10
        Shipped = 11
        Returned = 12
        Repaired = 13
        Recoded = 14
        Other = 15
    End Enum

    Public Interface IAWCTag
        Property MfrCode As Byte
        Property FilterValue As Byte
        Property PlantCode As Byte
        Property StationId As Byte
        Property ProcessCode As ProcessCodes
        Property ItemNumber As String
        Property Shift As Byte
        Property SerialNumber As UShort
        Property AntennaData As Byte
        Property OriginCode As Byte
        Property ProductType As Byte
        Property TestingCode As Byte
        ''' <summary>
        ''' The EPC as upper-case hex.
        ''' </summary>
        ReadOnly Property EPC As String
    End Interface

    ''' <summary>
    ''' The fields shared by AWC96 and AWC128, kept in the words. Bits from the most significant:
    ''' header 8, MfrCode 8, FilterValue 3, PlantCode 4, StationId 8, ProcessCode 4, ProductType 4,
    ''' OriginCode 4, TestingCode 2, AntennaData 2, Shift 2, SerialNumber 16, ItemNumber (30 or 62),
    ''' 1 spare. A value too wide for its field loses its high bits.
    ''' </summary>
    Public MustInherit Class AWCEncoding
        Inherits EPCEncoding
        Implements IAWCTag

        Private ReadOnly mItemBits As Integer

        Protected Sub New(ByVal Words As UShort(), ByVal ItemBits As Integer)
            MyBase.New(Words)
            mItemBits = ItemBits
        End Sub

        Public Property MfrCode As Byte Implements IAWCTag.MfrCode
            Get
                Return CByte(GetBits(8, 8))
            End Get
            Set(ByVal value As Byte)
                SetBits(8, 8, value)
            End Set
        End Property

        Public Property FilterValue As Byte Implements IAWCTag.FilterValue
            Get
                Return CByte(GetBits(16, 3))
            End Get
            Set(ByVal value As Byte)
                SetBits(16, 3, value)
            End Set
        End Property

        Public Property PlantCode As Byte Implements IAWCTag.PlantCode
            Get
                Return CByte(GetBits(19, 4))
            End Get
            Set(ByVal value As Byte)
                SetBits(19, 4, value)
            End Set
        End Property

        Public Property StationId As Byte Implements IAWCTag.StationId
            Get
                Return CByte(GetBits(23, 8))
            End Get
            Set(ByVal value As Byte)
                SetBits(23, 8, value)
            End Set
        End Property

        Public Property ProcessCode As ProcessCodes Implements IAWCTag.ProcessCode
            Get
                Return CType(GetBits(31, 4), ProcessCodes)
            End Get
            Set(ByVal value As ProcessCodes)
                SetBits(31, 4, CULng(value))
            End Set
        End Property

        Public Property ProductType As Byte Implements IAWCTag.ProductType
            Get
                Return CByte(GetBits(35, 4))
            End Get
            Set(ByVal value As Byte)
                SetBits(35, 4, value)
            End Set
        End Property

        Public Property OriginCode As Byte Implements IAWCTag.OriginCode
            Get
                Return CByte(GetBits(39, 4))
            End Get
            Set(ByVal value As Byte)
                SetBits(39, 4, value)
            End Set
        End Property

        Public Property TestingCode As Byte Implements IAWCTag.TestingCode
            Get
                Return CByte(GetBits(43, 2))
            End Get
            Set(ByVal value As Byte)
                SetBits(43, 2, value)
            End Set
        End Property

        Public Property AntennaData As Byte Implements IAWCTag.AntennaData
            Get
                Return CByte(GetBits(45, 2))
            End Get
            Set(ByVal value As Byte)
                SetBits(45, 2, value)
            End Set
        End Property

        Public Property Shift As Byte Implements IAWCTag.Shift
            Get
                Return CByte(GetBits(47, 2))
            End Get
            Set(ByVal value As Byte)
                SetBits(47, 2, value)
            End Set
        End Property

        Public Property SerialNumber As UShort Implements IAWCTag.SerialNumber
            Get
                Return CUShort(GetBits(49, 16))
            End Get
            Set(ByVal value As UShort)
                SetBits(49, 16, value)
            End Set
        End Property

        ''' <summary>
        ''' Decimal digits stored as their number; empty is 0 and 0 reads back as empty. A number
        ''' too wide for the field throws ArgumentOutOfRangeException.
        ''' </summary>
        Public Property ItemNumber As String Implements IAWCTag.ItemNumber
            Get
                Dim Value As ULong = GetBits(65, mItemBits)
                Return If(Value = 0UL, "", Value.ToString())
            End Get
            Set(ByVal value As String)
                Dim Number As ULong = If(String.IsNullOrEmpty(value), 0UL, ULong.Parse(value))
                If Number >> mItemBits <> 0UL Then Throw New ArgumentOutOfRangeException("ItemNumber", value, "Item number too long")
                SetBits(65, mItemBits, Number)
            End Set
        End Property

        Public ReadOnly Property EPC As String Implements IAWCTag.EPC
            Get
                Return ToString()
            End Get
        End Property

    End Class

    ''' <summary>
    ''' 96-bit AWC coding (6 words, header &amp;H3C, 30-bit item number: up to 9 digits).
    ''' </summary>
    Public Class AWC96
        Inherits AWCEncoding

        Public Const Header As Byte = &H3C

        ''' <summary>
        ''' A blank tag carrying the header.
        ''' </summary>
        Public Sub New()
            Me.New(New UShort() {CUShort(Header) << 8, 0, 0, 0, 0, 0})
        End Sub

        Public Sub New(ByVal Words As UShort())
            MyBase.New(Words, 30)
        End Sub

        Public Function Clone() As AWC96
            Return New AWC96(mWords)
        End Function

    End Class

    ''' <summary>
    ''' 128-bit AWC coding (8 words, header &amp;H3D, 62-bit item number: up to 18 digits).
    ''' </summary>
    Public Class AWC128
        Inherits AWCEncoding

        Public Const Header As Byte = &H3D

        Public Sub New()
            Me.New(New UShort() {CUShort(Header) << 8, 0, 0, 0, 0, 0, 0, 0})
        End Sub

        Public Sub New(ByVal Words As UShort())
            MyBase.New(Words, 62)
        End Sub

        Public Function Clone() As AWC128
            Return New AWC128(mWords)
        End Function

    End Class

    ''' <summary>
    ''' The state of one tag (keyed by its TID) in a write or recode run.
    ''' </summary>
    Public Class WriteTagRecord

        Public Enum TagStatus
            NotProcessed
            Written
            WriteFailed
            CorruptData
            OK
            Ignored
        End Enum

        Public Enum TagError
            None
            NoTagFound
            MultipleTags
            WrongTag
            CorruptData
            Timeout
            Unknown
        End Enum

        ''' <summary>
        ''' The EPC as read from the tag.
        ''' </summary>
        Public Property Tag As EPCEncoding
        ''' <summary>
        ''' The EPC to write.
        ''' </summary>
        Public Property NewTag As EPCEncoding
        ''' <summary>
        ''' The tag's TID data.
        ''' </summary>
        Public Property TagData As Byte()
        Public Property Status As TagStatus = TagStatus.NotProcessed
        Public Property ErrorCode As TagError = TagError.None
        Public Property FailureMsg As String

        Public Sub New(ByVal Msg As String, ByVal Err As TagError)
            FailureMsg = Msg
            ErrorCode = Err
        End Sub

        Private Sub New()
        End Sub

        Public ReadOnly Property TagDataBytes As Byte()
            Get
                Return TagData
            End Get
        End Property

        ''' <summary>
        ''' Upper-case hex of the TID data, the same text as RFIDTag.TagId.
        ''' </summary>
        Public ReadOnly Property TagId As String
            Get
                Return HexText.FromBytes(TagData)
            End Get
        End Property

        ''' <summary>
        ''' True only when the tag was written and read back.
        ''' </summary>
        Public ReadOnly Property Success As Boolean
            Get
                Return Status = TagStatus.OK
            End Get
        End Property

        Public Shared Function Create(ByVal Msg As String, ByVal Err As TagError) As WriteTagRecord
            Return New WriteTagRecord(Msg, Err)
        End Function

        Public Shared Function Create(ByVal Tag As EPCEncoding, ByVal TagData As Byte()) As WriteTagRecord
            Return Create(Tag, TagData, Nothing)
        End Function

        Public Shared Function Create(ByVal Tag As EPCEncoding, ByVal TagData As Byte(), ByVal NewTag As EPCEncoding) As WriteTagRecord
            Return New WriteTagRecord With {.Tag = Tag, .TagData = TagData, .NewTag = NewTag}
        End Function

    End Class

    ''' <summary>
    ''' The records of a write run, keyed by TID hex.
    ''' </summary>
    Public Class WriteTagManager

        Private ReadOnly mTags As New Dictionary(Of String, WriteTagRecord)

        Public Function TagExists(ByVal TagId As String) As Boolean
            Return mTags.ContainsKey(TagId)
        End Function

        Public Function GetTag(ByVal TagId As String) As WriteTagRecord
            Return mTags(TagId)
        End Function

        Public Sub AddTag(ByVal TagId As String, ByVal Record As WriteTagRecord)
            mTags(TagId) = Record
        End Sub

        Public Sub UpdateTag(ByVal Record As WriteTagRecord)
            mTags(Record.TagId) = Record
        End Sub

    End Class

    Public Class RecodeTagManager
        Inherits WriteTagManager
    End Class

End Namespace
