' Stand-in for the capacitance meter on the far end of the serial line (a device, not rebuilt).
' It answers the program's commands, as Serve and Answer below read them, over TCP on 127.0.0.1, one
' connection after another, keeping its state across connections. Its reading, in farads or
' "OL", is read again from a text file at every FETC?, so a run can change it.
' Usage: mono Meter.exe PORT READING-FILE [E128B|E128A] [lowbat]
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class Program
    ' Full scale and resolution of the fixed ranges, in the order of CONF:CAP's arguments.
    Private ReadOnly names As String() = {"1n", "10n", "100n", "1000n", "10u", "100u", "1000u", "10m", "200m"}
    Private Shared ReadOnly Resolutions As Double() = {0.0000000000001, 0.000000000001, 0.00000000001, 0.0000000001, 0.000000001, 0.00000001, 0.0000001, 0.000001, 0.00001}
    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

    Private ReadOnly readingFile As String
    Private ReadOnly model As String
    Private ReadOnly lowBattery As Boolean
    Private autoRange As Boolean = True
    Private range As Integer = 8
    Private func As String = ""
    Private nullOn As Boolean
    Private lastReading As String = ""
    Private offset, reference As Double
    Private tolerance As Integer = 5
    Private slot As Integer = 1
    Private ReadOnly upper(25), lower(25) As Integer

    Public Sub New(ByVal readingFile As String, ByVal model As String, ByVal lowBattery As Boolean)
        Me.readingFile = readingFile
        Me.model = model
        Me.lowBattery = lowBattery
        If model = "E128A" Then names(8) = "60m"
        For i As Integer = 0 To 25
            upper(i) = 99999
        Next
    End Sub

    Public Shared Sub Main(ByVal args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Meter.exe PORT READING-FILE [E128B|E128A] [lowbat]")
            Environment.Exit(2)
        End If
        Dim meter As New Program(args(1), If(args.Length > 2, args(2), "E128B"), args.Length > 3 AndAlso args(3) = "lowbat")
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("meter " & meter.model & " listening on 127.0.0.1:" & args(0))
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                meter.Serve(client.GetStream())
            End Using
        Loop
    End Sub

    ''' <summary>Answers one connection, line by line, until the program closes it.</summary>
    Private Sub Serve(ByVal stream As Stream)
        Dim line As New StringBuilder()
        Dim buffer(1023) As Byte
        Do
            Dim count As Integer
            Try
                count = stream.Read(buffer, 0, buffer.Length)
            Catch ex As IOException
                Return
            End Try
            If count = 0 Then Return
            For Each c As Char In Latin1.GetString(buffer, 0, count)
                If c = vbCr OrElse c = vbLf Then
                    If line.Length > 0 Then
                        Console.WriteLine("< " & line.ToString())
                        Dim reply As String = Execute(line.ToString())
                        line.Clear()
                        If reply <> "" Then
                            Dim bytes As Byte() = Latin1.GetBytes(reply)
                            Try
                                stream.Write(bytes, 0, bytes.Length)
                            Catch ex As IOException
                                Return
                            End Try
                        End If
                    End If
                Else
                    line.Append(c)
                End If
            Next
        Loop
    End Sub

    ''' <summary>Runs the commands of one line, joined by ";", and returns their replies, each ending in CR LF.</summary>
    Public Function Execute(ByVal line As String) As String
        Dim replies As New StringBuilder()
        For Each command As String In line.Split(";"c)
            Dim reply As String = Answer(command.Trim())
            If reply IsNot Nothing Then replies.Append(reply & vbCrLf)
        Next
        Return replies.ToString()
    End Function

    ''' <summary>The reply to one command, Nothing for a command that gets none, "*E01" for one not understood.</summary>
    Private Function Answer(ByVal command As String) As String
        Dim space As Integer = command.IndexOf(" "c)
        Dim head As String = If(space < 0, command, command.Substring(0, space)).ToUpperInvariant()
        Dim arg As String = If(space < 0, "", command.Substring(space + 1).Trim())
        Select Case head
            Case "" : Return Nothing
            Case "CAL:MOD?" : Return model & ",1.00"
            Case "*IDN?" : Return "Stand-in," & model & ",00000001,1.00"
            Case "LLO", "GTL", "TRIG:SOUR" : Return Nothing
            Case "STAT?" : Return Status()
            Case "FETC?"
                Dim value As Double = Measure()
                Return Number(If(nullOn AndAlso System.Math.Abs(value) < 1.0E+37, value - offset, value))
            Case "CONF?"
                Return """CAP " & FullScale(range).ToString("+0.000000E+00", CultureInfo.InvariantCulture) & "," &
                    Resolutions(range).ToString("+0.000000E+00", CultureInfo.InvariantCulture) & """"
            Case "CONF:CAP"
                If arg = "" Then
                    autoRange = True
                    Return Nothing
                End If
                Dim index As Integer = Array.IndexOf(names, arg.ToLowerInvariant())
                If index < 0 Then Return "*E01"
                autoRange = False
                range = index
                Return Nothing
            Case "CALC:FUNC"
                Dim name As String = arg.ToUpperInvariant()
                If name <> "NULL" AndAlso (model <> "E128B" OrElse (name <> "TOL" AndAlso name <> "LIM")) Then Return "*E01"
                Dim value As Double = Measure()
                If name = "NULL" Then offset = value
                If name = "TOL" Then reference = value
                ' Tolerance and limit hold the range the reading is in, as the program's LOCKRANGE expects.
                If name <> "NULL" Then autoRange = False
                ' Relative (NULL) stays on beside tolerance or limit, as the program's grading expects.
                If name = "NULL" Then nullOn = True Else func = name
                Return Nothing
            Case "CALC:NULL:STAT", "CALC:TOL:STAT", "CALC:LIM:STAT"
                If arg.ToUpperInvariant() = "OFF" AndAlso head.Contains(":" & func & ":") Then func = ""
                If arg.ToUpperInvariant() = "OFF" AndAlso head = "CALC:NULL:STAT" Then nullOn = False
                Return Nothing
            Case "CALC:NULL:OFFS?" : Return Number(offset)
            Case "CALC:TOL:BASE?" : Return Number(reference)
            Case "CALC:TOL:RANG"
                If Array.IndexOf(New String() {"1", "5", "10", "20"}, arg) < 0 Then Return "*E01"
                tolerance = Integer.Parse(arg)
                Return Nothing
            Case "CALC:LIM:MODE?" : Return slot.ToString("00")
            Case "CALC:LIM:MODE"
                If Not Integer.TryParse(arg, slot) OrElse slot < 1 OrElse slot > 25 Then slot = 1 : Return "*E01"
                Return Nothing
            Case "CALC:LIM:UPP?" : Return upper(SlotOf(arg)).ToString("00000")
            Case "CALC:LIM:LOW?" : Return lower(SlotOf(arg)).ToString("00000")
            Case "CALC:LIM:UPP", "CALC:LIM:LOW"
                Dim parts As String() = arg.Split(","c)
                Dim limit As Integer
                If parts.Length <> 2 OrElse Not Integer.TryParse(parts(1), limit) OrElse limit < 0 OrElse limit > 99999 Then Return "*E01"
                If head = "CALC:LIM:UPP" Then upper(SlotOf(parts(0))) = limit Else lower(SlotOf(parts(0))) = limit
                Return Nothing
            Case Else : Return "*E01"
        End Select
    End Function

    Private Function SlotOf(ByVal text As String) As Integer
        Dim n As Integer
        If Integer.TryParse(text, n) AndAlso n >= 1 AndAlso n <= 25 Then Return n
        Return slot
    End Function

    ''' <summary>
    ''' Reads the file, picks the range in auto and rounds to its resolution; a value beyond the
    ''' range, or "OL", is overload (+/-9.9E+37).
    ''' </summary>
    Private Function Measure() As Double
        ' A file caught empty while it is being rewritten keeps the last reading.
        Dim text As String = ""
        Try
            text = File.ReadAllText(readingFile).Trim()
        Catch ex As IOException
        End Try
        If text = "" Then text = lastReading
        lastReading = text
        Dim value As Double
        If Not Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
            Return If(text.StartsWith("-"), -9.9E+37, 9.9E+37)
        End If
        If autoRange Then
            range = 0
            While range < 8 AndAlso System.Math.Abs(value) > FullScale(range)
                range += 1
            End While
        End If
        If System.Math.Abs(value) > FullScale(range) Then Return If(value < 0, -9.9E+37, 9.9E+37)
        Return System.Math.Round(value / Resolutions(range)) * Resolutions(range)
    End Function

    Private Function FullScale(ByVal index As Integer) As Double
        If index = 8 Then Return If(model = "E128A", 0.06, 0.2)
        Return Resolutions(index) * 10000.0
    End Function

    ''' <summary>The 23-character status: REL, LIM and its result, TOL and its result, low battery, auto range.</summary>
    Private Function Status() As String
        Dim s As Char() = New String("0"c, 23).ToCharArray()
        Dim value As Double = Measure()
        Dim overload As Boolean = System.Math.Abs(value) >= 1.0E+37
        If nullOn Then s(2) = "1"c
        If func = "LIM" Then
            s(3) = "1"c
            Dim counts As Double = System.Math.Round(value / Resolutions(range))
            s(4) = If(overload AndAlso value < 0 OrElse counts < lower(slot), "2"c, If(overload OrElse counts > upper(slot), "3"c, "1"c))
        End If
        If func = "TOL" Then
            s(5) = "1"c
            s(6) = If(Not overload AndAlso reference <> 0 AndAlso System.Math.Abs(value - reference) <= System.Math.Abs(reference) * tolerance / 100.0, "1"c, "2"c)
        End If
        If lowBattery Then s(19) = "1"c
        If autoRange Then s(21) = "1"c
        Return New String(s)
    End Function

    Private Shared Function Number(ByVal value As Double) As String
        Return value.ToString("+0.00000000E+00;-0.00000000E+00", CultureInfo.InvariantCulture)
    End Function
End Class
