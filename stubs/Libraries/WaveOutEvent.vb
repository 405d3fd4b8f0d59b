' Stand-in for NAudio's WaveOutEvent, the sound device, whose real one needs winmm.dll (Windows
' only). While playing, a background thread pulls the provider at real-time pace, as a device does;
' where the environment variable PLAYBACK_WAV names a file, what it pulls is written there as WAV.
Imports System.Threading

Namespace NAudio.Wave
    Public Class WaveOutEvent
        Implements IDisposable

        Private provider As IWaveProvider
        Private player As Thread
        Public Property PlaybackState As PlaybackState

        Public Sub Init(waveProvider As IWaveProvider)
            provider = waveProvider
        End Sub

        Public Sub Play()
            PlaybackState = PlaybackState.Playing
            player = New Thread(AddressOf Pump) With {.IsBackground = True}
            player.Start()
        End Sub

        Private Sub Pump()
            Dim path = Environment.GetEnvironmentVariable("PLAYBACK_WAV")
            Dim writer = If(String.IsNullOrEmpty(path), Nothing, New WaveFileWriter(path, provider.WaveFormat))
            ' 20 ms a read.
            Dim buffer(provider.WaveFormat.AverageBytesPerSecond \ 50 - 1) As Byte
            Dim clock = Stopwatch.StartNew()
            Dim played As Long = 0
            While PlaybackState = PlaybackState.Playing
                Dim count = provider.Read(buffer, 0, buffer.Length)
                If writer IsNot Nothing Then
                    writer.Write(buffer, 0, count)
                    writer.Flush()
                End If
                played += 20
                If played > clock.ElapsedMilliseconds Then Thread.Sleep(CInt(played - clock.ElapsedMilliseconds))
            End While
            writer?.Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            PlaybackState = PlaybackState.Stopped
            player?.Join()
        End Sub
    End Class
End Namespace
