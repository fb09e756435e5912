Imports Xunit

''' <summary>
''' Private and corporate customers, and closing a partner.
''' </summary>
Public Class PartnerTests

    <Fact>
    Public Sub PrivateCustomerIsWrittenToAllItsTables()
        Assert.Equal(".xml", RunningProgram.Import(<partnerNat>
                                        <partnerNummer>3001</partnerNummer>
                                        <status>A</status>
                                        <name>Muster</name>
                                        <vorname>Hans</vorname>
                                        <geburtsDatum>19700315</geburtsDatum>
                                        <nationalitaet>CH</nationalitaet>
                                        <domizilCode>DE</domizilCode>
                                        <sex>M</sex>
                                        <versandInstruktion>POST</versandInstruktion>
                                        <partnerAbwicklungsformCode>N</partnerAbwicklungsformCode>
                                        <vipCode>J</vipCode>
                                        <angestelltenArt>A</angestelltenArt>
                                        <uid>756123</uid>
                                    </partnerNat>))
        Dim partner = RunningProgram.Row("partner", 3001)
        Assert.Equal("P", partner("cdvig00"))
        Assert.False(CBool(partner("saldiert")))
        Dim etparn = RunningProgram.Row("etparn", 3001)
        Assert.Equal(New Date(1970, 3, 15), etparn("dmgeb00"))
        Assert.Equal(1970, etparn("dmgebjj"))
        Assert.Equal(1, etparn("nrsex00"))
        Dim etpar0 = RunningProgram.Row("edoka_etpar0", 3001)
        Assert.Equal(276, etpar0("nrdom00"))
        Assert.Equal(756, etpar0("nrnat01"))
        Assert.Equal(999, etpar0("nrbeu01"))
        Assert.Equal("Hans Muster", etpar0("bkparsq"))
        Assert.Equal("Muster", RunningProgram.Row("partner_hauptadresse", 3001)("bennmz1"))
        Assert.Equal(999, RunningProgram.Row("edoka_etbez0", 3001)("nrbeu01"))
        Assert.Equal(2, RunningProgram.Row("edoka_etmia0_data", 3001)("sarec00"))
        Assert.NotNull(RunningProgram.Row("etmia0", 3001))
        Assert.Equal(2, RunningProgram.Row("edoka_etvip0_data", 3001)("sarec00"))
        Assert.Equal("756123", RunningProgram.Row("partneruid", 3001)("uid"))
    End Sub

    <Fact>
    Public Sub CorporateCustomerIsWrittenToAllItsTables()
        Assert.Equal(".xml", RunningProgram.Import(<partnerJur>
                                        <partnerNummer>4001</partnerNummer>
                                        <status>A</status>
                                        <name>Muster AG</name>
                                        <kurzname>Muster</kurzname>
                                        <handelRegDatum>19951201</handelRegDatum>
                                        <branche>641900</branche>
                                        <betreuerId>42</betreuerId>
                                        <nationalitaet>CH</nationalitaet>
                                        <domizilCode>LI</domizilCode>
                                        <partnerAbwicklungsformCode>U</partnerAbwicklungsformCode>
                                        <vipCode>J</vipCode>
                                        <uid>CHE-123</uid>
                                    </partnerJur>))
        Assert.NotNull(RunningProgram.Row("partner", 4001))
        Dim etparu = RunningProgram.Row("etparu", 4001)
        Assert.Equal(New Date(1995, 12, 1), etparu("dmgrd00"))
        Assert.Equal(1995, etparu("dmgrdjj"))
        Assert.Equal("641900", etparu("cdnog01"))
        Dim etpar0 = RunningProgram.Row("edoka_etpar0", 4001)
        Assert.Equal(438, etpar0("nrdom00"))
        Assert.Equal(42, etpar0("nrbeu01"))
        Assert.Equal("Muster", etpar0("bkparsq"))
        Assert.Equal("Muster AG", RunningProgram.Row("partner_hauptadresse", 4001)("bennmz1"))
        Assert.Equal(42, RunningProgram.Row("edoka_etbez0", 4001)("nrbeu01"))
        Assert.Equal(2, RunningProgram.Row("edoka_etvip0_data", 4001)("sarec00"))
        Assert.Equal("CHE-123", RunningProgram.Row("partneruid", 4001)("uid"))
    End Sub

    Private Shared Function Status(nummer As Integer, code As String, ablaufDatum As String) As XElement
        Return <partnerNat>
                   <partnerNummer><%= nummer %></partnerNummer>
                   <status><%= code %></status>
                   <name>Muster</name>
                   <ablaufDatum><%= ablaufDatum %></ablaufDatum>
               </partnerNat>
    End Function

    <Fact>
    Public Sub ClosedPartnerGoesOnlyThroughTheProcedure()
        RunningProgram.Import(Status(5001, "A", ""))
        Assert.Equal(".xml", RunningProgram.Import(Status(5001, "S", "")))
        Assert.True(CBool(RunningProgram.Row("partner", 5001)("saldiert")))
        Assert.Equal(2, RunningProgram.Row("etparn", 5001)("sarec00"))
    End Sub

    <Fact>
    Public Sub ClosingWaitsForTheExpiryDate()
        RunningProgram.Import(Status(5002, "S", "20000101"))
        Assert.Null(RunningProgram.Row("etparn", 5002))
        RunningProgram.Import(Status(5003, "S", "20991231"))
        Assert.Equal(7, RunningProgram.Row("etparn", 5003)("sarec00"))
        Assert.Equal(New Date(2099, 12, 31), RunningProgram.Row("partner", 5003)("validto"))
    End Sub

    <Fact>
    Public Sub SubstituteAdvisorKeepsTheStoredOne()
        RunningProgram.Import(<partnerNat><partnerNummer>3101</partnerNummer><status>A</status><betreuerId>42</betreuerId></partnerNat>)
        RunningProgram.Import(<partnerNat><partnerNummer>3101</partnerNummer><status>A</status></partnerNat>)
        Assert.Equal(42, RunningProgram.Row("edoka_etbez0", 3101)("nrbeu01"))
    End Sub

End Class
