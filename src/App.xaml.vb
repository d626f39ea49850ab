''' <summary>
''' Empty application class that adds no code to the WPF application it declares.
''' </summary>
Class Application

End Class
