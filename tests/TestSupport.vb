Imports System.IO
Imports System.Reflection

''' <summary>
''' The stand-in adapter's bus file, written by the tests, and a look at private state.
''' </summary>
Friend Module Bus
    Public ReadOnly FilePath As String = Path.Combine(Path.GetTempPath(), "syvomex-tests-bus.txt")
    Public Const Adapter As String = "LU000001"
    ' ROM codes with their right CRC-8, and one with a wrong CRC.
    Public Const A As String = "28A1B2C3D4E5F6AC"
    Public Const B As String = "2811223344556656"
    Public Const C As String = "280102030405ABCC"
    Public Const BadCrc As String = "28FEDCBA98765400"

    ''' <summary>Plugs the adapter in with these sensors ("ROM degreesC"), replacing the file at once.</summary>
    Public Sub Write(ParamArray sensors() As String)
        Environment.SetEnvironmentVariable("SYVOMEX_BUS_FILE", FilePath)
        File.WriteAllLines(FilePath & ".new", New String() {Adapter}.Concat(sensors))
        If File.Exists(FilePath) Then
            File.Replace(FilePath & ".new", FilePath, Nothing)
        Else
            File.Move(FilePath & ".new", FilePath)
        End If
    End Sub

    Public Sub Unplug()
        Environment.SetEnvironmentVariable("SYVOMEX_BUS_FILE", FilePath)
        File.Delete(FilePath)
    End Sub

    Public Function Field(Of T)(target As Object, name As String) As T
        Dim type As Type = target.GetType()
        Do
            Dim f As FieldInfo = type.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic)
            If f IsNot Nothing Then Return CType(f.GetValue(target), T)
            type = type.BaseType
        Loop
    End Function

    Public Sub WaitUntil(condition As Func(Of Boolean), what As String, Optional timeout_ms As Integer = 15000)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until condition()
            If sw.ElapsedMilliseconds > timeout_ms Then Assert.True(False, "timed out waiting for " & what)
            Thread.Sleep(50)
        Loop
    End Sub
End Module

''' <summary>
''' frmMain, run on a UI thread of its own as the program runs it.
''' </summary>
Friend NotInheritable Class Window
    Implements IDisposable
    Public ReadOnly Form As frmMain
    Private ReadOnly mUiThread As Thread

    Public Sub New()
        Dim shown As New ManualResetEvent(False)
        Dim created As frmMain = Nothing
        mUiThread = New Thread(Sub()
                                   created = New frmMain()
                                   AddHandler created.Shown, Sub() shown.Set()
                                   Application.Run(created)
                               End Sub)
        mUiThread.SetApartmentState(ApartmentState.STA)
        mUiThread.Start()
        Assert.True(shown.WaitOne(15000), "frmMain did not open")
        Form = created
    End Sub

    Public Function Ui(Of T)(f As Func(Of T)) As T
        Return CType(Form.Invoke(f), T)
    End Function

    Public Sub Click(button As Button)
        Form.Invoke(New MethodInvoker(Sub() button.PerformClick()))
    End Sub

    Public Function Control() As LinkUSBiControl
        Return Field(Of LinkUSBiControl)(Form, "_linkUsbControl")
    End Function

    Public Function ReadState() As Integer
        Return Ui(Function() Field(Of Integer)(Form, "_readState"))
    End Function

    ''' <summary>The sensor labels 1 to 10 as text and back colour name, e.g. "77.0/Red".</summary>
    Public Function Labels() As String()
        Return Ui(Function() Field(Of SortedList(Of Integer, Label))(Form, "_labelsByIndex").Values.Select(Function(l) l.Text.Trim() & "/" & l.BackColor.Name).ToArray())
    End Function

    Public Function Connection() As String
        Return Ui(Function() Form.lblConnectionStatus.Text & "/" & Form.lblConnectionStatus.BackColor.Name)
    End Function

    ''' <summary>Clicks the search button and waits for the read states to reach StateDone.</summary>
    Public Sub SearchUntilDone()
        Click(Form.btnFindSensors)
        WaitUntil(Function() ReadState() = 4, "StateDone")
    End Sub

    Public Sub WaitUntil(condition As Func(Of Boolean), what As String, Optional timeout_ms As Integer = 15000)
        Bus.WaitUntil(Function() Ui(condition), what, timeout_ms)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mUiThread.IsAlive Then Form.BeginInvoke(New MethodInvoker(AddressOf Form.Close))
        Assert.True(mUiThread.Join(15000), "frmMain did not close")
    End Sub
End Class
