' Counts recent events to limit their rate: insert records the time, drops entries older than the
' period and reports whether the limit is reached; Initialize must run first.
Imports Microsoft.VisualBasic.DateAndTime
Public Class ErrorStopper

    Private nb_events As Integer = 0
    Private nb_seconds As Integer = 0
    Private myStack As ArrayList
	Public Function insert() As Boolean
		Dim sinsert As Boolean = True
		Dim i As Integer
		Dim oldest As Date
		myStack.Add(Now)
		i = myStack.Count
		While i > 0
			oldest = myStack.Item(0)
			If DateAdd(DateInterval.Second, nb_seconds, oldest) < Now Then
				myStack.RemoveAt(0)
			End If
			i = i - 1
		End While
		' Counts this call, so with Initialize(3, 60) a third insert within a minute returns
		' False.
		If myStack.Count >= nb_events Then
			sinsert = False
		End If
		Return sinsert
	End Function


    Public Sub Initialize(numberOfEvents As Integer, periodInSeconds As Integer)
        nb_events = numberOfEvents
        nb_seconds = periodInSeconds
        myStack = New ArrayList
    End Sub


End Class
