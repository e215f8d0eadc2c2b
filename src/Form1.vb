Imports System.IO.Ports


Public Class Form1

    Protected Friend WithEvents PriberoSerialPort As SerialPort
    Dim InitialByteCount As Int16
    Dim dataBuffer As New List(Of Byte)
    Dim AsciiData As Boolean
    Dim ScanInitialized As Boolean = False
    Dim CurrentlyScanningBinary As Boolean

    Protected WithEvents PortTimeOut As New Stopwatch
    Public ByteBuffer(1000) As Byte


    Dim ModelNumber As String


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' One SerialPort object is reused for every port chosen. The port list is read only once,
        ' at load.
        PriberoSerialPort = New SerialPort

        cmbPorts.Items.AddRange(System.IO.Ports.SerialPort.GetPortNames)
        lbOutput.Items.Clear()

    End Sub

    ''' <summary>
    ''' The port must be closed before its name changes, because SerialPort rejects a new PortName
    ''' while open. Each wait is a busy loop capped at one second.
    ''' </summary>
    Private Sub Connect()

        'Close current serial port connection
        If PriberoSerialPort.IsOpen = True Then
            PriberoSerialPort.Close()
            PortTimeOut.Restart()
            'Delay while serial port closes
            While (PriberoSerialPort.IsOpen = True) And (PortTimeOut.ElapsedMilliseconds < 1000)
            End While
        End If


        'Open the serial port
        If InitPriberoPort(cmbPorts.SelectedItem.ToString) = True Then
            lblConnectStatus.Text = "Connected"
            ' Sending is enabled only after the port has been named and opened.
            btnSendCommand.Enabled = True
        Else
            lblConnectStatus.Text = "Not Connected"
            btnSendCommand.Enabled = False
        End If

        PortTimeOut.Restart()
        'Wait for the port to open
        While (PriberoSerialPort.IsOpen = False) And (PortTimeOut.ElapsedMilliseconds < 1000)
        End While

    End Sub

    ''' <summary>
    ''' Returns False if the name cannot be set, including when no port is listed for the fallback,
    ''' or if the port cannot be opened.
    ''' </summary>
    Private Function InitPriberoPort(Optional ByVal PortName As String = "") As Boolean

        Try
            'Set the port name, falling back to the first listed port
            If PortName <> "" Then
                PriberoSerialPort.PortName = PortName
            Else
                PriberoSerialPort.PortName = cmbPorts.Items(0).ToString
            End If
            'Open serial port and start communication
            PriberoSerialPort.Open()
            Return True
        Catch ex As System.Exception
            Return False
        End Try

    End Function


    Private Sub btnSendCommand_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendCommand.Click

        Dim CommandToSend As String = ""

        'Sets whether the device sends ascii or binary data
        Select Case True
            Case txtCommand.Text = "asc"
                AsciiData = True
            Case txtCommand.Text = "bin"
                AsciiData = False
        End Select

        'Checks if scan is being started
        Select Case True
            Case (txtCommand.Text = "S1") Or (txtCommand.Text = "start")

                ' A start command is sent with a leading zero byte, and every command ends with a
                ' carriage return.
                CommandToSend = Chr(&H0) & "S1"

                'Inital setup of binary mode devices
                InitialByteCount = 0

                'Clears Input Buffer in the computer
                Array.Clear(ByteBuffer, 0, ByteBuffer.Length)

                'Records that the device is now scanning
                ScanInitialized = True

                'Records that the device is currently scanning binary data to know when to handle data incoming with most significant bits
                If AsciiData = False Then
                    CurrentlyScanningBinary = True
                End If

            Case (txtCommand.Text = "S0") Or (txtCommand.Text = "stop")
                CommandToSend = Chr(&H0) & "S0"

                'If device is done scanning binary reset
                If AsciiData = False Then
                    CurrentlyScanningBinary = False
                End If
            Case Else
                ' "asc" and "bin" also reach this branch, so they are sent to the device as typed
                ' as well as switching the local mode.
                CommandToSend = txtCommand.Text

        End Select

        'Writes command to serial port 
        PriberoSerialPort.Write(CommandToSend & Chr(&HD))

        txtCommand.Focus()
        txtCommand.Clear()

    End Sub


    Private Delegate Sub UpdateListDelegate(ByVal itemName As String)
    Private Sub UpdateList(ByVal itemName As String)

        ' A delegate object is present because it is not safe to take Gui objects (textboxes, comboboxes etc.) and alter them from
        ' any thread other than the one in which it was created.  Therefore, we use a delegate to call the gui component.

        If Me.InvokeRequired Then
            ' BeginInvoke does not wait for the UI thread, so a Close on the UI thread cannot deadlock
            ' with the receive thread.
            Me.BeginInvoke(New UpdateListDelegate(AddressOf UpdateList), itemName)
            Exit Sub
        End If

        'This is the code called without the use of a delegate.  Presumably only called from the delegate method
        'over the line.
        lbOutput.Items.Add(itemName)

    End Sub

    ''' <summary>
    ''' SerialPort raises DataReceived on a worker thread, so all list updates go through
    ''' UpdateList.
    ''' </summary>
    Private Sub ReceiveComPortData(ByVal sender As System.Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles PriberoSerialPort.DataReceived

        Dim Bytes As Integer
        Dim IndividualByte As Byte
        ' Static locals keep their values between DataReceived calls, so a byte pair or text line
        ' split across two reads is still joined.
        Static LowBits As Short
        Static CarryBit As Boolean
        Static OutputData As Short

        Static PrintData As String

        'Determine number of bytes received
        Bytes = PriberoSerialPort.BytesToRead
        ' When zero bytes are waiting, this makes an empty array and the loop does nothing.
        ReDim ByteBuffer(Bytes - 1)

        'Read in data
        PriberoSerialPort.Read(ByteBuffer, 0, Bytes)

        For Each IndividualByte In ByteBuffer
            'Collects data from the buffer and discards the first two bytes after initialization is done
            If (InitialByteCount < 2) And (IndividualByte And 1) <> 0 And ScanInitialized And CurrentlyScanningBinary And (AsciiData = False) Then
                InitialByteCount += 1
                Continue For
            End If

            ScanInitialized = False

            'ASCII data collection

            Select Case True

                ' The info reply is always read as text, because binary decoding starts only after
                ' a start command given in binary mode.
                Case AsciiData Or (CurrentlyScanningBinary = False)

                    'Building up the data of an ascii string by adding the received bytes to the PrintData string
                    Select Case True
                        Case IndividualByte = Asc(vbCr)
                            'Update List command
                            UpdateList(PrintData)

                            'Records the model number reported by the device
                            Select Case True
                                Case PrintData = "info 1 1550"
                                    ModelNumber = "DI-155"
                                Case PrintData = "info 1 1450"
                                    ModelNumber = "DI-145"
                                Case PrintData = "info 1 1490"
                                    ModelNumber = "DI-149"
                                Case PrintData = "info 1 2450"
                                    ModelNumber = "DI-245"
                            End Select

                            'Resetting data to collect a new packet
                            PrintData = ""

                        Case Else
                            ' Each byte becomes the character with the same code, with no encoding
                            ' applied.
                            PrintData = PrintData & ChrW(IndividualByte)
                    End Select


                    'Binary data collection
                Case Else

                    'If new set of data clear out MSB
                    If (IndividualByte And 1) = 0 Then
                        CarryBit = False
                    End If


                    Select Case True

                        ' If no info reply has matched, ModelNumber is Nothing, no case applies,
                        ' and binary bytes are dropped without output.
                        Case ModelNumber = "DI-155" Or ModelNumber = "DI-245"
                            'Checks if collecting the most significant bits
                            Select Case True
                                ' A sync byte with no pending pair flushes the previous packet to
                                ' the list before starting a new one. The first channel of a
                                ' packet is therefore shown without a leading comma.
                                Case ((IndividualByte And 1) = 0) And Not CarryBit
                                    'Clears out MSB after a packet is completely read in
                                    UpdateList(PrintData)
                                    PrintData = ""

                                    'Shifts bits right once
                                    LowBits = IndividualByte >> 1

                                    CarryBit = True

                                Case CarryBit
                                    'Shifts the byte seven bits first so it lines up with the MSB section of the voltage returned
                                    OutputData = IndividualByte >> 1
                                    ' For DI-155 and DI-245, the second byte's upper seven bits
                                    ' become bits 7-13 and the first byte's seven bits fill bits
                                    ' 0-6, giving a 14-bit reading. Example: first byte &H02 gives
                                    ' 1 and second byte &H81 gives 64 << 7 = &H2000, so the result
                                    ' is &H2001.
                                    OutputData = OutputData << 7

                                    'Adds together the LSB and MSB portions together to get the total voltage returned
                                    OutputData = OutputData Or LowBits

                                    'inverts the most significant bit of the number
                                    OutputData = OutputData Xor (&H1 << 13)

                                    ' Bit 13 is the sign, so it is copied into bits 14-15. &H2000
                                    ' becomes &HE000, which is -8192. The results run from -8192
                                    ' to 8191.
                                    If (OutputData And (&H1 << 13)) = 0 Then
                                        OutputData = OutputData And &H1FFF
                                    Else
                                        OutputData = OutputData Or &HE000S
                                    End If

                                    'Adds voltage to the print data string
                                    PrintData = PrintData & OutputData.ToString

                                    'acknowledge MSB has been read in
                                    CarryBit = False
                                ' A byte with bit 0 set and no pending pair starts the next
                                ' channel of the same packet.
                                Case Not CarryBit
                                    ' shifts one place to the right to get rid of MSB
                                    IndividualByte = IndividualByte >> 1

                                    LowBits = 0

                                    LowBits = LowBits Or IndividualByte

                                    CarryBit = True

                                    PrintData = PrintData & ", "

                            End Select

                        Case ModelNumber = "DI-145"
                            'Checks if collecting the most significant bits
                            Select Case True
                                Case ((IndividualByte And 1) = 0) And Not CarryBit

                                    'Clears out MSB after a packet is completely read in
                                    UpdateList(PrintData)
                                    PrintData = ""

                                    'Shifts bits right three times
                                    LowBits = IndividualByte >> 3

                                    CarryBit = True

                                Case CarryBit
                                    'Shifts the byte five bits first so it lines up with the MSB section of the voltage returned
                                    OutputData = IndividualByte >> 1
                                    ' For DI-145 and DI-149, the first byte gives five bits and
                                    ' the second gives seven, placed at bits 5-11. Bit 11 is the
                                    ' sign, so results run from -2048 to 2047. Example: a second
                                    ' byte of &H81 with a first byte of 0 gives &H800, which is
                                    ' flipped to 0.
                                    OutputData = OutputData << 5

                                    'Adds together the LSB and MSB portions together to get the total voltage returned
                                    OutputData = OutputData Or LowBits

                                    'inverts the most significant bit of the number
                                    OutputData = OutputData Xor (&H1 << 11)

                                    If (OutputData And (&H1 << 11)) = 0 Then
                                        OutputData = OutputData And &H7FF
                                    Else
                                        OutputData = OutputData Or &HF800S
                                    End If

                                    'Adds voltage to the print data string
                                    PrintData = PrintData & OutputData.ToString

                                    'acknowledge MSB has been read in
                                    CarryBit = False
                                Case Not CarryBit
                                    ' shifts three places to the right to get rid of the status bits
                                    IndividualByte = IndividualByte >> 3

                                    LowBits = 0

                                    LowBits = LowBits Or IndividualByte

                                    CarryBit = True

                                    PrintData = PrintData & ", "

                            End Select

                        Case ModelNumber = "DI-149"
                            Select Case True
                                Case ((IndividualByte And 1) = 0) And Not CarryBit
                                    'Update List command
                                    UpdateList(PrintData)

                                    'Resetting data to collect a new packet
                                    PrintData = ""

                                    ' shifts three places to the right to get rid of the status bits
                                    IndividualByte = IndividualByte >> 3

                                    LowBits = 0

                                    LowBits = LowBits Or IndividualByte

                                    CarryBit = True

                                Case CarryBit
                                    'Shifts the byte five bits first so it lines up with the MSB section of the voltage returned
                                    OutputData = IndividualByte >> 1
                                    OutputData = OutputData << 5

                                    'Adds together the LSB and MSB portions together to get the total voltage returned
                                    OutputData = OutputData Or LowBits

                                    'inverts the most significant bit of the number
                                    OutputData = OutputData Xor (&H1 << 11)

                                    If (OutputData And (&H1 << 11)) = 0 Then
                                        OutputData = OutputData And &H7FF
                                    Else
                                        OutputData = OutputData Or &HF800S
                                    End If

                                    'Adds voltage to the print data string
                                    PrintData = PrintData & OutputData.ToString

                                    'acknowledge MSB has been read in
                                    CarryBit = False
                                Case Not CarryBit
                                    ' shifts three places to the right to get rid of the status bits
                                    IndividualByte = IndividualByte >> 3

                                    LowBits = 0

                                    LowBits = LowBits Or IndividualByte

                                    CarryBit = True

                                    PrintData = PrintData & ", "
                            End Select
                    End Select
            End Select
        Next



    End Sub

    
    Private Sub cmbPorts_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPorts.SelectedIndexChanged

        '***************************************************************************************************
        'Code to reset port to defaults
        Connect()
        If PriberoSerialPort.IsOpen = False Then Exit Sub
        ' These settings are applied after Connect has opened the port.
        PriberoSerialPort.BaudRate = 115200
        PriberoSerialPort.DataBits = 8
        PriberoSerialPort.StopBits = StopBits.One
        PriberoSerialPort.Parity = Parity.None
        PriberoSerialPort.Write("bin" & Chr(&HD))
        ' This is set to match the "bin" command sent above.
        AsciiData = False
        '***************************************************************************************************


        PriberoSerialPort.Write("info 1" & Chr(&HD))

    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        lbOutput.Items.Clear()

    End Sub
End Class
