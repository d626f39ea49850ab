Imports System
Imports System.IO.Ports
Imports System.Text
Imports System.Threading
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports System.Diagnostics
Imports System.Windows.Markup

''' <summary>
''' Configures a serial-connected key device from a WPF window. It finds the device by sending
''' ready; to each port, reads back every key, mode and stick-sensitivity setting for the current
''' channel, and writes changes from the buttons, combo boxes, presets and shape buttons back as
''' short semicolon-terminated commands. Commands and reply lines share one numeric scheme: a
''' channel base of 100 or 200, plus a slot index (0–40 primary keys, 50–90 second keys, 43–46
''' sensitivities, 98 mode), followed by the value. Device polling runs on System.Timers.Timer
''' threads, and controls touched from those threads are changed through the Dispatcher. The flags
''' initialLoading, initialConfigLoading, presetLoading and channelChangeFlag are shared by the
''' handlers so that values set by code during a load are not sent back to the device.
''' </summary>
Class MainWindow
    ''' <summary>
    ''' Port name that answered with targetDevice; FirmwareUpdate and the FirmUpdate dialog reuse
    ''' it.
    ''' </summary>
    Dim currentComPort As String
    ''' <summary>
    ''' One port object is shared by detection, key loading, all writes and the firmware reset;
    ''' ConnectionCheck reconfigures and reopens it for each candidate port.
    ''' </summary>
    Dim SerialPort = New System.IO.Ports.SerialPort
    ''' <summary>
    ''' Exact reply expected to ready; and required as the first line of a preset file.
    ''' </summary>
    Dim targetDevice As String = "mh-delta"
    Dim deviceName As String = "OBDEZA-Delta"
    Dim deviceVersion As Integer = 0
    ''' <summary>
    ''' Index of the last entry in ArrayKeyButton (41 buttons, 0 to 40); the reply for slot keyQty +
    ''' 50 = 90, the second key of that last button, marks the end of a key load.
    ''' </summary>
    Dim keyQty As Integer = 40
    ''' <summary>
    ''' Channel base added to every slot index: 100 for channel A, 200 for channel B. For example,
    ''' slot 5 on channel B is sent as 205.
    ''' </summary>
    Dim currentChannel As Integer = 100
    ''' <summary>
    ''' Carries an incomplete trailing reply line from one polling tick to the next.
    ''' </summary>
    Dim receivedData As String = ""
    Dim isConnected As Boolean = False
    Dim connectedDevice As String = ""

    ''' <summary>
    ''' True while a key load runs; the write handlers do nothing then, so selections set from
    ''' device replies are not sent back to the device.
    ''' </summary>
    Dim initialLoading As Boolean = False
    ''' <summary>
    ''' Raised around ConfigLoad so that its setting of KeyboardLayoutList does not rewrite
    ''' config.dat and start a reconnect.
    ''' </summary>
    Dim initialConfigLoading As Boolean = False
    ''' <summary>
    ''' Raised during PresetWrite so that UpdateKeyData skips its per-key complete; and status
    ''' message; PresetWrite sends one complete; at the end.
    ''' </summary>
    Dim presetLoading As Boolean = False
    ''' <summary>
    ''' Set when the channel box started the load, so that keyLoadFromDevice does not reset the box
    ''' to A.
    ''' </summary>
    Dim channelChangeFlag As Boolean = False

    Dim keyboardLayout As String
    ''' <summary>
    ''' Read from the comWait tag and appended to the read command; it stays 0 when the tag is
    ''' absent.
    ''' </summary>
    Dim communicationWait As Integer
    ''' <summary>
    ''' Milliseconds to wait after the 1200-baud reset before looking for the new port; the avrWait
    ''' tag overrides 2000.
    ''' </summary>
    Dim avrdudeWait As Integer = 2000

    ''' <summary>
    ''' ArrayKeyButton and ArrayFunction are parallel: position i holds the button and the function
    ''' name for slot i.
    ''' </summary>
    Dim ArrayKeyButton As System.Windows.Controls.Button()
    Dim ArrayFunction As String()
    ''' <summary>
    ''' ArrayKeyName (set per layout) and ArrayKeyCode (fixed) are parallel: the name at position i
    ''' is shown for the code at position i and sent as that code.
    ''' </summary>
    Dim ArrayKeyName As String()
    Dim ArrayKeyCode As String()
    Dim ArrayMode As String()
    Dim ArrayKeyboard As String()
    Dim ArrayChannel As String()
    Dim ArraySenseList As System.Windows.Controls.ComboBox()
    Dim ArraySensitivity As String()
    ''' <summary>
    ''' Holds whichever one-shot or polling timer is current; each new use replaces the reference.
    ''' </summary>
    Dim LoadTimer As System.Timers.Timer


    ''' <summary>
    ''' Reads config.dat as tag:content lines, splitting at the first colon; unknown tags are
    ''' ignored. keyboard selects the matching layout entry (index -1 clears the selection when the
    ''' name is not in ArrayKeyboard), comWait and avrWait are converted from text to integers, and
    ''' admin 1 shows the two shape buttons.
    ''' </summary>
    Public Sub ConfigLoad()
        Dim inputData As String
        Dim content As String = ""
        ' The file is opened in the working directory; StreamReader throws if it does not exist
        ' there.
        Dim file As New System.IO.StreamReader(System.IO.Directory.GetCurrentDirectory() & "\config.dat")

        ' Peek returns -1 at the end of the file.
        Do While (file.Peek > -1)
            inputData = file.ReadLine
            Dim tag As String = inputData.Substring(0, inputData.IndexOf(":"))
            content = inputData.Substring(inputData.IndexOf(":") + 1)
            If tag = "keyboard" Then
                keyboardLayout = content
                KeyboardLayoutList.SelectedIndex = Array.IndexOf(ArrayKeyboard, keyboardLayout)
            End If
            If tag = "comWait" Then
                communicationWait = content
            End If
            If tag = "admin" Then
                If content = 1 Then
                    SetFlip.Visibility = Visibility.Visible
                    SetStd.Visibility = Visibility.Visible
                End If
            End If
            If tag = "avrWait" Then
                avrdudeWait = content
            End If
        Loop
        file.Close()
    End Sub

    ''' <summary>
    ''' Overwrites config.dat with only the keyboard, comWait and avrWait lines; an admin line that
    ''' was present is not written back.
    ''' </summary>
    Public Sub ConfigWrite()
        Dim file As New System.IO.StreamWriter(System.IO.Directory.GetCurrentDirectory() & "\config.dat", False)
        file.WriteLine("keyboard:" & keyboardLayout)
        file.WriteLine("comWait:" & communicationWait)
        file.WriteLine("avrWait:" & avrdudeWait)
        file.Close()
    End Sub

    ''' <summary>
    ''' Replaces ArrayKeyName with the labels for the chosen layout while ArrayKeyCode stays fixed,
    ''' so the same code gets a layout-specific name. In qwertz, for example, z and y trade places,
    ''' so the code paired with y in qwerty is shown as z. Any other layout value leaves
    ''' ArrayKeyName as it was. Each list must keep the 78 positions of ArrayKeyCode.
    ''' </summary>
    Public Sub KeyLayoutLoad()
        If keyboardLayout = "qwerty" Then
            ArrayKeyName = New String() {"a", "b", "c", "d", "e", "f", "g", "h", "i", "j", "k", "l", "m", "n", "o", "p", "q", "r", "s", "t", "u", "v", "w", "x", "y", "z", "1", "2", "3", "4", "5", "6", "7", "8", "9", "0", "ESC", "Space", "Tab", "L-Shift", "R-Shift", "L-Ctrl", "R-Ctrl", "L-Alt", "R-Alt", "Up", "Left", "Down", "Right", "BS", "DEL", "Enter", "F1", "F2", "F3", "F4", "F5", "F6", "F7", "F8", "F9", "F10", "F11", "F12", ",", "-", ".", "/", "Channel", "L-Option", "R-Option", ";", ":", "L-Click", "M-Click", "R-Click", "WheelFwd", "WheelBwd"}
        ElseIf keyboardLayout = "qwertz" Then
            ArrayKeyName = New String() {"a", "b", "c", "d", "e", "f", "g", "h", "i", "j", "k", "l", "m", "n", "o", "p", "q", "r", "s", "t", "u", "v", "w", "x", "z", "y", "1", "2", "3", "4", "5", "6", "7", "8", "9", "0", "ESC", "Space", "Tab", "L-Shift", "R-Shift", "L-Ctrl", "R-Ctrl", "L-Alt", "R-Alt", "Up", "Left", "Down", "Right", "BS", "DEL", "Enter", "F1", "F2", "F3", "F4", "F5", "F6", "F7", "F8", "F9", "F10", "F11", "F12", ",", "ß", ".", "-", "Channel", "L-Option", "R-Option", "ö", "ä", "L-Click", "M-Click", "R-Click", "WheelFwd", "WheelBwd"}
        ElseIf keyboardLayout = "azerty" Then
            ArrayKeyName = New String() {"q", "b", "c", "d", "e", "f", "g", "h", "i", "j", "k", "l", ",", "n", "o", "p", "a", "r", "s", "t", "u", "v", "z", "x", "y", "w", "&", "é", Chr(34), "'", "(", "-", "è", "_", "ç", "à", "ESC", "Space", "Tab", "L-Shift", "R-Shift", "L-Ctrl", "R-Ctrl", "L-Alt", "R-Alt", "Up", "Left", "Down", "Right", "BS", "DEL", "Enter", "F1", "F2", "F3", "F4", "F5", "F6", "F7", "F8", "F9", "F10", "F11", "F12", ";", ")", ":", "!", "Channel", "L-Option", "R-Option", "m", "ù", "L-Click", "M-Click", "R-Click", "WheelFwd", "WheelBwd"}
        End If
    End Sub

    ''' <summary>
    ''' Builds the lookup arrays before anything reads them and fills the controls. It then loads
    ''' the config inside initialConfigLoading, derives the key names from the loaded layout,
    ''' disables input and schedules device detection one second later.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ArrayKeyboard = New String() {"qwerty", "azerty", "qwertz"}
        ArrayMode = New String() {"Game", "Illustration", "Mouse"}
        ArrayChannel = New String() {"A", "B"}
        ArraySenseList = New System.Windows.Controls.ComboBox() {senseFwd, senseLeft, senseBwd, senseRight}
        ArraySensitivity = New String() {"High4", "High3", "High2", "High1", "Normal", "Low1", "Low2", "Low3", "Low4"}


        ' The order here defines the slot index: Key1 is slot 0 and KeyRight is slot 40.
        ' Reordering changes what every command and reply line refers to.
        ArrayKeyButton = New System.Windows.Controls.Button() {Key1, Key2, Key3, Key4, Key5, Key6, Key7, Key8, Key9, Key10, Key11, Key12, Key13, Key14, Key15, Key16, Key17, Key18, Key19, Key20, KeyP2, KeyA, KeyB, KeyX, KeyY, KeyZ3, KeyZ2, KeyZ1, KeyZ4, KeyP1, KeyP3, KeyAA, KeyBB, KeyXX, KeyYY, KeyUp, KeyDown, KeyFwd, KeyLeft, KeyBwd, KeyRight}
        ArrayFunction = New String() {"1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12", "13", "14", "15", "16", "17", "18", "19", "20", "P2", "A", "B", "X", "Y", "Z3", "Z2", "Z1", "Z4", "P1", "P3", "AA", "BB", "XX", "YY", "Up", "Down", "Fwd", "Left", "Bwd", "Right"}
        ' The integer literals become strings in this String array; lookups compare against
        ' keyCode.ToString or convert the parsed integer.
        ArrayKeyCode = New String() {97, 98, 99, 100, 101, 102, 103, 104, 105, 106, 107, 108, 109, 110, 111, 112, 113, 114, 115, 116, 117, 118, 119, 120, 121, 122, 49, 50, 51, 52, 53, 54, 55, 56, 57, 48, 177, 32, 179, 129, 133, 128, 132, 130, 134, 218, 216, 217, 215, 178, 212, 176, 194, 195, 196, 197, 198, 199, 200, 201, 202, 203, 204, 205, 44, 45, 46, 47, 230, 131, 135, 59, 58, 231, 232, 233, 234, 235}

        PresetLoad()
        KeyInitialize()
        PresetList.Opacity = 100
        PresetList.IsEnabled = True
        initialConfigLoading = True
        ConfigLoad()
        initialConfigLoading = False
        KeyLayoutLoad()
        DisableComponents()
        MoveToSerialPortLoad()
    End Sub

    ''' <summary>
    ''' Labels each button with its name after the Key prefix (Key12 shows 12); the ' :_ ' separator
    ''' that Button_Click and DuplicationCheck parse appears only once KeySubstitution has run for
    ''' that button.
    ''' </summary>
    Public Sub KeyInitialize()
        For Each keybutton In ArrayKeyButton
            keybutton.Content = keybutton.Name.Substring(3)
        Next
        For Each element In ArrayMode
            UsageMode.Items.Add(element)
        Next
        For Each element In ArrayKeyboard
            KeyboardLayoutList.Items.Add(element)
        Next
        For Each element In ArrayChannel
            Channel.Items.Add(element)
        Next
        ' All four sensitivity combos get the same nine entries, so index 4 is Normal in each.
        For Each element In ArraySensitivity
            senseFwd.Items.Add(element)
            senseLeft.Items.Add(element)
            senseBwd.Items.Add(element)
            senseRight.Items.Add(element)
        Next
    End Sub


    ''' <summary>
    ''' Lists only file names from the working directory; PresetWrite rebuilds each path from that
    ''' directory.
    ''' </summary>
    Public Sub PresetLoad()
        Dim files As String() = IO.Directory.GetFiles(IO.Directory.GetCurrentDirectory(), "*.mhp")
        PresetList.Items.Clear()
        For Each filename In files
            PresetList.Items.Add(System.IO.Path.GetFileName(filename))
        Next
    End Sub

    ''' <summary>
    ''' A one-shot 1 s timer runs SerialPortLoad on a thread-pool thread, so the disabled state
    ''' shows first and the blocking sleeps during detection stay off the UI thread.
    ''' </summary>
    Public Sub MoveToSerialPortLoad()
        Try
            LoadTimer = New System.Timers.Timer(1000)
            AddHandler LoadTimer.Elapsed, AddressOf SerialPortLoad
            LoadTimer.AutoReset = False
            LoadTimer.Enabled = True
        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Public Sub EnableComponents()
        For i As Integer = 0 To ArrayKeyButton.Length - 1
            ArrayKeyButton(i).IsEnabled = True
        Next
        UsageMode.IsEnabled = True
        Channel.IsEnabled = True
        KeyboardLayoutList.IsEnabled = True
        PresetList.IsEnabled = True
        PresetSaveButton.IsEnabled = True
        senseFwd.IsEnabled = True
        senseLeft.IsEnabled = True
        senseBwd.IsEnabled = True
        senseRight.IsEnabled = True
        FirmwareOpen.IsEnabled = True
        LabelNotification.Opacity = 0
        LabelNotification.Width = 0

    End Sub


    ''' <summary>
    ''' Counterpart of EnableComponents; it also widens and shows LabelNotification, which
    ''' EnableComponents hides with zero opacity and width.
    ''' </summary>
    Public Sub DisableComponents()
        LabelNotification.Opacity = 100
        LabelNotification.Width = 360
        For i As Integer = 0 To ArrayKeyButton.Length - 1
            ArrayKeyButton(i).IsEnabled = False
        Next
        UsageMode.IsEnabled = False
        Channel.IsEnabled = False
        KeyboardLayoutList.IsEnabled = False
        PresetList.IsEnabled = False
        PresetSaveButton.IsEnabled = False
        senseFwd.IsEnabled = False
        senseLeft.IsEnabled = False
        senseBwd.IsEnabled = False
        senseRight.IsEnabled = False
        FirmwareOpen.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Probes each port name in turn and skips further probes once ConnectionCheck sets
    ''' isConnected. If no port replied with targetDevice, connectedDevice stays empty and a message
    ''' box reports the failure.
    ''' </summary>
    Public Sub SerialPortLoad()
        Dim SerialPortNames As String()

        ' Reset so that a reload probes the ports again even after an earlier success.
        isConnected = False
        connectedDevice = ""

        InfoUpdate("Detecting device...")
        SerialPortNames = SerialPort.GetPortNames()
        For Each text As String In SerialPortNames
            InfoUpdate(text)
            If isConnected = False Then
                ConnectionCheck(text)
            End If
        Next
        If connectedDevice = "" Then
            MsgBox("Load failed.")
        End If
    End Sub

    ''' <summary>
    ''' Reopens the shared port on comPort at 9600 baud, 8 data bits, no parity and one stop bit,
    ''' with DTR and RTS raised. It sends ready; and, after a fixed 1 s wait, takes whatever text
    ''' has arrived. Only an exact match with targetDevice counts, so a reply with extra characters
    ''' or one arriving after the wait is treated as another device. On a match the port stays open
    ''' and the version check and key load follow; otherwise the port is closed.
    ''' </summary>
    Public Sub ConnectionCheck(comPort)

        If comPort <> "" Then

            ' The port has to be closed first because PortName cannot be changed on an open port.
            SerialPort.Close()
            SerialPort.PortName = comPort
            SerialPort.BaudRate = 9600
            SerialPort.DataBits = 8
            SerialPort.Parity = Parity.None
            SerialPort.StopBits = StopBits.One
            SerialPort.Handshake = Handshake.None
            SerialPort.Encoding = System.Text.Encoding.Default
            SerialPort.ReadTimeout = 10000
            SerialPort.DtrEnable = True
            SerialPort.RtsEnable = True

            Try
                SerialPort.Open()
                Try
                    SerialPort.Write("ready;")
                    ' ReadExisting does not wait, so this sleep is what gives the device time to
                    ' answer.
                    Thread.Sleep(1000)
                    Try
                        Dim cData As String = SerialPort.ReadExisting()

                        If cData = targetDevice Then
                            currentComPort = comPort
                            isConnected = True
                            connectedDevice = cData
                            InfoUpdate(deviceName & " is detected.")
                            ' CheckVersion has to finish before InitialKeyLoad starts polling,
                            ' because both read from the same port.
                            CheckVersion()
                            InfoUpdate("Loading key setting.")
                            InitialKeyLoad()
                        Else
                            SerialPort.Close()
                        End If

                    Catch ex As TimeoutException
                        InfoUpdate("Error: Serial Port read timed out.")
                    End Try

                Catch ex As System.Exception
                    InfoUpdate(ex.Message)
                End Try


            Catch ex As System.Exception
                ' Open failures, such as a busy or absent port, end here.
                InfoUpdate("No response from COM port.")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends read with the channel base and communicationWait; channel 100 and a comWait of 50 give
    ''' read10050;. It then polls for the reply every 20 ms with a repeating timer until
    ''' keyLoadFromDevice sees the end line. initialLoading is raised first so that the control
    ''' changes made from the replies are not written back.
    ''' </summary>
    Public Sub InitialKeyLoad()

        initialLoading = True

        Try
            SerialPort.Write("read" & currentChannel.ToString & communicationWait.ToString & ";")
            LoadTimer = New System.Timers.Timer(20)
            AddHandler LoadTimer.Elapsed, AddressOf keyLoadFromDevice
            LoadTimer.AutoReset = True
            LoadTimer.Enabled = True

        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends version; and, after 1 s, parses the reply as an integer; version 2 or higher makes the
    ''' four sensitivity combos and their label visible. A reply that is not a plain integer throws
    ''' in Int32.Parse and ends in the outer catch, leaving deviceVersion unchanged.
    ''' </summary>
    Public Sub CheckVersion()
        Try
            SerialPort.Write("version;")
            Thread.Sleep(1000)
            Try
                Dim cData As String = SerialPort.ReadExisting()
                deviceVersion = Int32.Parse(cData)

                If deviceVersion >= 2 Then
                    ' This runs on a timer thread, so the controls are changed through the
                    ' Dispatcher.
                    Application.Current.Dispatcher.BeginInvoke(
                        Sub()
                            senseFwd.Visibility = Visibility.Visible
                            senseLeft.Visibility = Visibility.Visible
                            senseBwd.Visibility = Visibility.Visible
                            senseRight.Visibility = Visibility.Visible
                            senseLabel.Visibility = Visibility.Visible
                        End Sub)
                End If
                InfoUpdate(deviceName & " version is " & deviceVersion & ".")
            Catch ex As TimeoutException
                InfoUpdate("Error: Serial Port read timed out.")
            End Try
        Catch ex As System.Exception
            InfoUpdate(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on each 20 ms tick. New text is appended to receivedData and split on CRLF. The last
    ''' piece may be a partial line, so it is kept in receivedData and blanked in the array. For
    ''' example, a buffer of 10597 CRLF 1059 processes 10597 now and keeps 1059 for the next tick.
    ''' </summary>
    Public Sub keyLoadFromDevice(source As Object, e As ElapsedEventArgs)
        Dim strArray As String()
        receivedData = receivedData & ReceiveSerialData()
        strArray = Split(receivedData, vbCrLf)
        receivedData = strArray(strArray.Length - 1)
        strArray(strArray.Length - 1) = ""

        ' Each complete line is handled on the UI thread. Digits 0–2 form the full code, digits
        ' 1–2 the slot without the channel digit, and the rest the value: 10597 is slot 05 (Key6)
        ' with code 97, and 2981 is slot 98 (mode) with value 1 on channel B.
        For Each str As String In strArray
            If str <> "" Then

                Application.Current.Dispatcher.BeginInvoke(
                    Sub()
                        ' The box is forced to A only for loads not started from the channel box;
                        ' initialLoading keeps this from triggering Channel_SelectionChanged.
                        If channelChangeFlag = False Then
                            Channel.SelectedIndex = 0
                        End If
                        ' Code 900 carries the body shape: 0 gives the standard layout, 1 the
                        ' flipped layout, and any other value hides the preset list.
                        If Int32.Parse(str.Substring(0, 3)) = 900 Then
                            If Int32.Parse(str.Substring(3)) = 0 Then
                                AlignStd()
                            ElseIf Int32.Parse(str.Substring(3)) = 1 Then
                                AlignFlip()
                            Else
                                PresetList.Opacity = 0
                                PresetList.IsEnabled = False
                            End If
                        ElseIf Int32.Parse(str.Substring(1, 2)) = 98 Then
                            UsageMode.SelectedIndex = Int32.Parse(str.Substring(3))
                        Else
                            ' Slots 43 to 46 are the four stick sensitivities; their values 0–8
                            ' match no entry in ArrayKeyCode, so the key loop below leaves those
                            ' lines alone.
                            If Int32.Parse(str.Substring(1, 2)) = 43 Then
                                StickSensitivity(senseFwd, Int32.Parse(str.Substring(3)))
                            End If

                            If Int32.Parse(str.Substring(1, 2)) = 44 Then
                                StickSensitivity(senseLeft, Int32.Parse(str.Substring(3)))
                            End If

                            If Int32.Parse(str.Substring(1, 2)) = 45 Then
                                StickSensitivity(senseBwd, Int32.Parse(str.Substring(3)))
                            End If
                            If Int32.Parse(str.Substring(1, 2)) = 46 Then
                                StickSensitivity(senseRight, Int32.Parse(str.Substring(3)))
                            End If
                            ' Only values that are a known key code update a label: slots 0–40 set
                            ' the primary key, and slots 50–90 add the second key in front of it.
                            ' A second-key value of 0 matches no code and changes nothing.
                            For i As Integer = 0 To ArrayKeyName.Length - 1
                                If ArrayKeyCode(i) = Int32.Parse((str.Substring(3))) Then
                                    KeySubstitution(Int32.Parse(str.Substring(1, 2)), Int32.Parse(str.Substring(3)))
                                End If
                            Next
                        End If

                        ' Slot 90, the second key of the last button, is taken as the last line of
                        ' the load: polling stops, the flags clear and input is enabled again.
                        If Int32.Parse(str.Substring(1, 2)) = keyQty + 50 Then
                            LoadTimer.Enabled = False
                            InfoUpdate("Key setting has been loaded.")
                            initialLoading = False
                            channelChangeFlag = False
                            EnableComponents()
                        End If
                    End Sub)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rewrites a button label as Name :_ Key for a primary slot below 50, or as Name :_ Second +
    ''' Key for a second-key slot, where index minus 50 gives the button. The second-key case takes
    ''' the current text after ' :_ ' as the primary, so the primary must be set first: Key6 showing
    ''' 6 :_ b with the L-Shift code added becomes 6 :_ L-Shift + b. A code not found in
    ''' ArrayKeyCode gives position -1 and throws on the name lookup.
    ''' </summary>
    Public Sub KeySubstitution(index As Integer, keyCode As Integer)
        Dim keyCodeString As String
        Dim firstKeyCodeString As String
        Dim secondKeyCodeString As String
        If index < 50 Then
            firstKeyCodeString = ArrayKeyButton(index).Name.Substring(3)
            keyCodeString = ArrayKeyName(Array.IndexOf(ArrayKeyCode, keyCode.ToString))
            ArrayKeyButton(index).Content = firstKeyCodeString & " :_ " & keyCodeString
        Else
            ' A second-key code of 0 or less leaves the label as the primary update wrote it;
            ' because each primary update rewrites the whole label, combined labels do not pile
            ' up.
            If keyCode > 0 Then
                firstKeyCodeString = ArrayKeyButton(index - 50).Name.Substring(3)
                secondKeyCodeString = ArrayKeyButton(index - 50).Content.Substring(ArrayKeyButton(index - 50).Content.IndexOf(" :_ ") + 4)
                keyCodeString = ArrayKeyName(Array.IndexOf(ArrayKeyCode, keyCode.ToString))
                ArrayKeyButton(index - 50).Content = firstKeyCodeString & " :_ " & keyCodeString & " + " & secondKeyCodeString
            End If
        End If
    End Sub

    ''' <summary>
    ''' Values 0 to 8 select that sensitivity entry; anything higher falls back to 4, Normal.
    ''' </summary>
    Public Sub StickSensitivity(targetComboBox As System.Windows.Controls.ComboBox, sensitivity As Integer)
        If sensitivity <= 8 Then
            targetComboBox.SelectedIndex = sensitivity
        Else
            targetComboBox.SelectedIndex = 4
        End If
    End Sub

    ''' <summary>
    ''' Returns the buffered text without waiting. On Nothing or a timeout it returns a fixed text
    ''' instead of throwing, and the caller appends either form to its line buffer.
    ''' </summary>
    Public Function ReceiveSerialData() As String

        Dim serialData As String
        Try

            serialData = SerialPort.ReadExisting

            If serialData Is Nothing Then
                Return ("nothing")
            Else
                Return (serialData)
            End If
        Catch ex As TimeoutException
            Return ("Error: Serial Port read timed out.")
        End Try
    End Function

    ''' <summary>
    ''' Prepends the message so that the newest line is on top. The time stamp is taken at the call,
    ''' not when the message is shown, and the text box is changed through the Dispatcher so that
    ''' timer threads can call it.
    ''' </summary>
    Public Sub InfoUpdate(text As String)
        Dim currentTime As DateTime = DateTime.Now
        Application.Current.Dispatcher.BeginInvoke(
                    Sub()
                        InfoBox.Text = text & " (" & currentTime.ToString("HH:mm:ss") & ")" & vbCrLf & InfoBox.Text
                    End Sub)

    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        SerialPort.Close()
    End Sub


    ''' <summary>
    ''' Runs the startup detection path again on channel A, without reloading the config.
    ''' </summary>
    Public Sub ReloadKeys()
        InfoUpdate("Detecting device...")
        currentChannel = 100
        DisableComponents()
        MoveToSerialPortLoad()
    End Sub


    ''' <summary>
    ''' Writes a preset in the order PresetWrite reads it: the connected device name, the 41 button
    ''' labels, the usage-mode index, then the four sensitivity lines in Name :_ index form. An
    ''' empty answer, which is also what a cancelled InputBox returns, writes nothing. Names
    ''' containing characters invalid in file names are rejected, and an existing file with the same
    ''' name is overwritten.
    ''' </summary>
    Private Sub PresetSaveButton_Click(sender As Object, e As RoutedEventArgs) Handles PresetSaveButton.Click
        Dim answer As String
        answer = InputBox("Please enter the preset name." & vbCrLf & "(Note the data will be overwritten.)", "Save Key Preset", "", 200, 100)

        If answer.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) > -1 Then
            InfoUpdate(answer & " is not a valid preset name.")
        ElseIf answer <> "" Then
            Dim file As New System.IO.StreamWriter(System.IO.Directory.GetCurrentDirectory() & "\" & answer & ".mhp", False)
            file.WriteLine(connectedDevice)
            For i As Integer = 0 To ArrayKeyButton.Length - 1
                file.WriteLine(ArrayKeyButton(i).Content)
            Next
            file.WriteLine(UsageMode.SelectedIndex)
            file.WriteLine("senseFwd :_ " & senseFwd.SelectedIndex)
            file.WriteLine("senseLeft :_ " & senseLeft.SelectedIndex)
            file.WriteLine("senseBwd :_ " & senseBwd.SelectedIndex)
            file.WriteLine("senseRight :_ " & senseRight.SelectedIndex)
            file.Close()
            InfoUpdate(answer & " has been stored.")
            ' Refreshes the list so that the new file appears.
            PresetLoad()
        End If
    End Sub

    ''' <summary>
    ''' The one-shot 1 s timer lets the disabled state show before PresetWrite blocks the UI thread
    ''' with the writes.
    ''' </summary>
    Private Sub PresetList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles PresetList.MouseDoubleClick
        If PresetList.SelectedItem Is Nothing Then
            Return
        End If
        DisableComponents()

        Try
            LoadTimer = New System.Timers.Timer(1000)
            AddHandler LoadTimer.Elapsed, AddressOf PresetWrite
            LoadTimer.AutoReset = False
            LoadTimer.Enabled = True
        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs entirely on the UI thread. The first line must equal targetDevice; each of the next 41
    ''' lines is then applied through UpdateKeyData, whose Dispatcher.Invoke runs synchronously on
    ''' this thread, so the keys are sent one by one in file order. presetLoading suppresses the
    ''' per-key complete; so that a single complete; closes the whole preset.
    ''' </summary>
    Public Sub PresetWrite()
        Application.Current.Dispatcher.BeginInvoke(
                    Sub()
                        ' The selection is read when this delegate runs, one second after the
                        ' double-click.
                        Dim file As New System.IO.StreamReader(System.IO.Directory.GetCurrentDirectory() & "\" & PresetList.SelectedItem.ToString)
                        Dim inputData As String
                        Dim keyName As String
                        Dim keyContent As String
                        Dim usageModeSelect As Integer

                        ' This comparison consumes the first line of the file.
                        If file.ReadLine <> targetDevice Then
                            InfoUpdate("The preset file is not for this device.")
                            file.Close()
                            EnableComponents()

                        Else

                            presetLoading = True

                            For i As Integer = 0 To ArrayKeyButton.Length - 1
                                Try
                                    inputData = file.ReadLine
                                    ' A line without ' :_ ', such as a label saved before any
                                    ' load, throws here and is reported instead of stopping the
                                    ' preset.
                                    keyName = inputData.Substring(0, inputData.IndexOf(" :_ "))
                                    keyContent = inputData.Substring(inputData.IndexOf(" :_ ") + 4)
                                    InfoUpdate(keyContent)
                                    UpdateKeyData(keyName, keyContent)
                                Catch
                                    InfoUpdate("Key is not defined")
                                End Try
                            Next

                            ' The mode line is converted from text; setting SelectedIndex can also
                            ' raise UsageMode_SelectionChanged, because initialLoading is False
                            ' here.
                            usageModeSelect = file.ReadLine
                            UsageMode.SelectedIndex = usageModeSelect

                            Try
                                ' The mode goes to slot 98; mode 2 on channel A is sent as 1982;.
                                Dim portWriteMode As Int32 = currentChannel + 98
                                SerialPort.Write(portWriteMode.ToString & UsageMode.SelectedIndex & ";")
                            Catch ex As System.Exception
                                InfoUpdate(ex.Message)
                            End Try

                            ' i only counts the four attempts. The slot actually written comes
                            ' from the name on each line, and a missing or malformed line sets
                            ' slot i to 4, Normal.
                            For i As Integer = 43 To 46
                                Try
                                    inputData = file.ReadLine
                                    keyName = inputData.Substring(0, inputData.IndexOf(" :_ "))
                                    keyContent = inputData.Substring(inputData.IndexOf(" :_ ") + 4)

                                    If keyName = "senseFwd" Then
                                        sensitivityUpdate(43, keyContent)
                                    End If
                                    If keyName = "senseLeft" Then
                                        sensitivityUpdate(44, keyContent)
                                    End If
                                    If keyName = "senseBwd" Then
                                        sensitivityUpdate(45, keyContent)
                                    End If
                                    If keyName = "senseRight" Then
                                        sensitivityUpdate(46, keyContent)
                                    End If

                                Catch
                                    InfoUpdate("Sensitivity is not defined")
                                    sensitivityUpdate(i, 4)
                                End Try

                            Next

                            ' Gives the device 100 ms after the last write before complete; is
                            ' sent.
                            Thread.Sleep(100)

                            Try
                                SerialPort.Write("complete;")
                            Catch ex As System.Exception
                                InfoUpdate(ex.Message)
                            End Try

                            presetLoading = False
                            file.Close()
                            EnableComponents()
                            InfoUpdate(PresetList.SelectedItem.ToString & " has been loaded.")
                        End If

                    End Sub)
    End Sub



    ''' <summary>
    ''' Sends one button's assignment as two commands, for the slot and for slot + 50, each ending
    ''' in ;. The content is either First or Second + First; each name is looked up in ArrayKeyName
    ''' and sent as the code at the same position. On channel A in qwerty, button 6 (slot 5) set to
    ''' L-Shift + b sends 10598; then 155129;. Without a second key, the second command carries 0,
    ''' as in 1550;. Nothing is sent while initialLoading is set.
    ''' </summary>
    Public Sub UpdateKeyData(keyName As String, keyContents As String)
        If initialLoading = False Then
            Application.Current.Dispatcher.Invoke(
                    Sub()
                        If SerialPort.IsOpen = False Then
                            InfoUpdate("No connection")
                        Else
                            Dim keycode1 As Int32
                            Dim keycode2 As Int32 = 0
                            Dim contentFirst As String
                            Dim contentSecond As String

                            ' The whole window stays disabled until both commands and the label
                            ' update are done.
                            MainWindow1.IsEnabled = False

                            If keyContents.IndexOf("+") = -1 Then
                                contentFirst = keyContents
                                contentSecond = ""
                            Else
                                contentFirst = keyContents.Substring(keyContents.IndexOf(" + ") + 3)
                                contentSecond = keyContents.Substring(0, keyContents.IndexOf(" + "))
                            End If

                            Dim index As Int32 = Array.IndexOf(ArrayFunction, keyName)

                            ' A keyName not in ArrayFunction gives index -1 and falls back to the
                            ' first code in ArrayKeyCode, with no second key.
                            If index = -1 Then
                                keycode1 = 97
                                keycode2 = 0
                            ElseIf Array.IndexOf(ArrayKeyName, contentFirst) = -1 Or (contentSecond <> "" And Array.IndexOf(ArrayKeyName, contentSecond) = -1) Then
                                InfoUpdate(keyContents & " is not in the " & keyboardLayout & " layout.")
                                MainWindow1.IsEnabled = True
                                Return
                            Else
                                keycode1 = ArrayKeyCode(Array.IndexOf(ArrayKeyName, contentFirst))
                                If contentSecond <> "" Then
                                    keycode2 = ArrayKeyCode(Array.IndexOf(ArrayKeyName, contentSecond))
                                Else
                                    keycode2 = 0
                                End If

                            End If

                            Dim portWriteMode As Int32 = currentChannel + index
                            Dim portWriteKeyName As Int32 = currentChannel + index + 50

                            Try
                                SerialPort.Write(portWriteMode.ToString & keycode1.ToString & ";")
                                SerialPort.Write(portWriteKeyName.ToString & keycode2.ToString & ";")
                            Catch ex As System.Exception
                                InfoUpdate(ex.Message)
                            End Try

                            Thread.Sleep(20)

                            Try
                                ' The primary label is rewritten before the second key, which
                                ' KeySubstitution needs.
                                KeySubstitution(index, keycode1)
                                If contentSecond <> "" Then
                                    KeySubstitution(index + 50, keycode2)
                                End If

                                If presetLoading = False Then
                                    SerialPort.Write("complete;")
                                End If
                            Catch ex As System.Exception
                                InfoUpdate(ex.Message)
                            End Try

                            MainWindow1.IsEnabled = True
                            If presetLoading = False Then
                                InfoUpdate(keyName & " has been updated.")
                            End If
                        End If
                    End Sub)
        End If
    End Sub


    ''' <summary>
    ''' Switches between channel A (100) and B (200) and reloads every key from the device for the
    ''' new base, but only when the base actually changes. channelChangeFlag keeps keyLoadFromDevice
    ''' from forcing the box back to A, and initialLoading blocks other writes until the load
    ''' finishes.
    ''' </summary>
    Private Sub Channel_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Channel.SelectionChanged

        If initialLoading = False Then
            channelChangeFlag = True
            initialLoading = True
            DisableComponents()

            If Channel.SelectedIndex = 0 And currentChannel <> 100 Then
                currentChannel = 100
                InitialKeyLoad()
            End If
            If Channel.SelectedIndex = 1 And currentChannel <> 200 Then
                currentChannel = 200
                InitialKeyLoad()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Sends the new mode to slot 98, then the value 200 to slot 97, then complete;, with 100 ms
    ''' between them; mode 1 on channel A sends 1981;, 197200; and complete;. It is skipped while a
    ''' key load sets the box from device replies, and it is queued through the Dispatcher so that
    ''' it runs after the selection change completes.
    ''' </summary>
    Private Sub UsageMode_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles UsageMode.SelectionChanged

        If initialLoading = False Then

            Application.Current.Dispatcher.BeginInvoke(
                Sub()
                    If SerialPort.IsOpen = False Then
                        InfoUpdate("No connection")
                    Else
                        MainWindow1.IsEnabled = False
                        Try
                            Dim portWriteMode As Int32 = currentChannel + 98
                            SerialPort.Write(portWriteMode.ToString & UsageMode.SelectedIndex & ";")
                        Catch ex As System.Exception
                            InfoUpdate(ex.Message)
                        End Try

                        Thread.Sleep(100)

                        Try
                            Dim portWriteKey As Int32 = currentChannel + 97
                            SerialPort.Write(portWriteKey.ToString & 200 & ";")
                        Catch ex As System.Exception
                            InfoUpdate(ex.Message)
                        End Try

                        Thread.Sleep(100)

                        Try
                            SerialPort.Write("complete;")
                        Catch ex As System.Exception
                            InfoUpdate(ex.Message)
                        End Try

                        MainWindow1.IsEnabled = True
                        InfoUpdate("Mode has been updated.")
                    End If
                End Sub)
        End If

    End Sub


    ''' <summary>
    ''' Handler for a key button. It splits the label as Name :_ [Second + ]First and opens the
    ''' KeyBoard dialog with the current keys and layout. If the dialog is confirmed, the text of
    ''' its AssignedKeyLabel, read in the same Second + First form, is sent after DuplicationCheck.
    ''' The label must already contain ' :_ ', which it does only after a key load.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)

        Dim s As String = CType(sender, System.Windows.Controls.Button).Content
        Dim keyName As String = s.Substring(0, s.IndexOf(" :_ "))
        Dim keyContents As String = s.Substring(s.IndexOf(" :_ ") + 4)
        Dim contentFirst As String
        Dim contentSecond As String

        If keyContents.IndexOf("+") = -1 Then
            contentFirst = keyContents
            contentSecond = ""
        Else
            contentFirst = keyContents.Substring(keyContents.IndexOf(" + ") + 3)
            contentSecond = keyContents.Substring(0, keyContents.IndexOf(" + "))
        End If

        Dim keyboardWindow As New KeyBoard(contentFirst, contentSecond, keyboardLayout) With {
                .Owner = Me
            }

        If keyboardWindow.ShowDialog() = True Then
            If DuplicationCheck(keyName, keyboardWindow.AssignedKeyLabel.Content) Then
                UpdateKeyData(keyName, keyboardWindow.AssignedKeyLabel.Content)
            Else
                InfoUpdate("Same key assign exists.")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns False when any other button already shows exactly the same first and second key; the
    ''' button being edited is skipped by name. Assigning a to button 7 while button 6 shows 6 :_ a
    ''' is refused, but L-Shift + a is accepted because the second key differs.
    ''' </summary>
    Public Function DuplicationCheck(currentKeyName As String, currentContent As String)

        Dim contents As String
        Dim keyName As String
        Dim keyContents As String
        Dim contentFirst As String
        Dim contentSecond As String
        Dim currentContentFirst As String
        Dim currentContentSecond As String
        Dim checkPass As Boolean = True

        For i As Integer = 0 To ArrayKeyButton.Length - 1

            contents = ArrayKeyButton(i).Content
            keyName = contents.Substring(0, contents.IndexOf(" :_ "))
            keyContents = contents.Substring(contents.IndexOf(" :_ ") + 4)

            If keyContents.IndexOf("+") = -1 Then
                contentFirst = keyContents
                contentSecond = ""
            Else
                contentFirst = keyContents.Substring(keyContents.IndexOf(" + ") + 3)
                contentSecond = keyContents.Substring(0, keyContents.IndexOf(" + "))
            End If

            If currentContent.IndexOf("+") = -1 Then
                currentContentFirst = currentContent
                currentContentSecond = ""
            Else
                currentContentFirst = currentContent.Substring(currentContent.IndexOf(" + ") + 3)
                currentContentSecond = currentContent.Substring(0, currentContent.IndexOf(" + "))
            End If

            If keyName <> currentKeyName Then
                If contentFirst = currentContentFirst And contentSecond = currentContentSecond Then
                    checkPass = False
                End If
            End If
        Next
        Return checkPass

    End Function


    ''' <summary>
    ''' Places the buttons and sensitivity combos for the standard shape; AlignFlip mirrors it
    ''' horizontally, so Key1's column moves from 340 to 828. Neither method moves Key3, Key8, Key13
    ''' or Key18.
    ''' </summary>
    Public Sub AlignStd()
        ' Key Shapes
        KeyPositionStd.Visibility = Visibility.Visible
        KeyPositionFlip.Visibility = Visibility.Hidden

        '  Qty1
        Key1.Margin = New Thickness(340, 92, 0, 0)
        Key6.Margin = New Thickness(340, 132, 0, 0)
        Key11.Margin = New Thickness(340, 172, 0, 0)
        Key16.Margin = New Thickness(340, 212, 0, 0)

        '  Qty2
        Key2.Margin = New Thickness(462, 92, 0, 0)
        Key7.Margin = New Thickness(462, 132, 0, 0)
        Key12.Margin = New Thickness(462, 172, 0, 0)
        Key17.Margin = New Thickness(462, 212, 0, 0)

        '  Qty3
        Key4.Margin = New Thickness(706, 92, 0, 0)
        Key9.Margin = New Thickness(706, 132, 0, 0)
        Key14.Margin = New Thickness(706, 172, 0, 0)
        Key19.Margin = New Thickness(706, 212, 0, 0)

        '  Qty4
        Key5.Margin = New Thickness(828, 92, 0, 0)
        Key10.Margin = New Thickness(828, 132, 0, 0)
        Key15.Margin = New Thickness(828, 172, 0, 0)
        Key20.Margin = New Thickness(828, 212, 0, 0)

        '  KeyP
        KeyA.Margin = New Thickness(342, 300, 0, 0)
        KeyB.Margin = New Thickness(342, 341, 0, 0)
        KeyX.Margin = New Thickness(342, 382, 0, 0)
        KeyY.Margin = New Thickness(342, 423, 0, 0)
        KeyP2.Margin = New Thickness(342, 464, 0, 0)

        'Fwd Bwd Left Right Up Down
        KeyFwd.Margin = New Thickness(601, 300, 0, 0)
        KeyLeft.Margin = New Thickness(601, 341, 0, 0)
        KeyBwd.Margin = New Thickness(601, 382, 0, 0)
        KeyRight.Margin = New Thickness(601, 423, 0, 0)
        KeyP1.Margin = New Thickness(601, 464, 0, 0)
        KeyUp.Margin = New Thickness(727, 300, 0, 0)
        KeyDown.Margin = New Thickness(727, 341, 0, 0)

        KeyAA.Margin = New Thickness(850, 300, 0, 0)
        KeyBB.Margin = New Thickness(850, 341, 0, 0)
        KeyXX.Margin = New Thickness(850, 382, 0, 0)
        KeyYY.Margin = New Thickness(850, 423, 0, 0)
        KeyP3.Margin = New Thickness(850, 464, 0, 0)

        KeyZ1.Margin = New Thickness(484, 513, 0, 0)
        KeyZ2.Margin = New Thickness(606, 513, 0, 0)
        KeyZ3.Margin = New Thickness(728, 513, 0, 0)
        KeyZ4.Margin = New Thickness(850, 513, 0, 0)

        'Set Std Flip
        SetStd.Margin = New Thickness(727, 405, 0, 0)
        SetFlip.Margin = New Thickness(727, 447, 0, 0)

        'Sense Modes
        senseFwd.Margin = New Thickness(465, 305, 0, 0)
        senseLeft.Margin = New Thickness(465, 345, 0, 0)
        senseBwd.Margin = New Thickness(465, 385, 0, 0)
        senseRight.Margin = New Thickness(465, 425, 0, 0)
        senseLabel.Margin = New Thickness(465, 279, 0, 0)

    End Sub

    ''' <summary>
    ''' Mirror of AlignStd; the Z row order is reversed as well, with Z1 moving to the right side
    ''' and Z4 to the left.
    ''' </summary>
    Public Sub AlignFlip()
        ' Key Shapes
        KeyPositionStd.Visibility = Visibility.Hidden
        KeyPositionFlip.Visibility = Visibility.Visible

        '  Qty1
        Key1.Margin = New Thickness(828, 92, 0, 0)
        Key6.Margin = New Thickness(828, 132, 0, 0)
        Key11.Margin = New Thickness(828, 172, 0, 0)
        Key16.Margin = New Thickness(828, 212, 0, 0)

        '  Qty2
        Key2.Margin = New Thickness(706, 92, 0, 0)
        Key7.Margin = New Thickness(706, 132, 0, 0)
        Key12.Margin = New Thickness(706, 172, 0, 0)
        Key17.Margin = New Thickness(706, 212, 0, 0)

        '  Qty3
        Key4.Margin = New Thickness(462, 92, 0, 0)
        Key9.Margin = New Thickness(462, 132, 0, 0)
        Key14.Margin = New Thickness(462, 172, 0, 0)
        Key19.Margin = New Thickness(462, 212, 0, 0)

        '  Qty4
        Key5.Margin = New Thickness(340, 92, 0, 0)
        Key10.Margin = New Thickness(340, 132, 0, 0)
        Key15.Margin = New Thickness(340, 172, 0, 0)
        Key20.Margin = New Thickness(340, 212, 0, 0)

        '  KeyP
        KeyA.Margin = New Thickness(843, 300, 0, 0)
        KeyB.Margin = New Thickness(843, 341, 0, 0)
        KeyX.Margin = New Thickness(843, 382, 0, 0)
        KeyY.Margin = New Thickness(843, 423, 0, 0)
        KeyP2.Margin = New Thickness(843, 464, 0, 0)

        'Fwd Bwd Left Right Up Down
        KeyFwd.Margin = New Thickness(584, 300, 0, 0)
        KeyLeft.Margin = New Thickness(584, 341, 0, 0)
        KeyBwd.Margin = New Thickness(584, 382, 0, 0)
        KeyRight.Margin = New Thickness(584, 423, 0, 0)
        KeyP1.Margin = New Thickness(584, 464, 0, 0)
        KeyUp.Margin = New Thickness(458, 300, 0, 0)
        KeyDown.Margin = New Thickness(458, 341, 0, 0)

        KeyAA.Margin = New Thickness(335, 300, 0, 0)
        KeyBB.Margin = New Thickness(335, 341, 0, 0)
        KeyXX.Margin = New Thickness(335, 382, 0, 0)
        KeyYY.Margin = New Thickness(335, 423, 0, 0)
        KeyP3.Margin = New Thickness(335, 464, 0, 0)

        KeyZ1.Margin = New Thickness(701, 513, 0, 0)
        KeyZ2.Margin = New Thickness(579, 513, 0, 0)
        KeyZ3.Margin = New Thickness(457, 513, 0, 0)
        KeyZ4.Margin = New Thickness(335, 513, 0, 0)

        'Set Std Flip
        SetStd.Margin = New Thickness(458, 405, 0, 0)
        SetFlip.Margin = New Thickness(458, 447, 0, 0)

        'Sense Modes
        senseFwd.Margin = New Thickness(725, 305, 0, 0)
        senseLeft.Margin = New Thickness(725, 345, 0, 0)
        senseBwd.Margin = New Thickness(725, 385, 0, 0)
        senseRight.Margin = New Thickness(725, 425, 0, 0)
        senseLabel.Margin = New Thickness(725, 279, 0, 0)

    End Sub

    ''' <summary>
    ''' Saves the new layout, rebuilds ArrayKeyName and reconnects, so the labels are rebuilt from
    ''' the device codes using the new names. Ignored while ConfigLoad sets the selection.
    ''' </summary>
    Private Sub KeyboardLayoutList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles KeyboardLayoutList.SelectionChanged
        If initialConfigLoading = False Then
            keyboardLayout = KeyboardLayoutList.SelectedItem
            ConfigWrite()
            KeyLayoutLoad()
            ReloadKeys()
        End If
    End Sub

    ''' <summary>
    ''' Sends shape1; when the clicked button reads Flip and shape0; otherwise, then complete;. It
    ''' then repeats the startup sequence: reload the config, rebuild the names and reconnect on
    ''' channel A.
    ''' </summary>
    Private Sub SetShape_Click(sender As Object, e As RoutedEventArgs)
        If initialLoading = False Then
            Dim s As String = CType(sender, System.Windows.Controls.Button).Content
            Dim value As Integer = 0

            If s = "Flip" Then
                value = 1
            End If

            Application.Current.Dispatcher.BeginInvoke(
                Sub()
                    If SerialPort.IsOpen = False Then
                        InfoUpdate("No connection")
                    Else
                        MainWindow1.IsEnabled = False
                        Try
                            SerialPort.Write("shape" & value.ToString & ";")
                        Catch ex As System.Exception
                            InfoUpdate(ex.Message)
                        End Try

                        Thread.Sleep(100)

                        Try
                            SerialPort.Write("complete;")
                        Catch ex As System.Exception
                            InfoUpdate(ex.Message)
                        End Try

                        MainWindow1.IsEnabled = True
                        InfoUpdate("Body Shape has been updated.")
                        PresetList.Opacity = 100
                        PresetList.IsEnabled = True
                        ' The flag is raised around ConfigLoad as at startup, so its layout
                        ' selection does not start a second reconnect.
                        initialConfigLoading = True
                        ConfigLoad()
                        initialConfigLoading = False
                        KeyLayoutLoad()
                        currentChannel = 100
                        DisableComponents()
                        MoveToSerialPortLoad()
                    End If
                End Sub)

        End If
    End Sub

    ''' <summary>
    ''' The FirmUpdate dialog receives the port and the wait time; the selected HexList item is
    ''' passed on as a file name inside the firmware folder.
    ''' </summary>
    Private Sub FirmwareOpen_Click(sender As Object, e As RoutedEventArgs)
        Dim fileOpen As New FirmUpdate(currentComPort, avrdudeWait) With {
                .Owner = Me
            }

        If fileOpen.ShowDialog() = True Then
            FirmwareUpdate(fileOpen.HexList.SelectedItem)
        End If

    End Sub

    ''' <summary>
    ''' Runs on the UI thread and blocks it for avrdudeWait ms. It notes the port list, opens and
    ''' closes the device port at 1200 baud, waits, and takes the first port name that was not
    ''' present before as the port avrdude then programs.
    ''' </summary>
    Public Sub FirmwareUpdate(firmware As String)
        Dim portsBefore As String()
        Dim bootloaderComPort As String = ""

        LabelNotification.Opacity = 100
        LabelNotification.Width = 360
        ' The window stays disabled until FirmwareUpdateFinish enables it again.
        MainWindow1.IsEnabled = False

        portsBefore = SerialPort.GetPortNames()

        ' Opening and closing at 1200 baud is the usual signal for an ATmega32U4 board to restart
        ' into its bootloader, which then appears under a new port name.
        SerialPort.Close()
        SerialPort.PortName = currentComPort
        SerialPort.BaudRate = 1200
        SerialPort.DataBits = 8
        SerialPort.Parity = Parity.None
        SerialPort.StopBits = StopBits.One
        SerialPort.Handshake = Handshake.None
        SerialPort.Encoding = System.Text.Encoding.Default
        SerialPort.ReadTimeout = 10000
        SerialPort.DtrEnable = True
        SerialPort.RtsEnable = True

        SerialPort.Open()

        SerialPort.Close()

        Thread.Sleep(avrdudeWait)


        ' If no new name appears, bootloaderComPort stays empty.
        Dim portsAfterList As String() = SerialPort.GetPortNames()

        For Each port In portsAfterList
            If portsBefore.Contains(port) = False Then
                bootloaderComPort = port
                Exit For
            End If
        Next

        Dim updateStart As New ProcessStartInfo("avrdude")
        ' Runs avrdude with the local avrdude.conf, verbose output, part m32u4, the avr109
        ' programmer on the new port at 57600 baud and -D to skip the chip erase, writing the
        ' Intel hex file from the firmware folder to flash.
        For Each argument As String In {"-C", "avrdude.conf", "-v", "-pm32u4", "-cavr109", "-P" & bootloaderComPort, "-b57600", "-D", "-Uflash:w:firmware\" & firmware & ":i"}
            updateStart.ArgumentList.Add(argument)
        Next

        Try
            ' Process.Start returns without waiting for avrdude; the fixed delays that follow
            ' stand in for its completion.
            Process.Start(updateStart)
        Catch ex As System.Exception
            InfoUpdate(ex.Message)
        End Try

        MoveToFirmwareUpdateFinish()

    End Sub

    ''' <summary>
    ''' A one-shot 1 s timer, after which FirmwareUpdateFinish waits another 10 s on its thread-pool
    ''' thread.
    ''' </summary>
    Public Sub MoveToFirmwareUpdateFinish()
        Try
            LoadTimer = New System.Timers.Timer(1000)
            AddHandler LoadTimer.Elapsed, AddressOf FirmwareUpdateFinish
            LoadTimer.AutoReset = False
            LoadTimer.Enabled = True
        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' After the fixed wait, enables the window again and repeats the startup config reload and
    ''' reconnect, whatever avrdude's outcome.
    ''' </summary>
    Public Sub FirmwareUpdateFinish()

        Thread.Sleep(10000)

        Application.Current.Dispatcher.BeginInvoke(
            Sub()
                InfoUpdate("Firmware has been updated.")
                MainWindow1.IsEnabled = True
                PresetList.Opacity = 100
                PresetList.IsEnabled = True
                initialConfigLoading = True
                ConfigLoad()
                initialConfigLoading = False
                KeyLayoutLoad()
                currentChannel = 100
                DisableComponents()
                MoveToSerialPortLoad()
            End Sub)
    End Sub


    ''' <summary>
    ''' The four handlers differ only in the slot: Fwd 43, Left 44, Bwd 45, Right 46.
    ''' </summary>
    Private Sub senseFwd_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles senseFwd.SelectionChanged

        sensitivityUpdate(43, senseFwd.SelectedIndex)

    End Sub
    Private Sub senseLeft_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles senseLeft.SelectionChanged
        sensitivityUpdate(44, senseLeft.SelectedIndex)
    End Sub
    Private Sub senseBwd_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles senseBwd.SelectionChanged
        sensitivityUpdate(45, senseBwd.SelectedIndex)
    End Sub
    Private Sub senseRight_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles senseRight.SelectionChanged
        sensitivityUpdate(46, senseRight.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Sends the slot plus the channel base followed by the entry index; Fwd set to High2 on
    ''' channel A sends 1432;. It then selects the same index in the matching combo, so that a call
    ''' from PresetWrite also shows the value. That selection can raise the combo's handler once
    ''' more with the same value; the index is then unchanged, so no further event follows. Ignored
    ''' while initialLoading is set.
    ''' </summary>
    Private Sub sensitivityUpdate(index As Integer, comboBoxSelected As Integer)
        If initialLoading = False Then
            Dim portWriteMode As Integer

            Application.Current.Dispatcher.BeginInvoke(
            Sub()
                If SerialPort.IsOpen = False Then
                    InfoUpdate("No connection")
                Else
                    MainWindow1.IsEnabled = False
                    portWriteMode = currentChannel + index
                    Try
                        SerialPort.Write(portWriteMode.ToString & comboBoxSelected.ToString & ";")
                        If index = 43 Then
                            senseFwd.SelectedIndex = comboBoxSelected
                        End If
                        If index = 44 Then
                            senseLeft.SelectedIndex = comboBoxSelected
                        End If
                        If index = 45 Then
                            senseBwd.SelectedIndex = comboBoxSelected
                        End If
                        If index = 46 Then
                            senseRight.SelectedIndex = comboBoxSelected
                        End If
                    Catch ex As System.Exception
                        InfoUpdate(ex.Message)
                    End Try

                    Thread.Sleep(20)
                    MainWindow1.IsEnabled = True
                    If presetLoading = False Then
                        InfoUpdate("Sensitivity has been updated.")
                    End If
                End If
            End Sub)
        End If
    End Sub

End Class
