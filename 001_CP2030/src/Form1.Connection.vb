' Opens the serial port chosen in three combo boxes, identifies the connected meter from the
' fields mod_str, stat_str and idn_str, prepares the range list and display for it, and picks a
' range from incoming readings. A change in any of the boxes closes the port, rebuilds the MSComm
' settings string, reopens the port and stores the result of CheckMeter in Connected. Once the
' model is recognized, CheckMeter calls UpdateRange1 and then UpdateDisplay. AUTORUN keeps a
' three-reading history in form fields and calls BN_Manual_Click once the readings settle.
Option Strict Off
Option Explicit On

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Inizio Variabili Form"



#End Region
    ''' <summary>
    ''' Handles all three boxes. Before the port is closed, GTL is sent on a port that is still
    ''' open, unless comfailed is set. On Error Resume Next lets the handler carry on past a port
    ''' that cannot be opened, and CheckMeter then returns 3 because PortOpen stays False.
    ''' </summary>
    Private Sub CB_COM_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_COM.SelectedIndexChanged, BPS_COM.SelectedIndexChanged, dataset.SelectedIndexChanged
        On Error Resume Next

        Dim settings As String

        If comfailed = False Then
            If AxMSComm1.PortOpen Then AxMSComm1.Output = "GTL" + vbCrLf
            'Setup local oper to allow multiple access.
        End If
        comfailed = False
        ' A change made by the user starts the handshake again, so CheckMeter does not take the
        ' replies of the port or settings left for those of the new one.
        If sender IsNot Nothing Then chief_state = 0

        AxMSComm1.PortOpen = False

        ' The combo index is zero-based, so index 0 selects COM1 and index 3 selects COM4.
        AxMSComm1.CommPort = CShort(CB_COM.SelectedIndex + 1)        'setting the COM Port#


        ' The settings string has the MSComm form baud,parity,databits,stopbits. For example, baud
        ' index 2 with dataset index 1 gives 9600,e,8,1. Any index outside the lists, such as -1
        ' for no selection, falls back to 9600 and n,8,1.
        Select Case BPS_COM.SelectedIndex
            Case 0 : settings = "2400"
            Case 1 : settings = "4800"
            Case 2 : settings = "9600"
            Case 3 : settings = "19200"
            Case Else : settings = "9600"
        End Select
        Select Case dataset.SelectedIndex
            Case 0 : settings = settings & ",n,8,1"
            Case 1 : settings = settings & ",e,8,1"
            Case 2 : settings = settings & ",o,8,1"
            Case 3 : settings = settings & ",n,7,2"
            Case 4 : settings = settings & ",e,7,1"
            Case 5 : settings = settings & ",o,7,1"
            Case Else : settings = settings & ",n,8,1"
        End Select
        AxMSComm1.Settings = settings                                'setting the Com Port baudrate

        AxMSComm1.PortOpen = True                                    'openning the COM Port

        Connected = CheckMeter("279")

    End Sub

#Region "Check Instrument"
    ''' <summary>
    ''' Returns 1 for a recognized E128A or E128B. Returns 2 when the port is open but the model is
    ''' not recognized or chief_state is below 2, and 3 when the port is closed.
    ''' </summary>
    Private Function CheckMeter(ByVal str As String) As Integer
        'ATTENZIONE  ALGORITMO CHECK METER
        Dim tmp As Array
        Dim tmp1 As Array

        On Error Resume Next

        If AxMSComm1.PortOpen Then
            ' Below 2 the identification strings are not taken as ready, so the function returns 2
            ' even with the port open.
            If chief_state >= 2 Then
                tmp1 = mod_str.Split(",")
                model = tmp1(0)
                ' The seventeenth character of stat_str is read as a digit plus one. A 3 there
                ' gives PosiCode 4. A shorter string makes Mid return an empty string, so Val
                ' gives 0 and PosiCode is 1.
                PosiCode = Val(Mid(stat_str, 17, 1)) + 1
                'OK
                If model <> "E128B" And model <> "E128A" Then
                Else
                    ' Only these two models reach the setup below; any other model falls through
                    ' to the lines that clear the labels and return 2.
                    GoTo instrument_ok
                End If
                'OK
            End If
            gtime = True
            LB_Value1.Text = ""
            LB_unit1.Text = ""
            Return 2
instrument_ok:
            tmp = idn_str.Split(",")
            ' idn_str needs at least three comma fields: X,Y,Z becomes "X Y, S/N: Z". With fewer,
            ' On Error Resume Next skips the failing statement and Instrument keeps its previous
            ' text.
            Instrument = tmp(0) & " " & tmp(1) & ", S/N: " & tmp(2)
            LB_Instrument.Text = Instrument

            'OK system99 set up
            If model = "E128B" Then
                'provvisorio
                TOL_Rad.Visible = True
                LIM_Rad.Visible = True

            Else

                TOL_Rad.Visible = False
                LIM_Rad.Visible = False
            End If
            ' AppPath is joined without a separator, so it has to end with one for the bitmap to
            ' be found.
            RS232.Image = Image.FromFile(AppPath + "RS232N.BMP")
            RS232.Visible = True
            system99 = True
            gtime = True
            ' Setting loopRotary1 to True here forces UpdateDisplay, called below, to run its
            ' reset branch even when PosiCode equals PrePosi.
            loopRotary1 = True
            GroupBox9.Enabled = True 'mode
            GroupBox4.Enabled = True
            GP_Control.Enabled = True '</>/(/)
            LINKOK = True

            range1mouse = 20
            ' The range list is rebuilt for the model before UpdateDisplay clears the display
            ' state.
            UpdateRange1("C")
            UpdateDisplay()
            LB_Value1.Text = ""
            LB_unit1.Text = ""
            Return 1
        Else
            Return 3
        End If
    End Function

    Private Sub UpdateDisplay()
        'ATTENZIONE  ALGORITMO Update Display
        ' - non ha elenco dei mode
        On Error Resume Next

        ' The reset runs only when the position code has changed since the last pass or
        ' loopRotary1 forces it. Repeated calls with the same code and the flag False do nothing.
        If PrePosi <> PosiCode Or loopRotary1 = True Then
            Config1 = ""
            Range1 = ""
            ' rest is True only while Config1, Range1 and the labels are being cleared.
            rest = True
            Select Case model

                Case "E128B"

                Case Else

            End Select
            PrePosi = PosiCode
            gtime = True
            LB_Value1.Text = ""
            LB_unit1.Text = ""
            ' Clearing the flag makes the forced reset happen once, until loopRotary1 is set True
            ' again.
            loopRotary1 = False
            rest = False

        End If


    End Sub


    Private Sub UpdateRange1(ByVal Type As String)

        ' The list always ends up with ten entries: Auto at index 0, then nine ranges from 1000.0
        ' pF upward. E128B tops out at 200.00 mF, and E128A and any other model at 060.00 mF.
        ' Europe switches the decimal point to a comma.
        CB_Range1.Items.Clear()
        CB_Range1.Items.Add("Auto")
        Select Case model
            Case "E128B"

                If Europe Then
                    CB_Range1.Items.Add("1000,0 pF")

                    CB_Range1.Items.Add("10,000 nF")

                    CB_Range1.Items.Add("100,00 nF")

                    CB_Range1.Items.Add("1000,0 nF")

                    CB_Range1.Items.Add("10,000 uF")

                    CB_Range1.Items.Add("100,00 uF")

                    CB_Range1.Items.Add("1000,0 uF")

                    CB_Range1.Items.Add("10,000 mF")

                    CB_Range1.Items.Add("200,00 mF")
                Else
                    CB_Range1.Items.Add("1000.0 pF")

                    CB_Range1.Items.Add("10.000 nF")

                    CB_Range1.Items.Add("100.00 nF")

                    CB_Range1.Items.Add("1000.0 nF")

                    CB_Range1.Items.Add("10.000 uF")

                    CB_Range1.Items.Add("100.00 uF")

                    CB_Range1.Items.Add("1000.0 uF")

                    CB_Range1.Items.Add("10.000 mF")

                    CB_Range1.Items.Add("200.00 mF")

                End If
            Case "E128A"

                If Europe Then
                    CB_Range1.Items.Add("1000,0 pF")

                    CB_Range1.Items.Add("10,000 nF")

                    CB_Range1.Items.Add("100,00 nF")

                    CB_Range1.Items.Add("1000,0 nF")

                    CB_Range1.Items.Add("10,000 uF")

                    CB_Range1.Items.Add("100,00 uF")

                    CB_Range1.Items.Add("1000,0 uF")

                    CB_Range1.Items.Add("10,000 mF")

                    CB_Range1.Items.Add("060,00 mF")
                Else
                    CB_Range1.Items.Add("1000.0 pF")

                    CB_Range1.Items.Add("10.000 nF")

                    CB_Range1.Items.Add("100.00 nF")

                    CB_Range1.Items.Add("1000.0 nF")

                    CB_Range1.Items.Add("10.000 uF")

                    CB_Range1.Items.Add("100.00 uF")

                    CB_Range1.Items.Add("1000.0 uF")

                    CB_Range1.Items.Add("10.000 mF")

                    CB_Range1.Items.Add("060.00 mF")

                End If
            Case Else

                If Europe Then
                    CB_Range1.Items.Add("1000,0 pF")

                    CB_Range1.Items.Add("10,000 nF")

                    CB_Range1.Items.Add("100,00 nF")

                    CB_Range1.Items.Add("1000,0 nF")

                    CB_Range1.Items.Add("10,000 uF")

                    CB_Range1.Items.Add("100,00 uF")

                    CB_Range1.Items.Add("1000,0 uF")

                    CB_Range1.Items.Add("10,000 mF")

                    CB_Range1.Items.Add("060,00 mF")
                Else
                    CB_Range1.Items.Add("1000.0 pF")

                    CB_Range1.Items.Add("10.000 nF")

                    CB_Range1.Items.Add("100.00 nF")

                    CB_Range1.Items.Add("1000.0 nF")

                    CB_Range1.Items.Add("10.000 uF")

                    CB_Range1.Items.Add("100.00 uF")

                    CB_Range1.Items.Add("1000.0 uF")

                    CB_Range1.Items.Add("10.000 mF")

                    CB_Range1.Items.Add("060.00 mF")

                End If
        End Select

        ' range1mouseb is cleared before the selection change. The handler is then called directly
        ' with Nothing arguments, so the Auto choice is applied even if setting SelectedIndex
        ' raised no event.
        range1mouseb = False
        CB_Range1.SelectedIndex = 0
        CB_Range1_SelectedIndexChanged(Nothing, Nothing)

    End Sub

#End Region

#Region "Inizio Funzioni Testo"
    ''' <summary>
    ''' Takes each new reading in fetc1_str and keeps the last three in AUTOVAL, AUTOVAL1 and
    ''' AUTOVAL2. While automun is True, it switches to manual through BN_Manual_Click once the
    ''' readings are large enough and steady. While automun is False, it watches for a drift away
    ''' from AUTOBASE and sets automun again.
    ''' </summary>
    Public Sub AUTORUN()
        'Autorun = Select the best range after first measure
        If InStr(fetc1_str, "+9.90000000E+37") > 0 Or InStr(fetc1_str, "-9.90000000E+37") > 0 Or InStr(fetc1_str, "+9.91000000E+37") > 0 Or InStr(fetc1_str, "+0.00000000E+00") > 0 Then
            ' A reading that contains any of the four listed strings never enters the history.
            ' Only an exact +9.91000000E+37 or +0.00000000E+00 clears the history to zero and sets
            ' AUTORUN_ONE and automun, so the next valid reading becomes the new base. The other
            ' two strings leave all state as it was.
            If fetc1_str = "+9.91000000E+37" Or fetc1_str = "+0.00000000E+00" Then
                'gtime function
                AUTOVAL2 = 0
                AUTOVAL1 = 0
                AUTOVAL = 0
                AUTORUN_ONE = True
                automun = True
            End If
        Else
            ' The older two readings move down one slot before the newest goes into AUTOVAL.
            AUTOVAL2 = AUTOVAL1
            AUTOVAL1 = AUTOVAL
            AUTOVAL = fetc1_str
            If AUTORUN_ONE = True Then
                AUTOBASE = fetc1_str
                AUTORUN_ONE = False
                strAry = conf1_str.Split(",")
                ' BASE_UNIT is the second comma field of conf1_str without its last character, so
                ' a field of 1E-3) gives 1E-3.
                BASE_UNIT = Mid(strAry(1), 1, Len(strAry(1)) - 1)
            End If
            ' Comparisons with 0 are numeric under Option Strict Off. Because a reset sets all
            ' three slots to 0, nothing is decided until three valid readings have arrived after
            ' it.
            If AUTOVAL <> 0 And AUTOVAL2 <> 0 And AUTOVAL1 <> 0 Then
                If automun = True Then
                    ' Worked case: BASE_UNIT is 0.001 and the readings arrive as 0.050, 0.052,
                    ' 0.049. The newest, 0.049, is above 10 × 0.001, and the widest gap, 0.003, is
                    ' within 20 × 0.001. So the base is reset, BN_Manual_Click runs once, and
                    ' automun is left False.
                    If Val(AUTOVAL) > 10 * Val(BASE_UNIT) And Val(AUTOVAL) > 0 Then
                        ' The six differences cover every pair in both directions, so the test
                        ' passes only when the three readings lie within 20 × BASE_UNIT of each
                        ' other.
                        strAry = conf1_str.Split(",")
                        'In AUTOVAL2, AUTOVAL1 And AUTOVAL there are 3 measurements that must be less than 20*BASE_UNIT ifnot: error
                        If Not (Val(AUTOVAL2) - Val(AUTOVAL1) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL2) - Val(AUTOVAL) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL1) - Val(AUTOVAL) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL1) - Val(AUTOVAL2) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL) - Val(AUTOVAL1) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL) - Val(AUTOVAL2) > 20 * Val(BASE_UNIT)) Then
                            AUTOBASE = fetc1_str
                            BASE_UNIT = Mid(strAry(1), 1, Len(strAry(1)) - 1)
                            automun = False
                            Me.BN_Manual_Click(Nothing, Nothing)
                        End If
                    ElseIf Val(AUTOVAL) < -10 * Val(BASE_UNIT) And Val(AUTOVAL) < 0 Then
                        ' The same rule, mirrored for negative readings below -10 × BASE_UNIT.
                        strAry = conf1_str.Split(",")
                        'In AUTOVAL2, AUTOVAL1 And AUTOVAL there are 3 measurements that must be less than 20*BASE_UNIT ifnot: error
                        If Not (Val(AUTOVAL2) - Val(AUTOVAL1) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL2) - Val(AUTOVAL) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL1) - Val(AUTOVAL) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL1) - Val(AUTOVAL2) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL) - Val(AUTOVAL1) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL) - Val(AUTOVAL2) > 20 * Val(BASE_UNIT)) Then
                            AUTOBASE = fetc1_str
                            BASE_UNIT = Mid(strAry(1), 1, Len(strAry(1)) - 1)
                            automun = False
                            Me.BN_Manual_Click(Nothing, Nothing)
                        End If
                    End If
                Else
                    ' With automun False, a reading outside AUTOBASE ± 50 × BASE_UNIT counts as a
                    ' scale change. With AUTOBASE 0.05 and BASE_UNIT 0.001 the window is 0.0 to
                    ' 0.1, so a reading of 0.12 sets a new base on the current range and sets
                    ' automun True again.
                    If Val(AUTOVAL) > Val(AUTOBASE) + 50 * Val(BASE_UNIT) Or Val(AUTOVAL) < Val(AUTOBASE) - 50 * Val(BASE_UNIT) Then
                        'Shifting of 50 sizes of ranges.
                        strAry = conf1_str.Split(",")
                        ' unit_r holds the current range's unit and sets the ±10 threshold below.
                        ' The stability check uses the freshly reset BASE_UNIT, which equals
                        ' unit_r at this point.
                        unit_r = Mid(strAry(1), 1, Len(strAry(1)) - 1)
                        AUTOBASE = fetc1_str
                        BASE_UNIT = Mid(strAry(1), 1, Len(strAry(1)) - 1) 'reset the base unit because it's a different scale
                        automun = True
                        'In AUTOVAL2, AUTOVAL1 And AUTOVAL there are 3 measurements that must be less than 20*BASE_UNIT ifnot: error
                        If Not (Val(AUTOVAL2) - Val(AUTOVAL1) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL2) - Val(AUTOVAL) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL1) - Val(AUTOVAL) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL1) - Val(AUTOVAL2) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL) - Val(AUTOVAL1) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL) - Val(AUTOVAL2) > 20 * Val(BASE_UNIT)) Then
                            ' If the three readings are already steady and large for the new
                            ' range, manual is selected at once instead of on a later reading
                            ' under automun True.
                            If Val(AUTOVAL) > 10 * Val(unit_r) And Val(AUTOVAL) > 0 Then
                                AUTOBASE = fetc1_str
                                BASE_UNIT = Mid(strAry(1), 1, Len(strAry(1)) - 1)
                                automun = False
                                Me.BN_Manual_Click(Nothing, Nothing)
                            ElseIf Val(AUTOVAL) < -10 * Val(unit_r) And Val(AUTOVAL) < 0 Then
                                AUTOBASE = fetc1_str
                                BASE_UNIT = Mid(strAry(1), 1, Len(strAry(1)) - 1)
                                automun = False
                                Me.BN_Manual_Click(Nothing, Nothing)
                            End If
                        End If
                    Else
                        strAry = conf1_str.Split(",")
                        unit_r = Mid(strAry(1), 1, Len(strAry(1)) - 1)
                        If Not (Val(AUTOVAL2) - Val(AUTOVAL1) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL2) - Val(AUTOVAL) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL1) - Val(AUTOVAL) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL1) - Val(AUTOVAL2) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL) - Val(AUTOVAL1) > 20 * Val(BASE_UNIT) Or Val(AUTOVAL) - Val(AUTOVAL2) > 20 * Val(BASE_UNIT)) Then
                            If Val(AUTOVAL) > 10 * Val(unit_r) And Val(AUTOVAL) > 0 And automun = True Then
                                AUTOBASE = fetc1_str
                                BASE_UNIT = Mid(strAry(1), 1, Len(strAry(1)) - 1)
                                automun = False
                                Me.BN_Manual_Click(Nothing, Nothing)
                            ElseIf Val(AUTOVAL) < -10 * Val(unit_r) And Val(AUTOVAL) < 0 And automun = True Then
                                AUTOBASE = fetc1_str
                                BASE_UNIT = Mid(strAry(1), 1, Len(strAry(1)) - 1)
                                automun = False
                                Me.BN_Manual_Click(Nothing, Nothing)
                            End If
                        End If
                    End If
                    'Manual selection of range, but the program autoselect one when there's a big shift, that's mean change scale
                End If
            End If
        End If
    End Sub

#End Region

End Class
