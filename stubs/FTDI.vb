' Stand-in for the FTDI USB chip of the LinkUSBi adapter and for the maker's wrapper of it
' (NorthernApex.FTDI), written from SyvoMex's calls. There is no hardware: the adapter is
' attached while the bus file that SYVOMEX_BUS_FILE names exists (see BusFile below and README).
Imports System.Globalization
Imports System.IO

Namespace FTDI
    Public Class FTDI
        Public Enum StatusCode
            FT_OK
        End Enum
        Public Enum Data_Bits
            DATA_BITS_8 = 8
        End Enum
        Public Enum Parity
            PARITY_NONE
        End Enum
        Public Enum Stop_Bits
            STOP_BITS_1
        End Enum

        Public Class DeviceInfo
            Public Enum DevType
                DEVTYPE_BM
            End Enum
            Public ID As DevType
            Public SerialNumber As String
        End Class

        ''' <summary>Lists the attached adapter, a 232BM chip, if there is one.</summary>
        Public Shared Function GetFTDIDevices(Devices As List(Of DeviceInfo), ByRef Status As StatusCode) As Boolean
            Dim serialNumber As String = BusFile.AdapterSerialNumber(BusFile.FilePath())
            If serialNumber IsNot Nothing Then
                Devices.Add(New DeviceInfo With {.ID = DeviceInfo.DevType.DEVTYPE_BM, .SerialNumber = serialNumber})
            End If
            Status = StatusCode.FT_OK
            Return True
        End Function
    End Class

    Public Class FTDIUSBConnection
        Public SerialNumber As String
        Public PurgeOnOpen As Boolean

        Public Sub New(SerialNumber As String, BaudRate As Integer, DataBits As FTDI.Data_Bits, Parity As FTDI.Parity, StopBits As FTDI.Stop_Bits)
            Me.SerialNumber = SerialNumber
        End Sub
    End Class

    ''' <summary>
    ''' The bus file: the adapter's serial number on its first line, then one DS28EA00 a line,
    ''' its ROM code (16 hex digits) and its temperature in degrees C. It is read again at each
    ''' call, so an edited file shows at once and a removed one unplugs the adapter.
    ''' </summary>
    Friend Module BusFile
        Friend Function FilePath() As String
            Return Environment.GetEnvironmentVariable("SYVOMEX_BUS_FILE")
        End Function

        ''' <summary>The file's lines that hold something, or Nothing while it is missing.</summary>
        Friend Function ReadLines(Path As String) As String()
            If String.IsNullOrEmpty(Path) OrElse Not File.Exists(Path) Then Return Nothing
            Return File.ReadAllLines(Path).Select(Function(l) l.Trim()).Where(Function(l) l.Length > 0).ToArray()
        End Function

        Friend Function AdapterSerialNumber(Path As String) As String
            Dim lines() As String = ReadLines(Path)
            If lines Is Nothing OrElse lines.Length = 0 Then Return Nothing
            Return lines(0)
        End Function

        ''' <summary>The sensors on the bus in file order: ROM code and degrees C.</summary>
        Friend Function Sensors(Path As String) As List(Of KeyValuePair(Of String, Double))
            Dim found As New List(Of KeyValuePair(Of String, Double))
            Dim lines() As String = ReadLines(Path)
            If lines Is Nothing Then Return found
            For Each line As String In lines.Skip(1)
                Dim fields() As String = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                found.Add(New KeyValuePair(Of String, Double)(fields(0).ToUpperInvariant(), Double.Parse(fields(1), CultureInfo.InvariantCulture)))
            Next
            Return found
        End Function
    End Module
End Namespace
