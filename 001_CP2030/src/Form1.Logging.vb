' Records readings from the form's measurement fields as rows in ListView1 and keeps running
' statistics on them. BN_Manual_Click runs VALUE_SUB and then appends a row with a number, a value
' and a unit. In tolerance or limit mode the row also gets a pass or fail verdict. It then calls
' maxmin to refresh the maximum, minimum, average, count and yield labels. The running sum
' avge_do1, the PASSSN and errorSN counters, inputmax, inputmin and the datacls flag are shared
' form state: DEL_DATA resets it, and BN_Manual_Click and maxmin advance it row by row. Recording
' ends through BN_Stop_Click, either by the user or once the row count reaches the TB_Buffer size.
Option Strict Off
Option Explicit On
Imports System.Math
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub BN_Manual_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BN_Manual.Click
        ' Errors raised in any step below are skipped and execution carries on with the next
        ' statement, so a failed conversion or list access does not abort the click.
        On Error Resume Next
        ' VALUE_SUB runs before any of the reading fields below are read.
        Call VALUE_SUB()

        ' With an empty buffer size nothing is recorded and no labels change.
        If TB_Buffer.Text <> "" Then
            ' Refuses a row that would exceed the buffer: with TB_Buffer 10 and 10 rows already
            ' listed, 11 > 10, so recording stops and no row is added.
            If (ListView1.Items.Count + 1) > Val(TB_Buffer.Text) Then
                Call BN_Stop_Click(sender, e)
                Exit Sub
            End If
            ' Skips the row when the reading is empty or equals any of the four listed marker
            ' strings; this test comes after the buffer check, so a full buffer stops recording
            ' even on such a reading.
            If fetc1_str = "" Or LB_Value1.Text = "" Or fetc1_str = "+9.90000000E+37" Or fetc1_str = "-9.90000000E+37" Or _
               fetc1_str = "-9.91000000E+37" Or fetc1_str = "+9.91000000E+37" Then Exit Sub

            With ListView1
                Dim item As ListViewItem
                ' The first column is a 1-based row number, one more than the rows already
                ' present.
                item = .Items.Add(CStr(ListView1.Items.Count + 1))
                item.EnsureVisible()
                item.SubItems.Add(LB_Value1.Text)
                item.SubItems.Add(LB_unit1.Text)

                ' Only tolerance or limit mode adds a fourth column and touches PASSSN or errorSN;
                ' otherwise a row holds just number, value and unit.
                If TOL_Rad.Checked = True Or LIM_Rad.Checked = True Then
                    ' During auto-run the verdict comes from tol_stat or lim_stat as already set;
                    ' tol_stat 1 is Pass and anything else Fail, while a lim_stat other than 1, 2
                    ' or 3 adds no verdict and changes no counter.
                    If AUTORUN_B = True Then
                        If TOL_Rad.Checked = True Then
                            If tol_stat = 1 Then
                                item.SubItems.Add("Pass")
                                PASSSN = PASSSN + 1
                            Else
                                item.SubItems.Add("Fail")
                                errorSN = errorSN + 1
                            End If
                        Else
                            If lim_stat = 1 Then
                                item.SubItems.Add("GO")
                                PASSSN = PASSSN + 1
                            ElseIf lim_stat = 2 Then
                                item.SubItems.Add("NG/Lo")
                                errorSN = errorSN + 1
                            ElseIf lim_stat = 3 Then
                                item.SubItems.Add("NG/Hi")
                                errorSN = errorSN + 1
                            End If
                        End If
                    Else
                        ' Manual clicks compute the verdict here: the reading's deviation from the
                        ' reference tol_str is taken as a fraction of tol_str, with rel_str added
                        ' to the reading first in relative mode, and compared with the band chosen
                        ' in TOL_RANGE.
                        If TOL_Rad.Checked = True Then
                            ' An index outside 0 to 3 matches no case, so the row gets no verdict
                            ' and neither counter moves.
                            Select Case TOL_RANGE.SelectedIndex
                                Case 0 ''1%

                                    If REL_Rad.Checked = True Then
                                        ' Example at 1%: tol_str 100 and a reading of 100.5 give
                                        ' 0.005, inside ±0.01, so Pass; a reading of 102 gives
                                        ' 0.02 and Fail. A deviation exactly on the band edge
                                        ' passes because both tests are strict.
                                        If (Val(DISP_FETC1_STR) + Val(rel_str) - Val(tol_str)) / (Val(tol_str)) > 0.01 Or _
                                           (Val(DISP_FETC1_STR) + Val(rel_str) - Val(tol_str)) / (Val(tol_str)) < -0.01 Then
                                            item.SubItems.Add("Fail")
                                            errorSN = errorSN + 1
                                        Else
                                            item.SubItems.Add("Pass")
                                            PASSSN = PASSSN + 1
                                        End If
                                    Else
                                        If (Val(DISP_FETC1_STR) - Val(tol_str)) / (Val(tol_str)) > 0.01 Or _
                                           (Val(DISP_FETC1_STR) - Val(tol_str)) / (Val(tol_str)) < -0.01 Then
                                            item.SubItems.Add("Fail")
                                            errorSN = errorSN + 1
                                        Else
                                            item.SubItems.Add("Pass")
                                            PASSSN = PASSSN + 1
                                        End If
                                    End If

                                ' Same test with a ±0.05 band; tol_str 100 and a reading of 104
                                ' give 0.04 and Pass, where the 1% band would fail it.
                                Case 1 '' 5%
                                    If REL_Rad.Checked = True Then
                                        If (Val(DISP_FETC1_STR) + Val(rel_str) - Val(tol_str)) / (Val(tol_str)) > 0.05 Or _
                                           (Val(DISP_FETC1_STR) + Val(rel_str) - Val(tol_str)) / (Val(tol_str)) < -0.05 Then
                                            item.SubItems.Add("Fail")
                                            errorSN = errorSN + 1
                                        Else
                                            item.SubItems.Add("Pass")
                                            PASSSN = PASSSN + 1
                                        End If
                                    Else
                                        If (Val(DISP_FETC1_STR) - Val(tol_str)) / (Val(tol_str)) > 0.05 Or _
                                           (Val(DISP_FETC1_STR) - Val(tol_str)) / (Val(tol_str)) < -0.05 Then
                                            item.SubItems.Add("Fail")
                                            errorSN = errorSN + 1
                                        Else
                                            item.SubItems.Add("Pass")
                                            PASSSN = PASSSN + 1
                                        End If
                                    End If

                                Case 2 '' 10%
                                    If REL_Rad.Checked = True Then
                                        If (Val(DISP_FETC1_STR) + Val(rel_str) - Val(tol_str)) / (Val(tol_str)) > 0.1 Or _
                                       (Val(DISP_FETC1_STR) + Val(rel_str) - Val(tol_str)) / (Val(tol_str)) < -0.1 Then
                                            item.SubItems.Add("Fail")
                                            errorSN = errorSN + 1
                                        Else
                                            item.SubItems.Add("Pass")
                                            PASSSN = PASSSN + 1
                                        End If
                                    Else
                                        If (Val(DISP_FETC1_STR) - Val(tol_str)) / (Val(tol_str)) > 0.1 Or _
                                   (Val(DISP_FETC1_STR) - Val(tol_str)) / (Val(tol_str)) < -0.1 Then
                                            item.SubItems.Add("Fail")
                                            errorSN = errorSN + 1
                                        Else
                                            item.SubItems.Add("Pass")
                                            PASSSN = PASSSN + 1
                                        End If
                                    End If
                                Case 3  '' 20%
                                    If REL_Rad.Checked = True Then
                                        If (Val(DISP_FETC1_STR) + Val(rel_str) - Val(tol_str)) / (Val(tol_str)) > 0.2 Or _
                                      (Val(DISP_FETC1_STR) + Val(rel_str) - Val(tol_str)) / (Val(tol_str)) < -0.2 Then
                                            item.SubItems.Add("Fail")
                                            errorSN = errorSN + 1
                                        Else
                                            item.SubItems.Add("Pass")
                                            PASSSN = PASSSN + 1
                                        End If
                                    Else
                                        If (Val(DISP_FETC1_STR) - Val(tol_str)) / (Val(tol_str)) > 0.2 Or _
                                                          (Val(DISP_FETC1_STR) - Val(tol_str)) / (Val(tol_str)) < -0.2 Then
                                            item.SubItems.Add("Fail")
                                            errorSN = errorSN + 1
                                        Else
                                            item.SubItems.Add("Pass")
                                            PASSSN = PASSSN + 1
                                        End If
                                    End If
                            End Select
                        Else
                            ' In limit mode the reading, plus rel_str in relative mode, is divided
                            ' by 10 ^ exp before comparison with LIMUP_t and LIMLO_t; a reading of
                            ' 0.0047 with exp -3 becomes 4.7.
                            If REL_Rad.Checked = True Then
                                limit_val = (Val(DISP_FETC1_STR) + Val(rel_str)) / (10 ^ exp)
                            Else
                                limit_val = (Val(DISP_FETC1_STR)) / (10 ^ exp)
                            End If
                            ' Hi is tested first, so if LIMLO_t were above LIMUP_t a value above
                            ' both would report NG/Hi; a value equal to either limit is GO.
                            If limit_val > Val(LIMUP_t) Then
                                item.SubItems.Add("NG/Hi")
                                errorSN = errorSN + 1
                            ElseIf limit_val < Val(LIMLO_t) Then
                                item.SubItems.Add("NG/Lo")
                                errorSN = errorSN + 1
                            Else
                                item.SubItems.Add("GO")
                                PASSSN = PASSSN + 1
                            End If
                        End If
                    End If

                End If

            End With


            ' The summary labels below are refreshed on every recorded row from the current mode
            ' settings.
            If REL_Rad.Checked = True Then  ''relative calc.
                offset_lab.Text = rel_str_base
            End If

            ' In limit mode REL_LAB and TOL_LAB supply the shown high and low limits, while in
            ' tolerance mode REL_LAB is shown as the reference and the band percentage comes from
            ' TOL_RANGE.
            If LIM_Rad.Checked = True Then
                Label17.Text = " Hi Limit:"
                Label20.Text = " Lo Limit:"
                hilimit_lab.Text = REL_LAB.Text
                lolimit_lab.Text = TOL_LAB.Text
            End If
            If TOL_Rad.Checked = True Then
                Label17.Text = "Reference:"
                hilimit_lab.Text = REL_LAB.Text
                Label20.Text = "TOL Range:"
                Select Case TOL_RANGE.SelectedIndex
                    Case 0 ''1%
                        lolimit_lab.Text = "1%"
                    Case 1 '' 5%
                        lolimit_lab.Text = "5%"
                    Case 2 '' 10%
                        lolimit_lab.Text = "10%"
                    Case 3  '' 20%
                        lolimit_lab.Text = "20%"
                End Select
            End If
            ' maxmin must run after the row is added because it reads the last row of the list for
            ' the average.
            Call maxmin()
            ' datacls False marks that the list now holds data, which BN_Stop_Click checks before
            ' enabling Clear.
            datacls = False
            ' Clear and Save stay disabled while StartRecord is on.
            BN_Clear.Enabled = Not StartRecord
            MU_Save.Enabled = Not StartRecord

            ' Stops as soon as this row fills the buffer: with TB_Buffer 10, the tenth row makes
            ' 11 > 10 true, so at most Val(TB_Buffer.Text) rows are ever listed.
            If (ListView1.Items.Count + 1) > Val(TB_Buffer.Text) Then
                Call BN_Stop_Click(sender, e)
            Else
            End If

        End If
    End Sub

    ''' <summary>
    ''' Updates the extremes, running average, count and yield after BN_Manual_Click has appended a
    ''' row; inputmax and inputmin are held as strings and compared through Val.
    ''' </summary>
    Private Sub maxmin()
        ' Marker readings are kept out of the maximum and minimum, but the average below still
        ' takes the last row.
        If DISP_FETC1_STR <> "" And DISP_FETC1_STR <> "+9.90000000E+37" And DISP_FETC1_STR <> "+9.91000000E+37" And DISP_FETC1_STR <> "-9.90000000E+37" AndAlso fetc1_str <> "+9.91000000E+37" Then
            If Val(DISP_FETC1_STR) > Val(inputmax) Then
                inputmax = DISP_FETC1_STR
                MAX_LAB.Text = LB_Value1.Text
                max_unit1_LAB.Text = LB_unit1.Text
            End If
            If Val(DISP_FETC1_STR) < Val(inputmin) Then
                inputmin = DISP_FETC1_STR
                MIN_LAB.Text = LB_Value1.Text
                MIN_unit1_LAB.Text = LB_unit1.Text
            End If
        End If
        ' The average uses the shown value and the first character of its unit text, so a row of
        ' 4.7 whose unit starts with u adds 4.7 times Exponent("u") to the running sum avge_do1.
        Dim last As Integer
        last = ListView1.Items.Count - 1
        avgevalue = ListView1.Items(last).SubItems(1).Text
        avgeunit = Mid(ListView1.Items(last).SubItems(2).Text, 1, 1)

        avge_do1 = avge_do1 + (Val(avgevalue) * Exponent(avgeunit))  ''1p, 1n, 1u, 1m

        ' The sum, not the average, decides the zero case; a zero sum shows 0 with no unit.
        If avge_do1 <> 0 Then
            ' Dividing by the row count relies on avge_do1 holding exactly one term per listed
            ' row.
            avge_do = (avge_do1) / (ListView1.Items.Count)
            ' A prefix is picked from the size of the average: 0.0000047 is not above 0.001 but is
            ' above 0.000001, so u is chosen. Negative values use the mirrored thresholds, and a
            ' value exactly on a threshold takes the smaller prefix.
            If avge_do < 0 Then
                If avge_do > -0.000000001 Then
                    avgeunit = "p"
                ElseIf avge_do > -0.000001 Then
                    avgeunit = "n"
                ElseIf avge_do > -0.001 Then
                    avgeunit = "u"
                Else
                    avgeunit = "m"
                End If
            Else
                If avge_do > 0.001 Then
                    avgeunit = "m"
                ElseIf avge_do > 0.000001 Then
                    avgeunit = "u"
                ElseIf avge_do > 0.000000001 Then
                    avgeunit = "n"
                Else
                    avgeunit = "p"
                End If
            End If
            ' The scaled value is first formatted with "####.####". When that text is five
            ' characters or fewer, its integer part is zero-padded with a pattern picked by the
            ' text's length and the position of its point; longer text is shown as is. Example:
            ' 0.5 formats to ".5", length 2 with the point at 1, so "0000.####" gives "0000.5".
            If Len(Format(((avge_do) / Exponent(avgeunit)), "####.####")) <= 5 Then
                If Len(Format(((avge_do) / Exponent(avgeunit)), "####.####")) = 5 Then
                    If InStr(Format(((avge_do) / Exponent(avgeunit)), "####.####"), ".") = 1 Then
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "0.####")
                    ElseIf InStr(Format(((avge_do) / Exponent(avgeunit)), "####.####"), ".") = 2 Then
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "00.####")
                    ElseIf InStr(Format(((avge_do) / Exponent(avgeunit)), "####.####"), ".") = 3 Then
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "000.####")
                    ElseIf InStr(Format(((avge_do) / Exponent(avgeunit)), "####.####"), ".") = 4 Then
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "0000.####")
                    ElseIf InStr(Format(((avge_do) / Exponent(avgeunit)), "####.####"), ".") = 5 Then
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "00000.####")
                    Else
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "####.####")
                    End If
                ElseIf Len(Format(((avge_do) / Exponent(avgeunit)), "####.####")) = 4 Then
                    If InStr(Format(((avge_do) / Exponent(avgeunit)), "####.####"), ".") = 1 Then
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "00.####")
                    ElseIf InStr(Format(((avge_do) / Exponent(avgeunit)), "####.####"), ".") = 2 Then
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "000.####")
                    ElseIf InStr(Format(((avge_do) / Exponent(avgeunit)), "####.####"), ".") = 3 Then
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "0000.####")
                    ElseIf InStr(Format(((avge_do) / Exponent(avgeunit)), "####.####"), ".") = 4 Then
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "00000.####")
                    Else
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "####.####")
                    End If
                ElseIf Len(Format(((avge_do) / Exponent(avgeunit)), "####.####")) = 3 Then
                    If InStr(Format(((avge_do) / Exponent(avgeunit)), "####.####"), ".") = 1 Then
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "000.####")
                    ElseIf InStr(Format(((avge_do) / Exponent(avgeunit)), "####.####"), ".") = 2 Then
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "0000.####")
                    ElseIf InStr(Format(((avge_do) / Exponent(avgeunit)), "####.####"), ".") = 3 Then
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "00000.####")
                    Else
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "####.####")
                    End If
                ElseIf Len(Format(((avge_do) / Exponent(avgeunit)), "####.####")) = 2 Then
                    If InStr(Format(((avge_do) / Exponent(avgeunit)), "####.####"), ".") = 1 Then
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "0000.####")
                    ElseIf InStr(Format(((avge_do) / Exponent(avgeunit)), "####.####"), ".") = 2 Then
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "00000.####")
                    Else
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "####.####")
                    End If
                ElseIf Len(Format(((avge_do) / Exponent(avgeunit)), "####.####")) = 1 Then
                    If InStr(Format(((avge_do) / Exponent(avgeunit)), "####.####"), ".") = 1 Then
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "00000.####")
                    Else
                        avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "####.####")
                    End If

                End If
            Else
                avge_lab.Text = Format(((avge_do) / Exponent(avgeunit)), "####.####")
            End If
            ' The unit label is the chosen prefix followed by F.
            avge_unit.Text = avgeunit & "F"
        Else
            avge_lab.Text = 0
            avge_unit.Text = ""
        End If
        amount_lab.Text = ListView1.Items.Count

        ' Yield is the share of rows counted as passes: 7 passes in 8 rows gives 87.5 and shows
        ' "87.5%".
        If TOL_Rad.Checked = True Or LIM_Rad.Checked = True Then
            ' With no passes the "00.00" pattern prints 00.00%, where the optional digits of
            ' "##.##" would print no digits for zero.
            If PASSSN = 0 Then
                yield_lab.Text = Format((PASSSN / (ListView1.Items.Count)) * 100, "00.00") & "%"
            Else
                yield_lab.Text = Format((PASSSN / (ListView1.Items.Count)) * 100, "##.##") & "%"
            End If

        End If
    End Sub

    ''' <summary>
    ''' Removes the last row and takes its term back out of avge_do1, reading the value and unit
    ''' prefix before RemoveAt so that the same term maxmin added is subtracted. The average is then
    ''' recomputed over the remaining rows, while labels, extremes and the pass and fail counters
    ''' are left unchanged.
    ''' </summary>
    Private Sub BN_delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        avgevalue = ListView1.Items(ListView1.Items.Count - 1).SubItems(1).Text
        avgeunit = Mid(ListView1.Items(ListView1.Items.Count - 1).SubItems(2).Text, 1, 1)

        avge_do1 = avge_do1 - (Val(avgevalue) * Exponent(avgeunit))  ''1p, 1n, 1u, 1m
        ListView1.Items.RemoveAt(ListView1.Items.Count - 1) ''delete last data
        avge_do = (avge_do1) / (ListView1.Items.Count)
    End Sub

    Private Sub BN_Clear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BN_Clear.Click
        On Error Resume Next

        Dim clc As Integer
        ' Cancel leaves everything as it is, Yes saves first, and No clears without saving.
        clc = MsgBox("Do you want to save data before clearing data?", MsgBoxStyle.YesNoCancel, "Clear Data?")


        If clc = MsgBoxResult.Cancel Then
            Exit Sub
        ElseIf clc = MsgBoxResult.Yes Then
            Call MU_Save_Click(sender, e)
            ' A save that is cancelled or fails acts as Cancel.
            If Not datasaved Then Exit Sub
        End If
        ' Reached on No, or on Yes after a save that set datasaved.
        Call DEL_DATA()
    End Sub

    ''' <summary>
    ''' Empties the list and returns every statistic and counter to its starting state, leaving Save
    ''' and Clear disabled until the next recorded row.
    ''' </summary>
    Public Sub DEL_DATA()
        On Error Resume Next
        ' windows32 chooses a single Clear of the list over removing rows one at a time inside
        ' BeginUpdate and EndUpdate.
        If windows32 = True Then
            ListView1.Items.Clear()
            ''zero data
        Else
            ' Rows are removed from the highest index down, so the indices still to be removed
            ' stay valid, and BeginUpdate and EndUpdate hold repainting until the loop ends.
            Dim result As Long
            Dim result1 As Long
            Dim result2 As Long
            result1 = ListView1.Items.Count
            result2 = ListView1.Items.Count
            ListView1.BeginUpdate()
            For result = 0 To result1
                ListView1.Items.RemoveAt(result2)
                result2 = result2 - 1
            Next result
            ListView1.EndUpdate()
        End If

        MU_Save.Enabled = False
        BN_Clear.Enabled = False

        ' The minimum starts at the high marker and the maximum at the low one, so the first valid
        ' reading that maxmin sees replaces both.
        inputmin = "+9.90000000E+37"
        inputmax = "-9.90000000E+37"
        MAX_LAB.Text = "-----"
        max_unit1_LAB.Text = ""
        MIN_LAB.Text = "-----"
        MIN_unit1_LAB.Text = ""
        avge_lab.Text = "-----"
        avge_unit.Text = ""
        amount_lab.Text = "-----"
        offset_lab.Text = "-----"
        hilimit_lab.Text = "-----"
        lolimit_lab.Text = "-----"
        yield_lab.Text = "-----"
        ' The running sum must be zeroed here because maxmin adds to it and divides by the new row
        ' count.
        avge_do1 = 0

        avge_do = 0
        errorSN = 0
        PASSSN = 0
        ' datacls True tells BN_Stop_Click that there is nothing to clear.
        datacls = True
    End Sub

    ''' <summary>
    ''' Ends recording and re-enables the manual controls; BN_Manual_Click also calls it when the
    ''' buffer is full.
    ''' </summary>
    Private Sub BN_Stop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BN_Stop.Click
        On Error Resume Next
        StartRecord = False
        ListView1.Enabled = True
        auto_record.Checked = False
        AUTORUN_B = False
        GP_Control.Enabled = True
        BN_Manual.Enabled = True
        BN_Stop.Enabled = False
        ' Clear is offered only when the list holds rows, as tracked by datacls; Save is enabled
        ' either way.
        If datacls = False Then
            BN_Clear.Enabled = True
        End If
        MU_Save.Enabled = True
    End Sub

End Class
