Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs test code on the one thread that owns the program's form, as the program's UI thread
''' does, and answers each message box with its first button (Yes or OK), keeping its text.
''' </summary>
Friend Module Ui

    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly Work As New BlockingCollection(Of Action)
    Private Worker As Thread

    Public Sub Run(ByVal Action As Action)
        SyncLock Work
            If Worker Is Nothing Then
                Worker = New Thread(AddressOf Serve)
                Worker.IsBackground = True
                Worker.SetApartmentState(ApartmentState.STA)
                Worker.Start()
            End If
        End SyncLock
        Dim Failure As ExceptionDispatchInfo = Nothing
        Dim Done As New ManualResetEventSlim()
        Work.Add(Sub()
                     Try
                         Messages.Clear()
                         Action()
                     Catch ex As Exception
                         Failure = ExceptionDispatchInfo.Capture(ex)
                     End Try
                     Done.Set()
                 End Sub)
        Done.Wait()
        If Failure IsNot Nothing Then Failure.Throw()
    End Sub

    Private Sub Serve()
        Dim Answer As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler Answer.Tick, AddressOf AnswerMessageBox
        Answer.Start()
        For Each Action As Action In Work.GetConsumingEnumerable()
            Action()
        Next
    End Sub

    Private Sub AnswerMessageBox(sender As Object, e As EventArgs)
        For Each Box As Form In Application.OpenForms
            If Box.GetType().Name = "MessageBoxForm" Then
                Dim Buttons() As Button = Field(Box, "buttons")
                If Buttons IsNot Nothing AndAlso Buttons(0) IsNot Nothing Then
                    Messages.Add(Field(Box, "msgbox_text"))
                    Buttons(0).PerformClick()
                    Exit For
                End If
            End If
        Next
    End Sub

    Private Function Field(ByVal Target As Object, ByVal Name As String) As Object
        Return Target.GetType().GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Target)
    End Function

    ''' <summary>The program's form, shown in the stand-in line's folder as the program shows it.</summary>
    Public Function Form() As Main
        Dim Shown As Main = Global.WelroLia.My.MyProject.Forms.Main
        If Not Shown.Visible Then
            Environment.CurrentDirectory = Environment.GetEnvironmentVariable("DEVICE_FOLDER")
            Shown.Show()
            Shown.waitTimeModeChange = 1
        End If
        Return Shown
    End Function

    ''' <summary>Calls a private method of the form.</summary>
    Public Sub CallForm(ByVal Name As String, ParamArray Args() As Object)
        GetType(Main).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form(), Args)
    End Sub

    ''' <summary>Pumps messages until Done or Seconds pass.</summary>
    Public Sub PumpUntil(ByVal Done As Func(Of Boolean), ByVal Seconds As Double)
        Dim Limit As Date = Now.AddSeconds(Seconds)
        Do Until Done() Or Now > Limit
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Lists (or, for Nothing, removes) a serial port as Windows lists it.</summary>
    Public Sub SetSerialPort(ByVal ValueName As String, ByVal PortNo As String)
        Dim Key As RegistryKey = Registry.LocalMachine.CreateSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
        If PortNo Is Nothing Then Key.DeleteValue(ValueName, False) Else Key.SetValue(ValueName, PortNo)
        Key.Close()
    End Sub

    ''' <summary>Makes PortNo the port of a USB device of the PID (or, for Nothing, removes the device).</summary>
    Public Sub SetUsbDevice(ByVal PID As String, ByVal PortNo As String)
        Dim Device As String = "SYSTEM\CurrentControlSet\Enum\USB\VID_0000&" & PID
        If PortNo Is Nothing Then
            Registry.LocalMachine.DeleteSubKeyTree(Device, False)
        Else
            Dim Key As RegistryKey = Registry.LocalMachine.CreateSubKey(Device & "\TEST\Device Parameters")
            Key.SetValue("PortName", PortNo)
            Key.Close()
        End If
    End Sub

End Module
