''' <summary>
''' Keeps one shared ThisAddIn reference, readable across the assembly and assignable only once.
''' </summary>
<System.Diagnostics.DebuggerNonUserCode()> _
Friend NotInheritable Class Globals
	Private Shared _ThisAddIn As ThisAddIn

	<System.Diagnostics.DebuggerNonUserCode()> _
	Public Sub New()
		MyBase.New()
	End Sub

	Friend Shared Property ThisAddIn() As ThisAddIn
		Get
			Return _ThisAddIn
		End Get
		Set(ByVal value As ThisAddIn)
			' After a non-Nothing value is stored, any later set throws, even of the same object;
			' storing Nothing leaves it assignable.
			If _ThisAddIn Is Nothing Then
				_ThisAddIn = value
			Else
				Throw New NotSupportedException()
			End If
		End Set
	End Property
End Class
