''' <summary>
''' Empty class with no members, state or behavior.
''' </summary>
Public Class DispInfo


End Class
