'LogType defines which and how many msgs are logged.
Public Class Logger

	''' <summary>
	''' The body is empty, so every call returns Nothing.
	''' </summary>
	Public Function WriteEntry(Logentry As String, logtype As Integer) As Object
	End Function

End Class
