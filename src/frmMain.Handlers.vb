' Handles events from the LinkUSBi control and from the form's buttons and timer, showing sensor
' search and temperature progress on the form. Callbacks that may arrive off the UI thread are
' re-posted to it with BeginInvoke before any control is touched. A search reports each sensor to
' OnSensorFound, which fills that sensor's label by chain location, and then OnSensorsFindFinished
' builds a TemperatureCable from the list and, when _readState is SubSensors, switches to Temp and
' starts reading temperatures. The reading timer keeps restarting reads once a cable exists, while
' the buttons reset the labels and disable searching. _readState, _sensorCount, _temperatureCable
' and _labelsByIndex are shared between these handlers.
Option Strict On
Option Explicit On
Option Infer Off

Imports NorthernApex.SensorFieldTester

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    ''' <summary>
    ''' This event will be raised when all sensors are found.
    ''' </summary>
    Private Sub OnSensorsFindFinished(sensors As List(Of DS28EA00))

        ' When called from another thread, the same handler is queued on the UI thread with the
        ' same argument and this call returns; the queued call sees InvokeRequired False and runs
        ' the body, so controls are only changed on the thread that owns them.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New LinkUSBiControl.SensorFindFinishedDelegate(AddressOf OnSensorsFindFinished), sensors)
            Return
        End If

        ' Replaces any earlier cable; the timer handler does nothing until this field is set.
        _temperatureCable = New TemperatureCable(sensors)
        lblTesterStatus.Text = String.Format("Found {0} Sub-Sensors", _temperatureCable.NumberOfSensors)

        ' With zero sensors only the error is shown, so _readState stays unchanged and no read
        ' starts; a finish in any state other than SubSensors just updates the cable and status.
        If _temperatureCable.NumberOfSensors = 0 Then
            ' Uh oh, no sub-sensors.
            MessageBox.Show("No Sub-Sensors Found", "Sub-Sensors Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
        ElseIf _readState = ToFind.SubSensors Then
            ' The counter is reset before the first read so the timer's cycle starts from zero.
            _sensorCount = 0
            _readState = ToFind.Temp
            _linkUsbControl.StartReadTemperatures(_temperatureCable.Sensors, System.Threading.Timeout.Infinite)
        End If

    End Sub

    ''' <summary>
    ''' This event will be raised whenever another sensor is found during the scan.
    ''' </summary>
    ''' <param name="sensor">The sensor that was found.</param>
    Private Sub OnSensorFound(sensor As DS28EA00)

        ' Same UI-thread marshalling as OnSensorsFindFinished.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New LinkUSBiControl.SensorFoundDelegate(AddressOf OnSensorFound), sensor)
            Return
        End If

        ' Every ChainLocation reported must have a label in _labelsByIndex, or the lookup throws
        ' KeyNotFoundException.
        SetLabelState(_labelsByIndex.Item(sensor.ChainLocation), sensor.ToString(), Color.Black, Color.Gainsboro)
        ' The text uses the latest sensor's chain location rather than a running count, so it
        ' reads as a count only when locations are numbered consecutively.
        lblTesterStatus.Text = String.Format("Found {0} Sub-Sensors", sensor.ChainLocation)
    End Sub

    ''' <summary>
    ''' Fires when the connection status changes.
    ''' </summary>
    Private Sub OnConnectionStatusChanged(isConnected As Boolean)
        ' Same UI-thread marshalling; the body only refreshes the status label.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New LinkUSBiControl.ConnectionStatusChangedDelegate(AddressOf OnConnectionStatusChanged), isConnected)
            Return
        End If
        UpdateConnectionStatus()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        ' The device is disconnected after the base closing logic runs, and skipped when no
        ' control exists.
        If _linkUsbControl IsNot Nothing Then _linkUsbControl.Disconnect()
    End Sub

    Private Sub OnStartStopClick(sender As Object, e As EventArgs)

        If _linkUsbControl IsNot Nothing Then

            If _linkUsbControl.IsConnected Then

                ' A click while no search is running starts one. A click during a search clears
                ' the display and stops it.
                If _linkUsbControl.BusyAction <> LinkUSBiControl.BusyActions.FindSensorInProgress Then
                    _linkUsbControl.EnableSensorSearch()
                    Return
                End If

                ' These resets run only when a search is in progress.
                lblCurrentTempsTitle.Text = "Current Temps"
                btnFindSensors.Text = "Search for Sensors"
                lblTesterStatus.Text = ""
                ResetSensorLabels()
                _linkUsbControl.DisableSensorSearch(True)

            End If

        End If
    End Sub

    ''' <summary>
    ''' Cleared labels are black on white, unlike found sensors, which show black on gainsboro.
    ''' </summary>
    Private Sub ResetSensorLabels()
        For Each lbl As Label In _labelsByIndex.Values
            SetLabelState(lbl, "", Color.Black, Color.White)
        Next
    End Sub

    Private Sub OnReadingTimerTick(sender As Object, e As EventArgs)

        If _linkUsbControl IsNot Nothing Then

            If _linkUsbControl.IsConnected AndAlso _temperatureCable IsNot Nothing Then

                ' A search still running when the timer fires is stopped instead of reading; a
                ' later tick then starts the read.
                If _linkUsbControl.BusyAction = LinkUSBiControl.BusyActions.FindSensorInProgress Then
                    _linkUsbControl.DisableSensorSearch()
                    Return
                End If

                btnFindSensors.Text = "Search for Sensors"
                lblCurrentTempsTitle.Text = "Current Temps"

                ' _sensorCount steps up each tick and wraps back to ToFind.SubSensors once it
                ' passes ToFind.Temp.
                _sensorCount += 1
                If _sensorCount > ToFind.Temp Then
                    _sensorCount = ToFind.SubSensors
                End If

                ' Every tick that gets here starts another read of all the cable's sensors.
                _linkUsbControl.StartReadTemperatures(_temperatureCable.Sensors, System.Threading.Timeout.Infinite)
            End If

        End If

    End Sub

    Private Sub OnDisconnectClick(sender As Object, e As EventArgs)

        If _linkUsbControl IsNot Nothing Then

            If _linkUsbControl.IsConnected Then

                ' Nothing happens unless a search is enabled; resetting _readState to SubSensors
                ' lets the next finished search start temperature reading again.
                If _linkUsbControl.SensorSearchEnabled Then
                    ResetSensorLabels()
                    lblCurrentTempsTitle.Text = "Current Temps"
                    btnFindSensors.Text = "Search for Sensors"
                    lblTesterStatus.Text = ""
                    _readState = ToFind.SubSensors
                    _linkUsbControl.DisableSensorSearch(True)
                End If

            End If

        End If

    End Sub

    Private Sub UpdateConnectionStatus()

        ' Without a control the label shows "No LinkUSBi Device Found" in white on red.
        Dim isConnected As Boolean = False
        Dim connectionStatus As String = "No LinkUSBi Device Found"

        If _linkUsbControl IsNot Nothing Then
            ' The colours follow IsUsbConnected, while the text shows DeviceSerialNumber.
            isConnected = IsUsbConnected
            connectionStatus = _linkUsbControl.DeviceSerialNumber
        End If

        lblConnectionStatus.Text = String.Format("Connected Device: {0}", connectionStatus)
        lblConnectionStatus.ForeColor = If(isConnected, Color.Black, Color.White)
        lblConnectionStatus.BackColor = If(isConnected, Color.LightGreen, Color.Red)

    End Sub

    ''' <summary>
    ''' Shared helpers that set a label's text and colours in one call.
    ''' </summary>
    Private Shared Sub SetLabelState(lblTemp As Label, displayText As String, textFGColor As Color, textBGColor As Color)
        lblTemp.Text = displayText
        SetLabelColors(lblTemp, textFGColor, textBGColor)
    End Sub

    Private Shared Sub SetLabelColors(lblTemp As Label, textFGColor As Color, textBGColor As Color)
        lblTemp.ForeColor = textFGColor
        lblTemp.BackColor = textBGColor
    End Sub

    ''' <summary>
    ''' Grid-cell counterparts of the label helpers; colours go on the cell's Style.
    ''' </summary>
    Private Shared Sub SetCellState(dgvCell As DataGridViewCell, displayText As String, textFGColor As Color, textBGColor As Color)

        dgvCell.Value = displayText
        SetCellColors(dgvCell, textFGColor, textBGColor)

    End Sub

    Private Shared Sub SetCellColors(dgvCell As DataGridViewCell, textFGColor As Color, textBGColor As Color)

        dgvCell.Style.ForeColor = textFGColor
        dgvCell.Style.BackColor = textBGColor

    End Sub

    Private Sub OnSensorGridCellClick(sender As Object, e As DataGridViewCellEventArgs)

    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes the base Dispose run even if disposing the components throws.
        Try
            If disposing Then

                If _components IsNot Nothing Then
                    _components.Dispose()
                End If

            End If

        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
