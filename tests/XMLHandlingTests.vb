Imports Xunit

''' <summary>
''' The rejection rules of XMLHandling.Load: a record without resultHeader, or a part without its
''' reference number, is not imported.
''' </summary>
Public Class XMLHandlingTests

    <Fact>
    Public Sub RecordWithoutResultHeaderIsRejected()
        Assert.False(XMLHandling.Load(<result><resultContent><partnerNat><partnerNummer>1</partnerNummer></partnerNat></resultContent></result>.ToString()))
    End Sub

    <Theory>
    <InlineData("<partnerNat><name>Meier</name></partnerNat>")>
    <InlineData("<partnerJur><name>Meier AG</name></partnerJur>")>
    <InlineData("<hauptAdresse><objektNr>A-1</objektNr></hauptAdresse>")>
    <InlineData("<versandAdresse><objektNr>A-1</objektNr></versandAdresse>")>
    <InlineData("<versandAdresse><objektRefNr>1</objektRefNr></versandAdresse>")>
    <InlineData("<vv><formatierteNr>1.2.3</formatierteNr></vv>")>
    Public Sub PartWithoutItsReferenceNumberIsRejected(part As String)
        Assert.False(XMLHandling.Load(RunningProgram.Record(XElement.Parse(part)).ToString()))
    End Sub

End Class
