Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Builds the window: the port strip, the display and result groups on the left, the three
    ''' panels (Input, COM, Report) that Button1 to Button3 switch on the right, and the record
    ''' group across the bottom.
    ''' </summary>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu(Me.components)
        Me.MenuItem1 = New System.Windows.Forms.MenuItem("&File")
        Me.MU_Save = New System.Windows.Forms.MenuItem("&Save")
        Me.MenuItem3 = New System.Windows.Forms.MenuItem("-")
        Me.MU_Exit = New System.Windows.Forms.MenuItem("E&xit")
        Me.MenuItem4 = New System.Windows.Forms.MenuItem("&Help")
        Me.MU_Index = New System.Windows.Forms.MenuItem("&Index")
        Me.MenuItem7 = New System.Windows.Forms.MenuItem("-")
        Me.MU_About = New System.Windows.Forms.MenuItem("&About")
        Me.MenuItem1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MU_Save, Me.MenuItem3, Me.MU_Exit})
        Me.MenuItem4.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MU_Index, Me.MenuItem7, Me.MU_About})
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1, Me.MenuItem4})
        Me.MU_Save.Enabled = False
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.SaveFileDialog1.Filter = "CSV files (*.csv)|*.csv|All files (*.*)|*.*"
        Me.SaveFileDialog1.DefaultExt = "csv"
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer1.Interval = 10
        Me.WDtime = New System.Windows.Forms.Timer(Me.components)
        Me.WDtime.Interval = 3000
        Me.xoffTime = New System.Windows.Forms.Timer(Me.components)
        Me.xoffTime.Interval = 3000
        Me.AxMSComm1 = New AxMSCommLib.AxMSComm()
        Me.components.Add(Me.AxMSComm1)

        ' Port strip: always shown and never disabled, so a port can be chosen while disconnected.
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.LB_COM = New System.Windows.Forms.Label()
        Me.CB_COM = New System.Windows.Forms.ComboBox()
        Put(Me, Me.GroupBox7, "Communication", 8, 4, 380, 50)
        Put(Me.GroupBox7, Me.CB_COM, "", 34, 18, 68, 21)
        Put(Me.GroupBox7, Me.LB_COM, "Port", 8, 22, 364, 18)
        Me.CB_COM.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CB_COM.Items.AddRange(New Object() {"COM1", "COM2", "COM3", "COM4", "COM5", "COM6", "COM7", "COM8"})
        Me.CB_COM.BringToFront()

        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Put(Me, Me.Button1, "Input", 400, 16, 90, 28)
        Put(Me, Me.Button2, "COM", 496, 16, 90, 28)
        Put(Me, Me.Button3, "Report", 592, 16, 90, 28)

        ' Display: the reading, its unit, the port and battery icons and the mode flags.
        Me.GroupBox10 = New System.Windows.Forms.GroupBox()
        Me.LB_Instrument = New System.Windows.Forms.Label()
        Me.LB_Value1 = New System.Windows.Forms.Label()
        Me.LB_unit1 = New System.Windows.Forms.Label()
        Me.RS232 = New System.Windows.Forms.Label()
        Me.BAT = New System.Windows.Forms.Label()
        Me.REL_S = New System.Windows.Forms.Label()
        Me.TOL_S = New System.Windows.Forms.Label()
        Me.LIM_S = New System.Windows.Forms.Label()
        Put(Me, Me.GroupBox10, "Display", 8, 58, 380, 128)
        Put(Me.GroupBox10, Me.LB_Instrument, "", 10, 18, 360, 16)
        Put(Me.GroupBox10, Me.LB_Value1, "", 10, 34, 260, 56)
        Put(Me.GroupBox10, Me.LB_unit1, "", 276, 46, 96, 36)
        Put(Me.GroupBox10, Me.RS232, "", 10, 96, 40, 24)
        Put(Me.GroupBox10, Me.BAT, "", 56, 96, 40, 24)
        Put(Me.GroupBox10, Me.REL_S, "REL", 120, 100, 40, 18)
        Put(Me.GroupBox10, Me.TOL_S, "TOL", 166, 100, 40, 18)
        Put(Me.GroupBox10, Me.LIM_S, "LIM", 212, 100, 40, 18)
        Me.LB_Value1.Font = New System.Drawing.Font("Times New Roman", 36.0!, System.Drawing.FontStyle.Bold)
        Me.LB_Value1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.LB_unit1.Font = New System.Drawing.Font("Times New Roman", 20.0!, System.Drawing.FontStyle.Bold)
        Me.BAT.Visible = False

        ' Results of the relative, tolerance and limit modes.
        Me.GroupBox11 = New System.Windows.Forms.GroupBox()
        Me.limhi = New System.Windows.Forms.PictureBox()
        Me.REL_LAB = New System.Windows.Forms.Label()
        Me.limlo = New System.Windows.Forms.PictureBox()
        Me.TOL_LAB = New System.Windows.Forms.Label()
        Me.LONG_LAB = New System.Windows.Forms.Label()
        Me.UPNG_LAB = New System.Windows.Forms.Label()
        Put(Me, Me.GroupBox11, "Result", 8, 190, 380, 190)
        Put(Me.GroupBox11, Me.limhi, "", 10, 20, 40, 30)
        Put(Me.GroupBox11, Me.REL_LAB, "", 56, 18, 314, 34)
        Put(Me.GroupBox11, Me.limlo, "", 10, 64, 40, 30)
        Put(Me.GroupBox11, Me.TOL_LAB, "", 56, 56, 314, 80)
        Put(Me.GroupBox11, Me.LONG_LAB, "", 56, 140, 120, 40)
        Put(Me.GroupBox11, Me.UPNG_LAB, "", 190, 140, 120, 40)
        Me.REL_LAB.Font = New System.Drawing.Font("Times New Roman", 16.0!, System.Drawing.FontStyle.Bold)
        For Each hidden As System.Windows.Forms.Control In New System.Windows.Forms.Control() {Me.limhi, Me.REL_LAB, Me.limlo, Me.TOL_LAB, Me.LONG_LAB, Me.UPNG_LAB}
            hidden.Visible = False
        Next

        ' Panel 1, Input: mode, range, tolerance and limit settings.
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox9 = New System.Windows.Forms.GroupBox()
        Me.GP_Control = New System.Windows.Forms.GroupBox()
        Me.REL_Rad = New System.Windows.Forms.CheckBox()
        Me.TOL_Rad = New System.Windows.Forms.CheckBox()
        Me.LIM_Rad = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.CB_Range1 = New System.Windows.Forms.ComboBox()
        Me.TOL_FORM = New System.Windows.Forms.GroupBox()
        Me.TOL_RANGE = New System.Windows.Forms.ComboBox()
        Me.LIM_FORM2 = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.LIM_MODE = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.LIMUP_LAB = New System.Windows.Forms.TextBox()
        Me.LIMSET_UP = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.LIMLO_LAB = New System.Windows.Forms.TextBox()
        Me.LIMSET_LO = New System.Windows.Forms.Button()
        Put(Me, Me.GroupBox1, "Input", 400, 52, 390, 328)
        Put(Me.GroupBox1, Me.GroupBox9, "Mode", 8, 16, 374, 304)
        Put(Me.GroupBox9, Me.GP_Control, "Function", 8, 16, 358, 84)
        Put(Me.GP_Control, Me.REL_Rad, "REL", 10, 20, 60, 22)
        Put(Me.GP_Control, Me.TOL_Rad, "TOL", 80, 20, 60, 22)
        Put(Me.GP_Control, Me.LIM_Rad, "LIM", 150, 20, 60, 22)
        Put(Me.GP_Control, Me.Label5, "Range:", 10, 54, 56, 18)
        Put(Me.GP_Control, Me.CB_Range1, "", 70, 50, 130, 21)
        Me.CB_Range1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Put(Me.GroupBox9, Me.TOL_FORM, "Tolerance range", 8, 104, 358, 52)
        Put(Me.TOL_FORM, Me.TOL_RANGE, "", 10, 20, 90, 21)
        Me.TOL_RANGE.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Put(Me.GroupBox9, Me.LIM_FORM2, "Limit", 8, 160, 358, 136)
        Put(Me.LIM_FORM2, Me.Label6, "Limit No.:", 10, 24, 76, 18)
        Put(Me.LIM_FORM2, Me.LIM_MODE, "", 90, 20, 60, 21)
        Me.LIM_MODE.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Put(Me.LIM_FORM2, Me.Label3, "Upper (counts):", 10, 60, 100, 18)
        Put(Me.LIM_FORM2, Me.LIMUP_LAB, "", 114, 56, 70, 21)
        Put(Me.LIM_FORM2, Me.LIMSET_UP, "Set", 192, 54, 60, 25)
        Put(Me.LIM_FORM2, Me.Label4, "Lower (counts):", 10, 96, 100, 18)
        Put(Me.LIM_FORM2, Me.LIMLO_LAB, "", 114, 92, 70, 21)
        Put(Me.LIM_FORM2, Me.LIMSET_LO, "Set", 192, 90, 60, 25)
        Me.LIMUP_LAB.MaxLength = 5
        Me.LIMLO_LAB.MaxLength = 5

        ' Panel 2, COM: the line settings, locked until CheckBox1 is ticked.
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.comset = New System.Windows.Forms.GroupBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.BPS_COM = New System.Windows.Forms.ComboBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.dataset = New System.Windows.Forms.ComboBox()
        Me.bn_default = New System.Windows.Forms.Button()
        Put(Me, Me.GroupBox5, "COM", 400, 52, 390, 328)
        Put(Me.GroupBox5, Me.CheckBox1, "Change settings", 10, 22, 160, 22)
        Put(Me.GroupBox5, Me.comset, "Settings", 10, 50, 370, 120)
        Put(Me.comset, Me.Label13, "Baud rate:", 10, 26, 80, 18)
        Put(Me.comset, Me.BPS_COM, "", 96, 22, 90, 21)
        Me.BPS_COM.Items.AddRange(New Object() {"2400", "4800", "9600", "19200"})
        Put(Me.comset, Me.Label21, "Data format:", 10, 56, 80, 18)
        Put(Me.comset, Me.dataset, "", 96, 52, 90, 21)
        Me.dataset.Items.AddRange(New Object() {"n,8,1", "e,8,1", "o,8,1", "n,7,2", "e,7,1", "o,7,1"})
        Me.BPS_COM.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.dataset.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Put(Me.comset, Me.bn_default, "Default", 96, 84, 90, 26)
        Me.GroupBox5.Visible = False

        ' Panel 3, Report: the header lines written by File > Save.
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TB_Title = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TB_Company = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TB_Operator = New System.Windows.Forms.TextBox()
        Me.LB_Note2 = New System.Windows.Forms.Label()
        Put(Me, Me.GroupBox6, "Report", 400, 52, 390, 328)
        Put(Me.GroupBox6, Me.GroupBox8, "Saved file header", 10, 20, 370, 150)
        Put(Me.GroupBox8, Me.Label7, "Title:", 10, 26, 70, 18)
        Put(Me.GroupBox8, Me.TB_Title, "", 86, 22, 270, 21)
        Put(Me.GroupBox8, Me.Label8, "Company:", 10, 56, 70, 18)
        Put(Me.GroupBox8, Me.TB_Company, "", 86, 52, 270, 21)
        Put(Me.GroupBox8, Me.Label9, "Operator:", 10, 86, 70, 18)
        Put(Me.GroupBox8, Me.TB_Operator, "", 86, 82, 270, 21)
        Put(Me.GroupBox8, Me.LB_Note2, "Written at the top of the file saved with File > Save.", 10, 116, 350, 18)
        Me.GroupBox6.Visible = False

        ' Record: the list, its buttons, the buffer size and the statistics.
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.LN_Index = New System.Windows.Forms.ColumnHeader()
        Me.Primary = New System.Windows.Forms.ColumnHeader()
        Me.list_unit = New System.Windows.Forms.ColumnHeader()
        Me.result = New System.Windows.Forms.ColumnHeader()
        Me.BN_Manual = New System.Windows.Forms.Button()
        Me.BN_Stop = New System.Windows.Forms.Button()
        Me.BN_Clear = New System.Windows.Forms.Button()
        Me.auto_record = New System.Windows.Forms.CheckBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.TB_Buffer = New System.Windows.Forms.TextBox()
        Put(Me, Me.GroupBox4, "Record", 8, 384, 782, 228)
        Put(Me.GroupBox4, Me.ListView1, "", 10, 20, 400, 198)
        Me.LN_Index.Text = "Index"
        Me.Primary.Text = "Value"
        Me.Primary.Width = 110
        Me.list_unit.Text = "Unit"
        Me.result.Text = "Result"
        Me.ListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.LN_Index, Me.Primary, Me.list_unit, Me.result})
        Me.ListView1.View = System.Windows.Forms.View.Details
        Me.ListView1.FullRowSelect = True
        Me.ListView1.GridLines = True
        Put(Me.GroupBox4, Me.BN_Manual, "Manual", 420, 18, 74, 26)
        Put(Me.GroupBox4, Me.BN_Stop, "Stop", 500, 18, 74, 26)
        Put(Me.GroupBox4, Me.BN_Clear, "Clear", 580, 18, 74, 26)
        Put(Me.GroupBox4, Me.auto_record, "Auto record", 664, 20, 110, 22)
        Me.BN_Manual.Enabled = False
        Me.BN_Stop.Enabled = False
        Me.BN_Clear.Enabled = False
        Me.auto_record.Enabled = False
        Put(Me.GroupBox4, Me.Label11, "Buffer (1-65515):", 420, 54, 110, 18)
        Put(Me.GroupBox4, Me.TB_Buffer, "65515", 534, 50, 70, 21)

        Me.Label1 = New System.Windows.Forms.Label()
        Me.MAX_LAB = New System.Windows.Forms.Label()
        Me.max_unit1_LAB = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.MIN_LAB = New System.Windows.Forms.Label()
        Me.MIN_unit1_LAB = New System.Windows.Forms.Label()
        Me.aver_lab = New System.Windows.Forms.Label()
        Me.avge_lab = New System.Windows.Forms.Label()
        Me.avge_unit = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.amount_lab = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.offset_lab = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.hilimit_lab = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.lolimit_lab = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.yield_lab = New System.Windows.Forms.Label()
        Dim rows As System.Windows.Forms.Label()() = {
            New System.Windows.Forms.Label() {Me.Label1, Me.MAX_LAB, Me.max_unit1_LAB},
            New System.Windows.Forms.Label() {Me.Label2, Me.MIN_LAB, Me.MIN_unit1_LAB},
            New System.Windows.Forms.Label() {Me.aver_lab, Me.avge_lab, Me.avge_unit},
            New System.Windows.Forms.Label() {Me.Label10, Me.amount_lab},
            New System.Windows.Forms.Label() {Me.Label12, Me.offset_lab},
            New System.Windows.Forms.Label() {Me.Label17, Me.hilimit_lab},
            New System.Windows.Forms.Label() {Me.Label20, Me.lolimit_lab},
            New System.Windows.Forms.Label() {Me.Label14, Me.yield_lab}}
        Dim captions As String() = {"Maximum:", "Minimum:", "Average:", "Quantity:", "Relative:", " Hi Limit:", " Lo Limit:", "Yield Rate:"}
        For i As Integer = 0 To rows.Length - 1
            Put(Me.GroupBox4, rows(i)(0), captions(i), 420, 82 + 17 * i, 90, 16)
            Put(Me.GroupBox4, rows(i)(1), "-----", 514, 82 + 17 * i, 120, 16)
            If rows(i).Length > 2 Then Put(Me.GroupBox4, rows(i)(2), "", 638, 82 + 17 * i, 50, 16)
        Next

        Me.ClientSize = New System.Drawing.Size(800, 620)
        Me.Menu = Me.MainMenu1
        Me.Text = "Capacitance Meter"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    End Sub

    Private Shared Sub Put(ByVal parent As System.Windows.Forms.Control, ByVal child As System.Windows.Forms.Control, ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
        child.Text = text
        child.SetBounds(x, y, width, height)
        parent.Controls.Add(child)
    End Sub

#End Region

End Class
