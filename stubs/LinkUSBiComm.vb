' Stand-in for the LinkUSBi USB 1-Wire adapter and its bus of DS28EA00 sensors, in place of the
' maker's NorthernApex.LinkUSBi.LinkUSBiComm, written from SyvoMex's calls. Every answer is
' computed from the bus file (FTDI.vb, README): ROM codes as 16 hex digits, family 28 first
' and CRC-8 last; scratchpads as 9 bytes in 18 hex digits; all ones where no sensor answers.
Imports System.IO
Imports NorthernApex.FTDI

Namespace LinkUSBi
    Public Class LinkUSBiComm
        Private mBusPath As String
        Private mSearch As New List(Of KeyValuePair(Of String, Double))
        Private mSearchIndex As Integer
        ''' <summary>The last conversion of each sensor: ROM code and degrees C.</summary>
        Private ReadOnly mConverted As New Dictionary(Of String, Double)

        ''' <summary>Opens the attached adapter with the connection's serial number.</summary>
        Public Sub Open(Connection As FTDIUSBConnection)
            Dim path As String = BusFile.FilePath()
            mBusPath = If(BusFile.AdapterSerialNumber(path) = Connection.SerialNumber, path, Nothing)
        End Sub
        Public Sub Open(Port As String, BaudRate As Integer)
            Open(Port)
        End Sub
        ''' <summary>A port names a bus file by its path.</summary>
        Public Sub Open(Port As String)
            mBusPath = If(BusFile.ReadLines(Port) IsNot Nothing, Port, Nothing)
        End Sub

        Public Function IsConnected() As Boolean
            Return mBusPath IsNot Nothing
        End Function
        Public Sub CloseFTDI()
            mBusPath = Nothing
        End Sub
        Public Function ResetComm(SerialNumber As String) As Boolean
            Return GetReaderStatus(SerialNumber)
        End Function
        Public Function CheckConnection(SerialNumber As String) As Boolean
            Return GetReaderStatus(SerialNumber)
        End Function
        ''' <summary>False once the adapter is unplugged.</summary>
        Public Function GetReaderStatus(SerialNumber As String) As Boolean
            Return IsConnected() AndAlso File.Exists(mBusPath)
        End Function

        ''' <summary>A bus reset: 1 when a sensor answers with its presence pulse, else 0.</summary>
        Public Function Reset() As Integer
            Return If(BusFile.Sensors(mBusPath).Count > 0, 1, 0)
        End Function

        Public Sub ResetSearch()
            mSearch = BusFile.Sensors(mBusPath)
            mSearchIndex = 0
        End Sub
        Public Sub FindNextDevice(ByRef RomCode As String)
            If mSearchIndex < mSearch.Count Then
                RomCode = mSearch(mSearchIndex).Key
                mSearchIndex += 1
            Else
                RomCode = New String("F"c, 16)
            End If
        End Sub
        Public Function GetSearchStatus() As String
            Return If(mSearchIndex < mSearch.Count, "MORE", "LAST")
        End Function

        ''' <summary>Addresses one sensor by its ROM code and starts its conversion.</summary>
        Public Sub Write(RomCode As String)
            mConverted.Remove(RomCode)
            StartConversion(BusFile.Sensors(mBusPath).Where(Function(s) s.Key = RomCode))
        End Sub
        ''' <summary>Starts the conversion of every sensor; returns how many answered.</summary>
        Public Function ConvertAll() As Integer
            mConverted.Clear()
            Return StartConversion(BusFile.Sensors(mBusPath))
        End Function
        Private Function StartConversion(Sensors As IEnumerable(Of KeyValuePair(Of String, Double))) As Integer
            For Each s As KeyValuePair(Of String, Double) In Sensors
                mConverted(s.Key) = s.Value
            Next
            Return Sensors.Count()
        End Function

        ''' <summary>Temperature LSB and MSB (1/16 degree C, two's complement), six more bytes,
        ''' then the CRC-8 of the first eight.</summary>
        Public Function ReadScratchpad(RomCode As String) As String
            Dim celsius As Double
            If Not mConverted.TryGetValue(RomCode, celsius) Then Return New String("F"c, 18)
            Dim count As Integer = CInt(Math.Round(celsius * 16)) And &HFFFF
            Dim pad() As Byte = {CByte(count And &HFF), CByte(count >> 8), 0, 0, &H7F, 0, 0, 0, 0}
            pad(8) = CByte(CalculateCrc8(pad, 8))
            Return BitConverter.ToString(pad).Replace("-", "")
        End Function

        ''' <summary>The 1-Wire CRC-8 (x^8 + x^5 + x^4 + 1) of the first Count bytes.</summary>
        Public Shared Function CalculateCrc8(Data() As Byte, Count As Integer) As Integer
            Dim crc As Integer = 0
            For i As Integer = 0 To Count - 1
                Dim b As Integer = Data(i)
                For bit As Integer = 0 To 7
                    Dim mix As Boolean = ((crc Xor b) And 1) = 1
                    crc >>= 1
                    If mix Then crc = crc Xor &H8C
                    b >>= 1
                Next
            Next
            Return crc
        End Function

        Public Shared Function HexToBytes(Hex As String) As Byte()
            Dim bytes(Hex.Length \ 2 - 1) As Byte
            For i As Integer = 0 To bytes.Length - 1
                bytes(i) = Convert.ToByte(Hex.Substring(i * 2, 2), 16)
            Next
            Return bytes
        End Function
    End Class
End Namespace
