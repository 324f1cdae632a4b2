Module TimerModule

    ''' <summary>
    ''' Timer counts seconds since midnight, e.g. 0.5 waits until 0.5 s have passed since the start;
    ''' the elapsed time is taken modulo a day, so a wait across midnight ends too.
    ''' </summary>
    Public Sub WaitSecond(ByVal stop_time As Double)
        'Stall for stop_time seconds
        On Error Resume Next
        Dim start As Double = DateAndTime.Timer
        While (DateAndTime.Timer - start + 86400) Mod 86400 <= stop_time
            ' Pumps messages during the wait, so event handlers can run before this returns.
            System.Windows.Forms.Application.DoEvents()
        End While
    End Sub

End Module
