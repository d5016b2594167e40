Namespace Classes
    ''' <summary>
    ''' Holds a date and time as eight 16-bit fields from year down to milliseconds, with the
    ''' weekday kept apart from the day of the month.
    ''' </summary>
    Public Structure SYSTEMTIME
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure
End Namespace
