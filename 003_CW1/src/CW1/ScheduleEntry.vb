Namespace CW1
''' <summary>An entry of the profile's review schedule; the saved schema keeps the list.</summary>
Public Class ScheduleEntry
End Class
End Namespace
