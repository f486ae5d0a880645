' Stand-in for the GPS unit, written for this project's tests: waits for SIGTERM or SIGINT.
' Mono ends a process on SIGTERM without running any handler, so the signal is taken through
' Mono.Posix; this is the only file that uses it.
Module SignalWait

    Private mSignals As Mono.Unix.UnixSignal()

    ''' <summary>
    ''' True once SIGTERM or SIGINT has arrived, False when timeoutMs passed without one.
    ''' </summary>
    Public Function WaitForStop(ByVal timeoutMs As Integer) As Boolean
        If mSignals Is Nothing Then
            mSignals = {New Mono.Unix.UnixSignal(Mono.Unix.Native.Signum.SIGTERM),
                        New Mono.Unix.UnixSignal(Mono.Unix.Native.Signum.SIGINT)}
        End If
        Return Mono.Unix.UnixSignal.WaitAny(mSignals, timeoutMs) < mSignals.Length
    End Function

End Module
