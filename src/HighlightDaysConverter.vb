''' <summary>
''' Tells the meal planner's calendar which day buttons to highlight: converts a date to True when
''' it is one of Days, the seven days the planner shows.
''' </summary>
Public Class HighlightDaysConverter
    Implements IValueConverter

    Private Shared _days As New List(Of Date)

    ''' <summary>
    ''' The days to highlight; MealPlannerPanel refills it for each week and then resets the
    ''' calendar's DisplayDate, so the day buttons convert their dates again.
    ''' </summary>
    Public Shared ReadOnly Property Days As List(Of Date)
        Get
            Return _days
        End Get
    End Property

    ''' <summary>Only the date part counts; anything that is not a date gives False.</summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Date Then
            Dim day = CDate(value).Date
            Return _days.Any(Function(d) d.Date = day)
        End If
        Return False
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function

End Class
