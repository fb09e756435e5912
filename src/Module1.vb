Imports System.Timers
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading 'Thread.sleep für Schreib- Zugriff

Module Module1
    ''' <summary>
    ''' The interval is fixed at 2000 ms; Params.TimerInterval only decides whether the timer
    ''' starts.
    ''' </summary>
    Private WithEvents tmrQueuePolling As New System.Timers.Timer(2000)
    Dim myStopper As ErrorStopper
    Private ReadOnly fileEventLock As New Object

Sub Main()

	Try
		Dim objWatchDir As IO.FileSystemWatcher = New IO.FileSystemWatcher()

			' Must run first because Watchdir, DebugDir, DebugMode and TimerInterval are all read
			' from Params.
			Params.Loadparameters()

			'''''''Das Verzeichnis wird überwacht!'''''''''''''''''''''''''

			' Hier wird das Verzeichnis angegeben. 
			' In diesem wird überwacht, ob neue Dateien erzeugt werden.

			objWatchDir.Path = Params.Watchdir

			' Auswahl welche Einträge ausgewertet werden.
			objWatchDir.IncludeSubdirectories = False

			' The filter only narrows which events fire; the handler rescans the whole folder
			' itself.
			objWatchDir.Filter = "*.xml"

			' Zu welchen Ereignissen wird die funktion aufgerufen?

			AddHandler objWatchDir.Created, AddressOf OnFileEvent

			' Events start before Files_Abfackeln runs, so files arriving during startup still
			' raise an event.
			objWatchDir.EnableRaisingEvents = True

			' Bevor die Einlese-Funktion aufgerufen wird, 
			' muss alles eingerichtet sein, bzw. diese Einrichtung muss vor dem EventHandler stehen. 
			' Das liegt daran, dass die funktion selbst nicht aufgerufen wird, 
			' wenn Events schon vorhanden sind.
			Files_Abfackeln()

			'Initialisierung der Connection klasse mit dem Connection string.
			Dim oDB_Connection = New DB_Connection()

			' CInt throws if TimerInterval is not numeric, and the catch below then shows the
			' message.
			If CInt(Params.TimerInterval) > 0 Then
				tmrQueuePolling.Start()
			Else
				tmrQueuePolling.Enabled = False
			End If

			' The process, and with it the watcher, stays up until the program is stopped.
			Thread.Sleep(Timeout.Infinite)

		Catch ex As System.Exception
			MsgBox(ex.Message)
		End Try
    End Sub

    Private Sub OnFileEvent(ByVal source As Object, ByVal e As FileSystemEventArgs)
        Dim eingabe, ct As String
        Dim sr As StreamReader
        Dim dl As IO.DirectoryInfo
        Dim fi As IO.FileInfo
        Dim myFiles As IO.FileInfo()
        Dim baseFileName As String
		
        ' Mono raises the watcher's events on several threads at once; one file event, or the
        ' startup scan, is handled at a time, so that two never import the same files side by side.
        SyncLock fileEventLock
        Try
            'Pausieren
            Thread.Sleep(2000)

            ' Every *.xml file now in the folder is handled, not only e.FullPath, after the pause
            ' above.
            dl = New IO.DirectoryInfo(Params.Watchdir)
            myFiles = dl.GetFiles("*.xml")
            For Each fi In myFiles
                ' A file that cannot be read, moved or deleted is logged, and the scan goes on.
                Try
                sr = New System.IO.StreamReader(fi.FullName)
                eingabe = sr.ReadToEnd
                sr.Close()

                ct = ".err"
                ' 18 digits down to ten-thousandths of a second, so debug names sort by processing
                ' time.
                baseFileName = Format(Now(), "yyyyMMddHHmmssffff")

                ' .err stays when parsing or the import fails.
                If XMLtoObj(eingabe) Then
					If DBImport() Then
						ct = ".xml"
					Else
						ct = ".err"
					End If
				End If

                ' Outside debug mode the file is deleted whatever the outcome.
                If Params.DebugMode Then
                    System.IO.File.Move(fi.FullName, Params.DebugDir + baseFileName + ct)
                Else
                    System.IO.File.Delete(fi.FullName)
                End If
                Catch ex As System.Exception
                    m_log.WriteEntry("PRIVETEC04: OnFileEvent " & fi.Name & ": " & ex.Message, gSeverityCodes.Error)
                End Try

            Next

        Catch ex As System.Exception
            m_log.WriteEntry("PRIVETEC04: OnFileEvent: " & ex.Message, gSeverityCodes.Error)
        End Try
        End SyncLock

    End Sub
''' <summary>
''' Handles files already present at startup the same way as OnFileEvent, but without the pause.
''' </summary>
Private Sub Files_Abfackeln()

        Dim eingabe, ct As String
        Dim sr As StreamReader
        Dim dl As IO.DirectoryInfo
        Dim fi As IO.FileInfo
        Dim myFiles As IO.FileInfo()
        Dim baseFileName As String

        SyncLock fileEventLock
        Try
            dl = New IO.DirectoryInfo(Params.Watchdir)
            myFiles = dl.GetFiles("*.xml")

			For Each fi In myFiles
                ' A file that cannot be read, moved or deleted is logged, and the remaining files
                ' are still processed.
                Try
                sr = New System.IO.StreamReader(fi.FullName)
                eingabe = sr.ReadToEnd()
                sr.Close()

                ct = ".err"
                baseFileName = Format(Now(), "yyyyMMddHHmmssffff")

                If XMLtoObj(eingabe) Then

                    If DBImport() Then
                        ct = ".xml"
                    Else
                        ct = ".err"
                    End If
                End If

                If Params.DebugMode Then
                    System.IO.File.Move(fi.FullName, Params.DebugDir + baseFileName + ct)
                Else
                    System.IO.File.Delete(fi.FullName)
                End If
                Catch ex As System.Exception
                    m_log.WriteEntry("PRIVETEC04: Files_Abfackeln " & fi.Name & ": " & ex.Message, gSeverityCodes.Error)
                End Try

            Next
        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Steps run in order, each only while all earlier ones succeeded; the first False is returned.
    ''' </summary>
    Private Function DBImport() As Boolean
		'erst mal initialisieren
		DBImport = DBHandling.Init(XMLHandling.Stamm1)
		If DBImport Then
			DBImport = XMLHandling.Stamm1.Transform()
		End If
		' A section is written only if the parsed XML has it; a missing section keeps the current
		' result.
		If DBImport And XMLHandling.Stamm1.HasPartnerNat Then DBImport = DBHandling.partnerNat()
		If DBImport And XMLHandling.Stamm1.HasPartnerJur Then DBImport = DBHandling.partnerJur()
		If DBImport And XMLHandling.Stamm1.HasHauptadresse Then DBImport = DBHandling.partnerHauptadresse()
		If DBImport And XMLHandling.Stamm1.HasVersandadresse Then DBImport = DBHandling.partnerVersandadresse()
		If DBImport And XMLHandling.Stamm1.HasMitarbeiter Then DBImport = DBHandling.Mitarbeiter()
		If DBImport And XMLHandling.Stamm1.HasVV Then DBImport = DBHandling.SaveVvAccount()
    End Function

    Private Function XMLtoObj(ByVal strXMLContent As String) As Boolean
		Try
			XMLtoObj = XMLHandling.Load(strXMLContent)
		Catch ex As Exception
        	' Any exception from Load counts as a parse failure, so the caller names the file
        	' .err.
        	XMLtoObj = False
		End Try
    End Function

    Private Function ReadfromMQ() As Boolean
        ReadfromMQ = True
    End Function

    Private Function writeDebug(ByVal xmlstring As String) As Boolean
        writeDebug = True
        Try
            Dim baseFileName = Format(Now(), "yyyyMMddHHmmssffff")

            ' Create a new file 

            Dim oFile As System.IO.StreamWriter
            oFile = System.IO.File.AppendText(Params.DebugDir + baseFileName + ".xml")
            oFile.WriteLine(xmlstring)
            oFile.Close()
        Catch ex As Exception
            ' A write failure returns False instead of throwing.
            writeDebug = False
        End Try
    End Function
End Module
