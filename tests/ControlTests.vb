''' <summary>
''' LinkUSBiControl's library calls, and the search and read rules that the window's jobs rest on.
''' </summary>
Public Class ControlTests

    ''' <summary>
    ''' Starts the worker thread and polls until it reports a connection, so each test begins with
    ''' the adapter opened from the bus file that Bus.Write last wrote.
    ''' </summary>
    Private Shared Function Connected() As LinkUSBiControl
        Dim control As New LinkUSBiControl()
        control.StartConnectionThread()
        WaitUntil(Function() control.IsConnected, "the connection")
        Return control
    End Function

    ''' <summary>
    ''' Runs one search with a 300 ms time-out and returns the list that SensorFindFinished hands
    ''' over. The handler is removed afterwards, so later searches on the same control do not write
    ''' into this call's variable.
    ''' </summary>
    Private Shared Function Find(control As LinkUSBiControl) As List(Of DS28EA00)
        Dim found As List(Of DS28EA00) = Nothing
        Dim handler As LinkUSBiControl.SensorFindFinishedDelegate = Sub(sensors) found = sensors
        AddHandler control.SensorFindFinished, handler
        control.StartFindSensors(300)
        WaitUntil(Function() found IsNot Nothing, "the find")
        RemoveHandler control.SensorFindFinished, handler
        Return found
    End Function

    ''' <summary>
    ''' Waits only for TemperatureReadFinished. The tests then check Temperature on the DS28EA00
    ''' objects passed in, which the pass sets.
    ''' </summary>
    Private Shared Sub Read(control As LinkUSBiControl, sensors As List(Of DS28EA00), Optional timeout_ms As Integer = Timeout.Infinite)
        Dim finished As Boolean = False
        Dim handler As LinkUSBiControl.TemperatureReadFinishedDelegate = Sub(read) finished = True
        AddHandler control.TemperatureReadFinished, handler
        control.StartReadTemperatures(sensors, timeout_ms)
        WaitUntil(Function() finished, "the read")
        RemoveHandler control.TemperatureReadFinished, handler
    End Sub

    <Fact>
    Public Sub LibraryCalls_DetectTheAdapterAndStartAndStopPasses()
        Bus.Write(A & " 20", B & " 20")
        Dim serialNumber As String = Nothing
        Dim count As Integer
        ' One adapter line in the bus file gives one device and its serial number.
        Assert.True(LinkUSBiControl.DetectAttachedUSBDevice(serialNumber, count))
        Assert.Equal(Adapter, serialNumber)
        Assert.Equal(1, count)
        ' DetectReader takes the bus file's path as its port, and a path with no file behind it is
        ' not a reader.
        Assert.True(LinkUSBiControl.DetectReader(Bus.FilePath))
        Assert.False(LinkUSBiControl.DetectReader(Bus.FilePath & ".none"))

        Dim control As LinkUSBiControl = Connected()
        Try
            Assert.Equal(Adapter, control.DeviceSerialNumber)
            ' A search started with no time-out must still stop when asked.
            control.StartFindSensors(Timeout.Infinite)
            Assert.True(control.StopFindSensorsWithWait())
            Dim sensors As List(Of DS28EA00) = Find(control)
            control.StartReadTemperatures(sensors, Timeout.Infinite)
            ' Two sensors take 500 ms each: a stop given 100 ms is not in time.
            Assert.False(control.StopReadTemperaturesWithWait(100))
            Assert.True(control.StopReadTemperaturesWithWait())
            ' A pass's time-out ends it after the sensor being read, and faults the control.
            Bus.Write(A & " 25", B & " 25")
            ' Given 300 ms, the pass stops after A. A's 25 C reads as 77 F (25 × 1.8 + 32), and B
            ' keeps its earlier value.
            Read(control, sensors, 300)
            Assert.Equal(77.0, sensors(0).Temperature, 3)
            Assert.NotEqual(77.0, sensors(1).Temperature)
            WaitUntil(Function() control.CurrentState = LinkUSBiControl.CtrlState.Faulted, "the time-out")
        Finally
            control.Disconnect()
        End Try

        ' Deleting the bus file unplugs the adapter. Detection then fails and clears both outputs.
        Bus.Unplug()
        Assert.False(LinkUSBiControl.DetectAttachedUSBDevice(serialNumber, count))
        Assert.Null(serialNumber)
        Assert.Equal(0, count)
    End Sub

    <Fact>
    Public Sub FindSensors_SkipsABadRomCrcAndEndsAtAllOnes()
        ' The middle ROM code's CRC-8 does not match, so it is dropped and takes no chain
        ' location: C gets 2, not 3.
        Bus.Write(A & " 20", BadCrc & " 20", C & " 20")
        Dim control As LinkUSBiControl = Connected()
        Try
            Dim found As List(Of DS28EA00) = Find(control)
            Assert.Equal({A, C}, found.Select(Function(s) s.SerialNumber))
            Assert.Equal({1, 2}, found.Select(Function(s) s.ChainLocation))
            ' An empty bus still ends the search with an event, carrying an empty list.
            Bus.Write()
            Assert.Empty(Find(control))
            ' A pass that ended well is not timed out afterwards.
            Thread.Sleep(600)
            Assert.Equal(LinkUSBiControl.CtrlState.Idle, control.CurrentState)
        Finally
            control.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub ReadTemperatures_ConvertsToFahrenheitAndMarksABadScratchpad()
        ' -10.125 C is a whole number of sixteenths (-162), so it passes the scratchpad's
        ' 1/16-degree step unchanged and reads as 13.775 F.
        Bus.Write(A & " 25", B & " -10.125")
        Dim control As LinkUSBiControl = Connected()
        Try
            Dim sensors As List(Of DS28EA00) = Find(control)
            Read(control, sensors)
            Assert.Equal(77.0, sensors(0).Temperature, 3)
            Assert.Equal(13.775, sensors(1).Temperature, 3)
            ' B leaves the bus: its scratchpad reads all ones, which fails the CRC on every try.
            Bus.Write(A & " 0")
            Read(control, sensors)
            Assert.Equal(32.0, sensors(0).Temperature, 3)
            Assert.Equal(DS28EA00.INVALID_TEMP_DATA, sensors(1).Temperature)
            ' One sensor is read through a single convert-all.
            Bus.Write(A & " -55")
            ' With a 1000 ms time-out, the single sensor is read in time: -55 C gives -67 F.
            Read(control, sensors.Take(1).ToList(), 1000)
            Assert.Equal(-67.0, sensors(0).Temperature, 3)
            ' A pass that ended well is not timed out afterwards.
            Thread.Sleep(800)
            Assert.Equal(LinkUSBiControl.CtrlState.Idle, control.CurrentState)
        Finally
            control.Disconnect()
        End Try
    End Sub
End Class

Public Class SensorRuleTests
    ''' <summary>
    ''' Builds a sensor that already holds one reading in Fahrenheit, so the cable rules are checked
    ''' without the bus.
    ''' </summary>
    Private Shared Function Sensor(serialNumber As String, fahrenheit As Double) As DS28EA00
        Dim s As New DS28EA00(serialNumber)
        s.AddTemp(fahrenheit)
        Return s
    End Function

    <Fact>
    Public Sub TemperatureCable_FiguresComeFromTheReadings()
        ' The minimum is the reading C was given, 13.775, and the maximum is B's 77.
        Dim warm As New TemperatureCable(New List(Of DS28EA00) From {Sensor(A, 41), Sensor(B, 77), Sensor(C, 13.775)})
        Assert.Equal(3, warm.NumberOfSensors)
        ' The cable's serial number is that of the first sensor in the list.
        Assert.Equal(A, warm.SerialNumber)
        Assert.Equal(13.775, warm.MinimumTemperature(), 3)
        Assert.Equal(77.0, warm.MaximumTemperature(), 3)
        ' The average of the three readings: (41 + 77 + 13.775) / 3 = 131.775 / 3 = 43.925.
        Assert.Equal(43.925, warm.AverageTemperature(), 3)

        Dim cold As New TemperatureCable(New List(Of DS28EA00) From {Sensor(A, -5), Sensor(B, -20)})
        ' With only negative readings the maximum is -5, so it is not held at zero.
        Assert.Equal(-5.0, cold.MaximumTemperature(), 3)

        ' An empty list gives zero sensors and no serial number.
        Dim none As New TemperatureCable(New List(Of DS28EA00))
        Assert.Equal(0, none.NumberOfSensors)
        Assert.Null(none.SerialNumber)
    End Sub

    <Fact>
    Public Sub DS28EA00_GridRowAndColumnFollowTheChainLocation()
        Dim cells As New List(Of String)
        ' Chain locations start at 1 and fill rows of ten. Location 25 becomes 24, so row 24 \ 10
        ' = 2 and column 24 Mod 10 = 4.
        For Each location As Integer In {1, 10, 11, 25}
            Dim s As New DS28EA00(A) With {.ChainLocation = location}
            cells.Add(s.GridRow() & "," & s.GridCol())
        Next
        Assert.Equal({"0,0", "0,9", "1,0", "2,4"}, cells)
    End Sub
End Class
