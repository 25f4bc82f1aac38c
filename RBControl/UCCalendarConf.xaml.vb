''' <summary>
''' The options page of the calendar. The calendar (RBCalendar.ucMonthView, CalendarManager) reads
''' no setting from the config, so the page only says so and there is nothing to store.
''' </summary>
Public Class UCCalendarConf
    Public Sub saveConfig()
    End Sub
End Class
