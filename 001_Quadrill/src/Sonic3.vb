''' <summary>
''' Plays the area's music track. Mfn names the track now playing.
''' </summary>
Public Class Sonic3
    Public Mfn As String = ""
    Private Track As Microsoft.DirectX.AudioVideoPlayback.Audio

    Public Sub PlayMusic(ByVal FN As String)
        If Track IsNot Nothing Then
            Track.Stop()
            Track.Dispose()
        End If
        Track = New Microsoft.DirectX.AudioVideoPlayback.Audio(FN)
        Track.Play()
        Mfn = FN
    End Sub
End Class
