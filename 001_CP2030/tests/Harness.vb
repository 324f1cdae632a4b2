Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the meter stand-in on a free port with a reading file, points COM1 at it, and opens the
''' real Form1 in a fresh folder holding the program's files. Everything runs on the test's thread,
''' which pumps the window's messages while it waits.
''' </summary>
Friend NotInheritable Class Harness
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "cp2030-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly MeterLog As New List(Of String)
    Public Form As CP_2030.Form1
    Private ReadOnly meter As Process
    Private ReadOnly oldFolder As String = Directory.GetCurrentDirectory()

    Public Sub New(ByVal reading As String, Optional ByVal meterArgs As String = "E128B")
        Directory.CreateDirectory(Folder)
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        For Each file As String In Directory.GetFiles(here, "*.*").Where(Function(f) f.EndsWith(".bmp", StringComparison.OrdinalIgnoreCase) OrElse f.EndsWith(".chm"))
            System.IO.File.Copy(file, Path.Combine(Folder, Path.GetFileName(file)))
        Next
        SetReading(reading)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        meter = New Process()
        meter.StartInfo = New ProcessStartInfo("mono", """" & Path.Combine(here, "Meter.exe") & """ " & port & " """ & ReadingFile & """ " & meterArgs) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        AddHandler meter.OutputDataReceived, Sub(s, e)
                                                 If e.Data IsNot Nothing Then SyncLock MeterLog : MeterLog.Add(e.Data) : End SyncLock
                                             End Sub
        meter.Start()
        meter.BeginOutputReadLine()
        WaitFor(Function() Logged("listening"), 20, "the meter stand-in to start")
        Environment.SetEnvironmentVariable("COM1", "127.0.0.1:" & port)
        ' Mono's file dialog opens in its last folder, an earlier test's that is gone by now, else
        ' on the desktop, and stops at an error box where that folder is missing too.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Folder)
        Directory.SetCurrentDirectory(Folder)
    End Sub

    Public ReadOnly Property ReadingFile As String
        Get
            Return Path.Combine(Folder, "reading.txt")
        End Get
    End Property

    Public Sub SetReading(ByVal reading As String)
        System.IO.File.WriteAllText(ReadingFile, reading)
    End Sub

    Public Function Logged(ByVal text As String) As Boolean
        SyncLock MeterLog
            Return MeterLog.Any(Function(l) l.Contains(text))
        End SyncLock
    End Function

    ''' <summary>Opens the window and waits until it shows Connected and a reading.</summary>
    Public Function Open() As CP_2030.Form1
        Form = New CP_2030.Form1()
        Form.Show()
        WaitFor(Function() Form.LB_COM.Text.EndsWith("Connected") AndAlso Form.LB_Value1.Text <> "", 60, "Connected and a reading")
        Return Form
    End Function

    Public Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Double, ByVal what As String)
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not condition()
            If DateTime.Now > deadline Then Throw New TimeoutException("waited for " & what)
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
    End Sub

    ''' <summary>Lets the window run for a while.</summary>
    Public Sub Pump(ByVal seconds As Double)
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        WaitFor(Function() DateTime.Now > deadline, seconds + 1, "time")
    End Sub

    ''' <summary>
    ''' Runs an action that opens a modal box, and answers that box by pressing the button whose
    ''' text is given, holdSeconds after it was first seen; for a file dialog, fileName is typed
    ''' first. Returns the box's title.
    ''' </summary>
    Public Function Answering(ByVal button As String, ByVal action As Action, Optional ByVal fileName As String = Nothing, Optional ByVal holdSeconds As Double = 0) As String
        Return Answering(Form, button, action, fileName, holdSeconds)
    End Function

    Public Shared Function Answering(ByVal owner As System.Windows.Forms.Form, ByVal button As String, ByVal action As Action, Optional ByVal fileName As String = Nothing, Optional ByVal holdSeconds As Double = 0) As String
        Dim seen As String = Nothing
        Dim firstSeen As DateTime = DateTime.MaxValue
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each box As System.Windows.Forms.Form In Application.OpenForms.Cast(Of System.Windows.Forms.Form)().ToArray()
                                       If box Is owner OrElse Not box.Visible Then Continue For
                                       Dim controls As List(Of Control) = All(box)
                                       If fileName IsNot Nothing Then
                                           For Each c As Control In controls.Where(Function(x) TypeOf x Is ComboBox AndAlso CType(x, ComboBox).DropDownStyle = ComboBoxStyle.DropDown)
                                               c.Text = fileName
                                           Next
                                       End If
                                       Dim target As Control = controls.FirstOrDefault(Function(x) TypeOf x Is Button AndAlso x.Text.Replace("&", "") = button)
                                       If target Is Nothing Then Continue For
                                       If firstSeen = DateTime.MaxValue Then firstSeen = DateTime.Now
                                       If DateTime.Now < firstSeen.AddSeconds(holdSeconds) Then Return
                                       seen = box.Text
                                       timer.Stop()
                                       CType(target, Button).PerformClick()
                                       Return
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
            Return seen
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
    End Function

    Private Shared Function All(ByVal parent As Control) As List(Of Control)
        Dim found As New List(Of Control)
        For Each c As Control In parent.Controls
            found.Add(c)
            found.AddRange(All(c))
        Next
        Return found
    End Function

    ''' <summary>Reads, sets and calls private members of the form, for the rules behind the jobs.</summary>
    Public Shared Function Field(ByVal form As CP_2030.Form1, ByVal name As String) As Object
        Return GetType(CP_2030.Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
    End Function

    Public Shared Sub SetField(ByVal form As CP_2030.Form1, ByVal name As String, ByVal value As Object)
        GetType(CP_2030.Form1).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(form, value)
    End Sub

    Public Shared Sub [Call](ByVal form As CP_2030.Form1, ByVal name As String, ParamArray args As Object())
        GetType(CP_2030.Form1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(form, args)
    End Sub

    ''' <summary>How many command lines starting with the given text the meter has received.</summary>
    Public Function Received(Optional ByVal command As String = "") As Integer
        SyncLock MeterLog
            Return MeterLog.Where(Function(l) l.StartsWith("< " & command)).Count()
        End SyncLock
    End Function

    Public Sub StopMeter()
        meter.Kill()
        meter.WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing Then
            Form.Timer1.Enabled = False
            Form.WDtime.Enabled = False
            Form.AxMSComm1.PortOpen = False
            Form.Dispose()
        End If
        Environment.SetEnvironmentVariable("COM1", Nothing)
        Directory.SetCurrentDirectory(oldFolder)
        If Not meter.HasExited Then StopMeter()
        meter.Dispose()
        Directory.Delete(Folder, True)
    End Sub
End Class
