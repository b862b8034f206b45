Imports System.Net

''' <summary>
''' The stand-in reader (NR800Device.exe, copied next to this assembly) on a free 127.0.0.1 port,
''' started with the given options and killed on Dispose.
''' </summary>
Public Class StandIn : Implements IDisposable

    Public ReadOnly Port As String
    Private ReadOnly m_oProcess As Process

    Public Sub New(ParamArray szArgs() As String)
        Dim oListener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Dim iPort As Integer = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
        Port = "127.0.0.1:" & iPort
        Dim szExe As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(StandIn).Assembly.Location), "NR800Device.exe")
        m_oProcess = Process.Start(New ProcessStartInfo("mono", $"""{szExe}"" --port {iPort} {String.Join(" ", szArgs)}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim oReady As New Threading.ManualResetEvent(False)
        AddHandler m_oProcess.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing AndAlso e.Data.Contains("listening") Then oReady.Set()
        m_oProcess.BeginOutputReadLine()
        Assert.True(oReady.WaitOne(10000), "the stand-in did not start")
    End Sub

    ''' <summary>
    ''' Opens the reader as the NR800 program does: TCP through the HID-first transport set,
    ''' Timeout 3000, settings "AUTO", then Command mode.
    ''' </summary>
    Public Function Connect() As UM800L
        Dim oReader As New UM800L("HID")
        oReader.Timeout = 3000
        Assert.True(oReader.Connect(Port, "AUTO"))
        oReader.SetActiveMode(UM800L.ActiveMode.Command)
        Return oReader
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        m_oProcess.Kill()
        m_oProcess.WaitForExit()
        m_oProcess.Dispose()
    End Sub
End Class

''' <summary>
''' The stand-in shared by the tests that leave no state behind: its EEPROM holds Image, and the
''' port setting names its port.
''' </summary>
Public Class SharedStandIn : Inherits StandIn

    Public Shared ReadOnly Image As Byte() = Enumerable.Range(0, UM800LDeviceSettings.ReservedLength).Select(Function(i) CByte(If(i = &H11, 0, i * 7 And &HFF))).ToArray()
    Public Shared ReadOnly ImageFile As String = WriteImage()

    Public Sub New()
        MyBase.New("--eeprom", ImageFile)
        Environment.SetEnvironmentVariable("UM800L_TCP_PORTS", Port)
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        IO.File.Delete(ImageFile)
    End Sub

    Private Shared Function WriteImage() As String
        Dim szFile As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(szFile, BitConverter.ToString(Image))
        Return szFile
    End Function
End Class

<CollectionDefinition("Device")>
Public Class DeviceCollection : Implements ICollectionFixture(Of SharedStandIn)
End Class
