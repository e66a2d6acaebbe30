''' <summary>
''' Times code steps with one stopwatch and, only when enabled at construction, prints each message
''' with the time elapsed since the last reset; by default Debug restarts the timer after printing,
''' so successive calls report per-step durations.
''' </summary>
Public Class dLog
    Private vIsShow As Boolean = False
    Private vSw As System.Diagnostics.Stopwatch = New System.Diagnostics.Stopwatch

    Sub New(ByVal pIsShow As Boolean)
        vIsShow = pIsShow
    End Sub

    Sub Start()
        vSw.Start()
    End Sub

    Sub Finish()
        vSw.Stop()
    End Sub

    Sub Restart()
        vSw.Reset()
        vSw.Start()
    End Sub

    Sub Debug(ByVal pMsg As String, Optional ByVal pIsReset As Boolean = True)
        If vIsShow Then
            If vSw.IsRunning Then
                Console.WriteLine(String.Format("{0} === {1}", pMsg, vSw.Elapsed))
                If pIsReset Then
                    Restart()
                End If
            Else
                ' A Debug call before Start prints this note and then starts the timer itself.
                Console.WriteLine(String.Format("{0} === NOT STARTED!", pMsg))
                Restart()
            End If
        End If
    End Sub

End Class
