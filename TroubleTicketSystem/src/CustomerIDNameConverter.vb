' WPF value converters and a row comparer for the trouble-ticket views, mostly answering each call
' by filtering an in-memory table with a Select expression built from the bound value. The
' database-backed converters each resolve their own TroubleTicketDB through DataBaseManager and
' query the Customer, State or Activity table. For state lookups the converter parameter supplies
' the StateGroup. StateIndexConverter is the only two-way converter, mapping a StateID to its
' GroupOrder and back; each other ConvertBack raises and catches an exception, logs it and returns
' Nothing. Exceptions inside the Try blocks are logged through LogManager and replaced by a
' fallback value.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports RBControl
Imports RBControl.ACLs
Imports RBControl.DBs

''' <summary>
''' gibt den CustomerName, ausgehend von der CustomerID zurück
''' </summary>
''' <remarks></remarks>
Public Class CustomerIDNameConverter
    Implements IValueConverter

    ''' <summary>
    ''' Resolved once per converter instance and reused by its later calls; every call still queries
    ''' the table afresh.
    ''' </summary>
    Private DataBase As TroubleTicketDB

    ''' <summary>
    ''' Maps a CustomerID to the Name1 of the matching Customer row, e.g. value 42 gives the filter
    ''' "CustomerID = 42".
    ''' </summary>
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If IsDBNull(value) Then Return String.Empty
            ' The database registered under TroubleTicketACL.RootNameSpace, fetched on the first call.
            If IsNothing(DataBase) Then DataBase = DataBaseManager.DataBase(TroubleTicketACL.RootNameSpace)
            '
            Dim rowSC() As DataRow = DataBase.getTable("Customer").Select("CustomerID = " & value)
            '
            If rowSC.Count > 0 Then
                ' If several rows share the CustomerID, only the first one returned by Select is
                ' used.
                Return rowSC(0).Item("Name1").ToString
            End If
            ' Reached when the filter matches no row, so an unknown ID shows this text rather than
            ' an empty cell.
            Return "Fehler!"
        Catch ex As Exception
            ' Example: a Nothing value is not DBNull, so the filter becomes "CustomerID = " and
            ' Select fails on it, ending here with "Lesefehler".
            LogManager.logError(ex, "Convert-CustomerNameConverter", True)
            Return "Lesefehler"
        End Try
    End Function

    ''' <summary>
    ''' One-way converter: the raised exception is caught at once, logged, and Nothing goes back to
    ''' the binding.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            Throw New NotImplementedException
        Catch ex As Exception
            LogManager.logError(ex, "ConvertBack-StateTextConverter", True)
            Return Nothing
        End Try
    End Function
End Class

''' <summary>
''' gibt den StateText, ausgehend von ParentStateID und StateID zurück
''' </summary>
''' <remarks></remarks>
Public Class StateTextConverter
    Implements IValueConverter

    Private DataBase As TroubleTicketDB

    ''' <summary>
    ''' Maps a StateID to its StateText within the group named by the parameter; parameter "A" and
    ''' value 3 give the filter "StateGroup = 'A' AND StateID = 3".
    ''' </summary>
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' Or evaluates both operands, so the parameter cast runs even for DBNull values; a
            ' DBNull value or an empty parameter gives an empty string.
            If IsDBNull(value) Or String.IsNullOrEmpty(CType(parameter, String)) Then Return String.Empty
            If IsNothing(DataBase) Then DataBase = DataBaseManager.DataBase(TroubleTicketACL.RootNameSpace)
            '
            Dim rowSC() As DataRow = DataBase.getTable("State").Select("StateGroup = '" & parameter & "' AND StateID = " & value, _
                                                                        "GroupOrder ASC") 'sortierung über Spalte!!
            '
            If rowSC.Count > 0 Then
                ' Rows come sorted by GroupOrder ascending, so with several matches the one with
                ' the lowest GroupOrder supplies the text.
                Return rowSC(0).Item("StateText").ToString
            End If
            Return "Kein Datensatz!"
        Catch ex As Exception
            ' A Nothing value leaves the filter ending in "StateID = ", which Select rejects, so
            ' it shows "Lesefehler" rather than an empty string.
            LogManager.logError(ex, "Convert-StateTextConverter", True)
            Return "Lesefehler"
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            Throw New NotImplementedException
        Catch ex As Exception
            LogManager.logError(ex, "ConvertBack-StateTextConverter", True)
            Return Nothing
        End Try
    End Function
End Class

''' <summary>
''' gibt den StateIndex, ausgehend von ParentStateID und StateText zurück
''' </summary>
''' <remarks></remarks>
Public Class StateIndexConverter
    Implements IValueConverter

    Private DataBase As TroubleTicketDB

    ''' <summary>
    ''' Maps a StateID to the GroupOrder of its row in the parameter's StateGroup; ConvertBack below
    ''' performs the reverse lookup with the same parameter.
    ''' </summary>
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If IsDBNull(value) Or String.IsNullOrEmpty(CType(parameter, String)) Then Return 0
            If IsNothing(DataBase) Then DataBase = DataBaseManager.DataBase(TroubleTicketACL.RootNameSpace)
            '
            Dim rowSC() As DataRow = DataBase.getTable("State").Select("StateGroup = '" & parameter & "' AND StateID = " & value, _
                                                                        "GroupOrder ASC") 'sortierung über Spalte!!
            If rowSC.Count > 0 Then
                ' The raw column value is returned as stored, without conversion to Integer.
                Return rowSC(0).Item("GroupOrder")
            End If
            ' 0 is returned for no match, for DBNull or empty-parameter input and after errors.
            Return 0
        Catch ex As Exception
            LogManager.logError(ex, "Convert-StateIndexConverter", True)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Reverse of Convert: the filter selects by GroupOrder, e.g. "StateGroup = 'A' AND GroupOrder
    ''' = 2", and returns that row's StateID; a round trip gives back the same StateID only while
    ''' GroupOrder values are unique inside a group.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            ' Null input, an empty parameter, no match and errors all hand DBNull.Value to the
            ' source instead of Nothing.
            If IsDBNull(value) Or String.IsNullOrEmpty(CType(parameter, String)) Then Return DBNull.Value
            If IsNothing(DataBase) Then DataBase = DataBaseManager.DataBase(TroubleTicketACL.RootNameSpace)
            '
            Dim rowSC() As DataRow = DataBase.getTable("State").Select("StateGroup = '" & parameter & "' AND GroupOrder = " & value, _
                                                                        "GroupOrder ASC") 'sortierung über Spalte!!
            If rowSC.Count > 0 Then
                Return rowSC(0).Item("StateID")
            End If
            Return DBNull.Value
        Catch ex As Exception
            LogManager.logError(ex, "ConvertBack-StateIndexConverter", True)
            Return DBNull.Value
        End Try
    End Function
End Class

''' <summary>
''' gibt den StatePercentIndex, ausgehend von ParentStateID und StateText zurück
''' </summary>
''' <remarks></remarks>
Public Class TicketStateConverter
    Implements IValueConverter

    Private DataBase As TroubleTicketDB

    ''' <summary>
    ''' Returns the share, in percent, of the ticket's Activity rows whose StateID equals the one
    ''' DataBase.getStateID("Activity", False) yields; 3 matching of 4 rows give 75.
    ''' </summary>
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If value Is Nothing Then Return 0
            If IsNothing(DataBase) Then DataBase = DataBaseManager.DataBase(TroubleTicketACL.RootNameSpace)
            '
            Dim AllRecords As Integer = DataBase.getTable("Activity").Select("TicketID=" & value).Count
            ' Only {0} is replaced by String.Format; the state ID is concatenated first, so ID 7
            ' and ticket 12 give "TicketID=12 AND StateID=7".
            Dim Filter As String = String.Format("TicketID={0} AND StateID=" & DataBase.getStateID("Activity", False), value)
            Dim CmpRecords As Integer = DataBase.getTable("Activity").Select(Filter).Count
            ' Without this guard the "/" below would compute 0 / 0 as a Double and return NaN for
            ' a ticket without activities.
            If AllRecords = 0 Then Return 0
            ' VB "/" yields a Double, so 1 of 3 gives 33.333… unrounded.
            Return CmpRecords * 100 / AllRecords
        Catch ex As Exception
            LogManager.logError(ex, "Convert-TicketStateConverter", True)
            ' Errors give Nothing, unlike the 0 returned for a Nothing value.
            Return Nothing
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            Throw New NotImplementedException
        Catch ex As Exception
            LogManager.logError(ex, "ConvertBack-TicketStateConverter", True)
            Return Nothing
        End Try
    End Function
End Class

''' <summary>
''' gibt den StatePercentIndex, ausgehend von ParentStateID und StateText zurück
''' analog zum obigen Converter, nur hier als String
''' </summary>
''' <remarks></remarks>
Public Class TicketStatePercentConverter
    Implements IValueConverter

    Private DataBase As TroubleTicketDB

    ''' <summary>
    ''' Same count as TicketStateConverter, rounded to a whole number with a " %" suffix: 2 of 3
    ''' gives 66.67 and "67 %"; 1 of 8 gives 12.5, which AwayFromZero rounds to "13 %".
    ''' </summary>
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If value Is Nothing Then Return "0 %"
            If IsNothing(DataBase) Then DataBase = DataBaseManager.DataBase(TroubleTicketACL.RootNameSpace)
            '
            Dim AllRecords As Integer = DataBase.getTable("Activity").Select("TicketID=" & value).Count
            Dim Filter As String = String.Format("TicketID={0} AND StateID=" & DataBase.getStateID("Activity", False), value)
            Dim CmpRecords As Integer = DataBase.getTable("Activity").Select(Filter).Count
            If AllRecords = 0 Then Return "0 %"
            Return CStr(Math.Round(CmpRecords * 100 / AllRecords, 0, MidpointRounding.AwayFromZero)) & " %"
        Catch ex As Exception
            LogManager.logError(ex, "Convert-TicketStatePercentConverter", True)
            Return Nothing
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            Throw New NotImplementedException
        Catch ex As Exception
            LogManager.logError(ex, "ConvertBack-TicketStatePercentConverter", True)
            Return Nothing
        End Try
    End Function
End Class

''' <summary>
''' Farbe für StateControl
'''    rot, wenn Datum kleiner akt. Datum
'''    gelb, wenn Datum größer akt. Datum und kleiner akt. Datum + 1
'''   grün, wenn größer akt. Datum + 1 
''' </summary>
''' <remarks></remarks>
Public Class StateColorConverter
    Implements IValueConverter

    ''' <summary>
    ''' Picks a brush by comparing the bound Date with the current time, which is read at each call,
    ''' so the colour changes only when the binding re-evaluates.
    ''' </summary>
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim bc As New System.Windows.Media.BrushConverter
        ' Default brush, returned unchanged for a Nothing value.
        Dim stateBrush As System.Windows.Media.Brush = DirectCast(bc.ConvertFrom("#FF25CB00"), System.Windows.Media.Brush)
        Try

            If Not (IsNothing(value)) Then
                ' DirectCast accepts only a boxed Date; a DBNull or any other type throws and ends
                ' in Brushes.Black.
                Dim d As Date = DirectCast(value, Date)
                Dim t As Date = Now

                ' With Now at Monday 10:00: d Monday 09:00 takes this branch, d Tuesday 09:00 the
                ' next one, d Tuesday 11:00 the last; exactly Now plus one day still counts as the
                ' second case.
                If d <= t Then
                    stateBrush = DirectCast(bc.ConvertFrom("#FFFF0000"), System.Windows.Media.Brush)
                ElseIf d <= t + New System.TimeSpan(1, 0, 0, 0, 0) Then
                    stateBrush = DirectCast(bc.ConvertFrom("#FFFFAE00"), System.Windows.Media.Brush)
                ElseIf d > t + New System.TimeSpan(1, 0, 0, 0, 0) Then
                    stateBrush = DirectCast(bc.ConvertFrom("#FF31D600"), System.Windows.Media.Brush)
                End If
                Return stateBrush
            Else
                Return stateBrush
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Convert-StateColorConverter", True)
            Return Brushes.Black
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            Throw New NotImplementedException
        Catch ex As Exception
            LogManager.logError(ex, "ConvertBack-StateColorConverter", True)
            Return Nothing
        End Try
    End Function
End Class
''' <summary>
''' Sichtbarkeit in Abhänigkeit vom Zustand
'''    Aktuell ZA = 2 und definiert immer sichtbar
''' </summary>
Public Class StateToVisibilityConverter
    Implements IValueConverter

    ''' <summary>
    ''' Collapses the element when the bound value equals 2 and shows it otherwise, including for
    ''' Nothing.
    ''' </summary>
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            If Not (IsNothing(value)) Then
                ' The comparison is late-bound, so a numeric 2 or the string "2" both collapse,
                ' while a non-numeric string throws and ends in the catch.
                If value = 2 Then
                    Return Visibility.Collapsed
                Else
                    Return Visibility.Visible
                End If
            Else
                Return Visibility.Visible
            End If
        Catch ex As Exception
            LogManager.logError(ex, "Convert-StateToVisibilityConverter", True)
            ' Hidden keeps the element's layout space, unlike the Collapsed result above.
            Return Visibility.Hidden
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            Throw New NotImplementedException
        Catch ex As Exception
            LogManager.logError(ex, "ConvertBack-StateToVisibilityConverter", True)
            Return Nothing
        End Try
    End Function
End Class

''' <summary>
''' vergleicht DataRows anhand der TicketID
''' </summary>
Public Class TicketIDComparer
    Implements IEqualityComparer(Of DataRow)

    ''' <summary>
    ''' Two rows are equal when their TicketID values are equal; columns other than TicketID are
    ''' ignored.
    ''' </summary>
    Public Overloads Function Equals(x As DataRow, y As DataRow) As Boolean Implements IEqualityComparer(Of DataRow).Equals
        Try
            ' Reference test first: the same boxed object, or DBNull.Value in both rows, counts as
            ' equal, so two rows without a TicketID match each other.
            If x("TicketID") Is y("TicketID") Then Return True
            If x("TicketID") Is Nothing OrElse y("TicketID") Is Nothing Then Return False
            ' Late-bound value comparison, so boxed numbers of different types such as Integer 5
            ' and Long 5 compare equal.
            Return x("TicketID") = y("TicketID")
        Catch ex As Exception
            ' A row lacking the TicketID column throws and is treated as unequal.
            LogManager.logError(ex, "Equals1", True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hashes only the TicketID so rows that Equals treats as equal land in the same bucket of
    ''' hash-based operations such as Distinct.
    ''' </summary>
    Public Overloads Function GetHashCode(obj As DataRow) As Integer Implements IEqualityComparer(Of DataRow).GetHashCode
        Try
            ' Missing values hash to 0; a missing column throws and also yields 0 below.
            If obj("TicketID") Is Nothing Then Return 0
            Return obj("TicketID").GetHashCode()
        Catch ex As Exception
            LogManager.logError(ex, "GetHashCode1", True)
            Return 0
        End Try
    End Function
End Class
