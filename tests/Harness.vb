Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports NAudio.Wave
Imports StandIn
Imports Xunit

''' <summary>
''' Runs App.exe as the Stream Deck application does, under the stand-in host, with a stand-in
''' audio server on another loopback port whose log shows what it receives. Source 301 (Livewire,
''' 239.192.1.45) plays a 440 Hz tone of peak 8000; other sources are silent.
''' </summary>
Public Class Harness
    Implements IDisposable

    Public Const Tone As Integer = 8000
    Public ReadOnly Host As PluginHost
    Public ReadOnly ServerPort As Integer = PluginHost.FreePort()
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private ReadOnly played As String = Path.Combine(folder, "played.wav")
    Private ReadOnly log As New StringWriter()
    Private ReadOnly logWriter As TextWriter = TextWriter.Synchronized(log)
    Private ReadOnly server As AudioServer

    Public Sub New()
        Directory.CreateDirectory(folder)
        Using writer As New WaveFileWriter(Path.Combine(folder, "239.192.1.45.wav"), New WaveFormat(48000, 16, 2))
            For i = 0 To 47999
                Dim sample = CShort(Tone * Math.Sin(2 * Math.PI * 440 * i / 48000))
                writer.WriteSample(sample / 32768.0F)
                writer.WriteSample(sample / 32768.0F)
            Next
        End Using
        server = New AudioServer(ServerPort, "u", "p", folder, logWriter)
        Environment.SetEnvironmentVariable("PLAYBACK_WAV", played)
        Host = New PluginHost(Path.Combine(folder, "keys"))
        Assert.True(Host.Launch(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.exe")))
    End Sub

    ''' <summary>A source key's settings, on this audio server unless another port is given.</summary>
    Public Function Settings(source As String, type As Integer, Optional password As String = "p", Optional port As Integer = 0) As String
        Return $"{{""serveraddress"":""http://127.0.0.1:{If(port = 0, ServerPort, port)}"",""serversource"":""{source}"",""serveruser"":""u"",""serverpassword"":""{password}"",""sourcetype"":{type}}}"
    End Function

    ''' <summary>Sends EVENT com.gallerel.remoteplay.ACTION CONTEXT [SETTINGS].</summary>
    Public Sub Send(eventName As String, action As String, context As String, Optional settings As String = "")
        Host.Send($"{eventName} com.gallerel.remoteplay.{action} {context} {settings}")
    End Sub

    Public ReadOnly Property ServerLog As String
        Get
            SyncLock logWriter
                Return log.ToString()
            End SyncLock
        End Get
    End Property

    Public Function Title(context As String) As String
        Dim text As String = Nothing
        Host.Titles.TryGetValue(context, text)
        Return text
    End Function

    ''' <summary>The ARGB colour of one pixel of the key's latest image, or 0 before any image.</summary>
    Public Function Pixel(context As String, x As Integer, y As Integer) As Integer
        Dim png As Byte() = Nothing
        If Not Host.Images.TryGetValue(context, png) Then Return 0
        Using image As New Bitmap(New MemoryStream(png))
            Return image.GetPixel(x, y).ToArgb()
        End Using
    End Function

    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        Dim clock = Stopwatch.StartNew()
        While Not condition()
            If clock.Elapsed.TotalSeconds > seconds Then Return False
            Thread.Sleep(50)
        End While
        Return True
    End Function

    ''' <summary>The loudest sample the device played in its last 300 ms, once a change has settled.</summary>
    Public Function PlayedPeak() As Integer
        Thread.Sleep(800)
        Dim copy = played & ".copy"
        File.Copy(played, copy, True)
        Using reader As New WaveFileReader(copy)
            Dim bytes(reader.WaveFormat.AverageBytesPerSecond * 3 \ 10 - 1) As Byte
            reader.Position = reader.Length - bytes.Length
            reader.Read(bytes, 0, bytes.Length)
            Dim peak = 0
            For i = 0 To bytes.Length - 2 Step 2
                peak = Math.Max(peak, Math.Abs(CInt(BitConverter.ToInt16(bytes, i))))
            Next
            Return peak
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Quit()
        server.Stop()
        Directory.Delete(folder, True)
    End Sub
End Class
