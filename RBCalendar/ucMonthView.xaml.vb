Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports RBControl

''' <summary>
''' One month as six weeks of days, Monday first, with each appointment on the day it starts.
''' The owner sets appointmentList again when the month changes.
''' </summary>
Public Class ucMonthView
    Public Event DisplayMonthChanged(e As MonthChangedEventArgs)

    Private _displayStartDate As Date = New Date(Date.Today.Year, Date.Today.Month, 1)
    Private _appointmentList As New List(Of Appointment)

    Public Sub New()
        InitializeComponent()
        showMonth()
    End Sub

    ''' <summary>The first day of the month shown; any day given stands for its month.</summary>
    Public Property DisplayStartDate As Date
        Get
            Return _displayStartDate
        End Get
        Set(value As Date)
            _displayStartDate = New Date(value.Year, value.Month, 1)
            showMonth()
        End Set
    End Property

    Public Property appointmentList As List(Of Appointment)
        Get
            Return _appointmentList
        End Get
        Set(value As List(Of Appointment))
            _appointmentList = If(value, New List(Of Appointment))
            showMonth()
        End Set
    End Property

    Private Sub showMonth()
        txtMonth.Text = _displayStartDate.ToString("MMMM yyyy")
        gridDays.Children.Clear()
        ' DayOfWeek counts from Sunday; shifted so that Monday is the first column.
        Dim day As Date = _displayStartDate.AddDays(-((CInt(_displayStartDate.DayOfWeek) + 6) Mod 7))
        For i As Integer = 1 To 42
            Dim cell As New StackPanel
            cell.Children.Add(New TextBlock With {
                .Text = day.Day.ToString,
                .FontWeight = If(day = Date.Today, FontWeights.Bold, FontWeights.Normal),
                .Foreground = If(day.Month = _displayStartDate.Month, Brushes.Black, Brushes.Gray)})
            Dim current As Date = day
            For Each apt In _appointmentList.Where(Function(a) a.startTime.HasValue AndAlso a.startTime.Value.Date = current).OrderBy(Function(a) a.startTime.Value)
                cell.Children.Add(New TextBlock With {
                    .Text = apt.startTime.Value.ToString("HH:mm") & " " & apt.subject,
                    .TextTrimming = TextTrimming.CharacterEllipsis,
                    .ToolTip = apt.subject & Environment.NewLine & apt.details,
                    .Background = Brushes.LightGreen})
            Next
            gridDays.Children.Add(New Border With {.BorderBrush = Brushes.LightGray, .BorderThickness = New Thickness(0.5), .Child = cell})
            day = day.AddDays(1)
        Next
    End Sub

    Private Sub btnPreviousMonth_Click(sender As Object, e As RoutedEventArgs) Handles btnPreviousMonth.Click
        changeMonth(-1)
    End Sub

    Private Sub btnNextMonth_Click(sender As Object, e As RoutedEventArgs) Handles btnNextMonth.Click
        changeMonth(1)
    End Sub

    Private Sub changeMonth(months As Integer)
        DisplayStartDate = _displayStartDate.AddMonths(months)
        RaiseEvent DisplayMonthChanged(New MonthChangedEventArgs)
    End Sub
End Class

''' <summary>Raised after the month changed; the new month is the view's DisplayStartDate.</summary>
Public Class MonthChangedEventArgs
    Inherits EventArgs
End Class
