Imports NorthernApex.CabineTRACK.AWC

''' <summary>
''' Builds the AWC tags to write from the settings' codes, the item number, the station, the
''' current shift and the serial number. The last serial number used is kept in the settings, so
''' it survives a restart, and starts over with each new shift.
''' </summary>
Public Class TagManager

    Private ReadOnly mShiftManager As ShiftManager

    Public Property ItemNumber As String
    Public Property StationID As Byte

    Public Sub New(ByVal shiftManager As ShiftManager)
        mShiftManager = shiftManager
    End Sub

    ''' <summary>
    ''' The tag that takes the serial number after the last one used.
    ''' </summary>
    Public ReadOnly Property CurrentTag As IAWCTag
        Get
            CheckShift()
            Dim settings As AppConfig = App.Configuration
            Return New AWC96() With {.MfrCode = settings.AWC96_MfrCode, .FilterValue = settings.AWC96_FilterValue,
                                     .ProcessCode = CType(settings.AWC96_ProcCode, ProcessCodes), .PlantCode = settings.AWC96_PlantCode,
                                     .StationId = StationID, .ItemNumber = ItemNumber, .Shift = CByte(settings.LastShiftNum),
                                     .SerialNumber = CUShort(settings.LastSerialNumber + 1)}
        End Get
    End Property

    ''' <summary>
    ''' Uses up the current serial number and returns the tag with the next one.
    ''' </summary>
    Public Function NextTag() As IAWCTag
        CheckShift()
        App.Configuration.LastSerialNumber = CUShort(App.Configuration.LastSerialNumber + 1)
        App.Configuration.Write()
        Return CurrentTag
    End Function

    Private Sub CheckShift()
        Dim shiftStart As DateTime = mShiftManager.CurrentShiftStart
        If App.Configuration.LastStartShiftDateTime <> shiftStart Then
            App.Configuration.LastStartShiftDateTime = shiftStart
            App.Configuration.LastShiftNum = mShiftManager.CurrentShift
            App.Configuration.LastSerialNumber = 0
            App.Configuration.Write()
        End If
    End Sub

End Class
