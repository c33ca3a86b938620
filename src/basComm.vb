Imports System.IO.Ports
Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' Talks to the device over its USB virtual COM port (Main.SerialPort1): finds the port,
''' asks the version, and writes, verifies and reads the flash memories in the boot loader.
''' </summary>
''' <remarks>
''' Protocol. Every command opens with its code byte. FLASH is 0 for the CPU, 1 for the FPGA and 2
''' for the DSP; ADDRESS and LENGTH are 4 bytes each, high byte first. Every reply opens with ACK
''' (&amp;H06) or NAK (&amp;H15), and a NAK is the whole reply.
'''
'''   command      bytes sent                               reply
'''   version      "V"                                      ACK, n, n characters of the version
'''   boot loader  "B"                                      ACK: the boot loader runs
'''   erase        "E", FLASH, ADDRESS, LENGTH              ACK: the range holds &amp;HFF
'''   write        "W", FLASH, ADDRESS, LENGTH, LENGTH bytes ACK: the bytes are written
'''   read         "R", FLASH, ADDRESS, LENGTH              ACK, LENGTH bytes
'''   exit         "X"                                      ACK: the firmware starts
'''
''' Version is answered in the normal mode only; erase, write, read and exit in the boot loader
''' only. Write and read move at most 256 bytes, so no reply outgrows RxBuffer. A command the device
''' can't serve, or a range outside its flash, gets a NAK.
''' </remarks>
Module basComm

    Public Enum COM_STS
        NORMAL = 0
        TIMEOUT
        FRAMING_ERROR
        OVERRUN_ERROR
        RX_OVER_ERROR
        PARITY_ERROR
        TX_FULL_ERROR
    End Enum

    Public ComStatus As COM_STS
    Public ComBaudrate As Integer = 9600
    Public ComParity As Parity = Parity.None
    ''' <summary>True while waiting between two tries to open the port; TimerPortOpen_Tick clears it.</summary>
    Public PortOpenWait As Boolean

    Private Const ACK As Byte = &H6
    Private Const CMD_VERSION As Byte = &H56
    Private Const CMD_BOOT_LOADER As Byte = &H42
    Private Const CMD_ERASE As Byte = &H45
    Private Const CMD_WRITE As Byte = &H57
    Private Const CMD_READ As Byte = &H52
    Private Const CMD_EXIT As Byte = &H58
    Private Const FLASH_CPU As Byte = 0
    Private Const FLASH_FPGA As Byte = 1
    Private Const FLASH_DSP As Byte = 2
    Private Const PIECE_SIZE As Integer = 256
    Private Const PORT_OPEN_RETRY_MAX As Short = 10
    Private Const STR_LOG_FILE As String = "CommunicationLog.txt"

    Private ReadOnly IsMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing
    ''' <summary>Mono's own SerialPort.OnDataReceived and its arguments, which raise DataReceived.</summary>
    Private ReadOnly MonoOnDataReceived As MethodInfo = GetType(SerialPort).GetMethod("OnDataReceived", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Type() {GetType(SerialDataReceivedEventArgs)}, Nothing)
    Private ReadOnly MonoDataReceivedArgs As Object() = If(IsMono, {Activator.CreateInstance(GetType(SerialDataReceivedEventArgs), BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Object() {SerialData.Chars}, Nothing)}, Nothing)

#Region " Public Sub "

    ''' <summary>
    ''' Fills DWLPort with each serial port of the machine and the PID of the USB device it belongs
    ''' to ("" for none), as Windows keeps them in the registry. DWLPort is Nothing without a port.
    ''' </summary>
    Public Sub GetUseComNo()
        Dim I As Integer
        Dim ValueNames() As String

        DWLPort = Nothing
        Using SerialComm As RegistryKey = Registry.LocalMachine.OpenSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
            If SerialComm Is Nothing Then Exit Sub
            ValueNames = SerialComm.GetValueNames()
            If ValueNames.Length > 0 Then
                ReDim DWLPort(UBound(ValueNames))
                For I = 0 To UBound(ValueNames)
                    DWLPort(I).PortNo = CStr(SerialComm.GetValue(ValueNames(I)))
                    DWLPort(I).PID = fncGetUsbPID(DWLPort(I).PortNo)
                Next
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Writes one line into the communication log in AppFolder: MAKE_NEW_FILE starts a new log.
    ''' </summary>
    Public Sub subCommunicationLogWrite(ByVal LogType As LOG_TYPE, ByVal Text As String)
        Dim stw As New System.IO.StreamWriter(AppFolder & "\" & STR_LOG_FILE, LogType <> LOG_TYPE.MAKE_NEW_FILE, System.Text.Encoding.Default)
        If LogType = LOG_TYPE.WRITE_ERROR Then Text = "ERROR : " & Text
        stw.WriteLine(Text)
        stw.Close()
    End Sub

    ''' <summary>
    ''' Asks the device in its normal mode for its version. Version stays as it was when the device
    ''' doesn't answer.
    ''' </summary>
    Public Sub subGetVersion(ByRef Version As String)
        If fncPortOpen() = False Then Exit Sub
        If fncCommand(New Byte() {CMD_VERSION}, 2) AndAlso fncWaitReply(2 + RxBuffer(1)) Then
            Version = System.Text.Encoding.ASCII.GetString(RxBuffer, 2, RxBuffer(1))
        End If
        subPortClose()
    End Sub

    Public Function subEnterBootLoader() As Boolean
        subShowStep(2)
        If fncPortOpen() = False Then Return False
        Return fncCommand(New Byte() {CMD_BOOT_LOADER}, 1)
    End Function

    Public Function subExitBootLoader() As Boolean
        subExitBootLoader = fncCommand(New Byte() {CMD_EXIT}, 1)
        subPortClose()
    End Function

    Public Function subWriteMainCpu(ByVal strRscText As String, ByVal FileName As String) As Boolean
        Dim RomData() As stSectorData = Nothing
        ' fncFileOpenMot has no error handler of its own.
        Try
            fncFileOpenMot(strRscText, FileName, RomData, SizeCpu)
        Catch ex As Exception
            Return False
        End Try
        Return fncWriteRomData(FLASH_CPU, RomData, SizeCpu, 3)
    End Function

    Public Function subWriteFPGA(ByVal strRscText As String, ByVal FileName As String) As Boolean
        Return fncWriteHex(FLASH_FPGA, strRscText, FileName, SizeFpga)
    End Function

    ''' <summary>A DSP .LDR image is Intel HEX text, written as the FPGA image is.</summary>
    Public Function subWriteDSP(ByVal strRscText As String, ByVal FileName As String) As Boolean
        Return fncWriteHex(FLASH_DSP, strRscText, FileName, SizeDsp)
    End Function

    Public Function subReadMainCpu(ByVal FileName As String) As Boolean
        Return fncReadRom(FLASH_CPU, SizeCpu, FileName)
    End Function

    Public Function subReadFPGA(ByVal FileName As String) As Boolean
        Return fncReadRom(FLASH_FPGA, fncSectorLayout(SizeFpga), FileName)
    End Function

    Public Function subReadDSP(ByVal FileName As String) As Boolean
        Return fncReadRom(FLASH_DSP, fncSectorLayout(SizeDsp), FileName)
    End Function

#End Region

#Region " Private Func "

    ''' <summary>The PID_xxxx of the USB device whose port is PortNo, or "".</summary>
    Private Function fncGetUsbPID(ByVal PortNo As String) As String
        Using Usb As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\USB")
            If Usb Is Nothing Then Return ""
            For Each DeviceName As String In Usb.GetSubKeyNames()
                Using Device As RegistryKey = Usb.OpenSubKey(DeviceName)
                    For Each InstanceName As String In Device.GetSubKeyNames()
                        Using Parameters As RegistryKey = Device.OpenSubKey(InstanceName & "\Device Parameters")
                            If Parameters IsNot Nothing AndAlso CStr(Parameters.GetValue("PortName")) = PortNo Then
                                ' The device key is named VID_xxxx&PID_xxxx.
                                DeviceName = DeviceName.ToUpper()
                                If DeviceName.Contains(STR_PACKID) Then Return Mid(DeviceName, DeviceName.IndexOf(STR_PACKID) + 1, 8)
                            End If
                        End Using
                    Next
                End Using
            Next
        End Using
        Return ""
    End Function

    ''' <summary>
    ''' Opens SerialPort1 on the selected port, trying again every TimerPortOpen tick.
    ''' </summary>
    Private Function fncPortOpen() As Boolean
        With Main.SerialPort1
            ' A run that failed may have left the port open.
            subPortClose()
            .PortName = DWLPort(Main.PortNumber.SelectedIndex).PortNo
            .BaudRate = ComBaudrate
            .Parity = ComParity
            PortOpenRetry = 0
            Do
                Try
                    .Open()
                    Return True
                Catch ex As Exception
                    If DebugMode Then subCommunicationLogWrite(LOG_TYPE.WRITE_ERROR, ex.Message)
                End Try
                PortOpenRetry += 1
                If PortOpenRetry >= PORT_OPEN_RETRY_MAX Then Return False
                PortOpenWait = True
                Main.TimerPortOpen.Start()
                Do While PortOpenWait = True
                    Application.DoEvents()
                Loop
            Loop
        End With
    End Function

    Private Sub subPortClose()
        Try
            If Main.SerialPort1.IsOpen Then Main.SerialPort1.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sends Command and waits for a reply of ReplySize bytes; True when it opens with ACK.
    ''' </summary>
    Private Function fncCommand(ByVal Command() As Byte, ByVal ReplySize As Integer) As Boolean
        RxReceivedCount = 0
        ComStatus = COM_STS.NORMAL
        Try
            Main.SerialPort1.Write(Command, 0, Command.Length)
        Catch ex As Exception
            If DebugMode Then subCommunicationLogWrite(LOG_TYPE.WRITE_ERROR, ex.Message)
            Return False
        End Try
        subCommunicationDataLog(DBG.WRITE_SEND_DATA, Command, Command.Length)
        Return fncWaitReply(ReplySize)
    End Function

    ''' <summary>
    ''' Waits until RxBuffer holds ReplySize bytes, a NAK comes, or the TimeOut timer or a port error
    ''' changes ComStatus.
    ''' </summary>
    Private Function fncWaitReply(ByVal ReplySize As Integer) As Boolean
        Main.TimeOut.Stop()
        Main.TimeOut.Start()
        Do While RxReceivedCount < ReplySize And ComStatus = COM_STS.NORMAL
            If RxReceivedCount > 0 AndAlso RxBuffer(0) <> ACK Then Exit Do
            ' Mono never raises DataReceived itself, so SerialPort1_DataReceived is raised here.
            If IsMono AndAlso Main.SerialPort1.IsOpen AndAlso Main.SerialPort1.BytesToRead > 0 Then
                MonoOnDataReceived.Invoke(Main.SerialPort1, MonoDataReceivedArgs)
            End If
            Application.DoEvents()
        Loop
        Main.TimeOut.Stop()
        subCommunicationDataLog(DBG.WRITE_READ_DATA, RxBuffer, RxReceivedCount)
        If RxReceivedCount >= ReplySize And ComStatus = COM_STS.NORMAL Then
            If RxBuffer(0) = ACK Then Return True
        End If
        If DebugMode Then subCommunicationLogWrite(LOG_TYPE.WRITE_ERROR, If(ComStatus = COM_STS.NORMAL, "NAK", ComStatus.ToString()))
        Return False
    End Function

    Private Sub subCommunicationDataLog(ByVal Direction As DBG, ByVal Data() As Byte, ByVal Count As Integer)
        Dim I As Integer
        Dim str_line As String

        If DebugMode = False Then Exit Sub
        str_line = If(Direction = DBG.WRITE_SEND_DATA, "SEND :", "READ :")
        For I = 0 To Count - 1
            str_line &= " " & Right("00" & Hex(Data(I)), 2)
        Next
        subCommunicationLogWrite(LOG_TYPE.WRITE_STRING, str_line)
    End Sub

    Private Function fncCommandHeader(ByVal Code As Byte, ByVal Flash As Byte, ByVal Address As Integer, ByVal Length As Integer, ByVal DataSize As Integer) As Byte()
        Dim I As Integer
        Dim Command(9 + DataSize) As Byte

        Command(0) = Code
        Command(1) = Flash
        For I = 0 To 3
            Command(2 + I) = (Address >> (24 - 8 * I)) And &HFF
            Command(6 + I) = (Length >> (24 - 8 * I)) And &HFF
        Next
        Return Command
    End Function

    ''' <summary>Outside debug mode, LabelMsg shows the step of the nine of a Write.</summary>
    Private Sub subShowStep(ByVal StepNo As Integer)
        If DebugMode = False Then Main.LabelMsg.Text = StepNo.ToString() & " / 9"
        Application.DoEvents()
    End Sub

    ''' <summary>The sectors of a flash that holds Size.Rom bytes in sectors of Size.Sector.</summary>
    Private Function fncSectorLayout(ByVal Size As stRomSizeTable) As stCpuRomSizeTable
        Dim Layout As stCpuRomSizeTable = Nothing
        Dim Address As Integer

        For Address = 0 To Size.Rom - 1 Step Size.Sector
            Layout.AddSector(Address, Size.Sector, Size.Page, True)
        Next
        Return Layout
    End Function

    Private Function fncWriteHex(ByVal Flash As Byte, ByVal strRscText As String, ByVal FileName As String, ByVal Size As stRomSizeTable) As Boolean
        Dim RomData() As stSectorData = Nothing
        Dim Layout As stCpuRomSizeTable = fncSectorLayout(Size)
        If fncFileOpenHex(strRscText, FileName, RomData, Size.Sector, Size.Page) = False Then Return False
        ' An image larger than the flash has a sector that the layout lacks.
        If UBound(RomData) > UBound(Layout.Sector) Then Return False
        Return fncWriteRomData(Flash, RomData, Layout, 6)
    End Function

    ''' <summary>
    ''' Erases each sector that holds data (where Layout lets it), writes its pages, reads them back
    ''' and compares. Shows the steps FirstStep (erase), FirstStep + 1 (write), FirstStep + 2 (verify).
    ''' </summary>
    Private Function fncWriteRomData(ByVal Flash As Byte, ByVal RomData() As stSectorData, ByVal Layout As stCpuRomSizeTable, ByVal FirstStep As Integer) As Boolean
        Dim I As Integer
        Dim k As Integer

        subShowStep(FirstStep)
        For I = 0 To UBound(RomData)
            If RomData(I).PageData IsNot Nothing And Layout.Sector(I).EraseEnable Then
                If fncCommand(fncCommandHeader(CMD_ERASE, Flash, Layout.Sector(I).SectorStartAddress, Layout.Sector(I).SectorSize, 0), 1) = False Then Return False
            End If
        Next

        subShowStep(FirstStep + 1)
        For I = 0 To UBound(RomData)
            If RomData(I).PageData IsNot Nothing Then
                For Each Page As stPageData In RomData(I).PageData
                    If fncWritePage(Flash, Page) = False Then Return False
                Next
            End If
        Next

        subShowStep(FirstStep + 2)
        For I = 0 To UBound(RomData)
            If RomData(I).PageData IsNot Nothing Then
                For Each Page As stPageData In RomData(I).PageData
                    If fncReadPage(Flash, Page) = False Then Return False
                    For k = 0 To UBound(Page.SendData)
                        If Page.SendData(k) <> Page.ReadData(k) Then
                            SubMsg(MSG.VERIFY_ERROR, "")
                            Return False
                        End If
                    Next
                Next
            End If
        Next
        Return True
    End Function

    ''' <summary>Reads the whole flash of Layout and saves it as the READ_ dump of FileName.</summary>
    Private Function fncReadRom(ByVal Flash As Byte, ByVal Layout As stCpuRomSizeTable, ByVal FileName As String) As Boolean
        Dim I As Integer
        Dim RomData(UBound(Layout.Sector)) As stSectorData

        For I = 0 To UBound(RomData)
            RomData(I).Initialize(Layout.Sector(I).SectorStartAddress, Layout.Sector(I).SectorSize, Layout.Sector(I).PageSize)
            For Each Page As stPageData In RomData(I).PageData
                If fncReadPage(Flash, Page) = False Then Return False
            Next
        Next
        subRomData2TextFile(1, RomData, FileName)
        Return True
    End Function

    ''' <summary>Writes the SendData of a page, in pieces of at most PIECE_SIZE bytes.</summary>
    Private Function fncWritePage(ByVal Flash As Byte, ByVal Page As stPageData) As Boolean
        Dim Offset As Integer
        Dim Size As Integer
        Dim I As Integer
        Dim Command() As Byte

        For Offset = 0 To UBound(Page.SendData) Step PIECE_SIZE
            Size = Math.Min(PIECE_SIZE, Page.SendData.Length - Offset)
            Command = fncCommandHeader(CMD_WRITE, Flash, Page.PageStartAddress + Offset, Size, Size)
            For I = 0 To Size - 1
                Command(10 + I) = Page.SendData(Offset + I)
            Next
            If fncCommand(Command, 1) = False Then Return False
        Next
        Return True
    End Function

    ''' <summary>Reads a page into its ReadData, in pieces of at most PIECE_SIZE bytes.</summary>
    Private Function fncReadPage(ByVal Flash As Byte, ByVal Page As stPageData) As Boolean
        Dim Offset As Integer
        Dim Size As Integer
        Dim I As Integer

        For Offset = 0 To UBound(Page.ReadData) Step PIECE_SIZE
            Size = Math.Min(PIECE_SIZE, Page.ReadData.Length - Offset)
            If fncCommand(fncCommandHeader(CMD_READ, Flash, Page.PageStartAddress + Offset, Size, 0), 1 + Size) = False Then Return False
            For I = 0 To Size - 1
                Page.ReadData(Offset + I) = RxBuffer(1 + I)
            Next
        Next
        Return True
    End Function

#End Region

End Module
