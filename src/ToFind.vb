Namespace Global.NorthernApex.SensorFieldTester
    ''' <summary>
    ''' frmMain's read states under the names its search handlers use: SubSensors is the idle
    ''' start, where the next search that finds sensors starts the temperature pass, and Temp is
    ''' that pass.
    ''' </summary>
    Public Enum ToFind As Integer
        SubSensors = 0  ' StateIdle
        Temp = 2        ' StateReadingTemps
    End Enum
End Namespace
