' A WPF window that edits a keyboard macro as a list of rows of the form "Command => data", saves
' and loads it as a .mcr text file in a macro folder under the current directory, and writes it to
' a device through a serial port. The constructor receives the keyboard layout, the port object
' and two parallel arrays of key names and key codes, fills the command list, and seeds the
' configuration list with a fixed "Start Macro" row at index 0. The double-click handlers open
' KeyBoard, MacroSelect or an input box to build or replace a row. MacroFlash later splits every
' row on " => " and turns each one into three "index value;" messages. Save and load both skip row
' 0: it is never written to the file and is added again on load.
Imports System.Windows
Imports System.Windows.Controls
Imports System.IO

Public Class Macro
    ''' <summary>
    ''' Passed unchanged to every KeyBoard dialog opened from this window.
    ''' </summary>
    Dim keyboardLayout As String

    ''' <summary>
    ''' The double-click handler of MacroFunctionList compares the selected entry with these strings
    ''' by exact text, so renaming one here also means changing those comparisons.
    ''' </summary>
    Dim ArrayMacroFunction() As String
    ''' <summary>
    ''' Parallel with ArrayKeyCode. MacroFlash finds a row's key name here and sends the code at the
    ''' same index, so ArrayKeyCode needs at least as many entries as this array.
    ''' </summary>
    Dim ArrayKeyName() As String
    Dim ArrayKeyCode() As String

    ''' <summary>
    ''' Untyped and late-bound. MacroFlash only calls Write on it with strings, and any exception
    ''' from those writes ends up in its "Connection Error!" message.
    ''' </summary>
    Dim SerialPort

    Dim screenWidth As Integer
    Dim screenHeight As Integer


    Sub New(ByVal KL, ByVal sp, ByVal arrayKN, ByVal arrayKC)
        ' InitializeComponentはデザイナのコ－ド(画面に配置したコントロ－ル)を参照している?

        '画面の初期設定
        InitializeComponent()

        ' Only the height is used below, to keep the window from being taller than the primary
        ' screen.
        screenWidth = SystemParameters.PrimaryScreenWidth
        screenHeight = SystemParameters.PrimaryScreenHeight

        ' This window becomes MainWindow first, so the height check that follows applies to this
        ' window.
        Application.Current.MainWindow = Me

        '画面の大きさの設定
        If Application.Current.MainWindow.Height > screenHeight Then Application.Current.MainWindow.Height = screenHeight

        ' Runs before the port and key arrays are stored, which is harmless because it only
        ' touches MacroList and the file system.
        Call MacroFileLoad()

        'シリアルポートの取得
        SerialPort = sp

        'キーボードレイアウトの取得
        keyboardLayout = KL

        'キーボードマトリクス
        ArrayKeyName = arrayKN

        ArrayKeyCode = arrayKC

        'マクロ登録可能キー
        ArrayMacroFunction = {"Write Key", "Press Key", "Release Key", "Wait msec", "Wait sec", "Macro"}
        ' The items are shown in array order. The handlers match by text, not by index.
        For Each item In ArrayMacroFunction
            MacroFunctionList.Items.Add(item)
        Next

        'ConfigurationListに初期値
        ConfigurationList.Items.Add("Start Macro")

        'indexの設定
        ConfigurationList.SelectedIndex = 0
        ' Starting with a selection in both lists means a double-click without a prior click still
        ' has a row to work with.
        MacroFunctionList.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Rebuilds MacroList from the .mcr files in the macro subfolder of the current directory. It
    ''' shows only file names with their extension, which the save and load code then strip or
    ''' append.
    ''' </summary>
    Sub MacroFileLoad()
        Dim filesInFolder() As String = Directory.GetFiles(Directory.GetCurrentDirectory, "macro\*.mcr")
        MacroList.Items.Clear()
        For Each item In filesInFolder
            MacroList.Items.Add(Path.GetFileName(item))
        Next
    End Sub

    'Configrationのダブルクリック処理　
    Private Sub ConfigurationList_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles ConfigurationList.MouseDoubleClick

        ' The handler assumes a row is selected. listItem is its full text, for example "Press Key
        ' => A".
        Dim listItem As String = ConfigurationList.SelectedItem
        Dim listIndex As Integer = ConfigurationList.SelectedIndex
        Dim listCommand As String = ""
        Dim listItemText As String = ""

        'ConfigurationListの選択されたboxがPress Key,Macro,Wait msecなのかを識別　listCommandに格納
        If listItem.IndexOf("Press Key") <> -1 Then
            ' For row 0 no check matches, so listCommand stays empty, no dialog opens,
            ' listItemText stays empty and the row is left as it is.
            listCommand = "Press Key"
        End If

        If listItem.IndexOf("Release Key") <> -1 Then
            listCommand = "Release Key"
        End If

        If listItem.IndexOf("Write Key") <> -1 Then
            listCommand = "Write Key"
        End If

        If listItem.IndexOf("Wait msec") <> -1 Then
            listCommand = "Wait msec"
        End If

        If listItem.IndexOf("Wait sec") <> -1 Then
            listCommand = "Wait sec"
        End If

        ' The checks run in order and the last match wins, so any command row whose text contains
        ' "Macro" is handled as a Macro command. The "Start Macro" row 0 is not edited.
        If listItem.IndexOf("Macro") <> -1 And listIndex <> 0 Then
            listCommand = "Macro"
        End If

        'keyborad画面を開きキーを取得　listCommand = "Press Key" or "Write Key"
        If listCommand = "Press Key" Or listCommand = "Release Key" Or listCommand = "Write Key" Then

            ' The key currently in the row is the text after " => ", located with IndexOf plus its
            ' 4-character length. "Write Key => A" passes "A" as the dialog's starting key.
            Dim winKB = New KeyBoard(listItem.Substring(listItem.IndexOf(" => ") + 4), "", "", keyboardLayout)
            winKB.Owner = Me
            If winKB.ShowDialog() = True Then
                ' This is read only when the dialog returns True. Cancel leaves listItemText
                ' empty, so the row is not replaced.
                Dim selectedKey As String = winKB.AssignedKeyLabel.Content

                'x => εキーの仕様 キーの組み合わせ
                If selectedKey.IndexOf(" + ") <> -1 Then
                    ' Exit Sub here also leaves the existing row unchanged.
                    MsgBox("Combination Cannot be assigned.")
                    Exit Sub
                End If

                If selectedKey.IndexOf("Channel") <> -1 Then
                    MsgBox("Channel Cannot be assigned.")
                    Exit Sub
                End If

                If selectedKey.IndexOf("Macro") <> -1 Then
                    ' A key label containing "Macro" turns the row into a Macro row, whichever
                    ' command it had. Picking "Macro.3" on a Press Key row gives "Macro =>
                    ' Macro.3", which MacroFlash sends as 002.
                    listItemText = "Macro => " & selectedKey
                    MsgBox("Macro must be placed at the end of configuration." + vbCrLf + "Items after macro will not be executed.")
                ElseIf selectedKey = "" Then
                    listItemText = ""
                Else
                    listItemText = listCommand & " => " & selectedKey
                End If

            Else
                listItemText = ""

            End If

        End If

        'マクロ画面を開きマクロを選択　
        If listCommand = "Macro" Then

            ' MacroSelect reports the chosen name through its LabelMacroName label, and an empty
            ' name means nothing is replaced.
            Dim selectedMacro = New MacroSelect
            selectedMacro.Owner = Me
            If selectedMacro.ShowDialog() = True Then
                Dim selectedMacroFile As String = selectedMacro.LabelMacroName.Content

                If selectedMacroFile = "" Then
                    listItemText = ""
                Else
                    ' The row stays at its current position. Only the handler that adds new rows
                    ' moves Macro rows to the end.
                    listItemText = listCommand & " => " & selectedMacroFile
                    MsgBox("Macro must be placed at the end of configuration." + vbCrLf + "Items after macro will not be executed.")
                End If

            Else
                listItemText = ""

            End If

        End If

        'Wait Time
        If listCommand = "Wait msec" Or listCommand = "Wait sec" Then
            Dim listWaitType As String = ""
            If listCommand = "Wait msec" Then listWaitType = "milli seconds"
            If listCommand = "Wait sec" Then listWaitType = "seconds"
            ' InputBox returns an empty string on Cancel as well as on blank input, and both leave
            ' the row unchanged.
            Dim waitTime As String = InputBox("Please input wait duration as " & listWaitType & vbCrLf & "(Range : 1 - 60,000)", "Wait", "", 200, 100)
            If waitTime = "" Then
                Exit Sub
            End If
            If IsNumeric(waitTime) = True Then
                ' Fractions are dropped by going through Single and Floor: "12.7" becomes 12,
                ' while "0.5" becomes 0 and fails the range check.
                Dim waitt As Integer = Int32.Parse(Math.Floor(Single.Parse(waitTime)))
                ' Both wait kinds share the range 1 to 60,000, whatever the unit.
                If waitt > 60000 Or waitt < 1 Then
                    MsgBox("Invalid value.")
                    Exit Sub
                Else
                    listItemText = listCommand & " => " & waitt
                End If
            Else
                MsgBox("Invalid value.")
                Exit Sub

            End If
        End If

        If listItemText <> "" Then
            '元の　位置index にマクロデータ挿入
            ConfigurationList.Items.Insert(listIndex, listItemText)
            ConfigurationList.Items.RemoveAt(listIndex + 1)
            ConfigurationList.SelectedIndex = listIndex
        End If
    End Sub

    'MacroFunctionListのダブルクリック処理
    Private Sub MacroFunctionList_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles MacroFunctionList.MouseDoubleClick

        ' Adds a new row built from the chosen command, positioned relative to the configuration
        ' row that is currently selected.
        Dim listItem As String = MacroFunctionList.SelectedItem
        Dim listIndex As Integer = ConfigurationList.SelectedIndex

        Dim itemText As String = ""
        'リスト数が規定数以上時には追加できない様にする
        If ConfigurationList.Items.Count >= 16 Then
            MsgBox("Command limitation is 15.")
            Exit Sub
        End If

        'keyborad画面を開きキーを取得　listItem = "Press Key" or "Release Key" or "Write Key"
        If listItem = "Press Key" Or listItem = "Release Key" Or listItem = "Write Key" Then
            ' A new row has no current key, so the dialog opens empty.
            Dim winKB = New KeyBoard("", "", "", keyboardLayout)
            winKB.Owner = Me
            If winKB.ShowDialog() = True Then
                Dim selectedKey As String = winKB.AssignedKeyLabel.Content

                'x => εキーの仕様 キーの組み合わせ
                If selectedKey.IndexOf(" + ") <> -1 Then
                    MsgBox("Combination Cannot be assigned.")
                    Exit Sub
                End If

                If selectedKey.IndexOf("Channel") <> -1 Then
                    MsgBox("Channel Cannot be assigned.")
                    Exit Sub
                End If

                If selectedKey.IndexOf("Macro") <> -1 Then
                    itemText = "Macro => " & selectedKey
                    MsgBox("Macro must be placed at the end of configuration." + vbCrLf + "Items after macro will not be executed.")
                ElseIf selectedKey = "" Then
                    itemText = ""
                Else
                    itemText = listItem & " => " & selectedKey
                End If
            Else
                itemText = ""
            End If
        End If

        ' This handles only a Macro command picked from the list. A Macro row built from a key
        ' label is handled above.
        If listItem = "Macro" Then

            Dim selectedMacro = New MacroSelect
            selectedMacro.Owner = Me
            If selectedMacro.ShowDialog() = True Then
                Dim selectedMacroFile As String = selectedMacro.LabelMacroName.Content

                If selectedMacroFile = "" Then
                    itemText = ""
                Else
                    itemText = listItem & " => " & selectedMacroFile
                    MsgBox("Macro must be placed at the end of configuration." + vbCrLf + "Items after macro will not be executed.")

                End If

            Else
                itemText = ""

            End If

        End If

        If listItem = "Wait msec" Or listItem = "Wait sec" Then
            Dim listWaitType As String = ""
            If listItem = "Wait msec" Then listWaitType = "milli seconds"
            If listItem = "Wait sec" Then listWaitType = "seconds"

            ' The same parsing and 1 to 60,000 range apply as when a wait row is edited.
            Dim waitTime As String = InputBox("Please input wait duration as " & listWaitType & vbCrLf & "(Range : 1 - 60,000)", "Wait", "", 200, 100)
            If waitTime = "" Then
                Exit Sub
            End If
            If IsNumeric(waitTime) = True Then
                Dim waitt As Integer = Int32.Parse(Math.Floor(Single.Parse(waitTime)))
                If waitt > 60000 Or waitt < 1 Then
                    MsgBox("Invalid value.")
                    Exit Sub
                Else
                    itemText = listItem & " => " & waitt
                End If
            Else
                MsgBox("Invalid value.")
                Exit Sub
            End If

        End If

        If itemText <> "" Then
            'Macroはリストの最後に追加
            If itemText.IndexOf("Macro") <> -1 Then
                ' Any row whose text contains "Macro" is always appended last, whatever the
                ' position option or the current selection.
                ConfigurationList.Items.Add(itemText)
                ConfigurationList.SelectedIndex = ConfigurationList.Items.Count - 1
            Else

                ' When row 0 is selected, the new row always goes below it, so nothing can be
                ' placed above "Start Macro". If row 2 is selected and Above is checked, the new
                ' row takes index 2 and the old row moves to 3. With neither option checked and a
                ' row other than 0 selected, nothing is inserted.
                If PositionBelow.IsChecked Or listIndex = 0 Then
                    '元の位置の後（index+1）にマクロデータ追加
                    ConfigurationList.Items.Insert(listIndex + 1, itemText)
                    ConfigurationList.SelectedIndex = listIndex + 1
                ElseIf PositionAbove.IsChecked Then
                    '元の位置index にマクロデータ追加
                    ConfigurationList.Items.Insert(listIndex, itemText)
                    ConfigurationList.SelectedIndex = listIndex
                End If
            End If
        End If

    End Sub

    'ConfigurationListからの削除
    Private Sub DeleteMacro_Click(sender As Object, e As RoutedEventArgs) Handles DeleteMacro.Click

        '一番上は削除しない
        If (ConfigurationList.SelectedItem = "Start Macro") Then Exit Sub
        ' The guard compares text, so only a row reading exactly "Start Macro" is protected.
        Dim selectedIndex As Integer = ConfigurationList.SelectedIndex
        ConfigurationList.Items.RemoveAt(selectedIndex)
        ' After deleting row 3, row 2 is selected.
        ConfigurationList.SelectedIndex = selectedIndex - 1 'itemが１つ前にずれてしまう

    End Sub

    Private Sub SaveAsMacro_Click(sender As Object, e As RoutedEventArgs) Handles SaveAsMacro.Click
        '名前を付けてマクロの保存
        Dim macroName As String = InputBox("Please enter the Macro name." & vbCrLf & "(Note : the data will be overwritten.)", "Save Macro", "", 200, 100)
        If macroName = "" Then
            Exit Sub
        Else
            Call MacroSaveFunction(macroName)
            MsgBox("Macro saved.")
        End If

    End Sub

    Private Sub SaveMacro_Click(sender As Object, e As RoutedEventArgs) Handles SaveMacro.Click
        'マクロの上書き保存
        If (MacroList.SelectedIndex = -1) Then
            MsgBox("Select Macro file")
            Exit Sub
        End If
        ' The last four characters (".mcr") are removed because MacroSaveFunction appends them
        ' again: "Macro#01.mcr" becomes "Macro#01".
        Call MacroSaveFunction(MacroList.SelectedItem.Substring(0, MacroList.SelectedItem.length - 4))
        MsgBox("Macro saved.")
    End Sub

    ''' <summary>
    ''' File layout: a "MH-Beta" header that the loader requires, the iteration text, the mode as 1
    ''' or 0, one placeholder line, then one line per configuration row from index 1. Append is
    ''' False, so the file is rewritten.
    ''' </summary>
    Sub MacroSaveFunction(ByVal fileName As String)

        ' The macro folder must already exist. StreamWriter throws if it does not.
        Dim f = New StreamWriter(Directory.GetCurrentDirectory() + "\macro\" + fileName + ".mcr", False)

        f.WriteLine("MH-Beta")

        'ITerationNunber
        f.WriteLine(IterationNumber.Text)

        'ModeAlternate：1　Momentary：0
        If (ModeAlternate.IsChecked = True) Then
            ' With neither option checked, 1 is written, the same default the loader falls back
            ' to.
            f.WriteLine("1")
        Else
            If (ModeMomentary.IsChecked = True) Then
                f.WriteLine("0")
            Else
                f.WriteLine("1")
            End If
        End If

        '保留
        f.WriteLine("0") 'dummy

        'マクロ本体

        For i = 1 To ConfigurationList.Items.Count - 1
            ' The loop starts at 1, so the "Start Macro" row is never stored.
            f.WriteLine(ConfigurationList.Items(i))
        Next

        f.Close()

        ' The file list is reloaded so a new file appears, and then the saved file is selected. If
        ' no name matches, the first entry stays selected.
        Call MacroFileLoad()

        MacroList.SelectedIndex = 0
        For i = 0 To MacroList.Items.Count - 1
            If (MacroList.Items(i) = fileName + ".mcr") Then
                MacroList.SelectedIndex = i
            End If
        Next i

    End Sub

    'Macroのダブルクリック処理
    Private Sub MacroList_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles MacroList.MouseDoubleClick

        ' Loading replaces the mode, the iteration count and all rows with the file's contents. A
        ' file without the header is rejected before anything changes.
        If (MacroList.SelectedItem = "") Then Exit Sub

        Dim f = New StreamReader(Directory.GetCurrentDirectory() + "\macro\" + MacroList.SelectedItem.ToString)
        Dim RL As Integer = 0

        'ファイルのバージョンチェック
        If (f.ReadLine <> "MH-Beta") Then
            MsgBox("The Macro file is not for this device.")
            f.Close()
            Exit Sub
        End If

        'ITerationNunber
        IterationNumber.Text = f.ReadLine

        'ModeAlternate or Momentary
        Dim modeText As String = f.ReadLine
        ' Any value other than "0", including a missing line, selects Alternate.
        If (modeText = "1") Then
            ModeAlternate.IsChecked = True
        Else
            If (modeText = "0") Then
                ModeMomentary.IsChecked = True
            Else
                ModeAlternate.IsChecked = True
            End If
        End If

        '保留
        f.ReadLine() 'dummy

        'マクロ本体
        ConfigurationList.Items.Clear()
        ' Row 0 is not stored in the file, so it is added back here before the stored rows.
        ConfigurationList.Items.Add("Start Macro")


        ' Every remaining line is read, but only the first 15 become rows. RL counts all lines, so
        ' any extra lines are consumed and dropped.
        While f.EndOfStream = False
            RL += 1
            Dim lineText As String = f.ReadLine()
            If RL <= 15 Then ConfigurationList.Items.Add(lineText)
        End While

        f.Close()

        ConfigurationList.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Sends the configuration as messages of a three-digit slot index, a three-digit value and
    ''' ";". Slot sIndex carries the mode, sIndex + 1 the iteration count, and each row takes three
    ''' slots starting at sIndex + 3, followed by a stop message with value 000. With sIndex 0 and
    ''' one row, the slots are 000, 001, 003 to 005, then 006 for the stop. Each write is followed
    ''' by a 20 ms pause.
    ''' </summary>
    Sub MacroFlash(ByVal sIndex As Integer)

        Dim tempIndex As Integer = sIndex + 3

        Dim nextIndex As String
        Dim nextItemIndex As String
        Dim nextItemWaitIndex As String
        Dim stringlistIndex As String
        Dim stringNextIndex As String
        Dim Key As String
        Dim KeyCode As String

        ' Three-digit padding works by prefixing "00" and keeping the last three characters: "5"
        ' becomes "005", "42" becomes "042", and "1234" becomes "234".
        Dim IterNum As String = "00" + IterationNumber.Text
        Dim StartIndex As String = "00" & sIndex
        Dim NextStartIndex As String = "00" & (sIndex + 1)
        Dim StartIndexV As String = StartIndex.Substring(StartIndex.Length - 3, 3)
        Dim NextStartIndexV As String = NextStartIndex.Substring(NextStartIndex.Length - 3, 3)
        Dim aChar As String = "000" 'マクロのchar

        Try

            'ModeAlternate or Momentary　のindex(+1)
            If (ModeAlternate.IsChecked = True) Then
                ' The mode value is 001 for Alternate and 000 for Momentary. If neither is
                ' checked, 001 is sent, as in the file format.
                SerialPort.Write(StartIndexV + "001" & ";")
            Else
                If (ModeMomentary.IsChecked = True) Then
                    SerialPort.Write(StartIndexV + "000" & ";")
                Else
                    SerialPort.Write(StartIndexV + "001" & ";")
                End If
            End If

            System.Threading.Thread.Sleep(20)
            'IterationNunber(+1)
            SerialPort.Write(NextStartIndexV + IterNum.Substring(IterNum.Length - 3, 3) & ";")

            System.Threading.Thread.Sleep(20)

            'マクロ本体

            For i = 1 To ConfigurationList.Items.Count - 1

                Dim itemText As String = ConfigurationList.Items(i)
                ' A row loaded from a file without " => " makes Substring throw, which the Catch
                ' below reports as a connection error.
                Dim itemCommand As String = itemText.Substring(0, itemText.IndexOf(" => "))
                Dim itemData As String = itemText.Substring(itemCommand.Length + 4)

                ' The row's three slots are tempIndex, tempIndex + 1 and tempIndex + 2, each
                ' padded to three digits.
                stringlistIndex = "00" & tempIndex
                stringlistIndex = stringlistIndex.Substring(stringlistIndex.Length - 3, 3)
                nextIndex = "00" & (tempIndex + 1)
                nextIndex = nextIndex.Substring(nextIndex.Length - 3, 3)
                nextItemIndex = "00" & (tempIndex + 2)
                nextItemIndex = nextItemIndex.Substring(nextItemIndex.Length - 3, 3)

                If (itemCommand = "Press Key") Then
                    SerialPort.Write(stringlistIndex + "001" & ";") 'Press Key
                    System.Threading.Thread.Sleep(20)
                    ' If no name matches, code 0 is sent as 000. If a name appears more than once,
                    ' the last match wins.
                    Key = "0"
                    For j = 0 To ArrayKeyName.Length - 1
                        If ArrayKeyName(j) = itemData Then
                            Key = ArrayKeyCode(j)
                        End If
                    Next
                    KeyCode = "00" & Key
                    SerialPort.Write(nextIndex & KeyCode.Substring(KeyCode.Length - 3, 3) & ";") 'Write Keyの場合
                    System.Threading.Thread.Sleep(20)
                    ' Press Key and Release Key always send 000 in their third slot.
                    SerialPort.Write(nextItemIndex + "000" & ";") 'aChar
                    System.Threading.Thread.Sleep(20)
                    'aChar　となっている部分は整数00-255
                End If

                If (itemCommand = "Release Key") Then
                    SerialPort.Write(stringlistIndex + "002" & ";") 'Release Key
                    System.Threading.Thread.Sleep(20)

                    Key = "0"
                    For j = 0 To ArrayKeyName.Length - 1
                        If ArrayKeyName(j) = itemData Then
                            Key = ArrayKeyCode(j)
                        End If
                    Next
                    KeyCode = "00" & Key

                    SerialPort.Write(nextIndex & KeyCode.Substring(KeyCode.Length - 3, 3) & ";") 'Write Keyの場合
                    System.Threading.Thread.Sleep(20)
                    SerialPort.Write(nextItemIndex + "000" & ";") 'aChar
                    System.Threading.Thread.Sleep(20)
                    'aChar　となっている部分は整数00-255
                End If


                If (itemCommand = "Write Key") Then
                    SerialPort.Write(stringlistIndex + "003" & ";") 'write Key
                    System.Threading.Thread.Sleep(20)

                    Key = "0"
                    For j = 0 To ArrayKeyName.Length - 1
                        If ArrayKeyName(j) = itemData Then
                            Key = ArrayKeyCode(j)
                        End If
                    Next
                    KeyCode = "00" & Key

                    ' The third slot for Write Key is the release wait, which its LostFocus
                    ' handler keeps at 255 or below.
                    nextItemWaitIndex = "00" + ReleaseWaitText.Text

                    SerialPort.Write(nextIndex & KeyCode.Substring(KeyCode.Length - 3, 3) & ";") 'ButtonPress
                    System.Threading.Thread.Sleep(20)
                    SerialPort.Write(nextItemIndex + nextItemWaitIndex.Substring(nextItemWaitIndex.Length - 3, 3) & ";") 'WaitTime
                    System.Threading.Thread.Sleep(20)

                End If

                If (itemCommand = "Wait msec") Then
                    SerialPort.Write(stringlistIndex + "004" & ";") 'Wait msec
                    System.Threading.Thread.Sleep(20)

                    ' itemData is text here and is compared as a number. Values under 255 are sent
                    ' as they are, with 001 in the third field. From 255 up, the second field is
                    ' the value divided by 255, rounded down and padded to three digits, with 255 in
                    ' the third field; 600 gives 002 and 255.
                    If itemData < 255 Then
                        ' The text itself is padded, so "42" is sent as 042 and its third slot is
                        ' 001.
                        stringNextIndex = "00" + itemData
                        SerialPort.Write(nextIndex & stringNextIndex.Substring(stringNextIndex.Length - 3, 3) & ";") 'msec
                        System.Threading.Thread.Sleep(20)
                        SerialPort.Write(nextItemIndex + "001" & ";") 'sec
                        System.Threading.Thread.Sleep(20)
                    Else
                        SerialPort.Write(nextIndex & Math.Floor(Int32.Parse(itemData) / 255).ToString("000") & ";") 'msec
                        System.Threading.Thread.Sleep(20)
                        SerialPort.Write(nextItemIndex + "255" & ";") 'sec
                        System.Threading.Thread.Sleep(20)
                    End If

                End If

                If (itemCommand = "Wait sec") Then
                    SerialPort.Write(stringlistIndex + "005" & ";") 'Wait sec
                    System.Threading.Thread.Sleep(20)

                    ' Uses the same encoding as Wait msec, described above.
                    If itemData < 255 Then
                        stringNextIndex = "00" + itemData
                        SerialPort.Write(nextIndex & stringNextIndex.Substring(stringNextIndex.Length - 3, 3) & ";") 'msec
                        System.Threading.Thread.Sleep(20)
                        SerialPort.Write(nextItemIndex + "001" & ";") 'sec
                        System.Threading.Thread.Sleep(20)
                    Else
                        SerialPort.Write(nextIndex & Math.Floor(Int32.Parse(itemData) / 255).ToString("000") & ";") 'msec
                        System.Threading.Thread.Sleep(20)
                        SerialPort.Write(nextItemIndex + "255" & ";") 'sec
                        System.Threading.Thread.Sleep(20)
                    End If
                End If

                If (itemCommand = "Macro") Then
                    'MacroName照合
                    If (itemData = "Macro.1") Then aChar = "000"
                    If (itemData = "Macro.2") Then aChar = "001"
                    If (itemData = "Macro.3") Then aChar = "002"
                    If (itemData = "Macro.4") Then aChar = "003"
                    If (itemData = "Macro.5") Then aChar = "004"
                    If (itemData = "Macro.6") Then aChar = "005"
                    If (itemData = "Macro.7") Then aChar = "006"
                    If (itemData = "Macro.8") Then aChar = "007"
                    If (itemData = "Macro.9") Then aChar = "008"
                    If (itemData = "Macro.10") Then aChar = "009"
                    If (itemData = "Macro.11") Then aChar = "010"
                    If (itemData = "Macro.12") Then aChar = "011"

                    SerialPort.Write(stringlistIndex + "006" & ";") 'Macro
                    System.Threading.Thread.Sleep(20)
                    SerialPort.Write(nextIndex + aChar & ";") 'chara 000 to 011
                    System.Threading.Thread.Sleep(20)
                    SerialPort.Write(nextItemIndex + "000" & ";") 'aChar
                    System.Threading.Thread.Sleep(20)
                End If
                ' Each row uses three slots, so the next row starts three slots further on, and
                ' the stop marker follows the last row.
                tempIndex += 3
            Next

            'ストップ
            stringlistIndex = "00" & tempIndex
            stringlistIndex = stringlistIndex.Substring(stringlistIndex.Length - 3, 3)
            ' The stop message uses the slot right after the last row, with value 000.
            SerialPort.Write(stringlistIndex + "000" & ";")

            System.Threading.Thread.Sleep(20)

            MsgBox("Macro written.")

        Catch ex As Exception
            ' Messages already written before the failure are not undone.
            MsgBox("Connection Error!")

        End Try

    End Sub

    Private Sub IterationNumber_LostFocus(sender As Object, e As RoutedEventArgs) Handles IterationNumber.LostFocus
        If (IsNumeric(IterationNumber.Text)) Then
            ' Fractions are truncated, so "3.9" becomes 3. Non-numeric text becomes 1. No upper
            ' limit is applied here, and MacroFlash sends only the last three digits.
            IterationNumber.Text = Int32.Parse(Math.Floor(Single.Parse(IterationNumber.Text)))
        Else
            IterationNumber.Text = 1
        End If
    End Sub

    Private Sub WriteMacro1_Click(sender As Object, e As RoutedEventArgs) Handles WriteMacro1.Click
        ' Each button passes its own fixed start slot to MacroFlash and then saves to a fixed
        ' "Macro#NN" file. MacroFlash catches its own errors, so the save runs even when the write
        ' to the device fails.
        Call MacroFlash(0)
        Call MacroSaveFunction("Macro#01")
    End Sub

    Private Sub WriteMacro2_Click(sender As Object, e As RoutedEventArgs) Handles WriteMacro2.Click
        Call MacroFlash(50)
        Call MacroSaveFunction("Macro#02")
    End Sub

    Private Sub WriteMacro3_Click(sender As Object, e As RoutedEventArgs) Handles WriteMacro3.Click
        Call MacroFlash(300)
        Call MacroSaveFunction("Macro#03")
    End Sub

    Private Sub WriteMacro4_Click(sender As Object, e As RoutedEventArgs) Handles WriteMacro4.Click
        Call MacroFlash(350)
        Call MacroSaveFunction("Macro#04")
    End Sub

    Private Sub WriteMacro5_Click(sender As Object, e As RoutedEventArgs) Handles WriteMacro5.Click
        Call MacroFlash(450)
        Call MacroSaveFunction("Macro#05")
    End Sub

    Private Sub WriteMacro6_Click(sender As Object, e As RoutedEventArgs) Handles WriteMacro6.Click
        Call MacroFlash(550)
        Call MacroSaveFunction("Macro#06")
    End Sub

    Private Sub WriteMacro7_Click(sender As Object, e As RoutedEventArgs) Handles WriteMacro7.Click
        Call MacroFlash(600)
        Call MacroSaveFunction("Macro#07")
    End Sub

    Private Sub WriteMacro8_Click(sender As Object, e As RoutedEventArgs) Handles WriteMacro8.Click
        Call MacroFlash(650)
        Call MacroSaveFunction("Macro#08")
    End Sub

    Private Sub WriteMacro9_Click(sender As Object, e As RoutedEventArgs) Handles WriteMacro9.Click
        Call MacroFlash(700)
        Call MacroSaveFunction("Macro#09")
    End Sub

    Private Sub WriteMacro10_Click(sender As Object, e As RoutedEventArgs) Handles WriteMacro10.Click
        Call MacroFlash(750)
        Call MacroSaveFunction("Macro#10")
    End Sub

    Private Sub WriteMacro11_Click(sender As Object, e As RoutedEventArgs) Handles WriteMacro11.Click
        Call MacroFlash(800)
        Call MacroSaveFunction("Macro#11")
    End Sub

    Private Sub WriteMacro12_Click(sender As Object, e As RoutedEventArgs) Handles WriteMacro12.Click
        Call MacroFlash(850)
        Call MacroSaveFunction("Macro#12")
    End Sub

    Private Sub ReleaseWaitText_LostFocus(sender As Object, e As RoutedEventArgs) Handles ReleaseWaitText.LostFocus
        If (IsNumeric(ReleaseWaitText.Text)) Then
            ' Fractions are truncated and values above 255 become 255, keeping the value within
            ' the three-digit slot MacroFlash sends. Non-numeric text becomes 10.
            ReleaseWaitText.Text = Int32.Parse(Math.Floor(Single.Parse(ReleaseWaitText.Text)))
            If (Int32.Parse(ReleaseWaitText.Text)) > 255 Then
                ReleaseWaitText.Text = 255
            End If
        Else
            ReleaseWaitText.Text = 10
        End If
    End Sub

End Class
