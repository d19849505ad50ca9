''' <summary>
''' Sound: plays a WAV file when it exists (System.Media.SoundPlayer); without the file or a sound
''' device nothing happens.
''' </summary>
Public Module SoundMod
    Private EventPlayer As System.Media.SoundPlayer

    ''' <summary>Plays the file once (or looped); it becomes the event sound STopEventWave stops.</summary>
    Public Sub PlayAWave(ByVal path As String, ByVal editObj As EditClass, Optional ByVal looped As Boolean = False, Optional ByVal channel As Integer = 0)
        If String.IsNullOrEmpty(path) OrElse Not IO.File.Exists(path) Then Exit Sub
        Try
            STopEventWave()
            EventPlayer = New System.Media.SoundPlayer(path)
            If looped Then
                EventPlayer.PlayLooping()
            Else
                EventPlayer.Play()
            End If
        Catch
            EventPlayer = Nothing
        End Try
    End Sub

    Public Sub STopEventWave()
        If EventPlayer Is Nothing Then Exit Sub
        Try
            EventPlayer.Stop()
            EventPlayer.Dispose()
        Catch
        End Try
        EventPlayer = Nothing
    End Sub
End Module
