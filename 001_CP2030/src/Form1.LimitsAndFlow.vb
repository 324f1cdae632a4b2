' Handles received serial text and the limit and tolerance controls of the main form. Incoming
' text in inputdata is first cleaned by xonxoff, which tracks XON/XOFF pausing in Xon_Xoff. It is
' then cleaned by CLS_INPUTDATA, which treats "*" codes as an abort of the pending request and
' strips them. Both rewrite inputdata in place. The request cycle runs on chief_state plus one
' busy flag per request, and the abort paths clear that flag before moving chief_state on. The
' limit and tolerance handlers first offer to save and clear recorded data, then send CALC:LIM or
' CALC:TOL commands through SetInput while the port is open, and two timers release a stuck pause
' and reset the port connection.
Partial Public Class Form1
	Inherits System.Windows.Forms.Form



#Region " MODULE "

    ''' <summary>
    ''' Scans inputdata for "*" codes. A "*" followed by 0-8 or E aborts the request in progress and
    ''' blanks the readout. Every "*" is then removed with the three characters after it, and
    ''' cls_dataerror tells the caller whether anything was removed.
    ''' </summary>
    Private Sub CLS_INPUTDATA()
        cls_dataerror = False
        If InStr(inputdata, "*") > 0 Then

            ' Only these suffixes trigger the abort; a "*" followed by anything else, for example
            ' "*9", is still stripped below but changes no state.
            If InStr(inputdata, "*1") > 0 _
                Or InStr(inputdata, "*2") > 0 _
                Or InStr(inputdata, "*3") > 0 _
                Or InStr(inputdata, "*4") > 0 _
                Or InStr(inputdata, "*5") > 0 _
                Or InStr(inputdata, "*6") > 0 _
                Or InStr(inputdata, "*7") > 0 _
                Or InStr(inputdata, "*8") > 0 _
                Or InStr(inputdata, "*0") > 0 _
                Or InStr(inputdata, "*E") > 0 Then
                loopRotary1 = True

                ' Clears the busy flag of whichever request state 0-5 was waiting, so that request
                ' is issued afresh; other states have no flag to clear here.
                Select Case chief_state
                    Case 0 'aomod
                        mod_b = False
                    Case 1 'aoidn
                        idn_b = False
                    Case 2 'aostat
                        stat_b = False
                    Case 3 'aostat
                        stat_b = False
                    Case 4 'aofetc1
                        fetc1_b = False
                    Case 5 'aoconf1
                        conf1_b = False
                End Select

                stat_str = ""
                conf1_str = ""
                conf2_str = ""
                fetc2_str = ""
                posi = True
                gtime = True
                LB_unit1.Text = "" : LB_Value1.Text = ""
                rotary_b = True


                ' Only an "*E" code restores the relative, tolerance and limit indicators, and
                ' only in state 20, 22 or 25 or with limopen_b set. The radio buttons then decide
                ' whether the indicators are hidden or reset to the offset image and rel_str_base.
                If (chief_state = 20 Or chief_state = 22 Or chief_state = 25 Or limopen_b) And InStr(inputdata, "*E") > 0 Then
                    Select Case chief_state
                        Case 20
                            ' With neither limit nor tolerance selected, the relative readout is
                            ' cleared and hidden; otherwise only the relative option is unticked.
                            If LIM_Rad.Checked = False And TOL_Rad.Checked = False Then
                                rel_str = ""
                                REL_LAB.Text = ""
                                limhi.Image = Image.FromFile(AppPath & "OFFSET.BMP")
                                REL_LAB.Visible = False
                                TOL_LAB.Visible = False
                                limhi.Visible = False
                                limlo.Visible = False
                            Else
                                REL_Rad.Checked = False
                            End If
                        Case 22
                            If REL_Rad.Checked = False Then
                                tol_str = "" : rel_str = ""
                                REL_LAB.Text = ""
                                REL_LAB.Visible = False
                                TOL_LAB.Visible = False
                                limhi.Visible = False
                            Else
                                REL_LAB.Text = rel_str_base
                                limhi.Image = Image.FromFile(AppPath & "OFFSET.BMP")
                            End If
                        Case 25
                            If REL_Rad.Checked = False Then
                                tol_str = "" : rel_str = ""
                                REL_LAB.Text = ""
                                REL_LAB.Visible = False
                                TOL_LAB.Visible = False
                                limhi.Visible = False
                                limlo.Visible = False
                            Else
                                REL_LAB.Text = rel_str_base
                                limhi.Image = Image.FromFile(AppPath & "OFFSET.BMP")
                                limhi.Visible = False
                                limlo.Visible = False
                            End If

                    End Select
                    posi = False
                    gtime = True

                    ' This value does not last: just below, Connected alone decides between states
                    ' 3 and 0.
                    chief_state = 3
                    stat_str = ""
                    conf1_str = ""
                    conf2_str = ""
                    fetc1_str = ""
                    fetc2_str = ""

                    LB_unit1.Text = "" : LB_Value1.Text = ""
                End If
                ' Connected = 1 resumes the poll cycle at state 3; any other value sends it back
                ' to state 0.
                If Connected = 1 Then
                    chief_state = 3
                Else
                    chief_state = 0
                End If
            End If

        End If

        ' Removes each "*" with the next three characters. For example, "12*E0045" gives L = "12"
        ' and R = Mid from position 7 = "45", so inputdata becomes "1245". A "*" near the end
        ' simply truncates, since Mid past the end returns an empty string.
        If InStr(inputdata, "*") > 0 Then
            Dim L, R As String
            Dim Cnt1 As Long
            Do
                Cnt1 = InStr(inputdata, "*")
                L = Strings.Left(inputdata, Cnt1 - 1)
                R = Mid(inputdata, Cnt1 + 4)
                inputdata = L & R
            Loop Until InStr(inputdata, "*") = 0
            cls_dataerror = True
        Else
            cls_dataerror = False
        End If

    End Sub



    ''' <summary>
    ''' Tracks the XOFF (Chr(19)) and XON (Chr(17)) flow-control bytes in inputdata. Xon_Xoff is 0
    ''' while running, 1 after an XOFF, and 2 once an "*E" arrives during the pause; xoffTime limits
    ''' how long a pause may last.
    ''' </summary>
    Private Sub xonxoff()

        If InStr(inputdata, Chr(19)) > 0 Then
            Xon_Xoff = 1
            xoffTime.Enabled = True
        End If
        ' Must run before the XON checks: an XON that arrives while the state is 2 rather than 1
        ' sets errordata1.
        If Xon_Xoff = 1 And InStr(inputdata, "*E") > 0 Then Xon_Xoff = 2

        If InStr(inputdata, Chr(17)) > 0 And InStr(inputdata, Chr(19)) > 0 Then
            ' When both bytes are present, an XON after the XOFF ends the pause and stops the
            ' timer. For example, Chr(19) & "AB" & Chr(17) goes 0, then 1, then 0. An XON before
            ' the XOFF leaves the link paused.
            If InStr(inputdata, Chr(17)) > InStr(inputdata, Chr(19)) Then
                If Xon_Xoff = 1 Then
                    Xon_Xoff = 0
                Else
                    errordata1 = True
                    Xon_Xoff = 0
                End If
                xoffTime.Enabled = False
            Else
                If Xon_Xoff = 0 Then Xon_Xoff = 1
            End If

        ElseIf InStr(inputdata, Chr(17)) > 0 Then
            If Xon_Xoff = 1 Then
                Xon_Xoff = 0
            Else
                errordata1 = True
                Xon_Xoff = 0
            End If
            xoffTime.Enabled = False
        End If

        ' Both control bytes are stripped only after the state has been decided, so later parsing
        ' sees data alone.
        If InStr(inputdata, Chr(17)) > 0 Then
            inputdata = Replace(inputdata, Chr(17), "")
        End If

        If InStr(inputdata, Chr(19)) > 0 Then
            inputdata = Replace(inputdata, Chr(19), "")
        End If

    End Sub

    ''' <summary>
    ''' One-shot: runs only while LOCKRANGE_B is set, clears it, and maps the exponent in the last
    ''' four characters of conf1_str to a CB_Range1 index.
    ''' </summary>
    Private Sub LOCKRANGE()
        Dim cb_range_int As Long
        If LOCKRANGE_B = False Then Exit Sub
        Dim conf1_exp As Long

        ' Val reads the tail, so a tail of " -10" gives -10 and index 4; an exponent outside -13
        ' to -5 leaves the index at 0.
        conf1_exp = Val(Strings.Right(conf1_str, 4))
        Select Case conf1_exp
            Case -13
                cb_range_int = 1 '1OHM
            Case -12
                cb_range_int = 2 '10OHM
            Case -11
                cb_range_int = 3 '100OHM
            Case -10
                cb_range_int = 4 '1KOHM
            Case -9
                cb_range_int = 5 '10KOHM
            Case -8
                cb_range_int = 6 '100KOHM
            Case -7
                cb_range_int = 7 '1MOHM
            Case -6
                cb_range_int = 8 '10MOHM
            Case -5
                cb_range_int = 9 '100MOHM
        End Select

        ' These flags are cleared before SelectedIndex is assigned, because WinForms raises the
        ' combo's SelectedIndexChanged synchronously when the index changes.
        LOCKRANGE_B = False
        range1mouseb = False
        keyd = False
        range1mouse = cb_range_int
        CB_Range1.SelectedIndex = cb_range_int
    End Sub

#End Region

    ''' <summary>
    ''' Timeout for an XOFF pause: if no XON has disabled this timer first, flow resumes as if one
    ''' had arrived.
    ''' </summary>
    Private Sub xoffTime_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles xoffTime.Tick
        Xon_Xoff = 0
        xoffTime.Enabled = False
    End Sub

    ''' <summary>
    ''' Changing the limit mode discards recorded data. With data present, the user may cancel, save
    ''' first, or discard, and autorun is stopped before saving whichever of save or discard is
    ''' chosen. On Error Resume Next makes any failing statement be skipped rather than end the
    ''' handler.
    ''' </summary>
    Private Sub LIM_MODE_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LIM_MODE.SelectedIndexChanged
        On Error Resume Next
        If Not datacls Then
            Dim msg1 As Integer
            msg1 = MsgBox("Do you want to save data before clearing data?", MsgBoxStyle.YesNoCancel, "Clear Data?")
            If msg1 = MsgBoxResult.Cancel Then
                Exit Sub
            End If
            If AUTORUN_B = True Then
                Call BN_Stop_Click(sender, e)
            End If
            If msg1 = MsgBoxResult.Yes Then
                Call MU_Save_Click(sender, e)
                ' A save that is cancelled or fails acts as Cancel.
                If Not datasaved Then Exit Sub
            End If
            ' Data is cleared only after a No answer or a save that set datasaved.
            Call DEL_DATA()
        End If

        If LIM_Rad.Checked = True Then

            ' The mode is sent as two digits, so list index 0 becomes "01" and index 3 becomes
            ' "04".
            LIMMODE = Format(LIM_MODE.SelectedIndex + 1, "00")
            If AxMSComm1.PortOpen = True Then
                Call SetInput("CALC:LIM:MODE ", LIMMODE)
            End If

            ' Abandons the pending poll request, as CLS_INPUTDATA does, before switching to state
            ' 30 with the limit flags and counters reset for the new mode.
            Select Case chief_state
                Case 0 'aomod
                    mod_b = False
                Case 1 'aoidn
                    idn_b = False
                Case 2 'aostat
                    stat_b = False
                Case 3 'aostat
                    stat_b = False
                Case 4 'aofetc1
                    fetc1_b = False
                Case 5 'aoconf1
                    conf1_b = False
            End Select
            chief_state = 30
            FUNC_B = False
            LIMUP_B = False
            LIMLO_B = False
            limsetup_b = True
            limsetlo_b = True
            posi = True
            delay_b = False
            vblf_runtime = 0
            offlink = 2
            LB_unit1.Text = "" : LB_Value1.Text = ""
            LIMUP_LAB.Text = "" : LIMLO_LAB.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Maps the four list entries to tolerance ranges 1, 5, 10 and 20 after the same
    ''' save-before-clear prompt. Each command is sent twice, and an index of -1 (nothing selected)
    ''' sends nothing.
    ''' </summary>
    Private Sub TOL_RANGE_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TOL_RANGE.SelectedIndexChanged
        On Error Resume Next

        If Not datacls Then
            Dim msg1 As Integer
            msg1 = MsgBox("Do you want to save data before clearing data?", MsgBoxStyle.YesNoCancel, "Clear Data?")
            If msg1 = MsgBoxResult.Cancel Then
                Exit Sub
            End If
            If AUTORUN_B = True Then
                Call BN_Stop_Click(sender, e)
            End If
            If msg1 = MsgBoxResult.Yes Then
                Call MU_Save_Click(sender, e)
                ' A save that is cancelled or fails acts as Cancel.
                If Not datasaved Then Exit Sub
            End If
            Call DEL_DATA()
        End If

        If TOL_Rad.Checked = True Then
            Select Case TOL_RANGE.SelectedIndex
                Case 0
                    If AxMSComm1.PortOpen = True Then
                        Call SetInput("CALC:TOL:RANG 1", "")
                    End If
                    If AxMSComm1.PortOpen = True Then
                        Call SetInput("CALC:TOL:RANG 1", "")
                    End If
                Case 1
                    If AxMSComm1.PortOpen = True Then
                        Call SetInput("CALC:TOL:RANG 5", "")
                    End If
                    If AxMSComm1.PortOpen = True Then
                        Call SetInput("CALC:TOL:RANG 5", "")
                    End If
                Case 2
                    If AxMSComm1.PortOpen = True Then
                        Call SetInput("CALC:TOL:RANG 10", "")
                    End If
                    If AxMSComm1.PortOpen = True Then
                        Call SetInput("CALC:TOL:RANG 10", "")
                    End If
                Case 3
                    If AxMSComm1.PortOpen = True Then
                        Call SetInput("CALC:TOL:RANG 20", "")
                    End If
                    If AxMSComm1.PortOpen = True Then
                        Call SetInput("CALC:TOL:RANG 20", "")
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Sends the upper limit to the instrument and shows it, scaled by Format1, in REL_LAB, which
    ''' serves as the upper-limit readout in limit mode. The button stays disabled after use.
    ''' </summary>
    Private Sub LIMSET_UP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LIMSET_UP.Click
        On Error Resume Next

        If Not datacls Then
            Dim msg1 As Integer
            msg1 = MsgBox("Do you want to save data before clearing data?", MsgBoxStyle.YesNoCancel, "Clear Data?")
            If msg1 = MsgBoxResult.Cancel Then
                Exit Sub
            End If
            If AUTORUN_B = True Then
                Call BN_Stop_Click(sender, e)
            End If

            If msg1 = MsgBoxResult.Yes Then
                Call MU_Save_Click(sender, e)
                ' A save that is cancelled or fails acts as Cancel.
                If Not datasaved Then Exit Sub
            End If

            Call DEL_DATA()
        End If


        If LIM_Rad.Checked = True Then
            LIMSET_UP.Enabled = False
            ' Left-pads to exactly five digits: "123" becomes "00000123" and then "00123". Text
            ' longer than five characters keeps only its last five.
            LIMUP_LAB.Text = "00000" & LIMUP_LAB.Text : LIMUP_LAB.Text = Strings.Right(LIMUP_LAB.Text, 5)
            If AxMSComm1.PortOpen = True Then
                ' The same command goes out twice while the port is open.
                Call SetInput("CALC:LIM:UPP " & LIMMODE & "," & LIMUP_LAB.Text, "")
            End If

            If AxMSComm1.PortOpen = True Then
                Call SetInput("CALC:LIM:UPP " & LIMMODE & "," & LIMUP_LAB.Text, "")
            End If
            'check Format1
            Select Case Format1
                ' Format1 fixes the number of decimal places, so the five raw digits are divided
                ' by 10 once per decimal. For example, "01234" with "000.00" shows 012.34. A
                ' Format1 not listed here leaves the label unchanged.
                Case "00000."
                    REL_LAB.Text = Format(Val(LIMUP_LAB.Text), Format1) & " " & Multiplier1 & Unit1
                Case "0000.0"
                    REL_LAB.Text = Format(Val(LIMUP_LAB.Text) / 10, Format1) & " " & Multiplier1 & Unit1
                Case "000.00"
                    REL_LAB.Text = Format(Val(LIMUP_LAB.Text) / 100, Format1) & " " & Multiplier1 & Unit1
                Case "00.000"
                    REL_LAB.Text = Format(Val(LIMUP_LAB.Text) / 1000, Format1) & " " & Multiplier1 & Unit1
                Case "0.0000"
                    REL_LAB.Text = Format(Val(LIMUP_LAB.Text) / 10000, Format1) & " " & Multiplier1 & Unit1
                Case ".00000"
                    REL_LAB.Text = Format(Val(LIMUP_LAB.Text) / 100000, Format1) & " " & Multiplier1 & Unit1
            End Select
            limsetup_b = True
        End If

    End Sub

    ''' <summary>
    ''' Lower-limit counterpart of LIMSET_UP, showing the value in TOL_LAB. It has no On Error
    ''' Resume Next, so a runtime error here is raised rather than skipped.
    ''' </summary>
    Private Sub LIMSET_LO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LIMSET_LO.Click

        If Not datacls Then
            Dim msg1 As Integer
            msg1 = MsgBox("Do you want to save data before clearing data?", MsgBoxStyle.YesNoCancel, "Clear Data?")
            If msg1 = MsgBoxResult.Cancel Then
                Exit Sub
            End If
            If AUTORUN_B = True Then
                Call BN_Stop_Click(sender, e)
            End If

            If msg1 = MsgBoxResult.Yes Then
                Call MU_Save_Click(sender, e)
                ' A save that is cancelled or fails acts as Cancel.
                If Not datasaved Then Exit Sub
            End If
            Call DEL_DATA()
        End If

        If LIM_Rad.Checked = True Then
            ' Same five-digit padding as the upper limit, for example "7" becomes "00007".
            LIMLO_LAB.Text = "00000" & LIMLO_LAB.Text : LIMLO_LAB.Text = Strings.Right(LIMLO_LAB.Text, 5)
            If AxMSComm1.PortOpen = True Then
                Call SetInput("CALC:LIM:LOW " & LIMMODE & "," & LIMLO_LAB.Text, "")
            End If
            If AxMSComm1.PortOpen = True Then
                Call SetInput("CALC:LIM:LOW " & LIMMODE & "," & LIMLO_LAB.Text, "")
            End If

            LIMSET_LO.Enabled = False

            'check Format1
            Select Case Format1
                Case "00000."
                    TOL_LAB.Text = Format(Val(LIMLO_LAB.Text), Format1) & " " & Multiplier1 & Unit1
                Case "0000.0"
                    TOL_LAB.Text = Format(Val(LIMLO_LAB.Text) / 10, Format1) & " " & Multiplier1 & Unit1
                Case "000.00"
                    TOL_LAB.Text = Format(Val(LIMLO_LAB.Text) / 100, Format1) & " " & Multiplier1 & Unit1
                Case "00.000"
                    TOL_LAB.Text = Format(Val(LIMLO_LAB.Text) / 1000, Format1) & " " & Multiplier1 & Unit1
                Case "0.0000"
                    TOL_LAB.Text = Format(Val(LIMLO_LAB.Text) / 10000, Format1) & " " & Multiplier1 & Unit1
                Case ".00000"
                    TOL_LAB.Text = Format(Val(LIMLO_LAB.Text) / 100000, Format1) & " " & Multiplier1 & Unit1
            End Select
            limsetlo_b = True
        End If

    End Sub

    ''' <summary>
    ''' Normalises typed text to five digits as soon as focus leaves, matching the padding the set
    ''' buttons apply before sending.
    ''' </summary>
    Private Sub LIMLO_LAB_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles LIMLO_LAB.LostFocus
        LIMLO_LAB.Text = "00000" & LIMLO_LAB.Text : LIMLO_LAB.Text = Strings.Right(LIMLO_LAB.Text, 5)
    End Sub

    Private Sub LIMUP_LAB_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles LIMUP_LAB.LostFocus
        LIMUP_LAB.Text = "00000" & LIMUP_LAB.Text : LIMUP_LAB.Text = Strings.Right(LIMUP_LAB.Text, 5)
    End Sub

    ''' <summary>
    ''' Watchdog. A tick that finds wdtime_on set only clears it. A tick that finds it clear marks
    ''' Connected = 3, closes the port and re-runs the port selection handler with no sender, then
    ''' sets the flag so the following tick is skipped.
    ''' </summary>
    Private Sub WDtime_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WDtime.Tick
        On Error Resume Next

        If wdtime_on Then
            wdtime_on = False
            Exit Sub
        End If

        Connected = 3
        AxMSComm1.PortOpen = False
        Call CB_COM_SelectedIndexChanged(Nothing, Nothing)
        wdtime_on = True

    End Sub


End Class
