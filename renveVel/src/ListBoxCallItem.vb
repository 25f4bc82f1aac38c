''' <summary>
''' Pairs display text with a phone number; ToString returns only the text.
''' </summary>
Public Class ListBoxCallItem
    Public Property Text As String
    Public Property PhoneNumber As String

    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class
