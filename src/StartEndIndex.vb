''' <summary>
''' Holds a start and end index pair, both defaulting to zero.
''' </summary>
Public Class StartEndIndex
    Public start_index As Integer = 0
    Public end_index As Integer = 0
End Class
