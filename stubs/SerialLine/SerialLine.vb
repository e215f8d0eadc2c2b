' Stand-in for what Mono on Linux lacks of a serial port, not part of the program.
' Install lets SerialPort.Open succeed on a pseudo-terminal and raises SerialPort.DataReceived,
' which Mono on Linux never raises, for the open ports of the open forms.
Public Module SerialLine

    <DllImport("__Internal")>
    Private Sub mono_dllmap_insert(assembly As IntPtr, dll As String, func As String, tdll As String, tfunc As String)
    End Sub

    Public Sub Install()
        ' Mono sets the DTR and RTS lines with an ioctl that a pseudo-terminal refuses; isatty
        ' answers 1 in its place. The general mapping goes in after it, so it stands first and
        ' the other MonoPosixHelper calls still resolve to MonoPosixHelper.
        mono_dllmap_insert(IntPtr.Zero, "MonoPosixHelper", "set_signal", "libc.so.6", "isatty")
        mono_dllmap_insert(IntPtr.Zero, "MonoPosixHelper", Nothing, "libMonoPosixHelper.so", Nothing)
        Dim Poller As New Threading.Thread(AddressOf RaiseDataReceived) With {.IsBackground = True}
        Poller.Start()
    End Sub

    Private Sub RaiseDataReceived()
        Dim OnDataReceived = GetType(SerialPort).GetMethod("OnDataReceived", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {GetType(SerialDataReceivedEventArgs)}, Nothing)
        Dim Args = Activator.CreateInstance(GetType(SerialDataReceivedEventArgs), BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {SerialData.Chars}, Nothing)
        While True
            Threading.Thread.Sleep(20)
            Try
                For Each OpenForm In Application.OpenForms.Cast(Of Form).ToArray()
                    For Each Field In OpenForm.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                        Dim Port = TryCast(Field.GetValue(OpenForm), SerialPort)
                        If Port IsNot Nothing AndAlso Port.IsOpen AndAlso Port.BytesToRead > 0 Then
                            OnDataReceived.Invoke(Port, {Args})
                        End If
                    Next
                Next
            Catch ex As Exception
                ' A form closed or a port shut while it was read: try again on the next round.
            End Try
        End While
    End Sub
End Module
