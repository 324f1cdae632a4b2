Imports CP_2030
Imports CP_2030.Tests.Harness

''' <summary>The rules the jobs rest on: formats and prefixes, reply parsing, the buffer bound and grading.</summary>
Public Class RuleTests

    <Fact>
    Public Sub FormatAndPrefixFollowTheExponentInStepsOfThree()
        ' The format repeats every three exponents, so -14 gets the same format as -11.
        Assert.Equal("#0.000", Math.CheckFormat(-12, "E128B"))
        Assert.Equal("#00.00", Math.CheckFormat(-11, "E128B"))
        Assert.Equal("#000.0", Math.CheckFormat(-10, "E128B"))
        Assert.Equal("#00.00", Math.CheckFormat(-14, "E128B"))
        ' The prefix boundary lies between -13, which gives p, and -12, which gives n.
        Assert.Equal("p", Math.CheckMultiplier(-13, "E128B"))
        Assert.Equal("n", Math.CheckMultiplier(-12, "E128B"))
        Assert.Equal("m", Math.CheckMultiplier(-4, "E128B"))
        Assert.Equal("u", Math.CheckMultiplier(-10, "E128A"))
        Assert.Equal(1000.0F, Math.Exponent("k"))
        ' An unknown prefix gives 0, not 1.
        Assert.Equal(0.0F, Math.Exponent("x"))
        Assert.Equal("p", Math.relrange(-10))
    End Sub

    <Fact>
    Public Sub SplitTextQuotesEachFieldAfterTheSeparator()
        ' The text is split at spaces and at semicolons, and each field gets the separator in
        ' front and quotes around it.
        Assert.Equal(",""47.00"",""nF""", Math.SplitText("47.00 nF", ","))
        Assert.Equal(",""a"",""b""", Math.SplitText("a;b", ","))
        ' An empty text still yields one empty quoted field.
        Assert.Equal(",""""", Math.SplitText("", ","))
    End Sub

    <Fact>
    Public Sub StatusFetchAndSetupReplyIsTakenOnlyWhole()
        Using form As New Form1()
            ' Index 21 of the 23-character status is the auto-range flag, which is read back as
            ' RANGEAUTO = "1".
            Dim stat As String = "00000000000000000000010"
            Dim reply As String = stat & vbCrLf & "+4.70000000E-08" & vbCrLf & """CAP +1.000000E-07,+1.000000E-11""" & vbCrLf
            SetField(form, "chief_state", 3L)
            ' Without its first character the reply is not taken: the state stays at 3 and nothing
            ' is stored.
            SetField(form, "inputdata", reply.Substring(1))
            [Call](form, "Rx")
            Assert.Equal(3L, Field(form, "chief_state"))
            Assert.Null(Field(form, "fetc1_str"))
            SetField(form, "inputdata", reply)
            [Call](form, "Rx")
            ' The whole three-line reply moves the state from 3 to 5 and stores status, reading
            ' and configuration.
            Assert.Equal(5L, Field(form, "chief_state"))
            Assert.Equal("+4.70000000E-08", Field(form, "fetc1_str"))
            Assert.Equal(stat, Field(form, "stat_str"))
            Assert.Equal("""CAP +1.000000E-07,+1.000000E-11""", Field(form, "conf1_str"))
            Assert.Equal("1", Field(form, "RANGEAUTO"))
        End Using
    End Sub

    <Fact>
    Public Sub IdentityNeedsFourFieldsAndErrorCodesAreCutOut()
        Using form As New Form1()
            SetField(form, "chief_state", 1L)
            ' An identity reply with three comma fields is refused, and one with four fields moves
            ' the state from 1 to 2.
            SetField(form, "inputdata", "Maker,Model,123" & vbCrLf)
            [Call](form, "Rx")
            Assert.Equal(1L, Field(form, "chief_state"))
            SetField(form, "inputdata", "Maker,Model,123,1.0" & vbCrLf)
            [Call](form, "Rx")
            Assert.Equal(2L, Field(form, "chief_state"))
            SetField(form, "inputdata", "12*E013")
            ' CLS_INPUTDATA cuts the *E01 code out of the buffer, joining 12 and 3, and resets the
            ' state to 0.
            [Call](form, "CLS_INPUTDATA")
            Assert.Equal("123", Field(form, "inputdata"))
            Assert.Equal(0L, Field(form, "chief_state"))
        End Using
    End Sub

    <Fact>
    Public Sub SilenceDropsTheLinkAfterThreeTimeouts()
        Using form As New Form1()
            form.AxMSComm1.PortOpen = False
            SetField(form, "chief_state", 3L)
            SetField(form, "vblf_runtime", 40L)
            ' With the port closed and vblf_runtime preset at 40, one Rx call gives up the link:
            ' Connected becomes 3 and the state returns to 0.
            [Call](form, "Rx")
            Assert.Equal(3, Field(form, "Connected"))
            Assert.Equal(0L, Field(form, "chief_state"))
        End Using
    End Sub

    <Fact>
    Public Sub BufferKeepsDigitsWithin1To65515()
        Using form As New Form1()
            ' Non-digits are dropped, and a value above 65515, zero or empty becomes 65515, the
            ' maximum rather than the minimum.
            For Each pair In {({"12a3", "123"}), ({"70000", "65515"}), ({"0", "65515"}), ({"", "65515"})}
                form.TB_Buffer.Text = pair(0)
                [Call](form, "CheckBuffer")
                Assert.Equal(pair(1), form.TB_Buffer.Text)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub LimitFieldsKeepDigitsOnly()
        Using form As New Form1()
            form.LIMUP_LAB.Text = "12ab3"
            ' The key handlers strip every non-digit, whatever key is passed.
            [Call](form, "LIMUP_LAB_KeyUp", form.LIMUP_LAB, New KeyEventArgs(Keys.B))
            Assert.Equal("123", form.LIMUP_LAB.Text)
            form.LIMLO_LAB.Text = "x7"
            [Call](form, "LIMLO_LAB_KeyUp", form.LIMLO_LAB, New KeyEventArgs(Keys.X))
            Assert.Equal("7", form.LIMLO_LAB.Text)
        End Using
    End Sub

    <Fact>
    Public Sub LimitCountsEqualToALimitAreGo()
        Using h As New Harness("4.0E-08")
            Dim form = h.Open()
            form.LIM_Rad.Checked = True
            h.WaitFor(Function() form.LIMUP_LAB.Text = "99999", 10, "the limits")
            form.LIMUP_LAB.Text = "04000"
            form.LIMSET_UP.PerformClick()
            ' LIMSET_UP comes back enabled once the new limit has been read back, so the first row
            ' is graded against it.
            h.WaitFor(Function() form.LIMSET_UP.Enabled, 10, "the upper limit read back")
            form.BN_Manual.PerformClick()
            h.SetReading("4.001E-08")
            h.WaitFor(Function() form.UPNG_LAB.Visible, 10, "too high")
            form.BN_Manual.PerformClick()
            ' At 40 nF and a resolution of 1E-11 F the reading is 4000 counts, equal to the upper
            ' limit and so GO, while 4.001E-08 F is 4001 counts and NG/Hi; one of two rows passing
            ' makes 50%.
            Assert.Equal({"GO", "NG/Hi"}, form.ListView1.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(3).Text).ToArray())
            Assert.Equal("50%", form.yield_lab.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ModelWithoutToleranceHidesTolAndLim()
        Using h As New Harness("4.7E-08", "E128A")
            Dim form = h.Open()
            Assert.False(form.TOL_Rad.Visible)
            Assert.False(form.LIM_Rad.Visible)
            Assert.Equal("060.00 mF", form.CB_Range1.Items(9))
        End Using
    End Sub
End Class
