' Each test opens frmProtocolTool through the program's own entry point, against the instrument
' stand-in (stubs/Device) on a pseudo-terminal at /dev/ttyUSB0, with stubs/SerialLine installed.
Public Class ProtocolToolTests
    Implements IDisposable

    ''' <summary>
    ''' socat creates this path as a link to its pseudo-terminal, and Dispose waits for the link to
    ''' go so the next test can make it again.
    ''' </summary>
    Private Const Port As String = "/dev/ttyUSB0"
    Private Device As Process
    Private AppThread As Thread
    Private Form As frmProtocolTool

    ''' <summary>
    ''' The shared constructor runs once for the class, before any test opens a form, so
    ''' SerialPort.Open and DataReceived work on the pseudo-terminal for every test.
    ''' </summary>
    Shared Sub New()
        SerialLine.SerialLine.Install()
    End Sub

    ' Values are the stand-in's samples as the form lists them, e.g. "1, -1".
    Private Sub Open(Model As String, Values As String)
        Dim DeviceExe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Device.exe")
        ' Removing the commas turns "1, -1" into the separate arguments "1 -1" that Device.exe
        ' reads as one sample per channel.
        Device = Process.Start("socat", $"PTY,link={Port},raw,echo=0 ""EXEC:mono {DeviceExe} {Model} {Values.Replace(",", "")}""")
        Assert.True(WaitUntil(Function() IO.File.Exists(Port)))
        ' The program's entry point runs its message loop on this separate STA thread, so the test
        ' thread stays free to drive the form through Invoke.
        AppThread = New Thread(Sub() GetType(frmProtocolTool).Assembly.EntryPoint.Invoke(Nothing, {New String() {}}))
        AppThread.SetApartmentState(ApartmentState.STA)
        AppThread.Start()
        ' The form is listed before its Load has filled the Port box.
        Assert.True(WaitUntil(Function() Application.OpenForms.OfType(Of frmProtocolTool).Any(Function(Open) Open.cmbPorts.Items.Count > 0)))
        Form = Application.OpenForms.OfType(Of frmProtocolTool).First()
    End Sub

    Private Sub Connect(Model As String)
        ' Selecting the port is the only step the tests take to connect; the bin and info replies
        ' are then expected in the list.
        Form.Invoke(Sub() Form.cmbPorts.SelectedItem = Port)
        Assert.True(WaitUntil(Function() Lines().Contains($"info 1 {Model}0")))
        ' The form may record the model just after the reply is listed.
        Thread.Sleep(200)
    End Sub

    Private Sub Send(Command As String)
        ' BeginInvoke does not wait for the click to finish, so the test thread can still act
        ' while a modal box such as the ASCII warning is open.
        Form.BeginInvoke(Sub()
                             Form.txtCommand.Text = Command
                             Form.btnSendCommand.PerformClick()
                         End Sub)
    End Sub

    Private Function Lines() As String()
        ' The list is read on the form's own thread and copied to an array, so the caller gets a
        ' snapshot.
        Return CType(Form.Invoke(Function() Form.lbOutput.Items.Cast(Of String).ToArray()), String())
    End Function

    ''' <summary>
    ''' Polls every 50 ms for about five seconds and returns False instead of throwing, so each
    ''' caller decides what a timeout means.
    ''' </summary>
    Private Shared Function WaitUntil(Condition As Func(Of Boolean)) As Boolean
        Dim Watch = Stopwatch.StartNew()
        While Not Condition()
            If Watch.ElapsedMilliseconds > 5000 Then Return False
            Thread.Sleep(50)
        End While
        Return True
    End Function

    <Fact>
    Public Sub StartListsThePortsNotConnected()
        Open("155", "1")
        Assert.Contains(Port, CType(Form.Invoke(Function() Form.cmbPorts.Items.Cast(Of String).ToArray()), String()))
        Assert.Equal("Not Connected", Form.Invoke(Function() Form.lblConnectStatus.Text))
        Assert.False(Form.Invoke(Function() Form.btnSendCommand.Enabled))
    End Sub

    <Fact>
    Public Sub ConnectSendsBinAndInfoAndShowsTheReplies()
        Open("155", "1")
        Connect("155")
        Assert.Equal({"bin", "info 1 1550"}, Lines())
        Assert.Equal("Connected", Form.Invoke(Function() Form.lblConnectStatus.Text))
        Assert.True(Form.Invoke(Function() Form.btnSendCommand.Enabled))
    End Sub

    <Fact>
    Public Sub ConnectToAPortThatHasGoneShowsNotConnected()
        Open("155", "1")
        ' Killing socat removes the link, so the port is gone before the form tries it.
        Process.Start("kill", Device.Id.ToString()).WaitForExit()
        Assert.True(WaitUntil(Function() Not IO.File.Exists(Port)))
        Form.Invoke(Sub() Form.cmbPorts.SelectedItem = Port)
        Assert.Equal("Not Connected", Form.Invoke(Function() Form.lblConnectStatus.Text))
        Assert.False(Form.Invoke(Function() Form.btnSendCommand.Enabled))
    End Sub

    <Fact>
    Public Sub SendShowsTheReplyAndClearsTheBox()
        Open("155", "1")
        Connect("155")
        Send("hello")
        Assert.True(WaitUntil(Function() Lines().Last() = "hello"))
        Assert.Equal("", Form.Invoke(Function() Form.txtCommand.Text))
    End Sub

    <Fact>
    Public Sub BinaryScanListsDecodedSamplesUntilStopped()
        ' On the 14-bit model each sample is offset by 8192; 1 gives raw 8193, first byte (8193
        ' And 127) << 1 = 2, second byte (64 << 1) Or 1 = 129, and 8191 and -8192 reach the
        ' range's ends.
        Open("155", "1, -1, 8191, -8192")
        Connect("155")
        Send("S1")
        ' At least three equal lines show that packets keep coming every 100 ms.
        Assert.True(WaitUntil(Function() Lines().Count(Function(Line) Line = "1, -1, 8191, -8192") >= 3))
        Send("S0")
        ' The first pause lets packets already in flight be listed; the second checks that nothing
        ' more arrives.
        Thread.Sleep(500)
        Dim Stopped = Lines().Length
        Thread.Sleep(500)
        Assert.Equal(Stopped, Lines().Length)
        ' A second stop after the scan has ended gets its reply listed.
        Send("S0")
        Assert.True(WaitUntil(Function() Lines().Last() = "S0"))
        Send("hello")
        Assert.True(WaitUntil(Function() Lines().Last() = "hello"))
    End Sub

    <Theory>
    <InlineData("145", "-2048, 2047, 1234")>
    <InlineData("149", "2047, -777, -2048")>
    Public Sub BinaryScanDecodesTwelveBitModels(Model As String, Values As String)
        ' The 12-bit models offset by 2048, so 1234 gives raw 3282, first byte 18 << 3 = 144 and
        ' second byte (102 << 1) Or 1 = 205.
        Open(Model, Values)
        Connect(Model)
        Send("S1")
        Assert.True(WaitUntil(Function() Lines().Contains(Values)))
    End Sub

    <Fact>
    Public Sub AsciiScanOnDI245ListsTheTextLinesWithNoWarning()
        Open("245", "5, -5")
        Connect("245")
        Send("asc")
        Assert.True(WaitUntil(Function() Lines().Last() = "asc"))
        Send("S1")
        Assert.True(WaitUntil(Function() Lines().Count(Function(Line) Line = "5, -5") >= 2))
        Send("S0")
        Assert.True(WaitUntil(Function() Lines().Last() = "S0"))
    End Sub

    <Fact>
    Public Sub AsciiOnOtherModelsWarnsFirst()
        Open("155", "1")
        Connect("155")
        Send("asc")
        Assert.True(WaitUntil(Function() Application.OpenForms.Cast(Of Form).Any(Function(Box) Box.Text = "ASCII Mode Data Output")))
        Assert.DoesNotContain("asc", Lines())
        Dim Warning = Application.OpenForms.Cast(Of Form).First(Function(Box) Box.Text = "ASCII Mode Data Output")
        Warning.Invoke(Sub() Warning.Close())
        Assert.True(WaitUntil(Function() Lines().Last() = "asc"))
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheList()
        Open("155", "1")
        Connect("155")
        Form.Invoke(Sub() Form.btnClear.PerformClick())
        Assert.Empty(Lines())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing Then
            ' A box left open by a failed test would block the windows of the tests after it.
            For Each Box In Application.OpenForms.Cast(Of Form).Where(Function(Open) Open IsNot Form).ToArray()
                Box.Invoke(Sub() Box.Close())
            Next
            Form.Invoke(Sub()
                            ' Closing the port first makes IsOpen false, so SerialLine's poller
                            ' stops raising DataReceived for it while the form closes.
                            Form.PriberoSerialPort.Close()
                            Form.Close()
                        End Sub)
            AppThread.Join(5000)
        End If
        ' socat removes the link when it ends on SIGTERM.
        Process.Start("kill", Device.Id.ToString()).WaitForExit()
        ' Waiting for the link to vanish keeps the next test's Open from finding this test's stale
        ' port.
        Device.WaitForExit()
        WaitUntil(Function() Not IO.File.Exists(Port))
    End Sub
End Class
