Imports System.IO
Imports Xunit

''' <summary>
''' Jobs 1, 2 and 9: the start, files created while the program runs, and rejected files.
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
    Public Sub FileCreatedWhileRunningIsDeletedOutsideDebugMode()
        Using program As New RunningProgram(debugMode:=False)
            program.Start()
            program.Drop(Partner(1202))
            Assert.Empty(Directory.GetFiles(program.Watchdir))
            Assert.Empty(Directory.GetFiles(program.DebugDir))
            Assert.NotNull(RunningProgram.Row("partner", 1202))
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
