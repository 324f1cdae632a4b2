Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>One test a job of the program, each through the real window against the meter stand-in.</summary>
Public Class JobTests

    <Fact>
    Public Sub StartConnectAndShowTheReading()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            Assert.Equal("47.00", form.LB_Value1.Text)
            Assert.Equal("nF", form.LB_unit1.Text)
            Assert.Equal("Stand-in E128B, S/N: 00000001", form.LB_Instrument.Text)
            Assert.Equal(10, form.CB_Range1.Items.Count)
            Assert.True(form.GroupBox1.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub OverloadAndLowBatteryAreShown()
        Using h As New Harness("OL", "E128B lowbat")
            Dim form = h.Open()
            h.WaitFor(Function() form.LB_Value1.Text = "OL", 10, "OL")
            ' Blinking is shown by noting BAT's current visibility and waiting for it to flip.
            ' This works whichever state the blink happens to be in.
            Dim shown As Boolean = form.BAT.Visible
            h.WaitFor(Function() form.BAT.Visible <> shown, 10, "BAT to blink")
        End Using
    End Sub

    <Fact>
    Public Sub LostLinkGoesUnconnectedThenFailed()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            h.StopMeter()
            h.WaitFor(Function() form.LB_COM.Text.EndsWith("Unconnected"), 20, "Unconnected")
            h.WaitFor(Function() form.LB_COM.Text.EndsWith("Failed"), 20, "Failed")
        End Using
    End Sub

    <Fact>
    Public Sub PortWithNoMeterFails()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            form.CB_COM.SelectedIndex = 1
            h.WaitFor(Function() form.LB_COM.Text.EndsWith("Failed"), 10, "Failed on COM2")
            form.CB_COM.SelectedIndex = 0
            h.WaitFor(Function() form.LB_COM.Text.EndsWith("Connected") AndAlso form.LB_Value1.Text <> "", 30, "Connected again on COM1")
            ' A port that opens but has no meter behind it is not taken for the meter just left.
            Dim silent As New TcpListener(IPAddress.Loopback, 0)
            silent.Start()
            ' The listener accepts no connection and never answers, so COM3 opens without any
            ' meter behind it.
            Environment.SetEnvironmentVariable("COM3", "127.0.0.1:" & CType(silent.LocalEndpoint, IPEndPoint).Port)
            Try
                form.CB_COM.SelectedIndex = 2
                ' The private Connected field is read right after the switch, before any window
                ' messages are pumped.
                Assert.Equal(2, Harness.Field(form, "Connected"))
                h.WaitFor(Function() form.LB_COM.Text.EndsWith("Unconnected"), 10, "Unconnected on COM3")
            Finally
                Environment.SetEnvironmentVariable("COM3", Nothing)
                silent.Stop()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ManualRecordLogsAndCounts()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            ' With the buffer set to 2, three presses leave two rows: 47 and then 53. Maximum is
            ' 53, minimum is 47, and the average is (47 + 53) / 2 = 50, shown without decimals.
            form.TB_Buffer.Text = "2"
            form.BN_Manual.PerformClick()
            h.SetReading("5.3E-08")
            h.WaitFor(Function() form.LB_Value1.Text = "53.00", 10, "the new reading")
            form.BN_Manual.PerformClick()
            form.BN_Manual.PerformClick()
            Assert.Equal(2, form.ListView1.Items.Count)
            Assert.Equal({"1", "47.00", "nF"}, form.ListView1.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text).ToArray())
            Assert.Equal("53.00", form.MAX_LAB.Text)
            Assert.Equal("47.00", form.MIN_LAB.Text)
            Assert.Equal("50", form.avge_lab.Text)
            Assert.Equal("nF", form.avge_unit.Text)
            Assert.Equal("2", form.amount_lab.Text)
        End Using
    End Sub

    <Fact>
    Public Sub AutoRecordTakesStableNewReadingsUntilStopped()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            form.auto_record.Checked = True
            h.WaitFor(Function() form.ListView1.Items.Count = 1, 15, "the first stable reading")
            ' Three more seconds at an unchanged reading must add no row. Only the changed 9.4E-08
            ' brings the second row.
            h.Pump(3)
            Assert.Equal(1, form.ListView1.Items.Count)
            h.SetReading("9.4E-08")
            h.WaitFor(Function() form.ListView1.Items.Count = 2, 15, "the new reading")
            form.BN_Stop.PerformClick()
            Assert.False(form.auto_record.Checked)
            Assert.True(form.BN_Clear.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ClearAsksAndEmptiesTheList()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            form.BN_Manual.PerformClick()
            Assert.Equal(1, form.ListView1.Items.Count)
            ' The prompt is answered No, yet the list is still emptied and the statistics reset to
            ' dashes.
            Assert.Equal("Clear Data?", h.Answering("No", Sub() form.BN_Clear.PerformClick()))
            Assert.Equal(0, form.ListView1.Items.Count)
            Assert.Equal("-----", form.MAX_LAB.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SaveWritesHeaderStatisticsAndRows()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            form.TB_Title.Text = "Batch 7"
            form.BN_Manual.PerformClick()
            Dim file As String = Path.Combine(h.Folder, "data.csv")
            ' Answering types the path into the dialog's editable combo box before it presses
            ' Save. The file is then read from that path.
            h.Answering("Save", Sub() form.MU_Save.PerformClick(), file)
            Dim lines As String() = System.IO.File.ReadAllLines(file)
            Assert.Equal("""Batch 7""", lines(0))
            Assert.Contains("""Meter:"",""Stand-in E128B, S/N: 00000001""", lines)
            Assert.Contains("""Maximum:"",""47.00"",""nF""", lines)
            ' In the last row the number is quoted but the unit is not.
            Assert.Equal("""1"",""47.00"",nF", lines.Last())
        End Using
    End Sub

    <Fact>
    Public Sub DataIsKeptWhenTheSaveAskedForDoesNotHappen()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            form.BN_Manual.PerformClick()
            ' Yes to saving before the switch to tolerance clears the list, to a file that cannot be
            ' made: the failure is shown and the switch is undone as by Cancel.
            Dim [error] As String = Nothing
            ' There are three nested Answering calls, each with a timer that polls every open
            ' window for its own button. The innermost turns on tolerance and types a path under
            ' /proc into the save dialog. The middle one presses OK on the box that follows and
            ' returns its title. The outer one answers the prompt.
            Assert.Equal("Clear Data?", h.Answering("Yes", Sub() [error] = h.Answering("OK", Sub() h.Answering("Save", Sub() form.TOL_Rad.Checked = True, "/proc/cp2030.csv"))))
            Assert.NotNull([error])
            Assert.False(form.TOL_Rad.Checked)
            Assert.Equal(1, form.ListView1.Items.Count)
            ' Yes to saving before exit, then Cancel in the file dialog, keeps the program open.
            Assert.Equal("Exit Program?", h.Answering("Yes", Sub() h.Answering("Cancel", Sub() form.Close(), Nothing, 1)))
            Assert.True(form.Visible)
            Assert.Equal(1, form.ListView1.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SaveDialogHeldOpenKeepsPollingAndTheRows()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            form.LIM_Rad.Checked = True
            ' The two limit labels are awaited, together with a reading, before anything is
            ' recorded.
            h.WaitFor(Function() form.LIMUP_LAB.Text = "99999" AndAlso form.LIMLO_LAB.Text = "00000" AndAlso form.LB_Value1.Text <> "", 10, "the limits and a reading")
            form.BN_Manual.PerformClick()
            form.BN_Manual.PerformClick()
            Assert.Equal(2, form.ListView1.Items.Count)
            Dim file As String = Path.Combine(h.Folder, "held.csv")
            Dim polls As Integer = h.Received("STAT?")
            Dim rangesSent As Integer = h.Received("CONF:CAP")
            ' The click is queued as a user's click is, and Timer1 falls due before it is handled.
            ' The save box is held open over two WDtime intervals; a "Clear Data?" prompt on top
            ' of it is answered No and its title returned.
            Dim prompt As String = h.Answering("No", Sub() h.Answering("Save", Sub()
                                                                               form.BeginInvoke(New MethodInvoker(AddressOf form.MU_Save.PerformClick))
                                                                               Threading.Thread.Sleep(20)
                                                                               h.WaitFor(Function() System.IO.File.Exists(file), 30, "the save")
                                                                           End Sub, file, 7))
            ' Null means no No button ever appeared while the save dialog was open.
            Assert.Null(prompt)
            ' More than seven STAT? polls during the seven-second hold means polling kept running
            ' under the dialog. An unchanged CONF:CAP count means no range command was sent during
            ' that time.
            Assert.True(h.Received("STAT?") - polls > 7, "polls while the box was open 7 s: " & (h.Received("STAT?") - polls))
            Assert.Equal(rangesSent, h.Received("CONF:CAP"))
            Assert.Equal(2, form.ListView1.Items.Count)
            Dim lines As String() = System.IO.File.ReadAllLines(file)
            ' The first fields of the last two lines are the two row numbers, so both rows reached
            ' the file.
            Assert.Equal({"""1""", """2"""}, lines.Skip(lines.Length - 2).Select(Function(l) l.Split(","c)(0)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreKeptForTheNextStart()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            ' CheckBox1 unlocks the COM settings, as the last test shows. Without it the baud and
            ' data boxes are disabled.
            form.CheckBox1.Checked = True
            form.BPS_COM.SelectedIndex = 3
            form.dataset.SelectedIndex = 1
            form.TB_Company.Text = "Example Labs"
            Assert.Equal("Exit Program?", h.Answering("No", Sub() form.Close()))
            ' Setting.cfg is looked for in the harness folder, which Harness made the current
            ' directory.
            Assert.True(File.Exists(Path.Combine(h.Folder, "Setting.cfg")))
            ' Timer1 is stopped and the closed form is disposed before a second Form1 is opened,
            ' so that it loads the saved file. Harness disposes the new form through h.Form.
            form.Timer1.Enabled = False
            form.Dispose()
            h.Open()
            Assert.Equal(3, h.Form.BPS_COM.SelectedIndex)
            Assert.Equal(1, h.Form.dataset.SelectedIndex)
            Assert.Equal("Example Labs", h.Form.TB_Company.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ExitAsksSendsGtlAndEnds()
        Using h As New Harness("4.7E-08")
            ' The test executable is started with Yes, which its ExitProgram module uses to answer
            ' the exit prompt. The child inherits COM1 and the current folder that Harness set in
            ' this process.
            Dim program As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CP2030.Tests.exe") & """ Yes") With {.UseShellExecute = False})
            Assert.True(program.WaitForExit(60000), "the program ends")
            Assert.Equal(0, program.ExitCode)
            h.WaitFor(Function() h.Logged("< GTL"), 5, "GTL")
            Assert.True(File.Exists(Path.Combine(h.Folder, "Setting.cfg")))
        End Using
    End Sub

    <Fact>
    Public Sub AboutShowsTheVersion()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            ' The About box's title must equal the main window's caption.
            Assert.Equal(form.Text, h.Answering("OK", Sub() form.MU_About.PerformClick()))
        End Using
    End Sub

    <Fact>
    Public Sub HelpOpensTheHelpFileFromTheProgramsFolder()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            ' The desktop's opener stands here as a script that notes what it was asked to open.
            Dim opened As String = Path.Combine(h.Folder, "opened.txt")
            ' The script writes its first argument to opened.txt. Putting the folder first on PATH
            ' makes this script the xdg-open that is found.
            File.WriteAllText(Path.Combine(h.Folder, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > """ & opened & """" & vbLf)
            Process.Start("chmod", "+x """ & Path.Combine(h.Folder, "xdg-open") & """").WaitForExit()
            Dim search As String = Environment.GetEnvironmentVariable("PATH")
            Environment.SetEnvironmentVariable("PATH", h.Folder & ":" & search)
            Try
                form.MU_Index.PerformClick()
                ' The file is also checked for content, since the redirect may create it before
                ' echo has written anything.
                h.WaitFor(Function() File.Exists(opened) AndAlso File.ReadAllText(opened).Trim() <> "", 10, "the help file to be opened")
            Finally
                Environment.SetEnvironmentVariable("PATH", search)
            End Try
            ' HELP.chm was copied into the folder by Harness, and the opener must be given that
            ' full path.
            Assert.Equal(Path.Combine(h.Folder, "HELP.chm"), File.ReadAllText(opened).Trim())
        End Using
    End Sub

    <Fact>
    Public Sub PanelsSwitchAndComSettingsUnlock()
        Using h As New Harness("4.7E-08")
            Dim form = h.Open()
            ' Button2 and Button3 each show one panel and hide the other. The defaults button sets
            ' 9600 baud and n,8,1 once CheckBox1 has enabled the settings.
            form.Button2.PerformClick()
            Assert.True(form.GroupBox5.Visible AndAlso Not form.GroupBox1.Visible AndAlso Not form.GroupBox6.Visible)
            Assert.False(form.comset.Enabled)
            form.CheckBox1.Checked = True
            Assert.True(form.comset.Enabled)
            form.bn_default.PerformClick()
            Assert.Equal("9600", form.BPS_COM.Text)
            Assert.Equal("n,8,1", form.dataset.Text)
            form.Button3.PerformClick()
            Assert.True(form.GroupBox6.Visible AndAlso Not form.GroupBox5.Visible)
        End Using
    End Sub
End Class
