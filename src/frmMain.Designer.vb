Imports NorthernApex

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ' *********************************************
    ' component refrences
    Friend WithEvents btnDisconnect As System.Windows.Forms.Button
    Friend WithEvents lblCurrentTempsTitle As System.Windows.Forms.Label
    Friend WithEvents lblConnectionStatus As System.Windows.Forms.Label
    Friend WithEvents tmrReading As System.Windows.Forms.Timer

    Private Sub InitializeComponent()
        Me._components = New System.ComponentModel.Container()
        Me.lblConnectionStatus = New System.Windows.Forms.Label()
        Me.btnFindSensors = New System.Windows.Forms.Button()
        Me.btnDisconnect = New System.Windows.Forms.Button()
        Me.lblTesterStatus = New System.Windows.Forms.Label()
        Me.lblCurrentTempsTitle = New System.Windows.Forms.Label()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblNumberSensors = New System.Windows.Forms.Label()
        Me.lblReadingsensorNumber = New System.Windows.Forms.Label()
        Me.lblMinMax = New System.Windows.Forms.Label()
        Me.tmrReading = New System.Windows.Forms.Timer(Me._components)
        Me.SuspendLayout()
        '
        'lblConnectionStatus
        '
        Me.lblConnectionStatus.Location = New System.Drawing.Point(12, 9)
        Me.lblConnectionStatus.Size = New System.Drawing.Size(600, 24)
        Me.lblConnectionStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnFindSensors
        '
        Me.btnFindSensors.Location = New System.Drawing.Point(12, 42)
        Me.btnFindSensors.Size = New System.Drawing.Size(140, 28)
        Me.btnFindSensors.Text = "Search for Sensors"
        AddHandler Me.btnFindSensors.Click, AddressOf Me.OnStartStopClick
        '
        'btnDisconnect
        '
        Me.btnDisconnect.Location = New System.Drawing.Point(160, 42)
        Me.btnDisconnect.Size = New System.Drawing.Size(140, 28)
        Me.btnDisconnect.Text = "Disconnect"
        AddHandler Me.btnDisconnect.Click, AddressOf Me.OnDisconnectClick
        '
        'lblTesterStatus
        '
        Me.lblTesterStatus.Location = New System.Drawing.Point(312, 42)
        Me.lblTesterStatus.Size = New System.Drawing.Size(300, 28)
        Me.lblTesterStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblCurrentTempsTitle
        '
        Me.lblCurrentTempsTitle.Location = New System.Drawing.Point(12, 78)
        Me.lblCurrentTempsTitle.Size = New System.Drawing.Size(600, 20)
        Me.lblCurrentTempsTitle.Text = "Current Temps"
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Single
        Me.TableLayoutPanel2.ColumnCount = 5
        Me.TableLayoutPanel2.RowCount = 2
        For i As Integer = 1 To 5
            Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Next
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(12, 100)
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(600, 120)
        '
        'lblNumberSensors, lblReadingsensorNumber, lblMinMax
        '
        Me.lblNumberSensors.Location = New System.Drawing.Point(12, 228)
        Me.lblNumberSensors.Size = New System.Drawing.Size(600, 20)
        Me.lblReadingsensorNumber.Location = New System.Drawing.Point(12, 250)
        Me.lblReadingsensorNumber.Size = New System.Drawing.Size(600, 20)
        Me.lblMinMax.Location = New System.Drawing.Point(12, 272)
        Me.lblMinMax.Size = New System.Drawing.Size(600, 20)
        '
        'tmrReading
        '
        Me.tmrReading.Interval = CInt(ReadIntervalSeconds * 1000)
        Me.tmrReading.Enabled = True
        AddHandler Me.tmrReading.Tick, AddressOf Me.OnReadingTimerTick
        '
        'frmMain
        '
        Me.ClientSize = New System.Drawing.Size(624, 302)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblConnectionStatus, Me.btnFindSensors, Me.btnDisconnect, Me.lblTesterStatus, Me.lblCurrentTempsTitle, Me.TableLayoutPanel2, Me.lblNumberSensors, Me.lblReadingsensorNumber, Me.lblMinMax})
        Me.Text = "SyvoMex Sensor Tester"
        Me.ResumeLayout(False)
    End Sub
End Class
