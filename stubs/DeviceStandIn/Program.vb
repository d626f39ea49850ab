''' <summary>
''' Stand-in for the keypad, a device that is not rebuilt here: it answers MainWindow's serial
''' commands on one port and keeps the settings it is sent in memory, so the program's jobs can
''' be tried without the keypad. Usage: DeviceStandIn PORT [VERSION]
''' </summary>
Module Program
    Dim port As SerialPort
    Dim deviceVersion As String = "2"
    Dim shape As Integer = 0
    ' Per channel digit (1 for channel 100, 2 for 200), the value at each index the program
    ' writes: key codes 0-40, sensitivities 43-46, modifiers 50-90, usage mode 98.
    Dim settings(2, 99) As Integer

    Sub Main(args As String())
        If args.Length = 0 Then
            Console.WriteLine("Usage: DeviceStandIn PORT [VERSION]")
            Return
        End If
        If args.Length > 1 Then
            deviceVersion = args(1)
        End If

        For channel As Integer = 1 To 2
            For index As Integer = 0 To 40
                ' Codes from MainWindow's ArrayKeyCode: "a" to "z", then "," to ":".
                settings(channel, index) = If(index < 26, 97 + index, 44 + index - 26)
            Next
            For index As Integer = 43 To 46
                settings(channel, index) = 4
            Next
        Next

        port = New SerialPort(args(0), 9600, Parity.None, 8, StopBits.One)
        port.Open()
        Console.WriteLine("Listening on " & args(0))
        Do
            Dim command As String = port.ReadTo(";")
            Console.WriteLine(command)
            Answer(command)
        Loop
    End Sub

    Sub Answer(command As String)
        If command = "ready" Then
            port.Write("mh-delta")
        ElseIf command = "version" Then
            port.Write(deviceVersion)
        ElseIf command.StartsWith("read") Then
            SendChannel(Int32.Parse(command.Substring(4, 3)) \ 100, Int32.Parse(command.Substring(7)))
        ElseIf command.StartsWith("shape") Then
            shape = Int32.Parse(command.Substring(5))
        ElseIf command <> "complete" Then
            ' "<channel digit><two-digit index><value>", as UpdateKeyData writes "10597".
            settings(Int32.Parse(command.Substring(0, 1)), Int32.Parse(command.Substring(1, 2))) = Int32.Parse(command.Substring(3))
        End If
    End Sub

    Sub SendChannel(channel As Integer, wait As Integer)
        ' keyLoadFromDevice takes the shape first and ends its load at index 90, the last modifier.
        port.Write("900" & shape & vbCrLf)
        For Each index In {98, 43, 44, 45, 46}.Concat(Enumerable.Range(0, 41)).Concat(Enumerable.Range(50, 41))
            Threading.Thread.Sleep(wait)
            port.Write(channel & index.ToString("00") & settings(channel, index) & vbCrLf)
        Next
    End Sub
End Module
