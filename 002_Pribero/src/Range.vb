''' <summary>
''' A range of values, from Minimum to Maximum.
''' </summary>
Public Class Range(Of T)
    Public Property Minimum As T
    Public Property Maximum As T
End Class
