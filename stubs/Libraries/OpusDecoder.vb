' Stand-in for the Opus wrapper in namespace FragLabs.Aural.Encoding, which no registry serves; the
' decoding itself is handed on to Concentus.
Namespace FragLabs.Aural.Encoding
    Public Class OpusDecoder
        ' 120 ms at 48 kHz, the longest Opus frame.
        Private Const MaxFrameSize As Integer = 5760
        Private ReadOnly decoder As Concentus.Structs.OpusDecoder
        Private ReadOnly channels As Integer

        Private Sub New(sampleRate As Integer, channels As Integer)
            decoder = New Concentus.Structs.OpusDecoder(sampleRate, channels)
            Me.channels = channels
        End Sub

        Public Shared Function Create(sampleRate As Integer, channels As Integer) As OpusDecoder
            Return New OpusDecoder(sampleRate, channels)
        End Function

        ''' <summary>Returns 16-bit interleaved PCM; decodedLength is its length in bytes.</summary>
        Public Function Decode(data As Byte(), length As Integer, ByRef decodedLength As Integer) As Byte()
            Dim pcm(MaxFrameSize * channels - 1) As Short
            Dim frames = decoder.Decode(data, 0, length, pcm, 0, MaxFrameSize, False)
            decodedLength = frames * channels * 2
            Dim output(decodedLength - 1) As Byte
            Buffer.BlockCopy(pcm, 0, output, 0, decodedLength)
            Return output
        End Function
    End Class
End Namespace
