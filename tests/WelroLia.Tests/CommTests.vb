''' <summary>basComm's rules and error paths against the device stand-in and the registry.</summary>
Public Class CommTests

    ''' <summary>
    ''' The test expects SerialPort1 to open on this path while no reply ever comes, so fncWaitReply
    ''' can end only when the TimeOut timer sets ComStatus.
    ''' </summary>
    Private Const PORT_OF_NO_DEVICE As String = "/dev/ptmx"

    <Fact>
    Public Sub GetUseComNo_GivesAPortOfNoUsbDeviceAnEmptyPid()
        Ui.Run(Sub()
                   Ui.Form()
                   ' COM5 gets a SERIALCOMM value but no USB key whose Device Parameters name it,
                   ' so fncGetUsbPID runs through every USB key and gives "".
                   Ui.SetSerialPort("\Device\TEST5", "COM5")
                   Try
                       GetUseComNo()
                       Assert.Contains(New stPortAndPID With {.PortNo = "COM5", .PID = ""}, DWLPort)
                       Assert.Contains(New stPortAndPID With {.PortNo = "COM9", .PID = "PID_0825"}, DWLPort)
                   Finally
                       ' The value is removed and the list rebuilt even when an assert fails, so
                       ' no later test sees COM5.
                       Ui.SetSerialPort("\Device\TEST5", Nothing)
                       Ui.CallForm("RefleshComPortSetting")
                   End Try
               End Sub)
    End Sub

    <Fact>
    Public Sub NoAnswer_TimesOut_AndAPortThatWontOpenIsTriedTenTimes()
        Ui.Run(Sub()
                   Dim Selected As Integer = Ui.Form().PortNumber.SelectedIndex
                   Dim Version As String = Nothing
                   Try
                       ' This overwrites the selected DWLPort entry, which is why the Finally
                       ' block rebuilds the port list.
                       DWLPort(Selected).PortNo = PORT_OF_NO_DEVICE
                       subGetVersion(Version)
                       Assert.Null(Version)
                       Assert.Equal(basComm.COM_STS.TIMEOUT, ComStatus)
                       ' Enter Boot Loader goes through the same fncCommand and fncWaitReply path,
                       ' so the silent port also ends it on TIMEOUT.
                       Assert.False(subEnterBootLoader())
                       Assert.Equal(basComm.COM_STS.TIMEOUT, ComStatus)

                       ' COM0 can't be opened, so fncPortOpen counts one failure per try and waits
                       ' a TimerPortOpen tick between tries; at PORT_OPEN_RETRY_MAX (10) it
                       ' returns False with PortOpenRetry left at 10.
                       DWLPort(Selected).PortNo = "COM0"
                       Assert.False(subEnterBootLoader())
                       Assert.Equal(10, PortOpenRetry)
                   Finally
                       Ui.CallForm("RefleshComPortSetting")
                   End Try
               End Sub)
    End Sub

    <Fact>
    Public Sub Nak_FailsTheWrite_WhenTheDeviceCantServeTheRange()
        Ui.Run(Sub()
                   Ui.Form()
                   Dim Saved As stCpuRomSizeTable = SizeCpu
                   SizeCpu = New stCpuRomSizeTable
                   SizeCpu.AddSector(&H10000, &H1000, &H100, True)
                   Try
                       Assert.True(subEnterBootLoader())
                       Assert.False(subWriteMainCpu("S2060100000102F5", "CPU.srec"))
                       ' fncWaitReply leaves its loop as soon as the first byte isn't ACK, so
                       ' RxBuffer holds only the one NAK byte.
                       Assert.Equal({CByte(&H15)}, RxBuffer.Take(RxReceivedCount))
                       Assert.True(subExitBootLoader())
                   Finally
                       SizeCpu = Saved
                   End Try
               End Sub)
    End Sub

    <Fact>
    Public Sub Verify_FailsAndTells_WhenTheFlashHoldsOtherBytes()
        Ui.Run(Sub()
                   Ui.Form()
                   Dim Saved As stCpuRomSizeTable = SizeCpu
                   SizeCpu = New stCpuRomSizeTable
                   SizeCpu.AddSector(&H8000, &H1000, &H100, True)
                   Try
                       Assert.True(subEnterBootLoader())
                       Assert.True(subWriteMainCpu("S10780000F0F0F0F3C", "CPU.srec"))
                       ' Without an erase the flash keeps the bits the first image cleared.
                       SizeCpu.Sector(0).EraseEnable = False
                       Assert.False(subWriteMainCpu("S1078000F0F0F0F0B8", "CPU.srec"))
                       Assert.Equal({"Verify error are detected."}, Ui.Messages)
                       Assert.True(subExitBootLoader())
                   Finally
                       SizeCpu = Saved
                   End Try
               End Sub)
    End Sub

End Class
