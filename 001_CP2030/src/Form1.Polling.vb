' Drives a serial exchange of SCPI-style queries with an instrument from a form timer, and also
' keeps the form's panels and buffer field in order. On each tick, Timer1_Tick calls read_with,
' which advances a state machine keyed by chief_state. In each state the code first waits out a
' tick count through delay, then sends a query and raises that state's pending flag. On later
' ticks it hands incoming data to Rx until the flag clears and chief_state moves on, then jumps to
' the label that sends the next query. Once per wall-clock second the tick also runs
' OneSecondTimer under the ReDo guard, while the three buttons switch which group box is shown.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

''' <summary>
''' Keeps only the digits 0-9 of TB_Buffer, so "12a3" becomes "123"; an empty or zero result and
''' anything above 65515 both become "65515", which makes that value both the default and the
''' ceiling.
''' </summary>
Private Sub CheckBuffer()
Dim int1 As Long
Dim Q1 As String
Dim tmpL As String
tmpL = ""

  For int1 = 1 To Len(TB_Buffer.Text)
        Q1 = Mid(TB_Buffer.Text, int1, 1)
        If Q1 <> "0" And Q1 <> "1" And Q1 <> "2" And Q1 <> "3" And Q1 <> "4" And Q1 <> "5" And Q1 <> "6" And Q1 <> "7" And Q1 <> "8" And Q1 <> "9" Then Q1 = ""
        tmpL = tmpL & Q1
  Next

         
    ' Val of an empty string is 0, so text with no digits at all lands here as well.
    If Val(tmpL) = 0 Then
        TB_Buffer.Text = "65515"
        Exit Sub
    End If

    TB_Buffer.Text = tmpL
 
    ' For example, "70000" is first written back as digits and then replaced here by the limit.
    If Val(tmpL) > 65515 Then
      TB_Buffer.Text = "65515"
      Exit Sub
    End If

End Sub
Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
    wdtime_on = True
    ' Errors raised here, including ones that reach this handler from the called routines, are
    ' skipped so the timer keeps firing.
    On Error Resume Next
    ' ReDo is True only while OneSecondTimer runs, so a tick arriving during it does nothing
    ' rather than re-entering the serial state machine.
    If ReDo Then Exit Sub
    Call read_with()
    ' DateAndTime.Timer counts seconds since midnight; comparing its whole part with the last one
    ' seen fires this block once each time the second changes, however many ticks fall inside it.
    timesys = Int(DateAndTime.Timer)
    If timesys <> timesys1 Then
        timesys1 = timesys
        ReDo = True
        Call OneSecondTimer()
        ReDo = False
        ' While nodata is set, offlink counts down by one per second and stops at 0.
        If nodata Then offlink = IIf(offlink > 0, offlink - 1, 0)
        End If
End Sub

''' <summary>
''' The buttons act as tabs: the pressed one is shown bold and only its group box is visible;
''' Button2 and Button3 do the same for GroupBox5 and GroupBox6.
''' </summary>
Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
    Button1.Font = _
    New Font("Times New Roman", 9, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
    Button2.Font = _
    New Font("Times New Roman", 9, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
    Button3.Font = _
    New Font("Times New Roman", 9, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
    GroupBox1.Visible = True
    GroupBox5.Visible = False
    GroupBox6.Visible = False
End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Button1.Font = _
        New Font("Times New Roman", 9, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        Button2.Font = _
        New Font("Times New Roman", 9, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
        Button3.Font = _
        New Font("Times New Roman", 9, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        GroupBox1.Visible = False
        GroupBox5.Visible = True
        GroupBox6.Visible = False
    End Sub
    
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Button1.Font = _
        New Font("Times New Roman", 9, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        Button2.Font = _
        New Font("Times New Roman", 9, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        Button3.Font = _
        New Font("Times New Roman", 9, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
        GroupBox1.Visible = False
        GroupBox5.Visible = False
        GroupBox6.Visible = True
    End Sub

    ''' <summary>
    ''' Tick counter for the wait before each query. Callers reset delay_t to 970 only when delay_b
    ''' is False, so the first call gives 971 and sets delay_b; later calls climb to 1001 on the
    ''' 31st call, which clears delay_b and lets the caller send.
    ''' </summary>
    Private Sub delay()
        delay_b = True
        delay_t = delay_t + 1
        If delay_t > 1000 Then delay_b = False

    End Sub
    Private Sub read_with()
        On Error GoTo LineOff

        wdtime_on = True
        ' Re-applied on every tick, so these forms follow the radio buttons without separate
        ' change handlers.
        TOL_FORM.Enabled = TOL_Rad.Checked
        LIM_FORM2.Enabled = LIM_Rad.Checked

        ' Counts ticks since the last command was sent; every send label resets it to 0.
        vblf_runtime = vblf_runtime + 1
        If AxMSComm1.PortOpen Then inputdata = inputdata & AxMSComm1.Input
        xonxoff()


        ' Each state pairs with a pending flag: while the flag is False the state waits and sends;
        ' while it is True, replies go to Rx, and the state only moves on once the flag is cleared
        ' and chief_state has changed.
        Select Case chief_state
            

        ' power on os mode
        Case 0
            If Not mod_b Then
                If Not delay_b Then delay_t = 970
                delay()
                If delay_b Then Exit Sub
                vblf_runtime = 0
                ' Reading Input and then blanking inputdata discards any bytes already waiting, so
                ' the reply to the new query starts clean.
                If AxMSComm1.PortOpen Then inputdata = AxMSComm1.Input
                inputdata = ""
                ' Nothing is sent while Xon_Xoff is nonzero; mod_b then stays False, so the next
                ' tick restarts the 31-tick wait before trying again.
                If (Xon_Xoff = 0) Then
                  If AxMSComm1.PortOpen Then AxMSComm1.Output = "CAL:MOD?;LLO" & vbCrLf
                mod_b = True
                End If
            Else
                Call Rx()
                ' The jump happens only after Rx has cleared mod_b and moved chief_state to 1.
                ' Until then this branch just calls Rx on each tick.
                If Not mod_b And chief_state = 1 Then GoTo send_idn
            End If
            Exit Sub
        Case 1
            If Not idn_b Then
                If Not delay_b Then delay_t = 970
                delay()
                ' When the wait ends there is no Exit Sub here, so control leaves the Select and
                ' falls into send_idn just below it.
                If delay_b Then Exit Sub
            Else
                Call Rx()
                If Not idn_b And chief_state = 2 Then GoTo send_stat
                Exit Sub
            End If
        Case 2
            If Not stat_b Then
                If Not delay_b Then delay_t = 970
                delay()
                ' States 2, 3 and 5 jump straight to their send label once the wait ends; states 2
                ' and 3 share stat_b.
                If Not delay_b Then GoTo send_stat
            Else
                Call Rx()
                If Not stat_b And chief_state = 3 Then GoTo send_poll
            End If
            Exit Sub
        ' Most other states return here, and a reply that moves chief_state to 5 leads on to the
        ' configuration query.
        Case 3
            If Not stat_b Then
                If Not delay_b Then delay_t = 970
                delay()
                If Not delay_b Then GoTo send_poll
            Else
                Call Rx()
                If Not stat_b And chief_state = 5 Then GoTo send_conf
            End If
            Exit Sub
        Case 5
            If Not conf1_b Then
                If Not delay_b Then delay_t = 970
                delay()
                If Not delay_b Then GoTo send_conf
            Else
                Call Rx()
                ' LOCKRANGE runs after every Rx call in this state, whether or not the reply has
                ' cleared conf1_b.
                Call LOCKRANGE()
                If Not conf1_b And chief_state = 3 Then GoTo send_poll
            End If
            Exit Sub
    Case 20

        If Not FUNC_B Then

            If Not delay_b Then delay_t = 970
            delay()
            If delay_b Then Exit Sub
            vblf_runtime = 0
           If AxMSComm1.PortOpen Then inputdata = inputdata & AxMSComm1.Input
           ' When "*E" is found in the buffered input, the offset query is skipped: REL_Rad is
           ' inverted and polling resumes in state 3.
           If InStr(inputdata, "*E") > 0 Then
                REL_Rad.Checked = Not REL_Rad.Checked
                inputdata = ""
                chief_state = 3
                GoTo send_poll
            End If

            inputdata = ""
            If (Xon_Xoff = 0) Then
                If AxMSComm1.PortOpen Then AxMSComm1.Output = "CALC:NULL:OFFS?" & vbCrLf
                FUNC_B = True
            End If
        Else
            
                Call Rx()
                ' Besides the cleared flag and state 3, rel_str must be non-empty, so an empty
                ' result keeps this state waiting on Rx.
                If Not FUNC_B And rel_str <> "" And chief_state = 3 Then GoTo send_poll
      
        End If
        Exit Sub

    Case 22
        If Not FUNC_B Then
        If Not delay_b Then delay_t = 970
            delay()
            If delay_b Then Exit Sub
            vblf_runtime = 0
          If AxMSComm1.PortOpen Then inputdata = inputdata & AxMSComm1.Input
            If InStr(inputdata, "*E") > 0 Then
                TOL_Rad.Checked = False
                ' OFFSET.BMP is loaded from AppPath into limhi only when REL_Rad is still checked.
                If REL_Rad.Checked Then limhi.Image = Image.FromFile(AppPath & "OFFSET.BMP")
                inputdata = ""
                chief_state = 3
                GoTo send_poll
            End If

            inputdata = ""
            If (Xon_Xoff = 0) Then
            If AxMSComm1.PortOpen Then AxMSComm1.Output = "CALC:TOL:BASE?" & vbCrLf
                FUNC_B = True
            End If
        Else
            Call Rx()
            If Not FUNC_B And rel_str <> "" And chief_state = 3 Then GoTo send_poll
            End If
        Exit Sub
    Case 25
        If Not LIMMODE_B Then
            If Not delay_b Then delay_t = 970
            delay()
            If delay_b Then Exit Sub
            vblf_runtime = 0
            If AxMSComm1.PortOpen Then inputdata = inputdata & AxMSComm1.Input
            If InStr(inputdata, "*E") > 0 Then
                LIM_Rad.Checked = False
                If REL_Rad.Checked Then limhi.Image = Image.FromFile(AppPath & "OFFSET.BMP")

                inputdata = ""
                chief_state = 3
                GoTo send_poll
            End If
            inputdata = ""

            If (Xon_Xoff = 0) Then
             If AxMSComm1.PortOpen Then AxMSComm1.Output = "CALC:LIM:MODE?" & vbCrLf
                LIMMODE_B = True
            End If
        Else
            Call Rx()

            If Not LIMMODE_B And rel_str <> "" And chief_state = 3 Then GoTo send_poll

        End If
        Exit Sub
    Case 30
        If Not LIMUP_B Then
            If Not delay_b Then delay_t = 970
            delay()
            If delay_b Then Exit Sub

            vblf_runtime = 0
            If AxMSComm1.PortOpen Then inputdata = inputdata & AxMSComm1.Input
            inputdata = ""
            If (Xon_Xoff = 0) Then
                ' LIMMODE is sent after a space as the query's argument, and send_limlo sends the
                ' lower-limit query the same way.
                If AxMSComm1.PortOpen Then AxMSComm1.Output = "CALC:LIM:UPP? " & LIMMODE & vbCrLf
                LIMUP_B = True
            End If
        Else
            Call Rx()
            ' The upper-limit reply can lead either to the lower-limit query in state 31 or
            ' straight back to polling in state 3.
            If Not LIMUP_B And chief_state = 31 Then GoTo send_limlo
            If Not LIMUP_B And chief_state = 3 Then GoTo send_poll
        End If
        Exit Sub
    Case 31
        If Not LIMLO_B Then
            If Not delay_b Then delay_t = 970
            delay()
            If Not delay_b Then GoTo send_limlo
        Else
            Call Rx()
            If Not LIMLO_B And chief_state = 3 Then GoTo send_poll
        End If
        Exit Sub
    ' These states do nothing here, and read_with stays idle until something else sets
    ' chief_state.
    Case 4
        ' Reached for states with no handling here.
        Exit Sub
    Case 6
        Exit Sub
    Case 7
        Exit Sub
    Case 8
        Exit Sub
    Case 9
        Exit Sub
    Case 10
        Exit Sub
    Case 11
        Exit Sub
    Case 12
        Exit Sub
    Case 13
        Exit Sub
    Case 14
        Exit Sub
    Case 15
        Exit Sub
    Case 16
        Exit Sub
    Case 17
        Exit Sub
    Case 18
        Exit Sub
    Case 19
        Exit Sub
   
    Case 21
        Exit Sub
    Case 23
        Exit Sub
    Case 24
        Exit Sub

    Case 26
        Exit Sub
    Case 27
        Exit Sub
    Case 28
        Exit Sub
    Case 29
        Exit Sub

    Case Else
        Exit Sub
        
    End Select


send_idn:
        ' Each send label follows the same steps: reset vblf_runtime, drain the port, send only
        ' when Xon_Xoff is 0, and set the flag that the next state checks.
        vblf_runtime = 0
        If AxMSComm1.PortOpen Then inputdata = AxMSComm1.Input
        inputdata = ""
        If (Xon_Xoff = 0) Then
          If AxMSComm1.PortOpen Then AxMSComm1.Output = "*IDN?;TRIG:SOUR IMM" & vbCrLf
        idn_b = True
        End If
      Exit Sub

send_stat:
    vblf_runtime = 0
    If AxMSComm1.PortOpen Then inputdata = AxMSComm1.Input
    inputdata = ""

    If (Xon_Xoff = 0) Then
      If AxMSComm1.PortOpen Then AxMSComm1.Output = "STAT?" & vbCrLf
        stat_b = True
    End If
    Exit Sub
' send_poll and send_stat both set stat_b; send_poll adds LLO, while send_conf sends the same
' three queries without it and sets conf1_b instead.
send_poll:
    vblf_runtime = 0
    If AxMSComm1.PortOpen Then inputdata = AxMSComm1.Input
    inputdata = ""

    If (Xon_Xoff = 0) Then
    If AxMSComm1.PortOpen Then AxMSComm1.Output = "STAT?;FETC?;CONF?;LLO" & vbCrLf
        stat_b = True
    End If
    Exit Sub
send_conf:
    vblf_runtime = 0
    If AxMSComm1.PortOpen Then inputdata = AxMSComm1.Input
    inputdata = ""

    If (Xon_Xoff = 0) Then
     If AxMSComm1.PortOpen Then AxMSComm1.Output = "STAT?;FETC?;CONF?" & vbCrLf
        conf1_b = True
    End If
Exit Sub
send_limlo:
    vblf_runtime = 0
    ' This label appends the input instead of replacing it, but inputdata is cleared on the next
    ' line either way.
    If AxMSComm1.PortOpen Then inputdata = inputdata & AxMSComm1.Input
    inputdata = ""

    If (Xon_Xoff = 0) Then
     If AxMSComm1.PortOpen Then AxMSComm1.Output = "CALC:LIM:LOW? " & LIMMODE & vbCrLf
        LIMLO_B = True
    End If
Exit Sub

' Any runtime error in read_with lands here: the port is closed and Connected is set to 3.
LineOff:
    AxMSComm1.PortOpen = False
    Connected = 3
End Sub
End Class
