Imports Xunit

''' <summary>
''' The main address and the mailing address of a partner.
''' </summary>
Public Class AddressTests

    Private Shared Function PrivateCustomer(nummer As Integer) As XElement
        Return <partnerNat>
                   <partnerNummer><%= nummer %></partnerNummer>
                   <status>A</status>
                   <name>Muster</name>
                   <vorname>Hans</vorname>
                   <sex>M</sex>
                   <partnerAbwicklungsformCode>N</partnerAbwicklungsformCode>
               </partnerNat>
    End Function

    Private Shared Function MainAddress(nummer As Integer, zeile1 As String) As XElement
        Return <hauptAdresse>
                   <objektRefNr><%= nummer %></objektRefNr>
                   <objektNr>A-<%= nummer %></objektNr>
                   <status>A</status>
                   <titelVorgestellt>Dr.</titelVorgestellt>
                   <vorname1>Hans</vorname1>
                   <nachname>Muster</nachname>
                   <firma></firma>
                   <strasse>Bahnhofstrasse</strasse>
                   <hausNr>1</hausNr>
                   <plz>8001</plz>
                   <ort>Zürich</ort>
                   <laenderCode>CH</laenderCode>
                   <versandfaehig>true</versandfaehig>
                   <banklagernd>false</banklagernd>
                   <zeile1><%= zeile1 %></zeile1>
                   <zeile2>Bahnhofstrasse 1</zeile2>
               </hauptAdresse>
    End Function

    Private Shared Function MailingAddress(nummer As Integer, zeile1 As String) As XElement
        Return <versandAdresse>
                   <objektRefNr><%= nummer %></objektRefNr>
                   <objektNr>BR-7900</objektNr>
                   <status>A</status>
                   <versandfaehig>false</versandfaehig>
                   <banklagernd>true</banklagernd>
                   <kopien>2</kopien>
                   <briefanrede2Zeile1>Sehr geehrter Herr Muster</briefanrede2Zeile1>
                   <zeile1><%= zeile1 %></zeile1>
               </versandAdresse>
    End Function

    <Fact>
    Public Sub MainAddressIsWrittenToTheAddressTheLetterheadAndTheMapping()
        RunningProgram.Import(PrivateCustomer(6001))
        Assert.Equal(".xml", RunningProgram.Import(MainAddress(6001, "Herr Dr. Hans Muster")))
        Dim address = RunningProgram.Row("partner_hauptadresse", 6001)
        Assert.Equal("Muster", address("bennm01"))
        Assert.Equal("", address("benam01"))
        Assert.Equal(2, address("sarec00"))
        Assert.Equal(1, address("nrttv00"))
        Assert.Equal(756, address("nrlnd00"))
        Assert.Equal("Herr Muster", address("beban01"))
        Dim partner = RunningProgram.Row("partner", 6001)
        Assert.Equal("Herr Dr. Hans Muster", partner("txadz011"))
        Assert.Equal("Herr Muster", partner("beban011"))
        Assert.Equal("Y", partner("savrs00"))
        Assert.Equal("N", partner("cdbal00"))
        Assert.Equal("Hans Muster, Zürich", RunningProgram.Row("edoka_etpar0", 6001)("bkpar00"))
        Assert.Single(RunningProgram.Rows("SELECT * FROM dbo.avq_pnrmapping WHERE adressid = 'A-6001' AND nrpar00 = 6001"))
    End Sub

    <Fact>
    Public Sub CompanyNameIsCutIntoTheCompanyLinesAtABlank()
        RunningProgram.Import(<partnerJur><partnerNummer>6101</partnerNummer><status>A</status><partnerAbwicklungsformCode>U</partnerAbwicklungsformCode></partnerJur>)
        Dim firma = New String("a"c, 250) & " " & New String("b"c, 10)
        Dim address = MainAddress(6101, "Firma")
        address.<firma>.Single().Value = firma
        RunningProgram.Import(address)
        Dim row = RunningProgram.Row("partner_hauptadresse", 6101)
        Assert.Equal(New String("a"c, 250), row("benam01"))
        Assert.Equal(New String("b"c, 10), row("benam02"))
        Assert.Equal("Muster", row("bennm01"))
    End Sub

    <Fact>
    Public Sub MainAddressAfterAMailingAddressOfTheSamePartnerGoesLeftOtherwiseRight()
        Using program As New RunningProgram()
            program.Start(RunningProgram.Record(PrivateCustomer(6201)))
            program.Drop(RunningProgram.Record(MailingAddress(6201, "Postfach")))
            program.Drop(RunningProgram.Record(MainAddress(6201, "Hans Muster")))
        End Using
        Dim partner = RunningProgram.Row("partner", 6201)
        Assert.Equal("Postfach", partner("txadz011"))
        Assert.Equal("Hans Muster", partner("txadz012"))
        RunningProgram.Import(MainAddress(6201, "Dr. Hans Muster"))
        partner = RunningProgram.Row("partner", 6201)
        Assert.Equal("Dr. Hans Muster", partner("txadz011"))
        Assert.Equal("", partner("txadz012"))
        Assert.Equal("006201", partner("nrparad"))
    End Sub

    <Fact>
    Public Sub MainAddressOfAPartnerNotYetOpenedWritesNothing()
        Assert.Equal(".xml", RunningProgram.Import(MainAddress(6301, "Hans Muster")))
        Assert.Null(RunningProgram.Row("partner_hauptadresse", 6301))
        Assert.Empty(RunningProgram.Rows("SELECT * FROM dbo.avq_pnrmapping WHERE nrpar00 = 6301"))
    End Sub

    <Fact>
    Public Sub MailingAddressMovesTheMainAddressLeftAndTakesTheBankHeldAddress()
        RunningProgram.Rows("INSERT INTO dbo.avq_pnrmapping VALUES ('BR-7900', 7900); INSERT INTO dbo.edex_bl_blpartner VALUES (7900, 555)")
        RunningProgram.Import(PrivateCustomer(7001))
        RunningProgram.Import(MainAddress(7001, "Hans Muster"))
        Assert.Equal(".xml", RunningProgram.Import(MailingAddress(7001, "Postfach")))
        Dim partner = RunningProgram.Row("partner", 7001)
        Assert.Equal("Postfach", partner("txadz011"))
        Assert.Equal("Hans Muster", partner("txadz012"))
        Assert.Equal("Herr Muster", partner("beban011"))
        Assert.Equal("Herr Muster", partner("beban012"))
        Assert.Equal("007900", partner("nrparad"))
        Assert.Equal("Y", partner("cdbal00"))
        Assert.Equal(555, partner("nradr00"))
        Assert.Equal("N", partner("savrs00"))
        Assert.Equal(2, partner("azepl00"))
        RunningProgram.Import(MailingAddress(7001, "Postfach 2"))
        partner = RunningProgram.Row("partner", 7001)
        Assert.Equal("Postfach 2", partner("txadz011"))
        Assert.Equal("Hans Muster", partner("txadz012"))
    End Sub

    <Fact>
    Public Sub MailingAddressOfAPartnerThatDoesNotExistIsAnError()
        Assert.Equal(".err", RunningProgram.Import(MailingAddress(7101, "Postfach")))
    End Sub

End Class
