' Saves one incoming record into the edoka database. Init stores the record in a module field and
' keeps the one before it, and every save method reads only that field. Each method works table by
' table: it fills a SqlDataAdapter with the rows for one partner or account number, builds a new
' row when none is stored or changes the first stored row, and lets a SqlCommandBuilder write the
' change on Update. Each table step has its own Try, so a failure is logged and turns the result
' False without stopping later steps. Private helpers supply keys, timestamps, salutations, short
' names and word-aware name splitting.
Imports System.Data.SqlClient
Module DBHandling

    ''' <summary>
    ''' Record being saved. Init sets it, and every save method and most helpers read it. So Init
    ''' must run before any save method, or they work on whatever record was set before.
    ''' hlp_GetKurzname and hlp_GetDefaultAnrede read the main address from here directly instead of
    ''' taking it as a parameter, so they only give correct results while the matching record is
    ''' current.
    ''' </summary>
    Dim _rs As Stammdaten ' aktueller Datensatz
    ''' <summary>
    ''' Record that was current before the latest Init call. Only isVorherigVI reads it, to learn
    ''' whether the preceding record was a dispatch address for the same partner number. It keeps
    ''' its default until Init has been called at least twice.
    ''' </summary>
    Dim _old As Stammdaten

    ''' <summary>
    ''' Moves the current record into _old before storing the new one in _rs. The order matters:
    ''' assigning _rs first would make _old hold the new record, and isVorherigVI would then compare
    ''' the record with itself. Every path returns True.
    ''' </summary>
    Function Init(ByRef rs As Stammdaten) As Boolean

        Dim db As DB_Connection

        'Kopie bisheriger Datensatz
        Try
            _old = _rs
        Catch ex As Exception
        End Try

        ' From here on all save methods and helpers in this module read this record.
        _rs = rs
        db = New DB_Connection


        Return True

    End Function

    ''' <summary>
    ''' Saves the partner held in _partnerNat. When hlp_Check_Saldierung reports a closing, only the
    ''' stored procedure sp_saldierter_partner runs. Otherwise the steps write partner, etparn,
    ''' edoka_EtPar0, partner_Hauptadresse, edoka_etbez0, the etmia0 tables and the VIP table in
    ''' that order, each in its own Try. No transaction joins them, so steps that succeeded stay
    ''' written when a later one fails. Helper_UID runs last in both paths. The result is False when
    ''' any step logged an error.
    ''' </summary>
    Function partnerNat() As Boolean
        '---------------------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim bReturn As Boolean = True
        Dim adp As SqlDataAdapter
        Dim adp2 As SqlDataAdapter
        Dim adp3 As SqlDataAdapter
        Dim adp4 As SqlDataAdapter
        Dim adp5 As SqlDataAdapter
        Dim adp6 As SqlDataAdapter
        Dim rws As DataRow
        Dim ds As DataSet
        Dim ds2 As DataSet
        Dim ds3 As DataSet
        Dim ds4 As DataSet
        Dim ds5 As DataSet
        Dim ds6 As DataSet
        Dim sqlcb As SqlCommandBuilder
        ' Suffix for the success log lines, such as " insert", " update" or " saldierung". Each
        ' step overwrites it before its own log line.
        Dim strType As String = "" ' für Log updating or inserting
        '---------------------------------------------------------------------------------------------------------------------------------------------

        'Kein Betreuer --> Ersatzbetreuer ermitteln
        If _rs._ResultContent._partnerNat._betreuerId = "" Then
            ' An empty advisor id is replaced before any table is touched: by the advisor already
            ' stored in edoka_etbez0 for this partner, or else by Params.DefaultBetreuerID. The
            ' substitute is written back into _rs, so the edoka_EtPar0 and edoka_etbez0 steps
            ' below store it like a delivered id.
            _rs._ResultContent._partnerNat._betreuerId = hlp_GetBetreuerID_Substitute(_rs._ResultContent._partnerNat._partnerNummer)
        End If

        '_______________________________________________________________________________________________________
        ' PARTNER

        ds = New DataSet
        ' The partner number goes in as a text parameter. The adapter is created before the
        ' closing check but filled only in the branch that writes tables.
        adp = New SqlDataAdapter("select * from partner where nrpar00 = @nrpar00", sConnectionString_edoka)
        adp.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
        adp.SelectCommand.CommandTimeout = Params.SqlTimeout

        ' Closing applies for status "7" with an empty expiry date, or with an expiry date that is
        ' not in the future. Example: expiry date "" and __SAREC00 "7" give True, so this record
        ' only runs the stored procedure and none of the table steps below.
        If hlp_Check_Saldierung(_rs._ResultContent._partnerNat._ablaufDatum, _rs._ResultContent._partnerNat.__SAREC00) = True Then
            'Fall Saldierung
            '______________________________________
            'SP: sp_saldierter_partner
            'Parameter: 
            '@nrpar00 = Partnernummer as Int
            'saldiert den entsprechenden Partner
            ' Declared before the Try, so that the Catch can release the connection.
            Dim conSal As SqlConnection
            ' The procedure gets its own connection, opened only for this call. The success path
            ' disposes it explicitly, and the Catch disposes it when an error occurred after the
            ' connection object was created.
            Try

                Dim cmdSal As SqlCommand

                cmdSal = New SqlCommand()
                conSal = New SqlConnection()

                cmdSal.CommandText = "dbo.sp_saldierter_partner"
                cmdSal.CommandTimeout = Params.SqlTimeout
                ' Eingabeparameter hinzufügen:
                cmdSal.Parameters.Add(New SqlParameter("@nrpar00", SqlDbType.Int, 36, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, CInt(_rs._ResultContent._partnerNat._partnerNummer)))
                ' Typ festlegen
                cmdSal.CommandType = CommandType.StoredProcedure
                ' Verbindung herstellen:
                conSal.ConnectionString = sConnectionString_edoka
                ' The connection string is the module-wide sConnectionString_edoka, which every
                ' step in this file uses.
                conSal.Open()
                cmdSal.Connection = conSal
                ' Abfrage absenden:
                cmdSal.ExecuteNonQuery()
                ' Verbindung wieder schließen:
                conSal.Close()
                ' Aufräumarbeiten:
                cmdSal.Dispose()
                conSal.Dispose()

                ' The success line is written only after ExecuteNonQuery returned without an
                ' exception.
                strType = " saldierung"
                m_log.WriteEntry("PRIVETEC04: PartnerNat : " & _rs._ResultContent._partnerNat._partnerNummer & strType & " erfolgreich", 1)

            Catch ex As Exception
                ' Err.Description carries the same text as ex.Message here. The error sets the
                ' result to False, but Helper_UID still runs afterwards.
                m_log.WriteEntry("PRIVETEC04: PartnerNat saldierung error (sp_saldierter_partner): PNR=" & _rs._ResultContent._partnerNat._partnerNummer & ", Msg:" & Err.Description, gSeverityCodes.Error)
                bReturn = False
                ' conSal is Nothing only if the failure came before the SqlConnection was
                ' constructed. Otherwise it is disposed here, whether Open or the call failed.
                If Not conSal Is Nothing Then conSal.Dispose()
            End Try

        Else

            Try
                ' Fill creates the table with every column of the SELECT even when no row matches.
                ' That is why NewRow in the insert branch gets the full column set of partner.
                adp.Fill(ds, "partner")
                'Update oder Insert ?
                If ds.Tables(0).Rows.Count < 1 Then

                    Dim dt As DataTable

                    ' No stored row means insert. A stored row means update, and only the first
                    ' returned row is changed.
                    dt = ds.Tables(0)
                    rws = dt.NewRow

                    'Übernahme von Partnern bei Kundensegment "WEBP"

                    If _rs._ResultContent._partnerNat._kundenSegment = "WEBP" Then
                        ' For customer segment "WEBP" the segment goes into IDMSG00, and first
                        ' name, one blank and surname go into BKPAR00. For example, first name "X"
                        ' and surname "Y" give "X Y".
                        rws("IDMSG00") = _rs._ResultContent._partnerNat._kundenSegment
                        rws("BKPAR00") = _rs._ResultContent._partnerNat._vorname & " " & _rs._ResultContent._partnerNat._name
                        rws("TXADZ011") = _rs._ResultContent._partnerNat._vorname & " " & _rs._ResultContent._partnerNat._name
                    End If

                    ' The partner number is stored as received. It is the key the select above
                    ' searched for, so the next run finds this row and takes the update branch.
                    rws("nrpar00") = _rs._ResultContent._partnerNat._partnerNummer
                    ' validto is set only for a non-empty expiry date. Otherwise the new row keeps
                    ' DBNull in that column.
                    If _rs._ResultContent._partnerNat._ablaufDatum <> "" Then rws("validto") = _rs._ResultContent._partnerNat._ablaufDatum

                    ' On insert CDVIG00 is taken from __CDVIG00 without condition, unlike the
                    ' update branch. Just below, __saldiert goes through CBool: "True", "False"
                    ' and numeric text convert, and any other text throws, so the Catch logs the
                    ' partner step as failed.
                    rws("CDVIG00") = _rs._ResultContent._partnerNat.__CDVIG00

                    'Übergangsmassnahme für den Fall -dass Partner "saldiert - inaktiv" reaktiviert wird.
                    rws("saldiert") = CBool(_rs._ResultContent._partnerNat.__saldiert)

                    rws("cdvsa00") = 0
                    rws("azepl00") = 1
                    ' nrparad is the partner number with "00" in front, so "4711" becomes
                    ' "004711".
                    rws("nrparad") = "00" & _rs._ResultContent._partnerNat._partnerNummer
                    ' All fourteen letterhead lines start as empty strings rather than DBNull.
                    ' partnerHauptadresse and partnerVersandadresse choose their letterhead case
                    ' by comparing these columns with "".
                    rws("TXADZ012") = ""
                    rws("TXADZ022") = ""
                    rws("TXADZ032") = ""
                    rws("TXADZ042") = ""
                    rws("TXADZ052") = ""
                    rws("TXADZ062") = ""
                    rws("TXADZ072") = ""
                    rws("TXADZ011") = ""
                    rws("TXADZ021") = ""
                    rws("TXADZ031") = ""
                    rws("TXADZ041") = ""
                    rws("TXADZ051") = ""
                    rws("TXADZ061") = ""
                    rws("TXADZ071") = ""

                    ' The partner table gets timestamp format "1" together with VDMUTER. The other
                    ' tables in this method get format "2" with CDMUTER.
                    rws("TSMUT00") = hlp_MutDatum("1")
                    rws("VDMUTER") = Params.CDMuter

                    ' Adding the row marks it Added, so Update sends an INSERT for it.
                    dt.Rows.Add(rws)

                    strType = " insert"
                Else

                    'Daten identisch ? --> Wenn nein: update
                    'Übernahme von Partnern bei Kundensegment "WEBP"

                    If _rs._ResultContent._partnerNat._kundenSegment = "WEBP" Then
                        ' In the update branch the WEBP fields are overwritten the same way as on
                        ' insert.
                        ds.Tables(0).Rows(0)("IDMSG00") = _rs._ResultContent._partnerNat._kundenSegment
                        ds.Tables(0).Rows(0)("BKPAR00") = _rs._ResultContent._partnerNat._vorname & " " & _rs._ResultContent._partnerNat._name
                        ds.Tables(0).Rows(0)("TXADZ011") = _rs._ResultContent._partnerNat._vorname & " " & _rs._ResultContent._partnerNat._name
                    End If

                    ' From here on, most fields of the stored row change only when the incoming
                    ' value is non-empty. An empty field in the record never clears stored data.
                    If _rs._ResultContent._partnerNat._ablaufDatum <> "" Then ds.Tables(0).Rows(0)("validto") = _rs._ResultContent._partnerNat._ablaufDatum

                    ' CDVIG00 is replaced from __CDVIG00 only when _versandInstruktion is filled.
                    If _rs._ResultContent._partnerNat._versandInstruktion <> "" Then ds.Tables(0).Rows(0)("CDVIG00") = _rs._ResultContent._partnerNat.__CDVIG00

                    'Übergangsmassnahme für den Fall -dass Partner "saldiert - inaktiv" reaktiviert wird.
                    If hlp_Check_Saldierung(_rs._ResultContent._partnerNat._ablaufDatum, _rs._ResultContent._partnerNat.__SAREC00) = False Then
                        ' A stored saldiert flag of True is cleared when the incoming __saldiert
                        ' converts to False. A stored False is never set to True by this branch.
                        If ds.Tables(0).Rows(0)("saldiert") = True And Not CBool(_rs._ResultContent._partnerNat.__saldiert) Then
                            ds.Tables(0).Rows(0)("saldiert") = False
                        End If
                    End If

                    ' The timestamp and VDMUTER are written on every update. Setting any field
                    ' marks the row Modified, so Update always sends at least these two columns.
                    ds.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("1")
                    ds.Tables(0).Rows(0)("VDMUTER") = Params.CDMuter

                    strType = " update"
                End If

                ' Anweisungen in der DB ausführen
                sqlcb = New SqlCommandBuilder(adp)
                ' The SqlCommandBuilder created just above attaches to the adapter and derives
                ' INSERT and UPDATE statements from the SELECT. This needs a key column in the
                ' partner result; without one, Update throws for a changed row and the Catch logs
                ' it.
                adp.Update(ds, "partner")
                adp.Dispose()

                ' Clear empties only the local DataSet. The database change was made by Update.
                ds.Clear()
                m_log.WriteEntry("PRIVETEC04: PartnerNat partner: " & _rs._ResultContent._partnerNat._partnerNummer & strType & " erfolgreich", 1)
            Catch ex As Exception
                ' A failure here sets the result to False, but the etparn step still runs for the
                ' same partner.
                m_log.WriteEntry("PRIVETEC04: DBHandling.partnerNat, Tabelle partner: " & ex.Message, gSeverityCodes.Error)
                bReturn = False
            End Try

            '_______________________________________________________________________________________________________
            ' ETPARN

            ds2 = New DataSet
            ' Same select–change–update pattern for etparn, keyed by the same partner number.
            adp2 = New SqlDataAdapter("select * from etparn where nrpar00 = @nrpar00", sConnectionString_edoka)
            adp2.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
            adp2.SelectCommand.CommandTimeout = Params.SqlTimeout
            Try
                ' An empty result again leads to a new row built from the full column set returned
                ' by the SELECT.
                adp2.Fill(ds2, "etparn")
                'Update oder Insert ?
                If ds2.Tables(0).Rows.Count < 1 Then

                    Dim dt As DataTable

                    dt = ds2.Tables(0)
                    rws = dt.NewRow

                    rws("nrpar00") = _rs._ResultContent._partnerNat._partnerNummer
                    rws("BEBERAL") = _rs._ResultContent._partnerNat._beruf
                    ' BirthDate is skipped when empty or equal to the all-zero text. In that case
                    ' DMGEB00 stays DBNull in a new row and unchanged in a stored one.
                    If (_rs._ResultContent._partnerNat.BirthDate <> "") And (_rs._ResultContent._partnerNat.BirthDate <> "00.00.0000") Then rws("DMGEB00") = _rs._ResultContent._partnerNat.BirthDate

                    rws("NRSEX00") = _rs._ResultContent._partnerNat._sex
                    rws("SAREC00") = _rs._ResultContent._partnerNat.__SAREC00

                    ' A new etparn row starts with fixed values in these columns. NRVRN00 9999 and
                    ' the CDMUTER/TSMUT00/DMERF00 trio recur in every row this module inserts.
                    rws("NRABE00") = 0
                    rws("NRVRN00") = 9999
                    ' BirthYear is written as supplied, also when BirthDate was skipped.
                    rws("DMGEBJJ") = _rs._ResultContent._partnerNat.BirthYear
                    rws("DMTODJJ") = 0
                    rws("BEGEB00") = ""
                    rws("BEBGO00") = ""
                    rws("NRZVS00") = 0
                    rws("NRGST00") = 0
                    rws("NRABD00") = 0
                    rws("NRBER01") = 0
                    rws("NRBER02") = 0
                    rws("NRERW00") = 99
                    rws("CDAHV00") = ""
                    rws("NRBVG00") = 0
                    rws("CDIPA00") = ""
                    rws("CDMUTER") = Params.CDMuter
                    ' TSMUT00 uses format "2" (day.month.year hour:minute:second) and DMERF00
                    ' format "3" (day.month.year only). Both are read from the clock at the moment
                    ' of the call.
                    rws("TSMUT00") = hlp_MutDatum("2")
                    rws("DMERF00") = hlp_MutDatum("3")

                    dt.Rows.Add(rws)

                    strType = " insert"
                Else

                    'Daten identisch ? --> Wenn nein: update
                    '<> "00.00.0000" hinzugefügt, weil Daten in diesem Format von ADM kommen
                    If _rs._ResultContent._partnerNat._beruf <> "" Then ds2.Tables(0).Rows(0)("BEBERAL") = _rs._ResultContent._partnerNat._beruf
                    ' The same date filter applies on update, so a stored birth date is not
                    ' overwritten with the all-zero text.
                    If (_rs._ResultContent._partnerNat.BirthDate <> "") And (_rs._ResultContent._partnerNat.BirthDate <> "00.00.0000") Then ds2.Tables(0).Rows(0)("DMGEB00") = _rs._ResultContent._partnerNat.BirthDate
                    If _rs._ResultContent._partnerNat._sex <> "" Then ds2.Tables(0).Rows(0)("NRSEX00") = _rs._ResultContent._partnerNat._sex
                    If _rs._ResultContent._partnerNat.__SAREC00 <> "" Then ds2.Tables(0).Rows(0)("SAREC00") = _rs._ResultContent._partnerNat.__SAREC00

                    ' CDMUTER and TSMUT00 change on every update, even when no other field was
                    ' supplied.
                    ds2.Tables(0).Rows(0)("CDMUTER") = Params.CDMuter
                    ds2.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("2")

                    strType = " update"

                End If

                ' Anweisungen in der DB ausführen
                sqlcb = New SqlCommandBuilder(adp2)
                ' The builder created for adp2 generates the INSERT or UPDATE for etparn from its
                ' SELECT.
                adp2.Update(ds2, "etparn")
                adp2.Dispose()

                ds2.Clear()
                m_log.WriteEntry("PRIVETEC04: PartnerNat etparn: " & _rs._ResultContent._partnerNat._partnerNummer & strType & " erfolgreich", 1)
            Catch ex As Exception
                m_log.WriteEntry("PRIVETEC04: DBHandling.partnerNat, Tabelle etparn: " & ex.Message, gSeverityCodes.Error)
                bReturn = False
            End Try

            '_______________________________________________________________________________________________________
            ' EdoKa_EtPar0

            ds3 = New DataSet
            ' Same pattern for edoka_EtPar0. Advisor, domicile, nationality, handling form,
            ' language and status come from the record, and the remaining columns get fixed
            ' starting values on insert.
            adp3 = New SqlDataAdapter("select * from edoka_EtPar0 where nrpar00 = @nrpar00", sConnectionString_edoka)
            adp3.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
            adp3.SelectCommand.CommandTimeout = Params.SqlTimeout
            Try
                adp3.Fill(ds3, "edoka_EtPar0")
                'Update oder Insert ?
                If ds3.Tables(0).Rows.Count < 1 Then

                    Dim dt As DataTable

                    dt = ds3.Tables(0)
                    rws = dt.NewRow

                    rws("nrpar00") = _rs._ResultContent._partnerNat._partnerNummer
                    ' NRBEU01 receives the advisor id, which may be the substitute chosen at the
                    ' start of the method.
                    rws("NRBEU01") = _rs._ResultContent._partnerNat._betreuerId
                    rws("NRDOM00") = _rs._ResultContent._partnerNat._domizilCode

                    rws("NRNAT01") = _rs._ResultContent._partnerNat.__NRNAT01
                    rws("CDPAW00") = _rs._ResultContent._partnerNat._partnerAbwicklungsformCode
                    rws("NRSPA00") = _rs._ResultContent._partnerNat._sprache
                    rws("SAREC00") = _rs._ResultContent._partnerNat.__SAREC00

                    rws("BKPAR00") = ""
                    rws("NRVRN00") = 9999
                    ' DMPAREO gets the current time as text in the process's current culture
                    ' format, not in one of the hlp_MutDatum formats.
                    rws("DMPAREO") = CStr(Now())
                    rws("NRERF00") = 1
                    rws("NRAFG00") = 0
                    rws("NRRST00") = 1
                    rws("NRGSR00") = 1
                    rws("NRBON00") = 0
                    rws("NRBBG00") = 0
                    rws("CDDOMKT") = ""
                    rws("NRDOMRI") = 0
                    rws("NRDOMGE") = 0
                    rws("NRNAT02") = 0
                    rws("SAWBG00") = ""
                    rws("NRBEE00") = 0
                    rws("SAINT00") = ""
                    ' BKPARSQ and CDPARSQ hold the short name cut to 255 characters, the second
                    ' one in upper case. Short name "ab" gives "ab" and "AB". Prefixing "" turns a
                    ' missing value into an empty string.
                    rws("BKPARSQ") = "" & Left(_rs._ResultContent._partnerNat._kurzname, 255) ' auf 255 Zeichen gekürzt
                    rws("CDPARSQ") = "" & Left(UCase(_rs._ResultContent._partnerNat._kurzname), 255) ' auf 255 Zeichen gekürzt
                    rws("SAKTRNA") = 5

                    rws("CDMUTER") = Params.CDMuter
                    rws("TSMUT00") = hlp_MutDatum("2")
                    rws("DMERF00") = hlp_MutDatum("3")

                    dt.Rows.Add(rws)

                    strType = " insert"
                Else

                    'Daten identisch ? --> Wenn nein: update

                    If _rs._ResultContent._partnerNat._betreuerId <> "" Then ds3.Tables(0).Rows(0)("NRBEU01") = _rs._ResultContent._partnerNat._betreuerId
                    ' Domicile, handling form, language and status are overwritten only when
                    ' delivered non-empty.
                    If _rs._ResultContent._partnerNat._domizilCode <> "" Then ds3.Tables(0).Rows(0)("NRDOM00") = _rs._ResultContent._partnerNat._domizilCode
                    ' NRNAT01 is written from __NRNAT01, but only when _nationalitaet is filled.
                    If _rs._ResultContent._partnerNat._nationalitaet <> "" Then ds3.Tables(0).Rows(0)("NRNAT01") = _rs._ResultContent._partnerNat.__NRNAT01
                    If _rs._ResultContent._partnerNat._partnerAbwicklungsformCode <> "" Then ds3.Tables(0).Rows(0)("CDPAW00") = _rs._ResultContent._partnerNat._partnerAbwicklungsformCode
                    If _rs._ResultContent._partnerNat._sprache <> "" Then ds3.Tables(0).Rows(0)("NRSPA00") = _rs._ResultContent._partnerNat._sprache
                    If _rs._ResultContent._partnerNat.__SAREC00 <> "" Then ds3.Tables(0).Rows(0)("SAREC00") = _rs._ResultContent._partnerNat.__SAREC00

                    ds3.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("2")
                    ds3.Tables(0).Rows(0)("CDMUTER") = Params.CDMuter

                    strType = " update"

                End If

                ' Anweisungen in der DB ausführen
                sqlcb = New SqlCommandBuilder(adp3)
                ' The builder for adp3 generates the statement for edoka_EtPar0 from its SELECT.
                adp3.Update(ds3, "edoka_EtPar0")
                adp3.Dispose()

                ds3.Clear()
                m_log.WriteEntry("PRIVETEC04: PartnerNat EtPar0: " & _rs._ResultContent._partnerNat._partnerNummer & strType & " erfolgreich", 1)
            Catch ex As Exception
                m_log.WriteEntry("PRIVETEC04: DBHandling.partnerNat, Tabelle EtPar0: " & ex.Message, gSeverityCodes.Error)
                bReturn = False
            End Try

            '_______________________________________________________________________________________________________
            ' PARTNER_HAUPTADRESSE
            ds4 = New DataSet
            ' Only surname, first name and CDPAW00 are written to partner_Hauptadresse here. The
            ' full address is written later by partnerHauptadresse, which does nothing when this
            ' row is missing.
            adp4 = New SqlDataAdapter("select * from partner_Hauptadresse where nrpar00 = @nrpar00", sConnectionString_edoka)
            adp4.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
            adp4.SelectCommand.CommandTimeout = Params.SqlTimeout
            Try
                adp4.Fill(ds4, "partner_Hauptadresse")
                'Update oder Insert ?
                If ds4.Tables(0).Rows.Count < 1 Then

                    Dim dt As DataTable

                    dt = ds4.Tables(0)
                    rws = dt.NewRow

                    rws("nrpar00") = _rs._ResultContent._partnerNat._partnerNummer
                    rws("BENNMZ1") = _rs._ResultContent._partnerNat._name
                    rws("BEVNM01") = _rs._ResultContent._partnerNat._vorname

                    ' CDPAW00 later decides in partnerHauptadresse whether names go into the BENAM
                    ' or the BENNM columns.
                    rws("CDPAW00") = _rs._ResultContent._partnerNat._partnerAbwicklungsformCode

                    rws("CDMUTER") = Params.CDMuter
                    rws("TSMUT00") = hlp_MutDatum("2")
                    rws("DMERF00") = hlp_MutDatum("3")

                    dt.Rows.Add(rws)

                    strType = " insert"
                Else

                    'Daten identisch ? --> Wenn nein: update
                    If _rs._ResultContent._partnerNat._name <> "" Then ds4.Tables(0).Rows(0)("BENNMZ1") = _rs._ResultContent._partnerNat._name
                    ' First name and handling form also stay unchanged when delivered empty.
                    If _rs._ResultContent._partnerNat._vorname <> "" Then ds4.Tables(0).Rows(0)("BEVNM01") = _rs._ResultContent._partnerNat._vorname

                    If _rs._ResultContent._partnerNat._partnerAbwicklungsformCode <> "" Then ds4.Tables(0).Rows(0)("CDPAW00") = _rs._ResultContent._partnerNat._partnerAbwicklungsformCode

                    ds4.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("2")
                    ds4.Tables(0).Rows(0)("CDMUTER") = Params.CDMuter

                    strType = " update"

                End If

                ' Anweisungen in der DB ausführen
                sqlcb = New SqlCommandBuilder(adp4)
                adp4.Update(ds4, "partner_Hauptadresse")
                adp4.Dispose()

                ds4.Clear()
                m_log.WriteEntry("PRIVETEC04: PartnerNat partner_Hauptadresse: " & _rs._ResultContent._partnerNat._partnerNummer & strType & " erfolgreich", 1)
            Catch ex As Exception
                m_log.WriteEntry("PRIVETEC04: DBHandling.partnerNat, Tabelle partner_Hauptadresse: " & ex.Message, gSeverityCodes.Error)
                bReturn = False
            End Try

            '_______________________________________________________________________________________________________
            ' EdoKa_EtBez0

            ds5 = New DataSet
            ' Same pattern for the advisor relation in edoka_etbez0. A new row needs a generated
            ' key because the table is keyed by NRBEZ00, not by the partner number.
            adp5 = New SqlDataAdapter("select * from edoka_etbez0 where nrpar00 = @nrpar00", sConnectionString_edoka)
            adp5.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
            adp5.SelectCommand.CommandTimeout = Params.SqlTimeout
            Try
                adp5.Fill(ds5, "edoka_etbez0")
                'Update oder Insert ?
                If ds5.Tables(0).Rows.Count < 1 Then

                    Dim dt As DataTable

                    dt = ds5.Tables(0)
                    rws = dt.NewRow

                    ' A new advisor relation gets its key as the highest NRBEZ00 plus one.
                    ' hlp_GetNewKey_etbez0 returns 0 on an empty table; any other error is caught below.
                    rws("NRBEZ00") = hlp_GetNewKey_etbez0()
                    ' The advisor id may again be the substitute chosen at the start of the
                    ' method.
                    rws("NRBEU01") = _rs._ResultContent._partnerNat._betreuerId
                    rws("NRVRN00") = 9999
                    ' NRBEO00 is fixed at 200 for rows created here.
                    rws("NRBEO00") = 200
                    rws("NRPAR00") = _rs._ResultContent._partnerNat._partnerNummer
                    rws("SAREC00") = _rs._ResultContent._partnerNat.__SAREC00
                    rws("CDMUTER") = Params.CDMuter
                    rws("TSMUT00") = hlp_MutDatum("2")
                    rws("DMERF00") = hlp_MutDatum("3")

                    dt.Rows.Add(rws)

                    strType = " insert"
                Else

                    'Daten identisch ? --> Wenn nein: update
                    If _rs._ResultContent._partnerNat._betreuerId <> "" Then ds5.Tables(0).Rows(0)("NRBEU01") = _rs._ResultContent._partnerNat._betreuerId
                    ' An existing relation only gets a new advisor id when one is supplied. Its
                    ' key NRBEZ00 is never changed.
                    ds5.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("2")
                    ds5.Tables(0).Rows(0)("CDMUTER") = Params.CDMuter

                    strType = " update"
                End If

                ' Anweisungen in der DB ausführen
                sqlcb = New SqlCommandBuilder(adp5)
                adp5.Update(ds5, "edoka_etbez0")
                adp5.Dispose()

                ds5.Clear()
                m_log.WriteEntry("PRIVETEC04: PartnerNat edoka_etbez0: " & _rs._ResultContent._partnerNat._partnerNummer & strType & " erfolgreich", 1)
            Catch ex As Exception
                m_log.WriteEntry("PRIVETEC04: DBHandling.partnerNat, Tabelle edoka_etbez0: " & ex.Message, gSeverityCodes.Error)
                bReturn = False
            End Try

            '_______________________________________________________________________________________________________
            'ET_MIA0
            ds6 = New DataSet
            ' A non-empty _AngestelltenArt creates or updates the rows in edoka_etmia0_data
            ' (status 2) and etmia0. An empty one deletes the etmia0 row and sets
            ' edoka_etmia0_data to status 7. Example: _AngestelltenArt "" with stored rows sends a
            ' DELETE on etmia0, then UPDATE … SET sarec00 = 7.
            If _rs._ResultContent._partnerNat._AngestelltenArt <> "" Then

                Dim cmdM0 As SqlCommand
                Dim conM0 As SqlConnection

                ' This select is used only to decide between insert and update. An existing row is
                ' changed by a plain UPDATE statement, not through the adapter.
                adp6 = New SqlDataAdapter("select * from edoka_etmia0_data where nrpar00 = @nrpar00", sConnectionString_edoka)
                adp6.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
                adp6.SelectCommand.CommandTimeout = Params.SqlTimeout
                Try
                    adp6.Fill(ds6, "edoka_etmia0_data")
                    'Update oder Insert ?
                    If ds6.Tables(0).Rows.Count < 1 Then

                        Dim dt As DataTable

                        dt = ds6.Tables(0)
                        rws = dt.NewRow

                        rws("NRPAR00") = _rs._ResultContent._partnerNat._partnerNummer
                        rws("NRVRN00") = 9999
                        ' CDIDF00 and BKMIA00 both get the fixed log prefix text, and NRSPA00 gets
                        ' 1, for every row created here.
                        rws("CDIDF00") = "PRIVETEC04"
                        rws("NRSPA00") = 1
                        rws("BKMIA00") = "PRIVETEC04"
                        rws("NRBTI00") = 0
                        rws("NRTEL00") = ""
                        rws("NRTFX00") = ""
                        rws("SABEU00") = "N"
                        rws("BEEML00") = ""

                        rws("CDMUTER") = Params.CDMuter
                        rws("TSMUT00") = hlp_MutDatum("2")
                        rws("DMERF00") = hlp_MutDatum("3")

                        ' Status "2" matches the value the UPDATE in the else branch sets for an
                        ' existing row.
                        rws("SAREC00") = "2"


                        dt.Rows.Add(rws)

                        ' Unlike the earlier steps, Update runs inside the insert branch, because
                        ' the existing-row branch does not go through the adapter.
                        sqlcb = New SqlCommandBuilder(adp6)
                        adp6.Update(ds6, "edoka_etmia0_data")
                        adp6.Dispose()
                        ds6.Clear()

                        strType = " insert"
                    Else
                        ' The UPDATE sets sarec00 to 2 on every row with this partner number and
                        ' leaves all other columns as stored. It has its own Try, so its errors
                        ' are logged separately from the Fill above.
                        Try
                            cmdM0 = New SqlCommand()
                            conM0 = New SqlConnection()


                            ' Only the status column is changed here.
                            cmdM0.CommandText = "UPDATE edoka_etmia0_data SET sarec00 = 2 WHERE nrpar00 = @nrpar00"


                            cmdM0.CommandTimeout = Params.SqlTimeout
                            ' Eingabeparameter hinzufügen:
                            cmdM0.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
                            ' Verbindung herstellen:
                            conM0.ConnectionString = sConnectionString_edoka
                            conM0.Open()
                            cmdM0.Connection = conM0
                            ' Abfrage absenden:
                            cmdM0.ExecuteNonQuery()
                            ' Verbindung wieder schließen:
                            conM0.Close()
                            ' Aufräumarbeiten:
                            cmdM0.Dispose()
                            conM0.Dispose()


                            strType = " update"
                        Catch ex As Exception
                            m_log.WriteEntry("PRIVETEC04: DBHandling.partnerNat, Tabelle edoka_etmia0_data: " & ex.Message, gSeverityCodes.Error)
                            bReturn = False
                            ' Disposes the connection only when the Try got as far as creating it.
                            If Not conM0 Is Nothing Then conM0.Dispose()
                        End Try


                    End If

                Catch ex As Exception
                    m_log.WriteEntry("PRIVETEC04: DBHandling.partnerNat, Tabelle edoka_etmia0_data: " & ex.Message, gSeverityCodes.Error)
                    bReturn = False
                End Try

                m_log.WriteEntry("PRIVETEC04: PartnerNat edoka_etmia0_data: " & _rs._ResultContent._partnerNat._partnerNummer & strType & " erfolgreich", 1)

                ' A fresh DataSet replaces ds6 before etmia0 is read, so Tables(0) below is the
                ' etmia0 table and not the earlier one.
                ds6 = New DataSet
                Dim adp7 As SqlDataAdapter
                adp7 = New SqlDataAdapter("select * from etmia0 where nrpar00 = @nrpar00", sConnectionString_edoka)
                adp7.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
                adp7.SelectCommand.CommandTimeout = Params.SqlTimeout
                Try
                    adp7.Fill(ds6, "etmia0")
                    'Update oder Insert ?
                    If ds6.Tables(0).Rows.Count < 1 Then
                        Dim dt As DataTable

                        dt = ds6.Tables(0)
                        rws = dt.NewRow
                        ' Only NRPAR00 is set, so every other etmia0 column stays DBNull in the
                        ' new row.
                        rws("NRPAR00") = _rs._ResultContent._partnerNat._partnerNummer
                        dt.Rows.Add(rws)
                        sqlcb = New SqlCommandBuilder(adp7)
                        adp7.Update(ds6, "etmia0")
                        adp7.Dispose()
                        ds6.Clear()
                        ' A stored etmia0 row is only checked for existence and never changed; the
                        ' label " Überprüfung" marks that case.
                        strType = " insert"
                    Else
                        'Do Nothing
                        strType = " Überprüfung"
                    End If
                Catch ex As Exception
                    m_log.WriteEntry("PRIVETEC04: DBHandling.partnerNat, Tabelle etmia0: " & ex.Message, gSeverityCodes.Error)
                    bReturn = False
                End Try
                m_log.WriteEntry("PRIVETEC04: PartnerNat etmia0: " & _rs._ResultContent._partnerNat._partnerNummer & strType & " erfolgreich", 1)
            Else

                Dim cmdM0_0 As SqlCommand
                Dim conM0_0 As SqlConnection

                Try
                    cmdM0_0 = New SqlCommand()
                    conM0_0 = New SqlConnection()


                    ' Without _AngestelltenArt the etmia0 row is removed. When no row exists, the
                    ' DELETE affects nothing and still counts as success.
                    cmdM0_0.CommandText = "DELETE FROM etmia0 WHERE nrpar00 = @nrpar00"


                    cmdM0_0.CommandTimeout = Params.SqlTimeout
                    ' Eingabeparameter hinzufügen:
                    cmdM0_0.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
                    ' Verbindung herstellen:
                    conM0_0.ConnectionString = sConnectionString_edoka
                    conM0_0.Open()
                    cmdM0_0.Connection = conM0_0
                    ' Abfrage absenden:
                    cmdM0_0.ExecuteNonQuery()
                    ' Verbindung wieder schließen:
                    conM0_0.Close()
                    ' Aufräumarbeiten:
                    cmdM0_0.Dispose()
                    conM0_0.Dispose()


                    strType = " delete"
                Catch ex As Exception
                    m_log.WriteEntry("PRIVETEC04: DBHandling.partnerNat, Tabelle etmia0: " & ex.Message, gSeverityCodes.Error)
                    bReturn = False
                    ' Same disposal rule as above: only a connection that was created gets
                    ' disposed.
                    If Not conM0_0 Is Nothing Then conM0_0.Dispose()
                End Try
                m_log.WriteEntry("PRIVETEC04: PartnerNat etmia0: " & _rs._ResultContent._partnerNat._partnerNummer & strType & " erfolgreich", 1)

                Dim cmdM0 As SqlCommand
                Dim conM0 As SqlConnection

                Try
                    cmdM0 = New SqlCommand()
                    conM0 = New SqlConnection()


                    ' Status 7 is kept on every edoka_etmia0_data row of the partner instead of
                    ' deleting the rows. The value is the same one hlp_Check_Saldierung tests for.
                    cmdM0.CommandText = "UPDATE edoka_etmia0_data SET sarec00 = 7 WHERE nrpar00 = @nrpar00"


                    cmdM0.CommandTimeout = Params.SqlTimeout
                    ' Eingabeparameter hinzufügen:
                    cmdM0.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
                    ' Verbindung herstellen:
                    conM0.ConnectionString = sConnectionString_edoka
                    conM0.Open()
                    cmdM0.Connection = conM0
                    ' Abfrage absenden:
                    cmdM0.ExecuteNonQuery()
                    ' Verbindung wieder schließen:
                    conM0.Close()
                    ' Aufräumarbeiten:
                    cmdM0.Dispose()
                    conM0.Dispose()


                    strType = " update"
                Catch ex As Exception
                    m_log.WriteEntry("PRIVETEC04: DBHandling.partnerNat, Tabelle edoka_etmia0_data: " & ex.Message, gSeverityCodes.Error)
                    bReturn = False
                    If Not conM0 Is Nothing Then conM0.Dispose()
                End Try

                m_log.WriteEntry("PRIVETEC04: PartnerNat edoka_etmia0_data: " & _rs._ResultContent._partnerNat._partnerNummer & strType & " erfolgreich", 1)
            End If

            '_______________________________________________________________________________________________________
            'ET_VIP0
            ds6 = New DataSet
            Dim adp8 As SqlDataAdapter

            ' VIP data is kept only for a code that is non-empty and not "N" in either case. So
            ' "n" and "" both go to the else branch.
            If _rs._ResultContent._partnerNat._vipCode <> "" And UCase(_rs._ResultContent._partnerNat._vipCode) <> "N" Then
                adp8 = New SqlDataAdapter("select * from edoka_etvip0_data where nrpar00 = @nrpar00", sConnectionString_edoka)
                adp8.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
                adp8.SelectCommand.CommandTimeout = Params.SqlTimeout
                Try
                    ' The result decides only between creating a row and leaving a stored one as
                    ' it is.
                    adp8.Fill(ds6, "edoka_etvip0_data")
                    'Update oder Insert ?
                    If ds6.Tables(0).Rows.Count < 1 Then
                        strType = " insert"

                        Dim dt As DataTable

                        dt = ds6.Tables(0)
                        rws = dt.NewRow

                        rws("NRPAR00") = _rs._ResultContent._partnerNat._partnerNummer
                        rws("NRVRN00") = 9999
                        ' A new VIP row starts with NRVIP00 1 and status 2. TSMUT00 and DSMUT00
                        ' both get timestamp format "2".
                        rws("NRVIP00") = 1
                        rws("SAREC00") = 2
                        rws("CDMUTER") = Params.CDMuter
                        rws("TSMUT00") = hlp_MutDatum("2")
                        rws("DSMUT00") = hlp_MutDatum("2")

                        dt.Rows.Add(rws)

                        sqlcb = New SqlCommandBuilder(adp8)
                        adp8.Update(ds6, "edoka_etvip0_data")
                        adp8.Dispose()

                        ds6.Clear()
                    Else
                        ' An existing VIP row is left unchanged. A row that an earlier run set to
                        ' status 7 keeps that status even when a VIP code arrives again.
                        strType = " Überprüfung"
                    End If
                Catch ex As Exception
                    m_log.WriteEntry("PRIVETEC04: DBHandling.partnerNat, Tabelle edoka_etvip0_data: " & ex.Message, gSeverityCodes.Error)
                    bReturn = False
                End Try
            Else

                ' Declared before the Try, so that the Catch can release the connection.
                Dim conM0 As SqlConnection
                Try
                    Dim cmdM0 As SqlCommand

                    cmdM0 = New SqlCommand()
                    conM0 = New SqlConnection()


                    ' Sets status 7 on any stored VIP row. With no row the statement changes
                    ' nothing, which is why the log label names both outcomes.
                    cmdM0.CommandText = "UPDATE edoka_etvip0_data SET SAREC00 = 7 WHERE nrpar00 = @nrpar00"


                    cmdM0.CommandTimeout = Params.SqlTimeout
                    ' Eingabeparameter hinzufügen:
                    cmdM0.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerNat._partnerNummer)
                    ' Verbindung herstellen:
                    conM0.ConnectionString = sConnectionString_edoka
                    conM0.Open()
                    cmdM0.Connection = conM0
                    ' Abfrage absenden:
                    cmdM0.ExecuteNonQuery()
                    ' Verbindung wieder schließen:
                    conM0.Close()
                    ' Aufräumarbeiten:
                    cmdM0.Dispose()
                    conM0.Dispose()


                    strType = " inaktiv oder nicht vorhanden"
                Catch ex As Exception
                    m_log.WriteEntry("PRIVETEC04: DBHandling.partnerNat, Tabelle edoka_etvip0_data: " & ex.Message, gSeverityCodes.Error)
                    bReturn = False
                    If Not conM0 Is Nothing Then conM0.Dispose()
                End Try


            End If

            m_log.WriteEntry("PRIVETEC04: PartnerNat edoka_etvip0: " & _rs._ResultContent._partnerNat._partnerNummer & strType & " erfolgreich", 1)

        End If

        ' Runs in every path, after the closing procedure or after all table steps. Its own errors
        ' are only logged and never change the result. The CInt here is outside any Try, so a
        ' non-numeric partner number throws out of partnerNat.
        Helper_UID(CInt(_rs._ResultContent._partnerNat._partnerNummer), _rs._ResultContent._partnerNat._uid)

        ' False when any step above logged an error. Steps that succeeded before or after it
        ' remain written.
        Return bReturn

    End Function


    ''' <summary>
    ''' Same flow as partnerNat for the partner held in _partnerJur. Etparu (registration date and
    ''' year, branch code) takes the place of etparn. There is no WEBP handling and no etmia0 step,
    ''' and Helper_UID again runs last in both paths.
    ''' </summary>
    Function partnerJur() As Boolean
        '---------------------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim bReturn As Boolean = True
        Dim adp As SqlDataAdapter
        Dim adp2 As SqlDataAdapter
        Dim adp3 As SqlDataAdapter
        Dim adp4 As SqlDataAdapter
        Dim adp5 As SqlDataAdapter
        Dim rws As DataRow
        Dim ds As DataSet
        Dim ds2 As DataSet
        Dim ds3 As DataSet
        Dim ds4 As DataSet
        Dim ds5 As DataSet
        Dim ds6 As DataSet
        Dim sqlcb As SqlCommandBuilder
        Dim strType As String = "" ' für Log updating or inserting

        '---------------------------------------------------------------------------------------------------------------------------------------------


        'Kein Betreuer --> Ersatzbetreuer ermitteln
        If _rs._ResultContent._partnerJur._betreuerId = "" Then
            ' Same substitution as in partnerNat. The chosen id is written back into _partnerJur
            ' before the edoka_EtPar0 and edoka_etbez0 steps read it.
            _rs._ResultContent._partnerJur._betreuerId = hlp_GetBetreuerID_Substitute(_rs._ResultContent._partnerJur._partnerNummer)
        End If

        '_______________________________________________________________________________________________________
        ' PARTNER

        ds = New DataSet
        adp = New SqlDataAdapter("select * from partner where nrpar00 = @nrpar00", sConnectionString_edoka)
        adp.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerJur._partnerNummer)
        adp.SelectCommand.CommandTimeout = Params.SqlTimeout

        ' Same closing rule: status "7" with an empty or non-future expiry date runs only the
        ' stored procedure and skips every table step.
        If hlp_Check_Saldierung(_rs._ResultContent._partnerJur._ablaufDatum, _rs._ResultContent._partnerJur.__SAREC00) = True Then
            'Fall Saldierung
            '______________________________________
            'SP: sp_saldierter_partner
            'Parameter: 
            '@nrpar00 = Partnernummer as Int
            'saldiert den entsprechenden Partner
            ' Declared before the Try, so that the Catch can release the connection.
            Dim conSal As SqlConnection
            Try

                Dim cmdSal As SqlCommand

                cmdSal = New SqlCommand()
                conSal = New SqlConnection()

                ' The procedure is called by name with CommandType StoredProcedure, set a few
                ' statements below.
                cmdSal.CommandText = "dbo.sp_saldierter_partner"
                cmdSal.CommandTimeout = Params.SqlTimeout
                ' Eingabeparameter hinzufügen:
                cmdSal.Parameters.Add(New SqlParameter("@nrpar00", SqlDbType.Int, 36, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, CInt(_rs._ResultContent._partnerJur._partnerNummer)))
                ' Typ festlegen
                cmdSal.CommandType = CommandType.StoredProcedure
                ' Verbindung herstellen:
                conSal.ConnectionString = sConnectionString_edoka
                conSal.Open()
                cmdSal.Connection = conSal
                ' Abfrage absenden:
                cmdSal.ExecuteNonQuery()
                ' Verbindung wieder schließen:
                conSal.Close()
                ' Aufräumarbeiten:
                cmdSal.Dispose()
                conSal.Dispose()

                strType = " saldierung"
                m_log.WriteEntry("PRIVETEC04: PartnerJur : " & _rs._ResultContent._partnerJur._partnerNummer & strType & " erfolgreich", 1)

            Catch ex As Exception
                ' The error is logged with the partner number, sets the result to False, and
                ' Helper_UID still runs afterwards.
                m_log.WriteEntry("PRIVETEC04: PartnerJur saldierung error (sp_saldierter_partner): PNR=" & _rs._ResultContent._partnerJur._partnerNummer & ", Msg:" & Err.Description, gSeverityCodes.Error)
                bReturn = False
                If Not conSal Is Nothing Then conSal.Dispose()
            End Try

            '______________________________________

        Else
            Try
                ' Fill again creates the partner table schema even when no row matches, so the
                ' insert branch gets every column.
                adp.Fill(ds, "partner")
                'Update oder Insert ?
                If ds.Tables(0).Rows.Count < 1 Then

                    Dim dt As DataTable

                    dt = ds.Tables(0)
                    rws = dt.NewRow

                    'den default aus der edoka_edmt0 kann man hier nicht verwenden, weil edoka_edmt0 branchenabhängig ist

                    rws("nrpar00") = _rs._ResultContent._partnerJur._partnerNummer
                    ' validto stays DBNull in a new row when no expiry date is delivered.
                    If _rs._ResultContent._partnerJur._ablaufDatum <> "" Then rws("validto") = _rs._ResultContent._partnerJur._ablaufDatum

                    ' CBool accepts "True", "False" and numeric text. Any other __saldiert value
                    ' throws, and the partner step is logged as failed.
                    rws("saldiert") = CBool(_rs._ResultContent._partnerJur.__saldiert)


                    rws("CDVIG00") = _rs._ResultContent._partnerJur.__CDVIG00
                    rws("cdvsa00") = 0
                    rws("azepl00") = 1
                    ' Same "00" prefix as in partnerNat, so "4711" becomes "004711".
                    rws("nrparad") = "00" & _rs._ResultContent._partnerJur._partnerNummer
                    rws("TXADZ012") = ""
                    rws("TXADZ022") = ""
                    rws("TXADZ032") = ""
                    rws("TXADZ042") = ""
                    rws("TXADZ052") = ""
                    rws("TXADZ062") = ""
                    rws("TXADZ072") = ""
                    rws("TXADZ011") = ""
                    rws("TXADZ021") = ""
                    rws("TXADZ031") = ""
                    rws("TXADZ041") = ""
                    rws("TXADZ051") = ""
                    rws("TXADZ061") = ""
                    rws("TXADZ071") = ""


                    ' Timestamp format "1" and VDMUTER are again specific to the partner table.
                    rws("TSMUT00") = hlp_MutDatum("1")
                    rws("VDMUTER") = Params.CDMuter

                    dt.Rows.Add(rws)

                    strType = " insert"
                Else

                    'Daten identisch ? --> Wenn nein: update

                    If _rs._ResultContent._partnerJur._ablaufDatum <> "" Then ds.Tables(0).Rows(0)("validto") = _rs._ResultContent._partnerJur._ablaufDatum
                    ' CDVIG00 changes only when _versandInstruktion is filled, and the value comes
                    ' from __CDVIG00.
                    If _rs._ResultContent._partnerJur._versandInstruktion <> "" Then ds.Tables(0).Rows(0)("CDVIG00") = _rs._ResultContent._partnerJur.__CDVIG00

                    'Übergangsmassnahme für den Fall -dass Partner "saldiert - inaktiv" reaktiviert wird.
                    If hlp_Check_Saldierung(_rs._ResultContent._partnerJur._ablaufDatum, _rs._ResultContent._partnerJur.__SAREC00) = False Then
                        ' Only clears a stored True when the incoming flag converts to False. It
                        ' never sets the flag.
                        If ds.Tables(0).Rows(0)("saldiert") = True And Not CBool(_rs._ResultContent._partnerJur.__saldiert) Then
                            ds.Tables(0).Rows(0)("saldiert") = False
                        End If
                    End If

                    ds.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("1")
                    ds.Tables(0).Rows(0)("VDMUTER") = Params.CDMuter

                    strType = " update"
                End If

                ' Anweisungen in der DB ausführen
                sqlcb = New SqlCommandBuilder(adp)
                adp.Update(ds, "partner")
                adp.Dispose()

                ds.Clear()
                m_log.WriteEntry("PRIVETEC04: PartnerJur partner: " & _rs._ResultContent._partnerJur._partnerNummer & strType & " erfolgreich", 1)
            Catch ex As Exception
                m_log.WriteEntry("PRIVETEC04: DBHandling.partnerJur, Tabelle partner: " & ex.Message, gSeverityCodes.Error)
                bReturn = False
            End Try

            '_______________________________________________________________________________________________________
            ' ETPARU

            ds2 = New DataSet
            ' Same pattern for Etparu, keyed by the partner number.
            adp2 = New SqlDataAdapter("select * from Etparu where nrpar00 = @nrpar00", sConnectionString_edoka)
            adp2.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerJur._partnerNummer)
            adp2.SelectCommand.CommandTimeout = Params.SqlTimeout
            Try
                adp2.Fill(ds2, "Etparu")
                'Update oder Insert ?
                If ds2.Tables(0).Rows.Count < 1 Then

                    Dim dt As DataTable

                    dt = ds2.Tables(0)
                    rws = dt.NewRow

                    rws("nrpar00") = _rs._ResultContent._partnerJur._partnerNummer
                    ' Registration date, year and branch code are set only when filled, on insert
                    ' as well as on update.
                    If _rs._ResultContent._partnerJur.RegistrationDate <> "" Then rws("DMGRD00") = _rs._ResultContent._partnerJur.RegistrationDate
                    If _rs._ResultContent._partnerJur.RegistrationYear <> "" Then rws("DMGRDJJ") = _rs._ResultContent._partnerJur.RegistrationYear
                    If _rs._ResultContent._partnerJur._branche <> "" Then rws("CDNOG01") = _rs._ResultContent._partnerJur._branche

                    rws("SAREC00") = _rs._ResultContent._partnerJur.__SAREC00

                    ' A new Etparu row gets fixed starting values. Here they are written as text
                    ' literals rather than numbers.
                    rws("NRVRN00") = "9999"

                    rws("DMAFLJJ") = "0"
                    rws("CDIPA00") = " "
                    ' CDSWI00 and CDIPA00 get blank-filled text instead of empty strings.
                    rws("CDSWI00") = "           "
                    rws("NRSIC00") = "0"


                    rws("CDMUTER") = Params.CDMuter
                    rws("TSMUT00") = hlp_MutDatum("2")
                    rws("DMERF00") = hlp_MutDatum("3")

                    dt.Rows.Add(rws)

                    strType = " insert"
                Else

                    'Daten identisch ? --> Wenn nein: update
                    If _rs._ResultContent._partnerJur.RegistrationDate <> "" Then ds2.Tables(0).Rows(0)("DMGRD00") = _rs._ResultContent._partnerJur.RegistrationDate
                    If _rs._ResultContent._partnerJur.RegistrationYear <> "" Then ds2.Tables(0).Rows(0)("DMGRDJJ") = _rs._ResultContent._partnerJur.RegistrationYear
                    If _rs._ResultContent._partnerJur.__SAREC00 <> "" Then ds2.Tables(0).Rows(0)("SAREC00") = _rs._ResultContent._partnerJur.__SAREC00
                    If _rs._ResultContent._partnerJur._branche <> "" Then ds2.Tables(0).Rows(0)("CDNOG01") = _rs._ResultContent._partnerJur._branche

                    ds2.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("2")
                    ds2.Tables(0).Rows(0)("CDMUTER") = Params.CDMuter
                    strType = " update"
                End If

                ' Anweisungen in der DB ausführen
                sqlcb = New SqlCommandBuilder(adp2)
                adp2.Update(ds2, "Etparu")
                adp2.Dispose()

                ds2.Clear()
                m_log.WriteEntry("PRIVETEC04: PartnerJur Etparu: " & _rs._ResultContent._partnerJur._partnerNummer & strType & " erfolgreich", 1)
            Catch ex As Exception
                m_log.WriteEntry("PRIVETEC04: DBHandling.partnerJur, Tabelle Etparu: " & ex.Message, gSeverityCodes.Error)
                bReturn = False
            End Try


            '_______________________________________________________________________________________________________
            ' EdoKa_EtPar0

            ds3 = New DataSet
            ' Same edoka_EtPar0 step as in partnerNat, fed from _partnerJur.
            adp3 = New SqlDataAdapter("select * from edoka_EtPar0 where nrpar00 = @nrpar00", sConnectionString_edoka)
            adp3.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerJur._partnerNummer)
            adp3.SelectCommand.CommandTimeout = Params.SqlTimeout
            Try
                adp3.Fill(ds3, "edoka_EtPar0")
                'Update oder Insert ?
                If ds3.Tables(0).Rows.Count < 1 Then

                    Dim dt As DataTable

                    dt = ds3.Tables(0)
                    rws = dt.NewRow

                    rws("nrpar00") = _rs._ResultContent._partnerJur._partnerNummer
                    ' The advisor id may be the substitute chosen at the start of the method.
                    rws("NRBEU01") = _rs._ResultContent._partnerJur._betreuerId
                    rws("NRDOM00") = _rs._ResultContent._partnerJur._domizilCode
                    rws("NRNAT01") = _rs._ResultContent._partnerJur.__NRNAT01
                    rws("CDPAW00") = _rs._ResultContent._partnerJur._partnerAbwicklungsformCode
                    rws("NRSPA00") = _rs._ResultContent._partnerJur._sprache
                    rws("SAREC00") = _rs._ResultContent._partnerJur.__SAREC00

                    rws("BKPAR00") = ""
                    rws("NRVRN00") = 9999
                    ' Current time as text in the process's culture format, as in partnerNat.
                    rws("DMPAREO") = CStr(Now())
                    rws("NRERF00") = 1
                    rws("NRAFG00") = 0
                    rws("NRRST00") = 1
                    rws("NRGSR00") = 1
                    rws("NRBON00") = 0
                    rws("NRBBG00") = 0
                    rws("CDDOMKT") = ""
                    rws("NRDOMRI") = 0
                    rws("NRDOMGE") = 0
                    rws("NRNAT02") = 0
                    rws("SAWBG00") = ""
                    rws("NRBEE00") = 0
                    rws("SAINT00") = ""
                    ' Short name cut to 255 characters, the second copy in upper case.
                    rws("BKPARSQ") = "" & Left(_rs._ResultContent._partnerJur._kurzname, 255) ' auf 255 Zeichen gekürzt
                    rws("CDPARSQ") = "" & Left(UCase(_rs._ResultContent._partnerJur._kurzname), 255) ' auf 255 Zeichen gekürzt
                    rws("SAKTRNA") = 5


                    rws("CDMUTER") = Params.CDMuter
                    rws("TSMUT00") = hlp_MutDatum("2")
                    rws("DMERF00") = hlp_MutDatum("3")

                    dt.Rows.Add(rws)

                    strType = " insert"
                Else

                    'Daten identisch ? --> Wenn nein: update

                    If _rs._ResultContent._partnerJur._betreuerId <> "" Then ds3.Tables(0).Rows(0)("NRBEU01") = _rs._ResultContent._partnerJur._betreuerId
                    If _rs._ResultContent._partnerJur._domizilCode <> "" Then ds3.Tables(0).Rows(0)("NRDOM00") = _rs._ResultContent._partnerJur._domizilCode
                    ' Here the gate for NRNAT01 is __NRNAT01 itself, while partnerNat checks
                    ' _nationalitaet before writing the same column.
                    If _rs._ResultContent._partnerJur.__NRNAT01 <> "" Then ds3.Tables(0).Rows(0)("NRNAT01") = _rs._ResultContent._partnerJur.__NRNAT01
                    If _rs._ResultContent._partnerJur._partnerAbwicklungsformCode <> "" Then ds3.Tables(0).Rows(0)("CDPAW00") = _rs._ResultContent._partnerJur._partnerAbwicklungsformCode
                    If _rs._ResultContent._partnerJur._sprache <> "" Then ds3.Tables(0).Rows(0)("NRSPA00") = _rs._ResultContent._partnerJur._sprache
                    If _rs._ResultContent._partnerJur.__SAREC00 <> "" Then ds3.Tables(0).Rows(0)("SAREC00") = _rs._ResultContent._partnerJur.__SAREC00

                    ds3.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("2")
                    ds3.Tables(0).Rows(0)("CDMUTER") = Params.CDMuter

                    strType = " update"

                End If

                ' Anweisungen in der DB ausführen
                sqlcb = New SqlCommandBuilder(adp3)
                adp3.Update(ds3, "edoka_EtPar0")
                adp3.Dispose()

                ds3.Clear()
                m_log.WriteEntry("PRIVETEC04: PartnerJur EtPar0: " & _rs._ResultContent._partnerJur._partnerNummer & strType & " erfolgreich", 1)
            Catch ex As Exception
                m_log.WriteEntry("PRIVETEC04: DBHandling.partnerJur, Tabelle EtPar0: " & ex.Message, gSeverityCodes.Error)
                bReturn = False
            End Try

            '_______________________________________________________________________________________________________
            ' PARTNER_HAUPTADRESSE

            ds4 = New DataSet
            ' Same partner_Hauptadresse step. It creates the row that partnerHauptadresse needs
            ' later.
            adp4 = New SqlDataAdapter("select * from partner_Hauptadresse where nrpar00 = @nrpar00", sConnectionString_edoka)
            adp4.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerJur._partnerNummer)
            adp4.SelectCommand.CommandTimeout = Params.SqlTimeout
            Try
                adp4.Fill(ds4, "partner_Hauptadresse")
                'Update oder Insert ?
                If ds4.Tables(0).Rows.Count < 1 Then

                    Dim dt As DataTable

                    dt = ds4.Tables(0)
                    rws = dt.NewRow

                    rws("nrpar00") = _rs._ResultContent._partnerJur._partnerNummer
                    ' Only _name goes into BENNMZ1. No first name is written for this partner
                    ' kind.
                    rws("BENNMZ1") = _rs._ResultContent._partnerJur._name
                    rws("CDPAW00") = _rs._ResultContent._partnerJur._partnerAbwicklungsformCode
                    rws("CDMUTER") = Params.CDMuter
                    rws("TSMUT00") = hlp_MutDatum("2")
                    rws("DMERF00") = hlp_MutDatum("3")

                    dt.Rows.Add(rws)

                    strType = " insert"
                Else

                    'Daten identisch ? --> Wenn nein: update
                    If _rs._ResultContent._partnerJur._name <> "" Then ds4.Tables(0).Rows(0)("BENNMZ1") = _rs._ResultContent._partnerJur._name
                    If _rs._ResultContent._partnerJur._partnerAbwicklungsformCode <> "" Then ds4.Tables(0).Rows(0)("CDPAW00") = _rs._ResultContent._partnerJur._partnerAbwicklungsformCode
                    ds4.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("2")
                    ds4.Tables(0).Rows(0)("CDMUTER") = Params.CDMuter
                    strType = " update"
                End If

                ' Anweisungen in der DB ausführen
                sqlcb = New SqlCommandBuilder(adp4)
                adp4.Update(ds4, "partner_Hauptadresse")
                adp4.Dispose()

                ds4.Clear()
                m_log.WriteEntry("PRIVETEC04: PartnerJur partner_Hauptadresse: " & _rs._ResultContent._partnerJur._partnerNummer & strType & " erfolgreich", 1)
            Catch ex As Exception
                m_log.WriteEntry("PRIVETEC04: DBHandling.partnerJur, Tabelle partner_Hauptadresse: " & ex.Message, gSeverityCodes.Error)
                bReturn = False
            End Try

            '_______________________________________________________________________________________________________
            ' EdoKa_EtBez0

            ds5 = New DataSet
            ' Same advisor relation step, with a generated NRBEZ00 for a new row.
            adp5 = New SqlDataAdapter("select * from edoka_etbez0 where nrpar00 = @nrpar00", sConnectionString_edoka)
            adp5.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerJur._partnerNummer)
            adp5.SelectCommand.CommandTimeout = Params.SqlTimeout
            Try
                adp5.Fill(ds5, "edoka_etbez0")
                'Update oder Insert ?
                If ds5.Tables(0).Rows.Count < 1 Then

                    Dim dt As DataTable

                    dt = ds5.Tables(0)
                    rws = dt.NewRow

                    ' Same key rule as for private customers: highest NRBEZ00 plus one, or 0 on an
                    ' empty table.
                    rws("NRBEZ00") = hlp_GetNewKey_etbez0()
                    ' NRBEU01 gets the delivered or substituted advisor id.
                    rws("NRBEU01") = _rs._ResultContent._partnerJur._betreuerId
                    rws("NRVRN00") = 9999
                    rws("NRBEO00") = 200
                    rws("NRPAR00") = _rs._ResultContent._partnerJur._partnerNummer
                    rws("SAREC00") = _rs._ResultContent._partnerJur.__SAREC00
                    rws("CDMUTER") = Params.CDMuter
                    rws("TSMUT00") = hlp_MutDatum("2")
                    rws("DMERF00") = hlp_MutDatum("3")

                    dt.Rows.Add(rws)

                    strType = " insert"
                Else

                    'Daten identisch ? --> Wenn nein: update

                    If _rs._ResultContent._partnerJur._betreuerId <> "" Then ds5.Tables(0).Rows(0)("NRBEU01") = _rs._ResultContent._partnerJur._betreuerId
                    ds5.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("2")
                    ds5.Tables(0).Rows(0)("CDMUTER") = Params.CDMuter

                    strType = " update"
                End If

                ' Anweisungen in der DB ausführen
                sqlcb = New SqlCommandBuilder(adp5)
                adp5.Update(ds5, "edoka_etbez0")
                adp5.Dispose()

                ds5.Clear()
                m_log.WriteEntry("PRIVETEC04: PartnerJUR edoka_etbez0: " & _rs._ResultContent._partnerJur._partnerNummer & strType & " erfolgreich", 1)
            Catch ex As Exception
                m_log.WriteEntry("PRIVETEC04: DBHandling.partnerJUR, Tabelle edoka_etbez0: " & ex.Message, gSeverityCodes.Error)
                bReturn = False
            End Try

            '_______________________________________________________________________________________________________
            'ET_VIP0

            ds6 = New DataSet
            Dim adp9 As SqlDataAdapter

            ' Same VIP rule: a code that is empty or "N"/"n" leads to the status-7 UPDATE below.
            If _rs._ResultContent._partnerJur._vipCode <> "" And UCase(_rs._ResultContent._partnerJur._vipCode) <> "N" Then
                adp9 = New SqlDataAdapter("select * from edoka_etvip0_data where nrpar00 = @nrpar00", sConnectionString_edoka)
                adp9.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerJur._partnerNummer)
                adp9.SelectCommand.CommandTimeout = Params.SqlTimeout
                Try
                    adp9.Fill(ds6, "edoka_etvip0_data")
                    'Update oder Insert ?
                    If ds6.Tables(0).Rows.Count < 1 Then
                        strType = " insert"

                        Dim dt As DataTable

                        dt = ds6.Tables(0)
                        rws = dt.NewRow

                        rws("NRPAR00") = _rs._ResultContent._partnerJur._partnerNummer
                        rws("NRVRN00") = 9999
                        rws("NRVIP00") = 1
                        rws("SAREC00") = 2
                        rws("CDMUTER") = Params.CDMuter
                        rws("TSMUT00") = hlp_MutDatum("2")
                        rws("DSMUT00") = hlp_MutDatum("2")


                        dt.Rows.Add(rws)

                        sqlcb = New SqlCommandBuilder(adp9)
                        adp9.Update(ds6, "edoka_etvip0_data")
                        adp9.Dispose()

                        ds6.Clear()
                    Else
                        ' A stored VIP row is kept unchanged, including its status.
                        strType = " Überprüfung"
                    End If
                Catch ex As Exception
                    m_log.WriteEntry("PRIVETEC04: DBHandling.partnerJur, Tabelle edoka_etvip0_data: " & ex.Message, gSeverityCodes.Error)
                    bReturn = False
                End Try
            Else

                ' Declared before the Try, so that the Catch can release the connection.
                Dim conM0 As SqlConnection
                Try
                    Dim cmdM0 As SqlCommand

                    cmdM0 = New SqlCommand()
                    conM0 = New SqlConnection()


                    ' Sets status 7 on any stored VIP row. When no row exists, nothing changes.
                    cmdM0.CommandText = "UPDATE edoka_etvip0_data SET SAREC00 = 7 WHERE nrpar00 = @nrpar00"


                    cmdM0.CommandTimeout = Params.SqlTimeout
                    ' Eingabeparameter hinzufügen:
                    cmdM0.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._partnerJur._partnerNummer)
                    ' Verbindung herstellen:
                    conM0.ConnectionString = sConnectionString_edoka
                    conM0.Open()
                    cmdM0.Connection = conM0
                    ' Abfrage absenden:
                    cmdM0.ExecuteNonQuery()
                    ' Verbindung wieder schließen:
                    conM0.Close()
                    ' Aufräumarbeiten:
                    cmdM0.Dispose()
                    conM0.Dispose()


                    strType = " inaktiv oder nicht vorhanden"
                Catch ex As Exception
                    m_log.WriteEntry("PRIVETEC04: DBHandling.partnerJur, Tabelle edoka_etvip0_data: " & ex.Message, gSeverityCodes.Error)
                    bReturn = False
                    If Not conM0 Is Nothing Then conM0.Dispose()
                End Try

            End If

            m_log.WriteEntry("PRIVETEC04: PartnerJur edoka_etvip0: " & _rs._ResultContent._partnerJur._partnerNummer & strType & " erfolgreich", 1)
        End If

        ' Runs in both paths. A non-numeric partner number makes CInt throw out of partnerJur,
        ' because this call is outside any Try.
        Helper_UID(CInt(_rs._ResultContent._partnerJur._partnerNummer), _rs._ResultContent._partnerJur._uid)

        Return bReturn

    End Function


    ''' <summary>
    ''' Applies a main address from _rs in four steps: the partner_Hauptadresse row, the letterhead
    ''' in partner, BKPAR00 in edoka_etpar0, and the AVQ_PnrMapping link from address id to partner
    ''' number. A missing partner_Hauptadresse row ends the method at once. After that, each step
    ''' has its own Try, and a failure only turns the result False. The stored CDPAW00 chooses the
    ''' name columns, and stored letterhead lines plus the previous record choose the letterhead
    ''' side.
    ''' </summary>
    Function partnerHauptadresse() As Boolean

        'Updates Hauptadresse from production database
        '---------------------------------------------------------------------------------------------------------------------------------------------------------------------

        Dim bReturn As Boolean = True
        Dim adp As SqlDataAdapter
        Dim adp2 As SqlDataAdapter
        Dim adpX As SqlDataAdapter
        Dim ds As New DataSet
        Dim dsX As New DataSet
        Dim ds2 As New DataSet
        Dim sqlcb As SqlCommandBuilder
        ' Log suffix. It is not reset between steps, so a step that sets none logs the suffix of
        ' the step before.
        Dim strTyp As String = "" ' für Log updating or inserting

        '---------------------------------------------------------------------------------------------------------------------------------------------


        '_______________________________________________________________________________________________________
        ' PARTNER_HAUPTADRESSE

        adp = New SqlDataAdapter("select * from partner_Hauptadresse where nrpar00 = @nrpar00", sConnectionString_edoka)
        ' The partner number comes from __nrpar00 of the main address, as text.
        adp.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._hauptAdresse.__nrpar00)
        adp.SelectCommand.CommandTimeout = Params.SqlTimeout

        Try
            adp.Fill(ds, "partner_Hauptadresse")

            'Update oder Insert ?
            If ds.Tables(0).Rows.Count < 1 Then

                ' Kein Partner_hauptadresse vorhanden, kann auch durch den PRIVETEC11 import anfallen, wenn zum zeitpunkt der produktion der Partner Hauptadresse noch nicht existiert.
                m_log.WriteEntry("PRIVETEC04: DBHandling.Hauptadresse , Partner " & _rs._ResultContent._hauptAdresse.__nrpar00 & " wurde noch nicht eröffnet", gSeverityCodes.Error)
                ' Returning here also skips the partner, edoka_etpar0 and mapping steps. The
                ' method reports True, although the missing row is logged at error level.
                Return (True)

            Else

                'Unterscheidung Persönliche Name (N), Unternehmensname (U) ?
                ' U: BENAM01 = Firma ; BENNM01 = Namenzeile 1
                ' N : BENAM01 = Namenzeile 1
                ' Namenzeile 2 : union of both
                ' Vorname1 into BEVNM01

                Dim CDPAWStr As String = ""
                ' Receives the third part from Cutter for the BENNM columns. Those calls pass
                ' length 0, so it always ends up empty and is not stored.
                Dim Dummy2 As String = ""

                ' CDPAW00 is read from the stored row, not from the incoming record. A DBNull
                ' there fails the String conversion: the Catch below logs it and this table is not
                ' updated, while the partner step still runs.
                CDPAWStr = ds.Tables(0).Rows(0)("CDPAW00")

                Select Case CDPAWStr

                    ' For "U", a firm name is split into BENAM01–03 of up to 255 characters each,
                    ' and the surname into BENNM01–02 with any third part dropped. Without a firm
                    ' name, the surname fills the BENAM columns and BENNM01/02 stay as stored.
                    Case "U"
                        If _rs._ResultContent._hauptAdresse._firma <> "" Then

                            'BENAM01-03 befüllen
                            Cutter(_rs._ResultContent._hauptAdresse._firma, 255, 255, 255, _rs._ResultContent._hauptAdresse._BENAM01, _rs._ResultContent._hauptAdresse._BENAM02, _rs._ResultContent._hauptAdresse._BENAM03)

                            ' Cutter has already written the three parts into the record's own
                            ' BENAM fields; they are copied into the row here.
                            ds.Tables(0).Rows(0)("BENAM01") = _rs._ResultContent._hauptAdresse._BENAM01
                            ds.Tables(0).Rows(0)("BENAM02") = _rs._ResultContent._hauptAdresse._BENAM02
                            ds.Tables(0).Rows(0)("BENAM03") = _rs._ResultContent._hauptAdresse._BENAM03

                            'Cutter für BENNM01, dritter Teil via Dummy2
                            Cutter(_rs._ResultContent._hauptAdresse._nachname, 255, 255, 0, _rs._ResultContent._hauptAdresse._BENNM01, _rs._ResultContent._hauptAdresse._BENNM02, Dummy2)

                            ds.Tables(0).Rows(0)("BENNM01") = _rs._ResultContent._hauptAdresse._BENNM01
                            ds.Tables(0).Rows(0)("BENNM02") = _rs._ResultContent._hauptAdresse._BENNM02
                            ' BETRZNN is cleared whenever the BENNM columns are rewritten.
                            ds.Tables(0).Rows(0)("BETRZNN") = ""

                        Else
                            ' Keine Firma: Nachname als Firma setzen

                            'BENAM01-03 befüllen
                            Cutter(_rs._ResultContent._hauptAdresse._nachname, 255, 255, 255, _rs._ResultContent._hauptAdresse._BENAM01, _rs._ResultContent._hauptAdresse._BENAM02, _rs._ResultContent._hauptAdresse._BENAM03)

                            ' Surname as firm: a surname of 300 characters with a blank after the
                            ' 200th character splits into the first 200 characters and the
                            ' remaining 99, and BENAM03 stays empty.
                            ds.Tables(0).Rows(0)("BENAM01") = _rs._ResultContent._hauptAdresse._BENAM01
                            ds.Tables(0).Rows(0)("BENAM02") = _rs._ResultContent._hauptAdresse._BENAM02
                            ds.Tables(0).Rows(0)("BENAM03") = _rs._ResultContent._hauptAdresse._BENAM03

                        End If

                        ' Surname and firm are cut to 255 characters inside _rs itself. The
                        ' salutation built later from the surname uses this shortened value, while
                        ' hlp_GetKurzname uses __NachnameUngekuerzt.
                        _rs._ResultContent._hauptAdresse._nachname = Left(_rs._ResultContent._hauptAdresse._nachname, 255)
                        _rs._ResultContent._hauptAdresse._firma = Left(_rs._ResultContent._hauptAdresse._firma, 255)

                    ' For "N" the BENAM columns are emptied, so no firm name from an earlier
                    ' delivery remains.
                    Case "N"
                        'keine Firma: BENAM-Felder leeren
                        ds.Tables(0).Rows(0)("BENAM01") = ""
                        ds.Tables(0).Rows(0)("BENAM02") = ""
                        ds.Tables(0).Rows(0)("BENAM03") = ""

                        'BENNM01 befüllt , 2. Namenzeile abgeschnitten
                        Cutter(_rs._ResultContent._hauptAdresse._nachname, 255, 255, 0, _rs._ResultContent._hauptAdresse._BENNM01, _rs._ResultContent._hauptAdresse._BENNM02, Dummy2)

                        ' Only the first two surname parts are stored; anything past 510
                        ' characters is lost.
                        ds.Tables(0).Rows(0)("BENNM01") = _rs._ResultContent._hauptAdresse._BENNM01
                        ds.Tables(0).Rows(0)("BENNM02") = _rs._ResultContent._hauptAdresse._BENNM02
                        ds.Tables(0).Rows(0)("BETRZNN") = ""

                    ' Any other CDPAW00 puts the surname, cut to 255 characters, into BENAM01
                    ' only. BENAM02/03 and the BENNM columns keep their stored values.
                    Case Else
                        ' Other CDPAWSTr not handled, write into benam as with other edokas
                        _rs._ResultContent._hauptAdresse._nachname = Left(_rs._ResultContent._hauptAdresse._nachname, 255)
                        ds.Tables(0).Rows(0)("BENAM01") = _rs._ResultContent._hauptAdresse._nachname

                End Select

                ' An empty first salutation line falls back to hlp_GetDefaultAnrede, which looks
                ' up NRSEX00 in etparn for this partner.
                If _rs._ResultContent._hauptAdresse._briefanrede2Zeile1 <> "" Then
                    ds.Tables(0).Rows(0)("BEBAN01") = _rs._ResultContent._hauptAdresse._briefanrede2Zeile1
                Else
                    ' The fallback uses the surname already shortened above.
                    ds.Tables(0).Rows(0)("BEBAN01") = hlp_GetDefaultAnrede(_rs._ResultContent._hauptAdresse.__nrpar00)
                End If

                ' The following address columns are overwritten without an emptiness check, so an
                ' empty incoming field clears the stored value. This differs from the partner
                ' methods, which skip empty fields.
                ds.Tables(0).Rows(0)("BENNMZ1") = _rs._ResultContent._hauptAdresse._namenZusatz
                ds.Tables(0).Rows(0)("BEBAN02") = _rs._ResultContent._hauptAdresse._briefanrede2Zeile2

                ds.Tables(0).Rows(0)("NRHAU00") = _rs._ResultContent._hauptAdresse._hausNr

                ds.Tables(0).Rows(0)("BEORTPT") = _rs._ResultContent._hauptAdresse._ort
                ds.Tables(0).Rows(0)("BEORTZS") = _rs._ResultContent._hauptAdresse._ortZusatz
                ds.Tables(0).Rows(0)("CDPLZ00") = _rs._ResultContent._hauptAdresse._plz
                ds.Tables(0).Rows(0)("SAREC00") = _rs._ResultContent._hauptAdresse.__SAREC00
                ds.Tables(0).Rows(0)("BESTR00") = _rs._ResultContent._hauptAdresse._strasse
                ds.Tables(0).Rows(0)("BEVNM01") = _rs._ResultContent._hauptAdresse._vorname1
                ds.Tables(0).Rows(0)("BEVNM02") = _rs._ResultContent._hauptAdresse._vorname2
                ds.Tables(0).Rows(0)("BEVNM03") = _rs._ResultContent._hauptAdresse._vorname3
                ds.Tables(0).Rows(0)("BEVNM04") = _rs._ResultContent._hauptAdresse._vorname4
                ds.Tables(0).Rows(0)("BEWEI00") = _rs._ResultContent._hauptAdresse._weiler

                ' Empty code fields are stored as DBNull rather than an empty string, for NRFOG01,
                ' NRTTV00 and NRTTZ00 alike.
                If _rs._ResultContent._hauptAdresse._briefanrede1Code <> "" Then
                    ds.Tables(0).Rows(0)("NRFOG01") = _rs._ResultContent._hauptAdresse._briefanrede1Code
                Else
                    ds.Tables(0).Rows(0)("NRFOG01") = DBNull.Value
                End If
                If _rs._ResultContent._hauptAdresse._titelVorgestellt <> "" Then
                    ds.Tables(0).Rows(0)("NRTTV00") = _rs._ResultContent._hauptAdresse._titelVorgestellt
                Else
                    ds.Tables(0).Rows(0)("NRTTV00") = DBNull.Value
                End If

                If _rs._ResultContent._hauptAdresse._titelZwischengestellt <> "" Then
                    ds.Tables(0).Rows(0)("NRTTZ00") = _rs._ResultContent._hauptAdresse._titelZwischengestellt
                Else
                    ds.Tables(0).Rows(0)("NRTTZ00") = DBNull.Value
                End If

                ' Country code, like the address lines above, is written even when empty.
                ds.Tables(0).Rows(0)("NRLND00") = _rs._ResultContent._hauptAdresse._laenderCode

                ' Timestamp format "2" with CDMUTER, as for the other non-partner tables.
                ds.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("2")
                ds.Tables(0).Rows(0)("CDMUTER") = Params.CDMuter
                strTyp = " update"
            End If

            ' strTyp is set only in the update branch; the insert branch returns early.
            sqlcb = New SqlCommandBuilder(adp)
            ' The builder created just above generates the UPDATE for partner_Hauptadresse from
            ' its SELECT.
            adp.Update(ds, "partner_HAUPTADRESSE")
            adp.Dispose()

            ds.Clear()
            m_log.WriteEntry("PRIVETEC04: Hauptadresse Hauptadresse : " & _rs._ResultContent._hauptAdresse.__nrpar00 & strTyp & " erfolgreich", 1)
        Catch ex As Exception
            m_log.WriteEntry("PRIVETEC04: DBHandling.Hauptadresse , Tabelle Hauptadresse : " & ex.Message, gSeverityCodes.Error)
            bReturn = False
        End Try


        'Updates Partner   ----->    Briefkopf aus der Hauptadresse
        '---------------------------------------------------------------------------------------------------------------------------------------------------------------------
        adpX = New SqlDataAdapter("select * from partner where nrpar00 = @nrpar00", sConnectionString_edoka)
        ' The partner row with the letterhead is found by the same partner number.
        adpX.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._hauptAdresse.__nrpar00)
        adpX.SelectCommand.CommandTimeout = Params.SqlTimeout

        Try
            ' A fresh DataSet (dsX) keeps this step separate from the one above.
            adpX.Fill(dsX, "partner")

            ' Only exactly one partner row is processed. With none, an error is logged but the
            ' result stays True.
            If dsX.Tables(0).Rows.Count = 1 Then

                Dim strFall As String = ""
                Dim blnDone As Boolean = False
                Dim strTXADZ012 As String = ""
                Dim strTXADZ011 As String = ""
                Dim blnVorherigVI As Boolean

                ' A DBNull column fails the implicit conversion to String. The swallowed error
                ' leaves the empty default, so a NULL letterhead line counts as empty.
                Try
                    strTXADZ012 = dsX.Tables(0).Rows(0)("TXADZ012")
                Catch ex As Exception
                    ' can happen : Do Nothing
                End Try
                Try
                    strTXADZ011 = dsX.Tables(0).Rows(0)("TXADZ011")
                Catch ex As Exception
                    ' can happen : Do Nothing
                End Try

                'Fall 1: Briefkopf leer
                If strTXADZ012 = "" And strTXADZ011 = "" Then
                    ' The case depends only on TXADZ012, TXADZ011 and isVorherigVI. Example:
                    ' TXADZ012 empty, TXADZ011 filled and the previous record a dispatch address
                    ' of this partner give case 2. A filled TXADZ012 with an empty TXADZ011
                    ' matches no case: strFall stays empty and no letterhead field is written.
                    strFall = "1"
                    blnDone = True
                End If

                ' Called once for every case, including case 1 where its answer is not needed. It
                ' logs when the previous record was a dispatch address of another partner.
                blnVorherigVI = isVorherigVI(_rs._ResultContent._hauptAdresse.__nrpar00)

                'Fall 2: nur rechte Seite belegt, vorheriges Objekt ist VI des gleichen Partners
                If Not blnDone And strTXADZ012 = "" And strTXADZ011 <> "" And blnVorherigVI Then
                    strFall = "2"
                    blnDone = True
                End If

                'Fall 3: beide Seiten belegt, vorheriges Objekt ist keine VI des gleichen Partners
                If Not blnDone And strTXADZ012 <> "" And strTXADZ011 <> "" And Not blnVorherigVI Then
                    strFall = "3"
                    blnDone = True
                End If

                'Fall 4: beide Seiten belegt, vorheriges Objekt ist VI des gleichen Partners
                If Not blnDone And strTXADZ012 <> "" And strTXADZ011 <> "" And blnVorherigVI Then
                    strFall = "4"
                    blnDone = True
                End If

                'Fall 5: nur rechte Seite belegt, vorheriges Objekt ist keine VI des gleichen Partners
                If Not blnDone And strTXADZ012 = "" And strTXADZ011 <> "" And Not blnVorherigVI Then
                    strFall = "5"
                    blnDone = True
                End If

                ' The flag is reset so that it can guard the writing phase, where at most one
                ' block runs. Without the reset, no block would run once a case had been found.
                blnDone = False

                ' Cases 1 and 5 write the main address into the columns ending in 1 (BEBAN011,
                ' BEBAN21, TXADZ011–071) and leave the columns ending in 2 as stored.
                If Not blnDone And (strFall = "1" Or strFall = "5") Then
                    blnDone = True
                    ' BKPAR00 gets the short name cut to 255 characters. For example, first name
                    ' "X", surname "Y" and place "Z" of a partner with an etparn row give "X Y,
                    ' Z".
                    dsX.Tables(0).Rows(0)("BKPAR00") = Left(hlp_GetKurzname(), 255)
                    If _rs._ResultContent._hauptAdresse._briefanrede2Zeile1 <> "" Then
                        dsX.Tables(0).Rows(0)("BEBAN011") = _rs._ResultContent._hauptAdresse._briefanrede2Zeile1
                    Else
                        dsX.Tables(0).Rows(0)("BEBAN011") = hlp_GetDefaultAnrede(_rs._ResultContent._hauptAdresse.__nrpar00)
                    End If
                    dsX.Tables(0).Rows(0)("BEBAN21") = _rs._ResultContent._hauptAdresse._briefanrede2Zeile2
                    dsX.Tables(0).Rows(0)("TXADZ011") = _rs._ResultContent._hauptAdresse._zeile_1
                    dsX.Tables(0).Rows(0)("TXADZ021") = _rs._ResultContent._hauptAdresse._zeile_2
                    dsX.Tables(0).Rows(0)("TXADZ031") = _rs._ResultContent._hauptAdresse._zeile_3
                    dsX.Tables(0).Rows(0)("TXADZ041") = _rs._ResultContent._hauptAdresse._zeile_4
                    dsX.Tables(0).Rows(0)("TXADZ051") = _rs._ResultContent._hauptAdresse._zeile_5
                    dsX.Tables(0).Rows(0)("TXADZ061") = _rs._ResultContent._hauptAdresse._zeile_6
                    dsX.Tables(0).Rows(0)("TXADZ071") = _rs._ResultContent._hauptAdresse._zeile_7
                    ' SAVRS00, AZEPL00 and CDBAL00 come from the main address in every writing
                    ' case.
                    dsX.Tables(0).Rows(0)("SAVRS00") = _rs._ResultContent._hauptAdresse._versandfaehig
                    dsX.Tables(0).Rows(0)("AZEPL00") = _rs._ResultContent._hauptAdresse._kopien
                    dsX.Tables(0).Rows(0)("CDBAL00") = _rs._ResultContent._hauptAdresse._banklagernd
                    dsX.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("1")
                    dsX.Tables(0).Rows(0)("VDMUTER") = Params.CDMuter
                    strTyp = " rechts abfüllen"
                End If

                ' Cases 2 and 4 follow a dispatch address of this same partner. They keep the
                ' columns ending in 1, where that address sits, and write the main address into
                ' the columns ending in 2.
                If Not blnDone And (strFall = "2" Or strFall = "4") Then
                    blnDone = True
                    dsX.Tables(0).Rows(0)("BKPAR00") = Left(hlp_GetKurzname(), 255)
                    If _rs._ResultContent._hauptAdresse._briefanrede2Zeile1 <> "" Then
                        dsX.Tables(0).Rows(0)("BEBAN012") = _rs._ResultContent._hauptAdresse._briefanrede2Zeile1
                    Else
                        dsX.Tables(0).Rows(0)("BEBAN012") = hlp_GetDefaultAnrede(_rs._ResultContent._hauptAdresse.__nrpar00)
                    End If
                    dsX.Tables(0).Rows(0)("BEBAN022") = _rs._ResultContent._hauptAdresse._briefanrede2Zeile2
                    dsX.Tables(0).Rows(0)("TXADZ012") = _rs._ResultContent._hauptAdresse._zeile_1
                    dsX.Tables(0).Rows(0)("TXADZ022") = _rs._ResultContent._hauptAdresse._zeile_2
                    dsX.Tables(0).Rows(0)("TXADZ032") = _rs._ResultContent._hauptAdresse._zeile_3
                    dsX.Tables(0).Rows(0)("TXADZ042") = _rs._ResultContent._hauptAdresse._zeile_4
                    dsX.Tables(0).Rows(0)("TXADZ052") = _rs._ResultContent._hauptAdresse._zeile_5
                    dsX.Tables(0).Rows(0)("TXADZ062") = _rs._ResultContent._hauptAdresse._zeile_6
                    dsX.Tables(0).Rows(0)("TXADZ072") = _rs._ResultContent._hauptAdresse._zeile_7
                    dsX.Tables(0).Rows(0)("SAVRS00") = _rs._ResultContent._hauptAdresse._versandfaehig
                    dsX.Tables(0).Rows(0)("AZEPL00") = _rs._ResultContent._hauptAdresse._kopien
                    dsX.Tables(0).Rows(0)("CDBAL00") = _rs._ResultContent._hauptAdresse._banklagernd
                    dsX.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("1")
                    dsX.Tables(0).Rows(0)("VDMUTER") = Params.CDMuter
                    strTyp = " links abfüllen"
                End If

                ' Case 3 writes the main address into the columns ending in 1 and empties every
                ' column ending in 2.
                If Not blnDone And strFall = "3" Then
                    blnDone = True
                    dsX.Tables(0).Rows(0)("BKPAR00") = Left(hlp_GetKurzname(), 255)
                    If _rs._ResultContent._hauptAdresse._briefanrede2Zeile1 <> "" Then
                        dsX.Tables(0).Rows(0)("BEBAN011") = _rs._ResultContent._hauptAdresse._briefanrede2Zeile1
                    Else
                        dsX.Tables(0).Rows(0)("BEBAN011") = hlp_GetDefaultAnrede(_rs._ResultContent._hauptAdresse.__nrpar00)
                    End If
                    dsX.Tables(0).Rows(0)("BEBAN21") = _rs._ResultContent._hauptAdresse._briefanrede2Zeile2
                    dsX.Tables(0).Rows(0)("TXADZ011") = _rs._ResultContent._hauptAdresse._zeile_1
                    dsX.Tables(0).Rows(0)("TXADZ021") = _rs._ResultContent._hauptAdresse._zeile_2
                    dsX.Tables(0).Rows(0)("TXADZ031") = _rs._ResultContent._hauptAdresse._zeile_3
                    dsX.Tables(0).Rows(0)("TXADZ041") = _rs._ResultContent._hauptAdresse._zeile_4
                    dsX.Tables(0).Rows(0)("TXADZ051") = _rs._ResultContent._hauptAdresse._zeile_5
                    dsX.Tables(0).Rows(0)("TXADZ061") = _rs._ResultContent._hauptAdresse._zeile_6
                    dsX.Tables(0).Rows(0)("TXADZ071") = _rs._ResultContent._hauptAdresse._zeile_7
                    dsX.Tables(0).Rows(0)("SAVRS00") = _rs._ResultContent._hauptAdresse._versandfaehig
                    dsX.Tables(0).Rows(0)("AZEPL00") = _rs._ResultContent._hauptAdresse._kopien
                    dsX.Tables(0).Rows(0)("CDBAL00") = _rs._ResultContent._hauptAdresse._banklagernd
                    dsX.Tables(0).Rows(0)("BEBAN012") = ""
                    dsX.Tables(0).Rows(0)("BEBAN022") = ""
                    dsX.Tables(0).Rows(0)("TXADZ012") = ""
                    dsX.Tables(0).Rows(0)("TXADZ022") = ""
                    dsX.Tables(0).Rows(0)("TXADZ032") = ""
                    dsX.Tables(0).Rows(0)("TXADZ042") = ""
                    dsX.Tables(0).Rows(0)("TXADZ052") = ""
                    dsX.Tables(0).Rows(0)("TXADZ062") = ""
                    dsX.Tables(0).Rows(0)("TXADZ072") = ""
                    ' NRPARAD is reset to "00" plus the partner number, so "4711" gives "004711".
                    ' This replaces any value a dispatch address had set.
                    dsX.Tables(0).Rows(0)("NRPARAD") = "00" & _rs._ResultContent._hauptAdresse.__nrpar00
                    dsX.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("1")
                    dsX.Tables(0).Rows(0)("VDMUTER") = Params.CDMuter
                    strTyp = " rechts abfüllen, links löschen"
                End If

                ' Anweisungen in der DB ausführen
                sqlcb = New SqlCommandBuilder(adpX)
                ' The builder derives the UPDATE. With no case matched, only unchanged data is
                ' held, so nothing is sent.
                adpX.Update(dsX, "partner")
                adpX.Dispose()

                dsX.Clear()
                ' The log names the case; with no matching case the text ends in "(Fall )".
                m_log.WriteEntry("PRIVETEC04: Hauptadresse Partner : " & _rs._ResultContent._hauptAdresse.__nrpar00 & strTyp & " erfolgreich (Fall " & strFall & ")", 1)
            Else
                ' A missing partner row is logged at error level but does not turn the result
                ' False.
                m_log.WriteEntry("PRIVETEC04: Hauptadresse Partner : Adresse Nr " & _rs._ResultContent._hauptAdresse.__nrpar00 & " nicht gefunden", gSeverityCodes.Error)
            End If

        Catch ex As Exception
            m_log.WriteEntry("PRIVETEC04: DBHandling.Hauptadresse , Tabelle Partner : " & ex.Message, gSeverityCodes.Error)
            bReturn = False
        End Try

        'Updates edoka_etpar0   ----->    Kurzname
        '---------------------------------------------------------------------------------------------------------------------------------------------------------------------
        adp2 = New SqlDataAdapter("select * from edoka_etpar0 where nrpar00 = @nrpar00", sConnectionString_edoka)
        ' edoka_etpar0 is looked up by the same partner number to refresh its short name.
        adp2.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._hauptAdresse.__nrpar00)
        adp2.SelectCommand.CommandTimeout = Params.SqlTimeout

        Try
            adp2.Fill(ds2, "edoka_etpar0")
            'Update oder Insert ?
            If ds2.Tables(0).Rows.Count < 1 Then

                ' A missing edoka_etpar0 row creates nothing. Only the label is set, and neither
                ' Update nor a log line follows.
                strTyp = " insert"
                ' muss hier nicht unbedingt eine neue zeile anzulegen

            Else
                ' hlp_GetKurzname runs again here, so the value matches the BKPAR00 just written
                ' to partner as long as the record is unchanged.
                ds2.Tables(0).Rows(0)("BKPAR00") = Left(hlp_GetKurzname(), 255) 'Kurzname, gekürzt auf 255 Zeichen
                ds2.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("2")
                ds2.Tables(0).Rows(0)("CDMUTER") = Params.CDMuter

                strTyp = " update"

                ' Anweisungen in der DB ausführen
                sqlcb = New SqlCommandBuilder(adp2)
                adp2.Update(ds2, "edoka_etpar0")
                adp2.Dispose()

                ds2.Clear()
                m_log.WriteEntry("PRIVETEC04: Hauptadresse edoka_etpar0 : " & _rs._ResultContent._hauptAdresse.__nrpar00 & strTyp & " erfolgreich", 1)

            End If

        Catch ex As Exception
            m_log.WriteEntry("PRIVETEC04: DBHandling.Hauptadresse , Tabelle edoka_etpar0 : " & ex.Message, gSeverityCodes.Error)
            bReturn = False
        End Try


        '-----------------------------------------------------------------------------------
        'Inserts AVQ_PnrMapping
        '--------------------------------------------
        'Reason: in "erfasse_Partner" in den Applikationen muss es mgl. sein
        '    AdressID via MAPPING mit bereits vergebene Partnernummer zu zusammeln

        If _rs._ResultContent._hauptAdresse._objektNr <> "" Then
            ' The mapping step runs only when the main address carries an address id.
            Dim ds3 As New DataSet
            Dim strSQL As String = ""
            ' The mapping is looked up by address id, not by partner number, so one id can point
            ' to several partners.
            strSQL = "SELECT * FROM AVQ_PnrMapping " & _
                      "WHERE adressid = @adressid"

            Dim adp3 As SqlDataAdapter
            Dim sqlcb2 As SqlCommandBuilder
            adp3 = New SqlDataAdapter(strSQL, sConnectionString_edoka)
            adp3.SelectCommand.Parameters.AddWithValue("@adressid", _rs._ResultContent._hauptAdresse._objektNr)
            Dim rws2 As DataRow
            adp3.SelectCommand.CommandTimeout = Params.SqlTimeout

            Try
                adp3.Fill(ds3, "AVQ_PnrMapping")
                'Update oder Insert ?
                If ds3.Tables(0).Rows.Count < 1 Then
                    ' No row for this address id: a new pair of partner number and address id is
                    ' inserted.
                    Dim dt As DataTable
                    dt = ds3.Tables(0)
                    rws2 = dt.NewRow
                    rws2("NRPAR00") = _rs._ResultContent._hauptAdresse.__nrpar00
                    rws2("adressid") = _rs._ResultContent._hauptAdresse._objektNr
                    dt.Rows.Add(rws2)
                    strTyp = " insert"

                ElseIf ds3.Tables(0).Rows(0).Item("nrpar00") = _rs._ResultContent._hauptAdresse.__nrpar00 Then

                    'Data identic -> nothing to do

                Else

                    ' The id already maps to another partner in its first row. A second row for
                    ' this partner is added, a warning naming both partner numbers is logged, and
                    ' the existing rows are not changed. A row for this partner stored after the
                    ' first one is not found by this check.
                    Dim dt As DataTable
                    dt = ds3.Tables(0)
                    rws2 = dt.NewRow
                    rws2("NRPAR00") = _rs._ResultContent._hauptAdresse.__nrpar00
                    rws2("adressid") = _rs._ResultContent._hauptAdresse._objektNr
                    dt.Rows.Add(rws2)
                    strTyp = " insert"

                    ' Severity 2 is used for this warning and for the missing-key message below.
                    ' Success lines use 1 and failures use gSeverityCodes.Error.
                    m_log.WriteEntry("PRIVETEC04: Hauptadresse AVQ_PnrMapping, Doppelte AdressID bei Partnern : " & _rs._ResultContent._hauptAdresse.__nrpar00 & " und " & ds3.Tables(0).Rows(0).Item("nrpar00") & " / AdressID : " & _rs._ResultContent._hauptAdresse._objektNr, 2)

                End If

                ' Anweisungen in der DB ausführen
                sqlcb2 = New SqlCommandBuilder(adp3)
                ' When the first row already maps to this partner, there is no changed row and
                ' Update sends nothing. The success line then carries the label left by the
                ' previous step.
                adp3.Update(ds3, "AVQ_PnrMapping")
                adp3.Dispose()
                ds3.Clear()
                m_log.WriteEntry("PRIVETEC04: Hauptadresse AVQ_PnrMapping: " & _rs._ResultContent._hauptAdresse.__nrpar00 & strTyp & " erfolgreich", 1)

            Catch ex As Exception
                m_log.WriteEntry("PRIVETEC04: DBHandling.Hauptadresse, Tabelle AVQ_PnrMapping: " & ex.Message, gSeverityCodes.Error)
                bReturn = False
            End Try

        Else
            ' Without an address id no mapping is written, and the result stays as it was.
            m_log.WriteEntry("PRIVETEC04: Hauptadresse : " & _rs._ResultContent._hauptAdresse.__nrpar00 & " wurde ohne Mapping Key geliefert", 2)

        End If

        Return bReturn

    End Function


    ''' <summary>
    ''' Writes a dispatch address into the letterhead of the partner row whose number is
    ''' _objektRefNr. The columns used depend on which of TXADZ011 and TXADZ012 are already filled.
    ''' A missing partner row is logged and makes the result False, and the Update still runs on the
    ''' empty table.
    ''' </summary>
    Function partnerVersandadresse() As Boolean
        '---------------------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim bReturn As Boolean = True
        Dim adp As SqlDataAdapter
        Dim ds As New DataSet
        Dim strTyp As String = "" ' für Log updating or inserting
        Dim sqlcb As SqlCommandBuilder
        '---------------------------------------------------------------------------------------------------------------------------------------------

        adp = New SqlDataAdapter("select * from partner where nrpar00 = @nrpar00", sConnectionString_edoka)
        ' The target row is the partner referenced by the dispatch address, not the dispatch
        ' address's own number.
        adp.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._versandAdresse._objektRefNr)
        adp.SelectCommand.CommandTimeout = Params.SqlTimeout
        Try

            ' Temporary copies of the current lines ending in 1 and the two salutation lines. They
            ' are needed only in case 1, where those values move to the columns ending in 2.
            Dim strTmp1 As String
            Dim strTmp2 As String
            Dim strTmp3 As String
            Dim strTmp4 As String
            Dim strTmp5 As String
            Dim strTmp6 As String
            Dim strTmp7 As String
            Dim strTmp11 As String
            Dim strTmp21 As String


            ' One Try covers the whole step, so any failure in the cases below leaves the partner
            ' row unchanged.
            adp.Fill(ds, "partner")

            'Update oder Insert ?
            If ds.Tables(0).Rows.Count < 1 Then

                ' Nothing is written for a dispatch address whose partner does not exist yet.
                m_log.WriteEntry("PRIVETEC04: VersandAdresse partner: Fehler, Partner: " & _rs._ResultContent._versandAdresse._objektRefNr & " - übergeordneter Partner existiert nicht", gSeverityCodes.Error)
                bReturn = False

            Else
                'select case, 3 fälle:
                ' Fall 1  :   rechte Seite des Briefkopfs belegt, linke leer --> bisherige Anschrift nach links schieben, neue VI rechts
                ' Fall 2  :   Briefkopf leer --> neue VI rechts
                ' Fall 3  :   beide Seiten belegt --> neue VI rechts

                Dim blnVIUpdated As Boolean
                blnVIUpdated = False


                ' Case 1: TXADZ012 empty and TXADZ011 filled. The current lines ending in 1 move
                ' to the columns ending in 2, and the new dispatch address takes the columns
                ' ending in 1.
                If ds.Tables(0).Rows(0)("TXADZ012") = "" And ds.Tables(0).Rows(0)("TXADZ011") <> "" Then
                    blnVIUpdated = True
                    strTmp1 = ""
                    strTmp2 = ""
                    strTmp3 = ""
                    strTmp4 = ""
                    strTmp5 = ""
                    strTmp6 = ""
                    strTmp7 = ""

                    strTmp11 = ""
                    strTmp21 = ""

                    Try
                        ' A DBNull column fails the String conversion. The Catch turns it into an
                        ' empty string, so a NULL line moves as "".
                        strTmp1 = ds.Tables(0).Rows(0)("TXADZ011")
                    Catch ex As Exception
                        ' can happen : Do Nothing
                        strTmp1 = ""
                    End Try
                    Try
                        strTmp2 = ds.Tables(0).Rows(0)("TXADZ021")
                    Catch ex As Exception
                        ' can happen : Do Nothing
                        strTmp2 = ""
                    End Try
                    Try
                        strTmp3 = ds.Tables(0).Rows(0)("TXADZ031")
                    Catch ex As Exception
                        ' can happen : Do Nothing
                        strTmp3 = ""
                    End Try
                    Try
                        strTmp4 = ds.Tables(0).Rows(0)("TXADZ041")
                    Catch ex As Exception
                        ' can happen : Do Nothing
                        strTmp4 = ""
                    End Try
                    Try
                        strTmp5 = ds.Tables(0).Rows(0)("TXADZ051")
                    Catch ex As Exception
                        ' can happen : Do Nothing
                        strTmp5 = ""
                    End Try
                    Try
                        strTmp6 = ds.Tables(0).Rows(0)("TXADZ061")
                    Catch ex As Exception
                        ' can happen : Do Nothing
                        strTmp6 = ""
                    End Try
                    Try
                        strTmp7 = ds.Tables(0).Rows(0)("TXADZ071")
                    Catch ex As Exception
                        ' can happen : Do Nothing
                        strTmp7 = ""
                    End Try

                    Try
                        strTmp11 = ds.Tables(0).Rows(0)("BEBAN011")
                    Catch ex As Exception
                        ' can happen : Do Nothing
                        strTmp11 = ""
                    End Try
                    Try
                        strTmp21 = ds.Tables(0).Rows(0)("BEBAN21")
                    Catch ex As Exception
                        ' can happen : Do Nothing
                        strTmp21 = ""
                    End Try


                    ' The old lines are copied to the columns ending in 2 before the new dispatch
                    ' lines overwrite the columns ending in 1. In the other order, both sides
                    ' would end up holding the new lines.
                    ds.Tables(0).Rows(0)("TXADZ012") = strTmp1
                    ds.Tables(0).Rows(0)("TXADZ022") = strTmp2
                    ds.Tables(0).Rows(0)("TXADZ032") = strTmp3
                    ds.Tables(0).Rows(0)("TXADZ042") = strTmp4
                    ds.Tables(0).Rows(0)("TXADZ052") = strTmp5
                    ds.Tables(0).Rows(0)("TXADZ062") = strTmp6
                    ds.Tables(0).Rows(0)("TXADZ072") = strTmp7

                    ds.Tables(0).Rows(0)("BEBAN012") = strTmp11
                    ds.Tables(0).Rows(0)("BEBAN022") = strTmp21


                    ds.Tables(0).Rows(0)("TXADZ011") = _rs._ResultContent._versandAdresse._zeile1
                    ds.Tables(0).Rows(0)("TXADZ021") = _rs._ResultContent._versandAdresse._zeile2
                    ds.Tables(0).Rows(0)("TXADZ031") = _rs._ResultContent._versandAdresse._zeile3
                    ds.Tables(0).Rows(0)("TXADZ041") = _rs._ResultContent._versandAdresse._zeile4
                    ds.Tables(0).Rows(0)("TXADZ051") = _rs._ResultContent._versandAdresse._zeile5
                    ds.Tables(0).Rows(0)("TXADZ061") = _rs._ResultContent._versandAdresse._zeile6
                    ds.Tables(0).Rows(0)("TXADZ071") = _rs._ResultContent._versandAdresse._zeile7

                    ' NRPARAD, CDBAL00, AZEPL00 and SAVRS00 change only for non-empty incoming
                    ' values. NRPARAD gets "00" in front, so "12" becomes "0012".
                    If _rs._ResultContent._versandAdresse.__NRPARAD <> "" Then
                        ds.Tables(0).Rows(0)("NRPARAD") = "00" & _rs._ResultContent._versandAdresse.__NRPARAD
                    End If

                    If _rs._ResultContent._versandAdresse._banklagernd <> "" Then
                        ds.Tables(0).Rows(0)("CDBAL00") = _rs._ResultContent._versandAdresse._banklagernd
                    End If

                    ' NRADR00 is set only when banklagernd is exactly "Y" and __NRADR00 is filled.
                    If _rs._ResultContent._versandAdresse._banklagernd = "Y" And _rs._ResultContent._versandAdresse.__NRADR00 <> "" Then
                        ds.Tables(0).Rows(0)("NRADR00") = _rs._ResultContent._versandAdresse.__NRADR00
                    End If

                    If _rs._ResultContent._versandAdresse._kopien <> "" Then
                        ds.Tables(0).Rows(0)("AZEPL00") = _rs._ResultContent._versandAdresse._kopien
                    End If

                    If _rs._ResultContent._versandAdresse.__SAVRS00 <> "" Then
                        ds.Tables(0).Rows(0)("SAVRS00") = _rs._ResultContent._versandAdresse.__SAVRS00
                    End If

                    ' Refill Briefanrede
                    ds.Tables(0).Rows(0)("BEBAN011") = _rs._ResultContent._versandAdresse._briefanrede2Zeile1

                    ' The salutation lines are overwritten without an emptiness check, so empty
                    ' incoming lines clear them.
                    ds.Tables(0).Rows(0)("BEBAN21") = _rs._ResultContent._versandAdresse._briefanrede2Zeile2


                    ds.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("1")
                    ds.Tables(0).Rows(0)("VDMUTER") = Params.CDMuter
                    strTyp = " update (neue VI, Fall 1)"
                End If
                ' Case 2: both sides empty. The dispatch address goes into the columns ending in
                ' 1, and the columns ending in 2 stay empty. blnVIUpdated keeps this test from
                ' running after case 1 has already filled TXADZ011.
                If blnVIUpdated = False And ds.Tables(0).Rows(0)("TXADZ012") = "" And ds.Tables(0).Rows(0)("TXADZ011") = "" Then
                    blnVIUpdated = True
                    If _rs._ResultContent._versandAdresse.__NRPARAD <> "" Then
                        ds.Tables(0).Rows(0)("NRPARAD") = "00" & _rs._ResultContent._versandAdresse.__NRPARAD
                    End If

                    If _rs._ResultContent._versandAdresse._banklagernd <> "" Then
                        ds.Tables(0).Rows(0)("CDBAL00") = _rs._ResultContent._versandAdresse._banklagernd
                    End If

                    If _rs._ResultContent._versandAdresse._banklagernd = "Y" And _rs._ResultContent._versandAdresse.__NRADR00 <> "" Then
                        ds.Tables(0).Rows(0)("NRADR00") = _rs._ResultContent._versandAdresse.__NRADR00
                    End If

                    If _rs._ResultContent._versandAdresse._kopien <> "" Then
                        ds.Tables(0).Rows(0)("AZEPL00") = _rs._ResultContent._versandAdresse._kopien
                    End If

                    If _rs._ResultContent._versandAdresse.__SAVRS00 <> "" Then
                        ds.Tables(0).Rows(0)("SAVRS00") = _rs._ResultContent._versandAdresse.__SAVRS00
                    End If


                    ds.Tables(0).Rows(0)("TXADZ011") = _rs._ResultContent._versandAdresse._zeile1
                    ds.Tables(0).Rows(0)("TXADZ021") = _rs._ResultContent._versandAdresse._zeile2
                    ds.Tables(0).Rows(0)("TXADZ031") = _rs._ResultContent._versandAdresse._zeile3
                    ds.Tables(0).Rows(0)("TXADZ041") = _rs._ResultContent._versandAdresse._zeile4
                    ds.Tables(0).Rows(0)("TXADZ051") = _rs._ResultContent._versandAdresse._zeile5
                    ds.Tables(0).Rows(0)("TXADZ061") = _rs._ResultContent._versandAdresse._zeile6
                    ds.Tables(0).Rows(0)("TXADZ071") = _rs._ResultContent._versandAdresse._zeile7
                    ' Refill Briefanrede

                    ds.Tables(0).Rows(0)("BEBAN011") = _rs._ResultContent._versandAdresse._briefanrede2Zeile1
                    ds.Tables(0).Rows(0)("BEBAN21") = _rs._ResultContent._versandAdresse._briefanrede2Zeile2

                    ds.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("1")
                    ds.Tables(0).Rows(0)("VDMUTER") = Params.CDMuter
                    strTyp = " update (update VI, Fall 2)"

                End If

                ' Case 3: both sides filled. Only the columns ending in 1 are replaced and the
                ' columns ending in 2 keep their values. A filled TXADZ012 with an empty TXADZ011
                ' matches none of the three cases, so the row stays unchanged and strTyp stays
                ' empty in the log.
                If blnVIUpdated = False And ds.Tables(0).Rows(0)("TXADZ012") <> "" And ds.Tables(0).Rows(0)("TXADZ011") <> "" Then
                    blnVIUpdated = True
                    If _rs._ResultContent._versandAdresse.__NRPARAD <> "" Then
                        ds.Tables(0).Rows(0)("NRPARAD") = "00" & _rs._ResultContent._versandAdresse.__NRPARAD
                    End If

                    If _rs._ResultContent._versandAdresse._banklagernd <> "" Then
                        ds.Tables(0).Rows(0)("CDBAL00") = _rs._ResultContent._versandAdresse._banklagernd
                    End If

                    If _rs._ResultContent._versandAdresse._banklagernd = "Y" And _rs._ResultContent._versandAdresse.__NRADR00 <> "" Then
                        ds.Tables(0).Rows(0)("NRADR00") = _rs._ResultContent._versandAdresse.__NRADR00
                    End If

                    If _rs._ResultContent._versandAdresse._kopien <> "" Then
                        ds.Tables(0).Rows(0)("AZEPL00") = _rs._ResultContent._versandAdresse._kopien
                    End If

                    If _rs._ResultContent._versandAdresse.__SAVRS00 <> "" Then
                        ds.Tables(0).Rows(0)("SAVRS00") = _rs._ResultContent._versandAdresse.__SAVRS00
                    End If


                    ds.Tables(0).Rows(0)("TXADZ011") = _rs._ResultContent._versandAdresse._zeile1
                    ds.Tables(0).Rows(0)("TXADZ021") = _rs._ResultContent._versandAdresse._zeile2
                    ds.Tables(0).Rows(0)("TXADZ031") = _rs._ResultContent._versandAdresse._zeile3
                    ds.Tables(0).Rows(0)("TXADZ041") = _rs._ResultContent._versandAdresse._zeile4
                    ds.Tables(0).Rows(0)("TXADZ051") = _rs._ResultContent._versandAdresse._zeile5
                    ds.Tables(0).Rows(0)("TXADZ061") = _rs._ResultContent._versandAdresse._zeile6
                    ds.Tables(0).Rows(0)("TXADZ071") = _rs._ResultContent._versandAdresse._zeile7
                    ' Refill Briefanrede

                    ds.Tables(0).Rows(0)("BEBAN011") = _rs._ResultContent._versandAdresse._briefanrede2Zeile1
                    ds.Tables(0).Rows(0)("BEBAN21") = _rs._ResultContent._versandAdresse._briefanrede2Zeile2

                    ds.Tables(0).Rows(0)("TSMUT00") = hlp_MutDatum("1")
                    ds.Tables(0).Rows(0)("VDMUTER") = Params.CDMuter
                    strTyp = " update (update VI, Fall 3)"

                End If


            End If


            ' Anweisungen in der DB ausführen
            sqlcb = New SqlCommandBuilder(adp)
            ' The builder derives the UPDATE. When no case applied, the row is unchanged and
            ' nothing is sent.
            adp.Update(ds, "partner")
            adp.Dispose()

            ds.Clear()
            ' Also written when the partner was missing, with an empty label.
            m_log.WriteEntry("PRIVETEC04: VersandAdresse partner: " & _rs._ResultContent._versandAdresse._objektRefNr & " " & strTyp & " erfolgreich", 1)
        Catch ex As Exception
            m_log.WriteEntry("PRIVETEC04: DBHandling.VersandAdresse, Tabelle partner: " & _rs._ResultContent._versandAdresse._objektRefNr & " Error: " & ex.Message, gSeverityCodes.Error)
            bReturn = False
        End Try

        '---------------------------------------------------------------------------------------------------------------------------------------------------------------------
        Return bReturn

    End Function

    Function Mitarbeiter() As Boolean

        Dim bReturn As Boolean = True

        Return bReturn

    End Function
    ''' <summary>
    ''' Saves an account record from _vv into vv, found by external number or by formatted number,
    ''' and then writes CDVIG00 of the linked partner. Missing reference data throws before any
    ''' database access. Errors in the two table steps are logged and return False.
    ''' </summary>
    Function SaveVvAccount() As Boolean
        '_______________________________________________________________________________________________________
        ' VV
        Dim bReturn As Boolean = True
        Dim adp, adp_part As SqlDataAdapter
        Dim ds As New DataSet
        Dim ds_part As New DataSet
        Dim strTyp As String = "" ' für Log updating or inserting
        Dim strSQL As String = ""
        Dim strNr As String = ""
        Dim sqlcb, sqlcb_part As SqlCommandBuilder
        Dim dt As DataTable
        Dim rw_new As DataRow


        ' The external number is preferred as lookup key. The formatted number is used only when
        ' no external number is delivered.
        If _rs._ResultContent._vv._externeNr <> "" Then
            strSQL = "SELECT * FROM vv WHERE NEVVG00 = @nr"
            strNr = _rs._ResultContent._vv._externeNr
        End If

        ' strSQL still being empty shows that the external number was missing.
        If strSQL = "" And _rs._ResultContent._vv._formatierteNr <> "" Then
            strSQL = "SELECT * FROM vv WHERE NAVVG00 = @nr"
            strNr = _rs._ResultContent._vv._formatierteNr
        End If

        If strSQL = "" Then
            ' Thrown outside any Try, so the exception reaches the caller and neither vv nor
            ' partner is touched.
            Throw New Exception("DBHandling: VV: Keine Daten für Referenzierung gefunden")
        End If
        adp = New SqlDataAdapter(strSQL, sConnectionString_edoka)
        adp.SelectCommand.Parameters.AddWithValue("@nr", strNr)
        adp.SelectCommand.CommandTimeout = Params.SqlTimeout

        Try
            adp.Fill(ds, "vv")

            ' No account with this number: a new row with a generated key is built.
            If ds.Tables(0).Rows.Count < 1 Then
                dt = ds.Tables(0)
                rw_new = dt.NewRow
                ' A new account gets the highest NRVVG00 plus one. hlp_GetNewKey_vv returns 0 on
                ' an empty table; any other error is caught below.
                rw_new("NRVVG00") = hlp_GetNewKey_vv()

                ' Each field of a new row is set only when filled; columns left unset stay DBNull.
                If _rs._ResultContent._vv._ablaufDatum <> "" Then rw_new("validto") = _rs._ResultContent._vv._ablaufDatum
                If _rs._ResultContent._vv._externeNr <> "" Then rw_new("NEVVG00") = _rs._ResultContent._vv._externeNr
                If _rs._ResultContent._vv._formatierteNr <> "" Then rw_new("NAVVG00") = _rs._ResultContent._vv._formatierteNr
                If _rs._ResultContent._vv._produkt <> "" Then rw_new("NRPRD00") = _rs._ResultContent._vv._produkt
                If _rs._ResultContent._vv._kontoTyp <> "" Then rw_new("BEPRDLG") = _rs._ResultContent._vv._kontoTyp
                If _rs._ResultContent._vv.__SAREC00 <> "" Then rw_new("SAREC00") = _rs._ResultContent._vv.__SAREC00
                If _rs._ResultContent._vv._text <> "" Then rw_new("TXRBK00") = _rs._ResultContent._vv._text
                If _rs._ResultContent._vv._PartnerNummer <> "" Then rw_new("NRPAR00") = _rs._ResultContent._vv._PartnerNummer
                dt.Rows.Add(rw_new)
                strTyp = " insert"
            Else
                ' Update changes only delivered fields, including the two number columns used for
                ' the lookup.
                If _rs._ResultContent._vv._ablaufDatum <> "" Then ds.Tables(0).Rows(0)("validto") = _rs._ResultContent._vv._ablaufDatum
                If _rs._ResultContent._vv._externeNr <> "" Then ds.Tables(0).Rows(0)("NEVVG00") = _rs._ResultContent._vv._externeNr
                If _rs._ResultContent._vv._formatierteNr <> "" Then ds.Tables(0).Rows(0)("NAVVG00") = _rs._ResultContent._vv._formatierteNr
                If _rs._ResultContent._vv._produkt <> "" Then ds.Tables(0).Rows(0)("NRPRD00") = _rs._ResultContent._vv._produkt
                If _rs._ResultContent._vv._kontoTyp <> "" Then ds.Tables(0).Rows(0)("BEPRDLG") = _rs._ResultContent._vv._kontoTyp
                If _rs._ResultContent._vv.__SAREC00 <> "" Then ds.Tables(0).Rows(0)("SAREC00") = _rs._ResultContent._vv.__SAREC00
                If _rs._ResultContent._vv._text <> "" Then ds.Tables(0).Rows(0)("TXRBK00") = _rs._ResultContent._vv._text
                If _rs._ResultContent._vv._PartnerNummer <> "" Then ds.Tables(0).Rows(0)("NRPAR00") = _rs._ResultContent._vv._PartnerNummer
                strTyp = " update"
            End If

            sqlcb = New SqlCommandBuilder(adp)
            ' The builder created just above derives INSERT or UPDATE for vv from its SELECT.
            adp.Update(ds, "vv")
            adp.Dispose()

            ds.Clear()
            ' The log shows the formatted number even when the row was found by the external
            ' number.
            m_log.WriteEntry("PRIVETEC04: vv vv: " & _rs._ResultContent._vv._formatierteNr & strTyp & " erfolgreich", 1)

        Catch ex As Exception
            m_log.WriteEntry("PRIVETEC04: DBHandling.vv, Tabelle vv: " & ex.Message, gSeverityCodes.Error)
            bReturn = False
        End Try

        '_______________________________________________________________________________________________________
        ' VV, partner

        adp_part = New SqlDataAdapter("select * from partner where nrpar00 = @nrpar00", sConnectionString_edoka)
        ' The partner step runs even when the vv step failed, and it uses _PartnerNummer as
        ' delivered.
        adp_part.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._vv._PartnerNummer)
        adp_part.SelectCommand.CommandTimeout = Params.SqlTimeout
        Try
            adp_part.Fill(ds_part, "partner")
            If ds_part.Tables(0).Rows.Count < 1 Then
                ' A missing partner is only a warning; the account data stays saved and the result
                ' is not changed.
                m_log.WriteEntry("PRIVETEC04: VV partner: " & _rs._ResultContent._vv._PartnerNummer & " existiert noch nicht, die Kontodaten wurden trotzdem gespeichert", 2)
            Else
                ' CDVIG00 of the partner is overwritten from the account record without an
                ' emptiness check.
                ds_part.Tables(0).Rows(0)("CDVIG00") = _rs._ResultContent._vv.__CDVIG00
                strTyp = " update"
            End If

            sqlcb_part = New SqlCommandBuilder(adp_part)
            ' With no partner row there is nothing to send, and the success line carries the label
            ' from the vv step.
            adp_part.Update(ds_part, "partner")
            adp_part.Dispose()

            ds_part.Clear()
            m_log.WriteEntry("PRIVETEC04: VV partner: " & _rs._ResultContent._vv._PartnerNummer & strTyp & " erfolgreich", 1)
        Catch ex As Exception
            m_log.WriteEntry("PRIVETEC04: DBHandling.vv, Tabelle partner: " & ex.Message, gSeverityCodes.Error)
            bReturn = False
        End Try

        Return bReturn

    End Function


#Region "Helperfunctions"

    ''' <summary>
    ''' Decides closing from expiry date text and status. It returns True only for status "7" with
    ''' an empty date, or with a date that IsDate accepts and that is not after now. Examples: ("",
    ''' "7") gives True; a past date with "7" gives True; a future date with "7" gives False; any
    ''' date with "2" gives False; unparseable text with "7" gives False.
    ''' </summary>
    Private Function hlp_Check_Saldierung(ByVal instr As String, ByVal Status As String) As Boolean

        'Saldierung liegt vor, wenn:
        ' A) kein Ablaufdatum und Status = 7
        ' B) Ablaufdatum liegt in der Vergangenheit und Status = 7
        'Ablaufdatum in der Zukunft --> keine Saldierung

        'A) leer und Status 7 = true
        If Len(instr) = 0 Then
            If Status = "7" Then
                Return (True)
            End If
        End If

        ' IsDate guards CDate, so text that is not a date never throws here. Both follow the
        ' current culture's date format.
        If Len(instr) <> 0 Then
            'B) Ablaufdatum <= jetzt und Status 7 --> true
            If IsDate(instr) AndAlso CDate(instr) <= Now AndAlso Status = "7" Then
                Return (True)
            End If
            'C) Ablaufdatum > jetzt und Status 7 --> false
            If IsDate(instr) AndAlso CDate(instr) > Now AndAlso Status = "7" Then
                Return (False)
            End If
        End If
        ' Every combination not matched above ends here as no closing.
        Return (False)

    End Function

    Private Function hlp_Ablaufdatum_beruecksichtigen(ByVal instr As String) As Boolean

        Dim bReturn As Boolean = False

        Try
            If Len(instr) <> 0 Then
                If Not (CDate(instr) > Now) Then bReturn = True
            End If

        Catch ex As Exception
            bReturn = False
        End Try

        Return bReturn
    End Function
    ''' <summary>
    ''' Builds a timestamp from the clock. Month, day, hour, minute and second are padded to two
    ''' digits, so month 3 becomes "03" and minute 7 becomes "07"; the year is used as is. Format
    ''' "1" gives year-month-day-hour.minute.second followed by ".000000", "2" gives day.month.year
    ''' hour:minute:second, and "3" only day.month.year.
    ''' </summary>
    Private Function hlp_MutDatum(ByVal sFormat As String) As String
        Dim strReturn As String = ""

        Dim strMonth As String = CStr(DateAndTime.Month(Now))
        Dim strDay As String
        Dim strHour As String
        Dim strMinute As String
        Dim strSecond As String

        ' Padding is done by length: a one-character value gets a leading zero, a two-character
        ' value stays.
        If Len(strMonth) = 1 Then
            strMonth = "0" & strMonth
        End If

        strDay = CStr(Day(Now))
        If Len(strDay) = 1 Then
            strDay = "0" & strDay
        End If

        ' Hour follows the 24-hour clock, so 14 stays "14" and 9 becomes "09".
        strHour = CStr(Hour(Now))
        If Len(strHour) = 1 Then
            strHour = "0" & strHour
        End If

        strMinute = CStr(Minute(Now))
        If Len(strMinute) = 1 Then
            strMinute = "0" & strMinute
        End If

        strSecond = CStr(Second(Now))
        If Len(strSecond) = 1 Then
            strSecond = "0" & strSecond
        End If

        ' Only "1", "2" and "3" produce a result.
        ' "1" is the format for the partner table.
        If sFormat = "1" Then
            strReturn = CStr(Year(Now)) & "-" & strMonth & "-" & strDay & "-" & strHour & "." & strMinute & "." & strSecond & ".000000"
        ElseIf sFormat = "2" Then
            strReturn = strDay & "." & strMonth & "." & CStr(Year(Now)) & " " & strHour & ":" & strMinute & ":" & strSecond
        ElseIf sFormat = "3" Then
            strReturn = strDay & "." & strMonth & "." & CStr(Year(Now))
        End If

        Return strReturn
    End Function

    ''' <summary>
    ''' Reads the next free NRBEZ00 over its own connection, separate from the adapter that later
    ''' inserts the row, and closes that connection in Finally on every path.
    ''' </summary>
    Private Function hlp_GetNewKey_etbez0() As Integer
        Dim sSQL As String
        Dim conn As New SqlConnection
        Dim da As SqlDataAdapter
        Dim ds As DataSet

        ' Stays 0 on an empty table.
        Dim iReturn As Integer = 0


        ' Returns the highest stored key plus one, so a top key of 41 gives 42. An empty table has
        ' no Rows(0) and returns 0; any other error goes to the caller.
        sSQL = "SELECT TOP 1 NRBEZ00 + 1 AS NewRow FROM edoka_etbez0 Order By NRBEZ00 DESC"
        da = New SqlDataAdapter(sSQL, conn)
        ds = New DataSet

        ' Only an empty table returns 0 here.
        Try
            conn.ConnectionString = sConnectionString_edoka
            conn.Open()
            da.Fill(ds)
            ' CInt converts the value of NRBEZ00 + 1. A NULL there fails this conversion; that
            ' error is not an IndexOutOfRangeException and reaches the caller.
            iReturn = CInt(ds.Tables(0).Rows(0).Item(0))
        Catch ex As IndexOutOfRangeException
            ' An empty table has no Rows(0) and gives 0.
            iReturn = 0
        Finally
            ' Finally runs on every path, including the empty-table case.
            ds = Nothing
            da = Nothing
            conn.Close()
            conn = Nothing
        End Try
        Return iReturn


    End Function

    ''' <summary>
    ''' Same pattern for vv: the highest NRVVG00 plus one, so a top key of 99 gives 100.
    ''' </summary>
    Private Function hlp_GetNewKey_vv() As Integer
        Dim sSQL As String
        Dim conn As New SqlConnection
        Dim da As SqlDataAdapter
        Dim ds As DataSet

        ' Stays 0 on an empty table.
        Dim iReturn As Integer = 0


        ' The key is computed from the stored rows at the time of this call; the caller writes it
        ' with its own Update afterwards.
        sSQL = "SELECT TOP 1 NRVVG00 + 1 AS NewRow FROM vv Order By NRVVG00 DESC"
        da = New SqlDataAdapter(sSQL, conn)
        ds = New DataSet

        ' Only an empty table returns 0 here.
        Try
            conn.ConnectionString = sConnectionString_edoka
            conn.Open()
            da.Fill(ds)
            ' Same as hlp_GetNewKey_etbez0: an empty table returns 0.
            iReturn = CInt(ds.Tables(0).Rows(0).Item(0))
        Catch ex As IndexOutOfRangeException
            ' An empty table has no Rows(0) and gives 0.
            iReturn = 0
        Finally
            ds = Nothing
            da = Nothing
            conn.Close()
            conn = Nothing
        End Try
        Return iReturn

    End Function

    ''' <summary>
    ''' Builds a salutation from NRSEX00 of the first etparn row for the partner and from the
    ''' surname of the main address in _rs. The surname is read from the module record, not from a
    ''' parameter.
    ''' </summary>
    Private Function hlp_GetDefaultAnrede(ByVal nrpar As String) As String
        Dim sSQL As String
        Dim conn As New SqlConnection
        Dim da As SqlDataAdapter
        Dim ds As DataSet

        Dim strReturn As String = ""

        ' Only the gender column is read for this partner.
        sSQL = "SELECT TOP 1 NRSEX00 FROM etparn WHERE nrpar00 = @nrpar00"
        da = New SqlDataAdapter(sSQL, conn)
        da.SelectCommand.Parameters.AddWithValue("@nrpar00", nrpar)
        ds = New DataSet

        Try
            conn.ConnectionString = sConnectionString_edoka
            conn.Open()
            da.Fill(ds)

            ' No etparn row leads to the generic salutation below.
            If ds.Tables(0).Rows.Count > 0 Then
                ' The stored value is compared with the text "1". It gives "Herr " plus surname,
                ' and any other value, for example "2", gives "Frau " plus surname.
                If ds.Tables(0).Rows(0).Item(0) = "1" Then
                    strReturn = "Herr " & _rs._ResultContent._hauptAdresse._nachname
                Else
                    strReturn = "Frau " & _rs._ResultContent._hauptAdresse._nachname
                End If
            Else
                'No etparn-entry, a bit a bad handling
                strReturn = "Damen und Herren"
            End If

        Catch ex As Exception
            ' Any database error also gives the generic salutation instead of an exception.
            strReturn = "Damen und Herren"
        Finally
            ds = Nothing
            da = Nothing
            conn.Close()
            conn = Nothing
        End Try
        Return strReturn

    End Function

    ''' <summary>
    ''' Assembles the short name from the main address in _rs. With an etparn row, or without one
    ''' and without a firm name, it is first name, blank, full surname, comma and place; otherwise
    ''' firm name, comma and place. The blank is added only between two non-empty names, while the
    ''' comma depends only on the place, so empty names with place "Z" give ", Z".
    ''' </summary>
    Private Function hlp_GetKurzname() As String
        'Kurzname ist die Partneridentifikationszeile, welche dem Mitarbeiter helfen soll, den Partner zu erkennen
        '3 Fälle
        '---------
        ' 1. Natürliche Person (Eintrag in etparn) --> Vorname + Nachname + Ort
        ' 2. Keine Firma --> Vorname + Nachname + Ort
        ' 3. Firma --> Firma + Ort

        Dim sSQL As String
        Dim conn As New SqlConnection
        Dim da As SqlDataAdapter
        Dim ds As DataSet

        Dim strReturn As String = ""
        Dim strLog As String

        ' The query only tests whether the partner has an etparn row; the selected value is not
        ' used.
        sSQL = "SELECT TOP 1 nrpar00 FROM etparn WHERE nrpar00 = @nrpar00"
        da = New SqlDataAdapter(sSQL, conn)
        da.SelectCommand.Parameters.AddWithValue("@nrpar00", _rs._ResultContent._hauptAdresse.__nrpar00)
        ds = New DataSet

        Try
            conn.ConnectionString = sConnectionString_edoka
            conn.Open()
            da.Fill(ds)

            ' The etparn row decides the person form even when a firm name is present.
            If ds.Tables(0).Rows.Count > 0 Then
                'ok
                strReturn = _rs._ResultContent._hauptAdresse._vorname1
                ' For example, first name "" with surname "Y" and place "Z" gives "Y, Z", and
                ' first name "X" with surname "Y" and no place gives "X Y".
                If strReturn <> "" And _rs._ResultContent._hauptAdresse.__NachnameUngekuerzt <> "" Then strReturn = strReturn & " "
                strReturn = strReturn & _rs._ResultContent._hauptAdresse.__NachnameUngekuerzt
                If _rs._ResultContent._hauptAdresse._ort <> "" Then strReturn = strReturn & ", "
                strReturn = strReturn & _rs._ResultContent._hauptAdresse._ort
            Else

                'wenn kein firmenname: vorname + nachname

                ' Personennamen mitlaufen lassen
                If _rs._ResultContent._hauptAdresse._firma = "" Then
                    ' Without etparn row and firm name the same person form is built.
                    strReturn = _rs._ResultContent._hauptAdresse._vorname1
                    If strReturn <> "" And _rs._ResultContent._hauptAdresse.__NachnameUngekuerzt <> "" Then strReturn = strReturn & " "
                    strReturn = strReturn & _rs._ResultContent._hauptAdresse.__NachnameUngekuerzt
                    If _rs._ResultContent._hauptAdresse._ort <> "" Then strReturn = strReturn & ", "
                    strReturn = strReturn & _rs._ResultContent._hauptAdresse._ort


                Else
                    ' In the "U" case partnerHauptadresse has already cut _firma to 255 characters
                    ' before this call.
                    strReturn = _rs._ResultContent._hauptAdresse._firma
                    'Ort mit Komma nur wenn & Firmenname
                    If _rs._ResultContent._hauptAdresse._ort <> "" And _rs._ResultContent._hauptAdresse._firma <> "" Then strReturn = strReturn & ", "
                    strReturn = strReturn & _rs._ResultContent._hauptAdresse._ort

                End If
            End If

        Catch ex As Exception
            ' An error is logged and an empty short name returned, so the callers write an empty
            ' BKPAR00.
            strLog = "PRIVETEC04: DBHandling.hlp_GetKurzname() :" & " " & ex.Message
            m_log.WriteEntry(strLog, gSeverityCodes.Error)
            strReturn = ""
        Finally
            ds = Nothing
            da = Nothing
            conn.Close()
            conn = Nothing
        End Try
        Return strReturn

    End Function


    ''' <summary>
    ''' Returns True only when the record before the latest Init had a dispatch address whose
    ''' _objektRefNr equals the given partner number. It therefore depends on Init being called once
    ''' per incoming record, in delivery order.
    ''' </summary>
    Private Function isVorherigVI(ByVal aktuelle_Pnr As String) As Boolean
        'Checks if the former Versandinstruktion was from the same Partner
        'Done to be sure not to overwrite a versandadresse from another partner

        Dim isEqual As Boolean = False

        Try

            'Vorheriges Objekt ist eine VI und gehört zum jetzigen Partner
            If _old.HasVersandadresse Then
                ' Both numbers go through CInt, so "0042" and "42" count as equal. A non-numeric
                ' value throws, and the empty Catch leaves False.
                If CInt(_old._ResultContent._versandAdresse._objektRefNr) = CInt(aktuelle_Pnr) Then
                    isEqual = True
                Else
                    ' Logged at severity 1 only when the numbers differ. No previous dispatch
                    ' address gives False without a log line.
                    m_log.WriteEntry("PRIVETEC04: Vorheriges Objekt ist NICHT VI von gleichem Partner", 1)
                End If
            End If

        Catch ex As Exception
        End Try

        Return isEqual

    End Function

    ''' <summary>
    ''' Finds a replacement advisor id for a partner delivered without one. It starts from
    ''' Params.DefaultBetreuerID and takes the stored edoka_etbez0 advisor when that is not "0".
    ''' </summary>
    Private Function hlp_GetBetreuerID_Substitute(ByVal strPnr As String) As String

        Dim sSQL As String
        Dim conn As New SqlConnection
        Dim da As SqlDataAdapter
        Dim ds As DataSet

        ' The default stays the result on an empty table, a stored "0" and a database error.
        Dim strReturn As String = Params.DefaultBetreuerID

        ' TOP 1 without ORDER BY returns any one matching row when the partner has several
        ' relations.
        sSQL = "SELECT TOP 1 NRBEU01 FROM edoka_etbez0 WHERE nrpar00 = @nrpar00"
        da = New SqlDataAdapter(sSQL, conn)
        da.SelectCommand.Parameters.AddWithValue("@nrpar00", strPnr)
        ds = New DataSet

        Try
            conn.ConnectionString = sConnectionString_edoka
            conn.Open()
            da.Fill(ds)

            If ds.Tables(0).Rows.Count > 0 Then
                ' A stored "0" counts as no advisor and keeps the default.
                If CStr(ds.Tables(0).Rows(0).Item(0)) <> "0" Then
                    strReturn = CStr(ds.Tables(0).Rows(0).Item(0))
                    ' Every path logs at error level, including the one that reuses a stored
                    ' advisor.
                    m_log.WriteEntry("PRIVETEC04: Fehler in Partner, keine BetreuerID es wird der vorhandene Betreuer weiterverwendet, PartnerNr: " & strPnr, gSeverityCodes.Error)
                Else
                    m_log.WriteEntry("PRIVETEC04: Fehler in Partner, keine BetreuerID es wurde der Defaultbetreuer eingesetzt, PartnerNr: " & strPnr, gSeverityCodes.Error)
                End If
            Else
                'Was not able to find an alternative
                m_log.WriteEntry("PRIVETEC04: Fehler in Partner, keine BetreuerID es wurde der Defaultbetreuer eingesetzt, PartnerNr: " & strPnr, gSeverityCodes.Error)
            End If

        Catch ex As Exception
            ' On a database error the default id is returned and the error text is logged with the
            ' partner number.
            m_log.WriteEntry("PRIVETEC04: Fehler in hlp_GetBetreuerID_Substitute, PartnerNr: " & strPnr & ", Error" & ex.Message, gSeverityCodes.Error)
        Finally
            ds = Nothing
            da = Nothing
            conn.Close()
            conn = Nothing
        End Try
        Return strReturn

    End Function

    ' ------------------------------------------------------------------------------------------
    Private Sub Cutter(ByVal strIn As String, ByVal olen1 As Integer, ByVal olen2 As Integer, ByVal olen3 As Integer, ByRef strOut1 As String, ByRef strOut2 As String, ByRef strOut3 As String)
        ' ------------------------------------------------------------------------------------------
        'Teilt eine Zeichenkette in bis zu drei Teile der Längen olen1, olen2 und olen3.
        'Getrennt wird wenn möglich an einem Leerzeichen, damit ganze Wörter erhalten bleiben.

        ' ~~~~~~~~~~
        ' Variables
        ' -----------
        Dim strBlank As String = " "
        ' Set when a blank is found for the current cut, and reset before the second part is
        ' searched.
        Dim bolNamePartFound As Boolean
        Dim strZeroPartOut As String = ""
        Dim SecondPartOut As String = ""
        Dim intCpt As Integer = 0


        ' The outputs are ByRef, so the caller's fields receive the parts directly.
        bolNamePartFound = False

        'Teil 1: Ist die Zeichenkette länger als olen1, wird am letzten Leerzeichen innerhalb von olen1 geschnitten,
        'sonst hart bei olen1. Der Rest geht in Teil 2 und 3.
        If Len(strIn) > olen1 Then

            ' The search starts one place past the limit (intCpt -1 checks position olen1 + 1) and
            ' walks left to position 1, so a blank right after a full-length part still counts.
            ' Example: "ab cd ef" with olen1 4. Positions 5 and 4 hold letters and position 3
            ' holds the blank, so strOut1 is "ab" and the rest is "cd ef"; the blank itself is
            ' dropped.
            For intCpt = -1 To olen1 - 1
                If InStr(Mid(strIn, ((olen1) - intCpt), 1), strBlank, CompareMethod.Text) > 0 Then
                    ' A blank at position 1 gives an empty first part and puts everything after it
                    ' into the rest.
                    strOut1 = Left(strIn, ((olen1) - intCpt) - 1)
                    ' The rest starts right after the blank.
                    strZeroPartOut = Right(strIn, Len(strIn) - (olen1) + intCpt)
                    bolNamePartFound = True
                    Exit For
                End If
            Next


            If bolNamePartFound = False Then
                ' No blank within reach gives a hard cut: "abcdef" with olen1 4 gives "abcd" and
                ' "ef".
                strOut1 = Left(strIn, olen1)
                strZeroPartOut = Right(strIn, Len(strIn) - (olen1))
            End If

            'Name struktur 2
            bolNamePartFound = False


            ' The rest is cut the same way only when it is longer than olen2. Otherwise it becomes
            ' the second part whole and the third part is empty.
            If Len(strZeroPartOut) > olen2 Then

                For intCpt = -1 To olen2 - 1
                    If InStr(Mid(strZeroPartOut, ((olen2) - intCpt), 1), strBlank, CompareMethod.Text) > 0 Then
                        strOut2 = Left(strZeroPartOut, ((olen2) - intCpt) - 1)
                        SecondPartOut = Right(strZeroPartOut, Len(strZeroPartOut) - (olen2) + intCpt)
                        bolNamePartFound = True
                        Exit For
                    End If
                Next

                If bolNamePartFound = False Then
                    strOut2 = Left(strZeroPartOut, olen2)
                    SecondPartOut = Right(strZeroPartOut, Len(strZeroPartOut) - (olen2))
                End If

                ' The third part is truncated to olen3 without a blank search, so text beyond that
                ' length is lost. With olen3 0 it is always empty.
                strOut3 = Left(SecondPartOut, olen3)

            Else
                ' A rest that fits olen2 leaves the third part empty.
                strOut2 = strZeroPartOut
                strOut3 = ""
            End If

        Else
            ' Input no longer than olen1 comes back whole as the first part; an empty string gives
            ' three empty parts.
            strOut1 = strIn
            strOut2 = ""
            strOut3 = ""
        End If


    End Sub

#End Region

#Region "UID"
    ' ------------------------------------------------------------------------------------------
    Private Function Helper_UID(ByVal nrpar00 As Integer, ByVal uid As String)
        ' ------------------------------------------------------------------------------------------
        ' Schreibt die UID des Partners via dbo.sp_partneruid
        ' ------------------------------------------------------------------------------------------
        ' Declared before the Try, so that the Catch can release the connection.
        Dim con As SqlConnection
        ' Writes the delivered UID for the partner through dbo.sp_partneruid. Errors are logged
        ' with the partner number and never reach the caller or its result.
        Try
            Dim cmd As SqlCommand
            cmd = New SqlCommand()
            con = New SqlConnection()

            cmd.CommandText = "dbo.sp_partneruid"
            cmd.CommandTimeout = Params.SqlTimeout

            ' The partner number goes in as Int and the UID as VarChar(255). The value is the last
            ' constructor argument, as in the closing procedure call.
            cmd.Parameters.Add(New SqlParameter("@nrpar00", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, nrpar00))
            cmd.Parameters.Add(New SqlParameter("@uid", SqlDbType.VarChar, 255, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, uid))

            cmd.CommandType = CommandType.StoredProcedure

            con.ConnectionString = sConnectionString_edoka
            con.Open()
            cmd.Connection = con
            ' An empty UID is sent as an empty string.
            cmd.ExecuteNonQuery()
            con.Close()
            cmd.Dispose()
            con.Dispose()

        Catch ex As Exception
            ' The connection is disposed only when it had been created before the failure.
            m_log.WriteEntry("PRIVETEC04: Fehler in Helper_UID, PartnerNr: " & nrpar00.ToString & ", Error" & ex.Message, gSeverityCodes.Error)
            If Not con Is Nothing Then con.Dispose()
        End Try

    End Function
#End Region

End Module
