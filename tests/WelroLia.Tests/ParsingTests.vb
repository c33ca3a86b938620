Imports System.IO
Imports System.IO.Ports

''' <summary>The rules the jobs rest on: the image and package parsers, the dumps and the layouts.</summary>
Public Class ParsingTests

    <Fact>
    Public Sub FileOpenHex_PlacesBytesBySectorAndPage_AfterTheExtendedAddress()
        ' RomData starts as Nothing, so the parser must build the sector array itself.
        Dim RomData() As stSectorData = Nothing
        ' In Intel HEX terms these are 4 bytes at 0x0000, 1 byte at 0x0100, a type 05
        ' start-address record, an extended linear address of 0x0001 (upper 16 bits), 2 bytes at
        ' offset 0 (so 0x10000), and the end record.
        Dim Text As String = Join({":040000001122334452", ":0101000055A9", ":0400000500000000F7", ":020000040001F9", ":02000000667721", ":00000001FF"}, vbCrLf)

        ' With a 0x10000 sector and a 0x100 page, 0x0100 lands in page 1 of sector 0, and 0x10000
        ' lands in sector 1.
        Assert.True(fncFileOpenHex(Text, "FPGA.hexout", RomData, &H10000, &H100))
        Assert.Equal(2, RomData.Length)
        ' Bytes that no record fills read as 0xFF.
        Assert.Equal({&H11S, &H22S, &H33S, &H44S, &HFFS}, RomData(0).PageData(0).SendData.Take(5))
        Assert.Equal(&H100, RomData(0).PageData(1).PageStartAddress)
        Assert.Equal(&H55S, RomData(0).PageData(1).SendData(0))
        Assert.Equal(&H10000, RomData(1).SectorStartAddress)
        Assert.Equal({&H66S, &H77S, &HFFS}, RomData(1).PageData(0).SendData.Take(3))
    End Sub

    <Fact>
    Public Sub FileOpenHex_GivesSkippedSectorsAndPagesTheirOwnAddresses_AndTellsOfARecordThatGoesBack()
        Ui.Run(Sub()
                   Dim RomData() As stSectorData = Nothing
                   ' One byte at 0x0230 with 0x100 sectors and 0x10 pages creates sectors 0, 0x100
                   ' and 0x200, and fills pages 0x200 through 0x230 up to the data.
                   Assert.True(fncFileOpenHex(":010230009934", "FPGA.hexout", RomData, &H100, &H10))
                   Assert.Equal({0, &H100, &H200}, RomData.Select(Function(Sector) Sector.SectorStartAddress))
                   ' A skipped sector still gets a single page at its own start address.
                   Assert.Equal(&H100, RomData(1).PageData.Single().PageStartAddress)
                   Assert.Equal({&H200, &H210, &H220, &H230}, RomData(2).PageData.Select(Function(Page) Page.PageStartAddress))
                   Assert.Equal(&H99S, RomData(2).PageData(3).SendData(0))

                   ' The record at 0x0050 comes after one at 0x0100, so the parse fails and shows
                   ' a message box; Ui.Run clicks the box and keeps its text.
                   Assert.False(fncFileOpenHex(":010100005AA4" & vbLf & ":010050005A55", "FPGA.hexout", RomData, &H100, &H10))
                   Assert.Single(Ui.Messages)
               End Sub)
    End Sub

    <Fact>
    Public Sub FileOpenMot_ReadsS1S2S3IntoTheSectorsPages_AndSkipsTheOthers()
        Dim Layout As stCpuRomSizeTable
        Dim RomData() As stSectorData = Nothing
        Layout.AddSector(0, &H100, &H10, True)
        Layout.AddSector(&H100, &H10000, &H100, True)

        ' The S0 and S9 records are skipped. The S1 record gives 16-bit address 0x10, S2 gives
        ' 24-bit 0x120, and S3 gives 32-bit 0x200. Lines are split on a bare CR.
        Assert.True(fncFileOpenMot(Join({"S004000054A7", "S1050010A1A2A7", "S205000120B128", "S30700000200C1C273", "S9030000FC"}, vbCr), "CPU.srec", RomData, Layout))
        Assert.Equal(&H10, RomData(0).PageData.Single().PageStartAddress)
        Assert.Equal({&HA1S, &HA2S, &HFFS}, RomData(0).PageData(0).SendData.Take(3))
        Assert.Equal({&H100, &H200}, RomData(1).PageData.Select(Function(Page) Page.PageStartAddress))
        ' 0x120 falls in the second sector's 0x100 page at offset 0x20.
        Assert.Equal(&HB1S, RomData(1).PageData(0).SendData(&H20))
        Assert.Equal({&HC1S, &HC2S}, RomData(1).PageData(1).SendData.Take(2))
    End Sub

    <Fact>
    Public Sub FileOpenPID_ReadsKeysPastCommentsAndPrefixes_AndFallsBackToDefaults()
        ' These are shared module globals, so they are restored in Finally for the tests that
        ' follow.
        Dim Saved As Object() = {ComBaudrate, ComParity, SizeFpga, SizeDsp, SizeCpu}
        Try
            SizeCpu = New stCpuRomSizeTable
            ' Keys are case-insensitive and take values in 0x, &H and $ forms. A trailing #
            ' comment and a tab are ignored. The middle CPU_SECTOR line has no erase flag.
            fncFileOpenPID(Join({"# package", "baudrate = 115200   # decimal", "PARITY=even", "FPGA_ROM_SIZE = 0x40000", "FPGA_SECTOR_SIZE = &H8000",
                                 "FPGA_PAGE_SIZE = $80", "FPGA_CHECK_SUM = 0", "DSP_CHECK_SUM = 0", "CPU_SECTOR = 0x0,0x1000,0x100,TRUE",
                                 "CPU_SECTOR = 0x1000, 0x1000, 0x100", "CPU_SECTOR =" & vbTab & "0x2000, 0x2000, 0x80, false"}, vbCrLf))
            Assert.Equal(115200, ComBaudrate)
            Assert.Equal(Parity.Even, ComParity)
            Assert.Equal({&H40000, &H8000, &H80, 0}, {SizeFpga.Rom, SizeFpga.Sector, SizeFpga.Page, SizeFpga.Checksum})
            ' A zero DSP checksum is read as 0x70000, while a zero FPGA checksum stays 0.
            Assert.Equal(&H70000, SizeDsp.Checksum)
            ' The CPU_SECTOR line that lacks its fourth field is dropped, so two sectors remain.
            Assert.Equal(2, SizeCpu.Sector.Length)
            Assert.Equal(New stCpuSectorInfo With {.SectorStartAddress = &H2000, .SectorSize = &H2000, .PageSize = &H80, .EraseEnable = False}, SizeCpu.Sector(1))

            ' Values that are zero or unknown fall back to 9600 baud, no parity and a 0x80000 FPGA
            ' ROM.
            fncFileOpenPID("BAUDRATE = 0" & vbLf & "PARITY = MARK" & vbLf & "FPGA_ROM_SIZE = 0")
            Assert.Equal(9600, ComBaudrate)
            Assert.Equal(Parity.None, ComParity)
            Assert.Equal(&H80000, SizeFpga.Rom)
        Finally
            ComBaudrate = Saved(0) : ComParity = Saved(1) : SizeFpga = Saved(2) : SizeDsp = Saved(3) : SizeCpu = Saved(4)
        End Try
    End Sub

    <Fact>
    Public Sub CheckPackageFolder_ChecksOnlyTheImagesThePackageHolds()
        Ui.Run(Sub()
                   Dim F As Main = Ui.Form()
                   Dim SavedTexts As stFirmwareRscTexts = FirmwareRscTexts
                   Dim SavedCpu As stCpuRomSizeTable = SizeCpu
                   Try
                       ' With no package ID data the check fails and clears and disables the CPU
                       ' and FPGA boxes.
                       FirmwareRscTexts.PID_Data = Nothing
                       Assert.False(CheckPackageFolder())
                       Assert.False(F.CheckBoxCPU.Checked Or F.CheckBoxCPU.Enabled Or F.CheckBoxFPGA.Checked Or F.CheckBoxFPGA.Enabled)

                       FirmwareRscTexts = SavedTexts
                       FirmwareRscTexts.Cpu = Nothing
                       ' The DSP image holds only the end record, yet its box is still checked and
                       ' enabled.
                       FirmwareRscTexts.Dsp = ":00000001FF"
                       Assert.True(CheckPackageFolder())
                       Assert.False(F.CheckBoxCPU.Checked Or F.CheckBoxCPU.Enabled)
                       Assert.True(F.CheckBoxFPGA.Checked And F.CheckBoxDSP.Checked And F.CheckBoxDSP.Enabled)
                       Assert.False(F.CheckBoxEEPROM.Enabled)
                   Finally
                       FirmwareRscTexts = SavedTexts
                       ' Rerunning the check restores the form's boxes to the saved package.
                       CheckPackageFolder()
                       SizeCpu = SavedCpu
                   End Try
               End Sub)
    End Sub

    <Fact>
    Public Sub RomData2TextFile_DumpsSendOrReadDataInRowsOf16_NamedAfterTheImage()
        Dim SavedFolder As String = AppFolder
        Dim RomData(1) As stSectorData
        ' A fresh temporary folder keeps the dumps apart from the real application folder.
        AppFolder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Try
            RomData(0).SectorStartAddress = &H10000
            ' Address 0x10111 with a 0x20 page rounds to page 0x10100 at offset 0x11, giving two
            ' 16-byte rows.
            RomData(0).AddData(&H10111, &H20, &H5A)
            RomData(0).PageData(0).ReadData(0) = &H1
            RomData(1).SectorStartAddress = &H20000
            ' Mode 0 writes SEND_, mode 1 writes READ_, and mode 2 writes no file, as the count of
            ' 2 shows. The name drops both the folder and the extension.
            subRomData2TextFile(0, RomData, "C:\pkg\image.hexout")
            subRomData2TextFile(1, RomData, "C:\pkg\image.hexout")
            subRomData2TextFile(2, RomData, "other.srec")

            Assert.Equal({"Sector : 0 / Start address : 00010000", "00010100 : FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFF", "00010110 : FF5AFFFFFFFFFFFFFFFFFFFFFFFFFFFF",
                          "Sector : 1 / Start address : 00020000", "This sector have no data."}, File.ReadAllLines(Path.Combine(AppFolder, "SEND_image.txt")))
            Assert.Equal("00010100 : 01FFFFFFFFFFFFFFFFFFFFFFFFFFFFFF", File.ReadAllLines(Path.Combine(AppFolder, "READ_image.txt"))(1))
            Assert.Equal(2, Directory.GetFiles(AppFolder).Length)
        Finally
            Directory.Delete(AppFolder, True)
            AppFolder = SavedFolder
        End Try
    End Sub

    <Fact>
    Public Sub GetSectorIndex_TakesTheFirstSectorInListOrderThatHoldsTheAddress()
        ' The sectors overlap, and the one listed first wins.
        Dim Layout As stCpuRomSizeTable
        Layout.AddSector(0, &H1000, &H100, True)
        Layout.AddSector(&H1000, &H1000, &H100, True)
        Layout.AddSector(&H1800, &H1000, &H100, True)

        Assert.Equal(0, Layout.GetSectorIndex(&HFFF))
        ' 0x1800 is in both sector 1 and sector 2, so index 1 is returned.
        Assert.Equal(1, Layout.GetSectorIndex(&H1800))
        ' Sector 1 ends before 0x2000, since 0x1000 + 0x1000 is exclusive.
        Assert.Equal(2, Layout.GetSectorIndex(&H2000))
    End Sub

    <Fact>
    Public Sub AddData_RoundsToThePageStart_AndAppendsPagesInArrivalOrder()
        Dim Sector As stSectorData
        ' 0x1234 rounds down to page 0x1200 at offset 0x34. 0x1000 then appends a second page, and
        ' 0x12FF joins the first page at offset 0xFF.
        Sector.AddData(&H1234, &H100, &H11)
        Sector.AddData(&H1000, &H100, &H22)
        Sector.AddData(&H12FF, &H100, &H33)

        Assert.Equal({&H1200, &H1000}, Sector.PageData.Select(Function(Page) Page.PageStartAddress))
        Assert.Equal({&H11S, &H33S}, {Sector.PageData(0).SendData(&H34), Sector.PageData(0).SendData(&HFF)})
        Assert.Equal(&H22S, Sector.PageData(1).SendData(0))
    End Sub

End Class
