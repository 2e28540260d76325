' Stand-in for the outside NorthernApex library's EPCglobal tag data classes: EPC memory held as
' 16-bit words, with hex text, value equality and a factory that decodes AWC codings.
Imports NorthernApex.CabineTRACK.AWC

Namespace NorthernApex.RFID.EPCglobal.TDS

    ''' <summary>
    ''' A block of tag memory as 16-bit words, most significant bit of word 0 first.
    ''' </summary>
    Public Class EPCMemory

        Protected mWords As UShort()

        Public Sub New(ByVal Words As UShort())
            mWords = CType(Words.Clone(), UShort())
        End Sub

        ''' <summary>
        ''' A copy of the words.
        ''' </summary>
        Public ReadOnly Property Words As UShort()
            Get
                Return CType(mWords.Clone(), UShort())
            End Get
        End Property

        ''' <summary>
        ''' Orders by the words, then by length; 0 when both hold the same words.
        ''' </summary>
        Public Shared Function Compare(ByVal A As EPCMemory, ByVal B As EPCMemory) As Integer
            For i As Integer = 0 To Math.Min(A.mWords.Length, B.mWords.Length) - 1
                If A.mWords(i) <> B.mWords(i) Then Return A.mWords(i).CompareTo(B.mWords(i))
            Next
            Return A.mWords.Length.CompareTo(B.mWords.Length)
        End Function

        ''' <summary>
        ''' Reads Width bits (up to 64) starting at bit Start.
        ''' </summary>
        Protected Function GetBits(ByVal Start As Integer, ByVal Width As Integer) As ULong
            Dim Value As ULong = 0
            For i As Integer = Start To Start + Width - 1
                Value = (Value << 1) Or CULng((mWords(i \ 16) >> (15 - i Mod 16)) And 1US)
            Next
            Return Value
        End Function

        ''' <summary>
        ''' Writes the low Width bits of Value starting at bit Start; higher bits are dropped.
        ''' </summary>
        Protected Sub SetBits(ByVal Start As Integer, ByVal Width As Integer, ByVal Value As ULong)
            For i As Integer = Start + Width - 1 To Start Step -1
                Dim Mask As UShort = CUShort(1 << (15 - i Mod 16))
                mWords(i \ 16) = If((Value And 1UL) = 1UL, mWords(i \ 16) Or Mask, mWords(i \ 16) And Not Mask)
                Value >>= 1
            Next
        End Sub

    End Class

    ''' <summary>
    ''' An EPC: equal to another when the words are equal; its text is the upper-case hex of the words.
    ''' </summary>
    Public Class EPCEncoding
        Inherits EPCMemory

        Public Sub New(ByVal Words As UShort())
            MyBase.New(Words)
        End Sub

        ''' <summary>
        ''' An AWC96 or AWC128 when the word count and header fit, else a plain EPCEncoding.
        ''' </summary>
        Public Shared Function FromWords(ByVal Words As UShort()) As EPCEncoding
            If Words.Length = 6 AndAlso Words(0) >> 8 = AWC96.Header Then Return New AWC96(Words)
            If Words.Length = 8 AndAlso Words(0) >> 8 = AWC128.Header Then Return New AWC128(Words)
            Return New EPCEncoding(Words)
        End Function

        Public Shared Function FromHex(ByVal Hex As String) As EPCEncoding
            Return FromWords(HexText.ToWords(HexText.ToBytes(Hex)))
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim Other As EPCMemory = TryCast(obj, EPCMemory)
            Return Other IsNot Nothing AndAlso Compare(Me, Other) = 0
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToString().GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return HexText.FromBytes(HexText.ToBytes(mWords))
        End Function

    End Class

    ''' <summary>
    ''' Hex text and byte/word conversions (words are big-endian).
    ''' </summary>
    Friend Module HexText

        Public Function FromBytes(ByVal Data As Byte()) As String
            If Data Is Nothing Then Return ""
            Return BitConverter.ToString(Data).Replace("-", "")
        End Function

        Public Function ToBytes(ByVal Hex As String) As Byte()
            Hex = Hex.Trim()
            Dim Data(Hex.Length \ 2 - 1) As Byte
            For i As Integer = 0 To Data.Length - 1
                Data(i) = Convert.ToByte(Hex.Substring(i * 2, 2), 16)
            Next
            Return Data
        End Function

        Public Function ToBytes(ByVal Words As UShort()) As Byte()
            Dim Data(Words.Length * 2 - 1) As Byte
            For i As Integer = 0 To Words.Length - 1
                Data(i * 2) = CByte(Words(i) >> 8)
                Data(i * 2 + 1) = CByte(Words(i) And &HFFUS)
            Next
            Return Data
        End Function

        Public Function ToWords(ByVal Data As Byte()) As UShort()
            Dim Words(Data.Length \ 2 - 1) As UShort
            For i As Integer = 0 To Words.Length - 1
                Words(i) = CUShort(Data(i * 2)) << 8 Or Data(i * 2 + 1)
            Next
            Return Words
        End Function

    End Module

End Namespace
