''' <summary>
''' A form class that adds no members of its own.
''' </summary>
Public Class wait

End Class
