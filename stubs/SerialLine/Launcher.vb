' Launcher of the stand-ins: installs SerialLine, then runs the program's own entry point
' (My.MyApplication's Main) in the same process.
Module Launcher

    <STAThread>
    Sub Main(args As String())
        SerialLine.Install()
        GetType(Protocol_Example.frmProtocolTool).Assembly.EntryPoint.Invoke(Nothing, {args})
    End Sub
End Module
