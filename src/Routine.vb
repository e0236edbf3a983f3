''' <summary>
''' The steps of the routine in the order they run, as read from and written to Routine.xml.
''' </summary>
Public Class Routine
    Inherits List(Of Action)
End Class
