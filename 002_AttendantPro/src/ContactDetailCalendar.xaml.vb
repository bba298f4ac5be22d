''' <summary>
''' Declares the ContactDetailCalendar class with no members, so it adds no behavior of its own.
''' </summary>
Public Class ContactDetailCalendar

End Class
