Namespace mitaVia.evranor
Public Class Common
    ''' <summary>
    ''' Livewire channel N (0 to 32767) to its multicast address 239.192.X.Y as a source ("From
    ''' Source") or 239.193.X.Y as a backfeed ("To Source"), where X = N \ 256 and Y = N mod 256.
    ''' For example channel 23501 from the source is 239.192.91.205.
    ''' </summary>
    Public Shared Function livewire_to_multicast(ByVal value As String, ByVal direction As String) As String
        Dim channel = CInt(value)
        Dim prefix = If(direction = "To Source", "239.193.", "239.192.")
        Return prefix & (channel \ 256) & "." & (channel Mod 256)
    End Function
End Class
End Namespace
