Imports System.Windows.Forms
Imports renveVel

Public Class ListBoxCallItemTests
    <Fact>
    Public Sub ListBoxShowsTheCallText()
        Using list As New ListBox()
            list.Items.Add(New ListBoxCallItem With {.Text = "Anruf von 0301234", .PhoneNumber = "0301234"})
            ' With no DisplayMember set, GetItemText gives the text the ListBox shows, so the item
            ' must display its Text, not its PhoneNumber.
            Assert.Equal("Anruf von 0301234", list.GetItemText(list.Items(0)))
        End Using
    End Sub
End Class
