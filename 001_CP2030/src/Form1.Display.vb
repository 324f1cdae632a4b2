' Shows readings from a meter on a serial port in the main form. The load handler sets startup
' flags, list choices and saved settings, and it starts the timers last. OneSecondTimer calls
' CheckBuffer and then acts on the Connected state. When the port is unconnected or has failed, it
' resets the mode controls. Otherwise it decodes the 23-character stat_str and, for a 15-character
' reading, calls VALUE_SUB and then draws the tolerance percentage. VALUE_SUB scales fetc1_str
' into LB_Value1 and LB_unit1, and the shared gtime flag keeps both blank until one reading has
' passed.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' This is a relative name, so File.Exists and Read_Setting look for it in the current
    ''' directory, which is the same folder that AppPath is built from.
    ''' </summary>
    Const SettingFile As String = "Setting.cfg"
#Region " Windows Form-Designer generated code "

#End Region


    ''' <summary>
    ''' Puts the form in a known idle state before either timer can fire. All mode labels are
    ''' hidden, the flags are cleared and comset and GroupBox4 start disabled. The saved port
    ''' settings are applied, and only then are Timer1 and WDtime enabled.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim str As String = "CopyRight Contoso"
        Me.REL_S.Visible = False
        Me.TOL_S.Visible = False
        Me.LIM_S.Visible = False
        ' AppPath ends with a separator, so bitmap names such as RS232N.BMP can be appended to it
        ' directly.
        Me.AppPath = Directory.GetCurrentDirectory() & Path.DirectorySeparatorChar
        Me.ReDo = False
        Me.StartRecord = False
        Me.FUNC_B = False
        Me.datacls = True
        Me.UserMove = False
        Me.DBCScode = False
        ' Concatenating 0.9 to a string uses the current culture, so Europe is True only where the
        ' decimal separator is a comma and the text becomes "0,9".
        Me.Europe = ("0,9" = "" & 0.9)
        Me.AxMSComm1.Handshaking = MSCommLib.HandshakeConstants.comNone
        osInfo = System.Environment.OSVersion
        ' The minimum is seeded with the positive overflow string and the maximum with the
        ' negative one. These are the same values that VALUE_SUB shows as OL and -OL.
        inputmin = "+9.90000000E+37"
        inputmax = "-9.90000000E+37"
        system279 = True
        comset.Enabled = False
        GroupBox4.Enabled = False
        onesqu = False

        ' Clearing first keeps the list at exactly the 25 choices 1 to 25 even if the handler runs
        ' again.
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

        TOL_FORM.Enabled = False
        LIM_FORM2.Enabled = False
        ' With gtime set, VALUE_SUB blanks the first reading, and OneSecondTimer only clears gtime
        ' afterwards.
        gtime = True
        box = False
        GP_Control.Enabled = True

        ' With no settings file, the first port in CB_COM is selected.
        If File.Exists(SettingFile) Then
            Me.Read_Setting(SettingFile)
        Else
            Me.CB_COM.SelectedIndex = 0
        End If
        ' Japan depends only on whether the window caption contains that marker text.
        Japan = InStr(Me.Text, "BRILAVEL") > 0
        Button1.Font = New System.Drawing.Font("Times New Roman", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Button2.Font = New System.Drawing.Font("Times New Roman", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Button3.Font = New System.Drawing.Font("Times New Roman", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        GroupBox1.Text = "Input"

        GroupBox4.Enabled = True
        LB_Value1.Visible = True
        Label2.Visible = True
        max_unit1_LAB.Visible = True
        MIN_unit1_LAB.Visible = True
        range1mouse = 20
        GP_Control.Visible = True
        Timer1.Enabled = True
        WDtime.Enabled = True
    End Sub

    ''' <summary>
    ''' Runs once per tick and needs CheckBuffer to have refreshed stat_str and fetc1_str first.
    ''' statusRead decides whether the tick only blanks the display and leaves, or goes on to parse.
    ''' sec1time is reset only on the parsing path.
    ''' </summary>
    Private Sub OneSecondTimer()
        Dim statusRead As Boolean = False

        ' Any failing statement is skipped rather than stopping the tick, for example an image
        ' file missing under AppPath.
        On Error Resume Next


        CheckBuffer()

        ' Recording buttons come back only when connected and no run is active. Clear is offered
        ' only while data is held, that is, while datacls is False.
        If Connected = 1 And auto_record.Enabled = False And BN_Stop.Enabled = False Then
            BN_Manual.Enabled = True
            auto_record.Enabled = True
            If auto_record.Enabled = True And datacls = False Then
                BN_Clear.Enabled = Not datacls
            End If
        End If

        ' Connected is 1 for connected, 2 for unconnected and 3 for failed. Any other value is
        ' turned into 3.
        Select Case Connected
            Case 1
                Me.LB_COM.Text = "Port                            Connected"
                Me.LB_COM.ForeColor = System.Drawing.Color.Black
                err = False
                rest = False

                RS232.Image = System.Drawing.Image.FromFile(AppPath & "RS232N.BMP")
                RS232.Visible = True
                statusRead = True

            Case 2
                Me.LB_COM.Text = "Port                            Unconnected"
                Me.LB_COM.ForeColor = System.Drawing.Color.Blue
                BAT.Visible = False

                TOL_Rad.Checked = False
                limlo.Visible = False
                limhi.Visible = False
                UPNG_LAB.Visible = False
                LONG_LAB.Visible = False
                REL_Rad.Checked = False
                LIM_Rad.Checked = False
                LIM_S.Visible = False
                GroupBox9.Enabled = False
                GroupBox4.Enabled = False
                GP_Control.Enabled = False
                RS232.Image = System.Drawing.Image.FromFile(AppPath & "RS232N.BMP")
                ' Flipping Visible on every tick makes the port icon blink while the link is down.
                RS232.Visible = Not RS232.Visible
                err = True
                comfailed = True
                ' Reruns the port-selection handler with no sender so the port is set up again on
                ' each unconnected tick.
                CB_COM_SelectedIndexChanged(Nothing, Nothing)


            Case 3
                Me.LB_COM.Text = "Port                            Failed"
                Me.LB_COM.ForeColor = System.Drawing.Color.Red
                limlo.Visible = False
                limhi.Visible = False
                LB_Value1.Text = ""
                LB_unit1.Text = ""
                UPNG_LAB.Visible = False
                LONG_LAB.Visible = False
                TOL_Rad.Checked = False
                REL_Rad.Checked = False
                BAT.Visible = False
                LIM_Rad.Checked = False
                LIM_S.Visible = False
                TOL_S.Visible = False
                GroupBox9.Enabled = False
                GroupBox4.Enabled = False
                GP_Control.Enabled = False
                ' Unlike case 2, this case sets statusRead, so the tick still goes on to decode
                ' whatever stat_str and fetc1_str hold.
                rest = True
                RS232.Image = System.Drawing.Image.FromFile(AppPath & "RS232R.BMP")
                RS232.Visible = Not RS232.Visible
                comfailed = True
                CB_COM_SelectedIndexChanged(Nothing, Nothing)
                err = True
                statusRead = True

            Case Else
                ' statusRead stays False here, so this tick only blanks the display. The next tick
                ' takes the Failed branch.
                Connected = 3

        End Select

        ' Setting gtime here means the first good reading after a status loss is shown blank,
        ' because VALUE_SUB runs before gtime is cleared.
        If statusRead = False Then
            gtime = True
            LB_Value1.Text = ""
            LB_unit1.Text = ""

            If REL_LAB.Visible = True Then
                REL_LAB.Visible = False
                rel_str = ""
                TOL_LAB.Visible = False
                tol_str = ""
            End If

            Exit Sub
        End If

        posi = False
        ' A set box flag consumes exactly one tick without parsing. errordata1 restores the
        ' previous range and reruns the range handler instead.
        If box = True Then
            box = False
        ElseIf errordata1 = True Then
            ' Restores the range code saved in PrePosi and reruns the range handler with
            ' range1mouseb cleared, then drops the error flag so this happens only once.
            PosiCode = PrePosi
            range1mouseb = False
            CB_Range1_SelectedIndexChanged(Nothing, Nothing)
            errordata1 = False

        ElseIf Len(stat_str) = 23 Then
            ' Fields are fixed 1-based positions in stat_str: character 4 is sysdb, 15 a voltage
            ' flag, 17 the range and 20 low battery.
            sysdb = Mid(stat_str, 4, 1)

            ' The range digit is zero-based, so "2" at position 17 gives PosiCode 3.
            PosiCode = Val(Mid(stat_str, 17, 1)) + 1

            LowBStr = Mid(stat_str, 20, 1)

            ' For model E12B, err keeps its previous value because the voltage flag is not read.
            If model = "E12B" Then
            Else
                voltolstr = Mid(stat_str, 15, 1)
                If LowBStr = "1" Or voltolstr = "1" Then
                    err = True
                Else
                    err = False
                End If
            End If

            ' A reading is processed only when it is 15 characters long and chief_state is above
            ' 2.
            If fetc1_str <> "" AndAlso chief_state > 2 AndAlso Len(fetc1_str) = 15 Then
                VALUE_SUB()

                ' The font is reset to 24 pt on every pass, so a 48 pt "---" from an earlier tick
                ' does not stay.
                TOL_LAB.Font = New System.Drawing.Font("Times New Roman", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                ' Deviation is (reading, plus rel_str in relative mode, minus nominal tol_str)
                ' divided by the nominal, shown as a percentage. It uses one decimal when its size
                ' exceeds 10% and two otherwise.
                If TOL_Rad.Checked = True And LIM_Rad.Checked = False Then
                    ' For a negative nominal, the code divides by -tol_str so that the sign of the
                    ' percentage always follows the reading minus the nominal.
                    If Val(tol_str) < 0 Then
                        If REL_Rad.Checked = True Then
                            ' In relative mode the ratio is truncated to 10 decimal places of a
                            ' percent before Format rounds it for display.
                            If ((Val(fetc1_str) + Val(rel_str) - Val(tol_str)) / Val(tol_str) * 100 > 10) Or ((Val(fetc1_str) + Val(rel_str) - Val(tol_str)) / Val(tol_str) * 100 < -10) Then
                                TOL_LAB.Text = Format(Fix((Val(fetc1_str) + Val(rel_str) - Val(tol_str)) / (-Val(tol_str)) * 1000000000000) / 10000000000, "00.0") & " %"
                            Else
                                TOL_LAB.Text = Format(Fix((Val(fetc1_str) + Val(rel_str) - Val(tol_str)) / (-Val(tol_str)) * 1000000000000) / 10000000000, "0.00") & " %"
                            End If
                        Else
                            If ((Val(fetc1_str) - Val(tol_str)) / Val(tol_str) * 100 > 10) Or ((Val(fetc1_str) - Val(tol_str)) / Val(tol_str) * 100 < -10) Then
                                ' For example, a reading of 12.345 with nominal 10 gives a ratio
                                ' of 0.2345. Times 1000 that is 234.5, Fix gives 234, and /10
                                ' shows "23.4 %".
                                TOL_LAB.Text = Format(Fix((Val(fetc1_str) - Val(tol_str)) / (-Val(tol_str)) * 1000) / 10, "00.0") & " %"
                            Else
                                ' For example, a reading of 10.5 with nominal 10 gives a ratio of
                                ' 0.05. Times 10000 that is 500, and /100 shows "5.00 %".
                                TOL_LAB.Text = Format(Fix((Val(fetc1_str) - Val(tol_str)) / (-Val(tol_str)) * 10000) / 100, "0.00") & " %"
                            End If
                        End If
                    Else
                        If REL_Rad.Checked = True Then
                            If ((Val(fetc1_str) + Val(rel_str) - Val(tol_str)) / Val(tol_str) * 100 > 10) Or ((Val(fetc1_str) + Val(rel_str) - Val(tol_str)) / Val(tol_str) * 100 < -10) Then
                                TOL_LAB.Text = Format(Fix((Val(fetc1_str) + Val(rel_str) - Val(tol_str)) / Val(tol_str) * 1000000000000) / 10000000000, "00.0") & " %"
                            Else
                                TOL_LAB.Text = Format(Fix((Val(fetc1_str) + Val(rel_str) - Val(tol_str)) / Val(tol_str) * 1000000000000) / 10000000000, "0.00") & " %"
                            End If
                        Else
                            If ((Val(fetc1_str) - Val(tol_str)) / Val(tol_str) * 100 > 10) Or ((Val(fetc1_str) - Val(tol_str)) / Val(tol_str) * 100 < -10) Then
                                TOL_LAB.Text = Format(Fix((Val(fetc1_str) - Val(tol_str)) / Val(tol_str) * 1000) / 10, "00.0") & " %"
                            Else
                                TOL_LAB.Text = Format(Fix((Val(fetc1_str) - Val(tol_str)) / Val(tol_str) * 10000) / 100, "0.00") & " %"
                            End If
                        End If
                    End If
                    ' The ratio is truncated toward zero at four decimals, so "---" appears once
                    ' the deviation reaches 100% or more in either direction.
                    If REL_Rad.Checked = True Then
                        If Fix((Val(fetc1_str) + Val(rel_str) - Val(tol_str)) / Val(tol_str) * 10000) / 10000 > 0.9999999999 Or Fix((Val(fetc1_str) + Val(rel_str) - Val(tol_str)) / Val(tol_str) * 10000) / 10000 < -0.9999999999 Then
                            TOL_LAB.Text = "---"
                            TOL_LAB.Font = New System.Drawing.Font("Times New Roman", 48.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                        End If
                    Else
                        If Fix((Val(fetc1_str) - Val(tol_str)) / Val(tol_str) * 10000) / 10000 > 0.9999999999 Or Fix((Val(fetc1_str) - Val(tol_str)) / Val(tol_str) * 10000) / 10000 < -0.9999999999 Then
                            TOL_LAB.Font = New System.Drawing.Font("Times New Roman", 48.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                            TOL_LAB.Text = "---"
                        End If
                    End If
                    ' Overflow readings override any computed percentage with "---".
                    If InStr(fetc1_str, "+9.90000000E+37") > 0 Or InStr(fetc1_str, "+9.91000000E+37") > 0 Then
                        TOL_LAB.Font = New System.Drawing.Font("Times New Roman", 48.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                        TOL_LAB.Text = "---"
                    End If
                    If InStr(fetc1_str, "-9.90000000E+37") > 0 Or InStr(fetc1_str, "+9.91000000E+37") > 0 Then
                        TOL_LAB.Font = New System.Drawing.Font("Times New Roman", 48.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
                        TOL_LAB.Text = "---"
                    End If
                End If
                ' Only a processed reading clears gtime, so VALUE_SUB shows values from the next
                ' tick onward.
                gtime = False

                ' Auto-run is skipped while tolerance or limit mode is active.
                If AUTORUN_B = True And (TOL_Rad.Checked = False And LIM_Rad.Checked = False) Then
                    Call AUTORUN()
                End If
            End If
        End If
        sec1time = 0

    End Sub

    ''' <summary>
    ''' Builds the display text from fetc1_str. The decimal format and unit prefix come either from
    ''' the magnitude bands in auto-range relative mode or from Math.CheckFormat and
    ''' CheckMultiplier. When Auto1 is off, or on the first pass with autook3 False, Format1 and
    ''' Multiplier1 keep their earlier values.
    ''' </summary>
    Sub VALUE_SUB()
        On Error Resume Next

        ' Val always reads a period as the decimal point, so the instrument's text parses the same
        ' whatever the culture.
        ValueRec1 = Val(fetc1_str)

        exp = Val(Microsoft.VisualBasic.Right(conf1_str, 4))  '  E-03 E+03

        ' For a reading ending in "E+02", the last three characters are "+02", so exp1 is 2.
        exp1 = Val(Microsoft.VisualBasic.Right(fetc1_str, 3))  '  E+02

        DISP_FETC1_STR = fetc1_str

        If Auto1 = True Then

            If autook3 = True Then

                If REL_Rad.Checked = True And RANGEAUTO = "1" Then

                    Multiplier1 = Math.relrange(exp1)

                    If ValueRec1 >= 0 Then

                        ' The bands repeat every three decades. For example, 0.005 is not below
                        ' 0.0011 but is below 0.011, so Format1 becomes "#0.000".
                        If ValueRec1 < 0.0000000011 Then
                            Format1 = "#000.0"
                        ElseIf ValueRec1 < 0.000000011 Then
                            Format1 = "#0.000"
                        ElseIf ValueRec1 < 0.00000011 Then
                            Format1 = "#00.00"
                        ElseIf ValueRec1 < 0.0000011 Then
                            Format1 = "#000.0"
                        ElseIf ValueRec1 < 0.000011 Then
                            Format1 = "#0.000"
                        ElseIf ValueRec1 < 0.00011 Then
                            Format1 = "#00.00"
                        ElseIf ValueRec1 < 0.0011 Then
                            Format1 = "#000.0"
                        ElseIf ValueRec1 < 0.011 Then
                            Format1 = "#0.000"
                        Else
                            Format1 = "#00.00"
                        End If
                    Else
                        ' Negative readings mirror the positive bands, using 0.99 thresholds
                        ' instead of 1.1.
                        If ValueRec1 > -0.00000000099 Then
                            Format1 = "#000.0"
                        ElseIf ValueRec1 > -0.0000000099 Then
                            Format1 = "#0.000"
                        ElseIf ValueRec1 > -0.000000099 Then
                            Format1 = "#00.00"
                        ElseIf ValueRec1 > -0.00000099 Then
                            Format1 = "#000.0"
                        ElseIf ValueRec1 > -0.0000099 Then
                            Format1 = "#0.000"
                        ElseIf ValueRec1 > -0.000099 Then
                            Format1 = "#00.00"
                        ElseIf ValueRec1 > -0.00099 Then
                            Format1 = "#000.0"
                        ElseIf ValueRec1 > -0.0099 Then
                            Format1 = "#0.000"
                        Else
                            Format1 = "#00.00"
                        End If
                    End If

                    ' A zero reading falls in the smallest band as "#000.0" and takes the "p"
                    ' prefix, since relrange cannot be relied on here.
                    If ValueRec1 = 0 Then
                        Multiplier1 = "p"
                    End If

                Else

                    ' Outside auto-range relative mode, the format and prefix follow the
                    ' configured exponent and model.
                    Format1 = Math.CheckFormat(exp, model)

                    Multiplier1 = Math.CheckMultiplier(exp, model)

                End If
            Else

                ' The first auto pass only arms autook3 and blanks the value, so format selection
                ' starts on the following reading.
                autook3 = True
                LB_Value1.Text = ""

            End If

        Else

            autook3 = False

        End If


        ' The reading is divided by the factor Math.Exponent gives for the prefix, so that
        ' LB_Value1 and the prefix in LB_unit1 agree.
        ValueDisp1 = ValueRec1 / Math.Exponent(Multiplier1)


        LB_Value1.Text = Format(ValueDisp1, Format1)
        LB_unit1.Text = Multiplier1 & Unit1

        ' The three sentinel strings replace the number: +9.9E+37 shows "OL", -9.9E+37 shows
        ' "-OL", and +9.91E+37 shows dashes laid out like the current digit format.
        If (InStr(fetc1_str, "+9.90000000E+37") > 0) Then
            LB_Value1.Text = "OL"
        End If

        If (InStr(fetc1_str, "-9.90000000E+37") > 0) Then
            LB_Value1.Text = "-OL"
        End If

        ' Dashes appear only for the six listed formats. Any other Format1 leaves the formatted
        ' number in place.
        If (InStr(fetc1_str, "+9.91000000E+37") > 0) Then
            If Format1 = "#0.000" Then
                LB_Value1.Text = "--.---"
            ElseIf Format1 = "#00.00" Then
                LB_Value1.Text = "---.--"
            ElseIf Format1 = "#000.0" Then
                LB_Value1.Text = "----.-"
            ElseIf Format1 = "#.0000" Then
                LB_Value1.Text = "-.----"
            ElseIf Format1 = ".00000" Then
                LB_Value1.Text = ".-----"
            ElseIf Format1 = "#0000." Then
                LB_Value1.Text = "-----."
            End If

        End If

        ' Blanking runs last, so it overrides any overflow text while gtime is set.
        If gtime = False Then
        Else
            LB_Value1.Text = ""
            LB_unit1.Text = ""
        End If

        ' When there is no prefix and Unit1 is "F", the unit label is left empty.
        If LB_unit1.Text = "F" Then
            LB_unit1.Text = ""
        End If

    End Sub

End Class
