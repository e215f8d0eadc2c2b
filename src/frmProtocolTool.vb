Public Class frmProtocolTool

    ''' <summary>
    ''' The port list is read once at load, so ports attached later do not appear.
    ''' </summary>
    Private Sub frmProtocolTool_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'Creat new instance of serial port
        PriberoSerialPort = New IO.Ports.SerialPort
        'Discover connected serial ports
        cmbPorts.Items.AddRange(IO.Ports.SerialPort.GetPortNames())
        'Clear list
        lbOutput.Items.Clear()
    End Sub

    'Connects to selected COM port
    Private Sub Connect()
        'Serial port must be closed before changing port name attribute
        If PriberoSerialPort.IsOpen = True Then
            PriberoSerialPort.Close()
            While PriberoSerialPort.IsOpen = True And PortTimeOut.ElapsedMilliseconds < 1000
                'Wait up to a second for port to close
            End While
        End If

        'Set number on selected port
        PriberoSerialPort.PortName = cmbPorts.SelectedItem.ToString

        'Open serial port
        Try
            PriberoSerialPort.Open()
        Catch ex As Exception
            'A missing or busy port is not connected
            lblConnectStatus.Text = "Not Connected"
            btnSendCommand.Enabled = False
            Exit Sub
        End Try

        'Connected
        lblConnectStatus.Text = "Connected"
        btnSendCommand.Enabled = True

        PortTimeOut.Start()
        While PriberoSerialPort.IsOpen = False And PortTimeOut.ElapsedMilliseconds < 1000
            'Wait up to a second for port to open
        End While
    End Sub

    Private Sub btnSendCommand_Click(sender As Object, e As EventArgs) Handles btnSendCommand.Click
        Dim SendString As String = ""

        Select Case txtCommand.Text
            Case "asc"
                'If not DI-245
                If ModelNumber <> "DI-245" Then
                    'Show at least one warning on whether to use ASCII or not
                    MessageBox.Show _
                    ("ADC values may not display properly at faster " _
                     & "sampling rates when the output mode is ASCII.", _
                     "ASCII Mode Data Output", MessageBoxButtons.OK, _
                     MessageBoxIcon.Exclamation)
                End If
                ' The flag is set whatever the user answers, because the box offers only OK.
                AsciiData = True
            Case "bin"
                AsciiData = False
        End Select


        ' This second Select Case is separate from the first, so "asc" and "bin" reach Case Else
        ' and are sent as typed after the mode flag is set.
        Select Case txtCommand.Text
            Case "S1", "start" 'User is trying to send 'start' instruction (Binary scan does not work with DI-145)
                PurgeBuffer = False 'There won't be any ADC data to remove from the buffer - If we come from a scan, data will have been extracted properly
                ' Both spellings are sent in the "S1" form with a leading Chr(0). The device never
                ' receives the word "start".
                SendString = Chr(0) & "S1"
                InitialByteCount = 0
                'If AsciiData is specified by user, CurrentlyScanningBinary should never be true
                If Not AsciiData Then
                    ' This is the only place that sets CurrentlyScanningBinary. Only the purge
                    ' path in ReceiveComPortData clears it.
                    CurrentlyScanningBinary = True
                End If
            Case "S0", "stop"
                SendString = Chr(0) & "S0"
                'If data has been coming in in binary
                If CurrentlyScanningBinary Then
                    ' The purge is armed only when a binary scan was running. In ASCII mode the
                    ' reply is read as text.
                    PurgeBuffer = True 'If data has been coming in in binary and we're stopping scan, extra ADC data in buffer needs to be removed so the command can be read properly (won't be removed in the data receive if we're sending a command)
                End If
            Case Else
                SendString = txtCommand.Text 'User has not typed scan command
                PurgeBuffer = False 'If we send a regular command, then the data has been received properly so we don't need to remove it from the buffer 
        End Select

        'Send string to PriberoInstruments unit
        PriberoSerialPort.Write(SendString & Chr(13))
        'Once text has been sent, set focus within text box
        txtCommand.Focus()
        'Clear text box
        txtCommand.Clear()
    End Sub

    Public ByteBuffer(1000) As Byte
    Private InitialByteCount As Short 'Number of initial bytes - if it starts coming into 2, program has to know that it's an ADC value (and not a command) and process it as such
    Private AsciiData As Boolean
    Private CurrentlyScanningBinary As Boolean
    Private ModelNumber As String
    Private PurgeBuffer As Boolean = False

    Private Sub UpdateList(ByVal itemName As String)
        'Updates list regardless of which thread data is coming in on.
        If Me.InvokeRequired Then
            ' BeginInvoke does not wait for the UI thread, so a Close on the UI thread cannot deadlock
            ' with the serial-port thread. Queued items keep their arrival order.
            Me.BeginInvoke(New UpdateListDelegate(AddressOf UpdateList), itemName)
        Else
            lbOutput.Items.Add(itemName)
        End If
    End Sub

    'Reads data coming into serial port.
    Private Sub ReceiveComPortData(sender As Object, _
                      e As IO.Ports.SerialDataReceivedEventArgs) _
                      Handles PriberoSerialPort.DataReceived
        Dim BytesToRead As Integer
        BytesToRead = PriberoSerialPort.BytesToRead
        ' The array is rebuilt for every event with exactly the byte count, so For Each walks only
        ' the bytes read this time.
        ReDim ByteBuffer(0 To BytesToRead - 1)
        PriberoSerialPort.Read(ByteBuffer, 0, BytesToRead)
        ' Static locals keep their values between DataReceived events, so a sample whose two bytes
        ' arrive in separate reads is still joined.
        Static SignExtendedSample As Short, ShiftedBytes As Short
        Static AwaitingHighByte As Boolean, AsciiString As String
        Dim ByteValue As Byte
        For Each ByteValue In ByteBuffer
            ' While a binary scan starts, up to two leading odd bytes are dropped.
            ' InitialByteCount is reset to 0 only by a start command.
            If InitialByteCount < 2 And (ByteValue And 1) <> 0 And CurrentlyScanningBinary Then
                'If byte number is smaller than 2 (direct scan (s2) with DI-155 or DI-149 only), first byte is ADC data. It is added to the buffer, and nothing happens.  
                InitialByteCount = InitialByteCount + 1
                AsciiString = ""
                Continue For
            End If
            If PurgeBuffer Then
                'Purge buffer - remove extra data in "0x1n0x10xnn0xnn0x10xnn" format
                If (ByteValue And 1) = 0 Then
                    'A data byte has been found of the format 0xnn. This is the first data byte that was included in the first sample, which should be thrown away. 
                    CurrentlyScanningBinary = False
                    PurgeBuffer = False
                    AsciiString = ""
                    ' The rest of this read is dropped. From now on CurrentlyScanningBinary is
                    ' False, so later bytes take the ASCII path.
                    Exit Sub
                End If
                '(IN THEORY, REMAINING BYTES SHOULD BE PROCESSED LIKE A COMMAND. ONCE WE'RE DONE IGNORING EXTRA SAMPLES, DATA SHOULD BE AVAILABLE ONCE AGAIN.)
            End If
            Select Case True
                ' Select Case True runs the first case that holds. Replies read outside a binary
                ' scan, or in ASCII mode, are always treated as text.
                Case AsciiData Or Not CurrentlyScanningBinary
                    'If ASCII, there is no need to decode. Data will arrive in a string. When a line is complete, this string is displayed
                    '(no binary command should arrive when data is coming in ASCII - it is not treated as a command, but rather as part of the string)
                    Select Case ByteValue
                        ' Only a carriage return ends a line. Every other byte, including a line
                        ' feed, is appended to the string.
                        Case Is = &HD
                            'Carriage Return (&HD) is special in ASCII: transmission is complete so start/stop scan can be read
                            UpdateList(AsciiString)
                            'Check model number. Has to be checked early so it can be used to choose between workflows
                            Select Case AsciiString
                                ' Only these exact replies set ModelNumber. Until one arrives,
                                ' ModelNumber is Nothing and binary samples fall into Case Else
                                ' and are dropped.
                                Case = "info 1 1550"
                                    ModelNumber = "DI-155"
                                Case = "info 1 1450"
                                    ModelNumber = "DI-145"
                                Case = "info 1 1490"
                                    ModelNumber = "DI-149"
                                Case = "info 1 2450"
                                    ModelNumber = "DI-245"
                            End Select
                            ' Clearing here keeps the model check working on one whole reply at a
                            ' time.
                            AsciiString = "" 'New line - Start building string again
                        Case Else
                            AsciiString = AsciiString & ChrW(ByteValue)
                    End Select
                Case Else
                    'Now, data is coming in binary, and is not binary command. It has to be decoded.
                    'In binary mode, single data bits will arrive in a clearly defined order. These will get assembled in bytes
                    'The least significant byte will arrive first. All bits within the lower byte (and samples when the number of channels is > 1) will arrive before the next byte
                    'The most significatn byte will send a # of bits equal to the sampling rate (SR) on the lower 2, 3 or 4 bits. 
                    If (ByteValue And 1) = 0 Then AwaitingHighByte = False
                    'If character is a device command, the 0x1 bit of the upper byte has to be set
                    'To increase speed in ADC data transmission, this bit will only be set at finite or continuous scan rates
                    Select Case ModelNumber
                        Case "DI-155", "DI-245"
                            Select Case True 'Character is only 'command' if currently not reading ADC bits. The scan commands will come in the same format. To keep them from generating errors (i.e. if they coincide with bytes with the 0x1001010xnn format), that byte has to be ignored. Scan commands are sent in ASCII, so they will be identified before the byte reaches this point.
                                Case (ByteValue And 1) = 0 And Not AwaitingHighByte 'Data byte (first byte of a sample with n channel sampled has to have this format). All bits have to be extracted and added to the sequence until the next two bits have been extracted
                                    UpdateList(AsciiString)
                                    AsciiString = ""
                                    ' Decodes a 14-bit sample: bits 1-7 of this even byte become
                                    ' bits 0-6, and bits 1-7 of the next odd byte become bits
                                    ' 7-13.
                                    ShiftedBytes = ByteValue >> 1
                                    AwaitingHighByte = True
                                Case AwaitingHighByte 'Extend from a 13- or 12-bit 2's complement number to a 16-bit 2's complement number
                                    SignExtendedSample = ByteValue >> 1
                                    SignExtendedSample <<= 7          'Shift 7 to the left so sign comes to the left.
                                    SignExtendedSample = SignExtendedSample Or ShiftedBytes
                                    ' Flipping bit 13 turns the offset value into two's
                                    ' complement, and bit 13 is then copied into the upper bits.
                                    ' Low byte &H02 and high byte &H81 give 1 Or &H2000 = &H2001,
                                    ' then 1. High byte &H01 gives 1, then &H2001, then -8191. The
                                    ' result always lies in -8192 to 8191.
                                    SignExtendedSample = SignExtendedSample Xor &H2000
                                    'To extend sign, look at leftmost (most significant) bit. If it's zero, fill leftmost byte with zeros. Otherwise fill with ones 

                                    If (SignExtendedSample And &H2000) = 0 Then
                                        SignExtendedSample = SignExtendedSample And &H1FFF
                                    Else
                                        SignExtendedSample = SignExtendedSample Or &HFFFFE000
                                    End If
                                    'Add sample to the string, reset flag so low byte is specified again.
                                    AsciiString = AsciiString & SignExtendedSample.ToString
                                    AwaitingHighByte = False
                                ' An odd byte arriving after a completed sample starts the next
                                ' channel on the same line, separated by ", ".
                                Case Not AwaitingHighByte
                                    'Starts at highbyte, goes to lower byte, must be shifted
                                    ByteValue = ByteValue >> 1
                                    'Shift byte, erase the remaining 8 bits of the ShiftedBytes 16 bit integer
                                    ShiftedBytes = 0
                                    ShiftedBytes = ByteValue
                                    AwaitingHighByte = True
                                    AsciiString = AsciiString & ", "
                                Case Else
                            End Select
                        Case "DI-145" 'DI-145 has a different pinout and a different # of bits
                            'Same as above, but waiting for (1 + SR) bytes for data bits to be totally extracted.
                            Select Case True 'Character is only 'command' if currently not reading ADC bits. The scan commands will come in the same format. To keep them from generating errors (i.e. if they coincide with bytes with the 0x1001010xnn format), that byte has to be ignored. Scan commands are sent in ASCII, so they will be identified before the byte reaches this point.
                                Case (ByteValue And 1) = 0 And Not AwaitingHighByte 'Data byte (first byte of a sample with n channel sampled has to have this format). All bits have to be extracted and added to the sequence until the next two bits have been extracted
                                    UpdateList(AsciiString)
                                    AsciiString = ""
                                    ' Only bits 3-7 of the low byte are kept. Bits 1-7 of the next
                                    ' byte go above them at bit 5, so the sample is 12 bits.
                                    ShiftedBytes = ByteValue >> 3
                                    AwaitingHighByte = True
                                Case AwaitingHighByte
                                    SignExtendedSample = ByteValue >> 1
                                    SignExtendedSample <<= 5
                                    SignExtendedSample = SignExtendedSample Or ShiftedBytes
                                    ' Low byte &H08 and high byte &H81 give 1 Or &H800 = &H801,
                                    ' then 1. The result lies in -2048 to 2047.
                                    SignExtendedSample = SignExtendedSample Xor &H800
                                    If (SignExtendedSample And &H800) = 0 Then
                                        SignExtendedSample = SignExtendedSample And &H7FF
                                    Else
                                        SignExtendedSample = SignExtendedSample Or &HFFFFF800
                                    End If
                                    AsciiString = AsciiString & SignExtendedSample.ToString
                                    AwaitingHighByte = False
                                Case Not AwaitingHighByte
                                    ByteValue = ByteValue >> 3
                                    ShiftedBytes = 0
                                    ShiftedBytes = ByteValue
                                    AwaitingHighByte = True
                                    AsciiString = AsciiString & ", "
                                Case Else
                            End Select
                        Case "DI-149"
                            'DI-149 has a different pinout (16 bits + status bit). Also, shifting has to be made in 6-bit blocks
                            Select Case True 'Character is only 'command' if currently not reading ADC bits. The scan commands will come in the same format. To keep them from generating errors (i.e. if they coincide with bytes with the 0x1001010xnn format), that byte has to be ignored. Scan commands are sent in ASCII, so they will be identified before the byte reaches this point.
                                Case (ByteValue And 1) = 0 And Not AwaitingHighByte 'Data byte (first byte of a sample with n channel sampled has to have this format). All bits have to be extracted and added to the sequence until the next two bits have been extracted
                                    UpdateList(AsciiString)
                                    AsciiString = ""
                                    ByteValue >>= 3 'Add sign bit, remove status bit
                                    ShiftedBytes = 0
                                    ShiftedBytes = ByteValue
                                    AwaitingHighByte = True
                                Case AwaitingHighByte
                                    SignExtendedSample = ByteValue >> 1
                                    ' 16 - 11 is 5, the same shift as DI-145, so this sample also
                                    ' spans 12 bits and is sign-extended from bit 11.
                                    SignExtendedSample <<= (16 - 11)
                                    SignExtendedSample = SignExtendedSample Or ShiftedBytes
                                    SignExtendedSample = SignExtendedSample Xor &H800
                                    If (SignExtendedSample And &H800) = 0 Then
                                        SignExtendedSample = SignExtendedSample And &H7FF
                                    Else
                                        SignExtendedSample = SignExtendedSample Or &HFFFFF800
                                    End If
                                    AsciiString = AsciiString & SignExtendedSample.ToString
                                    AwaitingHighByte = False
                                Case Not AwaitingHighByte
                                    'Starts at highbyte, goes to lower byte, must be shifted (16 bits - 5 shaved bit + sign bit)
                                    ByteValue = ByteValue >> 3
                                    ShiftedBytes = 0
                                    ShiftedBytes = ByteValue
                                    AwaitingHighByte = True
                                    AsciiString = AsciiString & ", "
                                Case Else
                            End Select

                        Case Else

                    End Select

            End Select
        Next ByteValue
        ' Text left without a carriage return at the end of a read is kept, so a reply split
        ' across two reads is listed whole when its carriage return arrives.

    End Sub

    ''' <summary>
    ''' The signature must match UpdateList for the Invoke call to marshal it.
    ''' </summary>
    Private Delegate Sub UpdateListDelegate(ByVal itemName As String)
    Protected Friend WithEvents PriberoSerialPort As IO.Ports.SerialPort
    Protected WithEvents PortTimeOut As New Stopwatch

    Private Sub cmbPorts_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPorts.SelectedIndexChanged
        'Connect to serial port
        Connect()
        If PriberoSerialPort.IsOpen = False Then Exit Sub

        'define serial port properties
        PriberoSerialPort.BaudRate = 115200
        ' These settings are applied after Connect has opened the port. SerialPort applies them to
        ' the open port before the writes below.
        PriberoSerialPort.DataBits = 8
        PriberoSerialPort.StopBits = IO.Ports.StopBits.One
        PriberoSerialPort.Parity = IO.Ports.Parity.None

        'Set to binary mode
        PriberoSerialPort.Write("bin" & Chr(13)) 'Write command characters with string and carriage return appended 
        ' This keeps the form's mode in step with the "bin" just written, which does not pass
        ' through btnSendCommand.
        AsciiData = False
        'Read the current settings of the DI-155
        PriberoSerialPort.Write("info 1" & Chr(13))
    End Sub


    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        lbOutput.Items.Clear()
    End Sub
End Class
