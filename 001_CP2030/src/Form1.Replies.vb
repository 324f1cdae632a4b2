' Parses replies arriving through the AxMSComm1 serial control and uses them to set the form's
' stored replies, indicator labels and radio buttons. Rx is a state machine keyed on chief_state.
' Each state accepts only a reply of a fixed length or shape. When one is accepted, the state
' stores it in a shared field, clears the matching pending flag, sets offlink back to 2 and moves
' on, so the order of states is the order in which the form expects answers. Status, fetch and
' setup replies cycle between states 3 and 5, with detours to 30 and 31 while limsetup_b or
' limsetlo_b is set. Once vblf_runtime reaches 40, the current reply is abandoned, and repeated
' empty timeouts clear every stored reply and change Connected.
Option Strict Off
Option Explicit On

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Works on the shared inputdata buffer and fills it from the port only when rotary_b is set. A
    ''' buffer that does not yet have the shape the current state expects is left untouched, and
    ''' chief_state does not change.
    ''' </summary>
    Private Sub Rx()
        ' Idn_Split holds the comma fields of a state 0 reply. Level and Level1 hold the tolerance
        ' and limit result digits read from the status string.
        Dim Idn_Split As Array
        Dim suf_var As String
        Dim Level As Long
        Dim Level1 As Long

        Dim tol_stat_str As String
        Dim Rel_Var As Double
        Dim Tol_Var As Double

        Dim lim_str As String

        ' With On Error Resume Next, a failing statement, such as an image file that cannot be
        ' loaded or an index past the end of a split array, is skipped and execution continues
        ' with the next line.
        On Error Resume Next


        ' Below the limit of 40 the buffer is parsed. At or above it, the Else branch treats the
        ' exchange as timed out and decides whether the link is lost.
        If vblf_runtime < 40 Then  '15-->fetc1,16-->stat,35-->conf,14-->idn,35-->mod exceeding 4o will terminate a transfer

            'step 0 ...processing when the CP-2030 power on
            '************************************************************************************************************
            If InStr(inputdata, "*") > 0 And InStr(inputdata, vbCrLf) > 0 Then
                ' A buffer holding both an asterisk and a CRLF goes to CLS_INPUTDATA first. The
                ' parsing below then works on whatever inputdata holds afterwards.
                CLS_INPUTDATA()
            End If


            ' When rotary_b is set, this call only flushes. The flag is cleared, the bytes waiting
            ' in the port are read out and thrown away with inputdata, delay_t becomes 960, and
            ' offlink and vblf_runtime restart. Nothing received around the rotary action reaches
            ' the parser.
            If rotary_b Then  ' RX slice ,before execute the ratary sub
                rotary_b = False
                If AxMSComm1.PortOpen Then
                    inputdata = AxMSComm1.Input
                End If

                delay_t = 960

                delay_b = False
                inputdata = ""
                offlink = 2
                vblf_runtime = 0
                Exit Sub
            End If

            ' chief_state is the state of the reply parser: 0 expects the reply kept in mod_str,
            ' 1 the one kept in idn_str, 2 the status alone, 3 and 5 the combined status, fetch
            ' and setup reply, 20 and 22 a 15-character value, 25 a two-character limit mode, 30
            ' and 31 five-digit upper and lower limits. Input that does not match the expected
            ' shape leaves the state unchanged.
            Select Case chief_state
                ' State 0 waits for a complete line with at least one comma whose first comma
                ' field is one of ten accepted identifiers. Anything else keeps the parser in
                ' state 0 until the timeout path runs.
                Case 0
                    '***********************************************************
                    '***********************************************************
                    '*********************************************************** this part will get the inputdata and determine which gpib command will response
                    If InStr(inputdata, vbCrLf) > 0 And InStr(inputdata, ",") > 0 Then
                        '--->determine if the input data is ""*IDN?" or "*mod?""
                        '--->this "idn and mod data are comprised of ';' and return '/r/n' " so we can use this feature to seperate it from the other type

                        '--->The detail of IDN Format as below:
                        '
                        'MulitPlier 1 f128A 22221 D02212  8.01 MAG 0025A19035 6E-08
                        'f128B 2.1 W 0211E01010 6/8 FEB 25 1998 01E1 00000026 19035 0001 3E-08


                        Idn_Split = inputdata.Split(",")
                        ' This is an exact match on the text before the first comma, so "E128A,x"
                        ' matches while " E128A,x" does not.
                        If Idn_Split(0) = "E128B" Or Idn_Split(0) = "E128A" _
                         Or Idn_Split(0) = "99" Or Idn_Split(0) = "98" _
                         Or Idn_Split(0) = "278" Or Idn_Split(0) = "279" _
                          Or Idn_Split(0) = "P1" Or Idn_Split(0) = "P2" _
                          Or Idn_Split(0) = "P3" Or Idn_Split(0) = "P4" Then

                            '-->Oscilloscope : E128A -> CP-2030, E128B -> CP-3100 7 99 for Visa
                            '-->Spectral Analyzer : Acollection

                            mod_str = inputdata

                            ' Moving to state 1 and clearing mod_b marks this reply as answered.
                            ' offlink = 2 restarts the count of empty timeouts that the Else
                            ' branch uses to declare the link lost.
                            chief_state = chief_state + 1
                            mod_b = False
                            offlink = 2
                        End If
                    End If

                Case 1
                    ' InStr finds the first LF, so comparing it with Len accepts only a buffer
                    ' whose single LF is its last character. For example, "A,B,C,D" plus CRLF is 9
                    ' characters with the LF at 9 and passes, while two stacked replies put the
                    ' first LF earlier and are rejected.
                    If InStr(inputdata, vbCrLf) > 0 And InStr(inputdata, vbLf) = Len(inputdata) Then

                        Dim test_str As Array
                        test_str = inputdata.Split(",")

                        ' UBound 3 means exactly four comma fields, and the last field still
                        ' carries the trailing CRLF.
                        If UBound(test_str) = 3 Then  '3 comma


                            If test_str(3) <> "" Then
                                ' The whole buffer, terminator included, is kept in idn_str, and
                                ' parsing moves on to the lone status reply of state 2.
                                idn_str = inputdata    '-->in the case of idn? this data come from CP2030

                                chief_state = chief_state + 1
                                idn_b = False
                                offlink = 2
                            End If

                        End If

                    End If

                Case 2   'si or tol

                    ' A status reply is 23 characters plus a two-character terminator, so only a
                    ' 25-character buffer is accepted, and it is cut to its first 23 characters.
                    ' An LF still inside those 23 means other data got mixed in, so the reply is
                    ' ignored and the state stays at 2.
                    If Len(inputdata) = 25 Then

                        inputdata = Mid(inputdata, 1, 23)  ' the last \n\r will be substract
                        '--->gage sub might corrupt the Si data during REL/TOL mode,but will not affect the fetc and conf data
                        If InStr(inputdata, vbLf) = 0 Then
                            stat_str = inputdata
                            ' PosiCode is the digit at character 17 plus one, so "3" gives 4. A
                            ' non-digit there makes Val return 0, which gives 1.
                            PosiCode = Val(Mid(stat_str, 17, 1)) + 1

                            chief_state = chief_state + 1
                            stat_b = False
                            offlink = 2
                        End If
                    End If

                Case 3   'si or tol

                    ' The combined reply is a 23-character status, a 15-character fetch value and
                    ' a 33-character setup string, each ended by CR LF, so 25 + 17 + 35 = 77.
                    ' Splitting on CR alone leaves the LF at the start of the second and third
                    ' pieces, which gives lengths 23, 16 and 34.
                    If Len(inputdata) = 77 Then
                        STAT_FETC_CONF = inputdata.Split(vbCr)

                        If Len(STAT_FETC_CONF(1)) = 16 Then   '15 is for fetc1
                            ' Dropping the leading LF leaves the 15-character fetch value, and the
                            ' LF check rejects a piece that still holds one.
                            STAT_FETC_CONF(1) = Mid(STAT_FETC_CONF(1), 2, 16)
                            If InStr(STAT_FETC_CONF(1), vbLf) = 0 Then

                                fetc1_str = STAT_FETC_CONF(1)
                                fetc1_b = False
                                offlink = 2
                            End If
                        End If


                        ' Within the status string, character 17 sets PosiCode, 20 the battery
                        ' icon and 22 the range flag. Characters 6 and 7 give the tolerance state
                        ' and result, 3 the relative flag, and 4 and 5 the limit state and result.
                        If InStr(STAT_FETC_CONF(0), vbLf) = 0 And Len(STAT_FETC_CONF(0)) = 23 Then  '23 is for stat 'TRACK mode
                            stat_str = STAT_FETC_CONF(0)
                            PosiCode = Val(Mid(stat_str, 17, 1)) + 1

                            LowBStr = Mid(stat_str, 20, 1)

                            ' A "1" at character 20 flips BAT's visibility on each status reply,
                            ' so the icon blinks while the flag stays set. Any other value hides
                            ' it.
                            If LowBStr = "1" Then
                                BAT.Image = System.Drawing.Image.FromFile(AppPath & "BAT.BMP") 'this is note the path
                                '-->on my notebook d:\download2\gpib\  it is always the same as the location of your CHIEF.EXE
                                BAT.Visible = Not BAT.Visible
                            Else
                                BAT.Visible = False
                            End If
                            ' UpdateDisplay runs after PosiCode and the battery icon are updated
                            ' and before the mode checks below change any labels.
                            Call UpdateDisplay()

                            ' RANGEAUTO keeps character 22 for the range check near the end of
                            ' this block.
                            RANGEAUTO = Mid(stat_str, 22, 1)

                            ' When character 6 is not "0", character 7 picks the tolerance
                            ' display: 0 hides LONG_LAB, 1 shows PASS.bmp and 2 shows NG.bmp. Any
                            ' other value leaves LONG_LAB as it is.
                            If TOL_Rad.Checked = True Then  '-->in TOL mode Match the Poin Position First
                                tol_stat_str = Mid(stat_str, 6, 1)
                                If tol_stat_str <> "0" Then
                                    Level = Val(Mid(stat_str, 7, 1))
                                    Select Case Level
                                        Case 0
                                            LONG_LAB.Visible = False
                                        Case 1
                                            LONG_LAB.Text = ""
                                            LONG_LAB.Image = System.Drawing.Image.FromFile(AppPath & "PASS.bmp")
                                            LONG_LAB.Visible = True

                                        Case 2
                                            LONG_LAB.Text = ""
                                            LONG_LAB.Image = System.Drawing.Image.FromFile(AppPath & "NG.bmp")
                                            LONG_LAB.Visible = True

                                    End Select


                                    ' tol1_stat holds the previous result. With AUTORUN_B set,
                                    ' BN_Manual_Click therefore runs once when the result goes
                                    ' from 0 to nonzero, and not again while it stays nonzero.
                                    tol1_stat = tol_stat
                                    tol_stat = Val(Mid(stat_str, 7, 1)) ' D9 Value

                                    If AUTORUN_B = True Then
                                        If tol1_stat = 0 And tol_stat <> 0 Then

                                            Call BN_Manual_Click(Nothing, Nothing)

                                        End If

                                    End If

                                Else
                                    ' A "0" at character 6 means the device has tolerance off, and
                                    ' the radio follows it unless bo_tol is set. A set TOL_CLICKB
                                    ' absorbs one such reply and is then cleared, so the radio is
                                    ' unchecked only by the next status that still shows "0".
                                    If bo_tol = True Then '-->bo means Both is checked, both be checked REL will checked over LIM

                                    Else
                                        If TOL_CLICKB = False Then
                                            TOL_Rad.Checked = False
                                        Else
                                            TOL_CLICKB = False
                                        End If

                                    End If

                                End If

                            Else
                                ' With tolerance off on the form, both result labels are hidden
                                ' unless limit mode still uses them.
                                If LIM_Rad.Checked = False Then
                                    UPNG_LAB.Visible = False
                                    LONG_LAB.Visible = False
                                End If

                            End If

                            ' Relative mode alone shows no pass or limit result, so both labels
                            ' are hidden.
                            If REL_Rad.Checked = True And LIM_Rad.Checked = False And TOL_Rad.Checked = False Then
                                LONG_LAB.Visible = False
                                UPNG_LAB.Visible = False

                            End If

                            ' A "0" at character 3 means the device is not in relative mode. The
                            ' REL radio is then unchecked under the same bo_rel and REL_CLICKB
                            ' rule used for tolerance.
                            If REL_Rad.Checked = True Then
                                suf_var = Mid(stat_str, 3, 1)  '1-absolute 0-deviation
                                If suf_var = "0" Then
                                    If bo_rel = True Then '-->bo means Both is checked, both be checked REL will checked over LIM

                                    Else
                                        If REL_CLICKB = False Then
                                            REL_Rad.Checked = False
                                        Else
                                            REL_CLICKB = False
                                        End If
                                    End If
                                End If
                            End If



                            ' When character 4 is not "0", character 5 picks the limit display.
                            ' Values 0 and 1 hide both labels, 2 shows TOOLOW.bmp on LONG_LAB, and
                            ' 3 shows TOOHI.bmp on UPNG_LAB.
                            If LIM_Rad.Checked = True Then
                                lim_str = Mid(stat_str, 4, 1)
                                If lim_str <> "0" Then
                                    Level1 = Val(Mid(stat_str, 5, 1))
                                    Select Case Level1
                                        Case 0
                                            UPNG_LAB.Visible = False
                                            LONG_LAB.Visible = False
                                        Case 1
                                            LONG_LAB.Visible = False
                                            UPNG_LAB.Visible = False
                                        Case 2
                                            LONG_LAB.Text = ""
                                            LONG_LAB.Image = System.Drawing.Image.FromFile(AppPath & "TOOLOW.bmp")
                                            LONG_LAB.Visible = True
                                            UPNG_LAB.Visible = False

                                        Case 3
                                            UPNG_LAB.Text = ""
                                            UPNG_LAB.Image = System.Drawing.Image.FromFile(AppPath & "TOOHI.bmp")
                                            UPNG_LAB.Visible = True
                                            LONG_LAB.Visible = False
                                    End Select

                                    ' With AUTORUN_B set, BN_Manual_Click runs when the limit
                                    ' result leaves 0 for a nonzero value or moves among 1, 2 and
                                    ' 3, for example 1 to 3 or 2 to 1. A repeat such as 2 to 2, or
                                    ' any change back to 0, does not trigger it.
                                    lim1_stat = lim_stat
                                    lim_stat = Val(Mid(stat_str, 5, 1))
                                    If AUTORUN_B = True Then
                                        If (lim1_stat = 0 And lim_stat <> 0) _
                                        Or (lim1_stat = 1 And (lim_stat = 2 Or lim_stat = 3)) _
                                        Or (lim1_stat = 2 And (lim_stat = 1 Or lim_stat = 3)) _
                                        Or (lim1_stat = 3 And (lim_stat = 2 Or lim_stat = 1)) Then

                                            Call BN_Manual_Click(Nothing, Nothing)

                                        End If

                                    End If

                                Else
                                    ' With limits reported off, LIM_Rad is unchecked unless bo_lim
                                    ' is set, and LIM_CLICKB absorbs one reply as it does for
                                    ' tolerance.
                                    If bo_lim = True Then '-->bo means Both is checked, both be checked REL will checked over LIM

                                    Else
                                        If LIM_CLICKB = False Then
                                            LIM_Rad.Checked = False
                                        Else
                                            LIM_CLICKB = False
                                        End If
                                    End If

                                End If

                            Else
                                ' Without limit mode, both labels are hidden unless tolerance mode
                                ' still uses them.
                                If TOL_Rad.Checked = False Then
                                    UPNG_LAB.Visible = False
                                    LONG_LAB.Visible = False
                                End If

                            End If

                            ' When neither limit nor tolerance mode is checked and character 22 is
                            ' "1", CB_Range1 goes back to index 0. This is skipped while
                            ' range_clickb is set, which is cleared after one reply, or while
                            ' RANGE1_FOCUS is set.
                            If LIM_Rad.Checked = False And TOL_Rad.Checked = False Then

                                If RANGEAUTO = "1" Then

                                    If CB_Range1.SelectedIndex <> 0 Then
                                        If range_clickb = False And RANGE1_FOCUS = False Then
                                            CB_Range1.SelectedIndex = 0
                                        Else
                                            range_clickb = False
                                        End If

                                    End If
                                End If

                            End If

                            ' Clearing stat_b marks the status as received, and offlink restarts
                            ' the empty-timeout count.
                            stat_b = False
                            offlink = 2

                        End If

                        ' The setup piece loses its leading LF and keeps 33 characters. The next
                        ' state is 5, but a pending lower limit changes it to 31 and a pending
                        ' upper limit to 30. Because 30 is assigned last it wins, and state 30
                        ' then passes to 31 if limsetlo_b is still set.
                        If Len(STAT_FETC_CONF(2)) = 34 Then
                            STAT_FETC_CONF(2) = Mid(STAT_FETC_CONF(2), 2, 34)
                            If InStr(STAT_FETC_CONF(2), vbLf) = 0 Then

                                conf1_str = STAT_FETC_CONF(2)
                                chief_state = 5
                                If limsetlo_b Then
                                    chief_state = 31
                                End If
                                If limsetup_b Then
                                    chief_state = 30
                                End If

                                conf1_b = False
                                offlink = 2
                            End If
                        End If

                    End If


                ' State 5 parses the same 77-character reply as state 3 and then returns to 3, so
                ' the two states alternate. Here TOL_CLICKB, REL_CLICKB, LIM_CLICKB and
                ' range_clickb are tested but not cleared; only state 3 clears them.
                Case 5   'si or tol

                    If Len(inputdata) = 77 Then
                        STAT_FETC_CONF = inputdata.Split(vbCr)

                        If Len(STAT_FETC_CONF(1)) = 16 Then   '15 is for fetc1
                            STAT_FETC_CONF(1) = Mid(STAT_FETC_CONF(1), 2, 16)
                            If InStr(STAT_FETC_CONF(1), vbLf) = 0 Then

                                fetc1_str = STAT_FETC_CONF(1)
                                fetc1_b = False
                                offlink = 2
                            End If
                        End If

                        ' The field positions and label rules match state 3.
                        If InStr(STAT_FETC_CONF(0), vbLf) = 0 And Len(STAT_FETC_CONF(0)) = 23 Then  '23 is for stat 'TRIGGER mode
                            stat_str = STAT_FETC_CONF(0)
                            PosiCode = Val(Mid(stat_str, 17, 1)) + 1

                            LowBStr = Mid(stat_str, 20, 1)

                            If LowBStr = "1" Then
                                BAT.Image = System.Drawing.Image.FromFile(AppPath & "BAT.BMP") 'this is note the path
                                '-->on my notebook d:\download2\gpib\  it is always the same as the location of your CHIEF.EXE
                                BAT.Visible = Not BAT.Visible
                            Else
                                BAT.Visible = False

                            End If
                            Call UpdateDisplay()


                            RANGEAUTO = Mid(stat_str, 22, 1)

                            If TOL_Rad.Checked = True Then  '-->in TOL mode Match the Poin Position First
                                tol_stat_str = Mid(stat_str, 6, 1)
                                If tol_stat_str <> "0" Then
                                    Level = Val(Mid(stat_str, 7, 1))
                                    Select Case Level
                                        Case 0
                                            LONG_LAB.Visible = False
                                        Case 1
                                            LONG_LAB.Text = ""
                                            LONG_LAB.Image = System.Drawing.Image.FromFile(AppPath & "PASS.bmp")
                                            LONG_LAB.Visible = True

                                        Case 2
                                            LONG_LAB.Text = ""
                                            LONG_LAB.Image = System.Drawing.Image.FromFile(AppPath & "NG.bmp")
                                            LONG_LAB.Visible = True

                                    End Select

                                    tol1_stat = tol_stat
                                    ' The tolerance transition rule for BN_Manual_Click is the
                                    ' same as in state 3, and it shares tol1_stat and tol_stat
                                    ' with that state.
                                    tol_stat = Val(Mid(stat_str, 7, 1)) ' D9 Value

                                    If AUTORUN_B = True Then
                                        If tol1_stat = 0 And tol_stat <> 0 Then


                                            Call BN_Manual_Click(Nothing, Nothing)

                                        End If

                                    End If

                                Else
                                    If bo_tol = True Then '-->bo means Both is checked, both be checked REL will checked over LIM

                                    Else
                                        If TOL_CLICKB = False Then
                                            TOL_Rad.Checked = False
                                        End If

                                    End If

                                End If

                            Else
                                If LIM_Rad.Checked = False Then
                                    UPNG_LAB.Visible = False
                                    LONG_LAB.Visible = False
                                End If

                            End If

                            If REL_Rad.Checked = True And LIM_Rad.Checked = False And TOL_Rad.Checked = False Then
                                LONG_LAB.Visible = False
                                UPNG_LAB.Visible = False

                            End If

                            If REL_Rad.Checked = True Then
                                suf_var = Mid(stat_str, 3, 1)  '1-absolute 0-deviation
                                If suf_var = "0" Then
                                    If bo_rel = True Then '-->bo means Both is checked, both be checked REL will checked over LIM

                                    Else
                                        If REL_CLICKB = False Then
                                            REL_Rad.Checked = False
                                        End If
                                    End If
                                End If
                            End If



                            If LIM_Rad.Checked = True Then
                                lim_str = Mid(stat_str, 4, 1)
                                If lim_str <> "0" Then
                                    Level1 = Val(Mid(stat_str, 5, 1))
                                    Select Case Level1
                                        Case 0
                                            UPNG_LAB.Visible = False
                                            LONG_LAB.Visible = False
                                        Case 1
                                            LONG_LAB.Visible = False
                                            UPNG_LAB.Visible = False
                                        Case 2
                                            LONG_LAB.Text = ""
                                            LONG_LAB.Image = System.Drawing.Image.FromFile(AppPath & "TOOLOW.bmp")
                                            LONG_LAB.Visible = True
                                            UPNG_LAB.Visible = False

                                        Case 3
                                            UPNG_LAB.Text = ""
                                            UPNG_LAB.Image = System.Drawing.Image.FromFile(AppPath & "TOOHI.bmp")

                                            UPNG_LAB.Visible = True
                                            LONG_LAB.Visible = False
                                    End Select

                                    lim1_stat = lim_stat
                                    ' The limit transition rule also shares lim1_stat and lim_stat
                                    ' with state 3, so a change seen across the two states still
                                    ' counts.
                                    lim_stat = Val(Mid(stat_str, 5, 1))
                                    If AUTORUN_B = True Then
                                        If (lim1_stat = 0 And lim_stat <> 0) _
                                        Or (lim1_stat = 1 And (lim_stat = 2 Or lim_stat = 3)) _
                                        Or (lim1_stat = 2 And (lim_stat = 1 Or lim_stat = 3)) _
                                        Or (lim1_stat = 3 And (lim_stat = 2 Or lim_stat = 1)) Then


                                            Call BN_Manual_Click(Nothing, Nothing)
                                        End If
                                    End If

                                Else
                                    If bo_lim = True Then '-->bo means Both is checked, both be checked REL will checked over LIM

                                    Else
                                        If LIM_CLICKB = False Then
                                            LIM_Rad.Checked = False
                                        End If
                                    End If

                                End If

                            Else
                                If TOL_Rad.Checked = False Then
                                    UPNG_LAB.Visible = False
                                    LONG_LAB.Visible = False
                                End If

                            End If

                            If LIM_Rad.Checked = False And TOL_Rad.Checked = False Then

                                If RANGEAUTO = "1" Then

                                    If CB_Range1.SelectedIndex <> 0 Then
                                        If range_clickb = False And RANGE1_FOCUS = False Then
                                            CB_Range1.SelectedIndex = 0
                                        End If

                                    End If
                                End If

                            End If

                            stat_b = False
                            offlink = 2

                        End If

                        ' Setup handling matches state 3, except that the default next state is 3.
                        If Len(STAT_FETC_CONF(2)) = 34 Then
                            STAT_FETC_CONF(2) = Mid(STAT_FETC_CONF(2), 2, 34)
                            If InStr(STAT_FETC_CONF(2), vbLf) = 0 Then

                                conf1_str = STAT_FETC_CONF(2)

                                chief_state = 3
                                If limsetlo_b Then
                                    chief_state = 31
                                End If
                                If limsetup_b Then
                                    chief_state = 30
                                End If

                                conf1_b = False
                                offlink = 2
                            End If
                        End If

                    End If

                ' A 15-character value plus a two-character terminator must arrive as exactly 17
                ' characters. The value is cut to 15 characters, and parsing returns to state 3.
                Case 20   'di

                    If Len(inputdata) = 17 Then ' just arbitary number is OK to exceed
                        inputdata = Mid(inputdata, 1, 15)

                        If InStr(inputdata, vbLf) = 0 Then

                            chief_state = 3


                            FUNC_T = inputdata
                            rel_str = FUNC_T

                            ' Format1 and Multiplier1 come from CheckFormat and CheckMultiplier on
                            ' exp and model. States 30 and 31 also read Format1 to place the
                            ' decimal point.
                            Format1 = CheckFormat(exp, model)
                            Multiplier1 = CheckMultiplier(exp, model)

                            ' Val reads the leading number of the reply, and dividing by
                            ' Exponent(Multiplier1) rescales it to the unit shown with Multiplier1
                            ' and Unit1.
                            Rel_Var = Val(rel_str)
                            Rel_Var = Rel_Var / Exponent(Multiplier1)

                            ' REL_LAB shows the value only when neither tolerance nor limit mode
                            ' uses the label. rel_str_base keeps the text in either case.
                            If TOL_Rad.Checked = False And LIM_Rad.Checked = False Then
                                REL_LAB.Text = Format(Rel_Var, Format1) & " " & Multiplier1 & Unit1

                            End If

                            rel_str_base = Format(Rel_Var, Format1) & " " & Multiplier1 & Unit1

                            FUNC_B = False
                            offlink = 2

                        End If
                    End If

                Case 22    'di

                    If Len(inputdata) = 17 Then ' just arbitary number is OK to exceed
                        inputdata = Mid(inputdata, 1, 15)

                        If InStr(inputdata, vbLf) = 0 Then

                            ' A tolerance value unchecks REL and sets LOCKRANGE_B. Unlike state
                            ' 20, this state always writes REL_LAB, and tol_str_base keeps the
                            ' same text.
                            If REL_Rad.Checked = True Then
                                REL_Rad.Checked = False

                            End If
                            chief_state = 3
                            LOCKRANGE_B = True

                            FUNC_T = inputdata
                            tol_str = FUNC_T

                            Format1 = CheckFormat(exp, model)
                            Multiplier1 = CheckMultiplier(exp, model)

                            Tol_Var = Val(tol_str)
                            Tol_Var = Tol_Var / Exponent(Multiplier1)

                            REL_LAB.Text = Format(Tol_Var, Format1) & " " & Multiplier1 & Unit1

                            tol_str_base = Format(Tol_Var, Format1) & " " & Multiplier1 & Unit1


                            FUNC_B = False
                            offlink = 2

                        End If

                    End If

                Case 25   'di

                    ' The limit-mode reply is two characters plus CR LF. LIM_MODE's index is the
                    ' number minus one, so "02" selects index 1, while "00" gives -1, which clears
                    ' the ComboBox selection.
                    If Len(inputdata) = 4 Then ' just arbitary number is OK to exceed
                        inputdata = Mid(inputdata, 1, 2)

                        If InStr(inputdata, vbLf) = 0 Then

                            If REL_Rad.Checked = True Then
                                REL_Rad.Checked = False

                            End If

                            LOCKRANGE_B = True

                            chief_state = 3

                            LIMMODE = inputdata
                            LIM_MODE.SelectedIndex = Val(LIMMODE) - 1
                            LIMMODE_B = False
                            offlink = 2
                        End If
                    End If

                Case 30   'di

                    ' The upper limit is five digits plus CR LF, with no decimal point. The digits
                    ' are divided by ten to the power of the decimal places in Format1, so "12345"
                    ' under "#00.00" shows 123.45. A Format1 outside the list leaves REL_LAB
                    ' unchanged, and LIMUP_LAB keeps the raw digits.
                    If Len(inputdata) = 7 Then
                        inputdata = Mid(inputdata, 1, 5)
                        If InStr(inputdata, vbLf) = 0 Then




                            ' LIMSET_UP is enabled again, and clearing limsetup_b stops state 3's
                            ' setup step from routing here.
                            If Not LIMSET_UP.Enabled Then


                                LIMSET_UP.Enabled = True

                            End If

                            limsetup_b = False

                            chief_state = 3
                            If limsetlo_b Then
                                chief_state = 31
                            End If


                            LIMUP_t = inputdata

                            Select Case Format1

                                Case "#0000."
                                    REL_LAB.Text = Format(Val(LIMUP_t), Format1) & " " & Multiplier1 & Unit1
                                Case "#000.0"
                                    REL_LAB.Text = Format(Val(LIMUP_t) / 10, Format1) & " " & Multiplier1 & Unit1
                                Case "#00.00"
                                    REL_LAB.Text = Format(Val(LIMUP_t) / 100, Format1) & " " & Multiplier1 & Unit1
                                Case "#0.000"
                                    REL_LAB.Text = Format(Val(LIMUP_t) / 1000, Format1) & " " & Multiplier1 & Unit1
                                Case "#.0000"
                                    REL_LAB.Text = Format(Val(LIMUP_t) / 10000, Format1) & " " & Multiplier1 & Unit1
                                Case ".00000"
                                    REL_LAB.Text = Format(Val(LIMUP_t) / 100000, Format1) & " " & Multiplier1 & Unit1
                            End Select

                            LIMUP_LAB.Text = LIMUP_t


                            REL_LAB.Visible = True
                            LIMUP_B = False

                            offlink = 2

                        End If
                    End If


                Case 31   'di

                    ' The lower limit is read like the upper one but written to TOL_LAB, and it
                    ' always returns to state 3. Clearing limsetlo_b ends the detour, and
                    ' limopen_b is cleared as well.
                    If Len(inputdata) = 7 Then
                        inputdata = Mid(inputdata, 1, 5)
                        If InStr(inputdata, vbLf) = 0 Then

                            limsetlo_b = False
                            If Not LIMSET_LO.Enabled Then


                                LIMSET_LO.Enabled = True

                            End If
                            chief_state = 3

                            LIMLO_t = inputdata


                            Select Case Format1

                                Case "#0000."
                                    TOL_LAB.Text = Format(Val(LIMLO_t), Format1) & " " & Multiplier1 & Unit1
                                Case "#000.0"
                                    TOL_LAB.Text = Format(Val(LIMLO_t) / 10, Format1) & " " & Multiplier1 & Unit1
                                Case "#00.00"
                                    TOL_LAB.Text = Format(Val(LIMLO_t) / 100, Format1) & " " & Multiplier1 & Unit1
                                Case "#0.000"
                                    TOL_LAB.Text = Format(Val(LIMLO_t) / 1000, Format1) & " " & Multiplier1 & Unit1
                                Case "#.0000"
                                    TOL_LAB.Text = Format(Val(LIMLO_t) / 10000, Format1) & " " & Multiplier1 & Unit1
                                Case ".00000"
                                    TOL_LAB.Text = Format(Val(LIMLO_t) / 100000, Format1) & " " & Multiplier1 & Unit1
                            End Select
                            LIMLO_LAB.Text = LIMLO_t

                            TOL_LAB.Visible = True

                            limopen_b = False
                            LIMLO_B = False

                            offlink = 2

                        End If
                    End If


            End Select

        Else

            ' vblf_runtime restarts, so the next call parses again.
            vblf_runtime = 0
            ' Nothing was received. With the port open, each such timeout lowers offlink, which
            ' every accepted reply sets back to 2. Three empty timeouts in a row (2, 1, 0, -1)
            ' drop every stored reply, return to state 0 and set Connected to 2.
            If inputdata = "" Then
                If AxMSComm1.PortOpen Then
                    offlink = offlink - 1
                    If offlink < 0 Then


                        chief_state = 0
                        idn_b = False
                        idn_str = ""

                        mod_b = False
                        mod_str = ""

                        stat_b = False
                        stat_str = ""

                        fetc1_b = False
                        fetc1_str = ""

                        conf1_b = False
                        conf1_str = ""


                        Connected = 2
                        offlink = 2

                    End If

                    ' The flag for the state still being waited on is cleared in every case. After
                    ' a reset that flag is mod_b, for state 0.
                    Select Case chief_state

                        Case 0 : mod_b = False
                        Case 1 : idn_b = False
                        Case 2 : stat_b = False
                        Case 3 : stat_b = False
                        Case 4 : fetc1_b = False
                        Case 5 : conf1_b = False
                        Case 20 : FUNC_B = False
                        Case 22 : FUNC_B = False
                        Case 25 : LIMMODE_B = False
                        Case 30 : LIMUP_B = False
                        Case 31 : LIMLO_B = False
                    End Select

                Else
                    ' With the port closed, everything is reset at once and Connected becomes 3.
                    chief_state = 0
                    idn_b = False
                    idn_str = ""

                    mod_b = False
                    mod_str = ""

                    stat_b = False
                    stat_str = ""

                    fetc1_b = False
                    fetc1_str = ""

                    conf1_b = False
                    conf1_str = ""

                    offlink = 2
                    Connected = 3

                End If

                ' delay_t is 900 after a timeout, against 960 after a rotary flush.
                delay_t = 900
            Else

                ' Data arrived but never matched the expected shape. It is discarded and
                ' chief_state is kept, so the same reply is expected again. The flag for that
                ' state is cleared, but offlink is not lowered.
                delay_t = 900
                inputdata = ""


                Select Case chief_state

                    Case 0 : mod_b = False
                    Case 1 : idn_b = False
                    Case 2 : stat_b = False
                    Case 3 : stat_b = False
                    Case 4 : fetc1_b = False
                    Case 5 : conf1_b = False
                    Case 20 : FUNC_B = False
                    Case 22 : FUNC_B = False
                    Case 25 : LIMMODE_B = False
                    Case 30 : LIMUP_B = False
                    Case 31 : LIMLO_B = False

                End Select
            End If
        End If
    End Sub


End Class
