' Wraps the base download with a rolling estimate of transfer speed, elapsed time and time
' remaining, plus an optional throttled progress event and a stall timeout. The base class's state
' and progress events append (tick, byte count) samples to two parallel lists. A 200 ms timer
' started by DownloadFile drops samples older than 60 seconds and computes speed from the oldest
' kept sample to now. Both lists are guarded by one lock because the timer handler runs on a
' separate thread. The estimates update only while DownloadFile runs, since it resets the samples
' and counters and owns the timer.
Imports System.Security.Permissions
Imports System.Xml.XPath
Imports System.Web
Imports System.Security.Cryptography

Namespace S3
Public Class DownloadEstimate
    Inherits Download

    ''' <summary>
    ''' Raised from the timer's thread rather than the caller's, at most once per
    ''' ProgressUpdateMilliseconds.
    ''' </summary>
    Public Event ProgressUpdateEvent()

    Dim TransferStartTime As DateTime
    ''' <summary>
    ''' Parallel to ProgressBytesArrayList: entry i of each list describes the same sample, so every
    ''' add and remove touches both.
    ''' </summary>
    Dim ProgressTicksArrayList As New ArrayList
    Dim ProgressBytesArrayList As New ArrayList
    Dim TimerUpdateStatus As Timers.Timer
    ' The timer's thread and the download's thread both use the two lists, one at a time.
    Private ProgressLock As New Object
    ''' <summary>
    ''' Time ProgressUpdateEvent was last raised, used to throttle it.
    ''' </summary>
    Private LastProgressUpdate As DateTime
    ''' <summary>
    ''' Time of the last byte progress or of the switch to InProgress; the stall timeout is measured
    ''' from here.
    ''' </summary>
    Private LastProgressChanged As DateTime

    Private InternalCurrentKBpsSpeed As Single = 0
    Private InternalSecondsElapsed As Long = 0
    Private InternalSecondsRemaining As Long = 0

    ''' <summary>
    ''' Zero, the default, turns ProgressUpdateEvent off.
    ''' </summary>
    Private InternalProgressUpdateMilliseconds As Integer = 0
    ''' <summary>
    ''' Zero, the default, turns the stall abort off.
    ''' </summary>
    Private InternalAbortIfNoProgressChangedSeconds As Integer = 0

    ReadOnly Property CurrentKBpsSpeed() As Single
        Get
            Return InternalCurrentKBpsSpeed
        End Get
    End Property
    ReadOnly Property SecondsElapsed() As Long
        Get
            Return InternalSecondsElapsed
        End Get
    End Property
    ReadOnly Property SecondsRemaining() As Long
        Get
            Return InternalSecondsRemaining
        End Get
    End Property
    Property ProgressUpdateMilliseconds() As Integer
        Set(value As Integer)
            InternalProgressUpdateMilliseconds = value
        End Set
        Get
            Return InternalProgressUpdateMilliseconds
        End Get
    End Property
    Property AbortIfNoProgressChangedSeconds() As Integer
        Set(value As Integer)
            InternalAbortIfNoProgressChangedSeconds = value
        End Set
        Get
            Return InternalAbortIfNoProgressChangedSeconds
        End Get
    End Property


    ''' <summary>
    ''' Takes the same parameters and returns the same result as the base DownloadFile; the timer
    ''' runs only around the base call.
    ''' </summary>
    <Security.SecurityCritical()> _
    Overloads Function DownloadFile(ByVal RequestURL As String, _
                                    ByVal Method As String, _
                                    ByVal ExtraRequestHeaders As Generic.Dictionary(Of String, String), _
                                    ByVal LocalFileName As String, _
                                    ByVal AppendToFile As Boolean) As Boolean

        'set initial values
        TransferStartTime = Now
        ' Fresh lists so samples from an earlier call do not skew the new estimate.
        ProgressTicksArrayList = New ArrayList
        ProgressBytesArrayList = New ArrayList
        InternalCurrentKBpsSpeed = 0
        InternalSecondsElapsed = 0
        InternalSecondsRemaining = 0

        'add timer to keep track of speed and time remaining
        '=====================================================
        TimerUpdateStatus = New Timers.Timer
        AddHandler TimerUpdateStatus.Elapsed, AddressOf Me.TimerUpdateStatus_Tick
        ' Estimates refresh every 200 ms whatever ProgressUpdateMilliseconds is; that setting only
        ' throttles the event.
        TimerUpdateStatus.Interval = 200
        TimerUpdateStatus.Enabled = True

        'perform download
        '=====================================================
        DownloadFile = MyBase.DownloadFile(RequestURL, Method, ExtraRequestHeaders, LocalFileName, AppendToFile)

        'stop timer
        '=====================================================
        TimerUpdateStatus.Enabled = False

        'remove timer handle
        '=====================================================
        RemoveHandler TimerUpdateStatus.Elapsed, AddressOf Me.TimerUpdateStatus_Tick

    End Function


    '=====================================================
    'Handle events
    '=====================================================

    Private Sub TimerUpdateStatus_Tick(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)

        'update current speed and remaining time
        Dim BeginTicks As Long
        Dim BeginBytes As Long

        SyncLock ProgressLock
        ' At least two samples are needed to measure a speed over a span of time.
        If (ProgressTicksArrayList.Count > 1) Then

            'remove any items more than 60 seconds ago
            For i As Integer = 0 To ProgressTicksArrayList.Count - 1
                BeginTicks = CType(ProgressTicksArrayList(i), Long)
                BeginBytes = CType(ProgressBytesArrayList(i), Long)
                Dim DurationThenToNow As New TimeSpan(DateTime.Now.Ticks - ProgressTicksArrayList(i))

                ' The first sample younger than 60 seconds becomes the window start. If no sample
                ' is that young, nothing is removed and the loop ends on the newest sample.
                If (DurationThenToNow.TotalSeconds < 60) Then
                    'remove all older
                    For x As Integer = 0 To i - 1
                        ' Removing index 0 i times drops exactly the i older samples, since each
                        ' removal shifts the rest down.
                        ProgressTicksArrayList.RemoveAt(0)
                        ProgressBytesArrayList.RemoveAt(0)
                    Next
                    Exit For
                End If
            Next

            Dim EndTicks As Long = DateTime.Now.Ticks
            Dim EndBytes As Long = CType(ProgressBytesArrayList(ProgressBytesArrayList.Count - 1), Long)
            ' The span runs to now rather than to the newest sample, so the speed falls while no
            ' new progress arrives.
            Dim DurationBeginToEnd As New TimeSpan(EndTicks - BeginTicks)
            Dim BytesBeginToEnd As Long = EndBytes - BeginBytes

            ' Example: window start 10 s ago at 100,000 bytes and newest sample at 612,000 bytes
            ' gives 512,000 / 1024 / 10 = 50 KB/s.
            InternalCurrentKBpsSpeed = CSng(BytesBeginToEnd / 1024 / DurationBeginToEnd.TotalSeconds)

            Dim BytesRemaining As Long = BytesTotal - BytesTransfered
            If (InternalCurrentKBpsSpeed = 0) Then
                ' A zero speed would divide by zero, so a fixed ceiling is reported instead.
                InternalSecondsRemaining = 356400  '99 hours
            Else
                ' Example: 1,024,000 bytes left is 1000 KB, which at 50 KB/s gives 20 seconds.
                InternalSecondsRemaining = CType((BytesRemaining / 1024) / InternalCurrentKBpsSpeed, Long)
            End If

            InternalSecondsElapsed = DateDiff(DateInterval.Second, TransferStartTime, Now)
        End If
        End SyncLock
        '====================================================
        'Raise Progress event
        If (InternalProgressUpdateMilliseconds > 0) Then
            If (State = Download.DownloadState.InProgress) Then
                ' Raises the event only once the configured interval has passed since the last
                ' raise, even though the timer ticks every 200 ms.
                If Now > LastProgressUpdate.AddMilliseconds(InternalProgressUpdateMilliseconds) Then
                    RaiseEvent ProgressUpdateEvent()
                    LastProgressUpdate = Now
                End If
            End If
        End If
        '====================================================
        If (InternalAbortIfNoProgressChangedSeconds > 0) Then
            ' Aborts the download when no progress has arrived for the configured number of
            ' seconds.
            If Now > LastProgressChanged.AddSeconds(InternalAbortIfNoProgressChangedSeconds) Then
                Me.Abort()
            End If
        End If

    End Sub

    Private Sub MyDownload_StateChangedEvent() Handles MyBase.StateChangedEvent
        ' Entering InProgress seeds a baseline sample and restarts both timestamps, so the
        ' throttle and the stall timeout count from the start of the transfer.
        If (State = Download.DownloadState.InProgress) Then
            SyncLock ProgressLock
                ProgressTicksArrayList.Add(DateTime.Now.Ticks)
                ProgressBytesArrayList.Add(BytesTransfered)
            End SyncLock
            LastProgressUpdate = Now
            LastProgressChanged = Now
        End If
    End Sub
    ''' <summary>
    ''' Each progress report adds a sample and counts as activity for the stall timeout.
    ''' </summary>
    Private Sub MyDownload_ProgressChangedEvent() Handles MyBase.ProgressChangedEvent
        SyncLock ProgressLock
            ProgressTicksArrayList.Add(DateTime.Now.Ticks)
            ProgressBytesArrayList.Add(BytesTransfered)
        End SyncLock
        LastProgressChanged = Now
    End Sub


End Class
End Namespace
