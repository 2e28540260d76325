' Stand-in for the outside NorthernApex library's FTDI USB serial connection, which names a reader
' by the serial number of its USB adapter.
Namespace NorthernApex.FTDI

    Public NotInheritable Class FTDI

        Public Enum Data_Bits As Byte
            EightBits = 8
        End Enum

        Public Enum Parity As Byte
            No_Parity = 0
        End Enum

        Public Enum Stop_Bits As Byte
            One_Stop_bit = 0
        End Enum

    End Class

    Public Class FTDIUSBConnection

        Public ReadOnly Property SerialNumber As String

        Private Sub New(ByVal SerialNumber As String)
            Me.SerialNumber = SerialNumber
        End Sub

        ''' <summary>
        ''' The line settings are accepted; the stand-in reader answers at any of them.
        ''' </summary>
        Public Shared Function FromSerialNumber(ByVal SerialNumber As String, ByVal BaudRate As Integer, _
                                                ByVal DataBits As FTDI.Data_Bits, ByVal Parity As FTDI.Parity, _
                                                ByVal StopBits As FTDI.Stop_Bits) As FTDIUSBConnection
            Return New FTDIUSBConnection(SerialNumber)
        End Function

    End Class

End Namespace
