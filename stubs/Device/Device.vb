' Stand-in for the device that WelroLia updates, for a machine without one. It answers on a serial
' line as basComm's protocol table says, plugs in as Windows shows a USB serial device (in the
' registry), and holds the CPU, FPGA and DSP flash memories in RAM, erased at its start.
' Start: Device LINE PORTNAME VERSION [PID]; SIGINT, SIGTERM or the end of the line unplugs it.
Imports System.IO.Ports
Imports Microsoft.Win32
Imports Mono.Unix
Imports Mono.Unix.Native

''' <summary>
''' Main fills each flash with &amp;HFF, lists the port and its USB key in the registry, then loops
''' reading one code byte and handing it to Serve, which reads any header and data bytes itself and
''' returns one console line per command. The BootLoader flag, set by B and cleared by X, decides
''' which commands get ACK. Unplug runs on a signal or a line error: it deletes the registry entries
''' and ends the process.
''' </summary>
Module Device

    Private Const ACK As Byte = &H6
    Private Const NAK As Byte = &H15
    Private ReadOnly FlashName() As String = {"CPU", "FPGA", "DSP"}
    Private ReadOnly Flash()() As Byte = {New Byte(&HFFFF) {}, New Byte(&H7FFFF) {}, New Byte(&HFFFFF) {}}
    Private Const SERIALCOMM As String = "HARDWARE\DEVICEMAP\SERIALCOMM"
    Private Const USB As String = "SYSTEM\CurrentControlSet\Enum\USB\"

    Private Port As SerialPort
    Private PortName As String
    Private UsbKey As String
    Private Version As String
    Private BootLoader As Boolean

    Sub Main(ByVal args() As String)
        PortName = args(1)
        Version = args(2)
        UsbKey = USB & "VID_0000&PID_" & If(args.Length > 3, args(3), "0825")
        For Each Memory As Byte() In Flash
            For i As Integer = 0 To Memory.Length - 1
                Memory(i) = &HFF
            Next
        Next

        Port = New SerialPort(args(0))
        Port.Open()
        ' Closing a key saves it at once, for the program to see.
        Dim Key As RegistryKey = Registry.LocalMachine.CreateSubKey(SERIALCOMM)
        Key.SetValue("\Device\USBSER_" & PortName, PortName)
        Key.Close()
        Key = Registry.LocalMachine.CreateSubKey(UsbKey & "\STANDIN_" & PortName & "\Device Parameters")
        Key.SetValue("PortName", PortName)
        Key.Close()
        Dim Watcher As New Threading.Thread(Sub()
                                                UnixSignal.WaitAny(New UnixSignal() {New UnixSignal(Signum.SIGINT), New UnixSignal(Signum.SIGTERM)})
                                                Unplug()
                                            End Sub)
        Watcher.IsBackground = True
        Watcher.Start()
        Console.WriteLine("plugged in as " & PortName & ", " & UsbKey.Substring(USB.Length) & ", version " & Version)
        Try
            Do
                Console.WriteLine(Serve(ReadBytes(1)(0)))
            Loop
        Catch ex As Exception
            Console.WriteLine("line closed: " & ex.Message)
        End Try
        Unplug()
    End Sub

    ''' <summary>Removes what Main wrote into the registry, as an unplugged device goes away.</summary>
    Private Sub Unplug()
        Dim Key As RegistryKey = Registry.LocalMachine.CreateSubKey(SERIALCOMM)
        Key.DeleteValue("\Device\USBSER_" & PortName, False)
        Key.Close()
        Registry.LocalMachine.DeleteSubKeyTree(UsbKey, False)
        Console.WriteLine("unplugged")
        Stdlib.exit(0)
    End Sub

    Private Function ReadBytes(ByVal Count As Integer) As Byte()
        Dim Data(Count - 1) As Byte
        Dim Done As Integer = 0
        Do While Done < Count
            Done += Port.Read(Data, Done, Count - Done)
        Loop
        Return Data
    End Function

    Private Sub Reply(ByVal Data() As Byte)
        Port.Write(Data, 0, Data.Length)
    End Sub

    ''' <summary>Serves one command that opens with Code, and tells what it did.</summary>
    Private Function Serve(ByVal Code As Byte) As String
        Select Case ChrW(Code)
            Case "V"c
                If BootLoader Then Return Refuse("version in the boot loader")
                Dim Text() As Byte = System.Text.Encoding.ASCII.GetBytes(Version)
                Reply(New Byte() {ACK, CByte(Text.Length)})
                Reply(Text)
                Return "version " & Version

            Case "B"c
                BootLoader = True
                Reply(New Byte() {ACK})
                Return "boot loader entered"

            Case "X"c
                If Not BootLoader Then Return Refuse("exit in the normal mode")
                BootLoader = False
                Reply(New Byte() {ACK})
                Return "boot loader left, firmware started"

            Case "E"c, "W"c, "R"c
                Dim Header() As Byte = ReadBytes(9)
                Dim Address As Integer = CInt(Header(1)) << 24 Or CInt(Header(2)) << 16 Or CInt(Header(3)) << 8 Or Header(4)
                Dim Length As Integer = CInt(Header(5)) << 24 Or CInt(Header(6)) << 16 Or CInt(Header(7)) << 8 Or Header(8)
                Dim Data() As Byte = If(Code = AscW("W"), ReadBytes(Length), Nothing)
                Dim Line As String = ChrW(Code) & " " & If(Header(0) < 3, FlashName(Header(0)), "?") & " " & Address.ToString("X8") & " +" & Length.ToString("X")
                If Not BootLoader OrElse Header(0) > 2 OrElse Address < 0 OrElse Length < 0 OrElse Address + Length > Flash(Header(0)).Length Then
                    Return Refuse(Line)
                End If
                Dim Memory() As Byte = Flash(Header(0))
                Select Case ChrW(Code)
                    Case "E"c
                        For i As Integer = 0 To Length - 1
                            Memory(Address + i) = &HFF
                        Next
                        Reply(New Byte() {ACK})
                    Case "W"c
                        ' A flash write clears bits only.
                        For i As Integer = 0 To Length - 1
                            Memory(Address + i) = Memory(Address + i) And Data(i)
                        Next
                        Reply(New Byte() {ACK})
                    Case Else
                        Dim Answer(Length) As Byte
                        Answer(0) = ACK
                        Array.Copy(Memory, Address, Answer, 1, Length)
                        Reply(Answer)
                End Select
                Return Line

            Case Else
                Return Refuse("unknown command " & Code.ToString("X2"))
        End Select
    End Function

    Private Function Refuse(ByVal Line As String) As String
        Reply(New Byte() {NAK})
        Return Line & ": NAK"
    End Function

End Module
