Imports System.Windows

Public Class FirmUpdate
    Public Sub New(ByVal comPort As String, ByVal avrWait As Integer)
        InitializeComponent()
        ' The port is only shown here. FirmwareUpdate resets and flashes it once the dialog returns.
        LabelComPort.Content = "COM Port : " & comPort
        ' Load the firmware file
        HexFileLoad()
    End Sub
    Sub HexFileLoad()
        ' FirmwareLoad downloads into the firmware folder, and FirmwareUpdate flashes
        ' "firmware\" and the bare file name listed here.
        Dim HexFiles() As String = System.IO.Directory.GetFiles(System.IO.Directory.GetCurrentDirectory(), "firmware\*.hex")

        HexList.Items.Clear()
        For Each HexFile As String In HexFiles
            HexList.Items.Add(System.IO.Path.GetFileName(HexFile))
        Next
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' FirmwareUpdate needs a file name, so OK without a selection asks for one.
        If HexList.SelectedIndex = -1 Then
            MsgBox("Select firmware file")
            Exit Sub
        End If
        DialogResult = True
        Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        DialogResult = False
        Close()
    End Sub
End Class
