' Turns firmware images held as text into sector and page ROM buffers, and reads a package-ID
' settings file into shared serial and memory-size settings. Intel hex records (types 04 and 00)
' and Motorola S1 to S3 records are split into lines by IsReadComplete, which walks a 1-based
' position through text whose line endings have been normalized to LF. Each data byte is then
' stored in stSectorData pages by its address. CheckPackageFolder runs fncFileOpenPID when
' package-ID text exists and enables the CPU, FPGA and DSP checkboxes for the images present.
' subRomData2TextFile dumps the send or read buffers as hex text, and basMsg maps MSG values to
' message box texts, buttons and icons.
Imports System.IO.Ports

Module basFileOpen

    ''' <summary>
    ''' Markers and file extensions for the CPU, DSP, FPGA, EEPROM and package-ID images; each
    ''' marker pairs with the _EXT constant of the same kind.
    ''' </summary>
    Public Const STR_CPU As String = "_CPU_"
    Public Const STR_DSP As String = "_DSP_"
    Public Const STR_FPGA As String = "_FPGA_"
    Public Const STR_EEPROM As String = "_EEPROM_"
    Public Const STR_PACKID As String = "PID_"
    Public Const STR_CPU_EXT As String = ".SREC"
    Public Const STR_DSP_EXT As String = ".LDR"
    Public Const STR_FPGA_EXT As String = ".HEXOUT"
    Public Const STR_EEPROM_EXT As String = ".HEX"
    Public Const STR_PACKID_EXT As String = ".TXT"

#Region " Public Sub "

    ''' <summary>
    ''' Convert hex text to rom data.
    ''' </summary>
    ''' <param name="strRscText">Hex text data. This is a processing object. In response to the operation, this contents changes.</param>
    ''' <param name="FileName">File name which is contents 'strRscText'.</param>
    ''' <param name="RomData">Rom data.</param>
    ''' <param name="SectorSize">Sector size.</param>
    ''' <param name="PageSize">Page size.</param>
    '''-------------------------------
    '''Date        : 10/05/11
    '''Name        : fncFileOpenHex
    '''@Bug Fix List
    '''10/05/11     added

    Public Function fncFileOpenHex(ByVal strRscText As String, ByVal FileName As String, ByRef RomData() As stSectorData, ByVal SectorSize As Integer, ByVal PageSize As Integer) As Boolean

        Dim str_j As String = ""            'データ

        Dim lngStartPoint As Long           'ポイント
        Dim lngGetSize As Long              '読込数
        Dim i As Short
        Dim startAddr As Integer
        Dim RecAddr As Integer
        Dim sectorIndex As Integer
        Dim pageIndex As Integer
        Dim ExAddr As Integer

        Dim blockSize As Integer

        lngStartPoint = 1
        lngGetSize = 0
        blockSize = 0
        startAddr = 0
        sectorIndex = 0
        pageIndex = 0
        ExAddr = 0

        ' Any runtime error below, such as a bad array index or an overflow, jumps to Err_Handle,
        ' which shows the message and returns False; RomData may then be only partly filled.
        On Error GoTo Err_Handle
        ' Starts with sector 0 at address 0 holding one page, so sector 0 exists even when the
        ' file has no data record.
        ReDim RomData(0)
        RomData(0).AddPage(0, PageSize)
        RomData(0).SectorStartAddress = 0

        ' CRLF first becomes CR, then every CR becomes LF, so CRLF, CR and LF endings all end up
        ' as a single LF, the only separator IsReadComplete looks for.
        strRscText = strRscText.Replace(vbCrLf, vbCr)  ' 521-NRP365-06 Add Start
        strRscText = strRscText.Replace(vbCr, vbLf)    ' 521-NRP365-06 Add End

        Do
            ' The third argument is the 1-based read position, so lngStartPoint starts at 1.
            ' lngGetSize receives the length of each line consumed, LF included.
            If (IsReadComplete(strRscText, str_j, lngStartPoint, lngGetSize)) Then
                Exit Do
            End If
            ' In ":LLAAAATT..." the record type sits in columns 8 and 9; any type other than 04
            ' and 00, such as 01 at end of file, falls to Case Else and is skipped.
            Select Case Val("&H" & Mid(str_j, 8, 2) & "&")
                Case 4                                                                          ' Record type
                    ' The extended linear address becomes the upper 16 bits for every later data
                    ' record, e.g. ":020000040001F9" gives Mid = "0001" and ExAddr = &H10000,
                    ' until the next type 04 record replaces it.
                    ExAddr = Val("&H" & Mid(str_j, 10, 4) & "&") * 65536
                Case 0                                                                          ' Record type
                    ' The byte count is in columns 2 and 3 and the 16-bit offset in columns 4 to
                    ' 7, e.g. ":10010000..." gives 16 bytes starting at ExAddr + &H100.
                    blockSize = Val("&H" & Mid(str_j, 2, 2) & "&")
                    startAddr = ExAddr + Val("&H" & Mid(str_j, 4, 4) & "&")
                    For i = 0 To blockSize - 1
                        RecAddr = startAddr + i
                        ' Example: with SectorSize &H1000, PageSize &H100 and RecAddr &H1234,
                        ' sectorIndex is 1, pageIndex is &H234 \ &H100 = 2, and the byte lands at
                        ' offset &H34 of that page.
                        sectorIndex = RecAddr \ SectorSize
                        pageIndex = (RecAddr Mod SectorSize) \ PageSize
                        ' Sectors are added one at a time, each with its first page, and pages are
                        ' appended only to the last sector, each at its own address, so sectors and
                        ' pages that the records skip hold &HFF. Records are therefore expected in
                        ' ascending address order. An index beyond what was allocated raises an
                        ' error and ends in Err_Handle.
                        While (sectorIndex > UBound(RomData))
                            ReDim Preserve RomData(UBound(RomData) + 1)
                            ' A new sector's start address is its index times SectorSize, and its
                            ' first page starts at that same address.
                            RomData(UBound(RomData)).SectorStartAddress = UBound(RomData) * SectorSize
                            RomData(UBound(RomData)).AddPage(UBound(RomData) * SectorSize, PageSize)
                        End While
                        While (pageIndex > UBound(RomData(UBound(RomData)).PageData))
                            RomData(UBound(RomData)).AddPage(sectorIndex * SectorSize + (UBound(RomData(UBound(RomData)).PageData) + 1) * PageSize, PageSize)
                        End While
                        ' Data byte i is the hex pair at column 10 + 2i; its offset in the page is
                        ' its address minus the page's start address.
                        RomData(sectorIndex).PageData(pageIndex).SendData(RecAddr - (sectorIndex * SectorSize + pageIndex * PageSize)) = Val("&H" & Mid(str_j, 10 + i * 2, 2) & "&")
                    Next
                Case Else

            End Select
        Loop
        ' In debug mode the filled send buffers are written as text into the application folder,
        ' named after the source file.
        If (DebugMode) Then subRomData2TextFile(0, RomData, FileName)
        fncFileOpenHex = True
        Exit Function
Err_Handle:
        ' The error text is shown to the user here, and the caller only receives False.
        MsgBox(Err.Description())
        fncFileOpenHex = False

    End Function
    ''' <summary>
    ''' Convert motorola text to rom data.
    ''' </summary>
    ''' <param name="strRscText">Motorola text data. This is a processing object. In response to the operation, this contents changes.</param>
    ''' <param name="FileName">File name which is contents 'strRscText'.</param>
    ''' <param name="RomData">Rom data.</param>
    ''' <param name="SizeInfo">Cpu rom size information.</param>
    '''-------------------------------
    '''Date        : 10/05/11
    '''Name        : fncFileOpenMot
    '''@Bug Fix List
    '''10/05/11     added

    Public Function fncFileOpenMot(ByVal strRscText As String, _
                                   ByVal FileName As String, _
                                   ByRef RomData() As stSectorData, _
                                   ByVal SizeInfo As stCpuRomSizeTable) As Boolean
        Dim str_j As String = ""            'データ

        Dim lngStartPoint As Long           'ポイント
        Dim lngGetSize As Long              '読込数
        Dim i As Integer
        Dim BlockSize As Short
        Dim StartAddr As Integer
        Dim RecAddr As Integer
        Dim sectorIndex As Integer
        Dim str_line As String

        str_line = ""
        BlockSize = 0
        StartAddr = 0
        sectorIndex = 0
        RecAddr = 0

        lngStartPoint = 1
        lngGetSize = 0

        ' One sector per entry of SizeInfo.Sector, each with its start address copied over; pages
        ' are created by AddData using that sector's own page size.
        ReDim RomData(UBound(SizeInfo.Sector))
        For i = 0 To UBound(RomData)
            RomData(i).SectorStartAddress = SizeInfo.Sector(i).SectorStartAddress
        Next

        ' Same normalization as the hex reader, so every line ending becomes a single LF before
        ' splitting.
        strRscText = strRscText.Replace(vbCrLf, vbLf)  ' 521-NRP365-06 Add Start
        strRscText = strRscText.Replace(vbCr, vbLf)    ' 521-NRP365-06 Add End

        Do
            If (IsReadComplete(strRscText, str_j, lngStartPoint, lngGetSize)) Then
                Exit Do
            End If
            ' The first two characters name the record; S0 headers and the S7, S8 and S9 end
            ' records are read but store nothing.
            str_line = Mid(str_j, 1, 2)
            '****** Record Type *******
            Select Case str_line
                Case "S0"
                Case "S1"
                    ' For S1 the count covers a 2-byte address, the data and one checksum byte, so
                    ' there are count minus 3 data bytes starting at column 9, e.g. "S1130000..."
                    ' gives &H13 = 19 and bytes 0 to 15.
                    BlockSize = Val("&H" & Mid(str_j, 3, 2) & "&")
                    StartAddr = Val("&H" & Mid(str_j, 5, 4) & "&")
                    For i = 0 To BlockSize - 4
                        RecAddr = StartAddr + i
                        ' The sector is looked up per byte, so a record that crosses a sector
                        ' boundary splits its bytes between sectors; the byte is stored with that
                        ' sector's page size.
                        sectorIndex = SizeInfo.GetSectorIndex(RecAddr)
                        RomData(sectorIndex).AddData(RecAddr, SizeInfo.Sector(sectorIndex).PageSize, Val("&H" & Mid(str_j, 9 + i * 2, 2) & "&"))
                    Next
                Case "S2"
                    BlockSize = Val("&H" & Mid(str_j, 3, 2) & "&")
                    ' S2 uses a 3-byte address in columns 5 to 10, so data is count minus 4 bytes
                    ' starting at column 11.
                    StartAddr = Val("&H" & Mid(str_j, 5, 6) & "&")
                    For i = 0 To BlockSize - 5
                        RecAddr = StartAddr + i
                        sectorIndex = SizeInfo.GetSectorIndex(RecAddr)
                        RomData(sectorIndex).AddData(RecAddr, SizeInfo.Sector(sectorIndex).PageSize, Val("&H" & Mid(str_j, 11 + i * 2, 2) & "&"))
                    Next
                Case "S3"
                    BlockSize = Val("&H" & Mid(str_j, 3, 2) & "&")
                    ' S3 uses a 4-byte address in columns 5 to 12, so data is count minus 5 bytes
                    ' starting at column 13.
                    StartAddr = Val("&H" & Mid(str_j, 5, 8) & "&")
                    For i = 0 To BlockSize - 6
                        RecAddr = StartAddr + i
                        sectorIndex = SizeInfo.GetSectorIndex(RecAddr)
                        RomData(sectorIndex).AddData(RecAddr, SizeInfo.Sector(sectorIndex).PageSize, Val("&H" & Mid(str_j, 13 + i * 2, 2) & "&"))
                    Next
                Case "S7"
                Case "S8"         'EEPROM の強制トリマ
                Case "S9"
                Case Else

            End Select
        Loop
        ' There is no error handler here, so a parse or index error propagates to the caller
        ' instead of returning False.
        If (DebugMode) Then subRomData2TextFile(0, RomData, FileName)
        Return True

    End Function

    Public Function CheckPackageFolder() As Boolean
        Dim IsPackID As Boolean
        IsPackID = False
        ' All four checkboxes are cleared and disabled first so no state from an earlier package
        ' remains; the EEPROM checkbox is not re-enabled anywhere in this method.
        With Main.CheckBoxCPU
            .CheckState = CheckState.Unchecked
            .Enabled = False
        End With
        With Main.CheckBoxFPGA
            .CheckState = CheckState.Unchecked
            .Enabled = False
        End With
        With Main.CheckBoxDSP
            .CheckState = CheckState.Unchecked
            .Enabled = False
        End With
        With Main.CheckBoxEEPROM
            .CheckState = CheckState.Unchecked
            .Enabled = False
        End With

        ' Only the presence of package-ID text decides the result; its settings are loaded before
        ' the image checkboxes are enabled, and the method returns True only in this branch.
        If (FirmwareRscTexts.PID_Data IsNot Nothing) Then
            IsPackID = True
            fncFileOpenPID(FirmwareRscTexts.PID_Data)
            If (FirmwareRscTexts.Cpu IsNot Nothing) Then
                With Main.CheckBoxCPU
                    .CheckState = CheckState.Checked
                    .Enabled = True
                End With
            End If
            If (FirmwareRscTexts.Fpga IsNot Nothing) Then
                With Main.CheckBoxFPGA
                    .CheckState = CheckState.Checked
                    .Enabled = True
                End With
            End If
            If (FirmwareRscTexts.Dsp IsNot Nothing) Then
                With Main.CheckBoxDSP
                    .CheckState = CheckState.Checked
                    .Enabled = True
                End With
            End If
        Else
            IsPackID = False
        End If
        Return IsPackID
    End Function

    Public Sub subRomData2TextFile(ByVal Mode As Integer, ByVal RomData() As stSectorData, ByVal FileName As String)
        Dim str_line As String
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim str_pFileName As String
        Dim str_ext As String

        ' The name after the last backslash is kept, and its extension is the text after the last
        ' dot, e.g. "C:\fw\APP.HEX" gives "APP.HEX" and "HEX", and the dump is named
        ' "SEND_APP.txt".
        Dim str_s() As String = FileName.Split("\")
        str_pFileName = str_s(UBound(str_s))
        str_s = str_pFileName.Split(".")
        str_ext = str_s(UBound(str_s))

        ' Mode 0 dumps SendData with a SEND_ prefix and Mode 1 dumps ReadData with a READ_ prefix;
        ' any other mode writes nothing.
        Select Case Mode
            Case 0
                ' The file is overwritten rather than appended and uses the system default ANSI
                ' encoding.
                Dim stw As New System.IO.StreamWriter(AppFolder & "\" & "SEND_" & str_pFileName.Replace(str_ext, "txt"), False, System.Text.Encoding.Default)
                For i = 0 To UBound(RomData)
                    stw.WriteLine("Sector : " & i.ToString() & " / Start address : " & Right("00000000" & Hex(RomData(i).SectorStartAddress), 8))
                    If (RomData(i).PageData IsNot Nothing) Then
                        For j = 0 To UBound(RomData(i).PageData)
                            str_line = ""
                            ' Each row shows 16 bytes after an 8-digit address, page start plus k;
                            ' the inner loop reads k to k + 15, so page buffers are expected to
                            ' hold a multiple of 16 bytes.
                            For k = 0 To UBound(RomData(i).PageData(j).SendData) Step 16
                                str_line = (Right("00000000" & Hex(RomData(i).PageData(j).PageStartAddress + k), 8) & " : ")
                                For m As Integer = k To k + 15
                                    str_line &= Right("00" & Hex(RomData(i).PageData(j).SendData(m)), 2)
                                Next
                                stw.WriteLine(str_line)
                            Next
                        Next
                    Else
                        ' A sector that never received a page gets this single line instead of a
                        ' dump.
                        stw.WriteLine("This sector have no data.")
                    End If
                Next
                stw.Close()
            Case 1
                Dim stw As New System.IO.StreamWriter(AppFolder & "\" & "READ_" & str_pFileName.Replace(str_ext, "txt"), False, System.Text.Encoding.Default)
                For i = 0 To UBound(RomData)
                    stw.WriteLine("Sector : " & i.ToString() & " / Start address : " & Right("00000000" & Hex(RomData(i).SectorStartAddress), 8))
                    If (RomData(i).PageData IsNot Nothing) Then
                        For j = 0 To UBound(RomData(i).PageData)
                            str_line = ""
                            ' Same layout as mode 0, but the bytes come from ReadData, so the two
                            ' dumps can be compared row by row.
                            For k = 0 To UBound(RomData(i).PageData(j).SendData) Step 16
                                str_line = (Right("00000000" & Hex(RomData(i).PageData(j).PageStartAddress + k), 8) & " : ")
                                For m As Integer = k To k + 15
                                    str_line &= Right("00" & Hex(RomData(i).PageData(j).ReadData(m)), 2)
                                Next
                                stw.WriteLine(str_line)
                            Next
                        Next
                    Else
                        stw.WriteLine("This sector have no data.")
                    End If
                Next
                stw.Close()
        End Select
    End Sub

#End Region

#Region "Public Sub Concrete"

    Public Sub fncFileOpenPID(ByVal strRscText As String)

        Dim val_Line As String
        Dim str_RetVal() As String
        Dim str_RetVal2() As String
        Dim lngStartPoint As Long
        Dim lngGetSize As Long

        lngStartPoint = 1
        lngGetSize = 0
        val_Line = ""

        ' Checksum fields are preset before parsing, so a file without the check-sum keys keeps
        ' these values.
        SizeFpga.Checksum = &H70000
        SizeFpga.ChecksumAns = &H70000
        SizeDsp.Checksum = DEF_DSP_CHECKSUM
        SizeDsp.ChecksumAns = &H70000

        ' Line endings are normalized to LF, as in the two image readers.
        strRscText = strRscText.Replace(vbCrLf, vbLf)  ' 521-NRP365-06 Add Start
        strRscText = strRscText.Replace(vbCr, vbLf)    ' 521-NRP365-06 Add End

        Do
            If (IsReadComplete(strRscText, val_Line, lngStartPoint, lngGetSize)) Then
                Exit Do
            End If
            ' "#" starts a comment, so everything from it to the end of the line is dropped.
            If val_Line.Contains("#") = True Then
                val_Line = val_Line.Remove(val_Line.IndexOf("#"))
            End If
            val_Line = val_Line.ToUpper()                                                       ' Convert to upper case
            val_Line = val_Line.Replace(vbTab, " ")
            ' Upper-casing first lets "0x" match here. The 0x, &H and $ prefixes are stripped so
            ' every value is bare hex before "&H" is prepended below. The "&" appended there makes
            ' Val return a Long, so a value like 8000 stays positive.
            val_Line = val_Line.Replace("0X", "")
            val_Line = val_Line.Replace("&H", "")
            val_Line = val_Line.Replace("$", "")
            ' Lines are "KEY = VALUE"; a line whose key matches no case, including a blank line,
            ' is ignored, while a recognized key must have an "=" after it.
            str_RetVal = val_Line.Split("=")                                                    ' parse parameter
            Select Case Trim(str_RetVal(0))
                Case "BAUDRATE"
                    ' The baud rate is read as decimal; zero or non-numeric text falls back to
                    ' 9600.
                    If Val(Trim(str_RetVal(1))) <> 0 Then
                        ComBaudrate = Val(Trim(str_RetVal(1)))
                    Else
                        ComBaudrate = 9600
                    End If

                Case "PARITY"
                    ' Parity names are matched after upper-casing, so "even" works; any other word
                    ' selects no parity.
                    Select Case Trim(str_RetVal(1))
                        Case "NONE"
                            ComParity = Parity.None
                        Case "ODD"
                            ComParity = Parity.Odd
                        Case "EVEN"
                            ComParity = Parity.Even
                        Case Else
                            ComParity = Parity.None
                    End Select

                Case "FPGA_ROM_SIZE"
                    ' Size and checksum values are read as hex, e.g. "FPGA_PAGE_SIZE = 0x100"
                    ' becomes "100" and then 256; zero or unparsable text selects the DEF_
                    ' default.
                    If Val("&H" & Trim(str_RetVal(1)) & "&") <> 0 Then
                        SizeFpga.Rom = Val("&H" & Trim(str_RetVal(1)) & "&")
                    Else
                        SizeFpga.Rom = DEF_FPGA_ROM_SIZE
                    End If

                Case "FPGA_SECTOR_SIZE"
                    If Val("&H" & Trim(str_RetVal(1)) & "&") <> 0 Then
                        SizeFpga.Sector = Val("&H" & Trim(str_RetVal(1)) & "&")
                    Else
                        SizeFpga.Sector = DEF_FPGA_SECTOR_SIZE
                    End If

                Case "FPGA_PAGE_SIZE"
                    If Val("&H" & Trim(str_RetVal(1)) & "&") <> 0 Then
                        SizeFpga.Page = Val("&H" & Trim(str_RetVal(1)) & "&")
                    Else
                        SizeFpga.Page = DEF_FPGA_PAGE_SIZE
                    End If

                Case "FPGA_CHECK_SUM"
                    If Val("&H" & Trim(str_RetVal(1)) & "&") <> 0 Then
                        SizeFpga.Checksum = Val("&H" & Trim(str_RetVal(1)) & "&")
                    Else
                        SizeFpga.Checksum = DEF_FPGA_CHECKSUM
                    End If

                Case "DSP_ROM_SIZE"
                    If Val("&H" & Trim(str_RetVal(1)) & "&") <> 0 Then
                        SizeDsp.Rom = Val("&H" & Trim(str_RetVal(1)) & "&")
                    Else
                        SizeDsp.Rom = DEF_DSP_ROM_SIZE
                    End If

                Case "DSP_SECTOR_SIZE"
                    If Val("&H" & Trim(str_RetVal(1)) & "&") <> 0 Then
                        SizeDsp.Sector = Val("&H" & Trim(str_RetVal(1)) & "&")
                    Else
                        SizeDsp.Sector = DEF_DSP_SECTOR_SIZE
                    End If

                Case "DSP_PAGE_SIZE"
                    If Val("&H" & Trim(str_RetVal(1)) & "&") <> 0 Then
                        SizeDsp.Page = Val("&H" & Trim(str_RetVal(1)) & "&")
                    Else
                        SizeDsp.Page = DEF_DSP_PAGE_SIZE
                    End If

                Case "DSP_CHECK_SUM"
                    If Val("&H" & Trim(str_RetVal(1)) & "&") <> 0 Then
                        SizeDsp.Checksum = Val("&H" & Trim(str_RetVal(1)) & "&")
                    Else
                        SizeDsp.Checksum = DEF_DSP_CHECKSUM
                    End If

                Case "CPU_SECTOR"
                    ' CPU_SECTOR needs exactly four comma-separated fields: three hex numbers and
                    ' a flag read by CBool, which after upper-casing accepts TRUE, FALSE or a
                    ' number. Lines with any other field count are skipped, and each valid line is
                    ' passed to SizeCpu.AddSector in file order.
                    str_RetVal2 = str_RetVal(1).Split(",")
                    If str_RetVal2.Length = 4 Then
                        SizeCpu.AddSector(Convert.ToInt32(Trim(str_RetVal2(0)), 16), Convert.ToInt32(Trim(str_RetVal2(1)), 16), Convert.ToInt32(Trim(str_RetVal2(2)), 16), CBool(Trim(str_RetVal2(3))))
                    End If
            End Select
        Loop
    End Sub

#End Region

#Region " Private Func "

    ''' <summary>
    ''' Create one line and indicates how far it has read from top one line to text.
    ''' </summary>
    ''' <param name="pStrRsrc">Input text. This text changes in response to operate this sub.</param>
    ''' <param name="pTmp">Output one line text.</param>
    ''' <param name="pStartIndex">Input and output start index for pStrRsrc.</param>
    ''' <param name="pBackGetSize">Input and output size of the line read.</param>
    '''-------------------------------
    '''Date        : 10/05/11
    '''Name        : IsReadComplete
    '''@Bug Fix List
    '''10/05/11     added
    '''10/05/18     Modify. Getting from end of line is illegal.
    Private Function IsReadComplete(ByRef pStrRsrc As String, ByRef pTmp As String, ByRef pStartIndex As Long, ByRef pBackGetSize As Long) As Boolean

        Dim returnpos As Long               '改行を示すLFの表記位置

        ' Finds the next LF at or after the current 1-based position.
        returnpos = InStr(pStartIndex, pStrRsrc, vbLf, CompareMethod.Text)
        If (returnpos > 0) Then
            ' The size counts the LF but the returned line does not, e.g. for "AB" LF "CD" from
            ' position 1 the LF is at 3, so the size is 3, the line is "AB" and the next start is
            ' 4.
            pBackGetSize = returnpos - pStartIndex + 1
            pTmp = Mid(pStrRsrc, pStartIndex, pBackGetSize - 1)
            pStartIndex = pStartIndex + pBackGetSize
            Return False
        ElseIf (pStrRsrc.Length >= pStartIndex) Then
            pBackGetSize = pStrRsrc.Length - pStartIndex + 1
            pTmp = Mid(pStrRsrc, pStartIndex, pBackGetSize)
            pStartIndex = pStartIndex + pBackGetSize
            Return False
        End If
        ' Reached once the position passes the end of the text; two LFs in a row instead give an
        ' empty line with False, so callers do see blank lines.
        pTmp = vbNullString
        Return True
    End Function

#End Region


End Module

Module basMsg

    ''' <summary>
    ''' The order of the names sets their integer values, which SubMsg selects on.
    ''' </summary>
    Public Enum MSG
        UNABLECONNECT           '通信できない規定エラー
        PREMIT_SEND
        COMPLETE_SEND
        FAIL
        NO_FILES
        CANT_FOUND_FILES
        CANT_FOUND_FOLDER
        CANT_FOUND_COM_PORT
        PACKAGE_UNMATCH
        PREMIT_READ
        COMPLETE_READ
        VERIFY_ERROR
        DISPLAY_MICOM_VERSION
    End Enum

    ''' <summary>
    ''' strMsg is read only for DISPLAY_MICOM_VERSION; the return value is the button pressed, so
    ''' the YesNo prompts PREMIT_SEND and PREMIT_READ give Yes or No.
    ''' </summary>
    Public Function SubMsg(ByRef intMsg As MSG, ByRef strMsg As String) As DialogResult

        Dim strMsgText As String
        Dim wButtons As MessageBoxButtons
        Dim wIcon As MessageBoxIcon

        Select Case intMsg
            Case MSG.UNABLECONNECT
                strMsgText = "Unable to connect to Digital Wireless." & vbCr & "Please be sure of the USB connection."
                wButtons = MessageBoxButtons.OK
                wIcon = MessageBoxIcon.Error
            Case MSG.PREMIT_SEND
                strMsgText = "Are you sure you want to write data?"
                wButtons = MessageBoxButtons.YesNo
                wIcon = MessageBoxIcon.Question
            Case MSG.COMPLETE_SEND
                strMsgText = "Update is successfull."
                wButtons = MessageBoxButtons.OK
                wIcon = MessageBoxIcon.Information
            Case MSG.FAIL
                strMsgText = "Update is faild." & vbCr & "Please turn off the Digital Wireless and retry."
                wButtons = MessageBoxButtons.OK
                wIcon = MessageBoxIcon.Error
            Case MSG.NO_FILES
                strMsgText = "Required files are not found."
                wButtons = MessageBoxButtons.OK
                wIcon = MessageBoxIcon.Error
            Case MSG.CANT_FOUND_COM_PORT
                strMsgText = "A port of the proposed name does not exist."
                wButtons = MessageBoxButtons.OK
                wIcon = MessageBoxIcon.Error
            Case MSG.CANT_FOUND_FILES
                strMsgText = "A file of the proposed name does not exist."
                wButtons = MessageBoxButtons.OK
                wIcon = MessageBoxIcon.Error
            Case MSG.CANT_FOUND_FOLDER
                strMsgText = "A directory of the proposed name does not exist."
                wButtons = MessageBoxButtons.OK
                wIcon = MessageBoxIcon.Error
            Case MSG.PACKAGE_UNMATCH
                strMsgText = "Detected device is not match with selected package."
                wButtons = MessageBoxButtons.OK
                wIcon = MessageBoxIcon.Error
            Case MSG.PREMIT_READ
                strMsgText = "Are you sure you want to read data?"
                wButtons = MessageBoxButtons.YesNo
                wIcon = MessageBoxIcon.Question
            Case MSG.COMPLETE_READ
                strMsgText = "Read rom data is complete." & vbCr & "Raed data are saved into the app folder."
                wButtons = MessageBoxButtons.OK
                wIcon = MessageBoxIcon.Information
            Case MSG.VERIFY_ERROR
                strMsgText = "Verify error are detected."
                wButtons = MessageBoxButtons.OK
                wIcon = MessageBoxIcon.Error
            Case MSG.DISPLAY_MICOM_VERSION
                strMsgText = "Version : " & strMsg
                wButtons = MessageBoxButtons.OK
                wIcon = MessageBoxIcon.Information
            Case Else
                ' Every MSG name has its own case, so this branch only runs for an integer outside
                ' the enum and shows a blank message.
                strMsgText = " "
                wButtons = MessageBoxButtons.OK
                wIcon = MessageBoxIcon.None
        End Select

        ' Main is brought to the front because it owns the dialog shown next.
        Main.Activate()

        SubMsg = MessageBox.Show(Main, strMsgText, STR_CAPTION, wButtons, wIcon)


    End Function
End Module
