Imports System.IO
Imports System.Threading
Imports Npgsql

''' <summary>
''' JalveVan run as a user runs it: a parameter file that points at a watch folder, a debug folder
''' and the test database (JALVEVAN_TEST_DB), and JalveVan.exe started with it under Mono.
''' </summary>
Friend Class RunningProgram
    Implements IDisposable

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Watchdir As String = Path.Combine(folder, "in")
    Public ReadOnly DebugDir As String = Path.Combine(folder, "debug")
    Private program As Process

    Public Sub New(Optional debugMode As Boolean = True)
        Directory.CreateDirectory(Watchdir)
        Directory.CreateDirectory(DebugDir)
        Dim parameters = <parameter>
                             <Watchdir><%= Watchdir %></Watchdir>
                             <DebugDir><%= DebugDir & "/" %></DebugDir>
                             <DebugMode><%= debugMode %></DebugMode>
                             <TimerInterval>0</TimerInterval>
                             <SqlTimeout>30</SqlTimeout>
                             <CDMuter>TEST</CDMuter>
                             <DefaultBetreuerID>999</DefaultBetreuerID>
                             <len_TXADZ>35</len_TXADZ>
                             <ConnectionString_edoka><%= ConnectionString %></ConnectionString_edoka>
                         </parameter>
        parameters.Save(Path.Combine(folder, "JalveVan.xml"))
    End Sub

    Public Shared ReadOnly Property ConnectionString As String
        Get
            Return Environment.GetEnvironmentVariable("JALVEVAN_TEST_DB")
        End Get
    End Property

    Public ReadOnly Property HasExited As Boolean
        Get
            Return program.HasExited
        End Get
    End Property

    ''' <summary>
    ''' Starts the program with the record (XML or any text), if any, already in the watch folder,
    ''' and returns what became of it: ".xml" or ".err". Without a record it gives the program time
    ''' to set up.
    ''' </summary>
    Public Function Start(Optional record As Object = Nothing) As String
        If record IsNot Nothing Then Write(record)
        Dim exe = Path.Combine(Path.GetDirectoryName(GetType(RunningProgram).Assembly.Location), "JalveVan.exe")
        program = Process.Start(New ProcessStartInfo("mono", """" & exe & """ """ & Path.Combine(folder, "JalveVan.xml") & """") With {.UseShellExecute = False})
        If record Is Nothing Then
            Thread.Sleep(3000)
            Return ""
        End If
        Return WaitHandled()
    End Function

    ''' <summary>
    ''' Drops the record into the watch folder of the running program and returns what became of it.
    ''' </summary>
    Public Function Drop(record As Object) As String
        Write(record)
        Return WaitHandled()
    End Function

    Private handled As Integer

    ''' <summary>
    ''' Puts the record into the watch folder without waiting for the program.
    ''' </summary>
    Public Sub Write(record As Object)
        File.WriteAllText(Path.Combine(Watchdir, Guid.NewGuid().ToString() & ".xml"), record.ToString())
    End Sub

    ''' <summary>
    ''' Waits until the condition holds, or 30 seconds have passed.
    ''' </summary>
    Public Shared Sub WaitUntil(condition As Func(Of Boolean))
        Dim deadline = Date.Now.AddSeconds(30)
        Do Until condition() OrElse Date.Now > deadline
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' Waits until one more file stands in the debug folder (debug mode) or the watch folder is
    ''' empty, and returns the extension of the newest debug file.
    ''' </summary>
    Private Function WaitHandled() As String
        Dim deadline = Date.Now.AddSeconds(30)
        Do
            ' The watch folder is read first: a file moved in between then shows in the debug folder.
            Dim watchEmpty = Directory.GetFiles(Watchdir).Length = 0
            Dim names = Directory.GetFiles(DebugDir).OrderBy(Function(f) f).ToArray()
            If names.Length > handled Then
                handled = names.Length
                Return Path.GetExtension(names.Last())
            End If
            If names.Length = 0 AndAlso watchEmpty Then Return ""
            If Date.Now > deadline OrElse program.HasExited Then Throw New TimeoutException("the program did not handle the file")
            Thread.Sleep(100)
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If program IsNot Nothing AndAlso Not program.HasExited Then program.Kill()
        program?.WaitForExit()
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Runs the program once on a record that holds the part, and returns what became of it.
    ''' </summary>
    Public Shared Function Import(part As XElement) As String
        Using program As New RunningProgram()
            Return program.Start(Record(part))
        End Using
    End Function

    ''' <summary>
    ''' A master-data record as the program receives it, with a header and the given part.
    ''' </summary>
    Public Shared Function Record(part As XElement) As XElement
        Return <result>
                   <resultHeader><mandant>1</mandant><userId>test</userId></resultHeader>
                   <resultContent><%= part %></resultContent>
               </result>
    End Function

    ''' <summary>
    ''' The rows the query returns from the test database; the values are passed as @p0, @p1, ...
    ''' </summary>
    Public Shared Function Rows(sql As String, ParamArray values() As Object) As DataRow()
        Using connection As New NpgsqlConnection(ConnectionString)
            Dim command As New NpgsqlCommand(sql, connection)
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("p" & i, values(i))
            Next
            Dim table As New DataTable
            Using adapter As New NpgsqlDataAdapter(command)
                adapter.Fill(table)
            End Using
            Return table.Select()
        End Using
    End Function

    ''' <summary>
    ''' The row of the partner in the table, or Nothing.
    ''' </summary>
    Public Shared Function Row(table As String, nrpar00 As Integer) As DataRow
        Return Rows("SELECT * FROM dbo." & table & " WHERE nrpar00 = @p0", nrpar00).FirstOrDefault()
    End Function

End Class
