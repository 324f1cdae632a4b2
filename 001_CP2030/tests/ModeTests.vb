''' <summary>Range and the relative, tolerance and limit modes, through the window against the meter stand-in.</summary>
Public Class ModeTests

    <Fact>
    Public Sub FixedRangeIsSentAndShown()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            form.CB_Range1.SelectedIndex = 4
            h.WaitFor(Function() h.Logged("< CONF:CAP 1000n"), 10, "CONF:CAP 1000n")
            ' 4.7E-08 F at the 1E-10 F resolution of the 1000n range is 470 counts, shown in nF as
            ' 047.0.
            h.WaitFor(Function() form.LB_Value1.Text = "047.0", 10, "the reading in the 1000n range: " & form.LB_Value1.Text)
            h.SetReading("4.7E-06")
            ' With a fixed range the meter does not climb to a larger one, so 4.7E-06 F, above the
            ' 1E-06 F full scale of 1000n, comes back as overload.
            h.WaitFor(Function() form.LB_Value1.Text = "OL", 10, "overload in the fixed range")
        End Using
    End Sub

    <Fact>
    Public Sub RelativeTakesTheOffset()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            ' Switching relative on sends CALC:FUNC NULL, and the meter takes the present 47 nF
            ' reading as its offset.
            form.REL_Rad.Checked = True
            h.WaitFor(Function() form.REL_LAB.Text = "47.00 nF", 10, "the offset: " & form.REL_LAB.Text)
            h.SetReading("5.0E-08")
            ' 5.0E-08 F less the 4.7E-08 F offset leaves 3 nF.
            h.WaitFor(Function() form.LB_Value1.Text = "3.000" AndAlso form.LB_unit1.Text = "nF", 10, "the relative reading: " & form.LB_Value1.Text & form.LB_unit1.Text)
            form.REL_Rad.Checked = False
            h.WaitFor(Function() h.Logged("< CALC:NULL:STAT OFF"), 10, "NULL off")
        End Using
    End Sub

    <Fact>
    Public Sub ToleranceGradesAgainstTheReference()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            form.TOL_Rad.Checked = True
            ' Tolerance takes the present 47 nF reading as its reference, and 5 % is the range
            ' sent by default.
            h.WaitFor(Function() form.REL_LAB.Text = "47.00 nF", 10, "the reference: " & form.REL_LAB.Text)
            h.WaitFor(Function() h.Logged("< CALC:TOL:RANG 5"), 10, "the 5 % range")
            h.WaitFor(Function() form.LONG_LAB.Visible AndAlso form.TOL_LAB.Text = "0.00 %", 10, "PASS and 0.00 %: " & form.TOL_LAB.Text)
            h.SetReading("5.0E-08")
            ' (50 - 47) / 47 = 6.38 %, beyond the 5 % range, so the logged row fails and a yield
            ' of one failing row is 00.00%.
            h.WaitFor(Function() form.TOL_LAB.Text = "6.38 %", 10, "6.38 %: " & form.TOL_LAB.Text)
            form.BN_Manual.PerformClick()
            Assert.Equal("Fail", form.ListView1.Items(0).SubItems(3).Text)
            Assert.Equal("00.00%", form.yield_lab.Text)
        End Using
    End Sub

    <Fact>
    Public Sub RelativeBesideToleranceGradesTheWholeReadingAtOnePercent()
        Using h As New Harness("5.0E-08")
            Dim form = h.Open()
            form.TOL_Rad.Checked = True
            h.WaitFor(Function() form.REL_LAB.Text = "50.00 nF", 10, "the reference: " & form.REL_LAB.Text)
            form.TOL_RANGE.SelectedIndex = 0
            h.WaitFor(Function() h.Logged("< CALC:TOL:RANG 1"), 10, "the 1 % range")
            form.REL_Rad.Checked = True
            ' Relative is switched on while the reading is still 50 nF, so the offset equals the
            ' reading and the relative display shows zero.
            h.WaitFor(Function() h.Logged("< CALC:NULL:OFFS?") AndAlso form.LB_Value1.Text = "00.00", 10, "the relative reading: " & form.LB_Value1.Text)
            h.SetReading("5.02E-08")
            ' The relative reading is 0.2 nF, but the meter grades the whole 50.2 nF against the
            ' 50 nF reference: 0.2 / 50 = 0.40 %, inside 1 %, so the row passes and both modes
            ' stay checked.
            h.WaitFor(Function() form.TOL_LAB.Text = "0.40 %", 10, "0.40 %: " & form.TOL_LAB.Text)
            form.BN_Manual.PerformClick()
            Assert.True(form.TOL_Rad.Checked AndAlso form.REL_Rad.Checked)
            Assert.Equal("Pass", form.ListView1.Items(0).SubItems(3).Text)
        End Using
    End Sub

    <Fact>
    Public Sub ModeBoxesStayAsTheyWereWhileTheMeterPauses()
        Using form As New CP_2030.Form1()
            ' The private fields are set directly, so no meter is needed; while Xon_Xoff is 1, any
            ' change to either mode box is undone, and only with Xon_Xoff at 0 does checking or
            ' clearing stick.
            Harness.SetField(form, "datacls", True)
            Harness.SetField(form, "Connected", 1)
            Harness.SetField(form, "Xon_Xoff", 1L)
            form.TOL_Rad.Checked = True
            form.REL_Rad.Checked = True
            Assert.False(form.TOL_Rad.Checked Or form.REL_Rad.Checked)
            Harness.SetField(form, "Xon_Xoff", 0L)
            form.TOL_Rad.Checked = True
            form.REL_Rad.Checked = True
            Harness.SetField(form, "Xon_Xoff", 1L)
            form.TOL_Rad.Checked = False
            form.REL_Rad.Checked = False
            Assert.True(form.TOL_Rad.Checked And form.REL_Rad.Checked)
            Harness.SetField(form, "Xon_Xoff", 0L)
            form.TOL_Rad.Checked = False
            form.REL_Rad.Checked = False
            Assert.False(form.TOL_Rad.Checked Or form.REL_Rad.Checked)
        End Using
    End Sub

    <Fact>
    Public Sub LimitReadsSetsAndGrades()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            form.LIM_Rad.Checked = True
            ' Entering limit mode reads slot 1 and its limits, which start at 99999 and 00000 on
            ' the meter.
            h.WaitFor(Function() form.LIM_MODE.SelectedIndex = 0 AndAlso form.LIMUP_LAB.Text = "99999" AndAlso form.LIMLO_LAB.Text = "00000", 10, "slot 1 and its limits")
            form.LIMUP_LAB.Text = "4000"
            form.LIMSET_UP.PerformClick()
            ' The limit goes out with the slot as two digits and the value as five.
            h.WaitFor(Function() h.Logged("< CALC:LIM:UPP 01,04000"), 10, "the upper limit sent")
            ' The meter holds the range auto range chose for 47 nF, with a resolution of 1E-11 F,
            ' so the reading is 4700 counts, above 4000, and the logged row is NG/Hi.
            h.WaitFor(Function() form.UPNG_LAB.Visible, 10, "too high")
            ' The label turns the 4000 counts back into farads: 4000 x 1E-11 F = 40.00 nF.
            h.WaitFor(Function() form.REL_LAB.Text = "40.00 nF", 10, "the upper limit shown: " & form.REL_LAB.Text)
            form.BN_Manual.PerformClick()
            Assert.Equal("NG/Hi", form.ListView1.Items(0).SubItems(3).Text)
        End Using
    End Sub
End Class
