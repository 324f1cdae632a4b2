' Event handlers switch the meter between tolerance, limit and relative modes and keep the
' on-screen indicators and the instrument in step. The three mode handlers follow the same order.
' A call is swallowed while ONCLS is set. If data is present, the user is offered a save and the
' data is cleared. The panel and bitmaps are then set for the new state. When a mode turns on, the
' flag for the current chief_state step is reset, chief_state jumps to that mode's step, the
' cached response strings are emptied and a CALC:FUNC command goes out over AxMSComm1. Every
' programmatic change to a box's Checked raises its handler again, which ONCLS or the unchecked
' path absorbs.
Imports System.IO.File
Imports System.io
Imports Microsoft.VisualBasic
Imports System.collections

Partial Public Class Form1
   Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Runs for both checking and unchecking. The first If block sets only the panel, and the
    ''' second sets the instrument and sequence state.
    ''' </summary>
    Private Sub TOL_Rad_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TOL_Rad.CheckedChanged
        ' An error, such as a bitmap missing from AppPath in Image.FromFile, is skipped and the
        ' handler carries on with the next statement.
        On Error Resume Next
        ' TOL_CLICKB is set on every call, including calls that return at once because ONCLS is
        ' set.
        TOL_CLICKB = True
        ' ONCLS is set just before code flips Checked. The event that flip raises lands here,
        ' returns and clears the flag, so the revert neither prompts again nor reruns the mode
        ' logic.
        If ONCLS = True Then
            ONCLS = False
            Exit Sub
        End If

        ' datacls False means recorded data is present, and changing mode deletes it, so the user
        ' is asked first.
        If datacls = False Then
            Dim answer As Integer
            ' bo_tol is True only for as long as the message box is open.
            bo_tol = True
            answer = MsgBox("Do you want to save data before clearing data?", MsgBoxStyle.YesNoCancel, "Clear Data?")
            bo_tol = False
            ' Yes and No both go on to delete the data. Only Cancel keeps it and undoes the click.
            If answer <> MsgBoxResult.Cancel Then
                If AUTORUN_B = True Then
                    ' Automatic recording is stopped before its data is deleted.
                    Call BN_Stop_Click(sender, e)
                End If
                ' bo_tol stays set while the file dialog is open, so the status polls it lets run
                ' do not uncheck the box. A save that is cancelled or fails acts as Cancel.
                If answer = MsgBoxResult.Yes Then
                    bo_tol = True
                    Call MU_Save_Click(sender, e)
                    bo_tol = False
                    If Not datasaved Then ONCLS = True : TOL_Rad.Checked = Not TOL_Rad.Checked : Exit Sub
                End If
                Call DEL_DATA()
            Else
                ' For example, a user checks the box and picks Cancel: Checked goes back to False,
                ' the raised event is swallowed by the ONCLS test, and the mode stays off.
                ONCLS = True
                TOL_Rad.Checked = Not TOL_Rad.Checked
                Exit Sub
            End If
        End If

        ' The panel is laid out for the new state here, with no instrument traffic.
        If TOL_Rad.Checked = True Then
            LONG_LAB.Visible = False
            UPNG_LAB.Visible = False
            FUNC_B = False
            delay_b = False
            posi = True
            LB_unit1.Text = "" : LB_Value1.Text = ""
            TOL_FORM.Enabled = True
            limhi.Visible = True
            ' AppPath is joined by plain concatenation, so it needs a trailing path separator for
            ' the bitmap to be found.
            limhi.Image = System.Drawing.Image.FromFile(AppPath + "BASE.BMP")
            limlo.Visible = True
            limlo.Image = System.Drawing.Image.FromFile(AppPath + "TOL.BMP")
            REL_LAB.Visible = True
            TOL_LAB.Visible = True
            TOL_S.Visible = True
        Else
            posi = False
            ' When the port is open, the tolerance off command is sent twice.
            If AxMSComm1.PortOpen Then Call SetInput("CALC:TOL:STAT OFF", "") 'SEND COMMEND TO INSTRUMENT
            If AxMSComm1.PortOpen Then Call SetInput("CALC:TOL:STAT OFF", "") 'SEND COMMEND TO INSTRUMENT

            ' If relative mode is still on, its offset bitmap and saved base text take over the
            ' upper indicator; otherwise all tolerance and relative text is blanked.
            If REL_Rad.Checked = False Then
                tol_str = ""
                rel_str = ""
                REL_LAB.Text = "" : TOL_LAB.Text = ""
                REL_LAB.Visible = False
                TOL_LAB.Visible = False
                limhi.Visible = False
            Else
                REL_LAB.Text = rel_str_base
                limhi.Image = System.Drawing.Image.FromFile(AppPath + "OFFSET.BMP")
            End If
            TOL_FORM.Enabled = False
            TOL_S.Visible = False
            limlo.Visible = False
        End If

        If TOL_Rad.Checked = True Then
            ' Turning tolerance on needs Xon_Xoff at 0 and a connection; otherwise the Else branch
            ' unchecks the box.
            If Xon_Xoff = 0 And Connected = 1 Then
                ' For steps 0 to 5 the flag matching that step is reset before chief_state is
                ' reassigned. Any other step leaves every flag as it is.
                Select Case chief_state
                    Case 0 To 5
                        Select Case chief_state
                            Case 0 : mod_b = False
                            Case 1 : idn_b = False
                            Case 2 : stat_b = False
                            Case 3 : stat_b = False
                            Case 4 : fetc1_b = False
                            Case 5 : conf1_b = False
                        End Select
                End Select

                If Connected = 1 Then
                    ' The sequence continues from step 22.
                    chief_state = 22
                Else
                    chief_state = 3
                End If

                ' The cached response strings are emptied so no value from the previous mode is
                ' shown.
                stat_str = ""
                conf1_str = ""
                conf2_str = ""
                fetc1_str = ""
                fetc2_str = ""
                rel_str = ""
                tol_str = ""
                ' Unchecking LIM_Rad raises its handler if it was checked, which turns limit mode
                ' off on the instrument.
                LIM_Rad.Checked = False

                LONG_LAB.Visible = False
                UPNG_LAB.Visible = False
                FUNC_B = False
                delay_b = False
                vblf_runtime = 0
                If AxMSComm1.PortOpen Then Call SetInput("CALC:FUNC TOL", "") 'SEND COMMEND TO INSTRUMENT
                ' The list is rebuilt on every switch, and index 1 makes "5%" the default choice.
                TOL_RANGE.Items.Clear()
                TOL_RANGE.Items.Add("1%")
                TOL_RANGE.Items.Add("5%")
                TOL_RANGE.Items.Add("10%")
                TOL_RANGE.Items.Add("20%")
                TOL_RANGE.SelectedIndex = 1

                posi = True
                LB_unit1.Text = "" : LB_Value1.Text = "" : REL_LAB.Text = "" : TOL_LAB.Text = ""
                limhi.Visible = True
                limhi.Image = System.Drawing.Image.FromFile(AppPath + "BASE.BMP")
                limlo.Visible = True
                limlo.Image = System.Drawing.Image.FromFile(AppPath + "TOL.BMP")
                REL_LAB.Visible = True
                TOL_LAB.Visible = True
            Else
                ' Tolerance is refused here because the instrument is not connected or Xon_Xoff is
                ' nonzero.
                tol_str = "" : rel_str = ""
                ' Setting False raises this handler again, which takes the unchecking path below.
                TOL_Rad.Checked = False
                ' While Xon_Xoff is nonzero that pass re-checks the box, so it is unchecked again
                ' with ONCLS set.
                If TOL_Rad.Checked Then ONCLS = True : TOL_Rad.Checked = False
                limlo.Visible = False
                limhi.Visible = False

                REL_LAB.Visible = False
                TOL_LAB.Visible = False
            End If
        Else
            ' While Xon_Xoff is nonzero, turning tolerance off is refused and the box is
            ' re-checked with its indicators; ONCLS keeps the re-check from running this handler.
            If Xon_Xoff = 0 Then
                ' The box is already unchecked here, and assigning the same value raises no
                ' CheckedChanged.
                TOL_Rad.Checked = False
                TOL_LAB.Visible = False
            Else
                limhi.Visible = True
                limhi.Image = System.Drawing.Image.FromFile(AppPath + "BASE.BMP")
                limlo.Visible = True
                limlo.Image = System.Drawing.Image.FromFile(AppPath + "TOL.BMP")
                ONCLS = True
                TOL_Rad.Checked = True
                REL_LAB.Visible = True
                TOL_LAB.Visible = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Uses the same skip, prompt and revert steps as the tolerance handler. Limit mode also clears
    ''' tolerance and relative modes on the instrument side.
    ''' </summary>
    Private Sub LIM_Rad_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LIM_Rad.CheckedChanged
        ' LIM_CLICKB is set on every call, before the ONCLS test.
        LIM_CLICKB = True
        On Error Resume Next
        If ONCLS = True Then
            ONCLS = False
            Exit Sub
        End If


        ' Makes the same save-and-clear offer as in tolerance mode, with bo_lim marking the open
        ' prompt and dialog.
        If datacls = False Then
            Dim answer2 As Integer
            bo_lim = True
            answer2 = MsgBox("Do you want to save data before clearing data?", MsgBoxStyle.YesNoCancel, "Clear Data?")
            bo_lim = False
            If answer2 <> MsgBoxResult.Cancel Then
                If AUTORUN_B = True Then
                    Call BN_Stop_Click(sender, e)
                End If
                If answer2 = MsgBoxResult.Yes Then
                    bo_lim = True
                    Call MU_Save_Click(sender, e)
                    bo_lim = False
                    ' A save that is cancelled or fails reverts the box, just as Cancel does.
                    If Not datasaved Then ONCLS = True : LIM_Rad.Checked = Not LIM_Rad.Checked : Exit Sub
                End If
                Call DEL_DATA()
            Else
                ONCLS = True
                LIM_Rad.Checked = Not LIM_Rad.Checked
                Exit Sub
            End If
        End If


        If LIM_Rad.Checked = True Then
            LONG_LAB.Visible = False
            UPNG_LAB.Visible = False
            LB_unit1.Text = "" : LB_Value1.Text = ""
            LIMUP_LAB.Text = "" : LIMLO_LAB.Text = ""
            limhi.Visible = True
            limhi.Image = System.Drawing.Image.FromFile(AppPath + "LIMHI.BMP")
            limlo.Visible = True
            limlo.Image = System.Drawing.Image.FromFile(AppPath + "LIMLO.BMP")
            LIM_FORM2.Enabled = True
            REL_LAB.Visible = True
            TOL_LAB.Visible = True
            LIM_S.Visible = True
        Else
            ' When the port is open, the limit off command is sent twice.
            If AxMSComm1.PortOpen Then Call SetInput("CALC:LIM:STAT OFF", "") 'SEND COMMEND TO INSTRUMENT
            If AxMSComm1.PortOpen Then Call SetInput("CALC:LIM:STAT OFF", "") 'SEND COMMEND TO INSTRUMENT

            ' With relative still on, the offset bitmap and base text stay on the upper indicator.
            If REL_Rad.Checked = False Then
                tol_str = ""
                rel_str = ""
                REL_LAB.Text = "" : TOL_LAB.Text = ""
                REL_LAB.Visible = False : TOL_LAB.Visible = False
                limhi.Visible = False
            Else
                REL_LAB.Text = rel_str_base
                limhi.Image = System.Drawing.Image.FromFile(AppPath + "OFFSET.BMP")
            End If
            LIMUP_LAB.Text = "" : LIMLO_LAB.Text = ""
            LIM_FORM2.Enabled = False
            LIM_S.Visible = False
            TOL_LAB.Visible = False
            limlo.Visible = False
        End If

        If LIM_Rad.Checked = True Then
            If Xon_Xoff = 0 And Connected = 1 Then
                ' Here CALC:FUNC LIM is sent before chief_state moves. The tolerance handler moves
                ' chief_state first.
                If AxMSComm1.PortOpen Then Call SetInput("CALC:FUNC LIM", "") 'SEND COMMEND TO INSTRUMENT

                Select Case chief_state
                    Case 0 To 5
                        Select Case chief_state
                            Case 0 : mod_b = False
                            Case 1 : idn_b = False
                            Case 2 : stat_b = False
                            Case 3 : stat_b = False
                            Case 4 : fetc1_b = False
                            Case 5 : conf1_b = False
                        End Select
                End Select
                ' Relative and limit modes do not run together, and unchecking REL_Rad raises its
                ' handler, which sends the NULL off command.
                If REL_Rad.Checked = True Then
                    REL_Rad.Checked = False
                End If

                ' Tolerance is unchecked too. If it was on, its handler runs and sends the
                ' tolerance off command.
                TOL_Rad.Checked = False
                stat_str = ""
                conf1_str = ""
                conf2_str = ""
                fetc1_str = ""
                fetc2_str = ""
                rel_str = ""
                tol_str = ""
                ' LIM_MODE is refilled with "1" to "25" on each switch, and no item is selected
                ' here.
                LIM_MODE.Items.Clear()
                LIM_MODE.Items.Add("1")
                LIM_MODE.Items.Add("2")
                LIM_MODE.Items.Add("3")
                LIM_MODE.Items.Add("4")
                LIM_MODE.Items.Add("5")
                LIM_MODE.Items.Add("6")
                LIM_MODE.Items.Add("7")
                LIM_MODE.Items.Add("8")
                LIM_MODE.Items.Add("9")
                LIM_MODE.Items.Add("10")
                LIM_MODE.Items.Add("11")
                LIM_MODE.Items.Add("12")
                LIM_MODE.Items.Add("13")
                LIM_MODE.Items.Add("14")
                LIM_MODE.Items.Add("15")
                LIM_MODE.Items.Add("16")
                LIM_MODE.Items.Add("17")
                LIM_MODE.Items.Add("18")
                LIM_MODE.Items.Add("19")
                LIM_MODE.Items.Add("20")
                LIM_MODE.Items.Add("21")
                LIM_MODE.Items.Add("22")
                LIM_MODE.Items.Add("23")
                LIM_MODE.Items.Add("24")
                LIM_MODE.Items.Add("25")

                ' The sequence jumps to step 25, with offlink set to 2 and the run time reset.
                chief_state = 25
                offlink = 2
                vblf_runtime = 0


                ' LIMUP_B and LIMLO_B are cleared so the new mode starts with neither flag set.
                limopen_b = True
                FUNC_B = False
                LIMUP_B = False
                LIMLO_B = False

                LONG_LAB.Visible = False
                UPNG_LAB.Visible = False
                posi = True
                LB_unit1.Text = "" : LB_Value1.Text = "" : REL_LAB.Text = "" : TOL_LAB.Text = ""
                LIMUP_LAB.Text = "" : LIMLO_LAB.Text = ""

                limhi.Visible = True
                limhi.Image = System.Drawing.Image.FromFile(AppPath + "LIMHI.BMP")
                limlo.Visible = True
                limlo.Image = System.Drawing.Image.FromFile(AppPath + "LIMLO.BMP")
                LIMUP_LAB.Visible = True : LIMLO_LAB.Visible = True
                LIMSET_UP.Visible = True : LIMSET_LO.Visible = True
                REL_LAB.Visible = True : TOL_LAB.Visible = True : REL_LAB.Visible = True

            Else
                ' Limit mode is refused, and unchecking raises this handler again on the unchecked
                ' path.
                LIM_Rad.Checked = False
                REL_LAB.Visible = False : TOL_LAB.Visible = False
                limlo.Visible = False
                limhi.Visible = False
            End If
        Else
            ' With Xon_Xoff nonzero, only the limit bitmaps and REL_LAB are shown again, and
            ' Checked is left as it is.
            If Xon_Xoff = 0 Then
                LIM_Rad.Checked = False
            Else
                limhi.Visible = True
                limhi.Image = System.Drawing.Image.FromFile(AppPath + "LIMHI.BMP")
                limlo.Visible = True
                limlo.Image = System.Drawing.Image.FromFile(AppPath + "LIMLO.BMP")
                REL_LAB.Visible = True
            End If
        End If


    End Sub

    ''' <summary>
    ''' Relative mode can run alongside tolerance or limit mode; the handler never unchecks those
    ''' boxes.
    ''' </summary>
    Private Sub REL_Rad_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles REL_Rad.CheckedChanged

        REL_CLICKB = True
        On Error Resume Next
        If ONCLS = True Then
            ONCLS = False
            Exit Sub
        End If


        If datacls = False Then
            Dim answer3 As Integer
            bo_rel = True
            answer3 = MsgBox("Do you want to save data before clearing data?", MsgBoxStyle.YesNoCancel, "Clear Data?")
            bo_rel = False
            If answer3 <> MsgBoxResult.Cancel Then
                If AUTORUN_B = True Then
                    Call BN_Stop_Click(sender, e)
                End If
                If answer3 = MsgBoxResult.Yes Then
                    bo_rel = True
                    Call MU_Save_Click(sender, e)
                    bo_rel = False
                    If Not datasaved Then ONCLS = True : REL_Rad.Checked = Not REL_Rad.Checked : Exit Sub
                End If
                Call DEL_DATA()
            Else
                ONCLS = True
                REL_Rad.Checked = Not REL_Rad.Checked
                Exit Sub
            End If
        End If

        ' The OFFSET bitmap goes on the upper indicator only when relative is the sole mode, so a
        ' tolerance or limit bitmap stays put.
        If REL_Rad.Checked = True Then

            limhi.Visible = True
            If TOL_Rad.Checked = False And LIM_Rad.Checked = False Then
                LONG_LAB.Visible = False
                UPNG_LAB.Visible = False
            End If

            REL_S.Visible = True
            If TOL_Rad.Checked = False And LIM_Rad.Checked = False Then
                limhi.Image = System.Drawing.Image.FromFile(AppPath + "OFFSET.BMP")
            End If

            rel_str = ""
            LB_unit1.Text = "" : LB_Value1.Text = ""
            REL_LAB.Visible = True

        Else
            ' When the port is open, the relative off command is sent twice.
            If AxMSComm1.PortOpen Then Call SetInput("CALC:NULL:STAT OFF", "") 'SEND COMMEND TO INSTRUMENT
            If AxMSComm1.PortOpen Then Call SetInput("CALC:NULL:STAT OFF", "") 'SEND COMMEND TO INSTRUMENT

            ' rel_str and rel_str_base are cleared in every branch. REL_LAB and the upper
            ' indicator are hidden only when no other mode is on.
            If TOL_Rad.Checked = True Then

                REL_S.Visible = False
                rel_str = ""
                rel_str_base = ""

            ElseIf LIM_Rad.Checked = True Then

                REL_S.Visible = False
                rel_str = ""
                rel_str_base = ""

            Else
                rel_str = ""
                rel_str_base = ""
                REL_LAB.Text = ""
                limhi.Visible = False
                REL_LAB.Visible = False
                REL_S.Visible = False
            End If
        End If

        If REL_Rad.Checked = True Then
            ' Turning relative on checks only Xon_Xoff, not Connected.
            If Xon_Xoff = 0 Then
                Select Case chief_state
                    Case 0 To 5
                        Select Case chief_state
                            Case 0 : mod_b = False
                            Case 1 : idn_b = False
                            Case 2 : stat_b = False
                            Case 3 : stat_b = False
                            Case 4 : fetc1_b = False
                            Case 5 : conf1_b = False
                        End Select
                End Select
                ' The sequence continues from step 20.
                chief_state = 20
                stat_str = ""
                conf1_str = ""
                conf2_str = ""
                fetc1_str = ""
                fetc2_str = ""
                rel_str = ""
                FUNC_B = False

                posi = True
                delay_b = False
                limhi.Visible = True
                LONG_LAB.Visible = False : UPNG_LAB.Visible = False
                vblf_runtime = 0
                If REL_Rad.Checked = False And TOL_Rad.Checked = False Then
                    limhi.Image = System.Drawing.Image.FromFile(AppPath + "OFFSET.BMP")
                End If
                rel_str = ""
                LB_unit1.Text = "" : LB_Value1.Text = ""
                REL_LAB.Visible = True
                ' CALC:FUNC NULL is sent last, after all local state is reset.
                If AxMSComm1.PortOpen Then Call SetInput("CALC:FUNC NULL", "") 'SEND COMMEND TO INSTRUMENT
            Else
                rel_str = ""
                ' Relative is refused, and unchecking raises this handler again on the unchecked
                ' path.
                REL_Rad.Checked = False
                ' That pass re-checks the box while Xon_Xoff is nonzero, so it is unchecked again
                ' with ONCLS set.
                If REL_Rad.Checked Then ONCLS = True : REL_Rad.Checked = False
                REL_LAB.Visible = False
            End If
        Else
            ' With Xon_Xoff 0 nothing more happens. Otherwise relative is forced back on with the
            ' base bitmap, ONCLS keeping the re-check from running this handler.
            If Xon_Xoff = 0 Then

            Else
                ONCLS = True
                REL_Rad.Checked = True
                limhi.Visible = True
                limhi.Image = System.Drawing.Image.FromFile(AppPath + "BASE.BMP")
                REL_LAB.Visible = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Checking the box starts automatic recording and locks the list, manual, clear and control
    ''' group until the box is unchecked.
    ''' </summary>
    Private Sub auto_record_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles auto_record.CheckedChanged
        If auto_record.Checked = True Then
            AUTORUN_B = True
            automun = True
            AUTORUN_ONE = True
            ListView1.Enabled = False
            BN_Stop.Enabled = True
            BN_Clear.Enabled = False
            BN_Manual.Enabled = False
            GP_Control.Enabled = False
        Else
            ' On stop, the controls are unlocked. Clear is enabled only when data is present
            ' (datacls False).
            StartRecord = False
            ListView1.Enabled = True
            AUTORUN_B = False

            GP_Control.Enabled = True
            BN_Manual.Enabled = True
            BN_Stop.Enabled = False
            If datacls = False Then
                BN_Clear.Enabled = True
            End If

            MU_Save.Enabled = True
            AUTORUN_B = False
        End If
    End Sub
    ''' <summary>
    ''' The comset controls are enabled only while CheckBox1 is checked.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked Then
            comset.Enabled = True
        Else
            comset.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Restores the default port settings by selecting index 2 of BPS_COM and index 0 of dataset.
    ''' </summary>
    Private Sub bn_default_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bn_default.Click
        BPS_COM.SelectedIndex = 2
        dataset.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' RANGE1_FOCUS is True from focus or drop-down until CB_Range1 loses focus.
    ''' </summary>
    Private Sub CB_Range1_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles CB_Range1.GotFocus
        RANGE1_FOCUS = True
    End Sub

    Private Sub CB_Range1_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles CB_Range1.LostFocus
        RANGE1_FOCUS = False
    End Sub

    Private Sub CB_Range1_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles CB_Range1.DropDown
        RANGE1_FOCUS = True
    End Sub

    Private Sub TOL_Rad_ContextMenuChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TOL_Rad.ContextMenuChanged

    End Sub

    Private Sub limhi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles limhi.Click

    End Sub
End Class
