' Stand-in for NAudio's WaveOutEvent (NAudio.WinMM), which plays through the sound card: there is none
' here. Play reads the provider at its real rate on a background thread and drops the samples, so
' positions move on as on a sound card; Playing lists what is playing, for the host to show.
Namespace NAudio.Wave
    Public Class WaveOutEvent
        Implements IWavePlayer

        Public Shared ReadOnly Playing As New List(Of WaveOutEvent)
        Private provider As IWaveProvider
        Private state As PlaybackState = PlaybackState.Stopped
        Private worker As Threading.Thread

        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs) Implements IWavePlayer.PlaybackStopped
        Public Property Volume As Single = 1 Implements IWavePlayer.Volume

        Public ReadOnly Property Source As IWaveProvider
            Get
                Return provider
            End Get
        End Property

        Public ReadOnly Property OutputWaveFormat As WaveFormat Implements IWavePlayer.OutputWaveFormat
            Get
                Return provider.WaveFormat
            End Get
        End Property

        Public ReadOnly Property PlaybackState As PlaybackState Implements IWavePlayer.PlaybackState
            Get
                Return state
            End Get
        End Property

        Public Sub Init(ByVal waveProvider As IWaveProvider) Implements IWavePlayer.Init
            provider = waveProvider
        End Sub

        Public Sub Play() Implements IWavePlayer.Play
            SyncLock Me
                If state = PlaybackState.Playing Then Exit Sub
                state = PlaybackState.Playing
                If worker IsNot Nothing Then Exit Sub
                worker = New Threading.Thread(AddressOf Run) With {.IsBackground = True}
                worker.Start()
            End SyncLock
        End Sub

        Public Sub [Stop]() Implements IWavePlayer.Stop
            state = PlaybackState.Stopped
        End Sub

        Public Sub Pause() Implements IWavePlayer.Pause
            If state = PlaybackState.Playing Then state = PlaybackState.Paused
        End Sub

        ''' <summary>Reads a tenth of a second every tenth of a second until the end or Stop.</summary>
        Private Sub Run()
            SyncLock Playing
                Playing.Add(Me)
            End SyncLock
            Dim buffer(provider.WaveFormat.AverageBytesPerSecond \ 10 - 1) As Byte
            Dim done As Boolean
            Do
                If state = PlaybackState.Playing AndAlso provider.Read(buffer, 0, buffer.Length) = 0 Then state = PlaybackState.Stopped
                Threading.Thread.Sleep(100)
                SyncLock Me
                    done = state = PlaybackState.Stopped
                    If done Then worker = Nothing
                End SyncLock
            Loop Until done
            SyncLock Playing
                Playing.Remove(Me)
            End SyncLock
            RaiseEvent PlaybackStopped(Me, New StoppedEventArgs())
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub
    End Class
End Namespace
