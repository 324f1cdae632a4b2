' Drives a capacitance meter's range selection and the form's menus: the range combo's index
' becomes command, unit and display-format fields, and a configure line goes out on the serial
' control only when the index really changes. Mouse, wheel and key handlers set the shared flags
' keyd, wheel and range1mouseb before the change handler runs. range1mouse holds the last accepted
' index, so a suppressed or cancelled choice can be put back. Changing range or closing with data
' present offers a save through MU_Save_Click, whose datasaved result decides whether data is
' cleared or the program ends. Settings go to a line-numbered text file that Read_Setting reads
' back by position.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Printing

Partial Public Class Form1
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	''' <summary>
	''' Runs as the combo's event and also when MouseUp and KeyUp call it directly; comparing
	''' SelectedIndex with range1mouse tells a real change from a repeated call for the same choice.
	''' </summary>
	Private Sub CB_Range1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CB_Range1.SelectedIndexChanged
		'''''''''''''''''''Tuning_Range changed and download to Auto''''''''''''''''''''''''''''
		Dim ret As Integer
		On Error Resume Next
		' ONCLS is set just before the Cancel path writes SelectedIndex back itself; this swallows
		' the one event that write raises and clears the flag.
		If ONCLS Then ONCLS = False : Exit Sub
		' MouseDown sets both flags, so selections made while the button is held are ignored until
		' MouseUp clears them and calls this handler again.
		If range1mouseb = True And keyd = True Then Exit Sub ''''''''''問題
		''''''''''''''''data be deleted chech'''''''''''''''''
		If datacls = False And LINKOK = True Then
			' With none of the three mode options checked nothing is asked here, and control falls
			' through to the general check below.
			If REL_Rad.Checked = False And TOL_Rad.Checked = False And LIM_Rad.Checked = False Then
			Else
				RANGE1_FOCUS = True
				' YesNo gives only Yes and No, so on this path the data is cleared unless a save asked
				' for did not happen.
				ret = MsgBox("Do you want to save data before clearing data?", MsgBoxStyle.YesNo, "Clear Data?")
				RANGE1_FOCUS = True
				If ret = MsgBoxResult.Yes Then MU_Save_Click(sender, e)
				LINKOK = False
				If ret <> MsgBoxResult.Yes Or datasaved Then DEL_DATA()
				' Jumps past the second prompt so the user is asked only once on this path.
				GoTo LoopCtr
			End If
		End If
		' LINKOK is cleared on every pass that reaches here, so the first branch runs at most once
		' each time the flag is set elsewhere.
		LINKOK = False
		''''''''''''''''data be deleted chech'''''''''''''''''
		If datacls = False And CB_Range1.SelectedIndex <> range1mouse Then
			RANGE1_FOCUS = True
			If REL_Rad.Checked = False And TOL_Rad.Checked = False And LIM_Rad.Checked = False Then GoTo LoopCtr
			' YesNoCancel adds Cancel, which puts back the previous range and keeps the data.
			ret = MsgBox("Do you want to save data before clearing data?", MsgBoxStyle.YesNoCancel, "Clear Data?")
			RANGE1_FOCUS = True
			
			If ret <> MsgBoxResult.Cancel Then
				' A running automatic measurement is stopped before data is saved or cleared.
				If AUTORUN_B Then BN_Stop_Click(sender, e)
				
				If ret = MsgBoxResult.Yes Then MU_Save_Click(sender, e)
				If ret <> MsgBoxResult.Yes Or datasaved Then DEL_DATA()
			Else
				' On Cancel range1mouse is left unchanged, and ONCLS makes the event raised by
				' restoring the index return at once.
				RANGE1_FOCUS = False
				ONCLS = True
				CB_Range1.SelectedIndex = range1mouse
				range1mouseb = True
				Exit Sub
			End If
		End If
' Each pass resets every field to defaults first; an index outside 0 to 9, such as -1, leaves
' Range1 empty and Auto1 False.
LoopCtr: 
		Range1 = ""
		Multiplier1 = ""
		Format1 = ""
		Function1 = ";CAP"
		Auto1 = False
		Config1 = "CONF:CAP"
		Unit1 = "F"
		' For example, index 3 gives Range1 " 100n", multiplier "n" and format "#00.00", so
		' SetInput sends "CONF:CAP 100n"; index 0 only sets Auto1, and "CONF:CAP" goes out with no
		' range.
		Select Case Me.CB_Range1.SelectedIndex
			Case 0
				Auto1 = True
			Case 1
				Range1 = " 1n"
				Format1 = "#000.0"
				Multiplier1 = "p"
			Case 2
				Range1 = " 10n"
				Format1 = "#0.000"
				Multiplier1 = "n"
			Case 3
				Range1 = " 100n"
				Multiplier1 = "n"
				Format1 = "#00.00"
			Case 4
				Range1 = " 1000n"
				Multiplier1 = "n"
				Format1 = "#000.0"
			Case 5
				Range1 = " 10u"
				Multiplier1 = "u"
				Format1 = "#0.000"
			Case 6
				Range1 = " 100u"
				Multiplier1 = "u"
				Format1 = "#00.00"
			Case 7
				Range1 = " 1000u"
				Multiplier1 = "u"
				Format1 = "#000.0"
			Case 8
				Range1 = " 10m"
				Multiplier1 = "m"
				Format1 = "#0.000"
			Case 9
				' The top range depends on model: E128A gets " 60m", every other value " 200m".
				If model = "E128B" Then 'E128B
					Range1 = " 200m"
				ElseIf model = "E128A" Then 'E128A
					Range1 = " 60m"
				Else
					Range1 = " 200m"
				End If
				Multiplier1 = "m"
				Format1 = "#00.00"
		End Select
		' Only a changed index sends a command, so the repeated calls from MouseUp and KeyUp for
		' the same choice resend nothing.
		If range1mouse <> Me.CB_Range1.SelectedIndex Then
			RANGE1_FOCUS = True

			gtime = True
			range_clickb = True
			
			SetInput(Config1, Range1)

			TOL_LAB.Text = ""
			RANGE1_FOCUS = False
		End If
		' Stored as the baseline for the next comparison and for the Cancel and wheel paths that
		' put the index back.
		range1mouse = Me.CB_Range1.SelectedIndex

		range1mouseb = True
	End Sub
	
	
	''' <summary>
	''' Writes config, range and CRLF to the serial control only when the port is open and Xon_Xoff
	''' is 0; an Xon_Xoff of 1 becomes 3 first, so that call and later ones send nothing.
	''' </summary>
	Private Sub SetInput(ByVal config As String, ByVal range As String)
		On Error GoTo Err_OpenPort

		If Xon_Xoff = 1 Then Xon_Xoff = 3
		
		'''''''''''''''''drop down状態　初期設定、キーを押したときを除く''''''''''''''''
		If CB_Range1.DroppedDown = True And wheel = True Or keyd = True Then Exit Sub
		If config = "" Then Exit Sub
		If AxMSComm1.PortOpen = True Then
			If Xon_Xoff = 0 Then AxMSComm1.Output = config & range & vbCrLf
		End If
		
		Exit Sub

' Any error in the send closes the port and sets Connected to 3.
Err_OpenPort: 
		
		AxMSComm1.PortOpen = False
		Connected = 3
		Exit Sub
		
	End Sub
	
	Private Sub MU_Exit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MU_Exit.Click
		On Error Resume Next
		' The sender here is the menu item, not Me, so Form1_Closing never touches the Nothing
		' passed as its event arguments.
		Call Form1_Closing(sender, Nothing)
	End Sub
	
	
	Private Sub MU_Index_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MU_Index.Click
		On Error Resume Next
		box = True
		' Mono starts no viewer for a data file itself, so on Unix the desktop's opener is asked.
		If Path.DirectorySeparatorChar = "/"c Then
			' AppPath is joined straight to the file name, so it must end with a separator; the
			' quotes keep a path with spaces as one argument.
			System.Diagnostics.Process.Start("xdg-open", """" & AppPath & "HELP.chm""")
		Else
			System.Diagnostics.Process.Start(AppPath & "HELP.chm")
		End If
	End Sub
	
	
	Private Sub MU_About_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MU_About.Click
		On Error Resume Next
		' Japan selects which of two messages is shown; both paths set box after the dialog
		' closes.
		If Japan = True Then
			MsgBox("The software   Version 1.00" & vbCrLf & "Copyright (c) 2006 BRILAVEL E.E. CORPORATION. All rights reserved.", MsgBoxStyle.OkOnly, Me.Text)
			box = True
			Exit Sub
		End If
		MsgBox("The software   Version 1.00" & vbCrLf & "Copyright (c) 2006 Example Labs. All rights reserved.", MsgBoxStyle.OkOnly, Me.Text)
		box = True
		
	End Sub
	
	''' <summary>
	''' On key release the box keeps only digit characters; a digit, Delete or Backspace key leaves
	''' the text untouched when it is exactly 5 characters long.
	''' </summary>
	Private Sub LIMLO_LAB_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles LIMLO_LAB.KeyUp
		On Error Resume Next
		Dim key As Integer
		Dim strt As String
		Dim digits As String
		Dim i As Long
		key = e.KeyCode
		Select Case key
            Case System.Windows.Forms.Keys.Tab
                Exit Sub
            Case System.Windows.Forms.Keys.Delete, System.Windows.Forms.Keys.Back, System.Windows.Forms.Keys.NumPad0 To System.Windows.Forms.Keys.NumPad9, System.Windows.Forms.Keys.D0 To System.Windows.Forms.Keys.D9
                If (Len(LIMLO_LAB.Text) = 5) Then   'Input Check
                    Exit Sub
                End If
		End Select
		' Mid is 1-based; each non-digit becomes an empty string, so "12a3" is rebuilt as "123".
		For i = 1 To Len(Me.LIMLO_LAB.Text)
			strt = Mid(Me.LIMLO_LAB.Text, i, 1)
			If strt = "0" Or strt = "1" Or strt = "2" Or strt = "3" Or strt = "4" Or strt = "5" Or strt = "6" Or strt = "7" Or strt = "8" Or strt = "9" Then
			Else
				strt = ""
			End If
			digits = digits & strt
		Next i
		LIMLO_LAB.Text = digits
	End Sub
	
	
	''' <summary>
	''' The same digit-only filter as the lower-limit box, applied to the upper-limit box.
	''' </summary>
	Private Sub LIMUP_LAB_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles LIMUP_LAB.KeyUp
		On Error Resume Next
		Dim key As Integer
		Dim strt As String
		Dim digits As String
		Dim i As Long
		key = e.KeyCode
		Select Case key
			Case System.Windows.Forms.Keys.Tab
				Exit Sub
			Case System.Windows.Forms.Keys.Delete, System.Windows.Forms.Keys.Back, System.Windows.Forms.Keys.NumPad0 To System.Windows.Forms.Keys.NumPad9, System.Windows.Forms.Keys.D0 To System.Windows.Forms.Keys.D9, e.KeyValue > 36 And e.KeyValue < 41
				If (Len(Me.LIMUP_LAB.Text) = 5) Then 'Input Check
					Exit Sub
				End If
		End Select
		For i = 1 To Len(Me.LIMUP_LAB.Text)
			strt = Mid(Me.LIMUP_LAB.Text, i, 1)
			If strt = "0" Or strt = "1" Or strt = "2" Or strt = "3" Or strt = "4" Or strt = "5" Or strt = "6" Or strt = "7" Or strt = "8" Or strt = "9" Then
			Else
				strt = ""
			End If
			digits = digits & strt
		Next i
		LIMUP_LAB.Text = digits
	End Sub
	
	''' <summary>
	''' Every key path ends in CheckBuffer: Input_Clear and UpDateAveTime label the same line, so
	''' the clear and update routes do the same work.
	''' </summary>
	Private Sub TB_Buffer_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TB_Buffer.KeyUp
		On Error Resume Next
		' Val reads leading numeric text, so "-12.7x" gives 12 after Abs and Fix, and an empty box
		' gives 0.
		Dim cc As Integer = CInt(System.Math.Abs(Fix(Val(Me.TB_Buffer.Text))))
		Dim key As Integer
		key = e.KeyCode
		Select Case key
			Case System.Windows.Forms.Keys.Tab
				GoTo UpDateAveTime
			Case System.Windows.Forms.Keys.Delete
			Case System.Windows.Forms.Keys.Back
			Case System.Windows.Forms.Keys.NumPad0 To System.Windows.Forms.Keys.NumPad9, System.Windows.Forms.Keys.D0 To System.Windows.Forms.Keys.D9, System.Windows.Forms.Keys.Left To System.Windows.Forms.Keys.Down
				If cc > 65515 Then GoTo Input_Clear
            Case Else
                GoTo Input_Clear
        End Select
		
		If cc = 0 Then GoTo Input_Clear
		GoTo UpDateAveTime
		
Input_Clear: 
UpDateAveTime: 
		Call CheckBuffer()
		
	End Sub	
	
	''' <summary>
	''' datasaved is cleared first and set only after every row is written and the file closed; the
	''' range-change and closing handlers test it after calling this.
	''' </summary>
	Private Sub MU_Save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MU_Save.Click
		On Error Resume Next
		Dim ans_file As String
		Dim obj As StreamWriter
		Dim comma As String
		Dim adtxt As String
		Dim lothtxt As String
		Dim tolrangetxt As String
		Dim txt_L As String
		Dim j As Integer
		Dim maxj As Integer
		Dim Tmp As String
		datasaved = False
		SaveFileDialog1.FileName = "Default"
		If SaveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
			ans_file = SaveFileDialog1.FileName
		Else
			Exit Sub
		End If
		
		' Opens with the system default code page and overwrites any existing file; with Resume
		' Next a failed open leaves obj as Nothing.
		obj = New StreamWriter(ans_file, False, System.Text.Encoding.Default)
		' A file that cannot be opened is reported, and datasaved stays False.
		If obj Is Nothing Then
			MsgBox(Information.Err.Description, MsgBoxStyle.Exclamation)
			Exit Sub
		End If
		
		' European mode uses semicolons as the field separator, since its values carry decimal
		' commas.
		comma = IIf(Europe, ";", ",")
		obj.Write("""" & TB_Title.Text & """" & vbCrLf)
		obj.Write("-------------------------" & vbCrLf)
		obj.Write("""Company:""" & comma & """" & TB_Company.Text & """" & vbCrLf)
		obj.Write("""Operator:""" & comma & """" & TB_Operator.Text & """" & vbCrLf)
		obj.Write("""Meter:""" & comma & """" & Instrument & """" & vbCrLf)
		obj.Write(vbCrLf)
		
		obj.Write("""Maximum:""" & comma & """" & MAX_LAB.Text & """" & comma & """" & max_unit1_LAB.Text & """" & vbCrLf)
		obj.Write("""Minimum:""" & comma & """" & MIN_LAB.Text & """" & comma & """" & MIN_unit1_LAB.Text & """" & vbCrLf)
		obj.Write("""Average:""" & comma & """" & avge_lab.Text & """" & comma & """" & avge_unit.Text & """" & vbCrLf)
		If offset_lab.Text <> "-----" Then
			' Splits "value unit" at the first space, so "1.23 nF" gives "1.23 " and "nF"; with no
			' space InStr is 0, giving "" and the whole text.
			adtxt = Mid(offset_lab.Text, 1, InStr(offset_lab.Text, " "))
			txt_L = VB.Right(offset_lab.Text, Len(offset_lab.Text) - InStr(offset_lab.Text, " "))
			obj.Write("""Relative:""" & comma & """" & adtxt & """" & comma & """" & txt_L & """" & vbCrLf)
		Else
			obj.Write("""Relative:""" & comma & """" & offset_lab.Text & """" & vbCrLf)
		End If
		
        If hilimit_lab.Text <> "-----" Then
            lothtxt = Mid(hilimit_lab.Text, 1, InStr(hilimit_lab.Text, " "))
            txt_L = VB.Right(hilimit_lab.Text, Len(hilimit_lab.Text) - InStr(hilimit_lab.Text, " "))
            obj.Write("""" & Label17.Text & """" & comma & """" & lothtxt & """" & comma & """" & txt_L & """" & vbCrLf)
        Else
            obj.Write("""" & Label17.Text & """" & comma & """" & hilimit_lab.Text & """" & vbCrLf)
        End If

        If lolimit_lab.Text <> "-----" Then
            ' A "TOL Range:" row is written as one field; any other label has its value split like
            ' the rows above.
            If Label20.Text <> "TOL Range:" Then
                tolrangetxt = Mid(lolimit_lab.Text, 1, InStr(lolimit_lab.Text, " "))
                txt_L = VB.Right(lolimit_lab.Text, Len(lolimit_lab.Text) - InStr(lolimit_lab.Text, " "))
                obj.Write("""" & Label20.Text & """" & comma & """" & tolrangetxt & """" & comma & """" & txt_L & """" & vbCrLf)
            Else
                obj.Write("""" & Label20.Text & """" & comma & """" & lolimit_lab.Text & """" & vbCrLf)
            End If
        Else
            obj.Write("""" & Label20.Text & """" & comma & """" & lolimit_lab.Text & """" & vbCrLf)
        End If
        obj.Write("""Quantity:""" & comma & """" & amount_lab.Text & """" & vbCrLf)
        obj.Write("""Yield Rate:""" & comma & """" & yield_lab.Text & """" & vbCrLf)
        obj.Write(vbCrLf)
        obj.Write(vbCrLf)
        obj.Write("""Date:""" & comma & """" & System.DateTime.Now() & """" & vbCrLf)
        obj.Write(vbCrLf)
        obj.Write("""Index""" & comma & """Value""" & comma & """Unit""" & comma & """Result""" & comma & vbCrLf)
        maxj = ListView1.Items.Count - 1
        For j = 0 To maxj

            obj.Write("""" & ListView1.Items.Item(j).SubItems(0).Text & """")
            Tmp = ListView1.Items.Item(j).SubItems(1).Text
            ' The overload markers -OL and OL are replaced by ±9.9E+37 in the list view too, so
            ' those rows stay changed after saving.
            If Tmp = "-OL" Then
                Tmp = "-9.90000000E+37"
                If Europe Then
                    Tmp = "-9,90000000E+37"
                End If
                ListView1.Items.Item(j).SubItems(1).Text = Tmp
            End If
            If Tmp = "OL" Then
                Tmp = "+9.90000000E+37"
                If Europe Then
                    Tmp = "+9,90000000E+37"
                End If
                ListView1.Items.Item(j).SubItems(1).Text = Tmp
            End If


            obj.Write(Math.SplitText(ListView1.Items.Item(j).SubItems(1).Text, comma))

            ' An empty result column ends the row after the unit; otherwise the result is added as
            ' a fourth field.
            If ListView1.Items.Item(j).SubItems(3).Text = "" Then
                obj.Write(comma)
                obj.Write(ListView1.Items.Item(j).SubItems(2).Text & vbCrLf)
            Else
                obj.Write(comma)
                obj.Write(ListView1.Items.Item(j).SubItems(2).Text)
                obj.Write(comma)
                obj.Write(ListView1.Items.Item(j).SubItems(3).Text & vbCrLf)
            End If
        Next j
        obj.Close()
        obj = Nothing
        datasaved = True
    End Sub
	
	''' <summary>
	''' Also called directly from Exit with a menu item as sender; e.Cancel is set only when the
	''' form itself is the sender.
	''' </summary>
	Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
		On Error Resume Next
		Dim ret As Integer
		
		' The timer is stopped during the dialogs and started again only when the program stays
		' open.
		WDtime.Enabled = False
		' When Connected is 1 and ReDo is already True the handler returns at once; in any other
		' state but 1, ReDo is set True until the end.
		If Connected = 1 Then
			If ReDo = True Then Exit Sub
		Else
			ReDo = True
		End If
		
		' Settings are written before the question, so even a cancelled close saves them.
		Save_Setting(SettingFile)
		If ListView1.Items.Count > 0 Then
			ret = MsgBox("Do you want to save data before exiting the program?", MsgBoxStyle.YesNoCancel, "Exit Program?")
		Else
			ret = MsgBox("Do you want to exit the program?", MsgBoxStyle.YesNo, "Exit Program?")
			
			' The two-button answer is mapped onto the three-button cases: Yes means exit without
			' saving, No means stay.
			If ret = MsgBoxResult.Yes Then
				ret = MsgBoxResult.No
			Else
				ret = MsgBoxResult.Cancel
				
			End If
		End If
		box = True
		Select Case ret
			Case MsgBoxResult.Cancel
				If sender Is Me Then e.Cancel = True
			Case MsgBoxResult.Yes
				Call MU_Save_Click(sender, e)
				' A cancelled or failed save keeps the program open, as Cancel does.
				If Not datasaved Then
					If sender Is Me Then e.Cancel = True
				Else
					' GTL is sent to the meter before End stops the process at once.
					If AxMSComm1.PortOpen = True Then AxMSComm1.Output = "GTL" & vbCrLf
					End
				End If
			Case MsgBoxResult.No
				If AxMSComm1.PortOpen = True Then AxMSComm1.Output = "GTL" & vbCrLf
				End
		End Select
		' Reached only when the program stays open.
		ReDo = False
		
		WDtime.Enabled = True
		
	End Sub
	
	Private Sub Read_Setting(ByVal file1 As String)
		'============= Read Setup data from SPG file ===============================================================
		On Error Resume Next
		Dim reader As StreamReader
		Dim content As String
		reader = New StreamReader(file1, System.Text.Encoding.Default)
		content = ""
		content = reader.ReadToEnd
		reader.Close()
		reader = Nothing
		' CRLF is folded to CR so that one Split on CR yields one entry per line.
		content = Replace(content, vbCrLf, vbCr)
		strAry1 = content.Split(vbCr)
		Text = strAry1(0)
		CB_COM.SelectedIndex = Val(strAry1(1))
		BPS_COM.SelectedIndex = Val(strAry1(2))
		dataset.SelectedIndex = Val(strAry1(3))
		TB_Buffer.Text = strAry1(6)
		TB_Title.Text = strAry1(7)
		TB_Company.Text = strAry1(8)
		TB_Operator.Text = strAry1(9)
		DBCScode = strAry1(12) = "±"
	End Sub
	
	
	Private Sub Save_Setting(ByVal file1 As String)
		On Error Resume Next
		Dim writer As StreamWriter
		' The file under AppPath is overwritten; the trailing numbers give each line's index for
		' Read_Setting.
		writer = New StreamWriter(AppPath & file1, False, System.Text.Encoding.Default)
		writer.Write(Text & vbCrLf) '0
		writer.Write(CStr(CB_COM.SelectedIndex) & vbCrLf) '1
		writer.Write(CStr(BPS_COM.SelectedIndex) & vbCrLf) '2
		writer.Write(CStr(dataset.SelectedIndex) & vbCrLf) '3
		writer.Write(vbCrLf) '4
		writer.Write(vbCrLf) '5
		writer.Write(TB_Buffer.Text & vbCrLf) '6
		writer.Write(TB_Title.Text & vbCrLf) '7
		writer.Write(TB_Company.Text & vbCrLf) '8
		writer.Write(TB_Operator.Text & vbCrLf) '9
		writer.Write(vbCrLf) '10
		writer.Write(vbCrLf) '11
		writer.Write("±" & vbCrLf) '12
		writer.Close()
		writer = Nothing
	End Sub
	
	
	''' <summary>
	''' Wheel scrolling is undone by restoring the last accepted index; the change event that
	''' follows finds it equal to range1mouse and sends nothing.
	''' </summary>
	Private Sub CB_Range1_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CB_Range1.MouseWheel
		
		range1mouseb = True
		wheel = True
		CB_Range1.SelectedIndex = range1mouse
	End Sub
	
	Private Sub CB_Range1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CB_Range1.MouseDown
		keyd = True
		wheel = False
		range1mouseb = True
	End Sub
	
	Private Sub CB_Range1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CB_Range1.MouseUp
		range1mouseb = False
		keyd = False
		wheel = False
		' With the flags cleared, the change handler is run here so a choice made with the mouse
		' is applied on release.
		Call CB_Range1_SelectedIndexChanged(sender, e)
		
	End Sub
	
	Private Sub CB_Range1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles CB_Range1.KeyUp
		wheel = False
		' KeyValues 37 to 40 are the arrow keys; only their release clears keyd and applies the
		' selection, so after any other key SetInput keeps exiting.
		If e.KeyValue > 36 And e.KeyValue < 41 Then
			keyd = False
			Call CB_Range1_SelectedIndexChanged(sender, e)
		End If
	End Sub
	
	Private Sub CB_Range1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles CB_Range1.KeyDown
		' Set on every key press, so SetInput sends nothing until an arrow key's KeyUp clears it.
		keyd = True
	End Sub
	
	''' <summary>
	''' DoEvents here and in Move lets queued messages run while the form paints or moves.
	''' </summary>
	Private Sub Form1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        System.Windows.Forms.Application.DoEvents()
		
	End Sub
	
	Private Sub Form1_Move(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Move
        System.Windows.Forms.Application.DoEvents()
		
	End Sub
#End Region 
End Class
