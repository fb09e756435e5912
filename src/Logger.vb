'LogType defines which and how many msgs are logged.
Public Class Logger

	''' <summary>
	''' Writes the entry with its level (1 info, 2 warning, 3 error) as one line on standard output.
	''' </summary>
	Public Function WriteEntry(Logentry As String, logtype As Integer) As Object
		Console.WriteLine(logtype & " " & Logentry)
		Return Nothing
	End Function

	Public Sub Log(Logentry As String, severity As gSeverityCodes)
		WriteEntry(Logentry, severity)
	End Sub

End Class

Public Enum gSeverityCodes
	[Error] = 3
End Enum
