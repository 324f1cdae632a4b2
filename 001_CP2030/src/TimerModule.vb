Module TimerModule

    ''' <summary>
    ''' Timer counts seconds, e.g. 0.5 waits until Timer passes start plus 0.5.
    ''' </summary>
    Public Sub WaitSecond(ByVal stop_time As Double)
        'Stall for stop_time seconds
        On Error Resume Next
        stop_time = stop_time + DateAndTime.Timer
        While stop_time >= DateAndTime.Timer
            ' Pumps messages during the wait, so event handlers can run before this returns.
            System.Windows.Forms.Application.DoEvents()
        End While
    End Sub

End Module
