' Stand-in (stubs/) for Xceed's DateTimePicker of the Extended WPF Toolkit, which no registry serves:
' a text box that shows and reads the date and time, and a button that opens a calendar. It has only
' what the program's XAML and code use.
<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>

Public Enum DateTimeFormat
    ''' <summary>The culture's full date and time pattern ("F").</summary>
    FullDateTime
    ''' <summary>FormatString is the pattern.</summary>
    Custom
End Enum

Public Class DateTimePicker
    Inherits UserControl

    Private ReadOnly txtValue As New TextBox With {.VerticalContentAlignment = VerticalAlignment.Center}
    Private ReadOnly btnCalendar As New Button With {.Content = "▼", .Width = 20}
    Private ReadOnly calendar As New Calendar
    Private ReadOnly popupCalendar As New Popup With {.StaysOpen = False, .Child = calendar}
    Private _value As Date?
    Private _format As DateTimeFormat = DateTimeFormat.FullDateTime
    Private _formatString As String = ""

    Public Event ValueChanged As RoutedPropertyChangedEventHandler(Of Object)

    ''' <summary>Closes the calendar when a day is picked.</summary>
    Public Property AutoCloseCalendar As Boolean
    ''' <summary>Up and down arrow keys in the text move the value by one day.</summary>
    Public Property AllowSpin As Boolean = True

    Public Sub New()
        Dim panel As New DockPanel
        DockPanel.SetDock(btnCalendar, Dock.Right)
        DockPanel.SetDock(popupCalendar, Dock.Right)
        panel.Children.Add(btnCalendar)
        panel.Children.Add(popupCalendar)
        panel.Children.Add(txtValue)
        popupCalendar.PlacementTarget = txtValue
        Content = panel
        ' Focus() on the picker takes the focus from the field edited last, as callers expect.
        Focusable = True
        AddHandler btnCalendar.Click, AddressOf btnCalendar_Click
        AddHandler calendar.SelectedDatesChanged, AddressOf calendar_SelectedDatesChanged
        AddHandler txtValue.LostFocus, Sub() readText()
        AddHandler txtValue.PreviewKeyDown, AddressOf txtValue_PreviewKeyDown
    End Sub

    Public Property Value As Date?
        Get
            Return _value
        End Get
        Set(newValue As Date?)
            Dim oldValue As Date? = _value
            _value = newValue
            showValue()
            If Not Nullable.Equals(oldValue, newValue) Then
                RaiseEvent ValueChanged(Me, New RoutedPropertyChangedEventArgs(Of Object)(oldValue, newValue))
            End If
        End Set
    End Property

    Public Property Format As DateTimeFormat
        Get
            Return _format
        End Get
        Set(f As DateTimeFormat)
            _format = f
            showValue()
        End Set
    End Property

    Public Property FormatString As String
        Get
            Return _formatString
        End Get
        Set(s As String)
            _formatString = s
            showValue()
        End Set
    End Property

    Private Function pattern() As String
        If Format = DateTimeFormat.Custom AndAlso Not String.IsNullOrEmpty(FormatString) Then Return FormatString
        Return "F"
    End Function

    Private Sub showValue()
        txtValue.Text = If(_value.HasValue, _value.Value.ToString(pattern()), "")
    End Sub

    ''' <summary>
    ''' Reads the typed text in the shown pattern, else in any form the culture knows; empty text
    ''' clears the value, and text that is no date brings the last value back.
    ''' </summary>
    Private Sub readText()
        Dim parsed As Date
        If txtValue.Text.Trim = "" Then
            Value = Nothing
        ElseIf Date.TryParseExact(txtValue.Text, pattern(), Nothing, Globalization.DateTimeStyles.None, parsed) OrElse
               Date.TryParse(txtValue.Text, parsed) Then
            Value = parsed
        Else
            showValue()
        End If
    End Sub

    Private Sub txtValue_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Return Then
            readText()
        ElseIf AllowSpin AndAlso (e.Key = Key.Up OrElse e.Key = Key.Down) Then
            readText()
            Value = If(Value, Date.Now).AddDays(If(e.Key = Key.Up, 1, -1))
            e.Handled = True
        End If
    End Sub

    Private Sub btnCalendar_Click(sender As Object, e As RoutedEventArgs)
        calendar.DisplayDate = If(Value, Date.Today)
        popupCalendar.IsOpen = True
    End Sub

    ''' <summary>The picked day keeps the time of day of the value.</summary>
    Private Sub calendar_SelectedDatesChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not calendar.SelectedDate.HasValue Then Return
        Value = calendar.SelectedDate.Value.Date + If(Value, Date.Now).TimeOfDay
        If AutoCloseCalendar Then popupCalendar.IsOpen = False
    End Sub
End Class
