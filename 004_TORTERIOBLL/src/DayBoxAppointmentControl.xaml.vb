Partial Public Class DayBoxAppointmentControl

End Class
