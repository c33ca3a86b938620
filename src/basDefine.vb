' Holds the program-wide settings and the data structures used to lay out flash memory: default
' ROM, sector and page sizes for two devices, a CPU sector table, and sector and page buffers
' filled byte by byte. subInitParameter copies the default sizes into SizeFpga and SizeDsp, while
' SizeCpu is built up through AddSector and then searched with GetSectorIndex.
' stSectorData.AddData places each byte into a page found by address, creating aligned pages on
' demand. The module also keeps serial receive state, a port list and a recursive control walker.
Imports System.IO.File
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.VBMath

Module basDefine
    Public Const STR_CAPTION As String = "ZTX-M02RC Ver. 1.000 Updater"
    Public Const STR_DATE_CODE As String = "130404A"
    Public AppFolder As String

    Public SizeFpga As stRomSizeTable
    Public SizeDsp As stRomSizeTable
    Public SizeCpu As stCpuRomSizeTable
    ''' <summary>
    ''' Starts as the character code of "A", which is 65.
    ''' </summary>
    Public CpuMode As Integer = Asc("A")
    Public FirmwareRscTexts As stFirmwareRscTexts
    ''' <summary>
    ''' The FPGA defaults give 0x80000 / 0x10000 = 8 sectors, each of 0x10000 / 0x100 = 256 pages.
    ''' </summary>
    Public Const DEF_FPGA_ROM_SIZE As Integer = &H80000
    Public Const DEF_FPGA_SECTOR_SIZE As Integer = &H10000
    Public Const DEF_FPGA_PAGE_SIZE As Integer = &H100
    Public Const DEF_FPGA_CHECKSUM As Integer = &H0
    ''' <summary>
    ''' The DSP defaults give 0x100000 / 0x1000 = 256 sectors, each of 0x1000 / 0x100 = 16 pages.
    ''' </summary>
    Public Const DEF_DSP_ROM_SIZE As Integer = &H100000
    Public Const DEF_DSP_SECTOR_SIZE As Integer = &H1000
    Public Const DEF_DSP_PAGE_SIZE As Integer = &H100
    Public Const DEF_DSP_CHECKSUM As Integer = &H70000
    Public Const DEF_CPU_PAGE_SIZE As Integer = &H100
    Public Const DEF_CPU_SECTOR_SIZE As Integer = &H1000

    Public DebugMode As Boolean = False
    Public DummyCpuFileNameForDebugMode As String = "CPU_For_Debug_Mode.srec"
    Public DummyFpgaFileNameForDebugMode As String = "FPGA_For_Debug_Mode.hexout"
    Public DummyDspFileNameForDebugMode As String = "DSP_For_Debug_Mode.ldf"

    '////// Resource文字列 //////
    ''' <summary>ファームウェア情報用文字列</summary>
    Public Structure stFirmwareRscTexts
        Dim PID_Num As String
        Dim PID_Data As String
        Dim Cpu As String
        Dim Dsp As String
        Dim Fpga As String
    End Structure

    Public PortOpenRetry As Short
    Public PortCloseRequest As Boolean
    Public Enum LOG_TYPE
        MAKE_NEW_FILE = 0
        WRITE_STRING
        WRITE_ERROR
    End Enum
    Public Enum DBG
        WRITE_SEND_DATA = 0
        WRITE_READ_DATA
    End Enum

    Public RxReceivedCount As Integer
    ''' <summary>
    ''' The array is declared with an upper bound of 300, so it holds 301 bytes at indices 0 to 300.
    ''' </summary>
    Public RxBuffer(300) As Byte
    Public TotalRetryCount As Integer


    ''' <summary>
    ''' Stays Nothing until it is assigned, so code that reads it must check for that first.
    ''' </summary>
    Public DWLPort() As stPortAndPID


    ''' <summary>
    ''' Sets only Rom, Sector and Page on the two tables. SizeCpu is not touched here and is filled
    ''' only through AddSector.
    ''' </summary>
    Public Sub subInitParameter()
        SizeFpga.Rom = DEF_FPGA_ROM_SIZE
        SizeFpga.Sector = DEF_FPGA_SECTOR_SIZE
        SizeFpga.Page = DEF_FPGA_PAGE_SIZE

        SizeDsp.Rom = DEF_DSP_ROM_SIZE
        SizeDsp.Sector = DEF_DSP_SECTOR_SIZE
        SizeDsp.Page = DEF_DSP_PAGE_SIZE

    End Sub
    Public Structure stRomSizeTable
        Dim Rom As Integer
        Dim Sector As Integer
        Dim Page As Integer
        Dim Checksum As Integer
        Dim ChecksumAns As Integer
    End Structure

    Public Structure stCpuRomSizeTable
        Dim Sector() As stCpuSectorInfo

        ''' <summary>
        ''' Each call grows Sector by one entry and copies the whole array. Call order sets search
        ''' order, so when ranges overlap, GetSectorIndex returns the sector that was added first.
        ''' </summary>
        Public Sub AddSector(SectorStartAddress As Integer, _
                             SectorSize As Integer, _
                             PageSize As Integer, _
                             EraseEnable As Boolean)

            If Sector Is Nothing Then
                ReDim Sector(0)
            Else
                ReDim Preserve Sector(UBound(Sector) + 1)
            End If

            With Sector(UBound(Sector))
                .SectorStartAddress = SectorStartAddress
                .SectorSize = SectorSize
                .PageSize = PageSize
                .EraseEnable = EraseEnable
            End With
        End Sub
        Public Function GetSectorIndex(address As Integer) As Integer
            Dim i As Integer

            ' Sectors are checked in list order, and the first one whose range holds the address
            ' is returned, or -1 when none does. UBound needs Sector to have at least one entry
            ' from AddSector.
            For i = 0 To UBound(Sector)
                ' The end bound is exclusive. A sector starting at 0x1000 with size 0x1000 covers
                ' 0x1000 through 0x1FFF, and 0x2000 falls outside it.
                If Sector(i).SectorStartAddress <= address And _
                    address < Sector(i).SectorStartAddress + Sector(i).SectorSize Then
                    Return i
                End If
            Next
            Return -1
        End Function

    End Structure

    Public Structure stCpuSectorInfo
        Dim SectorStartAddress As Integer
        Dim SectorSize As Integer
        Dim PageSize As Integer
        Dim EraseEnable As Boolean
    End Structure

    Public Structure stPageData
        Dim PageStartAddress As Integer
        Dim SendData() As Int16
        Dim ReadData() As Int16
        ''' <summary>
        ''' Both arrays get PageSize entries preset to 0xFF (255), stored as Int16. A PageSize of 0
        ''' gives empty arrays.
        ''' </summary>
        Public Sub Initialize(PageStartAddress As Integer, PageSize As Integer)
            ReDim SendData(PageSize - 1)
            ReDim ReadData(PageSize - 1)
            Dim i As Integer

            For i = 0 To UBound(SendData)
                SendData(i) = &HFF
                ReadData(i) = &HFF
            Next
            Me.PageStartAddress = PageStartAddress
        End Sub
    End Structure

    Public Structure stSectorData
        Dim SectorStartAddress As Integer
        Dim PageData() As stPageData
        Public Sub Initialize(SectorStartAddress As Integer, SectorSize As Integer, PageSize As Integer)
            ' Integer division sets the page count, so bytes left over when SectorSize is not a
            ' multiple of PageSize get no page. For example, 0x1000 \ 0x100 gives 16 pages at
            ' offsets 0, 0x100 and so on. A PageSize of 0 raises DivideByZeroException.
            ReDim PageData(SectorSize \ PageSize - 1)
            Dim i As Integer
            For i = 0 To UBound(PageData)
                PageData(i).Initialize(SectorStartAddress + i * PageSize, PageSize)
            Next
            Me.SectorStartAddress = SectorStartAddress
        End Sub
        Public Sub AddPage(PageStartAddress As Integer, PageSize As Integer)
            If PageData Is Nothing Then
                ReDim PageData(0)
            Else
                ReDim Preserve PageData(UBound(PageData) + 1)
            End If
            PageData(UBound(PageData)).Initialize(PageStartAddress, PageSize)
        End Sub
        ''' <summary>
        ''' The range test uses the PageSize argument, so it must match the size the existing pages
        ''' were built with. A byte at 0x1234 with page size 0x100 lands in the page starting at
        ''' 0x1200, at index 0x34. If no page holds it yet, that page is appended. Pages therefore
        ''' stay in creation order, not address order.
        ''' </summary>
        Public Sub AddData(DataAddress As Integer, PageSize As Integer, data As Byte)
            If PageData Is Nothing Then
                AddPage((DataAddress \ PageSize) * PageSize, PageSize)
                PageData(UBound(PageData)).SendData(DataAddress - PageData(UBound(PageData)).PageStartAddress) = data
            Else
                Dim i As Integer
                Dim AddOK As Boolean = False
                For i = 0 To UBound(PageData)
                    If PageData(i).PageStartAddress <= DataAddress And _
                        DataAddress < PageData(i).PageStartAddress + PageSize Then
                        PageData(i).SendData(DataAddress - PageData(i).PageStartAddress) = data
                        AddOK = True
                        Exit For
                    End If
                Next
                If AddOK = False Then
                    AddPage((DataAddress \ PageSize) * PageSize, PageSize)
                    PageData(UBound(PageData)).SendData(DataAddress - PageData(UBound(PageData)).PageStartAddress) = data
                End If
            End If
        End Sub
    End Structure


    Public Structure stPortAndPID
        Dim PortNo As String
        Dim PID As String
    End Structure


    ''' <summary>
    ''' Walks the tree depth-first, adding each child followed by all of its descendants. The top
    ''' control itself is not included in the result.
    ''' </summary>
    Public Function GetAllControls(top As Control) As Control()
        Dim arr As ArrayList = New ArrayList()
        For Each child As Control In top.Controls
            arr.Add(child)
            arr.AddRange(GetAllControls(child))
        Next
        Return DirectCast(arr.ToArray(GetType(Control)), Control())
    End Function

End Module
