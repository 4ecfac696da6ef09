' Runs the main window of a configuration tool for a serial-attached key device: it finds the
' device, reads its key assignments into button labels, sends user changes, saves and replays
' presets, and starts firmware flashing. Startup fills lookup tables and reads config.dat, then
' one-shot timers move the port probe and later work onto thread-pool threads, which reach the UI
' only through the dispatcher. A successful handshake leads to a version query, a 20 ms poll that
' turns replies into labels, and an online update check. Edits and presets pass through
' UpdateKeyData, while the flags initialLoading and presetLoading decide what gets sent.
Imports System.IO
Imports System.IO.Ports
Imports System.Management
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Partial Public Class MainWindow

    ''' <summary>
    ''' Compared with the "tool" entry fetched by UpdateCheck and shown in toolVerLabel; a larger
    ''' remote number counts as a newer tool.
    ''' </summary>
    Dim toolVer As Integer = 5
    ''' <summary>
    ''' Set only by UpdateCheck when a newer tool is reported; VisitTool_Click builds its download
    ''' address from it, so it is empty until then.
    ''' </summary>
    Dim latestToolVer As String = ""

    ''' <summary>
    ''' Port name that answered the handshake in ConnectionCheck; FirmwareUpdate and the FirmUpdate
    ''' dialog reuse it.
    ''' </summary>
    Dim currentComPort As String
    ''' <summary>
    ''' One port object shared by every method and handed to the macro editor. It is declared
    ''' Object, so calls on it are bound at run time, and ConnectionCheck reconfigures it for each
    ''' probe.
    ''' </summary>
    Dim SerialPort As Object = New SerialPort
    ''' <summary>
    ''' Exact text the device must return to "ready;", and the text the first line of a preset file
    ''' must equal before PresetWrite applies it.
    ''' </summary>
    Dim targetDevice As String = "mh-beta"
    Dim deviceName As String = "OBDEZA-Beta"
    ''' <summary>
    ''' Integer parsed from the reply to "version;"; stays 0 if that parse never succeeds.
    ''' UpdateCheck compares remote firmware numbers with it.
    ''' </summary>
    Dim deviceVersion As Integer = 0

    ''' <summary>
    ''' Loading finishes when a reply addresses slot keyQty + 50, which is 54 with this value.
    ''' </summary>
    Dim keyQty As Integer = 4
    ''' <summary>
    ''' Base added to every slot number in commands: with 100, key index 0 writes its primary code
    ''' under 100, secondary under 150, tertiary under 400, and the wheel speed goes under 142.
    ''' ReloadKeys resets it to 100.
    ''' </summary>
    Dim currentChannel As Integer = 100

    ''' <summary>
    ''' Holds the unfinished tail of serial input between polls of keyLoadFromDevice.
    ''' </summary>
    Dim receivedData As String = ""
    Dim isConnected As Boolean = False
    Dim connectedDevice As String = ""

    ''' <summary>
    ''' True from InitialKeyLoad until the completion slot arrives; while set, UpdateKeyData and
    ''' WheelSpeedListUpdate send nothing, so labels and the wheel list can be filled from the
    ''' device without echoing writes back to it.
    ''' </summary>
    Dim initialLoading As Boolean = False
    ''' <summary>
    ''' Set around ConfigLoad so that selecting the saved layout in KeyboardLayoutList does not run
    ''' the handler that rewrites config.dat and reloads the keys.
    ''' </summary>
    Dim initialConfigLoading As Boolean = False
    ''' <summary>
    ''' Set while PresetWrite replays a file; suppresses the per-change "complete;" and the per-key
    ''' status messages.
    ''' </summary>
    Dim presetLoading As Boolean = False
    Dim channelChangeFlag As Boolean = False
    Dim keyboardLayout As String
    ''' <summary>
    ''' Read from the comWait entry of config.dat and appended to the read command; stays 0 when the
    ''' entry is absent.
    ''' </summary>
    Dim communicationWait As Integer
    ''' <summary>
    ''' Milliseconds FirmwareUpdate waits after the 1200 baud open before listing ports again; also
    ''' handed to the FirmUpdate dialog.
    ''' </summary>
    Dim avrdudeWait As Integer = 2000

    ''' <summary>
    ''' The comPort entry of config.dat, probed before any enumerated port.
    ''' </summary>
    Dim fixedComPort As String = ""

    ''' <summary>
    ''' These arrays are read by shared index: button i answers to the name ArrayFunction(i), and
    ''' ArrayKeyName(j) labels the code ArrayKeyCode(j).
    ''' </summary>
    Dim ArrayKeyButton() As Controls.Button
    Dim ArrayFunction() As String
    Dim ArrayKeyName() As String
    Dim ArrayKeyCode() As String

    ''' <summary>
    ''' ArrayKeyboard holds the layout names listed in KeyboardLayoutList; ArrayWheelSpeed holds the
    ''' wheel list labels, whose positions are the values sent.
    ''' </summary>
    Dim ArrayKeyboard() As String
    Dim ArrayWheelSpeed() As String

    ''' <summary>
    ''' One field reused for each delayed or periodic task; every start replaces the reference, and
    ''' keyLoadFromDevice stops whatever timer it holds when loading completes, so it must still be
    ''' the polling timer then.
    ''' </summary>
    Dim LoadTimer As System.Timers.Timer

    ''' <summary>
    ''' Reads config.dat from the current directory as "name:value" lines split at the first colon,
    ''' so a value may itself contain colons. Every line must contain a colon, or Substring gets
    ''' length -1 and throws; unknown names are ignored. A missing file makes the StreamReader
    ''' constructor throw, and comWait or avrWait values are converted to Integer implicitly, so
    ''' non-numeric ones throw.
    ''' </summary>
    Public Sub ConfigLoad()

        Dim ReadData As String
        Dim reader As New StreamReader(Directory.GetCurrentDirectory() & "\config.dat")

        Dim splitIndex As Integer
        Dim firstText, secondText As String
        secondText = ""

        Do While reader.Peek() > -1
            ReadData = reader.ReadLine()

            splitIndex = ReadData.IndexOf(":")
            firstText = ReadData.Substring(0, splitIndex)
            secondText = ReadData.Substring(splitIndex + 1)

            If firstText = "keyboard" Then
                keyboardLayout = secondText
                ' Selecting the layout raises KeyboardLayoutList_SelectionChanged; callers set
                ' initialConfigLoading first so that handler does nothing. The list must already
                ' be filled by KeyInitialize, and a name not in ArrayKeyboard gives index -1,
                ' which clears the selection.
                KeyboardLayoutList.SelectedIndex = Array.IndexOf(ArrayKeyboard, keyboardLayout)
            End If

            If firstText = "comWait" Then
                communicationWait = secondText
            End If

            If firstText = "avrWait" Then
                avrdudeWait = secondText
            End If

            If firstText = "comPort" Then
                fixedComPort = secondText
            End If

        Loop

        reader.Close()

    End Sub

    ''' <summary>
    ''' Rewrites config.dat completely (append is False) with all four entries in the name:value
    ''' form ConfigLoad parses, so a layout change also stores the other settings with their current
    ''' values.
    ''' </summary>
    Public Sub ConfigWrite()

        Dim WriteSettings As New StreamWriter(Directory.GetCurrentDirectory() & "\config.dat", False)

        WriteSettings.WriteLine("keyboard:" & keyboardLayout)
        WriteSettings.WriteLine("comWait:" & communicationWait)
        WriteSettings.WriteLine("avrWait:" & avrdudeWait)
        WriteSettings.WriteLine("comPort:" & fixedComPort)
        WriteSettings.Close()

    End Sub

    ''' <summary>
    ''' Rebuilds ArrayKeyName for the layout in keyboardLayout. Each branch sizes it to 154 entries
    ''' (0 to 153) so that index j labels ArrayKeyCode(j); entry 0 is the empty label for code 0,
    ''' meaning no assignment. The branches share most labels and differ in letters, digits and
    ''' punctuation. For a layout name matching none of the four, the array keeps its previous
    ''' contents.
    ''' </summary>
    Public Sub KeyLayoutLoad()


        If keyboardLayout = "qwerty" Then

            'qwerty
            ReDim ArrayKeyName(153)

            ArrayKeyName(0) = ""

            ' Entries 1 to 26 are letter labels in this layout's order; the codes behind them come
            ' from ArrayKeyCode and are the same under every layout.
            ArrayKeyName(1) = "a"
            ArrayKeyName(2) = "b"
            ArrayKeyName(3) = "c"
            ArrayKeyName(4) = "d"
            ArrayKeyName(5) = "e"
            ArrayKeyName(6) = "f"
            ArrayKeyName(7) = "g"
            ArrayKeyName(8) = "h"
            ArrayKeyName(9) = "i"
            ArrayKeyName(10) = "j"
            ArrayKeyName(11) = "k"
            ArrayKeyName(12) = "l"
            ArrayKeyName(13) = "m"
            ArrayKeyName(14) = "n"
            ArrayKeyName(15) = "o"
            ArrayKeyName(16) = "p"
            ArrayKeyName(17) = "q"
            ArrayKeyName(18) = "r"
            ArrayKeyName(19) = "s"
            ArrayKeyName(20) = "t"
            ArrayKeyName(21) = "u"
            ArrayKeyName(22) = "v"
            ArrayKeyName(23) = "w"
            ArrayKeyName(24) = "x"
            ArrayKeyName(25) = "y"
            ArrayKeyName(26) = "z"

            ArrayKeyName(27) = "1"
            ArrayKeyName(28) = "2"
            ArrayKeyName(29) = "3"
            ArrayKeyName(30) = "4"
            ArrayKeyName(31) = "5"
            ArrayKeyName(32) = "6"
            ArrayKeyName(33) = "7"
            ArrayKeyName(34) = "8"
            ArrayKeyName(35) = "9"
            ArrayKeyName(36) = "0"


            ArrayKeyName(37) = "ESC"
            ArrayKeyName(38) = "Space"
            ArrayKeyName(39) = "Tab"
            ArrayKeyName(40) = "L-Shift"
            ArrayKeyName(41) = "R-Shift"
            ArrayKeyName(42) = "L-Ctrl"
            ArrayKeyName(43) = "R-Ctrl"
            ArrayKeyName(44) = "L-Alt"
            ArrayKeyName(45) = "R-Alt"

            ArrayKeyName(46) = "Up"
            ArrayKeyName(47) = "Left"
            ArrayKeyName(48) = "Down"
            ArrayKeyName(49) = "Right"

            ArrayKeyName(50) = "BS"
            ArrayKeyName(51) = "DEL"
            ArrayKeyName(52) = "Enter"

            ArrayKeyName(53) = "F1"
            ArrayKeyName(54) = "F2"
            ArrayKeyName(55) = "F3"
            ArrayKeyName(56) = "F4"
            ArrayKeyName(57) = "F5"
            ArrayKeyName(58) = "F6"
            ArrayKeyName(59) = "F7"
            ArrayKeyName(60) = "F8"
            ArrayKeyName(61) = "F9"
            ArrayKeyName(62) = "F10"
            ArrayKeyName(63) = "F11"
            ArrayKeyName(64) = "F12"

            ArrayKeyName(65) = ","
            ArrayKeyName(66) = "-"
            ArrayKeyName(67) = "."
            ArrayKeyName(68) = "/"
            ' Labels such as Channel, Channel-Alt, Macro.1 to Macro.12 and Sleep are identical in
            ' all four branches, so a preset using them finds the same code under any layout.
            ArrayKeyName(69) = "Channel"

            '新規追加　9/30
            ArrayKeyName(70) = "L-Command"
            ArrayKeyName(71) = "R-Command"
            ArrayKeyName(72) = ";"
            ArrayKeyName(73) = ":"
            ArrayKeyName(74) = "L-Click"
            ArrayKeyName(75) = "M-Click"
            ArrayKeyName(76) = "R-Click"
            ArrayKeyName(77) = "WheelFwd"
            ArrayKeyName(78) = "WheelBwd"
            ArrayKeyName(79) = "CapsLock"
            ArrayKeyName(80) = "["
            ArrayKeyName(81) = "]"
            ArrayKeyName(82) = "<"
            ArrayKeyName(83) = ">"
            ArrayKeyName(84) = "+"
            ArrayKeyName(85) = "\"

            '追加 3/31
            ArrayKeyName(86) = "INS"
            ArrayKeyName(87) = "Home"
            ArrayKeyName(88) = "End"
            ArrayKeyName(89) = "PageUp"
            ArrayKeyName(90) = "PageDown"

            ArrayKeyName(91) = "="
            ArrayKeyName(92) = "NumLock"
            ArrayKeyName(93) = "Num/"
            ArrayKeyName(94) = "Num*"
            ArrayKeyName(95) = "Num-"
            ArrayKeyName(96) = "Num+"
            ArrayKeyName(97) = "NumEnter"
            ArrayKeyName(98) = "Num1"
            ArrayKeyName(99) = "Num2"
            ArrayKeyName(100) = "Num3"
            ArrayKeyName(101) = "Num4"
            ArrayKeyName(102) = "Num5"
            ArrayKeyName(103) = "Num6"
            ArrayKeyName(104) = "Num7"
            ArrayKeyName(105) = "Num8"
            ArrayKeyName(106) = "Num9"
            ArrayKeyName(107) = "Num0"
            ArrayKeyName(108) = "Num."

            ArrayKeyName(109) = "Pad1"
            ArrayKeyName(110) = "Pad2"
            ArrayKeyName(111) = "Pad3"
            ArrayKeyName(112) = "Pad4"
            ArrayKeyName(113) = "Pad5"
            ArrayKeyName(114) = "Pad6"
            ArrayKeyName(115) = "Pad7"
            ArrayKeyName(116) = "Pad8"
            ArrayKeyName(117) = "Pad9"
            ArrayKeyName(118) = "Pad10"
            ArrayKeyName(119) = "Pad11"
            ArrayKeyName(120) = "Pad12"
            ArrayKeyName(121) = "Pad13"
            ArrayKeyName(122) = "Pad14"
            ArrayKeyName(123) = "Pad15"
            ArrayKeyName(124) = "F13"
            ArrayKeyName(125) = "F14"
            ArrayKeyName(126) = "F15"
            ArrayKeyName(127) = "F16"
            ArrayKeyName(128) = "F17"
            ArrayKeyName(129) = "F18"
            ArrayKeyName(130) = "F19"
            ArrayKeyName(131) = "F20"
            ArrayKeyName(132) = "F21"
            ArrayKeyName(133) = "F22"
            ArrayKeyName(134) = "F23"
            ArrayKeyName(135) = "F24"

            '追加 8/8
            ArrayKeyName(136) = "Channel-Alt"

            '追加　9/10
            ArrayKeyName(137) = "''"
            ArrayKeyName(138) = "'"
            ArrayKeyName(139) = "｀"
            ArrayKeyName(140) = "～"

            '追加 2/26
            ArrayKeyName(141) = "Macro.1"
            ArrayKeyName(142) = "Macro.2"
            ArrayKeyName(143) = "Macro.3"
            ArrayKeyName(144) = "Macro.4"
            ArrayKeyName(145) = "Macro.5"
            ArrayKeyName(146) = "Macro.6"
            ArrayKeyName(147) = "Macro.7"
            ArrayKeyName(148) = "Macro.8"
            ArrayKeyName(149) = "Macro.9"
            ArrayKeyName(150) = "Macro.10"
            ArrayKeyName(151) = "Macro.11"
            ArrayKeyName(152) = "Macro.12"

            ArrayKeyName(153) = "Sleep"


        ElseIf keyboardLayout = "qwerty-jis" Then

            'qwerty-jis
            ReDim ArrayKeyName(153)

            ' Same positions as qwerty; only labels differ where this layout has other characters,
            ' e.g. index 73 is "+" here and ":" under qwerty.
            ArrayKeyName(0) = ""

            ArrayKeyName(1) = "a"
            ArrayKeyName(2) = "b"
            ArrayKeyName(3) = "c"
            ArrayKeyName(4) = "d"
            ArrayKeyName(5) = "e"
            ArrayKeyName(6) = "f"
            ArrayKeyName(7) = "g"
            ArrayKeyName(8) = "h"
            ArrayKeyName(9) = "i"
            ArrayKeyName(10) = "j"
            ArrayKeyName(11) = "k"
            ArrayKeyName(12) = "l"
            ArrayKeyName(13) = "m"
            ArrayKeyName(14) = "n"
            ArrayKeyName(15) = "o"
            ArrayKeyName(16) = "p"
            ArrayKeyName(17) = "q"
            ArrayKeyName(18) = "r"
            ArrayKeyName(19) = "s"
            ArrayKeyName(20) = "t"
            ArrayKeyName(21) = "u"
            ArrayKeyName(22) = "v"
            ArrayKeyName(23) = "w"
            ArrayKeyName(24) = "x"
            ArrayKeyName(25) = "y"
            ArrayKeyName(26) = "z"

            ArrayKeyName(27) = "1"
            ArrayKeyName(28) = "2"
            ArrayKeyName(29) = "3"
            ArrayKeyName(30) = "4"
            ArrayKeyName(31) = "5"
            ArrayKeyName(32) = "6"
            ArrayKeyName(33) = "7"
            ArrayKeyName(34) = "8"
            ArrayKeyName(35) = "9"
            ArrayKeyName(36) = "0"


            ArrayKeyName(37) = "ESC"
            ArrayKeyName(38) = "Space"
            ArrayKeyName(39) = "Tab"
            ArrayKeyName(40) = "L-Shift"
            ArrayKeyName(41) = "R-Shift"
            ArrayKeyName(42) = "L-Ctrl"
            ArrayKeyName(43) = "R-Ctrl"
            ArrayKeyName(44) = "L-Alt"
            ArrayKeyName(45) = "R-Alt"

            ArrayKeyName(46) = "Up"
            ArrayKeyName(47) = "Left"
            ArrayKeyName(48) = "Down"
            ArrayKeyName(49) = "Right"

            ArrayKeyName(50) = "BS"
            ArrayKeyName(51) = "DEL"
            ArrayKeyName(52) = "Enter"

            ArrayKeyName(53) = "F1"
            ArrayKeyName(54) = "F2"
            ArrayKeyName(55) = "F3"
            ArrayKeyName(56) = "F4"
            ArrayKeyName(57) = "F5"
            ArrayKeyName(58) = "F6"
            ArrayKeyName(59) = "F7"
            ArrayKeyName(60) = "F8"
            ArrayKeyName(61) = "F9"
            ArrayKeyName(62) = "F10"
            ArrayKeyName(63) = "F11"
            ArrayKeyName(64) = "F12"

            ArrayKeyName(65) = ","
            ArrayKeyName(66) = "-"
            ArrayKeyName(67) = "."
            ArrayKeyName(68) = "/"
            ArrayKeyName(69) = "Channel"

            '新規追加　9/30
            ArrayKeyName(70) = "L-Command"
            ArrayKeyName(71) = "R-Command"
            ArrayKeyName(72) = ";"
            ArrayKeyName(73) = "+"
            ArrayKeyName(74) = "L-Click"
            ArrayKeyName(75) = "M-Click"
            ArrayKeyName(76) = "R-Click"
            ArrayKeyName(77) = "WheelFwd"
            ArrayKeyName(78) = "WheelBwd"
            ArrayKeyName(79) = "CapsLock"
            ArrayKeyName(80) = "@"
            ArrayKeyName(81) = "["
            ArrayKeyName(82) = "<"
            ArrayKeyName(83) = ">"
            ArrayKeyName(84) = "~"
            ArrayKeyName(85) = "]"

            '追加 3/31
            ArrayKeyName(86) = "INS"
            ArrayKeyName(87) = "Home"
            ArrayKeyName(88) = "End"
            ArrayKeyName(89) = "PageUp"
            ArrayKeyName(90) = "PageDown"

            ArrayKeyName(91) = "^"
            ArrayKeyName(92) = "NumLock"
            ArrayKeyName(93) = "Num/"
            ArrayKeyName(94) = "Num*"
            ArrayKeyName(95) = "Num-"
            ArrayKeyName(96) = "Num+"
            ArrayKeyName(97) = "NumEnter"
            ArrayKeyName(98) = "Num1"
            ArrayKeyName(99) = "Num2"
            ArrayKeyName(100) = "Num3"
            ArrayKeyName(101) = "Num4"
            ArrayKeyName(102) = "Num5"
            ArrayKeyName(103) = "Num6"
            ArrayKeyName(104) = "Num7"
            ArrayKeyName(105) = "Num8"
            ArrayKeyName(106) = "Num9"
            ArrayKeyName(107) = "Num0"
            ArrayKeyName(108) = "Num."

            ArrayKeyName(109) = "Pad1"
            ArrayKeyName(110) = "Pad2"
            ArrayKeyName(111) = "Pad3"
            ArrayKeyName(112) = "Pad4"
            ArrayKeyName(113) = "Pad5"
            ArrayKeyName(114) = "Pad6"
            ArrayKeyName(115) = "Pad7"
            ArrayKeyName(116) = "Pad8"
            ArrayKeyName(117) = "Pad9"
            ArrayKeyName(118) = "Pad10"
            ArrayKeyName(119) = "Pad11"
            ArrayKeyName(120) = "Pad12"
            ArrayKeyName(121) = "Pad13"
            ArrayKeyName(122) = "Pad14"
            ArrayKeyName(123) = "Pad15"
            ArrayKeyName(124) = "F13"
            ArrayKeyName(125) = "F14"
            ArrayKeyName(126) = "F15"
            ArrayKeyName(127) = "F16"
            ArrayKeyName(128) = "F17"
            ArrayKeyName(129) = "F18"
            ArrayKeyName(130) = "F19"
            ArrayKeyName(131) = "F20"
            ArrayKeyName(132) = "F21"
            ArrayKeyName(133) = "F22"
            ArrayKeyName(134) = "F23"
            ArrayKeyName(135) = "F24"

            '追加 8/8
            ArrayKeyName(136) = "Channel-Alt"

            '追加　9/10
            ArrayKeyName(137) = "XXX"
            ArrayKeyName(138) = "XXXX"
            ArrayKeyName(139) = "*"
            ArrayKeyName(140) = ":"

            '追加 2/26
            ArrayKeyName(141) = "Macro.1"
            ArrayKeyName(142) = "Macro.2"
            ArrayKeyName(143) = "Macro.3"
            ArrayKeyName(144) = "Macro.4"
            ArrayKeyName(145) = "Macro.5"
            ArrayKeyName(146) = "Macro.6"
            ArrayKeyName(147) = "Macro.7"
            ArrayKeyName(148) = "Macro.8"
            ArrayKeyName(149) = "Macro.9"
            ArrayKeyName(150) = "Macro.10"
            ArrayKeyName(151) = "Macro.11"
            ArrayKeyName(152) = "Macro.12"

            ArrayKeyName(153) = "Sleep"


        ElseIf keyboardLayout = "qwertz" Then


            'qwertz
            ReDim ArrayKeyName(153)

            ArrayKeyName(0) = ""

            ArrayKeyName(1) = "a"
            ArrayKeyName(2) = "b"
            ArrayKeyName(3) = "c"
            ArrayKeyName(4) = "d"
            ArrayKeyName(5) = "e"
            ArrayKeyName(6) = "f"
            ArrayKeyName(7) = "g"
            ArrayKeyName(8) = "h"
            ArrayKeyName(9) = "i"
            ArrayKeyName(10) = "j"
            ArrayKeyName(11) = "k"
            ArrayKeyName(12) = "l"
            ArrayKeyName(13) = "m"
            ArrayKeyName(14) = "n"
            ArrayKeyName(15) = "o"
            ArrayKeyName(16) = "p"
            ArrayKeyName(17) = "q"
            ArrayKeyName(18) = "r"
            ArrayKeyName(19) = "s"
            ArrayKeyName(20) = "t"
            ArrayKeyName(21) = "u"
            ArrayKeyName(22) = "v"
            ArrayKeyName(23) = "w"
            ArrayKeyName(24) = "x"
            ' Indexes 25 and 26 carry swapped labels compared with qwerty, so the code at 25 shows
            ' "z" and the one at 26 shows "y".
            ArrayKeyName(25) = "z"
            ArrayKeyName(26) = "y"

            ArrayKeyName(27) = "1"
            ArrayKeyName(28) = "2"
            ArrayKeyName(29) = "3"
            ArrayKeyName(30) = "4"
            ArrayKeyName(31) = "5"
            ArrayKeyName(32) = "6"
            ArrayKeyName(33) = "7"
            ArrayKeyName(34) = "8"
            ArrayKeyName(35) = "9"
            ArrayKeyName(36) = "0"


            ArrayKeyName(37) = "ESC"
            ArrayKeyName(38) = "Space"
            ArrayKeyName(39) = "Tab"
            ArrayKeyName(40) = "L-Shift"
            ArrayKeyName(41) = "R-Shift"
            ArrayKeyName(42) = "L-Ctrl"
            ArrayKeyName(43) = "R-Ctrl"
            ArrayKeyName(44) = "L-Alt"
            ArrayKeyName(45) = "R-Alt"

            ArrayKeyName(46) = "Up"
            ArrayKeyName(47) = "Left"
            ArrayKeyName(48) = "Down"
            ArrayKeyName(49) = "Right"

            ArrayKeyName(50) = "BS"
            ArrayKeyName(51) = "DEL"
            ArrayKeyName(52) = "Enter"

            ArrayKeyName(53) = "F1"
            ArrayKeyName(54) = "F2"
            ArrayKeyName(55) = "F3"
            ArrayKeyName(56) = "F4"
            ArrayKeyName(57) = "F5"
            ArrayKeyName(58) = "F6"
            ArrayKeyName(59) = "F7"
            ArrayKeyName(60) = "F8"
            ArrayKeyName(61) = "F9"
            ArrayKeyName(62) = "F10"
            ArrayKeyName(63) = "F11"
            ArrayKeyName(64) = "F12"

            ArrayKeyName(65) = ","
            ArrayKeyName(66) = "ß"
            ArrayKeyName(67) = "."
            ArrayKeyName(68) = "-"
            ArrayKeyName(69) = "Channel"

            '新規追加　9/30
            ArrayKeyName(70) = "L-Command"
            ArrayKeyName(71) = "R-Command"
            ArrayKeyName(72) = "ö"
            ArrayKeyName(73) = "ä"
            ArrayKeyName(74) = "L-Click"
            ArrayKeyName(75) = "M-Click"
            ArrayKeyName(76) = "R-Click"
            ArrayKeyName(77) = "WheelFwd"
            ArrayKeyName(78) = "WheelBwd"
            ArrayKeyName(79) = "CapsLock"
            ArrayKeyName(80) = "ü"
            ArrayKeyName(81) = "+"
            ArrayKeyName(82) = ";"
            ArrayKeyName(83) = ":"
            ArrayKeyName(84) = "`"
            ArrayKeyName(85) = "#"

            '追加 3/31
            ArrayKeyName(86) = "INS"
            ArrayKeyName(87) = "Home"
            ArrayKeyName(88) = "End"
            ArrayKeyName(89) = "PageUp"
            ArrayKeyName(90) = "PageDown"

            ArrayKeyName(91) = "="
            ArrayKeyName(92) = "NumLock"
            ArrayKeyName(93) = "Num/"
            ArrayKeyName(94) = "Num*"
            ArrayKeyName(95) = "Num-"
            ArrayKeyName(96) = "Num+"
            ArrayKeyName(97) = "NumEnter"
            ArrayKeyName(98) = "Num1"
            ArrayKeyName(99) = "Num2"
            ArrayKeyName(100) = "Num3"
            ArrayKeyName(101) = "Num4"
            ArrayKeyName(102) = "Num5"
            ArrayKeyName(103) = "Num6"
            ArrayKeyName(104) = "Num7"
            ArrayKeyName(105) = "Num8"
            ArrayKeyName(106) = "Num9"
            ArrayKeyName(107) = "Num0"
            ArrayKeyName(108) = "Num."

            ArrayKeyName(109) = "Pad1"
            ArrayKeyName(110) = "Pad2"
            ArrayKeyName(111) = "Pad3"
            ArrayKeyName(112) = "Pad4"
            ArrayKeyName(113) = "Pad5"
            ArrayKeyName(114) = "Pad6"
            ArrayKeyName(115) = "Pad7"
            ArrayKeyName(116) = "Pad8"
            ArrayKeyName(117) = "Pad9"
            ArrayKeyName(118) = "Pad10"
            ArrayKeyName(119) = "Pad11"
            ArrayKeyName(120) = "Pad12"
            ArrayKeyName(121) = "Pad13"
            ArrayKeyName(122) = "Pad14"
            ArrayKeyName(123) = "Pad15"
            ArrayKeyName(124) = "F13"
            ArrayKeyName(125) = "F14"
            ArrayKeyName(126) = "F15"
            ArrayKeyName(127) = "F16"
            ArrayKeyName(128) = "F17"
            ArrayKeyName(129) = "F18"
            ArrayKeyName(130) = "F19"
            ArrayKeyName(131) = "F20"
            ArrayKeyName(132) = "F21"
            ArrayKeyName(133) = "F22"
            ArrayKeyName(134) = "F23"
            ArrayKeyName(135) = "F24"

            '追加 8/8
            ArrayKeyName(136) = "Channel-Alt"

            '追加　9/10
            ArrayKeyName(137) = "%"
            ArrayKeyName(138) = "M"
            ArrayKeyName(139) = "²"
            ArrayKeyName(140) = "XXX"

            '追加 2/26
            ArrayKeyName(141) = "Macro.1"
            ArrayKeyName(142) = "Macro.2"
            ArrayKeyName(143) = "Macro.3"
            ArrayKeyName(144) = "Macro.4"
            ArrayKeyName(145) = "Macro.5"
            ArrayKeyName(146) = "Macro.6"
            ArrayKeyName(147) = "Macro.7"
            ArrayKeyName(148) = "Macro.8"
            ArrayKeyName(149) = "Macro.9"
            ArrayKeyName(150) = "Macro.10"
            ArrayKeyName(151) = "Macro.11"
            ArrayKeyName(152) = "Macro.12"

            ArrayKeyName(153) = "Sleep"


        ElseIf keyboardLayout = "azerty" Then


            'azerty
            ReDim ArrayKeyName(153)

            ArrayKeyName(0) = ""

            ' Index 1 shows "q" and index 17 shows "a": the code sent for each index is the one
            ' qwerty uses there; only the label changes.
            ArrayKeyName(1) = "q"
            ArrayKeyName(2) = "b"
            ArrayKeyName(3) = "c"
            ArrayKeyName(4) = "d"
            ArrayKeyName(5) = "e"
            ArrayKeyName(6) = "f"
            ArrayKeyName(7) = "g"
            ArrayKeyName(8) = "h"
            ArrayKeyName(9) = "i"
            ArrayKeyName(10) = "j"
            ArrayKeyName(11) = "k"
            ArrayKeyName(12) = "l"
            ArrayKeyName(13) = ","
            ArrayKeyName(14) = "n"
            ArrayKeyName(15) = "o"
            ArrayKeyName(16) = "p"
            ArrayKeyName(17) = "a"
            ArrayKeyName(18) = "r"
            ArrayKeyName(19) = "s"
            ArrayKeyName(20) = "t"
            ArrayKeyName(21) = "u"
            ArrayKeyName(22) = "v"
            ArrayKeyName(23) = "z"
            ArrayKeyName(24) = "x"
            ArrayKeyName(25) = "y"
            ArrayKeyName(26) = "w"

            ' The digit-row entries 27 to 36 keep their codes but are labelled with symbols
            ' instead of digits.
            ArrayKeyName(27) = "&"
            ArrayKeyName(28) = "é"
            ArrayKeyName(29) = """"
            ArrayKeyName(30) = "'"
            ArrayKeyName(31) = "("
            ArrayKeyName(32) = "-"
            ArrayKeyName(33) = "è"
            ArrayKeyName(34) = "_"
            ArrayKeyName(35) = "ç"
            ArrayKeyName(36) = "à"


            ArrayKeyName(37) = "ESC"
            ArrayKeyName(38) = "Space"
            ArrayKeyName(39) = "Tab"
            ArrayKeyName(40) = "L-Shift"
            ArrayKeyName(41) = "R-Shift"
            ArrayKeyName(42) = "L-Ctrl"
            ArrayKeyName(43) = "R-Ctrl"
            ArrayKeyName(44) = "L-Alt"
            ArrayKeyName(45) = "R-Alt"

            ArrayKeyName(46) = "Up"
            ArrayKeyName(47) = "Left"
            ArrayKeyName(48) = "Down"
            ArrayKeyName(49) = "Right"

            ArrayKeyName(50) = "BS"
            ArrayKeyName(51) = "DEL"
            ArrayKeyName(52) = "Enter"

            ArrayKeyName(53) = "F1"
            ArrayKeyName(54) = "F2"
            ArrayKeyName(55) = "F3"
            ArrayKeyName(56) = "F4"
            ArrayKeyName(57) = "F5"
            ArrayKeyName(58) = "F6"
            ArrayKeyName(59) = "F7"
            ArrayKeyName(60) = "F8"
            ArrayKeyName(61) = "F9"
            ArrayKeyName(62) = "F10"
            ArrayKeyName(63) = "F11"
            ArrayKeyName(64) = "F12"

            ArrayKeyName(65) = ";"
            ArrayKeyName(66) = ")"
            ArrayKeyName(67) = ":"
            ArrayKeyName(68) = "!"
            ArrayKeyName(69) = "Channel"

            '新規追加　9/30
            ArrayKeyName(70) = "L-Command"
            ArrayKeyName(71) = "R-Command"
            ArrayKeyName(72) = "m"
            ArrayKeyName(73) = "ù"
            ArrayKeyName(74) = "L-Click"
            ArrayKeyName(75) = "M-Click"
            ArrayKeyName(76) = "R-Click"
            ArrayKeyName(77) = "WheelFwd"
            ArrayKeyName(78) = "WheelBwd"
            ArrayKeyName(79) = "CapsLock"
            ArrayKeyName(80) = "^"
            ArrayKeyName(81) = "$"
            ArrayKeyName(82) = "."
            ArrayKeyName(83) = "/"
            ArrayKeyName(84) = "+"
            ArrayKeyName(85) = "*"

            '追加 3/31
            ArrayKeyName(86) = "INS"
            ArrayKeyName(87) = "Home"
            ArrayKeyName(88) = "End"
            ArrayKeyName(89) = "PageUp"
            ArrayKeyName(90) = "PageDown"

            ArrayKeyName(91) = "´"

            ArrayKeyName(92) = "NumLock"
            ArrayKeyName(93) = "Num/"
            ArrayKeyName(94) = "Num*"
            ArrayKeyName(95) = "Num-"
            ArrayKeyName(96) = "Num+"
            ArrayKeyName(97) = "NumEnter"
            ArrayKeyName(98) = "Num1"
            ArrayKeyName(99) = "Num2"
            ArrayKeyName(100) = "Num3"
            ArrayKeyName(101) = "Num4"
            ArrayKeyName(102) = "Num5"
            ArrayKeyName(103) = "Num6"
            ArrayKeyName(104) = "Num7"
            ArrayKeyName(105) = "Num8"
            ArrayKeyName(106) = "Num9"
            ArrayKeyName(107) = "Num0"
            ArrayKeyName(108) = "Num."

            ArrayKeyName(109) = "Pad1"
            ArrayKeyName(110) = "Pad2"
            ArrayKeyName(111) = "Pad3"
            ArrayKeyName(112) = "Pad4"
            ArrayKeyName(113) = "Pad5"
            ArrayKeyName(114) = "Pad6"
            ArrayKeyName(115) = "Pad7"
            ArrayKeyName(116) = "Pad8"
            ArrayKeyName(117) = "Pad9"
            ArrayKeyName(118) = "Pad10"
            ArrayKeyName(119) = "Pad11"
            ArrayKeyName(120) = "Pad12"
            ArrayKeyName(121) = "Pad13"
            ArrayKeyName(122) = "Pad14"
            ArrayKeyName(123) = "Pad15"
            ArrayKeyName(124) = "F13"
            ArrayKeyName(125) = "F14"
            ArrayKeyName(126) = "F15"
            ArrayKeyName(127) = "F16"
            ArrayKeyName(128) = "F17"
            ArrayKeyName(129) = "F18"
            ArrayKeyName(130) = "F19"
            ArrayKeyName(131) = "F20"
            ArrayKeyName(132) = "F21"
            ArrayKeyName(133) = "F22"
            ArrayKeyName(134) = "F23"
            ArrayKeyName(135) = "F24"

            '追加 8/8
            ArrayKeyName(136) = "Channel-Alt"

            '追加　9/10
            ArrayKeyName(137) = "Ä"
            ArrayKeyName(138) = "Ö"
            ArrayKeyName(139) = "^"
            ArrayKeyName(140) = "°"

            '追加 2/26
            ArrayKeyName(141) = "Macro.1"
            ArrayKeyName(142) = "Macro.2"
            ArrayKeyName(143) = "Macro.3"
            ArrayKeyName(144) = "Macro.4"
            ArrayKeyName(145) = "Macro.5"
            ArrayKeyName(146) = "Macro.6"
            ArrayKeyName(147) = "Macro.7"
            ArrayKeyName(148) = "Macro.8"
            ArrayKeyName(149) = "Macro.9"
            ArrayKeyName(150) = "Macro.10"
            ArrayKeyName(151) = "Macro.11"
            ArrayKeyName(152) = "Macro.12"

            ArrayKeyName(153) = "Sleep"
        End If


    End Sub

    ''' <summary>
    ''' Fills the lookup tables, then starts up in a fixed order: PresetLoad and KeyInitialize fill
    ''' the lists, ConfigLoad selects the stored layout under the initialConfigLoading guard,
    ''' KeyLayoutLoad builds names for it, and DisableComponents locks the UI until the deferred
    ''' probe and key load unlock it.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        ' KeyboardLayoutList's index equals the position here, and these strings are the names
        ' ConfigLoad and KeyLayoutLoad compare against.
        ReDim ArrayKeyboard(3)

        ArrayKeyboard(0) = "qwerty"
        ArrayKeyboard(1) = "qwerty-jis"
        ArrayKeyboard(2) = "azerty"
        ArrayKeyboard(3) = "qwertz"

        ' The five buttons map to slots 0 to 4; their names minus the first three characters give
        ' the labels "1" to "5", which equal the ArrayFunction entries.
        ReDim ArrayKeyButton(4)

        ArrayKeyButton(0) = Key1
        ArrayKeyButton(1) = Key2
        ArrayKeyButton(2) = Key3
        ArrayKeyButton(3) = Key4
        ArrayKeyButton(4) = Key5

        ' Maps a key name taken from a button label to its slot: Array.IndexOf(ArrayFunction, "3")
        ' is 2.
        ReDim ArrayFunction(4)

        ArrayFunction(0) = "1"
        ArrayFunction(1) = "2"
        ArrayFunction(2) = "3"
        ArrayFunction(3) = "4"
        ArrayFunction(4) = "5"

        ' Labels "1" to "24"; the device receives the zero-based index, so choosing "1" sends 0.
        ReDim ArrayWheelSpeed(23)

        ArrayWheelSpeed(0) = "1"
        ArrayWheelSpeed(1) = "2"
        ArrayWheelSpeed(2) = "3"
        ArrayWheelSpeed(3) = "4"
        ArrayWheelSpeed(4) = "5"
        ArrayWheelSpeed(5) = "6"
        ArrayWheelSpeed(6) = "7"
        ArrayWheelSpeed(7) = "8"
        ArrayWheelSpeed(8) = "9"
        ArrayWheelSpeed(9) = "10"
        ArrayWheelSpeed(10) = "11"
        ArrayWheelSpeed(11) = "12"
        ArrayWheelSpeed(12) = "13"
        ArrayWheelSpeed(13) = "14"
        ArrayWheelSpeed(14) = "15"
        ArrayWheelSpeed(15) = "16"
        ArrayWheelSpeed(16) = "17"
        ArrayWheelSpeed(17) = "18"
        ArrayWheelSpeed(18) = "19"
        ArrayWheelSpeed(19) = "20"
        ArrayWheelSpeed(20) = "21"
        ArrayWheelSpeed(21) = "22"
        ArrayWheelSpeed(22) = "23"
        ArrayWheelSpeed(23) = "24"

        ' 155 entries, one more than ArrayKeyName. The numbers are stored as strings through
        ' implicit conversion, which is why KeySubstitution searches with keyCode.ToString.
        ReDim ArrayKeyCode(154)

        ' Code 0 sits at the empty label: clearing a key sends 0, and KeySubstitution treats 0 as
        ' no assignment.
        ArrayKeyCode(0) = 0

        ArrayKeyCode(1) = 97
        ArrayKeyCode(2) = 98
        ArrayKeyCode(3) = 99
        ArrayKeyCode(4) = 100
        ArrayKeyCode(5) = 101
        ArrayKeyCode(6) = 102
        ArrayKeyCode(7) = 103
        ArrayKeyCode(8) = 104
        ArrayKeyCode(9) = 105
        ArrayKeyCode(10) = 106
        ArrayKeyCode(11) = 107
        ArrayKeyCode(12) = 108
        ArrayKeyCode(13) = 109
        ArrayKeyCode(14) = 110
        ArrayKeyCode(15) = 111
        ArrayKeyCode(16) = 112
        ArrayKeyCode(17) = 113
        ArrayKeyCode(18) = 114
        ArrayKeyCode(19) = 115
        ArrayKeyCode(20) = 116
        ArrayKeyCode(21) = 117
        ArrayKeyCode(22) = 118
        ArrayKeyCode(23) = 119
        ArrayKeyCode(24) = 120
        ArrayKeyCode(25) = 121
        ArrayKeyCode(26) = 122

        ArrayKeyCode(27) = 49
        ArrayKeyCode(28) = 50
        ArrayKeyCode(29) = 51
        ArrayKeyCode(30) = 52
        ArrayKeyCode(31) = 53
        ArrayKeyCode(32) = 54
        ArrayKeyCode(33) = 55
        ArrayKeyCode(34) = 56
        ArrayKeyCode(35) = 57
        ArrayKeyCode(36) = 48

        ArrayKeyCode(37) = 177
        ArrayKeyCode(38) = 32
        ArrayKeyCode(39) = 179
        ArrayKeyCode(40) = 129
        ArrayKeyCode(41) = 133
        ArrayKeyCode(42) = 128
        ArrayKeyCode(43) = 132
        ArrayKeyCode(44) = 130
        ArrayKeyCode(45) = 134

        ArrayKeyCode(46) = 218
        ArrayKeyCode(47) = 216
        ArrayKeyCode(48) = 217
        ArrayKeyCode(49) = 215

        ArrayKeyCode(50) = 178
        ArrayKeyCode(51) = 212
        ArrayKeyCode(52) = 176

        ArrayKeyCode(53) = 194
        ArrayKeyCode(54) = 195
        ArrayKeyCode(55) = 196
        ArrayKeyCode(56) = 197
        ArrayKeyCode(57) = 198
        ArrayKeyCode(58) = 199
        ArrayKeyCode(59) = 200
        ArrayKeyCode(60) = 201
        ArrayKeyCode(61) = 202
        ArrayKeyCode(62) = 203
        ArrayKeyCode(63) = 204
        ArrayKeyCode(64) = 205

        ArrayKeyCode(65) = 44
        ArrayKeyCode(66) = 45
        ArrayKeyCode(67) = 46
        ArrayKeyCode(68) = 47
        ArrayKeyCode(69) = 230

        '新規追加　9/30
        ArrayKeyCode(70) = 131
        ArrayKeyCode(71) = 135
        ArrayKeyCode(72) = 59
        ArrayKeyCode(73) = 58
        ArrayKeyCode(74) = 231
        ArrayKeyCode(75) = 232
        ArrayKeyCode(76) = 233
        ArrayKeyCode(77) = 234
        ArrayKeyCode(78) = 235
        ArrayKeyCode(79) = 193
        ArrayKeyCode(80) = 91
        ArrayKeyCode(81) = 93
        ArrayKeyCode(82) = 60
        ArrayKeyCode(83) = 62
        ArrayKeyCode(84) = 43
        ArrayKeyCode(85) = 92

        '追加 3/31
        ArrayKeyCode(86) = 209
        ArrayKeyCode(87) = 210
        ArrayKeyCode(88) = 213
        ArrayKeyCode(89) = 211
        ArrayKeyCode(90) = 214

        ArrayKeyCode(91) = 61

        ArrayKeyCode(92) = 15
        ArrayKeyCode(93) = 16
        ArrayKeyCode(94) = 17
        ArrayKeyCode(95) = 18
        ArrayKeyCode(96) = 19
        ArrayKeyCode(97) = 20
        ArrayKeyCode(98) = 21
        ArrayKeyCode(99) = 22
        ArrayKeyCode(100) = 23
        ArrayKeyCode(101) = 24
        ArrayKeyCode(102) = 25
        ArrayKeyCode(103) = 26
        ArrayKeyCode(104) = 27
        ArrayKeyCode(105) = 28
        ArrayKeyCode(106) = 29
        ArrayKeyCode(107) = 30
        ArrayKeyCode(108) = 31

        ArrayKeyCode(109) = 1
        ArrayKeyCode(110) = 2
        ArrayKeyCode(111) = 3
        ArrayKeyCode(112) = 4
        ArrayKeyCode(113) = 5
        ArrayKeyCode(114) = 6
        ArrayKeyCode(115) = 7
        ArrayKeyCode(116) = 8
        ArrayKeyCode(117) = 9
        ArrayKeyCode(118) = 10
        ArrayKeyCode(119) = 11
        ArrayKeyCode(120) = 12
        ArrayKeyCode(121) = 13
        ArrayKeyCode(122) = 14
        ArrayKeyCode(123) = 238
        ArrayKeyCode(124) = 240
        ArrayKeyCode(125) = 241
        ArrayKeyCode(126) = 242
        ArrayKeyCode(127) = 243
        ArrayKeyCode(128) = 244
        ArrayKeyCode(129) = 245
        ArrayKeyCode(130) = 246
        ArrayKeyCode(131) = 247
        ArrayKeyCode(132) = 248
        ArrayKeyCode(133) = 249
        ArrayKeyCode(134) = 250
        ArrayKeyCode(135) = 251

        '追加 8/8
        ArrayKeyCode(136) = 236

        '追加　9/10
        ArrayKeyCode(137) = 34
        ArrayKeyCode(138) = 39
        ArrayKeyCode(139) = 96
        ArrayKeyCode(140) = 126

        '追加 2/26
        ArrayKeyCode(141) = 219
        ArrayKeyCode(142) = 220
        ArrayKeyCode(143) = 221
        ArrayKeyCode(144) = 222
        ArrayKeyCode(145) = 223
        ArrayKeyCode(146) = 224
        ArrayKeyCode(147) = 225
        ArrayKeyCode(148) = 226
        ArrayKeyCode(149) = 227
        ArrayKeyCode(150) = 228
        ArrayKeyCode(151) = 252
        ArrayKeyCode(152) = 253

        ArrayKeyCode(153) = 229
        ArrayKeyCode(154) = 237

        'Preload Process
        Call PresetLoad()
        Call KeyInitialize()

        ' PresetList is enabled here, but DisableComponents below disables it again until a device
        ' load finishes.
        PresetList.Opacity = 100
        PresetList.IsEnabled = True

        ' ConfigLoad needs the list items added by KeyInitialize, and KeyLayoutLoad needs the
        ' keyboardLayout value ConfigLoad sets.
        initialConfigLoading = True
        Call ConfigLoad()
        initialConfigLoading = False
        Call KeyLayoutLoad()

        DisableComponents()

        ' The probe runs 1 s later on a timer thread, so Loaded returns and the window can appear
        ' before serial I/O blocks.
        Call MoveToSerialPortLoad()


    End Sub



    ''' <summary>
    ''' Sets each button's text to its name without the first three characters, e.g. Key1 becomes
    ''' "1", and fills both lists. These plain labels lack " :_ ", which Button_Click and
    ''' DuplicationCheck split on; the buttons stay disabled until the device load rewrites them as
    ''' "1 :_ ...".
    ''' </summary>
    Public Sub KeyInitialize()

        Dim keyName As String

        'Set Key Button Name
        For Each funcButton In ArrayKeyButton
            keyName = funcButton.Name
            funcButton.Content = keyName.Substring(3)
        Next

        ' Each call appends items, so the lists are filled once; KeyInitialize is called only from
        ' MainWindow_Loaded.
        For Each KeyboardName In ArrayKeyboard
            KeyboardLayoutList.Items.Add(KeyboardName)
        Next

        'Set WheelSpeedList
        For Each WheelSpeedNum In ArrayWheelSpeed
            WheelSpeedList.Items.Add(WheelSpeedNum)
        Next

        toolVerLabel.Content = "Tool : Ver " & toolVer


    End Sub

    ''' <summary>
    ''' Lists the .mhp files in the current directory by file name only; PresetWrite and the
    ''' overwrite button rebuild paths from these names in the same directory. Called again after
    ''' each save so new files appear.
    ''' </summary>
    Public Sub PresetLoad()

        Dim files As String() = IO.Directory.GetFiles(IO.Directory.GetCurrentDirectory(), "*.mhp")

        PresetList.Items.Clear()

        For Each strName As String In files
            PresetList.Items.Add(System.IO.Path.GetFileName(strName))
        Next

    End Sub

    ''' <summary>
    ''' Defers SerialPortLoad by 1 s on a one-shot System.Timers.Timer, whose Elapsed runs on a
    ''' thread-pool thread; everything SerialPortLoad calls therefore reaches the UI only through
    ''' the dispatcher.
    ''' </summary>
    Public Sub MoveToSerialPortLoad()

        Try

            LoadTimer = New System.Timers.Timer(1000)
            AddHandler LoadTimer.Elapsed, Sub() SerialPortLoad()
            LoadTimer.AutoReset = False
            LoadTimer.Enabled = True

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Unlocks the controls and hides the notification by zeroing its opacity and width;
    ''' DisableComponents is the mirror. Both touch controls, so they must run on the UI thread,
    ''' which is why timer-thread callers reach them through dispatcher lambdas.
    ''' </summary>
    Public Sub EnableComponents()

        For count = 0 To ArrayKeyButton.Length - 1 Step 1
            ArrayKeyButton(count).IsEnabled = True
        Next

        KeyboardLayoutList.IsEnabled = True
        PresetList.IsEnabled = True
        PresetSaveButton.IsEnabled = True
        WheelSpeedList.IsEnabled = True
        LabelNotification.Opacity = 0
        LabelNotification.Width = 0

        FirmwareOpen.IsEnabled = True
        AllClear.IsEnabled = True
        PresetSaveOverWriteButton.IsEnabled = True
        OpenMacroEditor.IsEnabled = True
        VisitHowToUse.IsEnabled = True

    End Sub

    Public Sub DisableComponents()

        ' The notification is shown by restoring width 360 and opacity; EnableComponents collapses
        ' it to 0.
        LabelNotification.Opacity = 100
        LabelNotification.Width = 360

        For count = 0 To ArrayKeyButton.Length - 1 Step 1
            ArrayKeyButton(count).IsEnabled = False
        Next

        KeyboardLayoutList.IsEnabled = False
        PresetList.IsEnabled = False
        PresetSaveButton.IsEnabled = False
        WheelSpeedList.IsEnabled = False

        FirmwareOpen.IsEnabled = False
        AllClear.IsEnabled = False
        PresetSaveOverWriteButton.IsEnabled = False
        OpenMacroEditor.IsEnabled = False
        VisitHowToUse.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Probes candidates in order until one answers the handshake: the configured port first, then
    ''' each enumerated entity whose caption contains one of three texts, tested per entity in the
    ''' order written. ConnectionCheck sets isConnected on success, which makes every later test
    ''' false. Failure is reported only when no probe matched.
    ''' </summary>
    Public Sub SerialPortLoad()

        ' WMI query listing Plug and Play entities of one device setup class, selected by its
        ' class GUID.
        Dim mos As New ManagementObjectSearcher("SELECT * FROM Win32_PnPEntity WHERE ClassGuid='{4d36e978-e325-11ce-bfc1-08002be10318}'")
        Dim comPort As String

        isConnected = False
        connectedDevice = ""
        Call InfoUpdate("Detecting device...")
        ' The comPort of config.dat is probed first. Empty, it is skipped.
        Call ConnectionCheck(fixedComPort)

        'Detect OBDEZA-Beta
        For Each MohItem As ManagementObject In mos.Get

            If isConnected = False And MohItem("Caption").IndexOf("OBDEZA-") <> -1 Then

                ' Captions are expected to end in "(COMn)": for "Device (COM7)" the text after
                ' "(COM" is "7)", dropping the last character gives "7", and the probe uses
                ' "COM7".
                comPort = MohItem("Caption").Substring(MohItem("Caption").IndexOf("(COM") + 4)
                Call InfoUpdate("COM" & comPort.Substring(0, comPort.Length - 1))
                Call ConnectionCheck("COM" & comPort.Substring(0, comPort.Length - 1))

            End If

            If isConnected = False And MohItem("Caption").IndexOf("Leonardo") <> -1 Then

                comPort = MohItem("Caption").Substring(MohItem("Caption").IndexOf("(COM") + 4)
                Call InfoUpdate("COM" & comPort.Substring(0, comPort.Length - 1))
                Call ConnectionCheck("COM" & comPort.Substring(0, comPort.Length - 1))

            End If

            If isConnected = False And MohItem("Caption").IndexOf("USB") <> -1 Then

                comPort = MohItem("Caption").Substring(MohItem("Caption").IndexOf("(COM") + 4)
                Call InfoUpdate("COM" & comPort.Substring(0, comPort.Length - 1))
                Call ConnectionCheck("COM" & comPort.Substring(0, comPort.Length - 1))

            End If

        Next

        ' connectedDevice is cleared at the start, so it is empty here exactly when no probe
        ' matched.
        If connectedDevice = "" Then
            MsgBox("Load failed.")
        End If

    End Sub

    ''' <summary>
    ''' Opens the given port at 9600 baud, 8 data bits, no parity and one stop bit, sends "ready;",
    ''' waits 1 s and reads everything buffered. Only an exact match with targetDevice counts: the
    ''' port then stays open and the version check, key load and update check run in that order on
    ''' the calling thread. A wrong reply closes the port; open and write failures are only
    ''' reported.
    ''' </summary>
    Public Sub ConnectionCheck(comPort)

        If comPort <> ""
            ' PortName cannot be changed while the port is open, so any earlier connection is
            ' closed first; the 100 ms pause gives the previous handle time to release.
            SerialPort.Close()
            System.Threading.Thread.Sleep(100)

            SerialPort.PortName = comPort
            SerialPort.BaudRate = 9600
            SerialPort.DataBits = 8
            SerialPort.Parity = Parity.None
            SerialPort.StopBits = StopBits.One
            SerialPort.Handshake = Handshake.None

            SerialPort.Encoding = Encoding.Default
            SerialPort.WriteTimeout = 5000
            SerialPort.ReadTimeout = 10000
            SerialPort.DtrEnable = True
            SerialPort.RtsEnable = True

            Try
                SerialPort.Open()

                Try
                    SerialPort.Write("ready;")
                    ' ReadExisting below does not wait for data, so only what arrived within this
                    ' fixed second is compared; a slower reply leaves the port rejected.
                    System.Threading.Thread.Sleep(1000)

                    Try

                        Dim checkDevice As String

                        checkDevice = SerialPort.ReadExisting()

                        ' Exact comparison: a trailing newline or a partial reply fails it.
                        If checkDevice = targetDevice Then
                            currentComPort = comPort
                            isConnected = True
                            connectedDevice = checkDevice
                            Call InfoUpdate(deviceName & " is detected.")

                            ' Must finish before UpdateCheck, which compares remote firmware
                            ' numbers with deviceVersion.
                            Call CheckVersion()

                            Call InfoUpdate("Loading key setting.")

                            Call InitialKeyLoad()

                            Call UpdateCheck()

                        Else
                            SerialPort.Close()

                        End If
                    Catch errortimeOut As TimeoutException
                        Call InfoUpdate("Error: Serial Port read timed out.")

                    End Try

                Catch ex As Exception
                    Call InfoUpdate(ex.Message)

                End Try

            Catch ex As Exception
                Call InfoUpdate("No response from COM port.")

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Sends "read", the channel, communicationWait and ";": channel 100 with wait 20 gives
    ''' "read10020;". It then starts a 20 ms auto-reset timer that runs keyLoadFromDevice until the
    ''' completion slot stops it; initialLoading stays set until then.
    ''' </summary>
    Public Sub InitialKeyLoad()

        initialLoading = True

        Try
            SerialPort.Write("read" & currentChannel.ToString() & communicationWait.ToString & ";")
            LoadTimer = New System.Timers.Timer(20)
            AddHandler LoadTimer.Elapsed, AddressOf keyLoadFromDevice
            LoadTimer.AutoReset = True
            LoadTimer.Enabled = True

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Sends "version;", waits 100 ms and parses all buffered text as an integer. Only
    ''' TimeoutException is caught inside, so a non-numeric reply raises FormatException, reaches
    ''' the outer handler as a message, and leaves deviceVersion unchanged. The local receivedData
    ''' hides the field, so the polling buffer is untouched. The firmware label is updated either
    ''' way.
    ''' </summary>
    Public Sub CheckVersion()

        Try
            SerialPort.Write("version;")
            System.Threading.Thread.Sleep(100)

            Try

                Dim receivedData As String
                receivedData = SerialPort.ReadExisting()
                deviceVersion = Int32.Parse(receivedData)
                Call InfoUpdate(deviceName & " version is " & deviceVersion & ".")

            Catch errortimeOut As TimeoutException
                Call InfoUpdate("Error: Serial Port read timed out.")

            End Try

        Catch ex As Exception
            Call InfoUpdate(ex.Message)

        End Try

        ' Posted to the dispatcher because CheckVersion runs on the probe's timer thread.
        Application.Current.Dispatcher.BeginInvoke(Sub() firmwareVerLabel.Content = "Firmware : Ver " & deviceVersion, DispatcherPriority.Normal)

    End Sub


    '受け取った通信内容に応じて、キーボードの入力更新を行う
    Public Sub keyLoadFromDevice(ByVal source As Object, ByVal e As ElapsedEventArgs)

        'データ受信
        receivedData &= ReceiveSerialData()

        '受信データを1行ごとに読込
        Dim receivedLines() As String = Split(receivedData, vbCrLf)
        ' For a buffer "10097", CRLF, "1500", CRLF, "40", the loop below handles the first two
        ' pieces and "40" is carried over.
        receivedData = receivedLines(receivedLines.Length - 1)

        ' This runs every 20 ms on a thread-pool thread. Replies are split on CRLF, and empty
        ' pieces are skipped. The piece after the last CRLF, a line not yet fully received, is kept
        ' in receivedData and completed by the next poll.
        For count = 0 To receivedLines.Length - 2 Step 1

            ' Declared inside the loop, so each queued lambda captures its own line rather than
            ' the last one read.
            Dim receivedLine As String = receivedLines(count)

            If receivedLine <> "" Then

                'キーボードを更新する
                Application.Current.Dispatcher.BeginInvoke(
                     Sub()

                         ' Each line is a three-digit slot number followed by a code. Characters 1
                         ' and 2 give the slot within its group, and the first three digits pick
                         ' the group: below 300 with slot 0 to 41 is a primary code, slot 50 to 91
                         ' a secondary one, above 300 with slot 0 to 41 a tertiary one. For
                         ' "10097" the slot is 0, the group 100, and code 97 goes to button 0.
                         If (Int32.Parse(receivedLine.Substring(1, 2)) >= 0 And Int32.Parse(receivedLine.Substring(1, 2)) < 42 And Int32.Parse(receivedLine.Substring(0, 3)) < 300) Then
                             ' KeySubstitution runs only if the code occurs in ArrayKeyCode; the
                             ' search stops at ArrayKeyName's last index, 153.
                             For count2 = 0 To ArrayKeyName.Length - 1 Step 1
                                 If (ArrayKeyCode(count2) = Int32.Parse(receivedLine.Substring(3))) Then
                                     Call KeySubstitution(Int32.Parse(receivedLine.Substring(1, 2)), Int32.Parse(receivedLine.Substring(3)))
                                 End If
                             Next
                         End If
                         ' Slot 42 carries the wheel speed index, and 255 is shown as the first
                         ' entry. Setting SelectedIndex raises SelectionChanged, whose handler
                         ' sends nothing while initialLoading is set.
                         If (Int32.Parse(receivedLine.Substring(1, 2)) = 42) Then
                             Call InfoUpdate("here")
                             Dim selected As Integer = Int32.Parse(receivedLine.Substring(3))
                             If selected = 255 Then
                                 selected = 0
                             End If
                             WheelSpeedList.SelectedIndex = selected
                         End If

                         ' Secondary codes: "1500" has slot 50 and group 150, so
                         ' KeySubstitution(50, 0) targets button 0 and, with code 0, leaves the
                         ' label as it is.
                         If (Int32.Parse(receivedLine.Substring(1, 2)) >= 50 And Int32.Parse(receivedLine.Substring(1, 2)) < 92 And Int32.Parse(receivedLine.Substring(0, 3)) < 300) Then
                             For count2 = 0 To ArrayKeyName.Length - 1 Step 1
                                 If (ArrayKeyCode(count2) = Int32.Parse(receivedLine.Substring(3))) Then
                                     Call KeySubstitution(Int32.Parse(receivedLine.Substring(1, 2)), Int32.Parse(receivedLine.Substring(3)))
                                 End If
                             Next
                         End If

                         ' Tertiary codes: "400128" has slot 00 and group 400, so KeySubstitution
                         ' receives index 300 and code 128.
                         If (Int32.Parse(receivedLine.Substring(1, 2)) >= 0 And Int32.Parse(receivedLine.Substring(1, 2)) < 42 And Int32.Parse(receivedLine.Substring(0, 3)) > 300) Then
                             For count2 = 0 To ArrayKeyName.Length - 1 Step 1
                                 If (ArrayKeyCode(count2) = Int32.Parse(receivedLine.Substring(3))) Then
                                     Call KeySubstitution(Int32.Parse(receivedLine.Substring(1, 2)) + 300, Int32.Parse(receivedLine.Substring(3)))
                                 End If
                             Next
                         End If

                         ' Slot keyQty + 50, 54 here, ends the dump: polling stops, initialLoading
                         ' is cleared so later edits are sent, and the controls unlock. Slot 54
                         ' also lies in the secondary range, so that line has already passed
                         ' through the secondary branch above.
                         If (Int32.Parse(receivedLine.Substring(1, 2)) = keyQty + 50) Then
                             LoadTimer.Enabled = False
                             Call InfoUpdate("Key setting has been loaded.")

                             initialLoading = False
                             channelChangeFlag = False
                             EnableComponents()
                         End If


                     End Sub, DispatcherPriority.Normal)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Rewrites a button label from a slot index and a code. Index 0 to 49 sets the primary at 14px
    ''' as "1 :_ a"; code 0 on a key index below ArrayFunction.Length leaves "1 :_ ". Index 50 to
    ''' 299 prefixes a secondary: "1 :_ a" becomes "1 :_ L-Ctrl + a". Index 300 and up inserts a
    ''' tertiary after the secondary at 9px: "1 :_ L-Ctrl + L-Shift + a". Calls must come primary,
    ''' secondary, tertiary, because each step reads the label the previous one left.
    ''' </summary>
    Public Sub KeySubstitution(index As Integer, keyCode As Integer)

        Dim FontConverter As New FontSizeConverter             '文字サイズコンバーター
        If index < 50 Then
            ArrayKeyButton(index).FontSize = FontConverter.ConvertFromString("14px")
            If keyCode > 0 Then
                Dim keyAlphabet As String = ArrayKeyButton(index).Name.Substring(3)
                ' The code is searched as a string because ArrayKeyCode holds strings; it must
                ' occur there, which keyLoadFromDevice checks before calling and UpdateKeyData
                ' ensures by taking codes from the array.
                Dim keySpecialChar As String = ArrayKeyName(Array.IndexOf(ArrayKeyCode, keyCode.ToString))
                ArrayKeyButton(index).Content = keyAlphabet & " :_ " & keySpecialChar
            ElseIf index < ArrayFunction.Length Then
                Dim keyAlphabet As String = ArrayKeyButton(index).Name.Substring(3)
                ArrayKeyButton(index).Content = keyAlphabet & " :_ "
            End If
        ElseIf index >= 50 And index < 300 Then
            If keyCode > 0 Then
                Dim keyAlphabet As String = ArrayKeyButton(index - 50).Name.Substring(3)
                ' Everything after " :_ " is the current label text, which becomes the tail after
                ' the new secondary.
                Dim keySpecial2Char As String = ArrayKeyButton(index - 50).Content.Substring(ArrayKeyButton(index - 50).Content.IndexOf(" :_ ") + 4)
                Dim keySpecialChar As String = ArrayKeyName(Array.IndexOf(ArrayKeyCode, keyCode.ToString))

                ArrayKeyButton(index - 50).Content = keyAlphabet & " :_ " & keySpecialChar & " + " & keySpecial2Char
            End If

        End If

        If index >= 300 Then
            If keyCode > 0 Then
                ArrayKeyButton(index - 300).FontSize = FontConverter.ConvertFromString("9px")

                Dim keyAlphabet As String = ArrayKeyButton(index - 300).Name.Substring(3)
                Dim keySpecial2Char As String = ArrayKeyButton(index - 300).Content.Substring(ArrayKeyButton(index - 300).Content.IndexOf(" :_ ") + 4)
                Dim keySpecialChar As String = ArrayKeyName(Array.IndexOf(ArrayKeyCode, keyCode.ToString))
                ' Without " + " in the label, that is with no secondary yet, the tertiary is not
                ' inserted and only the font size changes.
                If keySpecial2Char.IndexOf(" + ") <> -1 Then
                    keySpecial2Char = keySpecial2Char.Substring(0, keySpecial2Char.IndexOf(" + ")) + " + " + keySpecialChar + " + " + keySpecial2Char.Substring(keySpecial2Char.IndexOf(" + ") + 3)
                End If
                ArrayKeyButton(index - 300).Content = keyAlphabet & " :_ " & keySpecial2Char
            End If
        End If

    End Sub


    ''' <summary>
    ''' Returns whatever is buffered without waiting, so an empty buffer gives "". The texts
    ''' "nothing" and the timeout message are returned in place of data and enter the caller's
    ''' buffer like device output. Other exceptions, such as those from a closed port, propagate to
    ''' the timer handler.
    ''' </summary>
    Public Function ReceiveSerialData() As String

        Dim Message As String
        Dim message1 As String

        Try
            Message = SerialPort.ReadExisting()

            If Message Is Nothing Then
                message1 = "nothing"
            Else
                message1 = Message
            End If
        Catch errortimeOut As TimeoutException
            message1 = "Error: Serial Port read timed out."
        End Try

        Return message1

    End Function

    ''' <summary>
    ''' Callable from any thread: the time is taken at the call and the UI change is posted to the
    ''' dispatcher. New entries go above older ones, so InfoBox reads newest first.
    ''' </summary>
    Public Sub InfoUpdate(text As String)

        Dim currentTime As Date = Date.Now
        Application.Current.Dispatcher.BeginInvoke(Sub() InfoBox.Text = text & " (" & currentTime.ToString("HH:mm:ss") & ")" & vbCrLf & InfoBox.Text, DispatcherPriority.Normal)

    End Sub

    ''' <summary>
    ''' Releases the port when the window closes, so the device is free for the next launch or other
    ''' programs.
    ''' </summary>
    Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        SerialPort.Close()
    End Sub

    ''' <summary>
    ''' Resets currentChannel to its base and repeats the probe and full key load as at startup;
    ''' after a layout change this rebuilds every label from the device using the new names.
    ''' </summary>
    Public Sub ReloadKeys()

        Call InfoUpdate("Detecting device...")

        currentChannel = 100
        DisableComponents()
        MoveToSerialPortLoad()

    End Sub


    ''' <summary>
    ''' Asks for a name and saves the current labels as name.mhp; an empty entry or Cancel, which
    ''' returns "", saves nothing. An existing file of that name is replaced.
    ''' </summary>
    Private Sub PresetSaveButton_Click(sender As Object, e As RoutedEventArgs) Handles PresetSaveButton.Click

        Dim textData As String

        textData = InputBox("Please enter the preset name." & vbCrLf & "(Note the data will be overwritten.)", "Save Key Preset", "", 200, 100)

        'Save Key Setting to PC
        If textData <> "" Then
            Call PresetSaveToPC(textData)
        End If

    End Sub

    Private Sub PresetSaveOverWriteButton_Click(sender As Object, e As RoutedEventArgs) Handles PresetSaveOverWriteButton.Click

        Dim targetFile As String
        Dim textData As String

        ' With nothing selected SelectedItem is Nothing, which VB treats as equal to "" in this
        ' string comparison.
        targetFile = PresetList.SelectedItem

        If targetFile = "" Then
            Call InfoUpdate("Select preset file.")
        Else

            textData = targetFile

            ' Drops the four characters of ".mhp" so PresetSaveToPC can add them back: "Game.mhp"
            ' becomes "Game".
            textData = textData.Substring(0, textData.Length - 4)

            'Save Key Setting to PC
            Call PresetSaveToPC(textData)

        End If

    End Sub


    ''' <summary>
    ''' Preset layout: the connected device's identifier, one line per button in label form such as
    ''' "1 :_ L-Ctrl + a", and a final "wheelSpeed :_ n" holding the list index. PresetWrite reads
    ''' it back in this order, so the button count and order must match between saving and loading.
    ''' </summary>
    Public Sub PresetSaveToPC(inputText As String)

        Dim WriteSettings As New StreamWriter(Directory.GetCurrentDirectory() & "\" & inputText & ".mhp", False)

        WriteSettings.WriteLine(connectedDevice)

        For count = 0 To ArrayKeyButton.Length - 1 Step 1
            WriteSettings.WriteLine(ArrayKeyButton(count).Content)

        Next

        WriteSettings.WriteLine("wheelSpeed :_ " & WheelSpeedList.SelectedIndex)

        WriteSettings.Close()

        Call InfoUpdate(inputText & " has been stored.")
        Call PresetLoad()

    End Sub

    ''' <summary>
    ''' A double-click loads a preset: controls are disabled at once and PresetWrite runs 1 s later
    ''' from a one-shot timer. With nothing selected nothing happens.
    ''' </summary>
    Private Sub PresetList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles PresetList.MouseDoubleClick

        If PresetList.SelectedItem = "" Then
        Else
            DisableComponents()
            Try
                LoadTimer = New System.Timers.Timer(1000)
                AddHandler LoadTimer.Elapsed, Sub() PresetWrite()
                LoadTimer.AutoReset = False
                LoadTimer.Enabled = True

            Catch ex As Exception
                MsgBox(ex.Message)

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Runs on the UI thread through the dispatcher because it reads PresetList and drives
    ''' UpdateKeyData. The first line must equal targetDevice, otherwise nothing is sent. Each
    ''' following line, e.g. "2 :_ a", is split at " :_ " into key name "2" and content "a" and
    ''' passed to UpdateKeyData with presetLoading set; then the wheel speed is applied and one
    ''' "complete;" is sent.
    ''' </summary>
    Public Sub PresetWrite()

        Application.Current.Dispatcher.BeginInvoke(
                    Sub()
                        Dim selectedFile As String
                        selectedFile = PresetList.SelectedItem.ToString()

                        Dim ReadSettings As New StreamReader(Directory.GetCurrentDirectory() & "\" + selectedFile)

                        If ReadSettings.ReadLine() <> targetDevice Then        'プリセットのファイルとデバイスの機種のチェック 

                            Call InfoUpdate("The preset file is not for this device.")
                            ReadSettings.Close()
                            EnableComponents()

                            Exit Sub
                        Else

                            presetLoading = True

                            Dim ReadData As String
                            Dim splitIndex As Integer
                            Dim firstText, secondText As String

                            For count = 0 To ArrayKeyButton.Length - 1 Step 1

                                ReadData = ReadSettings.ReadLine()

                                ' Each key line must contain the " :_ " separator; without it
                                ' IndexOf returns -1 and the Substring calls throw.
                                splitIndex = ReadData.IndexOf(" :_ ")
                                firstText = ReadData.Substring(0, splitIndex)
                                secondText = ReadData.Substring(splitIndex + 4)

                                Call UpdateKeyData(firstText, secondText)
                            Next

                            'Wheel Speed
                            If ReadSettings.EndOfStream = False Then
                                Try
                                    ReadData = ReadSettings.ReadLine()
                                    splitIndex = ReadData.IndexOf(" :_ ")
                                    firstText = ReadData.Substring(0, splitIndex)
                                    secondText = ReadData.Substring(splitIndex + 4)
                                    If firstText = "wheelSpeed" Then
                                        Call WheelSpeedListUpdate(secondText)
                                    End If
                                Catch ex As Exception
                                    Call InfoUpdate("Wheel Speed is not defined")
                                    Call WheelSpeedListUpdate(0)
                                End Try
                            Else
                                Call InfoUpdate("Wheel Speed is not defined")
                                Call WheelSpeedListUpdate(0)
                            End If

                            '通信終了の制御記号を発信する
                            ' The key writes queued above run first, while presetLoading still
                            ' holds back their own "complete;".
                            Application.Current.Dispatcher.Invoke(Sub() Exit Sub, DispatcherPriority.Normal)
                            System.Threading.Thread.Sleep(100)
                            Try
                                SerialPort.Write("complete;")
                            Catch ex As Exception
                                Call InfoUpdate(ex.Message)
                            End Try

                            presetLoading = False

                            ReadSettings.Close()

                            EnableComponents()

                            Call InfoUpdate(PresetList.SelectedItem.ToString() & " has been loaded.")

                        End If

                    End Sub, DispatcherPriority.Normal)


    End Sub

    ''' <summary>
    ''' Sends one key's assignment and updates its label. keyContents follows the label order
    ''' "secondary + tertiary + primary": "L-Ctrl + L-Shift + a" yields secondary L-Ctrl, tertiary
    ''' L-Shift and primary a; "a" alone leaves the other two empty, and "" clears the key. Nothing
    ''' happens while initialLoading is set; otherwise the work is posted to the dispatcher and the
    ''' call returns at once.
    ''' </summary>
    Public Sub UpdateKeyData(keyName As String, keyContents As String)

        If initialLoading = False Then
            Application.Current.Dispatcher.BeginInvoke(
                            Sub()

                                If SerialPort.IsOpen = False Then

                                    Call InfoUpdate("No connection")

                                    Exit Sub

                                Else
                                    Dim keyCodePrimary As Integer
                                    Dim keyCodeSecondary As Integer = 0
                                    Dim keyCodeTeciary As Integer = 0

                                    ' The whole window is disabled during the write so no second
                                    ' edit interleaves with this one.
                                    MainWindow1.IsEnabled = False

                                    'キー内容の読み込み
                                    Dim keyMainContents, keySecContents, keyThiContents As String

                                    If keyContents.IndexOf(" + ") = -1 Then
                                        keyMainContents = keyContents
                                        keySecContents = ""
                                        keyThiContents = ""
                                    Else
                                        keyMainContents = keyContents.Substring(keyContents.IndexOf(" + ") + 3)
                                        keySecContents = keyContents.Substring(0, keyContents.IndexOf(" + "))
                                        keyThiContents = ""
                                        If keyMainContents.IndexOf(" + ") <> -1 Then
                                            keyThiContents = keyMainContents.Substring(0, keyMainContents.IndexOf(" + "))
                                            keyMainContents = keyMainContents.Substring(keyMainContents.IndexOf(" + ") + 3)

                                        End If
                                    End If

                                    'アレイ上のキー番号の読み込み
                                    Dim keyArrayNumber As Integer = Array.IndexOf(ArrayFunction, keyName)

                                    'keyMainContentsの処理
                                    If keyArrayNumber = -1 Then
                                        ' A key name outside ArrayFunction falls back to primary
                                        ' code 97 and leaves the other two codes at 0.
                                        keyCodePrimary = 97
                                    Else

                                        ' Labels become codes through the current layout's
                                        ' ArrayKeyName, so each label must exist in it. The empty
                                        ' label is entry 0, so "" gives code 0.
                                        keyCodePrimary = ArrayKeyCode(Array.IndexOf(ArrayKeyName, keyMainContents))
                                        If keySecContents <> "" Then
                                            keyCodeSecondary = ArrayKeyCode(Array.IndexOf(ArrayKeyName, keySecContents))

                                        Else
                                            keyCodeSecondary = 0
                                        End If

                                        If keyThiContents <> "" Then
                                            keyCodeTeciary = ArrayKeyCode(Array.IndexOf(ArrayKeyName, keyThiContents))

                                        Else
                                            keyCodeTeciary = 0
                                        End If

                                    End If

                                    Try
                                        ' With channel 100, key "1" (index 0) and primary code 97,
                                        ' the three commands are "10097;", "1500;" and "4000;":
                                        ' all three groups are written every time, so unused parts
                                        ' are set to 0 on the device.
                                        Dim keyCodeChangePrimary As Integer = currentChannel + keyArrayNumber

                                        Dim keyCodeChangeSecondary As Integer = currentChannel + keyArrayNumber + 50

                                        Dim keyCodeChangeThirdly As Integer = currentChannel + keyArrayNumber + 300

                                        SerialPort.Write(keyCodeChangePrimary.ToString() + keyCodePrimary.ToString() + ";")

                                        SerialPort.Write(keyCodeChangeSecondary.ToString() + keyCodeSecondary.ToString() + ";")

                                        SerialPort.Write(keyCodeChangeThirdly.ToString() + keyCodeTeciary.ToString() + ";")

                                    Catch ex As Exception
                                        Call InfoUpdate(ex.Message)
                                    End Try

                                    ' Short pause on the UI thread between the writes and the
                                    ' label update and closing command.
                                    System.Threading.Thread.Sleep(20)

                                    'キーボード（ソフトウェア上）の更新
                                    Try

                                        ' Labels are rebuilt primary first, then secondary, then
                                        ' tertiary, as KeySubstitution requires; the last two run
                                        ' only when present, so the primary call alone resets the
                                        ' label.
                                        Call KeySubstitution(keyArrayNumber, keyCodePrimary)

                                        If keySecContents <> "" Then
                                            Call KeySubstitution(keyArrayNumber + 50, keyCodeSecondary)
                                        End If

                                        If keyThiContents <> "" Then
                                            Call KeySubstitution(keyArrayNumber + 300, keyCodeTeciary)

                                        End If

                                        ' Outside a preset each change ends with "complete;";
                                        ' during a preset PresetWrite sends a single one at the
                                        ' end.
                                        If presetLoading = False Then
                                            SerialPort.Write("complete;")
                                        End If


                                    Catch ex As Exception
                                        Call InfoUpdate(ex.Message)
                                    End Try

                                    MainWindow1.IsEnabled = True

                                    If presetLoading = False Then
                                        Call InfoUpdate(keyName & " has been updated.")
                                    End If
                                End If

                            End Sub, DispatcherPriority.Normal)
        End If

    End Sub

    ''' <summary>
    ''' Splits the clicked button's label "name :_ contents" the same way UpdateKeyData does and
    ''' opens the KeyBoard dialog with the three parts and the layout. The dialog's AssignedKeyLabel
    ''' text is sent in both branches; a duplicate only adds a warning.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)

        Dim keyInfo As String = sender.Content
        Dim keyName As String = keyInfo.Substring(0, keyInfo.IndexOf(" :_ "))
        Dim keyContentsInitial As String = keyInfo.Substring(keyInfo.IndexOf(" :_ ") + 4)

        Dim keyContents As String
        Dim keyContentsSecondary As String
        Dim keyContentsThiciary As String
        If keyContentsInitial.IndexOf(" + ") = -1 Then
            keyContents = keyContentsInitial
            keyContentsSecondary = ""
            keyContentsThiciary = ""
        Else
            keyContents = keyContentsInitial.Substring(keyContentsInitial.IndexOf(" + ") + 3)
            keyContentsSecondary = keyContentsInitial.Substring(0, keyContentsInitial.IndexOf(" + "))
            keyContentsThiciary = ""
            If keyContents.IndexOf(" + ") <> -1 Then
                keyContentsThiciary = keyContents.Substring(0, keyContents.IndexOf(" + "))
                keyContents = keyContents.Substring(keyContents.IndexOf(" + ") + 3)
            End If
        End If

        Dim newWindow As New KeyBoard(keyContents, keyContentsSecondary, keyContentsThiciary, keyboardLayout)
        newWindow.Owner = Me
        If newWindow.ShowDialog() = True Then

            '同一キーのデュプリケーションチェック
            If DuplicationCheck(keyName, newWindow.AssignedKeyLabel.Content) Then
                'チェックで問題なし
                Call UpdateKeyData(keyName, newWindow.AssignedKeyLabel.Content)

            Else
                Call InfoUpdate("Same key assign exists.")
                MsgBox("Same key assign is not recommended.")
                Call UpdateKeyData(keyName, newWindow.AssignedKeyLabel.Content)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns True when no other button's three parts all equal those of currentContent, compared
    ''' part by part after the same split; the button named currentKeyName is skipped. Two cleared
    ''' keys both have empty parts, so assigning "" while another key is empty reports a duplicate.
    ''' </summary>
    Public Function DuplicationCheck(currentKeyName As String, currentContent As String)

        Dim DupliFlag As Boolean = True

        For count As Integer = 0 To ArrayKeyButton.Length - 1 Step 1

            Dim keyInfo As String = ArrayKeyButton(count).Content
            Dim keyName As String = keyInfo.Substring(0, keyInfo.IndexOf(" :_ "))
            Dim keyContentsInitial As String = keyInfo.Substring(keyInfo.IndexOf(" :_ ") + 4)

            Dim keyContents As String
            Dim keyContentsSecondary As String
            Dim keyContentsThiciary As String
            If keyContentsInitial.IndexOf(" + ") = -1 Then
                keyContents = keyContentsInitial
                keyContentsSecondary = ""
                keyContentsThiciary = ""
            Else
                keyContents = keyContentsInitial.Substring(keyContentsInitial.IndexOf(" + ") + 3)
                keyContentsSecondary = keyContentsInitial.Substring(0, keyContentsInitial.IndexOf(" + "))
                keyContentsThiciary = ""
                If keyContents.IndexOf(" + ") <> -1 Then
                    keyContentsThiciary = keyContents.Substring(0, keyContents.IndexOf(" + "))
                    keyContents = keyContents.Substring(keyContents.IndexOf(" + ") + 3)
                End If
            End If

            Dim currentContent2 As String
            Dim currentContentSecondary As String
            Dim currentContentThiciary As String
            If currentContent.IndexOf(" + ") = -1 Then
                currentContent2 = currentContent
                currentContentSecondary = ""
                currentContentThiciary = ""
            Else
                currentContent2 = currentContent.Substring(currentContent.IndexOf(" + ") + 3)
                currentContentSecondary = currentContent.Substring(0, currentContent.IndexOf(" + "))
                currentContentThiciary = ""
                If currentContent2.IndexOf(" + ") <> -1 Then
                    currentContentThiciary = currentContent2.Substring(0, currentContent2.IndexOf(" + "))
                    currentContent2 = currentContent2.Substring(currentContent2.IndexOf(" + ") + 3)
                End If
            End If

            If keyName <> currentKeyName Then
                If keyContents = currentContent2 And keyContentsSecondary = currentContentSecondary And keyContentsThiciary = currentContentThiciary Then
                    DupliFlag = False
                End If
            End If

        Next

        Return DupliFlag

    End Function

    ''' <summary>
    ''' Acts only on user changes: the new layout is stored, names are rebuilt and the device is
    ''' reloaded so labels use them. During ConfigLoad, initialConfigLoading blocks all of this.
    ''' </summary>
    Private Sub KeyboardLayoutList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles KeyboardLayoutList.SelectionChanged

        If initialConfigLoading = False Then
            keyboardLayout = KeyboardLayoutList.SelectedItem
            Call ConfigWrite()
            Call KeyLayoutLoad()
            Call ReloadKeys()
        End If

    End Sub

    ''' <summary>
    ''' Opens the firmware dialog with the current port and wait; on OK the item selected in its
    ''' HexList is the file name FirmwareUpdate flashes.
    ''' </summary>
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)

        Dim textData As String

        Dim newWindow As New FirmUpdate(currentComPort, avrdudeWait)
        newWindow.Owner = Me
        If newWindow.ShowDialog() = True Then
            textData = newWindow.HexList.SelectedItem
            Call FirmwareUpdate(textData)
        End If

    End Sub

    ''' <summary>
    ''' Hands the device to an external flashing command. It records the port list, opens and closes
    ''' the current port at 1200 baud, waits avrdudeWait ms and takes the first port name not listed
    ''' before. It then writes update.bat with that port and the chosen file under firmware, starts
    ''' it and schedules FirmwareUpdate2 without waiting for the batch to end. This runs on the UI
    ''' thread, which stays blocked during the sleeps.
    ''' </summary>
    Public Sub FirmwareUpdate(firmware As String)

        Dim nextComPort As String = ""

        LabelNotification.Opacity = 100
        LabelNotification.Width = 360
        MainWindow1.IsEnabled = False

        ' GetPortNames is static; it is reached here through the late-bound port object.
        Dim beforePorts As String() = SerialPort.GetPortNames()

        SerialPort.Close()
        System.Threading.Thread.Sleep(100)

        SerialPort.PortName = currentComPort
        SerialPort.BaudRate = 1200
        SerialPort.DataBits = 8
        SerialPort.Parity = Parity.None
        SerialPort.StopBits = StopBits.One
        SerialPort.Handshake = Handshake.None

        SerialPort.Encoding = Encoding.Default
        SerialPort.ReadTimeout = 10000
        SerialPort.DtrEnable = True
        SerialPort.RtsEnable = True

        SerialPort.Open()
        SerialPort.Close()

        System.Threading.Thread.Sleep(avrdudeWait)

        Dim afterPorts As String() = SerialPort.GetPortNames()

        For Each port As String In afterPorts
            ' If no new port appears, nextComPort stays empty and the command is written with
            ' nothing after -P.
            If Not beforePorts.Contains(port) Then

                nextComPort = port
                Exit For

            End If
        Next

        '文字化け

        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)

        ' Shift_JIS can be obtained only after CodePagesEncodingProvider is registered, as done
        ' just above; the batch file is written in that code page.
        Dim WriteSettings As New StreamWriter("update.bat", False, Encoding.GetEncoding("Shift_JIS"))
        ' Percent signs are doubled because the command interpreter treats % as a variable marker
        ' in batch files; the flash argument is quoted so spaces in the path survive.
        WriteSettings.WriteLine("avrdude -C avrdude.conf -v -pm32u4 -cavr109 -P" & nextComPort & " -b57600 -D ""-Uflash:w:firmware\" & firmware.Replace("%", "%%") & ":i""")
        WriteSettings.Close()

        System.Diagnostics.Process.Start("update.bat")

        Call MoveToFirmwareUpdate2()

    End Sub

    ''' <summary>
    ''' Same one-shot 1 s timer pattern as MoveToSerialPortLoad, leading to FirmwareUpdate2 on a
    ''' thread-pool thread.
    ''' </summary>
    Public Sub MoveToFirmwareUpdate2()

        Try

            LoadTimer = New System.Timers.Timer(1000)
            AddHandler LoadTimer.Elapsed, Sub() FirmwareUpdate2()
            LoadTimer.AutoReset = False
            LoadTimer.Enabled = True

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Waits a fixed 10 s on the timer thread, then on the UI thread re-enables the window and
    ''' repeats the startup sequence: config reload, layout names, locked controls and a new probe.
    ''' The completion message follows the fixed wait, not any report from the batch.
    ''' </summary>
    Public Sub FirmwareUpdate2()

        System.Threading.Thread.Sleep(10000)

        Application.Current.Dispatcher.BeginInvoke(
                Sub()

                    Call InfoUpdate("Firmware has been updated.")

                    MainWindow1.IsEnabled = True

                    PresetList.Opacity = 100
                    PresetList.IsEnabled = True

                    initialConfigLoading = True
                    Call ConfigLoad()
                    initialConfigLoading = False

                    Call KeyLayoutLoad()


                    DisableComponents()
                    Call MoveToSerialPortLoad()

                End Sub, DispatcherPriority.Normal)

    End Sub

    ''' <summary>
    ''' Also raised when code sets SelectedIndex; WheelSpeedListUpdate ignores it while
    ''' initialLoading is set.
    ''' </summary>
    Private Sub WheelSpeedList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles WheelSpeedList.SelectionChanged

        Call WheelSpeedListUpdate(WheelSpeedList.SelectedIndex)

    End Sub

    ''' <summary>
    ''' Sends the list index under slot 42: index 3 with channel 100 gives "1423;", followed by
    ''' "complete;" unless a preset is being applied. Setting SelectedIndex to the value it already
    ''' has raises no SelectionChanged, so a call started by the list's own change does not repeat.
    ''' Nothing is sent while initialLoading is set.
    ''' </summary>
    Public Sub WheelSpeedListUpdate(comboBoxSelected As Integer)

        If initialLoading = False Then
            Application.Current.Dispatcher.BeginInvoke(
                            Sub()
                                If SerialPort.IsOpen = False Then
                                    Call InfoUpdate("No connection")
                                    Exit Sub
                                Else

                                    Dim keyCodePrimary As Integer

                                    MainWindow1.IsEnabled = False

                                    'アレイ上のキー番号の読み込み
                                    Dim keyArrayNumber As Integer = 42
                                    'キー番号の設定
                                    keyCodePrimary = comboBoxSelected

                                    'シリアルポートの打ち込み
                                    Try
                                        Dim keyCodeChangePrimary As Integer = currentChannel + keyArrayNumber

                                        SerialPort.Write(keyCodeChangePrimary.ToString() + keyCodePrimary.ToString() + ";")
                                        WheelSpeedList.SelectedIndex = keyCodePrimary

                                    Catch ex As Exception
                                        Call InfoUpdate(ex.Message)
                                    End Try

                                    System.Threading.Thread.Sleep(20)

                                    Try

                                        If presetLoading = False Then
                                            SerialPort.Write("complete;")
                                        End If


                                    Catch ex As Exception
                                        Call InfoUpdate(ex.Message)
                                    End Try

                                    MainWindow1.IsEnabled = True

                                    If presetLoading = False Then
                                        Call InfoUpdate("Update Wheel Scroll Speed.")
                                    End If
                                End If

                            End Sub, DispatcherPriority.Normal)
        End If

    End Sub


    ''' <summary>
    ''' After confirmation, sends an empty assignment for each of the five key names, so every slot
    ''' gets code 0 in all three groups and its label drops to "n :_ ".
    ''' </summary>
    Private Sub AllClear_Click(sender As Object, e As RoutedEventArgs) Handles AllClear.Click

        Dim result As MessageBoxResult
        result = MessageBox.Show("Are you sure you want to clear all assign?", "Reset", MessageBoxButton.YesNo)
        If result = MessageBoxResult.Yes Then
            For count = 0 To ArrayFunction.Length - 1 Step 1
                Call UpdateKeyData(ArrayFunction(count), "")
                Call InfoUpdate("Key assign cleared.")
            Next
        End If

    End Sub

    Public Sub VisitOfficialSite_Click(sender As Object, e As RoutedEventArgs) Handles VisitOfficialSite.Click

        Dim url As String = "https://device.example"
        ' Opening an address through the shell needs UseShellExecute True on current .NET, where
        ' its default is False.
        System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo() With {.FileName = url, .UseShellExecute = True})

    End Sub

    Private Sub VisitHowToUse_Click(sender As Object, e As RoutedEventArgs) Handles VisitHowToUse.Click

        Dim url As String = "https://device.example/beta-youtube/"
        System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo() With {.FileName = url, .UseShellExecute = True})

    End Sub

    Private Sub VisitTool_Click(sender As Object, e As RoutedEventArgs) Handles VisitTool.Click

        ' The address includes latestToolVer, which UpdateCheck fills when it finds a newer tool.
        Dim url As String = "https://device.example/product/beta/tool/v" & latestToolVer & ".zip"
        System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo() With {.FileName = url, .UseShellExecute = True})

    End Sub

    ''' <summary>
    ''' Downloads the hex for the given version into the firmware folder, the folder FirmwareUpdate
    ''' flashes from. The download is not awaited, so its outcome appears only in InfoBox.
    ''' </summary>
    Public Sub FirmwareLoad(latestVer As String)

        Dim gotoUri As New Uri("https://device.example/product/delta/firmware/OBDEZA-Beta-v" & latestVer & ".hex")
        Call GetWebPageAsync(gotoUri, "firmware\OBDEZA-Beta-v" & latestVer & ".hex")

    End Sub

    Private Sub OpenMacroEditor_Click(sender As Object, e As RoutedEventArgs) Handles OpenMacroEditor.Click

        ' Passes the layout, the shared open port and both lookup tables to the modal macro
        ' editor, which therefore talks to the device over the same connection.
        Dim newWindow As New Macro(keyboardLayout, SerialPort, ArrayKeyName, ArrayKeyCode)
        newWindow.Owner = Me
        newWindow.ShowDialog()

    End Sub

    ''' <summary>
    ''' Async Sub that ConnectionCheck starts without waiting: it fetches a comma-separated list of
    ''' "name:value" entries and, on the UI thread, compares firmware with deviceVersion and tool
    ''' with toolVer. For "firmware:7,tool:6" with both at 5, both notices appear, the firmware is
    ''' downloaded and the tool button is shown. A fetch error is only reported.
    ''' </summary>
    Public Async Sub UpdateCheck()

        Dim client As New HttpClient()
        Dim updateData As String

        Try
            updateData = Await client.GetStringAsync("https://device.example/product/beta/update.dat")
        Catch ex As Exception
            Call InfoUpdate(ex.Message)
            Exit Sub
        End Try

        Dim updateLines() As String = updateData.Split(",", StringSplitOptions.None)
        Dim updateLine As String
        Dim updateKey As String = ""
        Dim updateValue As String = ""

        Application.Current.Dispatcher.BeginInvoke(
                Sub()

                    UpdateLabel.Text = ""
                    UpdateLabel.Background = Media.Brushes.White

                    For count = 0 To updateLines.Length - 1 Step 1

                        ' CR and LF are removed so a line break in the fetched text does not stick
                        ' to the numbers. Every entry must contain a colon, or Substring gets
                        ' length -1 and throws.
                        updateLine = updateLines(count).Replace(vbCr, "").Replace(vbLf, "")
                        updateKey = updateLine.Substring(0, updateLine.IndexOf(":"))
                        updateValue = updateLine.Substring(updateLine.IndexOf(":") + 1)

                        ' And does not short-circuit, so Int32.Parse runs on every entry's value
                        ' whatever its name; each value must be an integer.
                        If updateKey = "firmware" And Int32.Parse(updateValue) > deviceVersion Then
                            UpdateLabel.Text = UpdateLabel.Text & "New Firmware is available! Latest version is " & updateValue & "." & vbCrLf
                            UpdateLabel.Background = Media.Brushes.Orange
                            Call FirmwareLoad(updateValue)
                        End If

                        If updateKey = "tool" And Int32.Parse(updateValue) > toolVer Then
                            latestToolVer = updateValue
                            VisitTool.Visibility = System.Windows.Visibility.Visible
                            UpdateLabel.Text = UpdateLabel.Text & "New Tool is available! Please download. Latest version is " & updateValue & "." & vbCrLf
                            UpdateLabel.Background = Media.Brushes.Orange
                        End If

                    Next

                End Sub, DispatcherPriority.Normal)

    End Sub

    ''' <summary>
    ''' Writes the response body to targetPath only for status 200, replacing an existing file;
    ''' other statuses end without a message. A missing target folder or a network error is reported
    ''' through InfoUpdate.
    ''' </summary>
    Public Async Function GetWebPageAsync(uri As Uri, targetPath As String) As Task

        Dim client As New HttpClient()

        Try
            Dim response As HttpResponseMessage = Await client.GetAsync(uri)

            If response.StatusCode = HttpStatusCode.OK Then
                Dim responseStream As Stream = Await response.Content.ReadAsStreamAsync()
                Dim fileStream As FileStream = File.Create(targetPath)
                ' The body stream is copied synchronously after the awaited open.
                responseStream.CopyTo(fileStream)
                fileStream.Close()
                Call InfoUpdate("Latest Firmware has been downloaded.")
            End If

        Catch ex As Exception
            Call InfoUpdate(ex.Message)
        End Try

    End Function


End Class
