''' <summary>
''' Knows the three shift start times: which shift runs now, when it began, and raises OnShiftChange
''' at each shift start while the program runs.
''' </summary>
Public Class ShiftManager

    Public Delegate Sub OnShiftChangeDelegate(ByVal manager As ShiftManager)
    Public Event OnShiftChange As OnShiftChangeDelegate

    Private ReadOnly mShiftStarts As TimeSpan()
    Private ReadOnly mShiftTimer As System.Threading.Timer

    Private Sub New(ByVal ParamArray shiftStarts As TimeSpan())
        mShiftStarts = shiftStarts
        mShiftTimer = New System.Threading.Timer(AddressOf OnShiftTimer, Nothing, TimeToNextShift(), System.Threading.Timeout.InfiniteTimeSpan)
    End Sub

    Public Shared Function CreateDefaultManager(ByVal shift1Start As TimeSpan, ByVal shift2Start As TimeSpan, ByVal shift3Start As TimeSpan) As ShiftManager
        Return New ShiftManager(shift1Start, shift2Start, shift3Start)
    End Function

    Public Shared Function GetTagManager(ByVal shiftManager As ShiftManager) As TagManager
        Return New TagManager(shiftManager)
    End Function

    ''' <summary>
    ''' 1, 2 or 3.
    ''' </summary>
    Public ReadOnly Property CurrentShift As Integer
        Get
            Return ShiftAt(DateTime.Now)
        End Get
    End Property

    Public ReadOnly Property CurrentShiftStart As DateTime
        Get
            Return ShiftStartAt(DateTime.Now)
        End Get
    End Property

    ''' <summary>
    ''' The latest shift start at or before the time; before the day's first start that is the
    ''' previous day's last start, so a shift runs past midnight.
    ''' </summary>
    Friend Function ShiftStartAt(ByVal time As DateTime) As DateTime
        Dim latest As DateTime = DateTime.MinValue
        For Each start As TimeSpan In mShiftStarts
            Dim startTime As DateTime = time.Date + start
            If startTime > time Then startTime = startTime.AddDays(-1)
            If startTime > latest Then latest = startTime
        Next
        Return latest
    End Function

    Friend Function ShiftAt(ByVal time As DateTime) As Integer
        Return Array.IndexOf(mShiftStarts, ShiftStartAt(time).TimeOfDay) + 1
    End Function

    Private Function TimeToNextShift() As TimeSpan
        Dim now As DateTime = DateTime.Now
        Dim nextStart As DateTime = DateTime.MaxValue
        For Each start As TimeSpan In mShiftStarts
            Dim startTime As DateTime = now.Date + start
            If startTime <= now Then startTime = startTime.AddDays(1)
            If startTime < nextStart Then nextStart = startTime
        Next
        Return nextStart - now
    End Function

    Private Sub OnShiftTimer(ByVal state As Object)
        RaiseEvent OnShiftChange(Me)
        mShiftTimer.Change(TimeToNextShift(), System.Threading.Timeout.InfiniteTimeSpan)
    End Sub

End Class
