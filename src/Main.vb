' Drives a firmware download form. On load it puts the product PID string and the CPU and FPGA
' images from resources into FirmwareRscTexts, sets up the buttons and looks for a COM port whose
' PID matches, polling with TimerSearchUSBComPort until one does. The write, read and version
' buttons each save and disable every control, run boot-loader calls (enter, a write or read per
' part, exit), then restore the saved Enabled states. The timers only stop themselves and set or
' clear shared flags (Wait, ComStatus, PortOpenWait), while the serial events fill RxBuffer or
' record a COM_STS error.
Option Explicit On

Imports System.IO
Imports System.Threading


Friend Class Main

  ''' <summary>
  ''' Set True just before Timer1 is started and cleared by Timer1_Tick; the DoEvents loops in
  ''' ButtonGo_Click and ButtonRead_Click spin until it turns False.
  ''' </summary>
  Public Wait As Boolean
  ''' <summary>
  ''' Number of write passes started in the current ButtonGo_Click run, shown in txtContinueDisplay
  ''' and reset to 0 on each click.
  ''' </summary>
  Public continueCounter As Integer
  ''' <summary>
  ''' Timer1 interval in milliseconds for the pause before entering the boot loader; Main_Load sets
  ''' 20000, i.e. 20 seconds.
  ''' </summary>
  Public waitTimeModeChange As Integer

  Public Sub New()
    MyBase.New()

    'Microsoft Windows Form デザイナのサポートに必要な呼び出しです。
    InitializeComponent()

  End Sub

  '
  '------------------------------------------------------------
  '　関数名：Main_Load
  '　機能　：初期処理
  '------------------------------------------------------------
  Private Sub Main_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
    '＜フォームタイトル＞
    Me.Text = STR_CAPTION

    'データのアップデート作業

    '製品依存文字列
    FirmwareRscTexts.PID_Num = "PID_0825"

    ' PID_Num, set just above, is the text each detected port's PID is searched for in
    ' RefleshComPortSetting and PortNumber_SelectedIndexChanged.
    FirmwareRscTexts.PID_Data = My.Resources.rscZTX_M02RC.PID_0825

    ' CPU 
    FirmwareRscTexts.Cpu = My.Resources.rscZTX_M02RC.ztx_cpu_BI_1_000_121226a

    ' FPGA
    FirmwareRscTexts.Fpga = My.Resources.rscZTX_M02RC.ZTX_HH_FPGA_BI_V1_00_121128AA
    'DSP
    FirmwareRscTexts.Dsp = Nothing
    '
    AppFolder = System.IO.Directory.GetCurrentDirectory

    ' Shared port-handling flags are reset before any communication starts.
    PortCloseRequest = False
    PortOpenRetry = 0

    'ProgressBarの設定
    With ProgressBar1
      ' Hidden at value 0 until a write or read begins; those handlers switch it to Marquee style
      ' while they wait.
      .Value = 0
      .Visible = False
      .Step = 1
    End With

    '-----Button制御
    ButtonExit.Enabled = True
    ' Go, Read Version and Read stay disabled until RefleshComPortSetting finds a port whose PID
    ' matches.
    ButtonGo.Enabled = False
    ButtonReadVersion.Enabled = False
    ButtonRead.Enabled = False
    ButtonRead.Visible = False
    '-----
    CheckBoxCPU.Enabled = False
    CheckBoxDSP.Enabled = False
    CheckBoxEEPROM.Enabled = False
    CheckBoxFPGA.Enabled = False

    '　ドラッグ＆ドロップできるようにする
    Me.AllowDrop = True

    Call subInitParameter()
    ' Starts in normal mode: debug controls hidden, form height 170, DebugMode False.
    Call ChangeDebugMode(False)

    waitTimeModeChange = 20000

    Call basFileOpen.CheckPackageFolder()

    ' Fills PortNumber and sets ButtonGo.Enabled, which decides below whether the port search
    ' timer must run.
    Call RefleshComPortSetting()

    If ButtonGo.Enabled = True Then
      TimerSearchUSBComPort.Stop()
    Else
      ' No matching port yet: each tick calls RefleshComPortSetting again and the timer stops
      ' itself once ButtonGo becomes enabled.
      TimerSearchUSBComPort.Start()
    End If

  End Sub

  '
  '------------------------------------------------------------
  '　関数名：TimeOut_Tick
  '　機能　：通信時Time out判断
  '------------------------------------------------------------
  Private Sub TimeOut_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TimeOut.Tick
    ' Stopping first makes the timeout fire once per Start; TIMEOUT is left in the shared
    ' ComStatus.
    TimeOut.Stop()
    ComStatus = basComm.COM_STS.TIMEOUT
  End Sub

  '
  '------------------------------------------------------------
  '　関数名：Timer1_Tick
  '　機能　：処理待ちタイマー
  '------------------------------------------------------------
  Private Sub Timer1_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer1.Tick
    ' One-shot: clearing Wait releases the DoEvents loop that started Timer1.
    Timer1.Stop()
    Wait = False
  End Sub

  '
  '------------------------------------------------------------
  '　関数名：SerialPort1_DataReceived
  '　機能　：Serial受信
  '------------------------------------------------------------
  Private Sub SerialPort1_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived

    ' SerialPort raises DataReceived on a secondary thread, so this handler touches only the port
    ' and the shared RxBuffer and RxReceivedCount, never a control.
    If SerialPort1.IsOpen Then
      'Data receive event

      Do While SerialPort1.BytesToRead
        ' RxReceivedCount never goes past UBound(RxBuffer) + 1; bytes beyond that are read and dropped.
        If RxReceivedCount <= UBound(RxBuffer) Then
          RxBuffer(RxReceivedCount) = SerialPort1.ReadByte()
          RxReceivedCount += 1
        Else
          SerialPort1.ReadByte()
        End If
      Loop
    End If

  End Sub

  '
  '------------------------------------------------------------
  '　関数名：SerialPort1_ErrorReceived
  '　機能　：Serialエラー
  '------------------------------------------------------------
  Private Sub SerialPort1_ErrorReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles SerialPort1.ErrorReceived
    Dim ERR_MESSAGE As String

    ' Each listed SerialError maps to its COM_STS value; any other type leaves ComStatus
    ' unchanged.
    Select Case e.EventType
      Case IO.Ports.SerialError.Frame
        ComStatus = basComm.COM_STS.FRAMING_ERROR
        ERR_MESSAGE = "Framing error"
      Case IO.Ports.SerialError.Overrun
        ComStatus = basComm.COM_STS.OVERRUN_ERROR
        ERR_MESSAGE = "Overrun error"
      Case IO.Ports.SerialError.RXOver
        ComStatus = basComm.COM_STS.RX_OVER_ERROR
        ERR_MESSAGE = "RX Over error"
      Case IO.Ports.SerialError.RXParity
        ComStatus = basComm.COM_STS.PARITY_ERROR
        ERR_MESSAGE = "RX Parity error"
      Case IO.Ports.SerialError.TXFull
        ComStatus = basComm.COM_STS.TX_FULL_ERROR
        ERR_MESSAGE = "TX Full error"
      Case Else
        ERR_MESSAGE = "Unkwon error"
    End Select

    ' The port is closed on every error event; an exception while closing is caught so the handler
    ' does not throw.
    Try
      If SerialPort1.IsOpen Then
        SerialPort1.Close()
      End If
    Catch caughtException As Exception
      If DebugMode = True Then
        Call basComm.subCommunicationLogWrite(LOG_TYPE.WRITE_STRING, e.EventType.ToString)
      End If
    End Try

    ' The error type is written to the communication log only in debug mode.
    If DebugMode = True Then
      Call basComm.subCommunicationLogWrite(LOG_TYPE.WRITE_STRING, e.EventType.ToString)
    End If
  End Sub


  ''' <summary>
  ''' 書込みボタンが押された時
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Private Sub ButtonGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonGo.Click
    ' Parallel arrays: enabled_status(I) holds the Enabled state saved for control_items(I),
    ' restored after a successful run.
    Dim control_items() As Control
    Dim enabled_status() As Boolean
    Dim I As Integer

    ' Re-checks ports right before starting, so a port that has vanished or no longer matches
    ' disables ButtonGo and ends the click here.
    RefleshComPortSetting()

    If ButtonGo.Enabled = False Then
      If SubMsg(MSG.UNABLECONNECT, "") = System.Windows.Forms.DialogResult.OK Then
      End If
      TimerSearchUSBComPort.Start()
      Exit Sub
    End If

    ' Only an explicit No cancels; any other reply goes on with the write.
    If SubMsg(MSG.PREMIT_SEND, "") = System.Windows.Forms.DialogResult.No Then
      Exit Sub
    End If

    '通信ログの取得
    If DebugMode = True Then
      ' Debug runs start a fresh log file tagged with the current time.
      Call subCommunicationLogWrite(LOG_TYPE.MAKE_NEW_FILE, System.DateTime.Now.ToString)
    End If

    'すべてのコントロールを列挙する
    control_items = GetAllControls(Me)

    '各コントロールのEnabledプロパティを保存する
    ReDim enabled_status(UBound(control_items))
    For I = UBound(control_items) To 0 Step -1
      enabled_status(I) = control_items(I).Enabled
      control_items(I).Enabled = False
    Next I

    ' After everything is disabled, the message label and the continue option are re-enabled so
    ' progress text stays readable and cbxContinue can be unticked to stop repeating after the
    ' current pass.
    LabelMsg.Enabled = True

    cbxContinue.Enabled = True '2013.4.4
    gbxContinueOption.Enabled = True '2013.4.4

    ProgressBar1.Visible = True
    ProgressBar1.Value = 0
    continueCounter = 0
    Me.Cursor = Cursors.WaitCursor

    'Wait for EZTER LOADER
    ProgressBar1.Style = ProgressBarStyle.Marquee

    ' In normal mode the label counts steps out of 9: "1 / 9" here and "9 / 9" on success.
    If DebugMode = True Then
      LabelMsg.Text = ""

    Else
      LabelMsg.Text = "1 / 9"
    End If

    ' Blocks for waitTimeModeChange ms (20000, i.e. 20 s) while DoEvents keeps the form
    ' responsive; Timer1_Tick clears Wait to end the loop.
    Wait = True
    Timer1.Interval = waitTimeModeChange
    Timer1.Start()

    Do While Wait = True
      Application.DoEvents()
    Loop

    Do
      continueCounter = continueCounter + 1
      Me.txtContinueDisplay.Text = continueCounter.ToString

      ' Each pass enters the boot loader, writes the checked CPU, FPGA and DSP images in that
      ' order, then leaves the boot loader.
      If subEnterBootLoader() = False Then
        ' On failure the run ends only when the FAIL message returns OK; the controls disabled
        ' above then stay disabled except ButtonExit.
        If SubMsg(MSG.FAIL, "") = System.Windows.Forms.DialogResult.OK Then
          Me.Cursor = Cursors.Default
          With ProgressBar1
            .Visible = False
            .Value = 0
          End With
          ButtonExit.Enabled = True
          LabelMsg.Text = ""
          Exit Sub
        End If
      End If

      ' A part is written only when its box is checked and its image was loaded.
      If (CheckBoxCPU.CheckState = System.Windows.Forms.CheckState.Checked) And Not FirmwareRscTexts.Cpu Is Nothing Then
        'CPUだけ書き込みたいときの為にIf文を挿入
        If subWriteMainCpu(FirmwareRscTexts.Cpu, DummyCpuFileNameForDebugMode) = False Then
          If SubMsg(MSG.FAIL, "") = System.Windows.Forms.DialogResult.OK Then
            Me.Cursor = Cursors.Default
            With ProgressBar1
              .Visible = False
              .Value = 0
            End With
            ButtonExit.Enabled = True
            LabelMsg.Text = ""
            Exit Sub
          End If
        End If
      End If

      If (CheckBoxFPGA.CheckState = System.Windows.Forms.CheckState.Checked) And Not FirmwareRscTexts.Fpga Is Nothing Then
        'FPGAだけ書き込みたいときの為にIf文を挿入
        If subWriteFPGA(FirmwareRscTexts.Fpga, DummyFpgaFileNameForDebugMode) = False Then
          If SubMsg(MSG.FAIL, "") = System.Windows.Forms.DialogResult.OK Then
            Me.Cursor = Cursors.Default
            With ProgressBar1
              .Visible = False
              .Value = 0
            End With
            ButtonExit.Enabled = True
            LabelMsg.Text = ""
            Exit Sub
          End If
        End If
      End If

      ' FirmwareRscTexts.Dsp is set to Nothing in Main_Load, so with the current resources this
      ' step is skipped.
      If (CheckBoxDSP.CheckState = System.Windows.Forms.CheckState.Checked) And Not FirmwareRscTexts.Dsp Is Nothing Then
        'DSPだけ書き込みたいときの為にIf文を挿入
        If subWriteDSP(FirmwareRscTexts.Dsp, DummyDspFileNameForDebugMode) = False Then
          If SubMsg(MSG.FAIL, "") = System.Windows.Forms.DialogResult.OK Then
            Me.Cursor = Cursors.Default
            With ProgressBar1
              .Visible = False
              .Value = 0
            End With
            ButtonExit.Enabled = True
            LabelMsg.Text = ""
            Exit Sub
          End If
        End If
      End If


      'ボード初期化
      If subExitBootLoader() = False Then
        If SubMsg(MSG.FAIL, "") = System.Windows.Forms.DialogResult.OK Then
          Me.Cursor = Cursors.Default
          With ProgressBar1
            .Visible = False
            .Value = 0
          End With
          ButtonExit.Enabled = True
          LabelMsg.Text = ""
          Exit Sub
        End If
      End If

    Loop While cbxContinue.Checked



    ' Reached once a pass ends with cbxContinue unchecked; when it was never checked, this follows
    ' a single pass.
    With ProgressBar1
      .Visible = False
      .Value = 0
    End With

    If DebugMode = True Then
      LabelMsg.Text = ""
    Else
      LabelMsg.Text = "9 / 9"
    End If

    Me.Cursor = Cursors.Default
    Call SubMsg(MSG.COMPLETE_SEND, "")
    Application.DoEvents()
    ' Restores every control's saved Enabled state, including Go and Read, which
    ' RefleshComPortSetting may have set during the run.
    For I = 0 To UBound(control_items)
      control_items(I).Enabled = enabled_status(I)
    Next I
    ButtonGo.Focus()
  End Sub


  '
  '------------------------------------------------------------
  '　関数名：ButtonExit_Click
  '　機能　：標準出力ボタンクリック処理でEXIT
  '------------------------------------------------------------
  Private Sub ButtonExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonExit.Click
    Me.Close()
  End Sub

  Private Sub LabelPortSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LabelPortSelect.Click
    ' Clicking the port label forces a new port search.
    RefleshComPortSetting()
  End Sub

  Private Sub TimerSearchUSBComPort_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerSearchUSBComPort.Tick

    RefleshComPortSetting()

    ' Polling ends once a matching port is found; ButtonGo.Enabled is the marker
    ' RefleshComPortSetting sets.
    If ButtonGo.Enabled = True Then
      TimerSearchUSBComPort.Stop()
    End If

  End Sub

  Private Sub RefleshComPortSetting()
    Dim I As Integer
    Dim found As Boolean

    found = False
    ' The list is rebuilt from DWLPort after GetUseComNo; when DWLPort is Nothing, both the list
    ' and the three action buttons are disabled.
    Call GetUseComNo()

    PortNumber.Items.Clear()
    If DWLPort Is Nothing = False Then

      For I = 0 To UBound(DWLPort)
        PortNumber.Items.Add(DWLPort(I).PortNo & "  [" & DWLPort(I).PID & "]")
      Next I

      PortNumber.Enabled = True
      ' Defaults to the first port; setting SelectedIndex also raises
      ' PortNumber_SelectedIndexChanged.
      PortNumber.SelectedIndex = 0

      If Not FirmwareRscTexts.PID_Num Is Nothing Then
        For I = 0 To UBound(DWLPort)

          ' PID_Num is upper-cased before searching, e.g. a port with PID 0825 is found inside
          ' PID_0825 and selected; the first match wins.
          If FirmwareRscTexts.PID_Num.ToUpper.Contains(DWLPort(I).PID) And Not DWLPort(I).PID Is "" Then
            PortNumber.SelectedIndex = I
            found = True
            Exit For
          End If
        Next

      End If

    Else
      PortNumber.Enabled = False
    End If

    ' found alone decides the three buttons, overriding whatever PortNumber_SelectedIndexChanged
    ' set while the selection changed.
    If found Then
      ButtonGo.Enabled = True
      ButtonReadVersion.Enabled = True

      ButtonRead.Enabled = True
    Else
      ButtonGo.Enabled = False
      ButtonReadVersion.Enabled = False
      ButtonRead.Enabled = False
    End If

  End Sub


  Private Sub PortNumber_SelectedIndexChanged(sender As Object, e As EventArgs) Handles PortNumber.SelectedIndexChanged
    ' Runs when another port is picked, so choosing a port with a non-matching PID disables the
    ' action buttons.
    If Not FirmwareRscTexts.PID_Num Is Nothing Then
      ' Case-sensitive match; an empty PID is refused, as Contains("") is True.
      If FirmwareRscTexts.PID_Num.Contains(DWLPort(PortNumber.SelectedIndex).PID) And DWLPort(PortNumber.SelectedIndex).PID <> "" Then
        ButtonGo.Enabled = True
        ButtonReadVersion.Enabled = True
        ButtonRead.Enabled = True
      Else
        ButtonGo.Enabled = False
        ButtonReadVersion.Enabled = False
        ButtonRead.Enabled = False
      End If
    End If
  End Sub

  Private Sub LabelMsg_MouseDoubleClick(sender As Object, e As EventArgs) Handles LabelMsg.MouseDoubleClick
    ' Only a double-click with Ctrl held toggles debug mode.
    If (Control.ModifierKeys And Keys.Control) = Keys.Control Then

      If Not DebugMode Then
        ChangeDebugMode(True)
      Else
        ChangeDebugMode(False)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Switches the layout between debug and normal: visibility of the port list, option boxes and
  ''' continue controls, form height (310 or 170), title, and the global DebugMode flag the handlers
  ''' check for logging and label text.
  ''' </summary>
  Private Sub ChangeDebugMode(ByRef Mode As Boolean)

    If Mode = True Then
      'Debug Modeに入る（2013.4.5　検査向けDebug Modeの一部を機構変更）

      Me.Text = STR_CAPTION & " -- Debug Mode -- " & STR_DATE_CODE

      ButtonRead.Visible = True
      LabelPortSelect.Visible = True
      PortNumber.Visible = True
      gbxContinueOption.Visible = True
      cbxContinue.Visible = True
      txtContinueDisplay.Visible = True
      gbxOptionBox.Visible = True 'CPU.FPGE.DSP.EEPROMのチェックボックスです。
      CheckBoxCPU.Visible = True
      CheckBoxFPGA.Visible = True
      CheckBoxDSP.Visible = True
      CheckBoxEEPROM.Visible = True

      ' In debug mode the CPU, FPGA and DSP boxes are enabled even without a loaded image;
      ' ButtonGo_Click still skips a part whose image is Nothing. EEPROM stays disabled in both
      ' modes.
      CheckBoxCPU.Enabled = True
      CheckBoxFPGA.Enabled = True
      CheckBoxDSP.Enabled = True
      CheckBoxEEPROM.Enabled = False

      Me.Height = 310
      DebugMode = True

    Else
      'Debug Modeを出る

      Me.Text = STR_CAPTION

      ButtonRead.Visible = False
      LabelPortSelect.Visible = False
      PortNumber.Visible = False
      gbxContinueOption.Visible = False
      cbxContinue.Visible = False
      txtContinueDisplay.Visible = False
      gbxOptionBox.Visible = False
      CheckBoxCPU.Visible = False
      CheckBoxFPGA.Visible = False
      CheckBoxDSP.Visible = False
      CheckBoxEEPROM.Visible = False

      ' In normal mode the hidden boxes are enabled only for parts with a loaded image; their
      ' CheckState still decides what ButtonGo_Click writes.
      If FirmwareRscTexts.Cpu Is Nothing = False Then
        CheckBoxCPU.Enabled = True
      Else
        CheckBoxCPU.Enabled = False
      End If

      If FirmwareRscTexts.Fpga Is Nothing = False Then
        CheckBoxFPGA.Enabled = True
      Else
        CheckBoxFPGA.Enabled = False
      End If

      If FirmwareRscTexts.Dsp Is Nothing = False Then
        CheckBoxDSP.Enabled = True
      Else
        CheckBoxDSP.Enabled = False
      End If

      CheckBoxEEPROM.Enabled = False

      Me.Height = 170
      DebugMode = False
    End If

  End Sub


  ''' <summary>
  ''' Same frame as ButtonGo_Click but a single pass after a PREMIT_READ confirmation. Each checked
  ''' part is read whether or not its image was loaded, and the label is cleared rather than showing
  ''' steps.
  ''' </summary>
  Private Sub ButtonRead_Click(sender As Object, e As EventArgs) Handles ButtonRead.Click
    Dim control_items() As Control
    Dim enabled_status() As Boolean
    Dim I As Integer

    RefleshComPortSetting()

    If ButtonRead.Enabled = False Then
      If SubMsg(MSG.UNABLECONNECT, "") = System.Windows.Forms.DialogResult.OK Then
      End If
      TimerSearchUSBComPort.Start()
      Exit Sub
    End If

    If SubMsg(MSG.PREMIT_READ, "") = System.Windows.Forms.DialogResult.No Then
      Exit Sub
    End If

    '通信ログの取得
    If DebugMode = True Then
      Call subCommunicationLogWrite(LOG_TYPE.MAKE_NEW_FILE, System.DateTime.Now.ToString)
    End If

    'すべてのコントロールを列挙する
    control_items = GetAllControls(Me)

    '各コントロールのEnabledプロパティを保存する
    ReDim enabled_status(UBound(control_items))
    For I = UBound(control_items) To 0 Step -1
      enabled_status(I) = control_items(I).Enabled
      control_items(I).Enabled = False
    Next I
    ' Only the message label is re-enabled here; there is no continue option for reading.
    LabelMsg.Enabled = True

    ProgressBar1.Visible = True
    ProgressBar1.Value = 0
    Me.Cursor = Cursors.WaitCursor

    'Wait for EZTER LOADER
    ProgressBar1.Style = ProgressBarStyle.Marquee

    ' Same 20-second wait as for writing before the boot loader is entered.
    Wait = True
    Timer1.Interval = waitTimeModeChange
    Timer1.Start()

    Do While Wait = True
      Application.DoEvents()
    Loop

    'BootLoaderに入る
    If subEnterBootLoader() = False Then
      If SubMsg(MSG.FAIL, "") = System.Windows.Forms.DialogResult.OK Then
        Me.Cursor = Cursors.Default
        With ProgressBar1
          .Visible = False
          .Value = 0
        End With
        ButtonExit.Enabled = True
        LabelMsg.Text = ""
        Exit Sub
      End If
    End If

    'Read FLASH ROM (MAIN Processor)-----
    If (CheckBoxCPU.CheckState = System.Windows.Forms.CheckState.Checked) Then
      If subReadMainCpu(DummyCpuFileNameForDebugMode) = False Then
        If SubMsg(MSG.FAIL, "") = System.Windows.Forms.DialogResult.OK Then
          Me.Cursor = Cursors.Default
          With ProgressBar1
            .Visible = False
            .Value = 0
          End With
          ButtonExit.Enabled = True
          LabelMsg.Text = ""
          Exit Sub
        End If
      End If
    End If

    'Read FLASH ROM (FPGA)-----
    If (CheckBoxFPGA.CheckState = System.Windows.Forms.CheckState.Checked) Then
      If subReadFPGA(DummyFpgaFileNameForDebugMode) = False Then
        If SubMsg(MSG.FAIL, "") = System.Windows.Forms.DialogResult.OK Then
          Me.Cursor = Cursors.Default
          With ProgressBar1
            .Visible = False
            .Value = 0
          End With
          ButtonExit.Enabled = True
          LabelMsg.Text = ""
          Exit Sub
        End If
      End If
    End If


    'Read FLASH ROM (DSP)-----
    If (CheckBoxDSP.CheckState = System.Windows.Forms.CheckState.Checked) Then
      If subReadDSP(DummyDspFileNameForDebugMode) = False Then
        If SubMsg(MSG.FAIL, "") = System.Windows.Forms.DialogResult.OK Then
          Me.Cursor = Cursors.Default
          With ProgressBar1
            .Visible = False
            .Value = 0
          End With
          ButtonExit.Enabled = True
          LabelMsg.Text = ""
          Exit Sub
        End If
      End If
    End If


    'ボード初期化
    If subExitBootLoader() = False Then
      If SubMsg(MSG.FAIL, "") = System.Windows.Forms.DialogResult.OK Then
        Me.Cursor = Cursors.Default
        With ProgressBar1
          .Visible = False
          .Value = 0
        End With
        ButtonExit.Enabled = True
        LabelMsg.Text = ""
        Exit Sub
      End If
    End If

    With ProgressBar1
      .Visible = False
      .Value = 0
    End With
    LabelMsg.Text = ""

    Me.Cursor = Cursors.Default
    Call SubMsg(MSG.COMPLETE_READ, "")
    Application.DoEvents()
    For I = 0 To UBound(control_items)
      control_items(I).Enabled = enabled_status(I)
    Next I
    ButtonRead.Focus()

  End Sub

  Private Sub TimerPortOpen_Tick(sender As Object, e As EventArgs) Handles TimerPortOpen.Tick
    ' Stops itself so it fires once per Start, and clears the shared PortOpenWait flag once the
    ' port-open delay has passed.
    TimerPortOpen.Stop()
    PortOpenWait = False
  End Sub

  ''' <summary>
  ''' Reads the version without a confirmation or the boot-loader wait; controls are restored
  ''' whether or not a version came back.
  ''' </summary>
  Private Sub ButtonReadVersion_Click(sender As Object, e As EventArgs) Handles ButtonReadVersion.Click
    Dim control_items() As Control
    Dim enabled_status() As Boolean
    Dim I As Integer
    Dim Micom_Version As String = Nothing

    RefleshComPortSetting()

    If ButtonReadVersion.Enabled = False Then
      If SubMsg(MSG.UNABLECONNECT, "") = System.Windows.Forms.DialogResult.OK Then
      End If
      TimerSearchUSBComPort.Start()
      Exit Sub
    End If

    '通信ログの取得
    If DebugMode = True Then
      Call subCommunicationLogWrite(LOG_TYPE.MAKE_NEW_FILE, System.DateTime.Now.ToString)
    End If

    'すべてのコントロールを列挙する
    control_items = GetAllControls(Me)

    '各コントロールのEnabledプロパティを保存する
    ReDim enabled_status(UBound(control_items))
    For I = UBound(control_items) To 0 Step -1
      enabled_status(I) = control_items(I).Enabled
      control_items(I).Enabled = False
    Next I
    Me.Cursor = Cursors.WaitCursor


    ' Micom_Version starts as Nothing and is displayed only if it is no longer Nothing after
    ' subGetVersion.
    Call subGetVersion(Micom_Version)


    Me.Cursor = Cursors.Default

    If Not Micom_Version Is Nothing Then
      Call SubMsg(MSG.DISPLAY_MICOM_VERSION, Micom_Version)
    End If

    Application.DoEvents()
    For I = 0 To UBound(control_items)
      control_items(I).Enabled = enabled_status(I)
    Next I
    ButtonReadVersion.Focus()
  End Sub

End Class
