' A WPF dialog for choosing a key binding. The constructor stores the incoming key, modifier and
' layout name, relabels the key buttons for that layout, and shows the current assignment.
' Clicking a key button replaces the key and clears the modifier. Clicking a modifier button adds
' it only when the key is a single character. OK and Cancel close the dialog with DialogResult set
' to True or False.
Imports System.Windows
Imports System.Windows.Controls

Public Class KeyBoard
    ''' <summary>
    ''' Holds the chosen key's caption. keySecondary holds the modifier caption, or "" for none, and
    ''' both feed DisplayAssinedKey.
    ''' </summary>
    Dim keyPrimary As String
    Dim keySecondary As String
    ''' <summary>
    ''' Selects which caption set Localize writes onto the buttons.
    ''' </summary>
    Dim keyboardLayout As String

    Public Sub New(dataPrimary As Object, dataSecondary As Object, localLayout As Object)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        keyPrimary = CStr(dataPrimary)
        keySecondary = CStr(dataSecondary)
        keyboardLayout = CStr(localLayout)

        ' Localize has to run after InitializeComponent because it writes to the named buttons
        ' that the call creates.
        Localize()
        DisplayAssinedKey()
    End Sub

    Public Sub Localize()
        ' Any layout other than these three exact strings leaves the buttons with their XAML
        ' captions.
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
            ' Buttons are named by their qwerty position, so here keyy shows "z" and keyz shows
            ' "y".
            keyy.Content = "z"
            keya.Content = "a"
            keysemi.Content = "ö"
            keycolon.Content = "ä"
            keyz.Content = "y"
            keym.Content = "m"
            keycomma.Content = ","
            keydot.Content = "."
            keyslash.Content = "-"

        ElseIf keyboardLayout = "azerty" Then
            key1.Content = "&"
            key2.Content = "é"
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

        End If
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        ' The button's caption becomes the key, so pressing key1 under azerty assigns "&". Any
        ' earlier modifier is dropped because it belonged to the old key.
        keyPrimary = DirectCast(sender, Button).Content
        keySecondary = ""
        DisplayAssinedKey()
    End Sub

    Private Sub Combination_Click(sender As Object, e As RoutedEventArgs)
        ' A modifier is accepted only on a single-character key, so captions such as "F1", "Space"
        ' or "L-Click" never take one.
        If keyPrimary.Length = 1 Then
            keySecondary = DirectCast(sender, Button).Content
            DisplayAssinedKey()
        End If
    End Sub

    Public Sub DisplayAssinedKey()
        ' An empty modifier shows the key alone.
        If keySecondary = "" Then
            AssignedKeyLabel.Content = keyPrimary
        Else
            ' For example, "L-Ctrl + a".
            AssignedKeyLabel.Content = keySecondary + " + " + keyPrimary
        End If

    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' True tells the code that opened the dialog that the shown assignment was accepted.
        DialogResult = True
        Me.Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        DialogResult = False
        Me.Close()
    End Sub
End Class
