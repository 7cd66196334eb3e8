''' <summary>
''' Sets the system clock to a local time (Windows; needs administrator rights).
''' </summary>
Public Class SetDateTime
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure SYSTEMTIME
        Public wYear As Short
        Public wMonth As Short
        Public wDayOfWeek As Short
        Public wDay As Short
        Public wHour As Short
        Public wMinute As Short
        Public wSecond As Short
        Public wMilliseconds As Short
    End Structure

    <System.Runtime.InteropServices.DllImport("kernel32.dll")>
    Private Shared Function SetLocalTime(ByRef time As SYSTEMTIME) As Boolean
    End Function

    Public Shared Sub UpdateSystemTime(ByVal newTime As Date)
        Dim time As New SYSTEMTIME
        time.wYear = newTime.Year
        time.wMonth = newTime.Month
        time.wDay = newTime.Day
        time.wHour = newTime.Hour
        time.wMinute = newTime.Minute
        time.wSecond = newTime.Second
        time.wMilliseconds = newTime.Millisecond
        SetLocalTime(time)
    End Sub
End Class
