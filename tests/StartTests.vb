Imports System.IO
Imports Xunit

''' <summary>
''' The start, files created while the program runs, and rejected files.
''' </summary>
Public Class StartTests

    Private Shared Function Partner(nummer As Integer) As XElement
        Return RunningProgram.Record(<partnerNat>
                                         <partnerNummer><%= nummer %></partnerNummer>
                                         <status>A</status>
                                         <name>Meier</name>
                                         <betreuerId>42</betreuerId>
                                     </partnerNat>)
    End Function

    <Fact>
    Public Sub StartImportsTheFilesAlreadyThereAndStaysUp()
        Using program As New RunningProgram()
            Assert.Equal(".xml", program.Start(Partner(1101)))
            Threading.Thread.Sleep(1000)
            Assert.False(program.HasExited)
            Assert.Empty(Directory.GetFiles(program.Watchdir))
            Assert.NotNull(RunningProgram.Row("partner", 1101))
        End Using
    End Sub

    <Fact>
    Public Sub FileCreatedWhileRunningIsImportedAndMovedInDebugMode()
        Using program As New RunningProgram()
            program.Start()
            Assert.Equal(".xml", program.Drop(Partner(1201)))
            Assert.NotNull(RunningProgram.Row("partner", 1201))
        End Using
    End Sub

    <Fact>
    Public Sub FilesAreDeletedOutsideDebugMode()
        Using program As New RunningProgram(debugMode:=False)
            program.Start(Partner(1203))
            program.Drop(Partner(1202))
            Assert.Empty(Directory.GetFiles(program.Watchdir))
            Assert.Empty(Directory.GetFiles(program.DebugDir))
            Assert.NotNull(RunningProgram.Row("partner", 1202))
            Assert.NotNull(RunningProgram.Row("partner", 1203))
        End Using
    End Sub

    <Fact>
    Public Sub FileCreatedDuringTheStartupScanIsImportedOnce()
        Using program As New RunningProgram()
            For nummer = 1601 To 1640
                program.Write(Partner(nummer))
            Next
            program.Start(Partner(1600))
            program.Drop(Partner(1641))
            RunningProgram.WaitUntil(Function() Directory.GetFiles(program.Watchdir).Length = 0)
            Dim handled = Directory.GetFiles(program.DebugDir)
            Assert.Equal(42, handled.Length)
            Assert.All(handled, Sub(name) Assert.EndsWith(".xml", name))
        End Using
    End Sub

    <Fact>
    Public Sub FileThatCannotBeMovedDoesNotHoldUpTheOthers()
        Using program As New RunningProgram()
            Directory.Delete(program.DebugDir)
            program.Start()
            program.Write(Partner(1401))
            program.Write(Partner(1402))
            RunningProgram.WaitUntil(Function() RunningProgram.Row("partner", 1401) IsNot Nothing AndAlso RunningProgram.Row("partner", 1402) IsNot Nothing)
            Assert.NotNull(RunningProgram.Row("partner", 1401))
            Assert.NotNull(RunningProgram.Row("partner", 1402))
        End Using
    End Sub

    <Fact>
    Public Sub MalformedFileEndsAsErrAndWritesNothing()
        Using program As New RunningProgram()
            Assert.Equal(".err", program.Start(Partner(1301).ToString().Replace("</result>", "")))
            Assert.Null(RunningProgram.Row("partner", 1301))
        End Using
    End Sub

End Class
