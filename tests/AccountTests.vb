Imports Xunit

''' <summary>
''' Accounts (vv) and E-Banking documents.
''' </summary>
Public Class AccountTests

    Private Shared Function AccountRecord(text As String) As XElement
        Return <vv>
                   <partnerNummer>8001</partnerNummer>
                   <status>A</status>
                   <formatierteNr>12.3456.78</formatierteNr>
                   <produkt>101</produkt>
                   <produktBezeichnung>Privatkonto</produktBezeichnung>
                   <text><%= text %></text>
                   <ausnahmeVI>BANKLAGERND</ausnahmeVI>
                   <ablaufDatum>20301231</ablaufDatum>
               </vv>
    End Function

    <Fact>
    Public Sub AccountIsInsertedThenUpdatedAndSetsTheDispatchCodeOfItsPartner()
        RunningProgram.Import(<partnerNat><partnerNummer>8001</partnerNummer><status>A</status><versandInstruktion>POST</versandInstruktion></partnerNat>)
        Assert.Equal(".xml", RunningProgram.Import(AccountRecord("Lohnkonto")))
        Dim account = RunningProgram.Rows("SELECT * FROM dbo.vv WHERE nevvg00 = '000012345678'").Single()
        Assert.Equal("12.3456.78", account("navvg00"))
        Assert.Equal(101, account("nrprd00"))
        Assert.Equal("Privatkonto", account("beprdlg"))
        Assert.Equal(New Date(2030, 12, 31), account("validto"))
        Assert.Equal(8001, account("nrpar00"))
        Assert.Equal("B", RunningProgram.Row("partner", 8001)("cdvig00"))
        RunningProgram.Import(AccountRecord("Sparkonto"))
        Dim updated = RunningProgram.Rows("SELECT * FROM dbo.vv WHERE navvg00 = '12.3456.78'").Single()
        Assert.Equal("Sparkonto", updated("txrbk00"))
        Assert.Equal(account("nrvvg00"), updated("nrvvg00"))
    End Sub

    <Fact>
    Public Sub EBankingDocumentIsStoredAsAnAccount()
        Assert.Equal(".xml", RunningProgram.Import(<document>
                                                      <partnerNummer>8101</partnerNummer>
                                                      <status>A</status>
                                                      <externeNr>EBANK.8101</externeNr>
                                                      <formatierteNr>EBANKING 8101</formatierteNr>
                                                  </document>))
        Dim account = RunningProgram.Rows("SELECT * FROM dbo.vv WHERE nevvg00 = 'EBANK.8101'").Single()
        Assert.Equal("EBanking", account("beprdlg"))
        Assert.Equal(8101, account("nrpar00"))
    End Sub

End Class
