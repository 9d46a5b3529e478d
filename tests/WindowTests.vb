Imports System.IO

''' <summary>
''' The jobs of the main window, each run as a user runs it on the stand-in adapter.
''' </summary>
Public Class WindowTests
    ''' <summary>
    ''' The value Labels() gives for a blank sensor label, in the same text/colour form as
    ''' "41.0/Green": no text before the slash and White after it.
    ''' </summary>
    Private Const Empty As String = "/White"

    ''' <summary>
    ''' Fills the bus with three readings, opens the window and returns only once the connection
    ''' label has turned LightGreen, so callers start from a connected adapter.
    ''' </summary>
    Private Shared Function Connect() As Window
        Bus.Write(A & " 5", B & " 25", C & " -10.125")
        Dim w As New Window()
        w.WaitUntil(Function() w.Form.lblConnectionStatus.BackColor = Color.LightGreen, "the connection")
        Return w
    End Function

    <Fact>
    Public Sub Start_ShowsTheEmptyGridThenConnectsAndLogs()
        ' The log is deleted first so the final Contains check can only match lines written by
        ' this run.
        Dim log As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SyvoMex.log")
        File.Delete(log)
        ' The Debug level is needed for the "Found a 232BM" line to be logged at all.
        Environment.SetEnvironmentVariable("SYVOMEX_LOG_LEVEL", "Debug")
        ' Unplugging before the window opens makes the first status Red; the write below then
        ' brings the connection up.
        Bus.Unplug()
        Using w As New Window()
            Assert.Matches(" - v\d+\.\d+\.\d+\.\d+$", w.Ui(Function() w.Form.Text))
            Assert.Equal(Enumerable.Repeat(Empty, 10), w.Labels())
            ' The labels come from the sorted private list in index order, and each cell position
            ' prints as column,row.
            Dim cells() As String = w.Ui(Function() Field(Of SortedList(Of Integer, Label))(w.Form, "_labelsByIndex").Values.Select(Function(l) w.Form.TableLayoutPanel2.GetPositionFromControl(l).ToString()).ToArray())
            ' Ten labels fill five columns and two rows, so index 4 ends row 0 and index 5 starts
            ' row 1.
            Assert.Equal("0,0", cells(0))
            Assert.Equal("4,0", cells(4))
            Assert.Equal("0,1", cells(5))
            Assert.Equal("4,1", cells(9))
            ' Before any read, every summary label shows its "---" placeholder.
            Assert.Equal("Number Sensors: ---|Min: --- | Max: --- | Avg: ---|Reading Sensor #: ---",
                         w.Ui(Function() w.Form.lblNumberSensors.Text & "|" & w.Form.lblMinMax.Text & "|" & w.Form.lblReadingsensorNumber.Text))
            Assert.EndsWith("/Red", w.Connection())
            Bus.Write(A & " 20")
            w.WaitUntil(Function() w.Form.lblConnectionStatus.BackColor = Color.LightGreen, "the connection")
            Assert.Equal("Connected Device: " & Adapter & "/LightGreen", w.Connection())
        End Using
        Assert.Contains("Debug Found a 232BM FTDI COM Port with serial # " & Adapter, File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub Search_ShowsEachFoundSensorsSerialNumber()
        Using w As Window = Connect()
            w.Click(w.Form.btnFindSensors)
            w.WaitUntil(Function() w.Form.lblTesterStatus.Text = "Found 3 Sub-Sensors", "the find")
            Assert.Equal({A & "/Gainsboro", B & "/Gainsboro", C & "/Gainsboro", Empty}, w.Labels().Take(4))
        End Using
    End Sub

    <Fact>
    Public Sub FirstSearch_RunsTheTemperatureThenTheCableTestPass()
        Using w As Window = Connect()
            ' Each expected figure is its written value converted from Celsius to Fahrenheit: 5 →
            ' 41.0, 25 → 77.0, -10.125 → 13.775, shown as 13.8.
            w.SearchUntilDone()
            Assert.Equal({"41.0/Green", "77.0/Red", "13.8/Green", Empty}, w.Labels().Take(4))
            Assert.Equal("Reading Sensor #: 3", w.Ui(Function() w.Form.lblReadingsensorNumber.Text))
            ' The average is (41 + 77 + 13.775) / 3 = 43.925, shown as 43.9.
            Assert.Equal("Min / Max / Avg: 13.8 77.0 43.9", w.Ui(Function() w.Form.lblMinMax.Text))
        End Using
    End Sub

    <Fact>
    Public Sub EmptyBus_ShowsNoSubSensorsFound()
        Using w As Window = Connect()
            ' Write with no values leaves the bus empty, so the find reports 0 sensors and opens
            ' the error box.
            Bus.Write()
            w.Click(w.Form.btnFindSensors)
            Dim box As Form = Nothing
            w.WaitUntil(Function()
                            box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "Sub-Sensors Not Found")
                            Return box IsNot Nothing
                        End Function, "the error box")
            Assert.Equal("Found 0 Sub-Sensors", w.Ui(Function() w.Form.lblTesterStatus.Text))
            ' Setting DialogResult on the modal box closes it; this has to run on the UI thread
            ' through Invoke.
            w.Form.Invoke(New MethodInvoker(Sub() box.DialogResult = DialogResult.OK))
            w.WaitUntil(Function() Not box.Visible, "the error box to close")
        End Using
    End Sub

    <Fact>
    Public Sub SearchButton_DuringAFind_ClearsTheLabelsAndStopsIt()
        Using w As Window = Connect()
            ' A slow bus: each sensor found keeps the search busy for a while.
            AddHandler w.Control().SensorFound, Sub(s) Thread.Sleep(400)
            w.Click(w.Form.btnFindSensors)
            w.WaitUntil(Function() w.Form.lblTesterStatus.Text = "Found 1 Sub-Sensors", "the first sensor")
            Dim after As String() = w.Ui(Function()
                                             ' The click and the reads share one UI-thread call,
                                             ' so the search cannot repaint the labels in between.
                                             w.Form.btnFindSensors.PerformClick()
                                             Return w.Labels().Concat({w.Control().BusyAction.ToString(), w.Control().SensorSearchEnabled.ToString()}).ToArray()
                                         End Function)
            Assert.Equal(Enumerable.Repeat(Empty, 10).Concat({"None", "False"}), after)
        End Using
    End Sub

    <Fact>
    Public Sub Disconnect_ClearsTheDisplaySoTheNextSearchReadsAgain()
        Using w As Window = Connect()
            w.SearchUntilDone()
            w.Click(w.Form.btnDisconnect)
            Assert.Equal(Enumerable.Repeat(Empty, 10), w.Labels())
            Assert.Equal("", w.Ui(Function() w.Form.lblTesterStatus.Text))
            Assert.False(w.Control().SensorSearchEnabled)
            ' A ReadState of 0 means the next search starts from scratch rather than reusing
            ' earlier figures.
            Assert.Equal(0, w.ReadState())
            Bus.Write(A & " 20")
            w.SearchUntilDone()
            ' 20 converts to 68.0, not the earlier 41.0, which proves a fresh read.
            Assert.Equal("68.0/Red", w.Labels()(0))
        End Using
    End Sub

    <Fact>
    Public Sub ReadingTimer_ReadsTheNewValues()
        Using w As Window = Connect()
            w.SearchUntilDone()
            Bus.Write(A & " 10", B & " 30", C & " -5")
            ' The timer is shortened to 1 s so that a timed read happens within the wait.
            w.Form.Invoke(New MethodInvoker(Sub() w.Form.tmrReading.Interval = 1000))
            ' The new values 10, 30 and -5 convert to 50, 86 and 23; their average is 159 / 3 =
            ' 53.0.
            w.WaitUntil(Function() w.Form.lblMinMax.Text = "Min / Max / Avg: 23.0 86.0 53.0", "the new figures")
            Assert.Equal({"50.0/Green", "86.0/Red", "23.0/Green"}, w.Labels().Take(3))
        End Using
    End Sub

    <Fact>
    Public Sub Unplugged_TurnsTheConnectionRedUntilItIsBack()
        Bus.Unplug()
        Using w As New Window()
            ' The reader is polled after a quiet wait, shortened here from its 60 s.
            Dim control As LinkUSBiControl = w.Control()
            ' The field is set while still unplugged, so the short wait governs both the first
            ' connection and the reconnection.
            GetType(LinkUSBiControl).GetField("mWakeupInterval", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(control, 200)
            Bus.Write(A & " 20")
            w.WaitUntil(Function() w.Form.lblConnectionStatus.BackColor = Color.LightGreen, "the connection")
            Bus.Unplug()
            w.WaitUntil(Function() w.Form.lblConnectionStatus.BackColor = Color.Red, "the red label")
            Bus.Write(A & " 20")
            w.WaitUntil(Function() w.Form.lblConnectionStatus.BackColor = Color.LightGreen, "the reconnection")
        End Using
    End Sub

    <Fact>
    Public Sub Close_StopsTheWorkerAndClosesTheAdapter()
        Dim control As LinkUSBiControl
        Dim worker As Thread
        Using w As Window = Connect()
            control = w.Control()
            ' The worker thread is captured inside the Using block because it is checked only
            ' after the window has been disposed.
            worker = Field(Of Thread)(control, "mThread")
        End Using
        ' Disposing the window must both end the worker thread and close the adapter.
        Assert.False(worker.IsAlive)
        Assert.False(control.IsConnected)
    End Sub
End Class
