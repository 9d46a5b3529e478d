Public Class TemperatureCable
    ''' <summary>
    ''' Sensors assigned from the cable test run.
    ''' </summary>
    ''' <remarks>This variable must be assigned after the cable test is run.</remarks>
    Public Sensors As New List(Of DS28EA00)
    Public SerialNumber As String
    Public ReadOnly Property NumberOfSensors() As Integer
        Get
            If Sensors Is Nothing Then Return 0
            Return Sensors.Count
        End Get
    End Property

    Public Sub New(ByVal SensorList As List(Of DS28EA00))
        If SensorList IsNot Nothing Then
            ' Any found sensor counts. With none, Sensors stays empty and SerialNumber stays
            ' Nothing.
            If SensorList.Count > 0 Then
                Sensors.AddRange(SensorList)
                ' The cable serial number is the first sensor's.
                SerialNumber = Sensors(0).SerialNumber
            End If
        End If
    End Sub
    Public Function AverageTemperature() As Double
        If Sensors Is Nothing Then Return 0
        Dim t As Double = 0
        For Each snr As DS28EA00 In Sensors
            t += snr.Temperature
        Next
        ' An empty list gives 0 / 0, which is NaN for a Double.
        Return t / Me.NumberOfSensors
    End Function
    Public Function MinimumTemperature() As Double
        If Sensors Is Nothing Then Return 0
        Dim t As Double = If(Me.NumberOfSensors > 0, Sensors(0).Temperature, 0)
        For Each snr As DS28EA00 In Sensors
            If snr.Temperature < t Then t = snr.Temperature
        Next
        Return t
    End Function
    Public Function MaximumTemperature() As Double
        If Sensors Is Nothing Then Return 0
        Dim t As Double = If(Me.NumberOfSensors > 0, Sensors(0).Temperature, 0)
        For Each snr As DS28EA00 In Sensors
            If snr.Temperature > t Then t = snr.Temperature
        Next
        Return t
    End Function

End Class
Public Class DS28EA00

    ''' <summary>
    ''' Length of linear array to store DS28EA00 sensors in a 10x10 array of table display.
    ''' </summary>
    ''' <remarks>This constant is needed to convert the linear array position into the row/column on the display.</remarks>
    Public Const RowSize As Integer = 10 '10 by 10 grid display.  10 columns by 10 rows

    ''' <summary>
    ''' Family code of the DS28EA00, the two hex digits that lead its serial number.
    ''' </summary>
    Public Const FamilyNameString As String = "28"
    ''' <summary>
    ''' Marks a bad read. It lies below the lowest reading, -198.4 F.
    ''' </summary>
    Public Const INVALID_TEMP_DATA As Double = -999.0

    Public Sub New()
        MyBase.New()
        _SN = Nothing
        _Temperature = 123.4
        _ChainLocation = -1
    End Sub
    Public Sub New(ByVal SN As String)
        ' The defaults must be set first so that SN can overwrite them.
        Me.New()
        Me._SN = SN
    End Sub
    ''' <summary>
    ''' Serial number of this DS28EA00 temperature sensor.
    ''' </summary>
    ''' <remarks>SN is usually a hex string with a leading hex 28 value.</remarks>
    Private _SN As String
    ''' <summary>
    ''' Serial number of this DS28EA00 temperature sensor.
    ''' </summary>
    ''' <remarks>SN is usually a hex string with a leading hex 28 value.</remarks>
    Public Property SerialNumber() As String
        Get
            Return Me._SN
        End Get
        Set(ByVal value As String)
            Me._SN = value
        End Set
    End Property

    Dim _Temperature As Double
    Public Property Temperature() As Double
        Get
            Return Me._Temperature
        End Get
        Set(ByVal value As Double)
            Me._Temperature = value
        End Set
    End Property
    ''' <summary>
    ''' Takes a reading: it becomes Temperature and MostRecentTemperature.
    ''' </summary>
    Public Sub AddTemp(ByVal value As Double)
        Me.Temperature = value
    End Sub
    Public ReadOnly Property MostRecentTemperature() As Double
        Get
            Return Me.Temperature
        End Get
    End Property
    Dim _ChainLocation As Integer
    Public Property ChainLocation() As Integer
        Get
            Return Me._ChainLocation
        End Get
        Set(ByVal value As Integer)
            Me._ChainLocation = value
        End Set
    End Property

    Public Function GridRow() As Integer
        Dim i As Integer = Me.ChainLocation
        ' ChainLocation counts from 1, so location 1 gives row 0 and location 11 gives row 1. VB
        ' "\" truncates toward zero, so the default -1 also gives row 0.
        Return (i - 1) \ DS28EA00.RowSize  'integer divide
    End Function
    Public Function GridCol() As Integer
        Dim index As Integer = Me.ChainLocation
        ' This is the position within the row, counting from 0: location 10 gives column 9, and
        ' location 11 gives column 0. Locations 0 and -1 give negative columns.
        Return (index - Me.GridRow() * DS28EA00.RowSize - 1)
    End Function
    Public Overrides Function ToString() As String
        Return Me.SerialNumber
    End Function
    Public Shared Function ReverseSNString(ByVal s As String) As String
        ' The characters are reversed one by one, not in hex pairs, so "28AB" becomes "BA82".
        If String.IsNullOrEmpty(s) Then Return Nothing
        Dim c() As Char
        c = s.ToCharArray
        Array.Reverse(c)
        Return c
    End Function


End Class
