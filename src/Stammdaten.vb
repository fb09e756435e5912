' Parses one XML result message into typed holder objects, then rewrites the extracted values into
' target codes and column widths using SQL lookups. A caller first invokes fill. It stores the
' document in _doc, reads resultName, resultHeader and resultState, and copies the first
' recognised record type under resultContent into its nested object, setting the matching Has
' flag. Transform must follow fill. It checks those flags, runs the matching Transform_ routine,
' which maps codes through database tables and reformats dates, and then the matching len_
' routine, which cuts strings to fixed lengths. Most lookups fall back to fixed values such as
' "0", "9" or "756" and write to m_log, so most failures end as default values rather than
' exceptions.
Imports System.Data.SqlClient
Imports System.Xml

Public Class Stammdaten

#Region "Properties"
    ''' <summary>
    ''' Holds the text of result/resultName, or "" when that node is absent, because ReadSingleNode
    ''' turns a missing node into an empty string.
    ''' </summary>
    Public _ResultName As String

    ''' <summary>
    ''' The holder objects are created eagerly, so callers can read their fields even when fill
    ''' finds no matching node; the fields then keep whatever their constructors set.
    ''' </summary>
    Public _ResultHeader As resultHeader = New resultHeader()
    Public _ResultContent As resultContent = New resultContent()
    Public _ResultState As resultState = New resultState()

    ''' <summary>
    ''' Each Has flag starts False and is set only by fill when the matching node is found.
    ''' Transform reads them to decide which records to rewrite. Under resultContent at most one of
    ''' HasPartnerNat, HasPartnerJur, HasHauptadresse, HasVersandadresse and HasVV becomes True per
    ''' call, because every block after the first found one is skipped.
    ''' </summary>
    Public HasResultHeader As Boolean = False
    Public HasResultContent As Boolean = False
    Public HasPartnerNat As Boolean = False
    Public HasPartnerJur As Boolean = False
    Public HasHauptadresse As Boolean = False
    Public HasVersandadresse As Boolean = False
    Public HasMitarbeiter As Boolean = False
    Public HasVV As Boolean = False
    Public HasResultState As Boolean = False

    Public XmlOk As Boolean = False

#End Region


#Region "Klasse"
    ''' <summary>
    ''' This class has no constructor, so its fields stay Nothing unless fill finds
    ''' result/resultHeader. When that node exists, each field receives the element text, or "" if
    ''' that child is missing.
    ''' </summary>
    Public Class resultHeader
        Public _mandant As String
        Public _userID As String
        Public _Sprache As String

    End Class

    ''' <summary>
    ''' Container for the one record type fill copies from resultContent. All members are created up
    ''' front, so the record types that were not found hold only the empty strings from their
    ''' constructors.
    ''' </summary>
    Public Class resultContent
        Public _partnerNat As partnerNat = New partnerNat()
        Public _partnerJur As partnerJur = New partnerJur()
        Public _hauptAdresse As hauptAdresse = New hauptAdresse()
        Public _versandAdresse As versandAdresse = New versandAdresse()
        Public _vv As vv = New vv()
        Public _mitarbeiter As mitarbeiter = New mitarbeiter()

    End Class

    ''' <summary>
    ''' Natural-person record. The constructor sets every field to "", so missing XML elements and
    ''' derived fields not yet computed read as empty strings rather than Nothing.
    ''' </summary>
    Public Class partnerNat
        Public _status, _partnerNummer, _name, _vorname, _kurzname, _geburtsDatum, _nationalitaet As String
        Public _auslaenderstatus, _sprache, _sex, _betreuerId, _beruf, _kundenSegment, _versandInstruktion As String
        Public _partnerAbwicklungsformCode, _domizilCode, _vipCode, _ablaufDatum, _AngestelltenArt As String
        ''' <summary>
        ''' The double-underscore fields are not read from XML. Transform_partnerNAT derives them
        ''' from mapping lookups and TransformLand. For example, __CDVIG00 is the cardone2CDVIG00
        ''' mapping of _versandInstruktion.
        ''' </summary>
        Public __CDVIG00 As String

        Public __SAREC00 As String
        ''' <summary>
        ''' BirthYear and BirthDate are derived from _geburtsDatum by TransformDatetoYear and
        ''' TransformDate, and stay "" until Transform runs.
        ''' </summary>
        Public BirthYear As String
        Public BirthDate As String
        Public __NRNAT01 As String
        Public __saldiert As String
        Public _uid As String '30.10.2012 LN2-373

        Public Sub New()
            _status = ""
            _partnerNummer = ""
            _name = ""
            _vorname = ""
            _kurzname = ""
            _geburtsDatum = ""
            _nationalitaet = ""
            _auslaenderstatus = ""
            _sprache = ""
            _sex = ""
            _betreuerId = ""
            _beruf = ""
            _kundenSegment = ""
            _versandInstruktion = ""
            _partnerAbwicklungsformCode = ""
            _domizilCode = ""
            _vipCode = ""
            _ablaufDatum = ""
            _AngestelltenArt = ""
            __CDVIG00 = ""

            __SAREC00 = ""
            BirthYear = ""
            BirthDate = ""
            __NRNAT01 = ""
            __saldiert = ""
            _uid = "" '30.10.2012 LN2-373
        End Sub
    End Class

    ''' <summary>
    ''' Legal-entity record. As in partnerNat, every field starts as "". RegistrationDate and
    ''' RegistrationYear come from _handelRegDatum, and the double-underscore fields come from
    ''' lookups in Transform_partnerJUR.
    ''' </summary>
    Public Class partnerJur
        Public _status, _partnerNummer, _name, _kurzname, _nationalitaet As String
        Public _sprache, _handelRegOrt, _handelRegDatum, _betreuerId, _branche, _kundenSegment, _versandInstruktion As String
        Public _partnerAbwicklungsformCode, _domizilCode, _ablaufDatum, _vipCode As String

        Public RegistrationDate As String
        Public RegistrationYear As String
        Public __CDVIG00 As String
        Public __SAREC00 As String
        Public __NRNAT01 As String
        Public __saldiert As String
        Public _uid As String '30.10.2012 LN2-373


        Public Sub New()
            _status = ""
            _partnerNummer = ""
            _name = ""
            _kurzname = ""
            _nationalitaet = ""
            _sprache = ""
            _handelRegOrt = ""
            _handelRegDatum = ""
            _betreuerId = ""
            _branche = ""
            _kundenSegment = ""
            _versandInstruktion = ""
            _partnerAbwicklungsformCode = ""
            _domizilCode = ""
            _ablaufDatum = ""
            _vipCode = ""
            RegistrationDate = ""
            RegistrationYear = ""
            __CDVIG00 = ""
            __SAREC00 = ""
            __NRNAT01 = ""
            __saldiert = ""
            _uid = "" '30.10.2012 LN2-373
        End Sub
    End Class

    ''' <summary>
    ''' Main address record. Most fields are copied straight from the hauptAdresse children. The XML
    ''' elements zeile1 to zeile7 land in the fields _zeile_1 to _zeile_7, which carry an extra
    ''' underscore.
    ''' </summary>
    Public Class hauptAdresse
        Public _status, _objektRefNr, _zeile_1, _zeile_2, _zeile_3, _zeile_4, _zeile_5, _zeile_6, _zeile_7 As String
        Public _titelVorgestellt, _vorname1, _vorname2, _vorname3, _vorname4, _titelZwischengestellt, _nachname, _namenZusatz, _titelNachgestellt, _firma, _ortZusatz, _weiler As String
        Public _strasse, _hausNr, _briefanrede1Code, _briefanrede1 As String
        Public _briefanrede2Zeile1, _briefanrede2Zeile2, _plz, _ort, _land, _laenderCode, _kopien, _banklagernd, _versandfaehig, _ablaufDatumAdresse As String

        ''' <summary>
        ''' __nrpar00 is a copy of _objektRefNr made in Transform_Hauptadresse. __NachnameUngekuerzt
        ''' is a copy of _nachname made in len_Hauptadresse. __SAREC00 is the mapping of _status.
        ''' </summary>
        Public __nrpar00 As String
        Public __SAREC00 As String
        Public __NachnameUngekuerzt As String
        Public _objektNr, _BENAM01, _BENAM02, _BENAM03, _BENNM01, _BENNM02 As String

        Public Sub New()
            _status = ""
            _objektRefNr = ""
            _zeile_1 = ""
            _zeile_2 = ""
            _zeile_3 = ""
            _zeile_4 = ""
            _zeile_5 = ""
            _zeile_6 = ""
            _zeile_7 = ""
            _titelVorgestellt = ""
            _vorname1 = ""
            _vorname2 = ""
            _vorname3 = ""
            _vorname4 = ""
            _titelZwischengestellt = ""
            _nachname = ""
            _namenZusatz = ""
            _titelNachgestellt = ""
            _firma = ""
            _ortZusatz = ""
            _weiler = ""
            _strasse = ""
            _hausNr = ""
            _briefanrede1Code = ""
            _briefanrede1 = ""
            _briefanrede2Zeile1 = ""
            _briefanrede2Zeile2 = ""
            _plz = ""
            _ort = ""
            _land = ""
            _laenderCode = ""
            _kopien = ""
            _banklagernd = ""
            _versandfaehig = ""
            _ablaufDatumAdresse = ""
            __nrpar00 = ""
            __SAREC00 = ""
            __NachnameUngekuerzt = ""
            _objektNr = ""
            _BENAM01 = ""
            _BENAM02 = ""
            _BENAM03 = ""
            _BENNM01 = ""
            _BENNM02 = ""
        End Sub
    End Class

    ''' <summary>
    ''' Shipping address record. The XML elements adressatZeile1 to adressatZeile3 fill the
    ''' lower-case _adressatzeile fields, and zeile1 to zeile7 fill _zeile1 to _zeile7.
    ''' </summary>
    Public Class versandAdresse
        Public _status, _objektRefTyp, _objektRefNr, _objektNr As String
        Public _zeile1, _zeile2, _zeile3, _zeile4, _zeile5, _zeile6, _zeile7, _adressatzeile1, _adressatzeile2, _adressatzeile3 As String
        Public _plz, _ort, _land, _kopien, _banklagernd, _versandfaehig, _ablaufDatumAdresse, _briefanrede2Zeile1, _briefanrede2Zeile2 As String

        ''' <summary>
        ''' These fields are derived in Transform_Versandadresse. __NRPARAD is the partner number
        ''' found for _objektNr. __NRADR00 is set only when _banklagernd maps to "Y". __SAVRS00 and
        ''' __saldiert are mapping results.
        ''' </summary>
        Public __SAVRS00 As String
        Public __saldiert As String
        Public __NRPARAD As String
        Public __NRADR00 As String

        Public Sub New()
            _status = ""
            _objektRefTyp = ""
            _objektRefNr = ""
            _objektNr = ""
            _zeile1 = ""
            _zeile2 = ""
            _zeile3 = ""
            _zeile4 = ""
            _zeile5 = ""
            _zeile6 = ""
            _zeile7 = ""
            _adressatzeile1 = ""
            _adressatzeile2 = ""
            _adressatzeile3 = ""
            _plz = ""
            _ort = ""
            _land = ""
            _kopien = ""
            _banklagernd = ""
            _versandfaehig = ""
            _ablaufDatumAdresse = ""
            _briefanrede2Zeile1 = ""
            _briefanrede2Zeile2 = ""

            __SAVRS00 = ""
            __saldiert = ""
            __NRPARAD = ""
            __NRADR00 = ""
        End Sub
    End Class

    Public Class mitarbeiter
        Public _status, _nameMitarbeiter, _vornameMitarbeiter, _idMitarbeiter, _telMitarbeiter, _faxMitarbeiter, _emailMitarbeiter, _partnerNummerMitarbeiter, _partnerNummerBankEinheit, _ablaufDatumMitarbeiter As String

        Public Sub New()
            _status = ""
            _nameMitarbeiter = ""
            _vornameMitarbeiter = ""
            _idMitarbeiter = ""
            _telMitarbeiter = ""
            _faxMitarbeiter = ""
            _emailMitarbeiter = ""
            _partnerNummerMitarbeiter = ""
            _partnerNummerBankEinheit = ""
            _ablaufDatumMitarbeiter = ""
        End Sub
    End Class

    ''' <summary>
    ''' Account record. fill fills it either from resultContent/vv or, for a document node whose
    ''' formatierteNr contains EBANKING, from resultContent/document. In the document case every
    ''' field it does not copy keeps the constructor's "".
    ''' </summary>
    Public Class vv
        Public _status, _objektRef, _nummer, _text, _bankEinheitId, _waehrung, _produkt, _kontoGruppe, _kontoTyp, _externeNr, _formatierteNr, _rubrik As String
        Public _produktBezeichnung, _ausnahmeVI, _ablaufDatum, _PartnerNummer, _kopien As String
        Public __SAREC00, __CDVIG00 As String 'Feldname: Wert2 für die Elemente cardDatenstatuscode (SAREC00) und cardVG (CDVIG00) LN2-233 05.10.2012

        Public Sub New()
            _status = ""
            _objektRef = ""
            _nummer = ""
            _text = ""
            _bankEinheitId = ""
            _waehrung = ""
            _produkt = ""
            _kontoGruppe = ""
            _kontoTyp = ""
            _externeNr = ""
            _formatierteNr = ""
            _rubrik = ""
            _produktBezeichnung = ""
            _ausnahmeVI = ""
            _ablaufDatum = ""
            _PartnerNummer = ""
            _kopien = ""
            __SAREC00 = "" 'LN2-233 05.10.2012
            __CDVIG00 = "" 'LN2-233 05.10.2012
        End Sub
    End Class

    ''' <summary>
    ''' State fields stay Nothing unless result/resultState exists, because this class has no
    ''' constructor.
    ''' </summary>
    Public Class resultState
        Public _status, _error As String

    End Class

#End Region

    ''' <summary>
    ''' Stores doc in _doc for the two node helpers, so it must run before any other member that
    ''' reads XML. It reads resultName, the header, the state and then resultContent. There the
    ''' records are tested in a fixed order: partnerNat, partnerJur, hauptAdresse, versandAdresse,
    ''' vv, document. The first present one wins, so a message carrying both partnerNat and
    ''' hauptAdresse yields only the partner. Every path returns True; whether data was found shows
    ''' only in the Has flags.
    ''' </summary>
    Public Function fill(ByRef doc As XmlDocument) As Boolean

        ' All paths below are relative to the document node, so the root element must be named
        ' result for any value to be found.
        _doc = doc

        'Teste ob Daten vorhanden
        '-------------------------------------------
        _ResultName = ReadSingleNode("result/resultName")
        '####################################################
        '1. resultHeader
        '####################################################
        Dim Exist As Boolean = ExistsNode("result/resultHeader")
        If Exist Then
            HasResultHeader = True

            'Feldbefüllung
            _ResultHeader._mandant = ReadSingleNode("result/resultHeader/mandant")
            _ResultHeader._Sprache = ReadSingleNode("result/resultHeader/sprache")
            _ResultHeader._userID = ReadSingleNode("result/resultHeader/userId")
        End If

        '####################################################
        '3. resultState
        '####################################################
        Exist = ExistsNode("result/resultState")
        ' State is read before content, so HasResultState and _ResultState are set even when the
        ' content part finds no record.
        If Exist Then
            HasResultState = True

            'Feldbefüllung
            _ResultState._status = ReadSingleNode("result/resultState/state")
            _ResultState._error = ReadSingleNode("result/resultState/error")
        End If

        '####################################################
        '2. resultContent
        '####################################################
        Exist = ExistsNode("result/resultContent")
        If Exist Then
            HasResultContent = True

            ' Records whether a record block has been taken. Every later block tests Not
            ' Datensatz_Found before reading anything.
            Dim Datensatz_Found As Boolean = False

            '####################################################
            '2.1. resultContent - partnerNat
            '####################################################
            Exist = ExistsNode("result/resultContent/partnerNat")
            If Exist Then
                ' Each child element below is read on its own, so a missing child leaves only that
                ' field "" and does not stop the record from being read.
                HasPartnerNat = True
                Datensatz_Found = True
                'Feldbefüllung
                _ResultContent._partnerNat._ablaufDatum = ReadSingleNode("result/resultContent/partnerNat/ablaufDatum")
                _ResultContent._partnerNat._auslaenderstatus = ReadSingleNode("result/resultContent/partnerNat/auslaenderstatus")
                _ResultContent._partnerNat._beruf = ReadSingleNode("result/resultContent/partnerNat/beruf")
                _ResultContent._partnerNat._betreuerId = ReadSingleNode("result/resultContent/partnerNat/betreuerId")
                _ResultContent._partnerNat._domizilCode = ReadSingleNode("result/resultContent/partnerNat/domizilCode")
                _ResultContent._partnerNat._geburtsDatum = ReadSingleNode("result/resultContent/partnerNat/geburtsDatum")
                _ResultContent._partnerNat._kundenSegment = ReadSingleNode("result/resultContent/partnerNat/kundenSegment")
                _ResultContent._partnerNat._kurzname = ReadSingleNode("result/resultContent/partnerNat/kurzname")
                _ResultContent._partnerNat._name = ReadSingleNode("result/resultContent/partnerNat/name")
                _ResultContent._partnerNat._nationalitaet = ReadSingleNode("result/resultContent/partnerNat/nationalitaet")
                _ResultContent._partnerNat._partnerAbwicklungsformCode = ReadSingleNode("result/resultContent/partnerNat/partnerAbwicklungsformCode")
                _ResultContent._partnerNat._partnerNummer = ReadSingleNode("result/resultContent/partnerNat/partnerNummer")
                _ResultContent._partnerNat._sex = ReadSingleNode("result/resultContent/partnerNat/sex")
                _ResultContent._partnerNat._sprache = ReadSingleNode("result/resultContent/partnerNat/sprache")
                _ResultContent._partnerNat._status = ReadSingleNode("result/resultContent/partnerNat/status")
                _ResultContent._partnerNat._versandInstruktion = ReadSingleNode("result/resultContent/partnerNat/versandInstruktion")
                _ResultContent._partnerNat._vipCode = ReadSingleNode("result/resultContent/partnerNat/vipCode")
                _ResultContent._partnerNat._vorname = ReadSingleNode("result/resultContent/partnerNat/vorname")
                _ResultContent._partnerNat._AngestelltenArt = ReadSingleNode("result/resultContent/partnerNat/angestelltenArt")
                '30.10.2012 LN2-373
                'siehe auch: Elemente von VV-S Version 1.2 
                '<uid format="0+67" length="15" maxval="9999999999999" minval="1" type="int" valueset="0-9" />
                '<xs:element minOccurs="0" name="uid" type="xs:integer"/>
                Exist = ExistsNode("result/resultContent/partnerNat/uid")
                If Exist Then
                    _ResultContent._partnerNat._uid = ReadSingleNode("result/resultContent/partnerNat/uid")
                End If


            End If
            '####################################################
            '2.2. resultContent - partnerJur
            '####################################################
            Exist = Not Datensatz_Found And ExistsNode("result/resultContent/partnerJur")
            If Exist Then
                HasPartnerJur = True
                Datensatz_Found = True

                'Feldbefüllung
                _ResultContent._partnerJur._ablaufDatum = ReadSingleNode("result/resultContent/partnerJur/ablaufDatum")
                _ResultContent._partnerJur._betreuerId = ReadSingleNode("result/resultContent/partnerJur/betreuerId")
                _ResultContent._partnerJur._branche = ReadSingleNode("result/resultContent/partnerJur/branche")
                _ResultContent._partnerJur._domizilCode = ReadSingleNode("result/resultContent/partnerJur/domizilCode")
                _ResultContent._partnerJur._handelRegDatum = ReadSingleNode("result/resultContent/partnerJur/handelRegDatum")
                _ResultContent._partnerJur._handelRegOrt = ReadSingleNode("result/resultContent/partnerJur/handelRegOrt")
                _ResultContent._partnerJur._kundenSegment = ReadSingleNode("result/resultContent/partnerJur/kundenSegment")
                _ResultContent._partnerJur._kurzname = ReadSingleNode("result/resultContent/partnerJur/kurzname")
                _ResultContent._partnerJur._name = ReadSingleNode("result/resultContent/partnerJur/name")
                _ResultContent._partnerJur._nationalitaet = ReadSingleNode("result/resultContent/partnerJur/nationalitaet")
                _ResultContent._partnerJur._partnerAbwicklungsformCode = ReadSingleNode("result/resultContent/partnerJur/partnerAbwicklungsformCode")
                _ResultContent._partnerJur._partnerNummer = ReadSingleNode("result/resultContent/partnerJur/partnerNummer")
                _ResultContent._partnerJur._sprache = ReadSingleNode("result/resultContent/partnerJur/sprache")
                _ResultContent._partnerJur._status = ReadSingleNode("result/resultContent/partnerJur/status")
                _ResultContent._partnerJur._versandInstruktion = ReadSingleNode("result/resultContent/partnerJur/versandInstruktion")
                _ResultContent._partnerJur._vipCode = ReadSingleNode("result/resultContent/partnerJur/vipCode")
                '30.10.2012 LN2-373
                Exist = ExistsNode("result/resultContent/partnerJur/uid")
                If Exist Then
                    _ResultContent._partnerJur._uid = ReadSingleNode("result/resultContent/partnerJur/uid")
                End If

            End If

            '####################################################
            '2.3. resultContent - hauptAdresse
            '####################################################

            Exist = Not Datensatz_Found And ExistsNode("result/resultContent/hauptAdresse")
            If Exist Then
                HasHauptadresse = True
                Datensatz_Found = True

                'Feldbefüllung
                _ResultContent._hauptAdresse._ablaufDatumAdresse = ReadSingleNode("result/resultContent/hauptAdresse/ablaufDatumAdresse")
                _ResultContent._hauptAdresse._banklagernd = ReadSingleNode("result/resultContent/hauptAdresse/banklagernd")
                _ResultContent._hauptAdresse._briefanrede1 = ReadSingleNode("result/resultContent/hauptAdresse/briefanrede1")
                _ResultContent._hauptAdresse._briefanrede1Code = ReadSingleNode("result/resultContent/hauptAdresse/briefanrede1Code")
                _ResultContent._hauptAdresse._briefanrede2Zeile1 = ReadSingleNode("result/resultContent/hauptAdresse/briefanrede2Zeile1")
                _ResultContent._hauptAdresse._briefanrede2Zeile2 = ReadSingleNode("result/resultContent/hauptAdresse/briefanrede2Zeile2")
                _ResultContent._hauptAdresse._firma = ReadSingleNode("result/resultContent/hauptAdresse/firma")
                _ResultContent._hauptAdresse._hausNr = ReadSingleNode("result/resultContent/hauptAdresse/hausNr")
                _ResultContent._hauptAdresse._kopien = ReadSingleNode("result/resultContent/hauptAdresse/kopien")
                _ResultContent._hauptAdresse._laenderCode = ReadSingleNode("result/resultContent/hauptAdresse/laenderCode")
                _ResultContent._hauptAdresse._land = ReadSingleNode("result/resultContent/hauptAdresse/land")
                _ResultContent._hauptAdresse._nachname = ReadSingleNode("result/resultContent/hauptAdresse/nachname")
                _ResultContent._hauptAdresse._namenZusatz = ReadSingleNode("result/resultContent/hauptAdresse/namenZusatz")
                _ResultContent._hauptAdresse._objektNr = ReadSingleNode("result/resultContent/hauptAdresse/objektNr")
                _ResultContent._hauptAdresse._objektRefNr = ReadSingleNode("result/resultContent/hauptAdresse/objektRefNr")
                _ResultContent._hauptAdresse._ort = ReadSingleNode("result/resultContent/hauptAdresse/ort")
                _ResultContent._hauptAdresse._ortZusatz = ReadSingleNode("result/resultContent/hauptAdresse/ortZusatz")
                _ResultContent._hauptAdresse._plz = ReadSingleNode("result/resultContent/hauptAdresse/plz")
                _ResultContent._hauptAdresse._status = ReadSingleNode("result/resultContent/hauptAdresse/status")
                _ResultContent._hauptAdresse._strasse = ReadSingleNode("result/resultContent/hauptAdresse/strasse")
                _ResultContent._hauptAdresse._titelNachgestellt = ReadSingleNode("result/resultContent/hauptAdresse/titelNachgestellt")
                _ResultContent._hauptAdresse._titelVorgestellt = ReadSingleNode("result/resultContent/hauptAdresse/titelVorgestellt")
                _ResultContent._hauptAdresse._titelZwischengestellt = ReadSingleNode("result/resultContent/hauptAdresse/titelZwischengestellt")
                _ResultContent._hauptAdresse._versandfaehig = ReadSingleNode("result/resultContent/hauptAdresse/versandfaehig")
                _ResultContent._hauptAdresse._vorname1 = ReadSingleNode("result/resultContent/hauptAdresse/vorname1")
                _ResultContent._hauptAdresse._vorname2 = ReadSingleNode("result/resultContent/hauptAdresse/vorname2")
                _ResultContent._hauptAdresse._vorname3 = ReadSingleNode("result/resultContent/hauptAdresse/vorname3")
                _ResultContent._hauptAdresse._vorname4 = ReadSingleNode("result/resultContent/hauptAdresse/vorname4")
                _ResultContent._hauptAdresse._weiler = ReadSingleNode("result/resultContent/hauptAdresse/weiler")
                _ResultContent._hauptAdresse._zeile_1 = ReadSingleNode("result/resultContent/hauptAdresse/zeile1")
                _ResultContent._hauptAdresse._zeile_2 = ReadSingleNode("result/resultContent/hauptAdresse/zeile2")
                _ResultContent._hauptAdresse._zeile_3 = ReadSingleNode("result/resultContent/hauptAdresse/zeile3")
                _ResultContent._hauptAdresse._zeile_4 = ReadSingleNode("result/resultContent/hauptAdresse/zeile4")
                _ResultContent._hauptAdresse._zeile_5 = ReadSingleNode("result/resultContent/hauptAdresse/zeile5")
                _ResultContent._hauptAdresse._zeile_6 = ReadSingleNode("result/resultContent/hauptAdresse/zeile6")
                _ResultContent._hauptAdresse._zeile_7 = ReadSingleNode("result/resultContent/hauptAdresse/zeile7")
            End If
            '####################################################
            '2.4. resultContent - versandAdresse
            '####################################################
            Exist = Not Datensatz_Found And ExistsNode("result/resultContent/versandAdresse")
            If Exist Then
                HasVersandadresse = True
                Datensatz_Found = True

                'Feldbefüllung
                _ResultContent._versandAdresse._ablaufDatumAdresse = ReadSingleNode("result/resultContent/versandAdresse/ablaufDatumAdresse")
                ' The XML spells adressatZeile with a capital Z while the fields use lower case.
                ' The path strings must keep the XML spelling, because XPath names are
                ' case-sensitive.
                _ResultContent._versandAdresse._adressatzeile1 = ReadSingleNode("result/resultContent/versandAdresse/adressatZeile1")
                _ResultContent._versandAdresse._adressatzeile2 = ReadSingleNode("result/resultContent/versandAdresse/adressatZeile2")
                _ResultContent._versandAdresse._adressatzeile3 = ReadSingleNode("result/resultContent/versandAdresse/adressatZeile3")
                _ResultContent._versandAdresse._banklagernd = ReadSingleNode("result/resultContent/versandAdresse/banklagernd")
                _ResultContent._versandAdresse._kopien = ReadSingleNode("result/resultContent/versandAdresse/kopien")
                _ResultContent._versandAdresse._land = ReadSingleNode("result/resultContent/versandAdresse/land")
                _ResultContent._versandAdresse._objektNr = ReadSingleNode("result/resultContent/versandAdresse/objektNr")
                _ResultContent._versandAdresse._objektRefNr = ReadSingleNode("result/resultContent/versandAdresse/objektRefNr")
                _ResultContent._versandAdresse._objektRefTyp = ReadSingleNode("result/resultContent/versandAdresse/objektRefTyp")
                _ResultContent._versandAdresse._ort = ReadSingleNode("result/resultContent/versandAdresse/ort")
                _ResultContent._versandAdresse._plz = ReadSingleNode("result/resultContent/versandAdresse/plz")
                _ResultContent._versandAdresse._status = ReadSingleNode("result/resultContent/versandAdresse/status")
                _ResultContent._versandAdresse._versandfaehig = ReadSingleNode("result/resultContent/versandAdresse/versandfaehig")
                _ResultContent._versandAdresse._zeile1 = ReadSingleNode("result/resultContent/versandAdresse/zeile1")
                _ResultContent._versandAdresse._zeile2 = ReadSingleNode("result/resultContent/versandAdresse/zeile2")
                _ResultContent._versandAdresse._zeile3 = ReadSingleNode("result/resultContent/versandAdresse/zeile3")
                _ResultContent._versandAdresse._zeile4 = ReadSingleNode("result/resultContent/versandAdresse/zeile4")
                _ResultContent._versandAdresse._zeile5 = ReadSingleNode("result/resultContent/versandAdresse/zeile5")
                _ResultContent._versandAdresse._zeile6 = ReadSingleNode("result/resultContent/versandAdresse/zeile6")
                _ResultContent._versandAdresse._zeile7 = ReadSingleNode("result/resultContent/versandAdresse/zeile7")
                _ResultContent._versandAdresse._briefanrede2Zeile1 = ReadSingleNode("result/resultContent/versandAdresse/briefanrede2Zeile1")
                _ResultContent._versandAdresse._briefanrede2Zeile2 = ReadSingleNode("result/resultContent/versandAdresse/briefanrede2Zeile2")
            End If
            '####################################################
            '2.5. resultContent - vv
            '####################################################
            Exist = Not Datensatz_Found And ExistsNode("result/resultContent/vv")
            If Exist Then
                ' Only this path reads nummer, produkt, kontoGruppe, bankEinheitId, waehrung,
                ' text, objektRef, ausnahmeVI, ablaufDatum and kopien. The document path below
                ' leaves those fields "".
                HasVV = True
                Datensatz_Found = True

                'Feldbefüllung
                _ResultContent._vv._ablaufDatum = ReadSingleNode("result/resultContent/vv/ablaufDatum")
                _ResultContent._vv._ausnahmeVI = ReadSingleNode("result/resultContent/vv/ausnahmeVI")
                _ResultContent._vv._bankEinheitId = ReadSingleNode("result/resultContent/vv/bankEinheitId")
                _ResultContent._vv._externeNr = ReadSingleNode("result/resultContent/vv/externeNr")
                _ResultContent._vv._formatierteNr = ReadSingleNode("result/resultContent/vv/formatierteNr")
                _ResultContent._vv._kontoGruppe = ReadSingleNode("result/resultContent/vv/kontoGruppe")
                _ResultContent._vv._kontoTyp = ReadSingleNode("result/resultContent/vv/kontoTyp")
                _ResultContent._vv._nummer = ReadSingleNode("result/resultContent/vv/nummer")
                _ResultContent._vv._objektRef = ReadSingleNode("result/resultContent/vv/objektRef")
                _ResultContent._vv._produkt = ReadSingleNode("result/resultContent/vv/produkt")
                _ResultContent._vv._produktBezeichnung = ReadSingleNode("result/resultContent/vv/produktBezeichnung")
                _ResultContent._vv._rubrik = ReadSingleNode("result/resultContent/vv/rubrik")
                _ResultContent._vv._status = ReadSingleNode("result/resultContent/vv/status")
                _ResultContent._vv._text = ReadSingleNode("result/resultContent/vv/text")
                _ResultContent._vv._waehrung = ReadSingleNode("result/resultContent/vv/waehrung")
                _ResultContent._vv._PartnerNummer = ReadSingleNode("result/resultContent/vv/partnerNummer")
                _ResultContent._vv._kopien = ReadSingleNode("result/resultContent/vv/kopien") '28.11.2011 LN2 - 219

            End If
            '####################################################
            '2.6. resultContent - document --> EBanking
            '####################################################
            Exist = Not Datensatz_Found And ExistsNode("result/resultContent/document")

            If Exist Then
                ' CompareMethod.Text matches EBANKING in any letter case. A missing formatierteNr
                ' reads as "", so InStr returns 0 and the document is ignored. Any other document
                ' leaves Datensatz_Found False.
                Dim Doc_EBanking As Boolean = (InStr(ReadSingleNode("result/resultContent/document/formatierteNr"), "EBANKING", CompareMethod.Text) <> 0)
                If Doc_EBanking Then
                    ' A matching document is treated as a vv record. HasVV makes Transform call
                    ' Transform_VV and len_vv for it, just as for a real vv node.
                    HasVV = True
                    Datensatz_Found = True

                    'Feldbefüllung
                    _ResultContent._vv._externeNr = ReadSingleNode("result/resultContent/document/externeNr")
                    _ResultContent._vv._formatierteNr = ReadSingleNode("result/resultContent/document/formatierteNr")
                    'Kontotyp --> "EBanking"
                    _ResultContent._vv._kontoTyp = "EBanking"
                    _ResultContent._vv._produktBezeichnung = ReadSingleNode("result/resultContent/document/produktBezeichnung")
                    _ResultContent._vv._rubrik = ReadSingleNode("result/resultContent/document/rubrik")
                    _ResultContent._vv._status = ReadSingleNode("result/resultContent/document/status")
                    _ResultContent._vv._PartnerNummer = ReadSingleNode("result/resultContent/document/partnerNummer")
                End If
            End If


            ' Reached when resultContent exists but holds none of the recognised children,
            ' including a document without EBANKING. An entry is logged, yet fill still returns
            ' True and every record flag stays False.
            If Not Datensatz_Found Then
                m_log.WriteEntry("", 1)
            End If

        End If

        Return True
    End Function

    ''' <summary>
    ''' SelectSingleNode returns Nothing for a path that matches nothing, and reading InnerText on
    ''' Nothing throws. The catch turns that into the initial "". A missing element and an empty
    ''' element therefore both give "", and callers must use ExistsNode to tell them apart.
    ''' InnerText joins all descendant text, so an element with child elements returns their
    ''' concatenated text.
    ''' </summary>
    Private Function ReadSingleNode(ByVal NodeNameXML As String) As String

        Dim ReturnVal As String = ""
        Try
            ReturnVal = _doc.SelectSingleNode(NodeNameXML).InnerText

        Catch ex As Exception
            'überlesen = Knoten nicht vorhanden
        End Try
        Return ReturnVal
    End Function
    ''' <summary>
    ''' Returns True when the path selects a node, False when it selects none. If SelectSingleNode
    ''' throws, for example because _doc is Nothing, the message is logged. The function then ends
    ''' without a Return and so yields the Boolean default False.
    ''' </summary>
    Private Function ExistsNode(ByVal NodeNameXML As String) As Boolean
        Try
            Dim node As XmlNode

            node = _doc.SelectSingleNode(NodeNameXML)
            If node Is Nothing Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            'Wenn XML nicht vorhanden 
            m_log.WriteEntry(ex.Message, gSeverityCodes.Error)


        End Try
    End Function
    ''' <summary>
    ''' Looks up a title code in one of three tables chosen by TitelArt, each filtered by the title
    ''' text and SAREC00 = 2. The loop keeps the last non-null titleCode, so with several matching
    ''' rows the final one wins; with no rows the result is "". A TitelArt other than the three
    ''' literals leaves ds without tables, so Tables(0) throws inside the Try and the function logs
    ''' and returns "9".
    ''' </summary>
    Private Function Transform_title(ByVal s_av_code As String, ByVal TitelArt As String) As String
        Dim adap As New SqlDataAdapter
        Dim ds As New DataSet
        Dim i As Integer
        Dim s_av_titlecode As String = ""

        'Tabelle: selber Abruf Prefix unterscheidlich
        Select Case TitelArt
            Case "Vorgestellt"
                adap = New SqlDataAdapter("Select NRTTV00 AS titleCode from  etxttv where BETTV00 = @code AND SAREC00 = 2", sConnectionString_edoka)
                ' If(s_av_code, "") gives the parameter a string value even when the caller passes
                ' Nothing.
                adap.SelectCommand.Parameters.AddWithValue("@code", If(s_av_code, ""))
                adap.Fill(ds, "etxttv")
            Case "Zwischengestellt"
                adap = New SqlDataAdapter("Select NRTTZ00 AS titleCode from  etxttz where BETTZ00 = @code AND SAREC00 = 2", sConnectionString_edoka)
                adap.SelectCommand.Parameters.AddWithValue("@code", If(s_av_code, ""))
                adap.Fill(ds, "etxtt")
            Case "Nachgestellt"
                adap = New SqlDataAdapter("Select NRTTN00 AS titleCode from  etxttn where BETTN00 = @code AND SAREC00 = 2", sConnectionString_edoka)
                adap.SelectCommand.Parameters.AddWithValue("@code", If(s_av_code, ""))
                adap.Fill(ds, "etxtt")

        End Select

        Try
            For i = 0 To ds.Tables(0).Rows.Count - 1
                ' Rows with a null titleCode are skipped, so they never overwrite an earlier
                ' match.
                If Not ds.Tables(0).Rows(i).Item("titleCode") Is System.DBNull.Value Then
                    s_av_titlecode = ds.Tables(0).Rows(i).Item("titleCode")
                End If
            Next
            Return s_av_titlecode
        Catch ex As Exception
            m_log.WriteEntry("PRIVETEC04: Fehler Transform_title " & ex.Message & " - Code: " & s_av_code & " Titel Art: " & TitelArt, gSeverityCodes.Error)
            Return "9"
        Finally
            ds.Dispose()
            adap.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Maps a sex code through table etxsex by avcode, keeping the last non-null nrsex00 among the
    ''' matching rows. The result is "9" when no row matches, when every match is null, or when the
    ''' query fails; a failure is also logged. Unlike Transform_title, Fill runs inside the Try
    ''' here, so database errors do not leave this function.
    ''' </summary>
    Private Function Transform_sex(ByVal s_av_code As String) As String
        Dim s_av_sex As String = "9"
        Dim adap As New SqlDataAdapter("Select * from  etxsex where avcode = @code", sConnectionString_edoka)
        adap.SelectCommand.Parameters.AddWithValue("@code", If(s_av_code, ""))
        Dim ds As New DataSet
        Dim i As Integer
        Try
            adap.Fill(ds, "etxsex")
            For i = 0 To ds.Tables(0).Rows.Count - 1
                If Not ds.Tables(0).Rows(i).Item("nrsex00") Is System.DBNull.Value Then
                    s_av_sex = ds.Tables(0).Rows(i).Item("nrsex00")
                End If
            Next
            Return s_av_sex
        Catch ex As Exception
            m_log.WriteEntry("PRIVETEC04: Fehler Transform_sex " & ex.Message & " - Code: " & s_av_code, gSeverityCodes.Error)
            Return "9"
        Finally
            ds.Dispose()
            adap.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Central mapping lookup used by the Transform_ routines. It selects rows of
    ''' av_Partner_Mapping with Element = field and Wert1 = code and returns the first non-null
    ''' Wert2, because Exit For stops at that row. No row, only null values, or a query error all
    ''' give ""; an error is also logged. Callers must therefore treat "" as no mapping, as
    ''' Transform_Hauptadresse does for versandfaehig.
    ''' </summary>
    Private Function Transform_generic(ByVal field As String, ByVal s_av_code As String) As String
        Dim s_returncode As String = ""
        Dim adap As New SqlDataAdapter("Select Wert2 from av_Partner_Mapping where Element = @element and Wert1 = @wert1", sConnectionString_edoka)
        adap.SelectCommand.Parameters.AddWithValue("@element", If(field, ""))
        adap.SelectCommand.Parameters.AddWithValue("@wert1", If(s_av_code, ""))
        Dim ds As New DataSet
        Dim i As Integer

        Try

            adap.Fill(ds, "av_Partner_Mapping")
            For i = 0 To ds.Tables(0).Rows.Count - 1
                ' The column is named wert2 here while the query selects Wert2. DataRow lookup by
                ' column name falls back to a case-insensitive match, so the single column is
                ' found.
                If Not ds.Tables(0).Rows(i).Item("wert2") Is System.DBNull.Value Then
                    s_returncode = ds.Tables(0).Rows(i).Item("wert2")

                    Exit For
                End If
            Next
            Return s_returncode
        Catch ex As Exception
            m_log.WriteEntry("PRIVETEC04: Fehler Transform_Generic " & ex.Message & " - Code: " & s_av_code & " - Field: " & field, gSeverityCodes.Error)
            Return ""
        Finally
            ds.Dispose()
            adap.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns an 8-character YYYYMMDD string into DD.MM.YYYY. It takes the last two characters, then
    ''' positions 5 and 6, then the first four, so ABCDEFGH becomes GH.EF.ABCD. The all-zero value
    ''' and "" are replaced by DefaultValue first, and every caller passes "", so both end as "".
    ''' Length is not checked: a 6-character ABCDEF gives EF.EF.ABCD.
    ''' </summary>
    Private Function TransformDate(ByVal indate As String, ByVal DefaultValue As String) As String
        Dim ReturnDate As String = ""

        'AV Q: kann 00000000 liefern
        If indate = "00000000" Or indate = "" Then
            indate = DefaultValue
        End If

        Try

            If Not indate = "" Then
                ReturnDate = Right(indate, 2) & "." & Mid(indate, 5, 2) & "." & Left(indate, 4)
            End If
        Catch ex As Exception
            ReturnDate = ""
        End Try

        Return ReturnDate
    End Function
    ''' <summary>
    ''' Accepts either a dotted date or a compact string. A dotted date is parsed by CDate with the
    ''' current culture and its Year is returned. For a compact string the first four characters are
    ''' returned, so YYYYMMDD yields YYYY and the all-zero value yields 0000. Empty input gives
    ''' "0000". A dotted string CDate cannot parse is caught and gives "".
    ''' </summary>
    Public Function TransformDatetoYear(ByVal indate As String) As String
        Dim ReturnDate As String
        Try
            If InStr(indate, ".", CompareMethod.Text) <> 0 Then
                ' datum ist als längere version degeben - da 01.01.1980
                ReturnDate = CStr(Year(CDate(indate)))
            Else
                ReturnDate = Left(indate, 4)
                If ReturnDate = "" Then
                    ReturnDate = "0000"
                End If

            End If

        Catch ex As Exception
            ReturnDate = ""
        End Try
        Return ReturnDate
    End Function
    Public Function TransformLand(ByVal inland As String) As String
        Dim s_land As String = "756"
        Dim comm As New SqlCommand
        Dim adap As New SqlDataAdapter(comm)

        comm.CommandText = "dbo.sp_privetec04_get_nationalitaet"
        comm.CommandType = CommandType.StoredProcedure
        comm.Connection = conn_edoka.scoDBConnection

        ' The long SqlParameter constructor sets type, size, direction, nullability and value. The
        ' input carries inland, and the output is initialised to 0 before the procedure assigns
        ' it.
        comm.Parameters.Add(New SqlParameter("@code", SqlDbType.VarChar, 16, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, inland))
        comm.Parameters.Add(New SqlParameter("@land", SqlDbType.VarChar, 16, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, 0))

        Try
            conn_edoka.OpenConnection()

            comm.ExecuteNonQuery()
            ' The output value is assigned to a String. If the procedure leaves @land as DBNull,
            ' that conversion throws and the catch returns "756".
            s_land = comm.Parameters("@land").Value
            Return s_land

        Catch ex As Exception
            m_log.WriteEntry("PRIVETEC04: Fehler TransformLand " & ex.Message & " - Code: " & inland, gSeverityCodes.Error)
            Return "756"
        Finally
            conn_edoka.CloseConnection(True)
            comm.Dispose()
            adap.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Finds the partner number for an address id in AVQ_PnrMapping, using its own connection built
    ''' from sConnectionString_edoka. TOP 1 makes a single row win when several match. No row gives
    ''' "0" with a warning at level 2. A query error gives "0" with an error entry. Either way "0"
    ''' is passed on to Get_BL_Adresse by Transform_Versandadresse.
    ''' </summary>
    Private Function Transform_PnrMapping(ByVal adressid As String) As String
        Dim s_nrpar00 As String = ""
        Dim str_sql As String = "SELECT TOP 1 nrpar00 FROM AVQ_PnrMapping WHERE adressid = @adressid"

        Dim conn As New Data.SqlClient.SqlConnection
        Dim dap As New Data.SqlClient.SqlDataAdapter(str_sql, conn)
        dap.SelectCommand.Parameters.AddWithValue("@adressid", If(adressid, ""))
        Dim ds As New DataSet

        Try
            conn.ConnectionString = sConnectionString_edoka
            conn.Open()

            dap.Fill(ds)

            ' Item(0) is the nrpar00 column, converted to String on assignment. A null value there
            ' would throw and end in the catch with "0".
            If ds.Tables(0).Rows.Count > 0 Then
                s_nrpar00 = ds.Tables(0).Rows(0).Item(0)
            Else
                m_log.WriteEntry("PRIVETEC04: Stammdaten.Transform_PnrMapping() : Partnermapping nicht möglich, keine Angaben gefunden, AdressID = " & adressid, 2)
                s_nrpar00 = "0"
            End If
        Catch ex As Exception
            s_nrpar00 = "0"
            m_log.WriteEntry("PRIVETEC04: Stammdaten.Transform_PnrMapping() : " & ex.Message, gSeverityCodes.Error)
        Finally
            ds = Nothing
            dap = Nothing
            conn.Close()
            conn = Nothing
        End Try
        Transform_PnrMapping = s_nrpar00
    End Function

    ''' <summary>
    ''' Removes the salutation prefixes "Sehr geehrte " and "Sehr geehrter " wherever they occur,
    ''' ignoring case, so "Sehr geehrte Frau" becomes "Frau". The first pattern cannot cut into
    ''' "Sehr geehrter " because it needs a space right after geehrte. That is why running the
    ''' shorter pattern first still leaves the longer one intact for the second Replace.
    ''' </summary>
    Private Function Transform_Briefanrede(ByVal AnrAVQ As String) As String
        Dim ret As String = ""

        ret = Replace(AnrAVQ, "Sehr geehrte ", "", 1, -1, CompareMethod.Text)
        ret = Replace(ret, "Sehr geehrter ", "", 1, -1, CompareMethod.Text)

        Return ret
    End Function

    ''' <summary>
    ''' Looks up the address number of a bank branch partner in edex_bl_blpartner. It follows the
    ''' same pattern as Transform_PnrMapping: the first row wins, and no row or an error both give
    ''' "0", logged as a warning or an error respectively. Transform_Versandadresse calls it only
    ''' when the shipping address maps to bank-held.
    ''' </summary>
    Private Function Get_BL_Adresse(ByVal nrpar00 As String) As String
        Dim s_nradr00 As String = ""
        Dim str_sql As String = "SELECT TOP 1 nradr00 FROM edex_bl_blpartner WHERE nrpar00 = @nrpar00"

        Dim conn As New Data.SqlClient.SqlConnection
        Dim dap As New Data.SqlClient.SqlDataAdapter(str_sql, conn)
        dap.SelectCommand.Parameters.AddWithValue("@nrpar00", If(nrpar00, ""))
        Dim ds As New DataSet

        Try
            conn.ConnectionString = sConnectionString_edoka
            conn.Open()

            dap.Fill(ds)

            If ds.Tables(0).Rows.Count > 0 Then
                s_nradr00 = ds.Tables(0).Rows(0).Item(0)
            Else
                m_log.WriteEntry("PRIVETEC04: Stammdaten.Get_BL_Adresse() : Banklagernd nicht möglich, keine Angaben zu Niederlassung gefunden, PartnerNr der Niederlassung = " & nrpar00, 2)
                s_nradr00 = "0"
            End If
        Catch ex As Exception
            s_nradr00 = "0"
            m_log.WriteEntry("PRIVETEC04: Stammdaten.Get_BL_Adresse() : " & ex.Message, gSeverityCodes.Error)
        Finally
            ds = Nothing
            dap = Nothing
            conn.Close()
            conn = Nothing
        End Try
        Get_BL_Adresse = s_nradr00
    End Function
    ''' <summary>
    ''' Keeps only the digit characters of instr, in order, so "12-3.45 A" becomes "12345"; input
    ''' without digits gives "". Char.IsDigit also accepts non-Latin Unicode digits, which are kept
    ''' as they are.
    ''' </summary>
    Private Function TransformVVExtern(ByVal instr As String) As String
        Dim StrBuild As String = ""
        Dim i As Integer
        For i = 1 To Len(instr)
            If Char.IsDigit(Mid(instr, i, 1), 0) Then
                StrBuild = StrBuild & Mid(instr, i, 1)
            End If
        Next
        Return StrBuild
    End Function

    ''' <summary>
    ''' Rewrites the natural-person record in place, after fill and before len_partnerNAT. The short
    ''' name is built before the length limits run, so it uses the untruncated first and last name;
    ''' if both are empty it becomes a single space. Country codes go to TransformLand only when
    ''' present and otherwise become "0". _auslaenderstatus and _sprache are overwritten with fixed
    ''' values whatever the XML sent.
    ''' </summary>
    Private Sub Transform_partnerNAT()
        If _ResultContent._partnerNat._kurzname = "" Then
            _ResultContent._partnerNat._kurzname = _ResultContent._partnerNat._vorname + " " + _ResultContent._partnerNat._name
        End If

        ' Converted in place, so after this call _ablaufDatum is DD.MM.YYYY or "" and no longer
        ' the raw XML value.
        _ResultContent._partnerNat._ablaufDatum = TransformDate(_ResultContent._partnerNat._ablaufDatum, "")
        _ResultContent._partnerNat.__CDVIG00 = Transform_generic("cardone2CDVIG00", _ResultContent._partnerNat._versandInstruktion)
        _ResultContent._partnerNat._auslaenderstatus = "0"
        ' _sex is replaced by its mapped code. Calling Transform twice after one fill would map
        ' the already mapped value again.
        _ResultContent._partnerNat._sex = Transform_sex(_ResultContent._partnerNat._sex)
        ' _status feeds two different mapping elements, SAREC00 and saldiert, and is itself left
        ' unchanged.
        _ResultContent._partnerNat.__SAREC00 = Transform_generic("cardone2SAREC00", _ResultContent._partnerNat._status)
        _ResultContent._partnerNat.__saldiert = Transform_generic("cardone2saldiert", _ResultContent._partnerNat._status)
        ' Both birth fields come from the same raw _geburtsDatum, which stays unchanged.
        _ResultContent._partnerNat.BirthYear = TransformDatetoYear(_ResultContent._partnerNat._geburtsDatum)
        _ResultContent._partnerNat.BirthDate = TransformDate(_ResultContent._partnerNat._geburtsDatum, "")

        If _ResultContent._partnerNat._domizilCode = "" Then
            _ResultContent._partnerNat._domizilCode = "0"
        Else
            ' The mapped country replaces _domizilCode itself. The nationality below goes into the
            ' separate __NRNAT01, and _nationalitaet keeps the XML code.
            _ResultContent._partnerNat._domizilCode = TransformLand(_ResultContent._partnerNat._domizilCode)

        End If

        If _ResultContent._partnerNat._nationalitaet = "" Then
            _ResultContent._partnerNat.__NRNAT01 = "0"
        Else
            _ResultContent._partnerNat.__NRNAT01 = TransformLand(_ResultContent._partnerNat._nationalitaet)
        End If

        _ResultContent._partnerNat._sprache = "1"

    End Sub

    ''' <summary>
    ''' Same pattern for legal entities. The expiry date is converted in place, the registration
    ''' date and year are derived from _handelRegDatum, and the instruction and status are mapped.
    ''' Country codes go through TransformLand, with "0" for empty values. Runs before
    ''' len_partnerJUR, so the mapped values are the ones that get truncated.
    ''' </summary>
    Private Sub Transform_partnerJUR()

        _ResultContent._partnerJur._ablaufDatum = TransformDate(_ResultContent._partnerJur._ablaufDatum, "")
        _ResultContent._partnerJur.__CDVIG00 = Transform_generic("cardone2CDVIG00", _ResultContent._partnerJur._versandInstruktion)
        _ResultContent._partnerJur.RegistrationDate = TransformDate(_ResultContent._partnerJur._handelRegDatum, "")
        _ResultContent._partnerJur.RegistrationYear = TransformDatetoYear(_ResultContent._partnerJur._handelRegDatum)
        _ResultContent._partnerJur.__SAREC00 = Transform_generic("cardone2SAREC00", _ResultContent._partnerJur._status)
        If _ResultContent._partnerJur._domizilCode = "" Then
            _ResultContent._partnerJur._domizilCode = "0"
        Else
            _ResultContent._partnerJur._domizilCode = TransformLand(_ResultContent._partnerJur._domizilCode)
        End If

        If _ResultContent._partnerJur._nationalitaet = "" Then
            _ResultContent._partnerJur.__NRNAT01 = "0"
        Else
            _ResultContent._partnerJur.__NRNAT01 = TransformLand(_ResultContent._partnerJur._nationalitaet)
        End If

        ' _sprache is forced to "1" whatever the XML sent, as in Transform_partnerNAT.
        _ResultContent._partnerJur._sprache = "1"
        _ResultContent._partnerJur.__SAREC00 = Transform_generic("cardone2SAREC00", _ResultContent._partnerJur._status)
        _ResultContent._partnerJur.__saldiert = Transform_generic("cardone2saldiert", _ResultContent._partnerJur._status)

    End Sub

    ''' <summary>
    ''' Maps the main address in place. Titles go through Transform_title and can come back as ""
    ''' when unknown or "9" after an error. TransformLand already returns "756" on error. The check
    ''' after the title lookups also sets 756 when the procedure returned an empty string; the
    ''' Integer is stored as its string form.
    ''' </summary>
    Private Sub Transform_Hauptadresse()

        _ResultContent._hauptAdresse.__SAREC00 = Transform_generic("cardone2sarec00", _ResultContent._hauptAdresse._status)
        ' _versandfaehig is overwritten by its mapping. An unmapped value, or a failed lookup,
        ' gives "" and then becomes "Y".
        _ResultContent._hauptAdresse._versandfaehig = Transform_generic("cardone2SAVRS00", _ResultContent._hauptAdresse._versandfaehig)
        If _ResultContent._hauptAdresse._versandfaehig = "" Then
            _ResultContent._hauptAdresse._versandfaehig = "Y"
        End If
        ' _banklagernd keeps only the mapped value, so an unknown code becomes "".
        _ResultContent._hauptAdresse._banklagernd = Transform_generic("cardone2CDBAL00", _ResultContent._hauptAdresse._banklagernd)
        _ResultContent._hauptAdresse._laenderCode = TransformLand(_ResultContent._hauptAdresse._laenderCode)
        _ResultContent._hauptAdresse._titelVorgestellt = Transform_title(_ResultContent._hauptAdresse._titelVorgestellt, "Vorgestellt")
        _ResultContent._hauptAdresse._titelZwischengestellt = Transform_title(_ResultContent._hauptAdresse._titelZwischengestellt, "Zwischengestellt")
        _ResultContent._hauptAdresse._titelNachgestellt = Transform_title(_ResultContent._hauptAdresse._titelNachgestellt, "Nachgestellt")

        If _ResultContent._hauptAdresse._laenderCode = "" Then
            _ResultContent._hauptAdresse._laenderCode = 756
        End If

        ' The partner reference is taken as read from XML, without a lookup. The shipping address
        ' instead maps _objektNr through AVQ_PnrMapping.
        _ResultContent._hauptAdresse.__nrpar00 = _ResultContent._hauptAdresse._objektRefNr
        _ResultContent._hauptAdresse._briefanrede2Zeile1 = Transform_Briefanrede(_ResultContent._hauptAdresse._briefanrede2Zeile1)
        _ResultContent._hauptAdresse._briefanrede2Zeile2 = Transform_Briefanrede(_ResultContent._hauptAdresse._briefanrede2Zeile2)

        '12.06.2012
        'Ticket Biz11: wenn leer, immer 1 verwenden.
        If _ResultContent._hauptAdresse._kopien = "" Then
            _ResultContent._hauptAdresse._kopien = "1"
        End If

    End Sub

    ''' <summary>
    ''' Order matters here. __NRPARAD is computed first because the bank-held lookup at the end uses
    ''' it. The mapped _banklagernd must equal "Y" exactly for Get_BL_Adresse to run; otherwise
    ''' __NRADR00 stays "". If the partner mapping failed, __NRPARAD is "0" and that value is passed
    ''' to the branch lookup.
    ''' </summary>
    Private Sub Transform_Versandadresse()
        _ResultContent._versandAdresse.__NRPARAD = Transform_PnrMapping(_ResultContent._versandAdresse._objektNr)
        _ResultContent._versandAdresse._ablaufDatumAdresse = TransformDate(_ResultContent._versandAdresse._ablaufDatumAdresse, "")

        _ResultContent._versandAdresse._banklagernd = Transform_generic("cardone2CDBAL00", _ResultContent._versandAdresse._banklagernd)
        _ResultContent._versandAdresse.__saldiert = Transform_generic("cardone2saldiert", _ResultContent._versandAdresse._status)
        ' Unlike the main address, _versandfaehig is not overwritten. The mapped value goes to
        ' __SAVRS00 and _versandfaehig keeps the XML text, with no "Y" default.
        _ResultContent._versandAdresse.__SAVRS00 = Transform_generic("cardone2SAVRS00", _ResultContent._versandAdresse._versandfaehig)
        _ResultContent._versandAdresse._briefanrede2Zeile1 = Transform_Briefanrede(_ResultContent._versandAdresse._briefanrede2Zeile1)
        _ResultContent._versandAdresse._briefanrede2Zeile2 = Transform_Briefanrede(_ResultContent._versandAdresse._briefanrede2Zeile2)

        'Banklagernd? --> Adresse ermitteln --> nradr00
        If _ResultContent._versandAdresse._banklagernd = "Y" Then
            _ResultContent._versandAdresse.__NRADR00 = Get_BL_Adresse(_ResultContent._versandAdresse.__NRPARAD)
        End If

    End Sub

    ''' <summary>
    ''' Runs before len_vv, so an externeNr derived here is still truncated and zero-padded
    ''' afterwards. For an EBANKING document record, the fields fill did not copy are "", so status
    ''' and ausnahmeVI are mapped from empty strings.
    ''' </summary>
    Private Sub Transform_VV()
        _ResultContent._vv._ablaufDatum = TransformDate(_ResultContent._vv._ablaufDatum, "")
        _ResultContent._vv.__SAREC00 = Transform_generic("cardone2sarec00", _ResultContent._vv._status)
        _ResultContent._vv.__CDVIG00 = Transform_generic("cardone2CDVIG00", _ResultContent._vv._ausnahmeVI)

        'extractNT und formatierteKontonummer
        'KontoTyp
        'Produktbezeichnung
        If _ResultContent._vv._externeNr = "" Then
            ' Example: an empty externeNr with formatierteNr "12-345.678" becomes "12345678".
            ' len_vv later pads that to "000012345678".
            _ResultContent._vv._externeNr = TransformVVExtern(_ResultContent._vv._formatierteNr)
        End If
        ' kontoTyp falls back to the product description only when it is empty and the description
        ' is not. The "EBanking" value set by fill is therefore kept.
        If _ResultContent._vv._kontoTyp = "" And _ResultContent._vv._produktBezeichnung <> "" Then
            _ResultContent._vv._kontoTyp = _ResultContent._vv._produktBezeichnung
        End If

        Try
            ' CInt serves only as a numeric test, and x is not used. An empty or non-numeric
            ' _produkt throws and is replaced by 0, which the String field stores as "0", and a
            ' warning is logged.
            Dim x = CInt(_ResultContent._vv._produkt)
        Catch ex As Exception
            _ResultContent._vv._produkt = 0
            m_log.WriteEntry("PRIVETEC04: Warning Produktcode Nicht numerisch", 2)
        End Try

    End Sub

    ''' <summary>
    ''' Must be called after fill, since it acts only on the Has flags fill set. For each present
    ''' record it first maps values and then applies length limits. That order means derived values,
    ''' such as a generated externeNr, are also cut and padded. An exception from any step is logged
    ''' and makes the result False; later steps do not run, but values already rewritten stay
    ''' changed. Without resultContent it returns True and changes nothing.
    ''' </summary>
    Public Function Transform() As Boolean
        Dim ret As Boolean = True

        Try
            If HasResultContent Then
                If HasPartnerNat Then
                    Transform_partnerNAT()
                    len_partnerNAT()
                End If
                If HasPartnerJur Then
                    Transform_partnerJUR()
                    len_partnerJUR()
                End If
                If HasHauptadresse Then
                    Transform_Hauptadresse()
                    len_Hauptadresse()
                End If

                If HasVersandadresse Then
                    Transform_Versandadresse()
                    len_versandAdresse()
                End If

                If HasMitarbeiter Then
                End If
                If HasVV Then
                    Transform_VV()
                    len_vv()

                End If

            End If


        Catch ex As Exception
            m_log.WriteEntry("PRIVETEC04: Fehler bei Transformation: " & ex.Message, gSeverityCodes.Error)
            ret = False
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Cuts fields to maximum lengths with Left, which returns shorter strings unchanged.
    ''' _partnerAbwicklungsformCode keeps only its first character, so "AB" becomes "A". Errors are
    ''' logged as warnings and not passed on to Transform.
    ''' </summary>
    Public Function len_partnerNAT() As Boolean '01.04.2011
        Try

            _ResultContent._partnerNat._beruf = Left(_ResultContent._partnerNat._beruf, 255)
            _ResultContent._partnerNat._name = Left(_ResultContent._partnerNat._name, 255)
            _ResultContent._partnerNat._partnerAbwicklungsformCode = Left(_ResultContent._partnerNat._partnerAbwicklungsformCode, 1)
            _ResultContent._partnerNat._vorname = Left(_ResultContent._partnerNat._vorname, 255)

        Catch ex As Exception
            m_log.WriteEntry("PRIVETEC04: Warning partnerNat, Länge aufbereiten: " & ex.Message, 2)
        End Try
    End Function

    ''' <summary>
    ''' Applies the same limits as for natural persons to name and handling code, and also cuts
    ''' _branche to six characters, so "ABCDEFGH" becomes "ABCDEF".
    ''' </summary>
    Public Function len_partnerJUR() As Boolean '01.04.2011
        Try

            _ResultContent._partnerJur._name = Left(_ResultContent._partnerJur._name, 255)
            _ResultContent._partnerJur._partnerAbwicklungsformCode = Left(_ResultContent._partnerJur._partnerAbwicklungsformCode, 1)
            _ResultContent._partnerJur._branche = Left(_ResultContent._partnerJur._branche, 6)

        Catch ex As Exception
            m_log.WriteEntry("PRIVETEC04: Warning partnerJur, Länge aufbereiten: " & ex.Message, 2)
        End Try
    End Function

    ''' <summary>
    ''' Applies column widths to the main address: salutations 150, house number 6, postcode 10,
    ''' most names and places 255, and address lines Params.len_TXADZ. _nachname is not cut, and its
    ''' value is copied to __NachnameUngekuerzt. t stays True, so the function returns True whether
    ''' or not a warning was logged.
    ''' </summary>
    Public Function len_Hauptadresse() As Boolean '01.04.2011
        Dim t = True
        Try
            _ResultContent._hauptAdresse._briefanrede1 = Left(_ResultContent._hauptAdresse._briefanrede1, 150)
            _ResultContent._hauptAdresse._briefanrede2Zeile1 = Left(_ResultContent._hauptAdresse._briefanrede2Zeile1, 150)
            _ResultContent._hauptAdresse._briefanrede2Zeile2 = Left(_ResultContent._hauptAdresse._briefanrede2Zeile2, 150)
            _ResultContent._hauptAdresse._hausNr = Left(_ResultContent._hauptAdresse._hausNr, 6)
            _ResultContent._hauptAdresse.__NachnameUngekuerzt = _ResultContent._hauptAdresse._nachname
            _ResultContent._hauptAdresse._namenZusatz = Left(_ResultContent._hauptAdresse._namenZusatz, 255)
            _ResultContent._hauptAdresse._objektNr = Left(_ResultContent._hauptAdresse._objektNr, 255)
            _ResultContent._hauptAdresse._ort = Left(_ResultContent._hauptAdresse._ort, 255)
            _ResultContent._hauptAdresse._ortZusatz = Left(_ResultContent._hauptAdresse._ortZusatz, 255)
            _ResultContent._hauptAdresse._plz = Left(_ResultContent._hauptAdresse._plz, 10)
            _ResultContent._hauptAdresse._strasse = Left(_ResultContent._hauptAdresse._strasse, 255)
            _ResultContent._hauptAdresse._vorname1 = Left(_ResultContent._hauptAdresse._vorname1, 255)
            _ResultContent._hauptAdresse._vorname2 = Left(_ResultContent._hauptAdresse._vorname2, 255)
            _ResultContent._hauptAdresse._vorname3 = Left(_ResultContent._hauptAdresse._vorname3, 255)
            _ResultContent._hauptAdresse._vorname4 = Left(_ResultContent._hauptAdresse._vorname4, 255)
            _ResultContent._hauptAdresse._weiler = Left(_ResultContent._hauptAdresse._weiler, 255)
            ' All seven address lines share the single width Params.len_TXADZ.
            _ResultContent._hauptAdresse._zeile_1 = Left(_ResultContent._hauptAdresse._zeile_1, Params.len_TXADZ)
            _ResultContent._hauptAdresse._zeile_2 = Left(_ResultContent._hauptAdresse._zeile_2, Params.len_TXADZ)
            _ResultContent._hauptAdresse._zeile_3 = Left(_ResultContent._hauptAdresse._zeile_3, Params.len_TXADZ)
            _ResultContent._hauptAdresse._zeile_4 = Left(_ResultContent._hauptAdresse._zeile_4, Params.len_TXADZ)
            _ResultContent._hauptAdresse._zeile_5 = Left(_ResultContent._hauptAdresse._zeile_5, Params.len_TXADZ)
            _ResultContent._hauptAdresse._zeile_6 = Left(_ResultContent._hauptAdresse._zeile_6, Params.len_TXADZ)
            _ResultContent._hauptAdresse._zeile_7 = Left(_ResultContent._hauptAdresse._zeile_7, Params.len_TXADZ)

        Catch ex As Exception
            m_log.WriteEntry("PRIVETEC04: Warning Hauptadresse, Länge aufbereiten: " & ex.Message, 2)
        End Try
        Return t
    End Function

    ''' <summary>
    ''' Limits only the two salutation lines to 150 characters and the seven address lines to
    ''' Params.len_TXADZ. Adressat lines, place and postcode are kept at full length.
    ''' </summary>
    Public Function len_versandAdresse() As Boolean '01.04.2011
        Try

            _ResultContent._versandAdresse._briefanrede2Zeile1 = Left(_ResultContent._versandAdresse._briefanrede2Zeile1, 150)
            _ResultContent._versandAdresse._briefanrede2Zeile2 = Left(_ResultContent._versandAdresse._briefanrede2Zeile2, 150)

            _ResultContent._versandAdresse._zeile1 = Left(_ResultContent._versandAdresse._zeile1, Params.len_TXADZ)
            _ResultContent._versandAdresse._zeile2 = Left(_ResultContent._versandAdresse._zeile2, Params.len_TXADZ)
            _ResultContent._versandAdresse._zeile3 = Left(_ResultContent._versandAdresse._zeile3, Params.len_TXADZ)
            _ResultContent._versandAdresse._zeile4 = Left(_ResultContent._versandAdresse._zeile4, Params.len_TXADZ)
            _ResultContent._versandAdresse._zeile5 = Left(_ResultContent._versandAdresse._zeile5, Params.len_TXADZ)
            _ResultContent._versandAdresse._zeile6 = Left(_ResultContent._versandAdresse._zeile6, Params.len_TXADZ)
            _ResultContent._versandAdresse._zeile7 = Left(_ResultContent._versandAdresse._zeile7, Params.len_TXADZ)
        Catch ex As Exception
            m_log.WriteEntry("PRIVETEC04: Warning Versandadresse, Länge aufbereiten: " & ex.Message, 2)
        End Try

    End Function

    ''' <summary>
    ''' Cuts account numbers to 16 characters and type and text to 35. It then left-pads externeNr
    ''' with zeros to at least 12 characters, unless it contains EBANK. in any letter case.
    ''' Truncation comes first, so a 20-digit number becomes 16 digits and stays 16, while "12345"
    ''' becomes "000000012345".
    ''' </summary>
    Public Function len_vv() As Boolean '01.04.2011
        Dim t = True

        Try
            _ResultContent._vv._externeNr = Left(_ResultContent._vv._externeNr, 16)
            _ResultContent._vv._formatierteNr = Left(_ResultContent._vv._formatierteNr, 16)
            _ResultContent._vv._kontoTyp = Left(_ResultContent._vv._kontoTyp, 35)
            _ResultContent._vv._text = Left(_ResultContent._vv._text, 35)

            ' The EBANK. test runs on the already truncated value, so the marker must lie within
            ' the first 16 characters to prevent padding.
            Dim WithEBank As Boolean = (InStr(_ResultContent._vv._externeNr, "EBANK.", CompareMethod.Text) <> 0)

            If Not WithEBank Then
                ' An empty externeNr becomes twelve zeros.
                Do While Len(_ResultContent._vv._externeNr) < 12
                    _ResultContent._vv._externeNr = "0" & _ResultContent._vv._externeNr
                Loop

            End If

        Catch ex As Exception
            m_log.WriteEntry("PRIVETEC04: Warning VV, Länge aufbereiten: " & ex.Message, 2)
        End Try
        Return t

    End Function

#Region "property"
    ''' <summary>
    ''' Set only by fill and read by ReadSingleNode and ExistsNode. Until fill runs it is Nothing,
    ''' so the helpers return "" or False, and ExistsNode also logs the error.
    ''' </summary>
    Private _doc As XmlDocument
    Const ROOTNODE As String = "result"

#End Region

End Class
