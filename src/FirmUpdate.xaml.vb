' Lets the user choose a firmware hex file for a given port and wait time. The constructor stores
' both values and fills the list from the firmware folder under the working directory. Selecting
' an item records its name, and OK closes the dialog with DialogResult True only once a name is
' chosen.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Public Class FirmUpdate

    Dim PortName As String
    Dim WaitTime As Integer
    Dim filePath As String = ""


    Sub New(PortNameFrom, WaitTimeFrom)
        InitializeComponent()

        PortName = PortNameFrom
        WaitTime = WaitTimeFrom

        'hex files
        HexFileLoad()
    End Sub

    Sub HexFileLoad()
        Dim dir As String
        Dim fName() As String

        dir = Directory.GetCurrentDirectory()
        fName = Directory.GetFiles(dir, "firmware/OBDEZA-Delta*.hex")

        HexList.Items.Clear()

        For Each file In fName
            HexList.Items.Add(Path.GetFileName(file))
        Next
    End Sub

    Private Sub ButtonOk_Click(sender As Object, e As RoutedEventArgs) Handles ButtonOk.Click
        If filePath = "" Then
            MsgBox("Please select target file.")
            Return
        Else
            DialogResult = True
            Me.Close()
        End If
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Me.Close()
    End Sub

    Private Sub HexList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles HexList.SelectionChanged
        ' Stores the bare file name rather than a full path. A cleared selection gives an empty
        ' string, which ButtonOk_Click rejects.
        filePath = CStr(HexList.SelectedItem)
    End Sub
End Class
