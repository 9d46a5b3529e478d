' Main window of a temperature tester. On load it builds ten sensor labels in a two-by-five grid,
' keyed 1 to 10 in _labelsByIndex, and sets placeholder texts. It then creates a LinkUSBiControl,
' attaches its event handlers and starts its connection thread. Each sensor reading arrives
' through HandleTemperatureRead, which colours the label at that sensor's chain location. The end
' of a read pass arrives through HandleTemperatureReadFinished, which shows the minimum, maximum
' and average from _temperatureCable and advances _readState. Both handlers may be raised off the
' UI thread, so they re-post themselves with BeginInvoke before touching any control.
Imports NorthernApex

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "CLASS VARIABLES"
    Private _linkUsbControl As LinkUSBiControl
    Private _temperatureCable As TemperatureCable
    ''' <summary>
    ''' Reset to 0 when the cable test pass starts.
    ''' </summary>
    Private _sensorCount As Integer = 0
    ''' <summary>
    ''' Holds one of the State constants below. In the handlers shown, it only moves from
    ''' StateReadingTemps to StateCableTest and then to StateDone.
    ''' </summary>
    Private _readState As Integer = StateIdle

    'read states
    Private Const StateIdle As Integer = 0
    Private Const StateFindingSensors As Integer = 1
    Private Const StateReadingTemps As Integer = 2
    Private Const StateCableTest As Integer = 3
    Private Const StateDone As Integer = 4
    Private Const StateError As Integer = 5

    ''' <summary>
    ''' The three placeholder texts are written in OnLoad, before any reading has arrived.
    ''' </summary>
    Private Const MinMaxPlaceholderText As String = "Min: --- | Max: --- | Avg: ---"
    Private Const SensorCountPlaceholderText As String = "Number Sensors: ---"
    Private Const ReadingPlaceholderText As String = "Reading Sensor #: ---"

    Private Const ReadIntervalSeconds As Double = 60.0
    Private Const FullScalePercent As Double = 100.0

    ''' <summary>
    ''' Maps a sensor chain location (1 to 10) to its label. OnLoad fills it and
    ''' HandleTemperatureRead looks labels up in it. The constructor argument 10 is only the initial
    ''' capacity.
    ''' </summary>
    Private _labelsByIndex As System.Collections.Generic.SortedList(Of Integer, Label) = New System.Collections.Generic.SortedList(Of Integer, Label)(10)
#End Region

#Region "DESIGNER CODE"
    Private _components As System.ComponentModel.IContainer

    Friend WithEvents btnFindSensors As System.Windows.Forms.Button
    Friend WithEvents btnReadTemps As System.Windows.Forms.Button
    Friend WithEvents btnCableTest As System.Windows.Forms.Button
    Friend WithEvents lblNumberSensors As System.Windows.Forms.Label
    Friend WithEvents lblReadingsensorNumber As System.Windows.Forms.Label
    Friend WithEvents lblMinMax As System.Windows.Forms.Label
    Friend WithEvents dgvTempReadings As System.Windows.Forms.DataGridView
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblTesterStatus As System.Windows.Forms.Label
    Friend WithEvents colTemp1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTemp2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTemp3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTemp4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTemp5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTemp6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTemp7 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTemp8 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTemp9 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTemp10 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
#End Region

#Region "FORM CONSTRUCTION/DECONSTRUCTION"
    'constructor
    Public Sub New()

        InitializeComponent()

    End Sub

#Region "LOAD"
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)

        ' Appends the application's assembly version to the form caption.
        Me.Text = Me.Text & " - v" & My.Application.Info.Version.ToString()

        'add labels to table
        For i As Integer = 1 To 10

            ' Integer division gives row 0 for i = 1 to 5 and row 1 for i = 6 to 10. For example,
            ' i = 10 gives row 1, column 4.
            Dim row As Integer = (i - 1) \ 5
            ' Labels fill columns 0 to 4: i = 5 gives row 0, column 4, and i = 7 gives row 1,
            ' column 1.
            Dim column As Integer = i - row * 5 - 1

            Dim newlbl As Label = New Label
            newlbl.Name = "lblTemp" & i.ToString()
            newlbl.Dock = DockStyle.Fill
            newlbl.Text = ""
            newlbl.TextAlign = ContentAlignment.MiddleCenter
            newlbl.BackColor = Color.White
            newlbl.Margin = New Padding(0)
            TableLayoutPanel2.Controls.Add(newlbl, column, row)

            'add label to list
            _labelsByIndex.Add(i, newlbl)

        Next 'end loop

        'set up logging
        Logger.Initialize()
        Logger.SetLogLevel(AppKey.GetLogLevel(Logger.LogLevel.DEBUGGING))

        ' At this point _linkUsbControl is still Nothing, so IsUsbConnected reports False.
        UpdateConnectionStatus()

        lblNumberSensors.Text = SensorCountPlaceholderText
        lblMinMax.Text = MinMaxPlaceholderText
        lblReadingsensorNumber.Text = ReadingPlaceholderText

        'create the control and hook up all the events
        _linkUsbControl = New LinkUSBiControl()
        ' The handlers are attached before StartConnectionThread, so events raised once the
        ' connection thread runs already reach the form.
        With _linkUsbControl

            AddHandler .ConnectionStatusChanged, AddressOf OnConnectionStatusChanged
            AddHandler .SensorFound, AddressOf OnSensorFound
            AddHandler .SensorFindFinished, AddressOf OnSensorsFindFinished
            AddHandler .TemperatureRead, AddressOf HandleTemperatureRead
            ' HandleTemperatureReadFinished moves the read state machine on.
            AddHandler .TemperatureReadFinished, AddressOf HandleTemperatureReadFinished

            .StartConnectionThread()

        End With

    End Sub
#End Region

#End Region

#Region "READ SENSOR CONTROLS"
    ''' <summary>
    ''' Returns False instead of throwing while the control has not been created yet, which is the
    ''' case before OnLoad reaches it.
    ''' </summary>
    Private ReadOnly Property IsUsbConnected() As Boolean
        Get

            'see if the sensor is even connected
            If Not _linkUsbControl Is Nothing Then

                Return _linkUsbControl.IsConnected

            End If

            Return False

        End Get
    End Property
#End Region

#Region "THREAD PROCESSES"

    ''' <summary>
    ''' Raised when a read pass ends. When called off the UI thread, BeginInvoke queues this same
    ''' method with the same list on the UI thread and returns without waiting. Only that queued
    ''' call updates the labels.
    ''' </summary>
    Private Sub HandleTemperatureReadFinished(ByVal sensors As System.Collections.Generic.List(Of DS28EA00))

        If Me.InvokeRequired Then
            'call again
            Me.BeginInvoke(New LinkUSBiControl.TemperatureReadFinishedDelegate(AddressOf HandleTemperatureReadFinished), sensors)
        Else

            'sensor read finished
            'update UI
            lblMinMax.Text = "Min / Max / Avg:" & _temperatureCable.MinimumTemperature.ToString(" 0.0") & _temperatureCable.MaximumTemperature.ToString(" 0.0") & _temperatureCable.AverageTemperature.ToString(" 0.0")

            ' A pass that ends in StateReadingTemps starts a second pass as the cable test. A pass
            ' that ends in StateCableTest sets StateDone. In any other state the min/max text is
            ' refreshed but the state is left unchanged.
            If _readState = StateReadingTemps Then

                _readState = StateCableTest
                _sensorCount = 0
                ' Passes _temperatureCable.Sensors, so the cable test reads the same sensor list.
                _linkUsbControl.StartReadTemperatures(_temperatureCable.Sensors, System.Threading.Timeout.Infinite)

            ElseIf _readState = StateCableTest Then

                _readState = StateDone

            End If

        End If

    End Sub

    ''' <summary>
    ''' Raised once per sensor reading, and marshalled to the UI thread in the same way as the
    ''' read-finished handler.
    ''' </summary>
    Private Sub HandleTemperatureRead(ByVal sensor As DS28EA00)

        'need to check for invoke required
        If Me.InvokeRequired Then
            'call again
            Me.BeginInvoke(New LinkUSBiControl.TemperatureReadDelegate(AddressOf HandleTemperatureRead), sensor)
        Else

            'update the label of this sensor with its temperature
            If sensor.Temperature >= 0.0 AndAlso sensor.Temperature <= 50.0 Then
                ' Readings from 0.0 to 50.0 inclusive show green and all others red.
                ' sensor.ChainLocation must be a key from 1 to 10, or Item throws.
                SetLabelState(_labelsByIndex.Item(sensor.ChainLocation), sensor.Temperature.ToString(" 0.0"), Color.White, Color.Green)
            Else
                ' Readings outside the range, for example -0.5 or 50.1, paint the label red. The
                ' text keeps one decimal place.
                SetLabelState(_labelsByIndex.Item(sensor.ChainLocation), sensor.Temperature.ToString(" 0.0"), Color.White, Color.Red)
            End If

            ' Each reading overwrites this label, so it shows the chain location of the most
            ' recent sensor read.
            lblReadingsensorNumber.Text = "Reading Sensor #: " & sensor.ChainLocation

        End If

    End Sub

#End Region

End Class
