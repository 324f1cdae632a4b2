' Defines the program's entry point and the form's construction and disposal, and declares the
' controls and class-level state that the rest of the partial Form1 class works with. Main starts
' a message loop on a new Form1, and the constructor builds the designer controls. The controls
' include an MSComm ActiveX control and several timers, and System.IO.Ports is imported alongside
' them. The many flags, strings and arrays declared here hold shared state between the form's
' event handlers and start at their default values: False, 0 or Nothing.
Option Strict Off
Option Explicit On

Imports AxMSCommLib
Imports System.IO.Ports
Imports Microsoft.Win32
Imports System
Imports System.Threading

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form 設計工具產生的程式碼 "

    ''' <summary>
    ''' Windows Forms and hosted ActiveX controls such as AxMSComm1 need a single-threaded
    ''' apartment, so this attribute must stay on the entry point.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        ' Run blocks until this form closes, so code after it would run only at shutdown.
        Application.Run(New Form1())
    End Sub

    Public Sub New()
        ' The base Form must be constructed before InitializeComponent creates and attaches the
        ' child controls.
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed components are released only on an explicit Dispose; a finalizer-driven call
        ' skips them and goes straight to the base class.
        If disposing Then
            ' The container exists only if the designer created one, so it is checked before use.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base call runs on both paths, so the window handle and the controls added to the
        ' form are released either way.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses elsewhere bind to these controls, and reassigning one of
    ''' these fields moves its handlers to the new object.
    ''' </summary>
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents auto_record As System.Windows.Forms.CheckBox
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents MU_Save As System.Windows.Forms.MenuItem
    Friend WithEvents MU_Exit As System.Windows.Forms.MenuItem
    Friend WithEvents MU_Index As System.Windows.Forms.MenuItem
    Friend WithEvents MU_About As System.Windows.Forms.MenuItem
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents xoffTime As System.Windows.Forms.Timer
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents CB_COM As System.Windows.Forms.ComboBox
    Friend WithEvents LB_COM As System.Windows.Forms.Label
    ''' <summary>
    ''' AxMSCommLib is the interop wrapper that hosts the MSComm ActiveX serial control inside the
    ''' form.
    ''' </summary>
    Friend WithEvents AxMSComm1 As AxMSCommLib.AxMSComm
    Friend WithEvents WDtime As System.Windows.Forms.Timer

#End Region

#Region "宣告變數"
    ''' <summary>
    ''' With no As clause, each constant takes its type from its literal, so all four are String;
    ''' the symbols depend on the source file's encoding being kept.
    ''' </summary>
    Const Degree = "°"      ''=通用
    Const PulsMinus = "±"
    Const Mu = "µ"
    Const Omega = "Ω"

    ''' <summary>
    ''' In VB.NET the As clause applies to every name in the list, so Mode0, Range0 and Multiplier0
    ''' are all String, and the same holds for each multi-name Dim below.
    ''' </summary>
    Dim Mode0, Range0, Multiplier0 As String
    Dim Unit0, Format0 As String
    Dim TimeMemo, OriginText As String
    Dim Instrument As String    ' TOOL NAME
    Dim AppPath As String
    ''' <summary>
    ''' VB array bounds are upper indices, so this holds 22 elements, 0 through 21, as do TimeAry
    ''' and FrequencyAry.
    ''' </summary>
    Dim ProgramAry(21) As String    'UPDATE
    Dim Mode1, Range1, Multiplier1 As String
    Dim Unit1, Format1 As String
    Dim Function1 As String    'UPDATE 
    Dim Config1 As String       ' UPDATE
    Dim Imode1 As String
    Dim sysdb As String
    Dim system99 As Boolean
    Dim a, b As String
    Dim Env As String
    Dim errimpact As String
    ''' <summary>
    ''' These start as Nothing and must be assigned an array before they are indexed.
    ''' </summary>
    Dim strAry, strAry1, settingAry, STAT_FETC_CONF As System.Array       ' UPDATE 
    Dim Auto1, Auto2, StartRecord, datacls, UserMove As Boolean
    Dim range1mouseb, ReDo, mous, DBCScode, Europe, Japan As Boolean
    Dim system279, windows32 As Boolean
    ''' <summary>
    ''' VB names are case-insensitive, so within this class err names this Boolean field rather than
    ''' the Err object.
    ''' </summary>
    Dim err, gtime, posi, posiok As Boolean
    Dim autook, autook3 As Boolean
    Dim TimeAry(21) As Integer   'UPDATE
    Dim FrequencyAry(21) As Integer   'UPDATE
    ''' <summary>
    ''' Class-level Dim members are Private, the same access that limit_val declares explicitly
    ''' further down.
    ''' </summary>
    Dim timesys, timesys1 As Double
    Dim key, box, loopkey, loopkey1, errordata1, wheel, keyd As Boolean
    Dim Connected, PosiCode As Integer
    Dim PrePosi, offlink, onlink, range1mouse As Integer
    ''' <summary>
    ''' Decimal keeps displayed and recorded readings free of binary rounding, unlike the Double
    ''' fields above.
    ''' </summary>
    Dim ValueDisp1 As Decimal
    Dim ValueRec1 As Decimal
    Dim RecordTime As Double
    Dim rest As Boolean
    ''' <summary>
    ''' Long is a 64-bit integer in VB.NET, so sec1time and the other Long fields can hold much
    ''' larger counts than Integer.
    ''' </summary>
    Dim sec1time As Long
    Dim ProgramTime As Integer
    Dim osInfo As OperatingSystem
    Dim loopRotary1 As Boolean


#Region "   連線 "
    ''' <summary>
    ''' Starts at 0 until code sets it.
    ''' </summary>
    Dim chief_state As Long
    Dim inputdata, idn_str, mod_str, temp_str, stat_str, fetc1_str, fetc2_str As String
    Dim conf1_str, conf2_str, sour_str As String
    Dim idn_b, mod_b, temp_b, stat_b, fetc1_b, fetc2_b, conf1_b, conf2_b As Boolean
    Dim sour_b, cls_dataerror As Boolean
    Dim delay_b As Boolean
    Dim delay_t, vblf_runtime As Long
    Dim inputloop As Long
    Dim rotary_b As Boolean
    ''' <summary>
    ''' The square brackets make lock an escaped identifier, so it must be written as [lock]
    ''' wherever the name alone would be ambiguous.
    ''' </summary>
    Dim [lock] As Long
    Dim DOLOOP As Boolean
    Dim Xon_Xoff As Long
    Dim RANGEAUTO As String

    ''' <summary>
    ''' These Integer fields start at 0.
    ''' </summary>
    Dim exp, exp1 As Integer
#End Region

    Dim model As String
    Dim rel_str, rel_str_base, tol_str, tol_str_base As String
    Dim FUNC_B As Boolean
    Dim FUNC_T As String
    Dim LIMMODE_B, LIMUP_B, LIMLO_B As Boolean
    Dim LIMUP_t, LIMLO_t, LIMMODE As String
    Dim inputmin, inputmax As String
    Dim limsetup_b, limsetlo_b, limopen_b As Boolean
    Dim AUTORUN_B As Boolean
    ''' <summary>
    ''' Doubles that default to 0.0.
    ''' </summary>
    Dim AUTOVAL1, AUTOVAL2, AUTOVAL, AUTOBASE As Double
    Dim AUTORUN_ONE As Boolean
    Dim BASE_UNIT, result_str As String
    Dim automun As Boolean
    Dim unit_r As String
    Dim strRange1 As String
    Private limit_val As Long
    ''' <summary>
    ''' These controls are created by field initializers, which run in the constructor after
    ''' MyBase.New and before InitializeComponent, so they exist before any designer code runs.
    ''' </summary>
    Public CB_Amplitude As New ComboBox()   'UPDATE
    Public CB_Frequency As New ComboBox()   'UPDATE
    Public NU_Duty As New NumericUpDown()   'UPDATE
    Public NU_Time1 As New NumericUpDown()  'UPDATE
    Dim avge_do, avge_do1 As Double
    Dim avgevalue, avgeunit As String
    ''' <summary>
    ''' Long counters that start at 0.
    ''' </summary>
    Dim tol_stat, tol1_stat, lim_stat, lim1_stat As Long
    Dim errorSN, PASSSN As Long
    Dim LOCKRANGE_B, bo_rel As Boolean
    Dim bo_tol, bo_lim As Boolean
    Dim voltolstr, LowBStr As String
    Dim RANGE1_FOCUS As Boolean
    ''' <summary>
    ''' Starts False until code sets it.
    ''' </summary>
    Dim LINKOK As Boolean
    Dim ONCLS As Boolean
    Dim REL_CLICKB, TOL_CLICKB, LIM_CLICKB As Boolean
    Dim range_clickb As Boolean
    Dim wdtime_on As Boolean
    Dim DISP_FETC1_STR As String
    Dim comfailed, nodata, onesqu As Boolean
    ' Set by MU_Save_Click once the file is written; False after a cancelled or failed save.
    Dim datasaved As Boolean
    ''' <summary>
    ''' These controls are also WithEvents, so their Handles clauses bind the same way as the
    ''' designer fields above.
    ''' </summary>
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox11 As System.Windows.Forms.GroupBox
    Friend WithEvents LONG_LAB As System.Windows.Forms.Label
    Friend WithEvents UPNG_LAB As System.Windows.Forms.Label
    Friend WithEvents limlo As System.Windows.Forms.PictureBox
    Friend WithEvents limhi As System.Windows.Forms.PictureBox
    Friend WithEvents TOL_LAB As System.Windows.Forms.Label
    Friend WithEvents LN_Index As System.Windows.Forms.ColumnHeader
    Friend WithEvents REL_LAB As System.Windows.Forms.Label
    Friend WithEvents GroupBox10 As System.Windows.Forms.GroupBox
    Friend WithEvents LIM_S As System.Windows.Forms.Label
    Friend WithEvents TOL_S As System.Windows.Forms.Label
    Friend WithEvents REL_S As System.Windows.Forms.Label
    Friend WithEvents BAT As System.Windows.Forms.Label
    Friend WithEvents RS232 As System.Windows.Forms.Label
    Friend WithEvents LB_unit1 As System.Windows.Forms.Label
    Friend WithEvents LB_Value1 As System.Windows.Forms.Label
    Friend WithEvents avge_unit As System.Windows.Forms.Label
    Friend WithEvents amount_lab As System.Windows.Forms.Label
    Friend WithEvents avge_lab As System.Windows.Forms.Label
    Friend WithEvents aver_lab As System.Windows.Forms.Label
    Friend WithEvents offset_lab As System.Windows.Forms.Label
    Friend WithEvents MIN_unit1_LAB As System.Windows.Forms.Label
    Friend WithEvents max_unit1_LAB As System.Windows.Forms.Label
    Friend WithEvents hilimit_lab As System.Windows.Forms.Label
    Friend WithEvents MIN_LAB As System.Windows.Forms.Label
    Friend WithEvents MAX_LAB As System.Windows.Forms.Label
    Friend WithEvents bn_default As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GP_Control As System.Windows.Forms.GroupBox
    Friend WithEvents LIM_Rad As System.Windows.Forms.CheckBox
    Friend WithEvents TOL_Rad As System.Windows.Forms.CheckBox
    Friend WithEvents REL_Rad As System.Windows.Forms.CheckBox
    Friend WithEvents CB_Range1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TOL_FORM As System.Windows.Forms.GroupBox
    Friend WithEvents TOL_RANGE As System.Windows.Forms.ComboBox
    Friend WithEvents lolimit_lab As System.Windows.Forms.Label
    Friend WithEvents LIM_FORM2 As System.Windows.Forms.GroupBox
    Friend WithEvents dataset As System.Windows.Forms.ComboBox
    Friend WithEvents LIM_MODE As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents LIMSET_LO As System.Windows.Forms.Button
    Friend WithEvents LIMSET_UP As System.Windows.Forms.Button
    Friend WithEvents LIMUP_LAB As System.Windows.Forms.TextBox
    Friend WithEvents LIMLO_LAB As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents TB_Buffer As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents BN_Clear As System.Windows.Forms.Button
    Friend WithEvents LB_Instrument As System.Windows.Forms.Label
    Friend WithEvents BN_Stop As System.Windows.Forms.Button
    Friend WithEvents GroupBox9 As System.Windows.Forms.GroupBox
    Friend WithEvents BN_Manual As System.Windows.Forms.Button
    Friend WithEvents Primary As System.Windows.Forms.ColumnHeader
    Friend WithEvents list_unit As System.Windows.Forms.ColumnHeader
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox8 As System.Windows.Forms.GroupBox
    Friend WithEvents LB_Note2 As System.Windows.Forms.Label
    Friend WithEvents TB_Operator As System.Windows.Forms.TextBox
    Friend WithEvents TB_Company As System.Windows.Forms.TextBox
    Friend WithEvents BPS_COM As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents yield_lab As System.Windows.Forms.Label
    Friend WithEvents TB_Title As System.Windows.Forms.TextBox
    Friend WithEvents result As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents comset As System.Windows.Forms.GroupBox

#End Region

End Class
