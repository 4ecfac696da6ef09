' A dialog for choosing a key assignment: one main key plus up to two combination keys, shown as
' text such as "Ctrl + Shift + A". The constructor stores the starting keys, relabels the
' on-screen buttons for the given layout name and shows the current assignment. Click handlers
' change the three key fields, and each change ends with DisplayAssinedKey redrawing the label
' from them. The two combination handlers check the label text, not the fields, before accepting a
' key. OK and Cancel report the outcome through DialogResult.
Partial Public Class KeyBoard
    ''' <summary>
    ''' Main key; an empty string means no main key is set. The two fields below hold the first and
    ''' second combination keys, also empty when unset.
    ''' </summary>
    Dim keyPrimary As String
    Dim keySecondary As String
    Dim keySecondary2 As String
    Dim keyboardLayout As String

    ''' <summary>
    ''' The Object arguments are converted to String on assignment. InitializeComponent must run
    ''' before Localize and DisplayAssinedKey, because both set properties on named controls that it
    ''' creates.
    ''' </summary>
    Public Sub New(ByVal dataPrimary As Object, dataSecondary As Object, dataSecondary2 As Object, localLayout As Object)
        ' 設計のサポートで必要な場合があります。
        InitializeComponent()
        keyPrimary = dataPrimary
        keySecondary = dataSecondary
        keySecondary2 = dataSecondary2
        keyboardLayout = localLayout
        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Localize()
        DisplayAssinedKey()
    End Sub

    ''' <summary>
    ''' Sets the caption of each key button for the layout name. An unrecognised name leaves the
    ''' XAML captions unchanged. Button_Click and the combination handlers store a button's Content
    ''' as the key name, so these captions also decide which key strings get assigned.
    ''' </summary>
    Sub Localize()

        If keyboardLayout = "qwerty" Then
            key1.Content = "1"
            key2.Content = "2"
            key3.Content = "3"
            key4.Content = "4"
            key5.Content = "5"
            key6.Content = "6"
            key7.Content = "7"
            key8.Content = "8"
            key9.Content = "9"
            key0.Content = "0"
            keyminus.Content = "-"
            keyq.Content = "q"
            keyw.Content = "w"
            keyy.Content = "y"
            keya.Content = "a"
            keysemi.Content = ";"
            keycolon.Content = ":"
            keyz.Content = "z"
            keym.Content = "m"
            keycomma.Content = ","
            keydot.Content = "."
            keyslash.Content = "/"
            keyplus.Content = "+"
            keybackslash.Content = "\"
            keysquarebracketopen.Content = "["
            keysquarebracketclose.Content = "]"
            keyanglebracketopen.Content = "<"
            keyanglebracketclose.Content = ">"
            keyequal.Content = "="
            ' The tilde and back-quote buttons are made visible here because other branches hide
            ' them. The caption is set after the Visibility change.
            keyTilde.Visibility = Visibility.Visible
            keyTilde.Content = "～"
            keyBackQuatation.Visibility = Visibility.Visible
            keyBackQuatation.Content = "｀"
            keyDoubleQuatation.Content = "''"
            keySingleQuatation.Content = "'"

        ElseIf keyboardLayout = "qwerty-jis" Then

            key1.Content = "1"
            key2.Content = "2"
            key3.Content = "3"
            key4.Content = "4"
            key5.Content = "5"
            key6.Content = "6"
            key7.Content = "7"
            key8.Content = "8"
            key9.Content = "9"
            key0.Content = "0"
            keyminus.Content = "-"
            keyq.Content = "q"
            keyw.Content = "w"
            keyy.Content = "y"
            keya.Content = "a"
            keysemi.Content = ";"
            keycolon.Content = "+"
            keyz.Content = "z"
            keym.Content = "m"
            keycomma.Content = ","
            keydot.Content = "."
            keyslash.Content = "/"
            keyplus.Content = "~"
            keybackslash.Content = "]"
            keysquarebracketopen.Content = "@"
            keysquarebracketclose.Content = "["
            keyanglebracketopen.Content = "<"
            keyanglebracketclose.Content = ">"
            keyequal.Content = "^"
            ' In this layout both extra buttons are hidden, so they cannot be clicked. Their
            ' captions are left untouched.
            keyTilde.Visibility = Visibility.Hidden
            keyBackQuatation.Visibility = Visibility.Hidden
            keyDoubleQuatation.Content = "*"
            keySingleQuatation.Content = ":"

        ElseIf keyboardLayout = "qwertz" Then
            key1.Content = "1"
            key2.Content = "2"
            key3.Content = "3"
            key4.Content = "4"
            key5.Content = "5"
            key6.Content = "6"
            key7.Content = "7"
            key8.Content = "8"
            key9.Content = "9"
            key0.Content = "0"
            keyminus.Content = "ß"
            keyq.Content = "q"
            keyw.Content = "w"
            ' The buttons named keyy and keyz swap captions in this layout: keyy shows "z" and
            ' keyz shows "y".
            keyy.Content = "z"
            keya.Content = "a"
            keysemi.Content = "ö"
            keycolon.Content = "ä"
            keyz.Content = "y"
            keym.Content = "m"
            keycomma.Content = ","
            keydot.Content = "."
            keyslash.Content = "-"
            keyplus.Content = "`"
            keybackslash.Content = "#"
            keysquarebracketopen.Content = "ü"
            keysquarebracketclose.Content = "+"
            keyanglebracketopen.Content = ";"
            keyanglebracketclose.Content = ":"
            keyequal.Content = "="
            keyTilde.Visibility = Visibility.Hidden
            keyBackQuatation.Visibility = Visibility.Visible
            keyBackQuatation.Content = "²"
            keyDoubleQuatation.Content = "%"
            keySingleQuatation.Content = "M"

        ElseIf keyboardLayout = "azerty" Then

            key1.Content = "&"
            key2.Content = "é"
            ' In VB a doubled quote inside a literal stands for one character, so this caption is
            ' a single double-quote mark.
            key3.Content = """"
            key4.Content = "'"
            key5.Content = "("
            key6.Content = "-"
            key7.Content = "è"
            key8.Content = "_"
            key9.Content = "ç"
            key0.Content = "à"
            keyminus.Content = ")"
            keyq.Content = "a"
            keyw.Content = "z"
            keyy.Content = "y"
            keya.Content = "q"
            keysemi.Content = "m"
            keycolon.Content = "ù"
            keyz.Content = "w"
            keym.Content = ","
            keycomma.Content = ";"
            keydot.Content = ":"
            keyslash.Content = "!"
            keyplus.Content = "+"
            keybackslash.Content = "*"
            keysquarebracketopen.Content = "^"
            keysquarebracketclose.Content = "$"
            keyanglebracketopen.Content = "."
            keyanglebracketclose.Content = "/"
            keyequal.Content = "´"
            keyTilde.Visibility = Visibility.Visible
            keyTilde.Content = "°"
            keyBackQuatation.Visibility = Visibility.Visible
            keyBackQuatation.Content = "^"
            keyDoubleQuatation.Content = "Ä"
            keySingleQuatation.Content = "Ö"
        End If

    End Sub

    ''' <summary>
    ''' Builds the label from the fields. If keyPrimary is "A" and keySecondary is "Ctrl", the label
    ''' is "Ctrl + A". If keySecondary2 is also "Shift", it becomes "Ctrl + Shift + A". When
    ''' keySecondary is empty, keySecondary2 is ignored and only the main key is shown.
    ''' </summary>
    Sub DisplayAssinedKey()
        If keySecondary = "" Then
            AssignedKeyLabel.Content = keyPrimary
        ElseIf keySecondary2 = "" Then
            AssignedKeyLabel.Content = keySecondary & " + " & keyPrimary
        Else
            AssignedKeyLabel.Content = keySecondary & " + " & keySecondary2 & " + " & keyPrimary
        End If
    End Sub

    ''' <summary>
    ''' The clicked button's caption becomes the new main key. Both combination keys are cleared, so
    ''' an earlier combination never carries over to a new main key.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        keyPrimary = CType(sender, Button).Content
        keySecondary = ""
        keySecondary2 = ""
        DisplayAssinedKey()
    End Sub

    Private Sub Pad_Click(sender As Object, e As RoutedEventArgs)
        ' Prefixes the caption to tell these keys apart from keys with the same caption. For
        ' example, a caption of "1" is stored as "Pad1".
        keyPrimary = "Pad" & CType(sender, Button).Content
        keySecondary = ""
        keySecondary2 = ""
        DisplayAssinedKey()
    End Sub

    Private Sub NumPad_Click(sender As Object, e As RoutedEventArgs)
        ' Same as Pad_Click, but with the prefix "Num". For example, "5" becomes "Num5".
        keyPrimary = "Num" & CType(sender, Button).Content
        keySecondary = ""
        keySecondary2 = ""
        DisplayAssinedKey()
    End Sub

    ''' <summary>
    ''' Sets or replaces the first combination key and leaves keySecondary2 as it is. Mouse-function
    ''' main keys are refused first. An empty label means no main key exists yet.
    ''' </summary>
    Private Sub Combination_Click(sender As Object, e As RoutedEventArgs)

        If keyPrimary = "L-Click" Or keyPrimary = "M-Click" Or keyPrimary = "R-Click" Or keyPrimary = "WheelFwd" Or keyPrimary = "WheelBwd" Then
            MsgBox("Cannnot apply for Mouse Functions.")
        ElseIf AssignedKeyLabel.Content = "" Then
            MsgBox("Select Main key first.")
        Else
            Dim newSecondary As String = CType(sender, Button).Content
            ' The whole label can equal the new key only when the label is just the main key.
            If AssignedKeyLabel.Content = newSecondary Then
                MsgBox("Same as Main key.")
            ElseIf AssignedKeyLabel.Content.IndexOf(newSecondary) <> -1 Then
                MsgBox("Same key included.")
            Else
                keySecondary = newSecondary
                DisplayAssinedKey()
            End If
        End If
    End Sub

    Private Sub Combination2_Click(sender As Object, e As RoutedEventArgs)
        If AssignedKeyLabel.Content = "" Then
            MsgBox("Select Main key first.")
        ElseIf AssignedKeyLabel.Content.IndexOf(" + ") = -1 Then
            MsgBox("Select Combination Key1 first")
        Else
            Dim newSecondary2 As String = CType(sender, Button).Content
            ' Like the first combination check, this searches the label text, so a key already
            ' used as the main key or the first combination key is refused.
            If AssignedKeyLabel.Content.IndexOf(newSecondary2) <> -1 Then
                MsgBox("Same key included.")
            Else
                keySecondary2 = newSecondary2
                DisplayAssinedKey()
            End If
        End If

    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' True tells the code that opened this dialog with ShowDialog to accept the chosen keys.
        DialogResult = True
        Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        ' False tells the caller to discard the changes.
        DialogResult = False
        Close()
    End Sub

    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearButton.Click
        ' Emptying all three fields leaves an empty label. The combination handlers treat an empty
        ' label as "no main key", so they refuse input until a main key is picked again.
        keyPrimary = ""
        keySecondary = ""
        keySecondary2 = ""
        DisplayAssinedKey()
    End Sub
End Class
