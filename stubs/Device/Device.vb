' Stand-in for a Pribero DI-155, DI-145, DI-149 or DI-245 instrument, not the device itself.
' Reads commands on standard input and answers on standard output; socat links it to a
' pseudo-terminal, e.g. socat PTY,link=/dev/ttyUSB0,raw,echo=0 EXEC:"mono Device.exe 155 1 -1".
' Arguments: the model (155, 145, 149 or 245), then one sample value per channel.
Module Device

    Private Model As String
    Private Values As New List(Of Integer)
    Private Output As IO.Stream = Console.OpenStandardOutput()
    Private OutputLock As New Object
    Private AsciiMode As Boolean
    Private Scanning As Boolean

    Sub Main(args As String())
        Model = args(0)
        For Each Value In args.Skip(1)
            Values.Add(CInt(Value))
        Next
        Dim ScanThread As New Threading.Thread(AddressOf Scan) With {.IsBackground = True}
        ScanThread.Start()

        Dim Input As IO.Stream = Console.OpenStandardInput()
        Dim Command As String = ""
        Dim ByteValue As Integer = Input.ReadByte()
        While ByteValue >= 0
            Select Case ByteValue
                Case 0
                    ' S1 and S0 come with a leading Chr(0).
                Case 13
                    Answer(Command)
                    Command = ""
                Case Else
                    Command &= ChrW(ByteValue)
            End Select
            ByteValue = Input.ReadByte()
        End While
    End Sub

    Private Sub Answer(Command As String)
        SyncLock OutputLock
            Select Case Command
                Case "info 1"
                    Send("info 1 " & Model & "0" & vbCr)
                Case "bin", "asc"
                    AsciiMode = (Command = "asc")
                    Send(Command & vbCr)
                Case "S1"
                    ' In binary mode the echo has no carriage return.
                    Send(If(AsciiMode, "S1" & vbCr, "S1"))
                    Scanning = True
                Case "S0"
                    Scanning = False
                    Send("S0" & vbCr)
                Case Else
                    Send(Command & vbCr)
            End Select
        End SyncLock
    End Sub

    Private Sub Scan()
        While True
            Threading.Thread.Sleep(100)
            SyncLock OutputLock
                If Scanning Then
                    If AsciiMode Then
                        Send(String.Join(", ", Values) & vbCr)
                    Else
                        Write(Packet())
                    End If
                End If
            End SyncLock
        End While
    End Sub

    ' Two bytes a channel; bit 0 of the first byte is 0 for the packet's first channel only.
    Private Function Packet() As Byte()
        Dim Bytes As New List(Of Byte)
        For Channel = 0 To Values.Count - 1
            Dim FirstByte, SecondByte As Integer
            If Model = "145" Or Model = "149" Then
                Dim Raw = Values(Channel) + 2048
                FirstByte = (Raw And &H1F) << 3
                SecondByte = ((Raw >> 5) << 1) Or 1
            Else
                Dim Raw = Values(Channel) + 8192
                FirstByte = (Raw And &H7F) << 1
                SecondByte = ((Raw >> 7) << 1) Or 1
            End If
            If Channel > 0 Then FirstByte = FirstByte Or 1
            Bytes.Add(CByte(FirstByte))
            Bytes.Add(CByte(SecondByte))
        Next
        Return Bytes.ToArray()
    End Function

    ' A text reply is written in two pieces with a pause between, as a serial link may deliver it.
    Private Sub Send(Text As String)
        Dim Bytes = Text.Select(Function(Character) CByte(AscW(Character))).ToArray()
        Write(Bytes.Take(Bytes.Length \ 2).ToArray())
        Threading.Thread.Sleep(50)
        Write(Bytes.Skip(Bytes.Length \ 2).ToArray())
    End Sub

    Private Sub Write(Bytes As Byte())
        Output.Write(Bytes, 0, Bytes.Length)
        Output.Flush()
    End Sub
End Module
