Namespace My.Resources

    ''' <summary>
    ''' The package: its settings text and the firmware images, each a text resource.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Module rscZTX_M02RC

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("WelroLia.rscZTX_M02RC", GetType(rscZTX_M02RC).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property PID_0825() As String
            Get
                Return ResourceManager.GetString("PID_0825")
            End Get
        End Property

        Friend ReadOnly Property ztx_cpu_BI_1_000_121226a() As String
            Get
                Return ResourceManager.GetString("ztx_cpu_BI_1_000_121226a")
            End Get
        End Property

        Friend ReadOnly Property ZTX_HH_FPGA_BI_V1_00_121128AA() As String
            Get
                Return ResourceManager.GetString("ZTX_HH_FPGA_BI_V1_00_121128AA")
            End Get
        End Property
    End Module

End Namespace
