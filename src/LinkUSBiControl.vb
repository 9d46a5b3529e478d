' Drives a USB adapter from one worker thread: callers queue CtrlEvent requests to find sensors or
' read temperatures, and ThreadMain dequeues and runs them one at a time while raising events for
' each sensor found, each temperature read and each state change. While no adapter is connected,
' the worker keeps scanning FTDI devices and trying to connect. Once connected, it waits on
' shutdown, on the queue or for a periodic reader poll. Manual-reset events mark a find or read in
' progress and are reset from other threads to stop a running pass early. Auto-reset events report
' that a stop request was processed, and a one-shot timer bounds each pass.
Imports System.Threading
Imports NorthernApex
Imports NorthernApex.LinkUSBi
Imports NorthernApex.Threading

''' <summary>
''' The public request methods only queue events or reset handles. Connecting, searching and reading
''' are done on the worker thread in ThreadMain, which overrides the ThreadManager member and uses
''' its ShutDownEvent.
''' </summary>
Public Class LinkUSBiControl
    Inherits ThreadManager

    Public Enum CtrlState As Integer
        Idle
        Initializing
        FindingSensors
        ReadingTemperatures
        Stopped
        Faulted
    End Enum
    ''' <summary>
    ''' Only SensorFindStart, SensorFindStop, TempReadStart, TempReadStop and ProcessTimeout change
    ''' anything in ProcessEvent; the other ids are accepted and ignored.
    ''' </summary>
    Public Enum CtrlEventId As Integer
        SensorFindStart
        SensorFindStop
        SensorFound
        TempReadStart
        TempReadStop
        TempRead
        ProcessTimeout
        GetReaderStatus
    End Enum

    Public Delegate Sub ConnectionStatusChangedDelegate(IsConnected As Boolean)
    Public Delegate Sub SensorFoundDelegate(Sensor As DS28EA00)
    Public Delegate Sub SensorFindFinishedDelegate(SensorList As List(Of DS28EA00))
    Public Delegate Sub TemperatureReadDelegate(Sensor As DS28EA00)
    Public Delegate Sub TemperatureReadFinishedDelegate(SensorList As List(Of DS28EA00))
    Public Delegate Sub StatusChangeDelegate(sender As LinkUSBiControl, Status As CtrlState)

    Protected Const MIN_WAKEUP_INTERVAL_MS As Integer = 10000
    Protected Const MAX_WAKEUP_INTERVAL_MS As Integer = 60000
    Protected Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 60000
    ''' <summary>
    ''' Longest time in ms that ThreadMain waits on its handles before polling reader status; with
    ''' the default of 60000, an idle worker polls about once a minute.
    ''' </summary>
    Protected mWakeupInterval As Integer = DEFAULT_WAKEUP_INTERVAL_MS
    ''' <summary>
    ''' Delay in ms after starting a temperature conversion before the scratchpad is read.
    ''' </summary>
    Private Const TCOM_MS As Integer = 500
    Private Const T_BUS_AFTER_RESET_US As Integer = 300
    ''' <summary>
    ''' Used by the worker thread; ConnectToDevice and ConnectToComPort close and reopen this same
    ''' object rather than replacing it.
    ''' </summary>
    Protected m1WireComm As New LinkUSBiComm
    ''' <summary>
    ''' Copied from mSerialNumber only after ResetAndCheckConnection succeeds, and passed to
    ''' GetReaderStatus on each poll.
    ''' </summary>
    Protected mDeviceSerialNumber As String   ' Maintains the serial # of the USB device represented by this object
    Protected mMultipleAttachedDevices As Boolean = False

    ''' <summary>
    ''' Queue item: EventId selects the branch in ProcessEvent and Data carries its argument, which
    ''' for TempReadStart is the List(Of DS28EA00) to read. ToString gives text such as
    ''' "SensorFindStart", or the id followed by ": " and the data's text, for logging.
    ''' </summary>
    Public Class CtrlEvent
        Public EventId As CtrlEventId
        Public Data As Object
        Public Sub New(EventId As CtrlEventId)
            Me.New(EventId, Nothing)
        End Sub
        Public Sub New(EventId As CtrlEventId, Data As Object)
            Me.EventId = EventId
            Me.Data = Data
        End Sub
        Public Overrides Function ToString() As String
            Dim str As String = EventId.ToString()
            If Data IsNot Nothing Then
                str &= ": " & Data.ToString()
            End If
            Return str
        End Function
    End Class

    Protected mComPort As String = ""
    Protected mSerialNumber As String = ""
    ''' <summary>
    ''' Created in New with a capacity argument of 100; each Start or Stop call adds one item, and
    ''' the worker drains it completely before each wait.
    ''' </summary>
    Protected mEventQueue As Utility.BlockingQueue(Of CtrlEvent)
    Protected mCurrentState As CtrlState = CtrlState.Idle
    ''' <summary>
    ''' False only while ProcessEvent runs a find or read pass; also set True after a successful
    ''' connect.
    ''' </summary>
    Protected mIsIdle As Boolean = True
    ''' <summary>
    ''' Created disabled, with both times infinite. ProcessEvent arms it one-shot with
    ''' mProcessTimeOut_ms at the start of a pass and disarms it afterwards; when it fires,
    ''' ProcessTimedOut runs on a thread-pool thread.
    ''' </summary>
    Protected mProcessTimeOutTimer As New System.Threading.Timer(AddressOf ProcessTimedOut,
                                                Nothing, Timeout.Infinite, Timeout.Infinite)
    ''' <summary>
    ''' Shared by both Start methods and read when the start event is processed, not when it is
    ''' queued, so the latest Start call sets the time-out for every start still waiting in the
    ''' queue.
    ''' </summary>
    Protected mProcessTimeOut_ms As Integer = Timeout.Infinite

    ''' <summary>
    ''' Third handle in the ThreadMain wait; this class only resets it, on shutdown and on time-out.
    ''' </summary>
    Protected mPollReaderEvent As ManualResetEvent
    ''' <summary>
    ''' Set while a find pass runs; DoFindSensors loops only while it stays set, and BusyAction
    ''' reads it.
    ''' </summary>
    Protected mFindSensorsEvent As ManualResetEvent
    ''' <summary>
    ''' Auto-reset: signalled when SensorFindStop is processed and consumed by one
    ''' StopFindSensorsWithWait wait.
    ''' </summary>
    Protected mSensorFindStopped As AutoResetEvent
    ''' <summary>
    ''' Set while a temperature pass runs; both read loops check it before each sensor.
    ''' </summary>
    Protected mReadTempsEvent As ManualResetEvent
    ''' <summary>
    ''' Auto-reset: signalled when TempReadStop is processed and consumed by one
    ''' StopReadTemperaturesWithWait wait.
    ''' </summary>
    Protected mTempReadStopped As AutoResetEvent

    Protected Const ThreadSleep As Integer = 250    ' # of ms to sleep when thread not busy

    ''' <summary>
    ''' Rates tried in order by ConnectToDevice and ConnectToComPort, keeping the first that
    ''' connects; with one entry, each connect makes a single attempt.
    ''' </summary>
    Protected BaudRateList As New List(Of Integer)(New Integer() {
        9600      ' "standard" baud rate. Should be default.
    })
    ''' <summary>
    ''' All handles start unsignalled, so no find or read counts as running until its start event is
    ''' processed.
    ''' </summary>
    Public Sub New()
        mEventQueue = New Utility.BlockingQueue(Of CtrlEvent)(100)
        mSensorFindStopped = New AutoResetEvent(False)
        mTempReadStopped = New AutoResetEvent(False)
        mPollReaderEvent = New ManualResetEvent(False)
        mFindSensorsEvent = New ManualResetEvent(False)
        mReadTempsEvent = New ManualResetEvent(False)
    End Sub

    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event MultipleDevicesAttached As EventHandler

    ''' <summary>
    ''' Setting ComPort clears SerialNumber and setting SerialNumber clears ComPort, so
    ''' ConnectToReader sees only the one set last.
    ''' </summary>
    Public Property ComPort() As String
        Get
            Return mComPort
        End Get
        Set(value As String)
            mComPort = value
            mSerialNumber = Nothing
        End Set
    End Property
    Public Property SerialNumber() As String
        Get
            Return mSerialNumber
        End Get
        Set(value As String)
            mSerialNumber = value
            mComPort = Nothing
        End Set
    End Property
    ''' <summary>
    ''' ThreadMain uses this to choose between draining the queue and retrying detection.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            If m1WireComm IsNot Nothing Then
                Return m1WireComm.IsConnected()
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property IsIdle() As Boolean
        Get
            Return mIsIdle
        End Get
    End Property
    Public ReadOnly Property DeviceSerialNumber() As String
        Get
            Return mDeviceSerialNumber
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "LinkUSBi Control"
        End Get
    End Property

    Public ReadOnly Property CurrentState() As CtrlState
        Get
            Return mCurrentState
        End Get
    End Property
    Public Event SensorFound As SensorFoundDelegate
    Public Event SensorFindFinished As SensorFindFinishedDelegate    ' Returns all sensors found
    Public Event TemperatureRead As TemperatureReadDelegate    ' Indicates single temperature read from sensor
    Public Event TemperatureReadFinished As TemperatureReadFinishedDelegate  ' Returns all sensor data read
    Public Event StatusChange As StatusChangeDelegate

    ''' <summary>
    ''' Only queues the request; the search runs on the worker thread once it is connected and has
    ''' processed earlier events. Passing Timeout.Infinite leaves the pass with no time limit.
    ''' </summary>
    Public Sub StartFindSensors(TimeOut_ms As Integer)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.SensorFindStart))
    End Sub
    ''' <summary>
    ''' Returns True only if the worker processes the stop within Timeout_ms, which defaults to
    ''' 1500. Events are handled in order, so a running find ends first and only then is the stop
    ''' dequeued. While the adapter is disconnected nothing is dequeued, and this times out.
    ''' </summary>
    Public Function StopFindSensorsWithWait(Optional Timeout_ms As Integer = 1500) As Boolean
        StopFindSensorsWithWait = False
        Call StopFindSensors()
        If mSensorFindStopped.WaitOne(Timeout_ms, False) Then
            StopFindSensorsWithWait = True
        Else
            Logger.LogMessage(Logger.LogLevel.Debug, "LinkUSBiControl: timed out waiting for sensor find stop")
        End If
    End Function
    Public Sub StopFindSensors()
        ' The reset takes effect on the next pass of the running search loop; the queued
        ' SensorFindStop then sets Idle and signals mSensorFindStopped.
        mFindSensorsEvent.Reset()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.SensorFindStop))
    End Sub
    ''' <summary>
    ''' The list is carried as event data and its entries are updated in place on the worker thread.
    ''' The same list comes back in TemperatureReadFinished.
    ''' </summary>
    Public Sub StartReadTemperatures(SensorList As List(Of DS28EA00), TimeOut_ms As Integer)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TempReadStart, SensorList))
    End Sub
    ''' <summary>
    ''' Same pattern as StopFindSensorsWithWait, waiting on mTempReadStopped instead.
    ''' </summary>
    Public Function StopReadTemperaturesWithWait(Optional Timeout_ms As Integer = 1500) As Boolean
        StopReadTemperaturesWithWait = False
        Call StopReadTemperatures()
        If mTempReadStopped.WaitOne(Timeout_ms, False) Then
            StopReadTemperaturesWithWait = True
        Else
            Logger.LogMessage(Logger.LogLevel.Debug, "LinkUSBiControl: timed out waiting for temperature read stop")
        End If
    End Function
    Public Enum BusyActions As Integer
        None
        FindSensorInProgress
    End Enum
    Protected mSensorSearchEnabled As Boolean = False
    ''' <summary>
    ''' Non-blocking check of the find event, using a 0 ms wait; a running temperature read is not
    ''' reported here.
    ''' </summary>
    Public ReadOnly Property BusyAction() As BusyActions
        Get
            Return If(mFindSensorsEvent.WaitOne(0, False), BusyActions.FindSensorInProgress, BusyActions.None)
        End Get
    End Property
    ''' <summary>
    ''' True once EnableSensorSearch has started a find, until DisableSensorSearch.
    ''' </summary>
    Public ReadOnly Property SensorSearchEnabled() As Boolean
        Get
            Return mSensorSearchEnabled
        End Get
    End Property
    ''' <summary>
    ''' Queues a find with no time limit. It runs until a stop resets the find event or the search
    ''' reaches its end.
    ''' </summary>
    Public Sub EnableSensorSearch()
        mSensorSearchEnabled = True
        StartFindSensors(Timeout.Infinite)
    End Sub
    ''' <summary>
    ''' With Wait set, the caller blocks for up to the default 1500 ms while the stop is processed;
    ''' the Boolean result of that wait is dropped.
    ''' </summary>
    Public Sub DisableSensorSearch(Optional Wait As Boolean = False)
        mSensorSearchEnabled = False
        If Wait Then
            StopFindSensorsWithWait()
        Else
            StopFindSensors()
        End If
    End Sub
    ''' <summary>
    ''' Resetting on the caller's thread ends a running read before its next sensor; the queued
    ''' TempReadStop then sets Idle and signals mTempReadStopped.
    ''' </summary>
    Public Sub StopReadTemperatures()
        mReadTempsEvent.Reset()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TempReadStop))
    End Sub

    ''' <summary>
    ''' Worker loop: it returns only after ShutDownEvent is seen set at the top of a pass. An
    ''' exception in a pass sets Faulted, and the loop carries on.
    ''' </summary>
    Protected Overrides Sub ThreadMain()
        ' Index order matters: WaitAny returns the lowest signalled index, so shutdown wins over a
        ' queued event, and a queued event wins over the poll handle.
        Dim events(2) As WaitHandle
        events(0) = ShutDownEvent
        events(1) = mEventQueue.WaitHandle
        events(2) = mPollReaderEvent

        Dim Done As Boolean = False
        Dim IndexTriggered As Integer = WaitHandle.WaitTimeout

        Do
            Try
                If ShutDownEvent.WaitOne(0, False) Then
                    ' Shut down
                    Done = True
                    mPollReaderEvent.Reset()
                Else
                    If IsConnected Then
                        ' Each event may run a whole find or read pass here, so a long pass delays
                        ' both shutdown and later events.
                        Do Until mEventQueue.IsEmpty
                            ProcessEvent(mEventQueue.Dequeue())
                        Loop
                        ' Cases 0 to 2 need no work because the next pass checks shutdown again
                        ' and drains the queue; only the time-out case talks to the reader.
                        IndexTriggered = WaitHandle.WaitAny(events, mWakeupInterval, False)
                        Select Case IndexTriggered
                            Case 0
                                ' Shut down
                            Case 1
                                ' We have an event queued
                            Case 2

                            ' A failed status poll closes the connection, so IsConnected turns
                            ' False and the next pass goes back to detection and reconnecting.
                            Case WaitHandle.WaitTimeout
                                ' Poll reader for current status
                                If m1WireComm.GetReaderStatus(mDeviceSerialNumber) = False Then
                                    ' Failed to get reader status
                                    Call SetState(CtrlState.Idle)
                                    ' treat it as if critical communications error occurred
                                    Call ResetComm()
                                End If
                        End Select
                    Else
                        ' While disconnected the queue is not drained, so requests made then wait
                        ' until a connection succeeds.
                        Call DoFindSensorsForAttachedDevice()
                    End If
                End If
            Catch ex As Exception
                Call SetState(CtrlState.Faulted)
                Logger.Log(Logger.LogLevel.Error, "LinkUSBiControl: exception in main thread: {0}", ex.Message)
                DumpCallStack()
            End Try
        Loop Until Done
        ' On shutdown the connection is closed and ConnectionStatusChanged(False) is raised before
        ' the final Idle state.
        Call ResetComm()
        Call SetState(CtrlState.Idle)
    End Sub
    ''' <summary>
    ''' Start events run their whole pass synchronously before this returns, so the next queued
    ''' event, such as a stop or a time-out, is only seen afterwards.
    ''' </summary>
    Private Sub ProcessEvent(ce As CtrlEvent)
        Select Case ce.EventId
            Case CtrlEventId.SensorFindStart
                mFindSensorsEvent.Set()
                mIsIdle = False
                Call SetState(CtrlState.FindingSensors)
                ' Time-out trace: with TimeOut_ms of 5000, the timer fires 5 s into the search and
                ' ProcessTimedOut resets the find event, so the loop exits. This branch then
                ' disarms the timer and sets Idle, and the queued ProcessTimeout afterwards sets
                ' Faulted.
                mProcessTimeOutTimer.Change(mProcessTimeOut_ms, Timeout.Infinite)
                Call DoFindSensors()
                mProcessTimeOutTimer.Change(Timeout.Infinite, Timeout.Infinite)
                mIsIdle = True
                Call SetState(CtrlState.Idle)
                mFindSensorsEvent.Reset()  ' when all is said and done, we _must_ reset the Find Sensors event.
            Case CtrlEventId.SensorFindStop
                mProcessTimeOutTimer.Change(Timeout.Infinite, Timeout.Infinite)
                mFindSensorsEvent.Reset()
                Call SetState(CtrlState.Idle)
                mIsIdle = True
                mSensorFindStopped.Set()    ' set the event telling modules that find sensor has stopped and they may now start
            Case CtrlEventId.TempReadStart
                mReadTempsEvent.Set()
                mIsIdle = False
                Call SetState(CtrlState.ReadingTemperatures)
                mProcessTimeOutTimer.Change(mProcessTimeOut_ms, Timeout.Infinite)

                ' A list of two or more sensors uses a separate conversion per sensor; a list of
                ' one or zero uses a single ConvertAll for the bus.
                If CType(ce.Data, List(Of DS28EA00)).Count > 1 Then
                    Call DoReadTemperaturesMultisensor(CType(ce.Data, List(Of DS28EA00)))
                Else
                    Call DoReadTemperaturesSingleSensor(CType(ce.Data, List(Of DS28EA00)))
                End If
                mProcessTimeOutTimer.Change(Timeout.Infinite, Timeout.Infinite)
                Call SetState(CtrlState.Idle)
                mIsIdle = True
                mReadTempsEvent.Reset()
            Case CtrlEventId.TempReadStop
                mProcessTimeOutTimer.Change(Timeout.Infinite, Timeout.Infinite)
                mReadTempsEvent.Reset()
                Call SetState(CtrlState.Idle)
                mIsIdle = True
                mTempReadStopped.Set()
            ' The event flags were already reset by ProcessTimedOut; this only marks the pass
            ' Faulted and leaves the connection open.
            Case CtrlEventId.ProcessTimeout
                mIsIdle = True
                mPollReaderEvent.Reset()
                Call SetState(CtrlState.Faulted)
            Case CtrlEventId.SensorFound
            Case CtrlEventId.TempRead
            Case CtrlEventId.GetReaderStatus
            Case Else
                ' don't really need to do anything here

        End Select
    End Sub
    ''' <summary>
    ''' StatusChange is raised synchronously on the calling thread, and only on an actual change;
    ''' setting the same state twice raises nothing.
    ''' </summary>
    Protected Sub SetState(NewState As CtrlState)
        If mCurrentState <> NewState Then
            RaiseEvent StatusChange(Me, NewState)
        End If
        mCurrentState = NewState
    End Sub

    ''' <summary>
    ''' DetectAttachedUSBDevice takes mSerialNumber ByRef and overwrites it with the first confirmed
    ''' device's serial number, or with Nothing when none is found. A value set earlier through
    ''' SerialNumber is therefore replaced each time detection runs. On failure the sleep of 250 ms
    ''' means retries happen about four times a second.
    ''' </summary>
    Private Sub DoFindSensorsForAttachedDevice()
        Dim NumDevicesFound As Integer = -1
        Call SetState(CtrlState.FindingSensors)
        If Not DetectAttachedUSBDevice(mSerialNumber, NumDevicesFound) Then
            Thread.Sleep(ThreadSleep)
            Exit Sub
        End If
        ' Raised on every detection that confirms more than one adapter; the connection still goes
        ' to the first one.
        If NumDevicesFound > 1 Then
            RaiseEvent MultipleDevicesAttached(Me, EventArgs.Empty)
        End If
        Call ConnectToReader()
    End Sub
    ''' <summary>
    ''' On a connect error the state is left Faulted and the thread sleeps 250 ms; ThreadMain then
    ''' retries detection because IsConnected stays False.
    ''' </summary>
    Private Sub ConnectToReader()
        Dim ConnectError As String = Nothing
        Dim BaudRate As Integer = -1
        Call SetState(CtrlState.FindingSensors)
        If Not String.IsNullOrEmpty(mSerialNumber) Then
            ConnectError = ConnectToDevice(mSerialNumber, BaudRate)
        ElseIf Not String.IsNullOrEmpty(mComPort) Then
            ConnectError = ConnectToComPort(mComPort, BaudRate)
        Else
            ConnectError = "No ComPort or Serial Number provided"
        End If
        If Not String.IsNullOrEmpty(ConnectError) Then
            Call SetState(CtrlState.Faulted)
            Thread.Sleep(ThreadSleep)
            Exit Sub
        End If
        ' An opened port is accepted only after the reset and connection check; on failure
        ' ResetComm closes it so that the next pass starts over.
        If ResetAndCheckConnection() Then
            mDeviceSerialNumber = mSerialNumber
            RaiseEvent ConnectionStatusChanged(True)
            mIsIdle = True
        Else
            Call ResetComm()
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Walks the bus with FindNextDevice, one serial number per pass, and collects sensors whose
    ''' serial-number CRC matches. SensorFindFinished is raised with the collected list in every
    ''' case, including after an exception or an early stop.
    ''' </summary>
    Private Sub DoFindSensors()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim lsDevices As New List(Of DS28EA00)
        Dim bDone As Boolean
        Dim strSerialNumber As String
        Dim index As Integer
        Dim sensor As DS28EA00
        Dim crc As Integer
        Dim strSearchStatus As String
        Try
            m1WireComm.Reset()
            m1WireComm.ResetSearch()
            bDone = False
            ' The find event is checked on every pass because StopFindSensors and the process
            ' time-out reset it from their own threads. That reset is the only way to end a running
            ' search early, since a queued event is not dequeued until this sub returns.
            Do While Not bDone AndAlso mFindSensorsEvent.WaitOne(0, False)
                strSerialNumber = ""
                m1WireComm.Reset()
                m1WireComm.FindNextDevice(strSerialNumber)
                ' A blank serial number ends the search, even if GetSearchStatus reported more
                ' devices.
                If String.IsNullOrWhiteSpace(strSerialNumber) Then
                    Logger.Log(Logger.LogLevel.Debug, "No more sensors detected. Sensors found: {0}", lsDevices.Count)
                    Exit Do
                End If
                Logger.Log(Logger.LogLevel.Debug, "Sensor Detected: Serial number: {0}", strSerialNumber)
                sensor = New DS28EA00(strSerialNumber)
                ' CalculateCrc8 runs over the decoded serial bytes with a count of 7 and is
                ' compared with hex characters 14 and 15, the eighth byte. A serial number shorter
                ' than 16 hex characters throws in Substring and ends the pass through the Catch.
                crc = LinkUSBiComm.CalculateCrc8(LinkUSBiComm.HexToBytes(strSerialNumber), 7)
                If Convert.ToInt32(strSerialNumber.Substring(14, 2), 16) = crc Then
                    Logger.Log(Logger.LogLevel.Debug, "Sensor serial number CRC check passed")
                    ' ChainLocation is 1-based, in the order the search finds the sensors.
                    sensor.ChainLocation = lsDevices.Count + 1
                    lsDevices.Add(sensor)
                    Logger.Log(Logger.LogLevel.Debug, "Sensor added. Current count: {1}   Serial: {0}", sensor.SerialNumber, lsDevices.Count)
                    RaiseEvent SensorFound(sensor)
                    ' Only the status text "LAST" stops the loop here; "MORE" or any other text
                    ' leads on to the next FindNextDevice.
                    strSearchStatus = m1WireComm.GetSearchStatus()
                    If strSearchStatus <> "MORE" Then
                        If strSearchStatus = "LAST" Then
                            bDone = True
                        End If
                    End If
                Else
                    ' After a CRC mismatch, a serial number that still has the sensor family
                    ' prefix is skipped and the search continues; any other prefix is taken as the
                    ' end of the list.
                    Logger.Log(Logger.LogLevel.Debug, "Unknown serial number detected: ignoring")
                    If strSerialNumber.Substring(0, 2) <> DS28EA00.FamilyNameString Then
                        If lsDevices.Count > 0 Then
                            Logger.Log(Logger.LogLevel.Debug, "Detected end of device list marker: {0}", sensor.SerialNumber)
                        Else
                            Logger.Log(Logger.LogLevel.Debug, "No sensors detected")
                        End If
                        bDone = True
                    End If
                End If
            Loop
            m1WireComm.Reset()
            sw.Stop()
            Logger.Log(Logger.LogLevel.Debug, "----------------------------------------")
            Logger.Log(Logger.LogLevel.Debug, "Sensor Find done")
            Logger.Log(Logger.LogLevel.Debug, "Found {0} sensors. Elapsed time: {1}", lsDevices.Count, sw.ElapsedMilliseconds)
            ' The logged indices are 1-based in list order, so they match each sensor's
            ' ChainLocation.
            index = 1
            For Each s As DS28EA00 In lsDevices
                Logger.Log(Logger.LogLevel.Debug, "Sensor {0}: {1}", index, s.SerialNumber)
                index += 1
            Next
            Logger.Log(Logger.LogLevel.Debug, "----------------------------------------")
        Catch ex As Exception
            Logger.Log(Logger.LogLevel.Error, "LinkUSBiControl: exception finding sensors: {0}", ex.Message)
            Call SetState(CtrlState.Faulted)
            DumpCallStack()
        End Try

        RaiseEvent SensorFindFinished(lsDevices)
    End Sub
    ''' <summary>
    ''' For each sensor it calls Reset, writes the serial number, waits TCOM_MS and then reads. The
    ''' fixed 500 ms wait per sensor makes a pass take at least N x 500 ms, for example 2000 ms for
    ''' four sensors. A shorter process time-out therefore stops the pass before the remaining
    ''' sensors.
    ''' </summary>
    Private Sub DoReadTemperaturesMultisensor(Sensors As List(Of DS28EA00))
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Try
            Logger.Log(Logger.LogLevel.Debug, "Starting reading temperatures")
            m1WireComm.Reset()

            Try
                Logger.Log(Logger.LogLevel.Debug, "Requesting temperature convert")
                For Each s As DS28EA00 In Sensors
                    ' Checked before each sensor, so a stop or time-out ends the pass only between
                    ' sensors; the current sensor's reads always complete first.
                    If Not mReadTempsEvent.WaitOne(0, False) Then
                        Exit For
                    End If
                    m1WireComm.Reset()
                    m1WireComm.Write(s.SerialNumber)
                    Thread.Sleep(TCOM_MS)
                    ' Up to three reads per sensor. Each retry adds another value through AddTemp,
                    ' so a sensor that reads invalid twice gets three values added, and the third
                    ' is kept even if it is also invalid.
                    s.AddTemp(ConvertTemp(s.SerialNumber))
                    If s.MostRecentTemperature <= DS28EA00.INVALID_TEMP_DATA Then
                        Logger.Log(Logger.LogLevel.Debug, "Invalid temperature data read from sensor {0}: {1}", s.SerialNumber, s.MostRecentTemperature)
                        s.AddTemp(ConvertTemp(s.SerialNumber))
                        If s.MostRecentTemperature <= DS28EA00.INVALID_TEMP_DATA Then
                            Logger.Log(Logger.LogLevel.Debug, "Invalid temperature data read again from sensor {0}: {1}", s.SerialNumber, s.MostRecentTemperature)
                            s.AddTemp(ConvertTemp(s.SerialNumber))
                        End If
                    End If
                    Logger.Log(Logger.LogLevel.Debug, "Read temperature value for sensor {0}: {1}", s.SerialNumber, s.MostRecentTemperature)
                    RaiseEvent TemperatureRead(s)
                Next
            Catch ex As Exception
                Logger.Log(Logger.LogLevel.Debug, "Exception conversions temp reading")
                DumpCallStack()
                ' Rethrowing hands the error to the outer Catch, which sets Faulted.
                ' TemperatureReadFinished is still raised with the whole list, including sensors
                ' that were never read.
                Throw
            End Try
        Catch ex As Exception
            Logger.Log(Logger.LogLevel.Error, "LinkUSBiControl: exception reading temperatures: {0}", ex.Message)
            Call SetState(CtrlState.Faulted)
            DumpCallStack()
        End Try
        sw.Stop()
        Logger.Log(Logger.LogLevel.Debug, "Reading temperatures finished for {0} sensors. Elapsed time: {1}", Sensors.Count, sw.ElapsedMilliseconds)
        RaiseEvent TemperatureReadFinished(Sensors)
    End Sub

    ''' <summary>
    ''' Starts one ConvertAll for every device on the bus, waits TCOM_MS once and then reads each
    ''' listed sensor, so the 500 ms wait is paid once instead of once per sensor.
    ''' </summary>
    Private Sub DoReadTemperaturesSingleSensor(Sensors As List(Of DS28EA00))
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Try
            Logger.Log(Logger.LogLevel.Debug, "Starting reading temperatures")
            m1WireComm.Reset()
            m1WireComm.ConvertAll()
            Thread.Sleep(TCOM_MS)
            m1WireComm.Reset()

            Try
                Logger.Log(Logger.LogLevel.Debug, "Requesting temperature convert")
                For Each s As DS28EA00 In Sensors
                    If Not mReadTempsEvent.WaitOne(0, False) Then
                        Exit For
                    End If
                    s.AddTemp(ConvertTemp(s.SerialNumber))
                    If s.MostRecentTemperature <= DS28EA00.INVALID_TEMP_DATA Then
                        Logger.Log(Logger.LogLevel.Debug, "Invalid temperature data read from sensor {0}: {1}", s.SerialNumber, s.MostRecentTemperature)
                        s.AddTemp(ConvertTemp(s.SerialNumber))
                        If s.MostRecentTemperature <= DS28EA00.INVALID_TEMP_DATA Then
                            Logger.Log(Logger.LogLevel.Debug, "Invalid temperature data read again from sensor {0}: {1}", s.SerialNumber, s.MostRecentTemperature)
                            s.AddTemp(ConvertTemp(s.SerialNumber))
                        End If
                    End If
                    Logger.Log(Logger.LogLevel.Debug, "Read temperature value for sensor {0}: {1}", s.SerialNumber, s.MostRecentTemperature)
                    RaiseEvent TemperatureRead(s)
                Next
            Catch ex As Exception
                Logger.Log(Logger.LogLevel.Debug, "Exception conversions temp reading")
                DumpCallStack()
                Throw
            End Try
        Catch ex As Exception
            Logger.Log(Logger.LogLevel.Error, "LinkUSBiControl: exception reading temperatures: {0}", ex.Message)
            Call SetState(CtrlState.Faulted)
            DumpCallStack()
        End Try
        sw.Stop()

        Logger.Log(Logger.LogLevel.Debug, "Reading temperatures finished for {0} sensors. Elapsed time: {1}", Sensors.Count, sw.ElapsedMilliseconds)
        RaiseEvent TemperatureReadFinished(Sensors)
    End Sub
    ''' <summary>
    ''' Returns INVALID_TEMP_DATA when the serial number does not begin with
    ''' DS28EA00.FamilyNameString or when the scratchpad CRC fails; otherwise it returns the value
    ''' from CalculateTemperature.
    ''' </summary>
    Private Function ConvertTemp(HexValue As String) As Double
        Dim temperature As Double = DS28EA00.INVALID_TEMP_DATA
        Dim s As String = ""
        If HexValue.Substring(0, 2) = DS28EA00.FamilyNameString Then
            m1WireComm.Reset()
            Dim sw As Stopwatch = Stopwatch.StartNew()
            s = m1WireComm.ReadScratchpad(HexValue)
            sw.Stop()
            Logger.Log(Logger.LogLevel.Debug, "Scratchpad read. Elapsed Time: {0}", sw.ElapsedMilliseconds)
            Dim crc As Integer
            Dim lsb As String
            ' The CRC over the first eight scratchpad bytes is compared with the ninth byte, at
            ' hex characters 16 and 17.
            crc = LinkUSBiComm.CalculateCrc8(LinkUSBiComm.HexToBytes(s), 8)
            If Convert.ToInt32(s.Substring(16, 2), 16) = crc Then
                Logger.Log(Logger.LogLevel.Debug, s & ": CRC check passed")
            Else
                Logger.Log(Logger.LogLevel.Debug, s & ": CRC check failed. Excluding sensor.")
                temperature = DS28EA00.INVALID_TEMP_DATA
                ConvertTemp = temperature
                Exit Function
            End If
            ' Bytes 0 and 1 are swapped into most-significant-first order: a scratchpad that
            ' starts "9101" gives "0191" for CalculateTemperature.
            lsb = s.Substring(0, 2)
            temperature = CalculateTemperature(s.Substring(2, 2) & lsb)
        End If
        ConvertTemp = temperature
    End Function
    ''' <summary>
    ''' Treats the 16-bit value as a count of 0.0625-degree steps, then applies 9/5 x t + 32 to
    ''' convert Celsius to Fahrenheit. Example: "0191" is 401, 401 x 0.0625 = 25.0625, and 9/5 x
    ''' 25.0625 + 32 = 77.1125.
    ''' </summary>
    Private Shared Function CalculateTemperature(hexData As String) As Double
        Const DIGIT_RESOLUTION As Double = 0.0625
        CalculateTemperature = DS28EA00.INVALID_TEMP_DATA
        Dim data As UInt16 = Convert.ToUInt16(hexData, 16)
        ' Taken as negative only when all five top bits are set. Example: "FF5E" Xor FFFF is 161,
        ' plus 1 gives 162, and 162 x 0.0625 = 10.125, so the result is -10.125, which becomes
        ' 13.775 after conversion.
        If (data And &HF800) = &HF800 Then
            CalculateTemperature = -(((data Xor &HFFFF) + 1) * DIGIT_RESOLUTION)
        Else
            CalculateTemperature = (data * DIGIT_RESOLUTION)
        End If
        CalculateTemperature = (9 / 5 * CalculateTemperature) + 32
    End Function

    Private Sub ProcessTimedOut(o As Object)
        ' This runs on a timer thread-pool thread. It ends a running pass the way a stop does, by
        ' resetting its event, and queues an event so that every state change stays on the worker
        ' thread.
        mFindSensorsEvent.Reset()
        mReadTempsEvent.Reset()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ProcessTimeout))
    End Sub

    ''' <summary>
    ''' Called after a port is opened in ConnectToReader; only a True result marks the reader as
    ''' connected.
    ''' </summary>
    Private Function ResetAndCheckConnection() As Boolean
        m1WireComm.ResetComm(Nothing)
        Return m1WireComm.CheckConnection(Nothing)
    End Function

    ''' <summary>
    ''' Closes the connection if it is open and always raises ConnectionStatusChanged(False), even
    ''' when nothing was open; the return value is always 0.
    ''' </summary>
    Private Function ResetComm() As Integer
        If m1WireComm IsNot Nothing Then
            If m1WireComm.IsConnected Then
                m1WireComm.CloseFTDI()
            End If
        End If
        RaiseEvent ConnectionStatusChanged(False)
        Return 0
    End Function

    ''' <summary>
    ''' Closes any open connection, then tries each rate in BaudRateList with 8 data bits, no
    ''' parity, one stop bit and purge on open, keeping the first that connects. Raises
    ''' ConnectionStatusChanged with the outcome and returns Nothing on success or an error text
    ''' otherwise. A blank SerialNumber skips the attempts and returns the error.
    ''' </summary>
    Private Function ConnectToDevice(ByVal SerialNumber As String, ByRef BaudRateFound As Integer) As String
        If m1WireComm Is Nothing Then
            m1WireComm = New LinkUSBiComm()
        Else
            Call m1WireComm.CloseFTDI()
        End If
        If Not String.IsNullOrEmpty(SerialNumber) Then
            For Each baud As Integer In BaudRateList
                Dim con As FTDI.FTDIUSBConnection = New FTDI.FTDIUSBConnection(SerialNumber, baud, FTDI.FTDI.Data_Bits.DATA_BITS_8, FTDI.FTDI.Parity.PARITY_NONE, FTDI.FTDI.Stop_Bits.STOP_BITS_1)
                con.PurgeOnOpen = True
                m1WireComm.Open(con)
                If m1WireComm.IsConnected Then
                    BaudRateFound = baud
                    Exit For
                End If
            Next
        End If
        RaiseEvent ConnectionStatusChanged(m1WireComm.IsConnected())
        If m1WireComm.IsConnected Then
            ConnectToDevice = Nothing   ' Nothing means a successful connection
        Else
            ConnectToDevice = "No Com Port"
        End If

    End Function
    ''' <summary>
    ''' Same flow as ConnectToDevice, but opens by port name and baud rate instead of by FTDI serial
    ''' number.
    ''' </summary>
    Private Function ConnectToComPort(ByVal ComPort As String, ByRef BaudRateFound As Integer) As String
        If m1WireComm Is Nothing Then
            m1WireComm = New LinkUSBiComm()
        Else
            Call m1WireComm.CloseFTDI()
        End If
        If Not String.IsNullOrEmpty(ComPort) Then
            For Each baud As Integer In BaudRateList
                m1WireComm.Open(ComPort, baud)
                If m1WireComm.IsConnected Then
                    BaudRateFound = baud
                    Exit For
                End If
            Next
        End If
        RaiseEvent ConnectionStatusChanged(m1WireComm.IsConnected())
        If m1WireComm.IsConnected Then
            ConnectToComPort = Nothing   ' Nothing means successful connection
        Else
            ConnectToComPort = "No Com Port"
        End If

    End Function
    ''' <summary>
    ''' Shared method with its own LinkUSBiComm, independent of any instance. Keeps only FTDI
    ''' devices reported as DEVTYPE_BM, opens each at 9600 baud, 8N1, and counts those that report
    ''' connected, closing each again. Returns True with SerialNumber set to the first confirmed
    ''' device. For example, two BM devices of which one opens give a count of 1.
    ''' </summary>
    Public Shared Function DetectAttachedUSBDevice(ByRef SerialNumber As String, ByRef NumberDevicesDetected As Integer) As Boolean
        Dim ftdiDeviceList As New List(Of FTDI.FTDI.DeviceInfo)
        Dim m1WireComm As LinkUSBiComm = New LinkUSBiComm()
        Dim unfilteredDevices As New List(Of FTDI.FTDI.DeviceInfo)

        SerialNumber = Nothing
        NumberDevicesDetected = 0

        Dim fs As FTDI.FTDI.StatusCode = FTDI.FTDI.StatusCode.FT_OK
        If FTDI.FTDI.GetFTDIDevices(unfilteredDevices, fs) Then
            If unfilteredDevices.Count > 0 Then
                ' ThermoSENS uses FTDI 232BM
                ' Many other FTDI Devices use the 232RL so ignore them
                For Each devInfo As FTDI.FTDI.DeviceInfo In unfilteredDevices
                    If devInfo.ID = FTDI.FTDI.DeviceInfo.DevType.DEVTYPE_BM Then
                        Logger.Log(Logger.LogLevel.Debug, "Found a 232BM FTDI COM Port with serial # {0}", devInfo.SerialNumber)
                        ftdiDeviceList.Add(devInfo)
                    End If
                Next
            End If
        End If
        ' The cleared list is reused to hold the confirmed devices.
        unfilteredDevices.Clear()

        If ftdiDeviceList.Count > 0 Then
            ' There may or may not be a LinkUSBi adapter attached
            For Each fdeviceSpec As FTDI.FTDI.DeviceInfo In ftdiDeviceList
                Dim Connection As FTDI.FTDIUSBConnection = New FTDI.FTDIUSBConnection(fdeviceSpec.SerialNumber, 9600, FTDI.FTDI.Data_Bits.DATA_BITS_8, FTDI.FTDI.Parity.PARITY_NONE, FTDI.FTDI.Stop_Bits.STOP_BITS_1)
                Connection.PurgeOnOpen = True
                m1WireComm.Open(Connection)
                If m1WireComm.IsConnected() Then
                    Logger.Log(Logger.LogLevel.Debug, "Found a 232BM FTDI COM Port With S/N {0} and LinkUSBi Cable Tester attached",
                        fdeviceSpec.SerialNumber)
                    m1WireComm.CloseFTDI()
                    unfilteredDevices.Add(fdeviceSpec)
                Else
                    Logger.Log(Logger.LogLevel.Debug, "Error: Detected FTDI COM port with Serial # {0} is not a ThermoSENS Cable Tester",
                        fdeviceSpec.SerialNumber)
                End If
            Next
        End If

        NumberDevicesDetected = unfilteredDevices.Count
        If unfilteredDevices.Count = 0 Then
            SerialNumber = Nothing
        Else
            SerialNumber = unfilteredDevices.Item(0).SerialNumber
        End If

        Return (String.IsNullOrWhiteSpace(SerialNumber) = False)
    End Function

    ''' <summary>
    ''' Opens the named port with the one-argument Open, reports whether it connected and closes it
    ''' again; any exception gives False.
    ''' </summary>
    Public Shared Function DetectReader(ComPort As String) As Boolean
        DetectReader = False
        Dim m1WireComm As LinkUSBiComm = New LinkUSBiComm()
        Try
            m1WireComm.Open(ComPort)
            DetectReader = m1WireComm.IsConnected
            m1WireComm.CloseFTDI()
            m1WireComm = Nothing
        Catch ex As Exception
            DetectReader = False
            Call DumpCallStack()
        End Try
    End Function

End Class
