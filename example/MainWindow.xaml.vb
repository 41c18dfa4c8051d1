''' <summary>
''' Window class that shows an error message by putting it in ErrorText.
''' </summary>
Class MainWindow

    Private Sub ShowError(ByVal ErrorMessage As String)
        ' Each call replaces the previous message rather than adding to it.
        ErrorText.Text = ErrorMessage
    End Sub

End Class
