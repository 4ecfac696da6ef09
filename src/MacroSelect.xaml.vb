Imports System.Windows
Imports System.Windows.Input

Public Class MacroSelect
    Dim screenWidth As Integer = SystemParameters.PrimaryScreenWidth
    Dim screenHeight As Integer = SystemParameters.PrimaryScreenHeight
    Public Sub New()
        InitializeComponent()
        ' Set the size of the return window
        System.Windows.Application.Current.MainWindow = Me
        ' get the screen size
        If System.Windows.Application.Current.MainWindow.Height > screenHeight Then
            ' The window is shrunk to fit the primary screen.
            System.Windows.Application.Current.MainWindow.Height = screenHeight
        End If
        If System.Windows.Application.Current.MainWindow.Width > screenWidth Then
            System.Windows.Application.Current.MainWindow.Width = screenWidth
        End If
        ' Load the macro file
        MacroFileLoad()
    End Sub
    Sub MacroFileLoad()
        ' Get the macro file name
        Dim MacroFiles() As String = System.IO.Directory.GetFiles(System.IO.Directory.GetCurrentDirectory(), "macro\Macro#*.mcr")

        ' Display the macro file name
        MacroList.Items.Clear()
        ' Only bare file names are listed. The click handler reopens them under "macro" in the
        ' current directory, so that directory must not change in between.
        For Each MacroFile As String In MacroFiles
            MacroList.Items.Add(System.IO.Path.GetFileName(MacroFile))
        Next
    End Sub

    Private Sub MacroList_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles MacroList.MouseUp
        'check the macro file.
        If MacroList.SelectedItem = "" Then
            Exit Sub
        End If
        'read the macro file
        Dim sr As New System.IO.StreamReader(System.IO.Directory.GetCurrentDirectory & "\macro\" & MacroList.SelectedItem.ToString)
        Dim line_count As Integer = 0

        '- first line is the header that Macro.MacroSaveFunction writes
        '- second line is the number of iterations
        If sr.ReadLine <> "MH-Beta" Then
            MsgBox("The Macro file is not for this device.")
            sr.Close()
            Exit Sub
        End If
        LabelIteration.Content = "Iteration : " & sr.ReadLine

        '- third line is the mode
        '1:alternating 0:momentary
        Dim mode = sr.ReadLine
        If mode = "1" Then
            LabelMode.Content = "Mode : Alternate"
        ElseIf mode = "0" Then
            LabelMode.Content = "Mode : Momentary"
        Else
            ' Any other value, including a file that ends before this line, is shown as Alternate.
            LabelMode.Content = "Mode : Alternate"
        End If

        ' The fourth line is read and discarded, so the step list starts at the fifth line.
        sr.ReadLine()

        'add a starting item to the list box
        ConfigurationList.Items.Clear()
        ConfigurationList.Items.Add("Start Macro")
        'read the macro file
        'until the end of the file or line count = 15
        '15 is the limit of button input
        While sr.EndOfStream = False
            line_count += 1
            ' Only up to 15 step lines are listed after "Start Macro". Any later lines are left
            ' unread.
            If line_count <= 15 Then
                'add the item to the list box
                ConfigurationList.Items.Add(sr.ReadLine)
            Else
                Exit While
            End If
        End While

        'close the file
        sr.Close()

        'adjust the macro file number; a file outside the twelve slots leaves no name
        LabelMacroName.Content = ""
        If MacroList.SelectedItem = "Macro#01.mcr" Then
            LabelMacroName.Content = "Macro.1"
        End If
        If MacroList.SelectedItem = "Macro#02.mcr" Then
            LabelMacroName.Content = "Macro.2"
        End If
        If MacroList.SelectedItem = "Macro#03.mcr" Then
            LabelMacroName.Content = "Macro.3"
        End If
        If MacroList.SelectedItem = "Macro#04.mcr" Then
            LabelMacroName.Content = "Macro.4"
        End If
        If MacroList.SelectedItem = "Macro#05.mcr" Then
            LabelMacroName.Content = "Macro.5"
        End If
        If MacroList.SelectedItem = "Macro#06.mcr" Then
            LabelMacroName.Content = "Macro.6"
        End If
        If MacroList.SelectedItem = "Macro#07.mcr" Then
            LabelMacroName.Content = "Macro.7"
        End If
        If MacroList.SelectedItem = "Macro#08.mcr" Then
            LabelMacroName.Content = "Macro.8"
        End If
        If MacroList.SelectedItem = "Macro#09.mcr" Then
            LabelMacroName.Content = "Macro.9"
        End If
        If MacroList.SelectedItem = "Macro#10.mcr" Then
            LabelMacroName.Content = "Macro.10"
        End If
        If MacroList.SelectedItem = "Macro#11.mcr" Then
            LabelMacroName.Content = "Macro.11"
        End If
        If MacroList.SelectedItem = "Macro#12.mcr" Then
            LabelMacroName.Content = "Macro.12"
        End If

    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' Setting DialogResult requires the window to have been opened with ShowDialog.
        DialogResult = True
        Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        ' Cancel clears the name so the label holds no choice once the dialog closes.
        LabelMacroName.Content = ""
        DialogResult = False
        Close()
    End Sub
End Class
