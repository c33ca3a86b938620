Imports System.IO
Imports Microsoft.Win32

''' <summary>One test a job, through the form against the device stand-in on the line.</summary>
Public Class JobTests

    <Fact>
    Public Sub Start_ShowsCaptionAndChecksThePackageImages()
        Ui.Run(Sub()
                   Dim F As Main = Ui.Form()
                   Ui.CallForm("ChangeDebugMode", False)
                   Assert.Equal(STR_CAPTION, F.Text)
                   ' basComm starts ComBaudrate at 9600, so 38400 here shows that the form sets
                   ' the rate when it starts.
                   Assert.Equal(38400, ComBaudrate)
                   Assert.True(F.CheckBoxCPU.Checked And F.CheckBoxFPGA.Checked)
                   Assert.False(F.CheckBoxDSP.Checked Or F.CheckBoxEEPROM.Checked)
                   ' The CPU layout is not even, so the test checks that its third sector starts
                   ' at &H2000.
                   Assert.Equal(&H2000, SizeCpu.Sector(2).SectorStartAddress)
               End Sub)
    End Sub

    <Fact>
    Public Sub PortSearch_ListsEachPortWithItsPid_AndEnablesOnlyTheProductPid()
        Ui.Run(Sub()
                   Dim F As Main = Ui.Form()
                   ' A second USB device on COM7 with a PID other than the product's tests that
                   ' the form tells the two apart by PID.
                   Ui.SetUsbDevice("PID_0999", "COM7")
                   Ui.SetSerialPort("\Device\TEST7", "COM7")
                   Try
                       Ui.CallForm("RefleshComPortSetting")
                       ' Each item shows the port, two spaces and the PID in brackets.
                       Assert.Contains("COM7  [PID_0999]", F.PortNumber.Items.Cast(Of String))
                       Assert.Equal("COM9  [PID_0825]", F.PortNumber.SelectedItem)
                       Assert.True(F.ButtonGo.Enabled And F.ButtonReadVersion.Enabled)
                       F.PortNumber.SelectedItem = "COM7  [PID_0999]"
                       ' Only the product PID enables Go and Read Version, so selecting COM7
                       ' disables both.
                       Assert.False(F.ButtonGo.Enabled Or F.ButtonReadVersion.Enabled)
                   Finally
                       Ui.SetSerialPort("\Device\TEST7", Nothing)
                       Ui.SetUsbDevice("PID_0999", Nothing)
                       Ui.CallForm("RefleshComPortSetting")
                   End Try
               End Sub)
    End Sub

    <Fact>
    Public Sub ReadVersion_ShowsTheDeviceVersion()
        Ui.Run(Sub()
                   Ui.Form().ButtonReadVersion.PerformClick()
                   ' The expected text comes from DEVICE_VERSION when it is set, else
                   ' 1.000.121226; subGetVersion reads it as the ASCII text that follows the
                   ' length byte of the V reply.
                   Assert.Equal({"Version : " & If(Environment.GetEnvironmentVariable("DEVICE_VERSION"), "1.000.121226")}, Ui.Messages)
               End Sub)
    End Sub

    <Fact>
    Public Sub Write_WritesAndVerifiesEachImage_ThenTellsSuccess()
        Ui.Run(Sub()
                   Dim F As Main = Ui.Form()
                   Ui.CallForm("ChangeDebugMode", False)
                   ' The package holds no DSP image, so a checked DSP box adds no step.
                   F.CheckBoxDSP.Checked = True
                   F.ButtonGo.PerformClick()
                   F.CheckBoxDSP.Checked = False
                   ' The first message is the confirmation asked before writing, and the second is
                   ' the result.
                   Assert.Equal({"Are you sure you want to write data?", "Update is successfull."}, Ui.Messages)
                   ' The CPU write shows steps 3 to 5 (FirstStep 3) and each Intel HEX write shows
                   ' 6 to 8 (fncWriteHex passes 6), so a label at 9 means the run went past both
                   ' writes.
                   Assert.Equal("9 / 9", F.LabelMsg.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub DebugMode_ContinueRepeatsTheWrite_AndDumpsWhatIsSentAndTheLog()
        Ui.Run(Sub()
                   Dim F As Main = Ui.Form()
                   ' Each pass shows its count; the second one unticks Continue.
                   Dim Stopper As EventHandler = Sub() F.cbxContinue.Checked = F.continueCounter < 2
                   Ui.CallForm("ChangeDebugMode", True)
                   Try
                       Assert.Equal(STR_CAPTION & " -- Debug Mode -- " & STR_DATE_CODE, F.Text)
                       Assert.True(F.PortNumber.Visible And F.cbxContinue.Visible)
                       ' With Continue ticked the write repeats until Stopper unticks it on the
                       ' second pass, so the count ends at 2.
                       F.cbxContinue.Checked = True
                       AddHandler F.txtContinueDisplay.TextChanged, Stopper
                       F.ButtonGo.PerformClick()
                       Assert.Equal("2", F.txtContinueDisplay.Text)
                       Assert.Contains("Update is successfull.", Ui.Messages)
                       ' In debug mode each image that is sent is also dumped to a text file as an
                       ' address, a colon and 16 bytes in hex.
                       Assert.Contains("00001000 : 31383F464D545B626970777E858C939A", File.ReadAllLines(Path.Combine(AppFolder, "SEND_CPU_For_Debug_Mode.txt")))
                       Assert.Contains("00000100 : 8F9CA9B6C3D0DDEAF704111E2B384552", File.ReadAllLines(Path.Combine(AppFolder, "SEND_FPGA_For_Debug_Mode.txt")))
                       ' subCommunicationDataLog writes each sent byte as two hex digits after
                       ' SEND :, so a line that is exactly SEND : 42 is the one-byte boot loader
                       ' command (CMD_BOOT_LOADER, &H42).
                       Assert.Contains("SEND : 42", File.ReadAllLines(Path.Combine(AppFolder, "CommunicationLog.txt")))
                   Finally
                       RemoveHandler F.txtContinueDisplay.TextChanged, Stopper
                       ' Debug mode is switched off even on failure, so later tests see the normal
                       ' caption.
                       Ui.CallForm("ChangeDebugMode", False)
                   End Try
                   Assert.Equal(STR_CAPTION, F.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub Read_InDebugMode_SavesWhatTheFlashHolds()
        Ui.Run(Sub()
                   Dim F As Main = Ui.Form()
                   Ui.CallForm("ChangeDebugMode", True)
                   Try
                       F.ButtonGo.PerformClick()
                       F.ButtonRead.PerformClick()
                       Assert.Equal("Read rom data is complete." & Chr(13) & "Raed data are saved into the app folder.", Ui.Messages.Last())
                       Dim Cpu() As String = File.ReadAllLines(Path.Combine(AppFolder, "READ_CPU_For_Debug_Mode.txt"))
                       Assert.Contains("00002100 : 31383F464D545B626970777E858C939A", Cpu)
                       Assert.Contains("00002120 : FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFF", Cpu)
                       Assert.Contains("00000110 : 5F6C798693A0ADBAC7D4E1EEFB081522", File.ReadAllLines(Path.Combine(AppFolder, "READ_FPGA_For_Debug_Mode.txt")))
                   Finally
                       Ui.CallForm("ChangeDebugMode", False)
                   End Try
               End Sub)
    End Sub

    <Fact>
    Public Sub Unplugged_AnswersUnableToConnect_AndSearchesUntilThePortIsBack()
        Ui.Run(Sub()
                   Dim F As Main = Ui.Form()
                   ' Every SERIALCOMM value is saved and then removed, so GetUseComNo finds no
                   ' port, as if the device were unplugged.
                   Dim SerialComm As RegistryKey = Registry.LocalMachine.OpenSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
                   Dim Names() As String = SerialComm.GetValueNames()
                   Dim Ports() As Object = Names.Select(Function(Name) SerialComm.GetValue(Name)).ToArray()
                   SerialComm.Close()
                   For Each Name As String In Names
                       Ui.SetSerialPort(Name, Nothing)
                   Next
                   Try
                       F.ButtonGo.PerformClick()
                       ' With no port found, Go shows a single message that starts with Unable to
                       ' connect and leaves the USB search timer running.
                       Assert.StartsWith("Unable to connect", Ui.Messages.Single())
                       Assert.True(F.TimerSearchUSBComPort.Enabled)
                   Finally
                       ' The saved values are put back with their original names and port names,
                       ' so the search can find the device again.
                       For I As Integer = 0 To UBound(Names)
                           Ui.SetSerialPort(Names(I), Ports(I))
                       Next
                   End Try
                   ' The test waits, up to 3, for the search timer to find the port again and
                   ' re-enable Go, and then expects the timer to have stopped.
                   Ui.PumpUntil(Function() F.ButtonGo.Enabled, 3)
                   Assert.True(F.ButtonGo.Enabled)
                   Assert.False(F.TimerSearchUSBComPort.Enabled)
               End Sub)
    End Sub

    <Fact>
    Public Sub Exit_ClosesTheProgram()
        Ui.Run(Sub()
                   Dim F As Main = Ui.Form()
                   F.ButtonExit.PerformClick()
                   ' Exit closes the main form, which leaves it disposed.
                   Assert.True(F.IsDisposed)
               End Sub)
    End Sub

End Class
