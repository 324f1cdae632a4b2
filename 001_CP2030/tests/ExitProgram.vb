''' <summary>
''' Started by ExitAsksSendsGtlAndEnds as a program of its own, since the exit job ends the process:
''' it runs the real program's Main and, once connected, uses File > Exit and answers the prompt
''' with the button named on the command line.
''' </summary>
Module ExitProgram
    Sub Main(ByVal args As String())
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim form = Application.OpenForms.OfType(Of CP_2030.Form1)().FirstOrDefault()
                                   If form Is Nothing OrElse Not form.LB_COM.Text.EndsWith("Connected") OrElse form.LB_Value1.Text = "" Then Return
                                   timer.Stop()
                                   Harness.Answering(form, args(0), Sub() form.MU_Exit.PerformClick())
                               End Sub
        timer.Start()
        CP_2030.Form1.Main()
    End Sub
End Module
